Imports System.Drawing.Printing
Imports System.Windows.Forms.DataVisualization.Charting

Public Class ResultFormTests

    <Fact>
    Public Sub ResultWindowShowsChartsTableAndReport()
        Dim results As ResultForm = CalculatedResultForm()

        Assert.Equal(6, results.ResultChart.Series.Count)
        For j = 0 To 5
            Assert.Equal(NewStudy.EntriesResult, results.ResultChart.Series(j).Points.Count)
            Assert.Equal(2, results.EmissionChart.Series(j).Points.Count)
            Assert.Equal(SteadyState(0, j + 1), results.ResultPieChart.Series(0).Points(j).YValue)
        Next
        Assert.Equal(2, results.MackayIIIDataGridView.RowCount)
        Assert.Contains("Level III steady state distributions", results.ReportRichTextBox.Text)
        Assert.Contains("Lindane", results.ReportRichTextBox.Text)
        Assert.Contains("Area" & vbTab & "km2" & vbTab & "40000" & vbTab, results.ReportRichTextBox.Lines)
        ' The area under the curve ends at the last row of the run.
        Dim area() As Double = AUC(Result, 0, NewStudy.EntriesResult - 1, 6)
        Assert.Contains("AUC" & vbTab & String.Concat(area.Skip(1).Select(Function(a) a.ToString("0.000") & vbTab)), results.ReportRichTextBox.Lines)

        Using jpeg As New IO.MemoryStream
            results.ResultChart.SaveImage(jpeg, ChartImageFormat.Jpeg)
            jpeg.Position = 0
            Using picture As Drawing.Image = Drawing.Image.FromStream(jpeg)
                Assert.Equal(Drawing.Imaging.ImageFormat.Jpeg.Guid, picture.RawFormat.Guid)
                Assert.Equal(results.ResultChart.Size, picture.Size)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ChartsFollowTheChosenViews()
        Dim results As ResultForm = CalculatedResultForm()
        Dim chart As Chart = results.ResultChart

        results.OutputComboBox.SelectedIndex = 1
        Dim i As Integer = NewStudy.EntriesResult \ 2
        Assert.Equal(100, Enumerable.Range(0, 6).Sum(Function(j) chart.Series(j).Points(i).YValue), 6)
        Assert.Equal("Residue (%)", chart.ChartAreas(0).AxisY.Title)

        results.CompartmentsCheckedListBox.SetItemChecked(1, False)
        results.CompartmentsCheckedListBox.SelectedIndex = 1
        Assert.False(chart.Series("Water").Enabled)
        Assert.True(chart.Series("Soil").Enabled)

        ' The space key checks the selected compartment again.
        results.ResultTabControl.SelectedIndex = 2
        Dim list As CheckedListBox = results.CompartmentsCheckedListBox
        For Each key In {&H100, &H102, &H101}
            list.WindowTarget.OnMessage(Message.Create(list.Handle, key, New IntPtr(Keys.Space), IntPtr.Zero))
        Next
        Assert.True(chart.Series("Water").Enabled)

        results.EmissionComboBox.SelectedIndex = 1
        Assert.Equal(NewStudy.SubstanceData.relEmission(1, 2), results.EmissionChart.Series(1).Points(1).YValue)

        results.TimePointComboBox.SelectedIndex = 1
        Assert.Equal(SteadyState(1, 3), results.ResultPieChart.Series(0).Points(2).YValue)

        ' A time point without emission is left out of the list and the table.
        results = CalculatedResultForm({0, 10, 10, 0, 0, 0, 0}, {1, 0, 0, 0, 0, 0, 0}, {2, 10, 10, 5, 0, 0, 0})
        Assert.Equal({"0", "2"}, results.TimePointComboBox.Items.Cast(Of String)())
        Assert.Equal("2", results.MackayIIIDataGridView.Item(0, 1).Value)
        results.TimePointComboBox.SelectedIndex = 1
        Assert.Equal(SteadyState(2, 3), results.ResultPieChart.Series(0).Points(2).YValue)
    End Sub

    <Fact>
    Public Sub PrintAndCopyTakeTheCurrentTab()
        Dim results As ResultForm = CalculatedResultForm()
        Dim document As New PageDocument
        results.PrintDocument1 = document

        results.ResultTabControl.SelectedIndex = 2
        Assert.Equal(1, document.PrintPages())

        results.ResultTabControl.SelectedIndex = 3
        Assert.True(document.PrintPages() > 1)

        Clipboard.Clear()
        results.ResultTabControl.SelectedIndex = 1
        results.KopierenToolStripButton.PerformClick()
        Assert.True(Clipboard.ContainsImage())

        results.ResultTabControl.SelectedIndex = 3
        results.ReportRichTextBox.Select(0, 40)
        results.KopierenToolStripButton.PerformClick()
        Assert.Contains("StockPollutionModel", Clipboard.GetText())
    End Sub

    ' Raises the print events as Print does, on a landscape A4 bitmap, so no printer is needed.
    Private Class PageDocument
        Inherits PrintDocument

        Public Function PrintPages() As Integer
            OnBeginPrint(New PrintEventArgs)
            Dim page As PrintPageEventArgs
            Do
                page = New PrintPageEventArgs(Drawing.Graphics.FromImage(New Drawing.Bitmap(1169, 827)),
                                              New Drawing.Rectangle(100, 100, 969, 627), New Drawing.Rectangle(0, 0, 1169, 827), Nothing)
                OnPrintPage(page)
                PrintPages += 1
            Loop While page.HasMorePages
        End Function

    End Class

    <Fact>
    Public Sub CancelOrClosingEnablesTheMainFormAgain()
        Dim results As ResultForm = CalculatedResultForm()
        Dim main As MainForm = My.MyProject.Forms.MainForm

        results.CancButton.PerformClick()

        Assert.True(results.IsDisposed)
        Assert.True(main.Enabled)

        main.CalButton.PerformClick()
        Assert.False(main.Enabled)
        My.MyProject.Forms.ResultForm.Close()
        Assert.True(main.Enabled)
    End Sub

End Class
