''' <summary>
''' Start (splash) window. ReleaseForm copies its title, subtitle and author texts.
''' </summary>
Public Class StartForm

End Class
