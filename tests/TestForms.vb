''' <summary>
''' Opens the program's forms as it does itself, through their default instances, with the
''' database that the build copies beside the tests.
''' </summary>
Friend Module TestForms

    ''' <summary>
    ''' A new MainForm, shown so that its Load reads the shipped database.
    ''' </summary>
    Function LoadedMainForm() As MainForm
        SourcePath = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "StockPoll.sqlite")
        My.MyProject.Forms.MainForm = Nothing
        Dim main As MainForm = My.MyProject.Forms.MainForm
        main.Show()
        Application.DoEvents()
        Return main
    End Function

    ''' <summary>
    ''' The given emission rows, or by default two rows one year apart into air and water, then
    ''' Calculate.
    ''' </summary>
    Function CalculatedResultForm(ParamArray rows As Object()()) As ResultForm
        Dim main As MainForm = LoadedMainForm()
        If rows.Length = 0 Then rows = {New Object() {0, 10, 10, 0, 0, 0, 0}, New Object() {1, 10, 10, 5, 0, 0, 0}}
        For Each row In rows
            main.EmissionDataGridView.Rows.Add(row)
        Next
        My.MyProject.Forms.ResultForm = Nothing
        main.CalButton.PerformClick()
        Application.DoEvents()
        Return My.MyProject.Forms.ResultForm
    End Function

End Module
