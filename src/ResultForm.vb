''' <summary>
''' Shows the results of a study for six compartments as an emission line chart, a residue line
''' chart, a steady-state pie chart, a data grid and a formatted text report, and saves, prints or
''' copies whichever of these is selected. The Load handler fills the form-level arrays and draws
''' all charts, then sets each combo box to index 0, and those selection handlers redraw their chart
''' from absolute or relative data. The checked list boxes switch compartment series on and off and
''' reset the Y axis maximum to the largest visible peak. The print handlers share a line buffer and
''' a read position across pages.
''' </summary>
Public Class ResultForm

    ''' <summary>
    ''' Folder of the last successful save; it becomes the starting folder of the folder dialog in
    ''' SaveAllToolStripButton1_Click.
    ''' </summary>
    Dim RememberMyLastPath As String
    ''' <summary>
    ''' Indexed by emission row, so slot i holds the time label of row i;
    ''' TimePointComboBox_SelectedIndexChanged searches it to get back from the chosen label to that
    ''' row.
    ''' </summary>
    Dim TimePointNames(1000) As String

    ''' <summary>
    ''' Column 0 holds the time copied from Result and columns 1 to 6 hold each compartment's
    ''' percentage of that row's total; rows 0 to 10000 are available.
    ''' </summary>
    Dim relResult(10000, 6) As Double
    ''' <summary>
    ''' The bounds come from NumEmissionData when the form instance is created, so that count must
    ''' already be set; LearnEmissionData fills this array with rows of a time column followed by
    ''' six compartment columns.
    ''' </summary>
    Dim EmissionData(NewStudy.SubstanceData.NumEmissionData - 1, 6) As Double
    Dim relEmissionData(NewStudy.SubstanceData.NumEmissionData - 1, 6) As Double

    ''' <summary>
    ''' iPageNum, iOffset, sData and iArraySize carry the report lines and the next line to print
    ''' from BeginPrint across every PrintPage call of one print job.
    ''' </summary>
    Dim iPageNum As Int32
    Dim iOffset As Int32
    ''' <summary>
    ''' Slots 0 to 10000, so a report of more than 10001 lines cannot be buffered.
    ''' </summary>
    Dim sData(10000) As String
    Dim iArraySize As Integer

    '****************************************************************
    Private Sub ResultForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

        ' Runs on every close, including the Close in CancButton_Click, so the main form is always
        ' re-enabled and given focus.
        MainForm.Enabled = True
        MainForm.Focus()

    End Sub

    ''' <summary>
    ''' Converts each result row into percentages in two passes: first the six compartment values of
    ''' each row are summed, then each value is divided by its row sum. For example, a row of 2, 3,
    ''' 5, 0, 0, 0 sums to 10 and becomes 20, 30, 50, 0, 0, 0, with the time column copied
    ''' unchanged. A row summing to zero yields NaN, because Double division does not throw.
    ''' </summary>
    Public Sub CalculateRelResult()

        ' One slot more than the number of rows; only indices 0 to EntriesResult - 1 are used.
        Dim Sum(NewStudy.EntriesResult) As Double

        For i = 0 To NewStudy.EntriesResult - 1
            For j = 0 To 5
                Sum(i) += Result(i, j + 1)
            Next
        Next

        For i = 0 To NewStudy.EntriesResult - 1
            relResult(i, 0) = Result(i, 0)
            For j = 0 To 5
                relResult(i, j + 1) = 100 * (Result(i, j + 1) / Sum(i))
            Next
        Next

    End Sub

    ''' <summary>
    ''' The order of steps matters: DrawMackayIVChart sets the series colours that the other charts
    ''' copy, relResult must exist before the relative view can be chosen, and the combo box
    ''' selections near the end raise the handlers that replot the charts that have already been
    ''' drawn.
    ''' </summary>
    Private Sub ResultForm_Load(sender As Object, e As EventArgs) Handles Me.Load

        TabPage1.Text = "Steady State Chart"
        TabPage2.Text = "Residue Chart"
        TabPage3.Text = "Report"

        OutputComboBox.Items.Add("Absolute")
        OutputComboBox.Items.Add("Relative")

        EmissionComboBox.Items.Add("Absolute")
        EmissionComboBox.Items.Add("Relative")

        'Insert Compartments into Combobox and set all checked
        LearnEmissionData()

        ' Every compartment starts checked, so all six series are visible at first.
        For i = 0 To 5
            CompartmentsCheckedListBox.Items.Add(CompartmentNames(i))
            CompartmentsCheckedListBox.SetItemChecked(i, True)
            EmissionCheckedListBox.Items.Add(CompartmentNames(i))
            EmissionCheckedListBox.SetItemChecked(i, True)
        Next

        ' Both list boxes share one position on the form.
        EmissionCheckedListBox.Location = CompartmentsCheckedListBox.Location


        ' Only time points with NewStudy(i) > 0 are offered. CreateMackayIIIDataGrid adds rows
        ' under the same test.
        For i = 0 To NewStudy.SubstanceData.NumEmissionData - 1
            ' Every emission row gets a label, so TimePointNames stays aligned with the row index
            ' even for rows that are not offered in the combo box.
            TimePointNames(i) = NewStudy.SubstanceData.relEmission(i, 0).ToString
            If NewStudy(i) > 0 Then
                TimePointComboBox.Items.Add(NewStudy.SubstanceData.relEmission(i, 0).ToString)
                TimePointNames(i) = TimePointComboBox.Items(TimePointComboBox.Items.Count - 1).ToString
            End If
        Next

        ' Must run before OutputComboBox can switch to Relative, since that view reads relResult.
        CalculateRelResult()

        DrawMackayIVChart()
        DrawPieChart()
        DrawEmissionChart()

        ' Clearing the text first drops earlier formatting; the report is then given different tab
        ' stops in sections found by their headings, and the whole text finally gets one
        ' monospaced font.
        With ReportRichTextBox
            .Text = ""
            .Text = WriteReport.ToString
            .SelectAll()
            ' These stops apply to the whole text; the selections below override them for each
            ' section.
            .SelectionTabs = {300, 400, 450}
            ' Selects from the heading "Substance" up to the heading "Results", so both headings
            ' must appear in the report text.
            .Select(.Find("Substance"), .Find("Results") - .Find("Substance"))
            .SelectionTabs = {100, 200, 300, 400, 500, 650, 700, 850, 1000}
            .Select(.Find("Level III"), .Find("Level IV") - .Find("Level III"))
            .SelectionTabs = {70, 140, 210, 280, 370, 520, 590, 750, 850}
            ' The length passed is the whole text length, which runs past the end, so the
            ' selection reaches the last character.
            .Select(.Find("Level IV"), .Text.Length)
            .SelectionTabs = {100, 200, 300, 400, 500, 650, 700, 850, 1000}
            .SelectAll()
            .SelectionFont = New Font("Courier New", 9, FontStyle.Regular)
        End With

        ' Setting these indexes raises the SelectedIndexChanged handlers, which reload each
        ' chart's points and axis title.
        OutputComboBox.SelectedIndex = 0
        EmissionComboBox.SelectedIndex = 0
        ' At least one time point must pass the NewStudy(i) > 0 test, since setting index 0 on an
        ' empty ComboBox throws ArgumentOutOfRangeException; the resulting redraw replaces the pie
        ' data set by DrawPieChart.
        TimePointComboBox.SelectedIndex = 0

        ' Adds columns each time it runs, so it is called only once, from Load.
        CreateMackayIIIDataGrid()

        If NewStudy.SubstanceData.UseSPT Then
            EmissionTextBox.Text = "By user entered emmision data of water and soil is modified to consider the effect of a sewage water treatment " &
                "plant (SPT)."
        Else
            EmissionTextBox.Text = "By user entered emmision data is used. The effect of a sewage water treatment plant (SPT) on the emission of water and soil " &
                "is not considered."
        End If

    End Sub

    ''' <summary>
    ''' Copies the absolute and relative emission tables into form-level arrays, so that
    ''' EmissionCheckedListBox_SelectedIndexChanged can pass them to Maximum to find the peak of
    ''' each column.
    ''' </summary>
    Public Sub LearnEmissionData()

        For i = 0 To NewStudy.SubstanceData.NumEmissionData - 1
            For j = 0 To 6
                EmissionData(i, j) = NewStudy.SubstanceData(i, j)
                relEmissionData(i, j) = NewStudy.SubstanceData.relEmission(i, j)
            Next
        Next

    End Sub

    ''' <summary>
    ''' Builds a read-only grid with one time column and one column per compartment, adding a row
    ''' only for time points that pass the same test used for TimePointComboBox. Each column is
    ''' coloured like its line chart series.
    ''' </summary>
    Public Sub CreateMackayIIIDataGrid()

        With MackayIIIDataGridView
            ' Column 0 is time, so compartment i ends up in column i + 1 and the grid has seven
            ' columns.
            .Columns.Add("spTime", "Time (a)")

            For i = 0 To 5
                .Columns.Add("Compartment" & (i + 1).ToString, CompartmentNames(i) & " (%)")
                .Columns(i).DefaultCellStyle.Font() = New System.Drawing.Font("Arial", 10, FontStyle.Regular)
            Next

            ' The loop above covered columns 0 to 5, so this sets the font of the last compartment
            ' column.
            .Columns(6).DefaultCellStyle.Font() = New System.Drawing.Font("Arial", 10, FontStyle.Regular)
            .ColumnHeadersDefaultCellStyle.BackColor = Color.White
            .ColumnHeadersDefaultCellStyle.Font() = New System.Drawing.Font("Arial", 10, FontStyle.Regular)

            For j = 1 To 6
                Select Case j
                    Case 1
                        .Columns(j).DefaultCellStyle.BackColor = Color.LightBlue
                    Case 2
                        .Columns(j).DefaultCellStyle.BackColor = Color.Blue
                        .Columns(j).DefaultCellStyle.ForeColor = Color.White
                    Case 3
                        .Columns(j).DefaultCellStyle.BackColor = Color.Brown
                        .Columns(j).DefaultCellStyle.ForeColor = Color.White
                    Case 4
                        .Columns(j).DefaultCellStyle.BackColor = Color.SaddleBrown
                        .Columns(j).DefaultCellStyle.ForeColor = Color.White
                    Case 5
                        .Columns(j).DefaultCellStyle.BackColor = Color.DarkGray
                        .Columns(j).DefaultCellStyle.ForeColor = Color.White
                    Case 6
                        .Columns(j).DefaultCellStyle.BackColor = Color.ForestGreen
                        .Columns(j).DefaultCellStyle.ForeColor = Color.White
                End Select
            Next


            For i = 0 To NewStudy.SubstanceData.NumEmissionData - 1
                If NewStudy(i) > 0 Then
                    Dim k As Integer = .Rows.Add()
                    .Item(0, k).Value = NewStudy.SubstanceData(i, 0).ToString
                    For j = 1 To 6
                        ' Values are shown with three decimals; row k of the grid matches emission
                        ' row i only for rows that pass the test.
                        .Item(j, k).Value = SteadyState(i, j).ToString("0.000")
                    Next
                End If
            Next


            .AllowUserToOrderColumns = False
            .AllowUserToResizeColumns = True
            .AllowUserToResizeRows = True
            .BorderStyle = BorderStyle.None
            .ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.Single
            .RowHeadersBorderStyle = DataGridViewHeaderBorderStyle.None
            .RowHeadersVisible = False

            .AllowUserToAddRows = False
            ' In Fill mode the columns share the grid width, and the minimum width lets the
            ' compartment columns shrink to 10 pixels.
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
            For j = 1 To .Columns.Count - 1
                .Columns(j).MinimumWidth = 10
            Next

            .ReadOnly = True

        End With

    End Sub

    ''' <summary>
    ''' Draws one line series per compartment from the absolute emission table, with time on the X
    ''' axis from 0 to ObsTime. Series colours and chart size are copied from ResultChart, so
    ''' DrawMackayIVChart must run first.
    ''' </summary>
    Public Sub DrawEmissionChart()

        With EmissionChart
            .ChartAreas.Clear()
            .ChartAreas.Add("0")
            .Series.Clear()
            .Titles.Clear()

            .ChartAreas(0).AxisX.Minimum = 0
            .ChartAreas(0).AxisX.Maximum = NewStudy.SubstanceData.ObsTime
            .ChartAreas(0).AxisY.Minimum = 0

            .ChartAreas(0).AxisX.Title = "Time (a)"
            .ChartAreas(0).AxisY.Title = "Emission"
            Dim font As Font = New Font("Arial", 16)

            .ChartAreas(0).AxisX.TitleFont = font
            .ChartAreas(0).AxisY.TitleFont = font


            .ChartAreas(0).AxisX.LabelStyle.Font() = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
            .ChartAreas(0).AxisY.LabelStyle.Font() = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)

            For j = 0 To 5
                .Series.Add(New DataVisualization.Charting.Series(CompartmentNames(j)))
                .Series(j).ChartType = DataVisualization.Charting.SeriesChartType.Line
                .Series(j).BorderWidth = 3
                .Series(j).IsVisibleInLegend = True
                ' Series j takes the colour of ResultChart series j, so compartment colours match
                ' across the charts.
                .Series(j).Color = ResultChart.Series(j).Color
            Next

            For i = 0 To NewStudy.SubstanceData.NumEmissionData - 1
                For j = 0 To 5
                    .Series(j).Points.AddXY(NewStudy.SubstanceData(i, 0), NewStudy.SubstanceData(i, j + 1))
                Next
            Next


            ' Gives the saved and printed images of the two line charts the same size.
            .Size = ResultChart.Size

        End With
    End Sub

    ''' <summary>
    ''' Builds a single pie series with one slice per compartment and the same colours as
    ''' ResultChart. The slice values here come from SteadyState row 1;
    ''' TimePointComboBox_SelectedIndexChanged replaces them whenever a time point is chosen.
    ''' </summary>
    Public Sub DrawPieChart()

        With ResultPieChart

            If .Series.Count > 0 Then
                .Series.Clear()
            End If

            If .Titles.Count > 0 Then
                .Titles.Clear()
            End If

            'Erzeuge Charts
            .ChartAreas.Clear()
            .ChartAreas.Add("0")
            .Series.Add("1")

            .Series(0).ChartType = DataVisualization.Charting.SeriesChartType.Pie


            For i = 1 To 6
                ' Slice i - 1 holds column i of SteadyState, because column 0 is not a
                ' compartment.
                .Series(0).Points.AddXY(CompartmentNames(i - 1), SteadyState(1, i))

                .Series(0).Points(i - 1).Color = ResultChart.Series(i - 1).Color

            Next

            ' Turns off slice labels on the pie.
            .Series(0)("PieLabelStyle") = "Disabled"

        End With

    End Sub


    '****************************************************************
    Public Sub DrawMackayIVChart()

        With ResultChart
            .ChartAreas.Clear()
            .ChartAreas.Add("0")
            .Series.Clear()
            .Titles.Clear()

            .ChartAreas(0).AxisX.Minimum = 0
            .ChartAreas(0).AxisX.Maximum = NewStudy.SubstanceData.ObsTime
            .ChartAreas(0).AxisY.Minimum = 0

            .ChartAreas(0).AxisX.Title = "Time (a)"
            .ChartAreas(0).AxisY.Title = "Residue"
            Dim font As Font = New Font("Arial", 16)

            .ChartAreas(0).AxisX.TitleFont = font
            .ChartAreas(0).AxisY.TitleFont = font


            .ChartAreas(0).AxisX.LabelStyle.Font() = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
            .ChartAreas(0).AxisY.LabelStyle.Font() = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)

            For j = 0 To 5
                ' Each series is named after its compartment, which lets the checked-list handler
                ' find it by name.
                .Series.Add(New DataVisualization.Charting.Series(CompartmentNames(j)))
                .Series(j).ChartType = DataVisualization.Charting.SeriesChartType.Line
                .Series(j).BorderWidth = 3
                .Series(j).IsVisibleInLegend = True

            Next

            ' The data grid column colours in CreateMackayIIIDataGrid repeat these colours by hand,
            ' so change both together.
            .Series(0).Color = Color.LightBlue 'Air
            .Series(1).Color = Color.Blue 'Water
            .Series(2).Color = Color.Brown 'Soil
            .Series(3).Color = Color.SaddleBrown 'Sediment
            .Series(4).Color = Color.DarkGray 'Susp. sediment
            .Series(5).Color = Color.ForestGreen 'Biota

            ' Each result row adds one point to every series, with time from column 0 as X and the
            ' compartment value from column j + 1 as Y.
            For i = 0 To NewStudy.EntriesResult - 1
                For j = 0 To 5
                    .Series(j).Points.AddXY(Result(i, 0), Result(i, j + 1))
                Next

            Next

        End With

    End Sub

    ''' <summary>
    ''' Shows the main form again before closing; FormClosing then re-enables it as well.
    ''' </summary>
    Private Sub CancButton_Click(sender As Object, e As EventArgs) Handles CancButton.Click

        MainForm.Enabled = True
        MainForm.Show()
        Me.Close()

    End Sub

    ''' <summary>
    ''' Clears every series and refills it from Result for Absolute or from relResult for Relative,
    ''' and changes the axis title to match. The Y maximum is left as it is, because only
    ''' CompartmentsCheckedListBox_SelectedIndexChanged sets it.
    ''' </summary>
    Private Sub OutputComboBox_SelectedIndexChanged(sender As Object, e As EventArgs) Handles OutputComboBox.SelectedIndexChanged

        With ResultChart
            ' An index of -1 means nothing is selected, and the chart is then left unchanged.
            If OutputComboBox.SelectedIndex >= 0 Then
                If OutputComboBox.SelectedIndex = 0 Then  'Absolute Values
                    .ChartAreas(0).AxisY.Title = "Residue"
                    For j = 0 To 5 'every Compartment Series
                        .Series(j).Points.Clear()
                        For i = 0 To NewStudy.EntriesResult - 1
                            .Series(j).Points.AddXY(Result(i, 0), Result(i, j + 1))
                        Next
                    Next
                Else 'Relative Values
                    .ChartAreas(0).AxisY.Title = "Residue (%)"
                    For j = 0 To 5 'every Compartment Series
                        .Series(j).Points.Clear()
                        For i = 0 To NewStudy.EntriesResult - 1
                            .Series(j).Points.AddXY(relResult(i, 0), relResult(i, j + 1))
                        Next
                    Next
                End If
            End If
        End With

    End Sub

    ''' <summary>
    ''' Saves whatever the selected tab shows: the report as plain text on tab 3, otherwise the
    ''' chart of tabs 0 to 2 as a JPEG image.
    ''' </summary>
    Private Sub SpeichernToolStripButton_Click(sender As Object, e As EventArgs) Handles SpeichernToolStripButton.Click

        Dim dialog As New SaveFileDialog
        Dim sFNumP As String = ""
        ' Base name of location, today's date and substance; ReplaceSpaces is applied to it before
        ' use.
        sFNumP = MainForm.LocationComboBox.SelectedItem + "_" + Date.Today.ToString("yyyyMMdd") + "_" + MainForm.SubstanceComboBox.SelectedItem

        If ResultTabControl.SelectedIndex = 3 Then  'Report information
            dialog.Filter = "txt files (*.txt)|*.txt"
            dialog.FilterIndex = 2
            dialog.FileName = ReplaceSpaces(sFNumP) + "_Report"

            If dialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
                ' Writes the text without its RTF formatting.
                ReportRichTextBox.SaveFile(dialog.FileName, RichTextBoxStreamType.PlainText)
                RememberMyLastPath = System.IO.Path.GetDirectoryName(dialog.FileName)
            End If

        Else
            dialog.Filter = "jpeg files (*.jpeg)|*.jpeg"
            dialog.FilterIndex = 2 'Image.jpeg

            ' Adds the text of the selected tab and the selected option of that chart's combo box,
            ' so one view gets a different file name from another view of the same chart.
            sFNumP = sFNumP & ResultTabControl.TabPages(ResultTabControl.SelectedIndex).Text
            Select Case ResultTabControl.SelectedIndex
                Case 0
                    sFNumP = sFNumP + "_" + EmissionComboBox.SelectedItem
                Case 1
                    sFNumP = sFNumP + "_" + TimePointComboBox.SelectedItem
                Case 2
                    sFNumP = sFNumP + "_" + OutputComboBox.SelectedItem
            End Select

            dialog.FileName = ReplaceSpaces(sFNumP)

            If dialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
                ' The chart is rendered as JPEG bytes into memory, decoded into a Bitmap, and that
                ' Bitmap is written to the chosen file.
                Using ms As New System.IO.MemoryStream()
                    Select Case ResultTabControl.SelectedIndex
                        Case 0
                            EmissionChart.SaveImage(ms, DataVisualization.Charting.ChartImageFormat.Jpeg)
                        Case 1  'PieChart
                            ResultPieChart.SaveImage(ms, DataVisualization.Charting.ChartImageFormat.Jpeg)
                        Case 2 'Chart
                            ResultChart.SaveImage(ms, DataVisualization.Charting.ChartImageFormat.Jpeg)
                    End Select
                    Using bmpTemp As New Bitmap(ms)
                        bmpTemp.Save(dialog.FileName)
                    End Using
                End Using

                RememberMyLastPath = System.IO.Path.GetDirectoryName(dialog.FileName)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Reloads the six emission series from either the absolute table or the relEmission table and
    ''' sets the axis title to match; an index of -1 leaves the chart as it is.
    ''' </summary>
    Private Sub EmissionComboBox_SelectedIndexChanged(sender As Object, e As EventArgs) Handles EmissionComboBox.SelectedIndexChanged

        With EmissionChart
            If EmissionComboBox.SelectedIndex >= 0 Then
                If EmissionComboBox.SelectedIndex = 0 Then  'Absolute Values
                    .ChartAreas(0).AxisY.Title = "Emission"

                    For j = 0 To 5 'every Compartment Series
                        .Series(j).Points.Clear()
                        For i = 0 To NewStudy.SubstanceData.NumEmissionData - 1
                            .Series(j).Points.AddXY(NewStudy.SubstanceData(i, 0), NewStudy.SubstanceData(i, j + 1))
                        Next
                    Next
                Else 'Relative Values
                    .ChartAreas(0).AxisY.Title = "Emission (%)"

                    For j = 0 To 5 'every Compartment Series
                        .Series(j).Points.Clear()
                        For i = 0 To NewStudy.SubstanceData.NumEmissionData - 1
                            .Series(j).Points.AddXY(NewStudy.SubstanceData.relEmission(i, 0), NewStudy.SubstanceData.relEmission(i, j + 1))
                        Next
                    Next
                End If
            End If
        End With
    End Sub


    ''' <summary>
    ''' Refills the pie with one value per compartment from the SteadyState row of the chosen time
    ''' point, keeping the slice colours in step with ResultChart.
    ''' </summary>
    Private Sub TimePointComboBox_SelectedIndexChanged(sender As Object, e As EventArgs) Handles TimePointComboBox.SelectedIndexChanged

        With ResultPieChart

            If TimePointComboBox.SelectedIndex >= 0 Then

                .Series(0).Points.Clear()

                For i = 1 To 6
                    ' The chosen label is looked up in TimePointNames, and because
                    ' TimePointNames(i) was filled for emission row i, the position found is used
                    ' directly as the SteadyState row.
                    .Series(0).Points.AddXY(CompartmentNames(i - 1),
                                            SteadyState(FindIndex(TimePointComboBox.SelectedItem,
                                            TimePointNames,
                                            NewStudy.SubstanceData.NumEmissionData - 1),
                                            i))

                    .Series(0).Points(i - 1).Color = ResultChart.Series(i - 1).Color
                Next

            End If

        End With

    End Sub

    ''' <summary>
    ''' Writes every view of every chart, plus the report, into one chosen folder. For each chart it
    ''' steps through all options of its combo box, so the SelectedIndexChanged handler redraws the
    ''' chart before each SaveImage, and it then restores the option the user had chosen.
    ''' </summary>
    Private Sub SaveAllToolStripButton1_Click(sender As Object, e As EventArgs) Handles SaveAllToolStripButton1.Click

        Dim dialog As New FolderBrowserDialog
        Dim sPath As String = ""
        Dim sFNumP As String = ""

        ' Starts from the folder of the last save; an empty value leaves the dialog's default
        ' folder.
        dialog.SelectedPath = RememberMyLastPath

        'Create Filename StockLocation_SubstanceNr_Date_ImageType_SecondChoosenName.jpeg
        sFNumP = MainForm.LocationComboBox.SelectedItem + "_" + MainForm.SubstanceComboBox.SelectedItem + "_" + Date.Today.ToString("yyyyMMdd") + "_"

        ' File names here put the substance before the date, while SpeichernToolStripButton_Click
        ' puts the date before the substance.
        If dialog.ShowDialog = Windows.Forms.DialogResult.OK Then

            ' Holds the user's selection so that it can be set back after the loop.
            Dim Rescue As Integer = EmissionComboBox.SelectedIndex
            For i = 0 To EmissionComboBox.Items.Count - 1
                ' With the two options Absolute and Relative this writes two files ending in
                ' _Absolute.jpeg and _Relative.jpeg; the pie loop below writes one file per time
                ' point.
                EmissionComboBox.SelectedIndex = i
                sPath = dialog.SelectedPath & IO.Path.DirectorySeparatorChar & ReplaceSpaces(sFNumP & TabPage4.Text) & "_" & EmissionComboBox.SelectedItem & ".jpeg"

                Using ms As New IO.MemoryStream()
                    EmissionChart.SaveImage(ms, DataVisualization.Charting.ChartImageFormat.Jpeg)
                    Using bmpTemp As New Bitmap(ms)
                        bmpTemp.Save(sPath)
                    End Using
                End Using
            Next
            EmissionComboBox.SelectedIndex = Rescue

            Rescue = TimePointComboBox.SelectedIndex
            For i = 0 To TimePointComboBox.Items.Count - 1
                TimePointComboBox.SelectedIndex = i
                sPath = dialog.SelectedPath & IO.Path.DirectorySeparatorChar & ReplaceSpaces(sFNumP & TabPage1.Text) &
                    "_" & TimePointComboBox.SelectedItem & ".jpeg"
                Using ms As New IO.MemoryStream()
                    ResultPieChart.SaveImage(ms, DataVisualization.Charting.ChartImageFormat.Jpeg)
                    Using bmpTemp As New Bitmap(ms)
                        bmpTemp.Save(sPath)
                    End Using
                End Using
            Next
            TimePointComboBox.SelectedIndex = Rescue

            Rescue = OutputComboBox.SelectedIndex
            For i = 0 To OutputComboBox.Items.Count - 1
                OutputComboBox.SelectedIndex = i
                sPath = dialog.SelectedPath & IO.Path.DirectorySeparatorChar & ReplaceSpaces(sFNumP & TabPage2.Text) &
                    "_" & OutputComboBox.SelectedItem & ".jpeg"
                Using ms As New IO.MemoryStream()
                    ResultChart.SaveImage(ms, DataVisualization.Charting.ChartImageFormat.Jpeg)
                    Using bmpTemp As New Bitmap(ms)
                        bmpTemp.Save(sPath)
                    End Using
                End Using
            Next
            OutputComboBox.SelectedIndex = Rescue

            'ReportText
            sPath = dialog.SelectedPath & "\" & ReplaceSpaces(sFNumP) & "Report.txt"
            ' sFNumP already ends in an underscore, so the report file name ends in _Report.txt.
            ReportRichTextBox.SaveFile(sPath, RichTextBoxStreamType.PlainText)

            RememberMyLastPath = dialog.SelectedPath

        End If
    End Sub

    ''' <summary>
    ''' Landscape is set before the dialog opens, so the dialog starts with that orientation.
    ''' </summary>
    Private Sub DruckenToolStripButton_Click(sender As Object, e As EventArgs) Handles DruckenToolStripButton.Click

        PrintDocument1.DefaultPageSettings.Landscape = True
        PrintDialog1.Document = PrintDocument1

        If PrintDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            PrintDocument1.Print()
        End If

    End Sub

    ''' <summary>
    ''' Runs once per print job before the first page: it copies the report lines into sData and
    ''' resets the read position, so every job starts from the first line.
    ''' </summary>
    Private Sub PrintDocument1_BeginPrint(sender As System.Object, e As System.Drawing.Printing.PrintEventArgs) Handles PrintDocument1.BeginPrint

        iArraySize = 0
        iOffset = 0
        iPageNum = 0

        ' This buffer is filled from the report text even when a chart tab is printed; PrintPage
        ' then does not use it.
        For Each Line In ReportRichTextBox.Lines

            sData(iArraySize) = Line
            iArraySize += 1

        Next

    End Sub

    ''' <summary>
    ''' On the report tab it prints lines from iOffset until the next line would cross the bottom
    ''' margin, and it asks for another page while lines remain. On other tabs it prints the chart
    ''' image once, without a second page.
    ''' </summary>
    Private Sub PrintDocument1_PrintPage(sender As System.Object, e As System.Drawing.Printing.PrintPageEventArgs) Handles PrintDocument1.PrintPage

        If ResultTabControl.SelectedIndex = 3 Then

            Dim yPos As Single
            Dim xPos As Single
            Dim spText As Single
            Dim font As System.Drawing.Font
            Dim printBrush As System.Drawing.Brush
            xPos = e.MarginBounds.Left
            yPos = e.MarginBounds.Top
            printBrush = New SolidBrush(ReportRichTextBox.ForeColor)
            font = ReportRichTextBox.Font

            ' Line height in the printer's units; it is used both for the stepping between lines
            ' and for the test at the bottom margin.
            spText = ReportRichTextBox.Font.GetHeight(e.Graphics)

            iPageNum += 1

            ' For example, with a top margin of 100, a bottom margin of 1000 and a line height of
            ' 15, lines start at 100, 115, up to 970, so 59 lines fit; a report of 130 lines
            ' prints on three pages of 59, 59 and 12 lines.
            While (yPos + spText < e.MarginBounds.Bottom And iOffset < iArraySize)
                e.Graphics.DrawString(sData(iOffset), font, printBrush, xPos, yPos)
                iOffset += 1
                yPos += spText
            End While

            ' iOffset keeps its value between calls, so the next PrintPage continues from the
            ' first line that has not been printed.
            If (iOffset < iArraySize) Then
                e.HasMorePages = True
            End If
            printBrush.Dispose()

        Else

            Using ms As New System.IO.MemoryStream

                Select Case ResultTabControl.SelectedIndex
                    Case 0
                        EmissionChart.SaveImage(ms, DataVisualization.Charting.ChartImageFormat.Jpeg)
                    Case 1  'PieChart
                        ResultPieChart.SaveImage(ms, DataVisualization.Charting.ChartImageFormat.Jpeg)
                    Case 2 'Chart
                        ResultChart.SaveImage(ms, DataVisualization.Charting.ChartImageFormat.Jpeg)
                End Select

                ' The chart is drawn at the page origin, not inside the margins.
                Using bmpTemp As New Bitmap(ms)
                    e.Graphics.DrawImage(bmpTemp, 0, 0)
                End Using

            End Using

        End If
    End Sub

    ''' <summary>
    ''' On the report tab it copies the selected text as both RTF and plain text, so the pasting
    ''' program can pick a format; on other tabs it copies the chart of that tab as an image.
    ''' </summary>
    Private Sub KopierenToolStripButton_Click(sender As Object, e As EventArgs) Handles KopierenToolStripButton.Click

        If ResultTabControl.SelectedIndex = 3 Then  'Report
            Dim ReportData As New DataObject
            ReportData.SetText(ReportRichTextBox.SelectedRtf, TextDataFormat.Rtf)
            ReportData.SetText(ReportRichTextBox.SelectedText, TextDataFormat.Text)
            ' True keeps the data on the clipboard after the application exits.
            Clipboard.SetDataObject(ReportData, True)
        Else

            Using ms As New System.IO.MemoryStream

                Select Case ResultTabControl.SelectedIndex
                    Case 0
                        EmissionChart.SaveImage(ms, DataVisualization.Charting.ChartImageFormat.Jpeg)
                    Case 1  'PieChart
                        ResultPieChart.SaveImage(ms, DataVisualization.Charting.ChartImageFormat.Jpeg)
                    Case 2 'Chart
                        ResultChart.SaveImage(ms, DataVisualization.Charting.ChartImageFormat.Jpeg)
                End Select

                Using bmpTemp As New Bitmap(ms)
                    ' A Bitmap decoded from a stream depends on that stream, so a copy is placed
                    ' on the clipboard before the stream is disposed.
                    Clipboard.SetImage(New Bitmap(bmpTemp))
                End Using

            End Using

        End If

    End Sub

    ''' <summary>
    ''' Runs after key and mouse release as well as selection changes, so GetItemChecked reads the
    ''' check state after the click or key press. It shows only the checked series and sets the Y
    ''' maximum from the highest peak among them.
    ''' </summary>
    Private Sub CompartmentsCheckedListBox_SelectedIndexChanged(sender As Object, e As EventArgs) _
                                                Handles CompartmentsCheckedListBox.SelectedIndexChanged, CompartmentsCheckedListBox.KeyUp, CompartmentsCheckedListBox.MouseUp
        Dim Maxy1 As Double = 0
        Dim Max_ As Double = 0

        With CompartmentsCheckedListBox
            For i = 0 To .Items.Count - 1

                ' Each list item i is matched to the series of the same compartment name.
                ResultChart.Series(CompartmentNames(i)).Enabled = .GetItemChecked(i)

                If ResultChart.Series(CompartmentNames(i)).Enabled Then

                    If OutputComboBox.SelectedIndex = 0 Then
                        ' Element 1 of what Maximum returns for column i + 1 over all result rows
                        ' is taken as that compartment's peak, from absolute or relative data
                        ' according to OutputComboBox.
                        Max_ = Maximum(Result, 0, NewStudy.EntriesResult - 1, (i + 1))(1)
                        If Maxy1 < Max_ Then
                            ' The maximum is raised only when a larger peak appears. For example,
                            ' peaks of 3.2 and 7.6 set it to CInt(3.7) = 4 and then to CInt(8.1) =
                            ' 8; if no item is checked, the previous maximum is kept.
                            ResultChart.ChartAreas(0).AxisY.Maximum = CInt(Max_ + 0.5)
                            Maxy1 = Max_
                        End If
                    Else
                        Max_ = Maximum(relResult, 0, NewStudy.EntriesResult - 1, (i + 1))(1)
                        If Maxy1 < Max_ Then
                            ResultChart.ChartAreas(0).AxisY.Maximum = CInt(Max_ + 0.5)
                            Maxy1 = Max_
                        End If
                    End If

                End If
            Next
        End With

    End Sub

    ''' <summary>
    ''' Works like CompartmentsCheckedListBox_SelectedIndexChanged, but for EmissionChart, taking
    ''' its peaks from the arrays filled by LearnEmissionData.
    ''' </summary>
    Private Sub EmissionCheckedListBox_SelectedIndexChanged(sender As Object, e As EventArgs) _
                                                Handles EmissionCheckedListBox.SelectedIndexChanged, EmissionCheckedListBox.KeyUp, EmissionCheckedListBox.MouseUp
        Dim Maxy1 As Double = 0
        Dim Max_ As Double = 0

        With EmissionCheckedListBox
            For i = 0 To .Items.Count - 1

                EmissionChart.Series(CompartmentNames(i)).Enabled = .GetItemChecked(i)

                If EmissionChart.Series(CompartmentNames(i)).Enabled Then

                    If EmissionComboBox.SelectedIndex = 0 Then
                        ' EmissionComboBox decides whether the absolute or the relative copy is
                        ' searched, so that the axis matches the data being plotted.
                        Max_ = Maximum(EmissionData, 0, NewStudy.SubstanceData.NumEmissionData - 1, (i + 1))(1)
                        If Maxy1 < Max_ Then
                            EmissionChart.ChartAreas(0).AxisY.Maximum = CInt(Max_ + 0.5)
                            Maxy1 = Max_
                        End If
                    Else
                        Max_ = Maximum(relEmissionData, 0, NewStudy.SubstanceData.NumEmissionData - 1, (i + 1))(1)
                        If Maxy1 < Max_ Then
                            EmissionChart.ChartAreas(0).AxisY.Maximum = CInt(Max_ + 0.5)
                            Maxy1 = Max_
                        End If
                    End If

                End If
            Next
        End With

    End Sub

End Class
