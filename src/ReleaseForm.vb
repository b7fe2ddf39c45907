' Copies the start form's author, title and subtitle text into this form on load; clicking OK
' closes it.
Option Strict On
Public Class ReleaseForm


    Private Sub ReleaseForm_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load

        ' My.Forms.StartForm returns the default instance of that form, creating one if none
        ' exists yet.
        Copyright.Text = My.Forms.StartForm.AuthorLabel.Text
        ApplicationTitle.Text = My.Forms.StartForm.ApplicationTitle.Text
        SubTitleLabel.Text = My.Forms.StartForm.SubTitleLabel.Text

    End Sub

    Private Sub OKButton_Click(sender As Object, e As System.EventArgs) Handles OKButton.Click
        Close()
    End Sub

End Class
