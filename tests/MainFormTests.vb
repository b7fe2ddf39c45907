Public Class MainFormTests

    Private Shared Function GridValue(ByVal grid As DataGridView, ByVal parameter As String) As Object
        For Each row As DataGridViewRow In grid.Rows
            If CStr(row.Cells(0).Value) = parameter Then Return row.Cells(2).Value
        Next
        Return Nothing
    End Function

    <Fact>
    Public Sub LoadFillsScenariosAndSubstancesFromTheDatabase()
        Dim main As MainForm = LoadedMainForm()

        Assert.Equal(3, main.LocationComboBox.Items.Count)
        Assert.Equal(3, main.SubstanceComboBox.Items.Count)
        Assert.Equal(16, main.EnvDataGridView.RowCount)
        Assert.Equal(40000.0, GridValue(main.EnvDataGridView, "Area"))
        Assert.Equal(12, main.SubDataGridView.RowCount)
        Assert.Equal(290.83, GridValue(main.SubDataGridView, "Molar mass"))

        main.LocationComboBox.SelectedIndex = 1

        Assert.Equal(16, main.EnvDataGridView.RowCount)
        Assert.Equal(3560000.0, GridValue(main.EnvDataGridView, "Area"))
    End Sub

    <Fact>
    Public Sub PickingASubstanceShowsItsProperties()
        Dim main As MainForm = LoadedMainForm()

        main.SubstanceComboBox.SelectedIndex = 1

        Assert.Equal("Phenanthrene", main.SubstanceComboBox.SelectedItem)
        Assert.Equal(178.23, GridValue(main.SubDataGridView, "Molar mass"))
        Assert.Equal(-99.0, GridValue(main.SubDataGridView, "Henry constant (-99: from Kaw)"))
    End Sub

    <Fact>
    Public Sub EmissionGridPastesAndCopiesThroughTheClipboard()
        Dim main As MainForm = LoadedMainForm()
        Dim grid As DataGridView = main.EmissionDataGridView
        grid.Rows.Add({0, 10, 10, 0, 0, 0, 0})
        grid.Rows.Add({1, 10, 10, 0, 0, 0, 0})

        Clipboard.SetText("2" & vbTab & "7" & vbTab & "8" & vbLf)
        grid.CurrentCell = grid.Item(0, 1)
        main.PasteToolStripMenuItem.PerformClick()

        Assert.Equal({"2", "7", "8", "0"}, {0, 1, 2, 3}.Select(Function(c) CStr(grid.Item(c, 1).Value)))

        main.CopyToolStripMenuItem.PerformClick()

        Dim copied As String = Clipboard.GetText()
        Assert.Contains("Time (a)", copied)
        Assert.Contains("2" & vbTab & "7" & vbTab & "8", copied)
    End Sub

    <Fact>
    Public Sub CalculateBuildsTheStudyAndOpensTheResults()
        Dim results As ResultForm = CalculatedResultForm()
        Dim main As MainForm = My.MyProject.Forms.MainForm

        With NewStudy
            Assert.Equal(40000, .EnvironmentalData.Area)
            Assert.Equal(285, .EnvironmentalData.Temperature)
            Assert.Equal(290.83, .SubstanceData.MolarMass)
            Assert.Equal(229, .SubstanceData.DT50biota)
            Assert.Equal(2, .SubstanceData.NumEmissionData)
            Assert.Equal(1, .SubstanceData.ObsTime)
            Assert.True(.SubstanceData.UseSPT)
            Assert.Equal(36, .EntriesResult)
        End With
        Assert.Equal(100, Enumerable.Range(1, 6).Sum(Function(c) SteadyState(0, c)), 6)
        Assert.True(results.Visible)
        Assert.False(main.Enabled)
    End Sub

    <Fact>
    Public Sub ExitEndsTheProgram()
        Dim main As MainForm = LoadedMainForm()
        Dim reason As CloseReason = CloseReason.None
        AddHandler main.FormClosing, Sub(sender, e) reason = e.CloseReason

        main.ExitToolStripMenuItem.PerformClick()

        Assert.Equal(CloseReason.ApplicationExitCall, reason)
    End Sub

End Class
