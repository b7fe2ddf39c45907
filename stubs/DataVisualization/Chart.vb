' Stand-in for the chart control (System.Windows.Forms.DataVisualization.Charting), whose Mono
' assembly is an empty shell. It holds only the members the result window uses and hands the
' drawing of its line and pie series on to ZedGraph, on screen and in SaveImage.
Imports System.Collections.ObjectModel
Imports System.Drawing.Imaging
Imports System.IO
Imports ZedGraph

Namespace Global.System.Windows.Forms.DataVisualization.Charting

    Public Enum SeriesChartType
        Line
        Pie
    End Enum

    Public Enum ChartImageFormat
        Jpeg
    End Enum

    ''' <summary>
    ''' Changing the items repaints the charts, as the real control does.
    ''' </summary>
    Public Class ChartCollection(Of T)
        Inherits Collection(Of T)

        Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As T)
            MyBase.InsertItem(index, item)
            Chart.Changed()
        End Sub
        Protected Overrides Sub ClearItems()
            MyBase.ClearItems()
            Chart.Changed()
        End Sub
    End Class

    Public Class ChartNamedElement
        Public Property Name As String = ""
    End Class

    ''' <summary>
    ''' Items are found by number or by name; Add(name) makes a new item with that name.
    ''' </summary>
    Public Class NamedCollection(Of T As {ChartNamedElement, New})
        Inherits ChartCollection(Of T)

        Default Public Overloads ReadOnly Property Item(ByVal name As String) As T
            Get
                Return Me.First(Function(e) e.Name = name)
            End Get
        End Property

        Public Overloads Function Add(ByVal name As String) As T
            Dim element As New T With {.Name = name}
            Add(element)
            Return element
        End Function
    End Class

    Public Class Title
        Inherits ChartNamedElement
    End Class

    Public Class Legend
        Inherits ChartNamedElement
    End Class

    Public Class ElementPosition
        Public Property Auto As Boolean = True
        Public Property Height As Single
        Public Property Width As Single
    End Class

    Public Class LabelStyle
        Public Property Font As Font
    End Class

    ''' <summary>
    ''' Minimum and Maximum are NaN, and the range follows the data, until they are set.
    ''' </summary>
    Public Class Axis
        Private MinimumValue As Double = Double.NaN
        Private MaximumValue As Double = Double.NaN
        Private TitleValue As String = ""

        Public Property Minimum As Double
            Get
                Return MinimumValue
            End Get
            Set(ByVal value As Double)
                MinimumValue = value
                Chart.Changed()
            End Set
        End Property
        Public Property Maximum As Double
            Get
                Return MaximumValue
            End Get
            Set(ByVal value As Double)
                MaximumValue = value
                Chart.Changed()
            End Set
        End Property
        Public Property Title As String
            Get
                Return TitleValue
            End Get
            Set(ByVal value As String)
                TitleValue = value
                Chart.Changed()
            End Set
        End Property
        Public Property TitleFont As Font
        Public Property LabelStyle As New LabelStyle
    End Class

    Public Class ChartArea
        Inherits ChartNamedElement
        Public Property Position As New ElementPosition
        Public Property AxisX As New Axis
        Public Property AxisY As New Axis
    End Class

    Public Class DataPoint
        Public Property XValue As Double
        Public Property YValue As Double
        Public Property AxisLabel As String = ""
        Public Property Color As Color = Color.Empty
    End Class

    Public Class DataPointCollection
        Inherits ChartCollection(Of DataPoint)

        ''' <summary>
        ''' A text X value becomes the point's label, as the pie's compartment names do.
        ''' </summary>
        Public Sub AddXY(ByVal xValue As Object, ByVal yValue As Double)
            Dim point As New DataPoint With {.YValue = yValue}
            If TypeOf xValue Is String Then
                point.AxisLabel = CStr(xValue)
            Else
                point.XValue = Convert.ToDouble(xValue)
            End If
            Add(point)
        End Sub
    End Class

    Public Class Series
        Inherits ChartNamedElement

        Private ReadOnly CustomProperties As New Dictionary(Of String, String)
        Private EnabledValue As Boolean = True

        Public Sub New()
        End Sub
        Public Sub New(ByVal name As String)
            Me.Name = name
        End Sub

        Public Property ChartArea As String = ""
        Public Property Legend As String = ""
        Public Property ChartType As SeriesChartType
        Public Property BorderWidth As Integer = 1
        Public Property IsVisibleInLegend As Boolean = True
        Public Property Color As Color = Color.Empty
        Public Property Enabled As Boolean
            Get
                Return EnabledValue
            End Get
            Set(ByVal value As Boolean)
                EnabledValue = value
                Chart.Changed()
            End Set
        End Property
        Public ReadOnly Property Points As New DataPointCollection

        ''' <summary>
        ''' Custom properties such as PieLabelStyle; an unset one reads as an empty string.
        ''' </summary>
        Default Public Property Item(ByVal name As String) As String
            Get
                Dim value As String = ""
                CustomProperties.TryGetValue(name, value)
                Return value
            End Get
            Set(ByVal value As String)
                CustomProperties(name) = value
            End Set
        End Property
    End Class

    Public Class Chart
        Inherits Control
        Implements Global.System.ComponentModel.ISupportInitialize

        Public ReadOnly Property ChartAreas As New NamedCollection(Of ChartArea)
        Public ReadOnly Property Legends As New NamedCollection(Of Legend)
        Public ReadOnly Property Series As New NamedCollection(Of Series)
        Public ReadOnly Property Titles As New NamedCollection(Of Title)

        Private Shared Event ContentChanged()

        Public Sub New()
            DoubleBuffered = True
            ResizeRedraw = True
            BackColor = Color.White
            AddHandler ContentChanged, AddressOf Invalidate
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            RemoveHandler ContentChanged, AddressOf Invalidate
            MyBase.Dispose(disposing)
        End Sub

        Friend Shared Sub Changed()
            RaiseEvent ContentChanged()
        End Sub

        Public Sub BeginInit() Implements Global.System.ComponentModel.ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements Global.System.ComponentModel.ISupportInitialize.EndInit
        End Sub

        Public Sub SaveImage(ByVal imageStream As Stream, ByVal format As ChartImageFormat)
            Using image As New Bitmap(Math.Max(Width, 1), Math.Max(Height, 1))
                Using g As Graphics = Graphics.FromImage(image)
                    g.Clear(BackColor)
                    Draw(g)
                End Using
                image.Save(imageStream, ImageFormat.Jpeg)
            End Using
        End Sub

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            Draw(e.Graphics)
        End Sub

        ''' <summary>
        ''' Draws the enabled series of the first chart area: lines over its axis range, or the
        ''' pie's slices in their points' colours, with the axis titles and a legend.
        ''' </summary>
        Private Sub Draw(ByVal g As Graphics)
            If Width < 2 OrElse Height < 2 Then Return
            Dim pane As New GraphPane(New RectangleF(0, 0, Width, Height), "", "", "")
            pane.Title.IsVisible = False
            pane.IsFontsScaled = False
            pane.Border.IsVisible = False
            pane.Fill = New Fill(BackColor)
            pane.Legend.Position = LegendPos.Right
            If ChartAreas.Count > 0 Then
                SetAxis(pane.XAxis, ChartAreas(0).AxisX)
                SetAxis(pane.YAxis, ChartAreas(0).AxisY)
            End If
            For Each s As Series In Series
                If Not s.Enabled Then Continue For
                If s.ChartType = SeriesChartType.Pie Then
                    For Each p As DataPoint In s.Points
                        Dim slice As PieItem = pane.AddPieSlice(p.YValue, p.Color, 0, p.AxisLabel)
                        If s("PieLabelStyle") = "Disabled" Then slice.LabelType = PieLabelType.None
                    Next
                Else
                    Dim line As LineItem = pane.AddCurve(s.Name, New PointPairList(s.Points.Select(Function(p) p.XValue).ToArray(),
                                                                                   s.Points.Select(Function(p) p.YValue).ToArray()),
                                                         s.Color, SymbolType.None)
                    line.Line.Width = s.BorderWidth
                    line.Label.IsVisible = s.IsVisibleInLegend
                End If
            Next
            pane.AxisChange(g)
            pane.Draw(g)
        End Sub

        Private Shared Sub SetAxis(ByVal target As ZedGraph.Axis, ByVal source As Axis)
            If Not Double.IsNaN(source.Minimum) Then target.Scale.Min = source.Minimum
            If Not Double.IsNaN(source.Maximum) Then target.Scale.Max = source.Maximum
            target.Title.Text = source.Title
            SetFont(target.Title.FontSpec, source.TitleFont)
            SetFont(target.Scale.FontSpec, source.LabelStyle.Font)
        End Sub

        Private Shared Sub SetFont(ByVal target As FontSpec, ByVal source As Font)
            If source Is Nothing Then Return
            target.Family = source.FontFamily.Name
            target.Size = source.SizeInPoints
        End Sub
    End Class

End Namespace
