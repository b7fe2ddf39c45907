' Windows Forms main window that loads environment locations, substances, substance properties and
' SPT coefficients from an SQLite database, shows them in editable grids, and collects emission
' time series per compartment. At startup, Load builds the grid columns, reads the tables and then
' sets both combo boxes to their first entry, which fires the SelectedIndexChanged handlers that
' fill the Value columns. The name arrays EnvDataParamNames and SubDataParamNames hold each grid
' row's database ParamName at the same index as the row. On Calculate, CreateStudy reads the grids
' back through these names into an Environment, a Substance and a new Study, then runs the
' distribution calculation. Text-file import of tab-separated time/value pairs and clipboard
' copy/paste for the emission grid complete the form.
Imports System.IO

Public Class MainForm

    ''' <summary>
    ''' ParamName of each environment grid row, at the row's index; refilled on every location
    ''' change, so at most 101 parameters fit.
    ''' </summary>
    Dim EnvDataParamNames(100) As String
    ''' <summary>
    ''' Number of rows loaded into SubDataParamNames; CreateStudy passes it as the search length for
    ''' substance lookups.
    ''' </summary>
    Dim NumSubParam As Integer = 0
    Dim SubDataParamNames(100) As String
    Dim NumEnvParam As Integer = 0
    ''' <summary>
    ''' Column name in the Environment table for each location, at the same index as the location in
    ''' LocationComboBox; up to 11 locations fit.
    ''' </summary>
    Dim LocationCol(10) As String
    Dim SPTData(8, 8) As Double
    ''' <summary>
    ''' LogHenry per SPT table row, filled by ReadSPTData; indexes 0 to 8, so at most nine rows are
    ''' held.
    ''' </summary>
    Dim ScaleLogHenry(8) As Double
    ''' <summary>
    ''' LogKow_0 to LogKow_7 per SPT table row (row, column); passed whole to each new Substance in
    ''' CreateStudy.
    ''' </summary>
    Dim SPTvalues(8, 7) As Double

    Dim dateiname As String     'Name der Datei deren Zeitwerte eingelesen werden
    Dim time(1000) As Double    'Zeitwerte
    Dim NumValues As Integer    'Zahl der Zeit/Wert-Paare
    Dim values(1000) As Double  'Messwerte

#Region "Basisblatt"

    ''' <summary>
    ''' The order matters: grid columns must exist before rows are added, and the combo boxes must
    ''' be filled before SelectedIndex is set, because setting it raises the handlers that load the
    ''' Value columns from the database.
    ''' </summary>
    Private Sub MainForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Module1.dbsource = SourcePath                       ' Pfad zur Database festlegen
        DesignEnvDataGrid()                                 ' Datengrid Umweltdaten initialisieren
        DesignSubstanceDataProperties()                     ' Datengrid Stoffdaten properties festlegen
        ReadSPTData()                                       ' Daten für die Kläranlage einlesen
        ReadEnvData()                                       ' Datengrid Umweltdaten befüllen
        ReadSubstanceData()                                 ' Datengrid Stoffdaten befüllen
        Me.LocationComboBox.SelectedIndex = 0               ' Combobox auf den ersten Eintrag setzen
        Me.SubstanceComboBox.SelectedIndex = 0              ' Combobox auf den ersten Eintrag setzen
        Module1.DesignDataGridView(Me.EnvDataGridView)      ' Datengrid Umweltdaten anpassen
        Module1.DesignDataGridView(Me.SubDataGridView)      ' Datengrid Stoffdaten anpassen
        CreateEmissionDataGrid()                               ' Gridview manuell aufziehen für Datgridview Emissionen

        ' Substancelabel / combobox korrekt positionieren
        Me.SubstanceLabel.Location = ScenLabel.Location
        ' The substance controls take the same coordinates as the location controls, so both sets
        ' appear at one place in their containers.
        Me.SubstanceComboBox.Location = LocationComboBox.Location
        Me.SubDataGridView.Location = EnvDataGridView.Location
    End Sub

#End Region

#Region "Emission-Tabpage"
    ''' <summary>
    ''' Returns False when the emission grid holds at most one row, i.e. only the row for new
    ''' entries, and switches the settings tabs to index 2 so the user sees where data goes.
    ''' </summary>
    Public Function CheckInput() As Boolean

        ' Ist Emissiongrid noch leer?
        If Me.EmissionDataGridView.RowCount <= 1 Then
            SettingsTabControl.SelectedIndex = 2
            MsgBox("Please enter experimental data.", MsgBoxStyle.Question)
            Return False
        Else
            Return True
        End If

    End Function
    Public Sub CreateEmissionDataGrid()

        Dim i As Integer

        With EmissionDataGridView
            .Columns.Add("spTime", "Time (a)")

            For i = 0 To 5
                .Columns.Add("Emission" & (i + 1).ToString, CompartmentNames(i))
                .Columns(i).DefaultCellStyle.Font = New Font("Arial", 10, FontStyle.Regular)
            Next
            .Columns(6).DefaultCellStyle.Font = New Font("Arial", 10, FontStyle.Regular)

            ' Header Style
            .ColumnHeadersDefaultCellStyle.BackColor = Color.White
            .ColumnHeadersDefaultCellStyle.Font = New Font("Arial", 10, FontStyle.Regular)

            For i = 1 To 6
                Select Case i
                    Case 1
                        .Columns(i).DefaultCellStyle.BackColor = Color.LightBlue
                    Case 2
                        .Columns(i).DefaultCellStyle.BackColor = Color.Blue
                        .Columns(i).DefaultCellStyle.ForeColor = Color.White
                    Case 3
                        .Columns(i).DefaultCellStyle.BackColor = Color.Brown
                        .Columns(i).DefaultCellStyle.ForeColor = Color.White
                    Case 4
                        .Columns(i).DefaultCellStyle.BackColor = Color.SaddleBrown
                        .Columns(i).DefaultCellStyle.ForeColor = Color.White
                    Case 5
                        .Columns(i).DefaultCellStyle.BackColor = Color.DarkGray
                        .Columns(i).DefaultCellStyle.ForeColor = Color.White
                    Case 6
                        .Columns(i).DefaultCellStyle.BackColor = Color.ForestGreen
                        .Columns(i).DefaultCellStyle.ForeColor = Color.White
                End Select
            Next

            .RowHeadersVisible = False

        End With
    End Sub
    ''' <summary>
    ''' Adds six tab pages, one per compartment, each holding a two-column time/value grid.
    ''' TabPages(i) addresses the page just added only if TabCon starts empty, since Add appends.
    ''' ColorTabpage must run before the grid's background is copied from the page color.
    ''' </summary>
    Public Sub InitializeEmissionTabControl(ByVal TabCon As TabControl)

        Dim Name As String = ""
        Dim DGV As DataGridView

        For i = 0 To 5
            ' neue Tabpage hinzufügen
            TabCon.TabPages.Add(CompartmentNames(i))
            Name = CompartmentNames(i)
            ' Datagridview hinzufügen
            DGV = New DataGridView
            DGV.Name = Name
            TabCon.TabPages(i).Controls.Add(DGV)
            DesignEmissionDataGrid(DGV)
            ColorTabpage(TabCon, i)
            ' Hintergrundfarben anpassen
            DGV.BackgroundColor = TabCon.TabPages(i).BackColor
            ' Sends the grid behind the page's other controls in z-order.
            DGV.SendToBack()
        Next

    End Sub
    ''' <summary>
    ''' Sets the tab page back color for compartment index 0 to 5; any other index leaves the page
    ''' unchanged.
    ''' </summary>
    Public Sub ColorTabpage(ByVal TabCon As TabControl, ByVal Index As Integer)

        Select Case Index
            Case 0
                TabCon.TabPages(Index).BackColor = Color.LightBlue
            Case 1
                TabCon.TabPages(Index).BackColor = Color.Blue
            Case 2
                TabCon.TabPages(Index).BackColor = Color.Brown
            Case 3
                TabCon.TabPages(Index).BackColor = Color.SaddleBrown
            Case 4
                TabCon.TabPages(Index).BackColor = Color.DarkGray
            Case 5
                TabCon.TabPages(Index).BackColor = Color.ForestGreen

        End Select

    End Sub
    ''' <summary>
    ''' Gives a grid a time and a value column. Sorting is turned off so rows keep the order in
    ''' which the user entered the time points; StandardTab makes Tab move focus out of the grid
    ''' instead of between cells.
    ''' </summary>
    Public Sub DesignEmissionDataGrid(ByVal DGV As DataGridView)

        DGV.Columns.Add("spTime", "Time (a)")
        DGV.Columns.Add("spValue", "Value")
        DGV.Visible = True

        For Each Col As DataGridViewColumn In DGV.Columns
            Col.SortMode = DataGridViewColumnSortMode.NotSortable
        Next
        DGV.AllowUserToOrderColumns = False
        DGV.AllowUserToResizeColumns = False
        DGV.AllowUserToResizeRows = False
        DGV.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        DGV.BorderStyle = BorderStyle.None
        DGV.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DGV.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.Single
        DGV.RowHeadersBorderStyle = DataGridViewHeaderBorderStyle.None
        DGV.RowHeadersVisible = False
        DGV.CellBorderStyle = DataGridViewCellBorderStyle.Single
        DGV.GridColor = SystemColors.Control
        DGV.ClipboardCopyMode = DataGridViewClipboardCopyMode.EnableWithoutHeaderText

        DGV.StandardTab = True

    End Sub


#End Region

#Region "Stoffdaten"
    ''' <summary>
    ''' The loop builds ", LogKow_0, ..., LogKow_7", so the query reads LogHenry plus eight LogKow
    ''' columns from SPT. Each result row r goes to ScaleLogHenry(r) and SPTvalues(r, 0..7). If the
    ''' query fails, the error is shown and the table stays empty, so the arrays keep their zero
    ''' values.
    ''' </summary>
    Public Sub ReadSPTData()

        Dim sql_con As System.Data.SQLite.SQLiteConnection
        Dim sql_cmd As System.Data.SQLite.SQLiteCommand
        Dim DB As DataTable

        Dim HenryString As String = ""
        For i As Integer = 0 To 7
            HenryString = HenryString & ", LogKow_" & i.ToString

        Next

        ' Pfad zur Datenbank wird festgelegt

        sql_con = New SQLite.SQLiteConnection("Data Source=" & dbsource)
        sql_cmd = New SQLite.SQLiteCommand
        DB = New DataTable

        Try
            Dim DB_Adap As New SQLite.SQLiteDataAdapter
            DB.Clear()

            sql_con.Open()

            Dim str_sql_statement As String = ""
            str_sql_statement = "SELECT LogHenry" & HenryString & " FROM SPT"

            sql_cmd = New SQLite.SQLiteCommand(str_sql_statement, sql_con)
            DB_Adap.SelectCommand = sql_cmd
            DB_Adap.Fill(DB)
            sql_cmd.Dispose()

            sql_con.Close()
            sql_con.Dispose()


        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try

        Dim RowNum As Integer = 0
        For Each row As Object In DB.Rows

            ScaleLogHenry(RowNum) = row("LogHenry")
            For n = 0 To 7
                SPTvalues(RowNum, n) = row("LogKow_" & n.ToString)
            Next
            RowNum += 1
        Next


    End Sub
    Public Sub InitializeEmissions()

    End Sub
    ''' <summary>
    ''' Fills LocationComboBox with each location Name and stores its ColName in LocationCol at the
    ''' same index, so the selected index later maps to the Environment column to read. On a
    ''' database error the table stays empty and no locations are added.
    ''' </summary>
    Public Sub ReadEnvData()

        ' Verbindung zur Datenbank herstellen
        Dim sql_con As System.Data.SQLite.SQLiteConnection
        Dim sql_cmd As System.Data.SQLite.SQLiteCommand
        sql_con = New SQLite.SQLiteConnection("Data Source=" & dbsource)
        sql_cmd = New SQLite.SQLiteCommand

        'Datenverbindung vorbereiten
        Dim DTEnv As New DataTable

        Try
            ' Datenadapter und Dataset zur Aufbewahrung der Daten 
            Dim DB_Adap As New SQLite.SQLiteDataAdapter

            DTEnv.Clear()

            ' Datenbank verbinden 
            sql_con.Open()

            Dim str_sql_statement As String = ""
            str_sql_statement = "SELECT Name, ColName FROM Environment_Locations"
            ' Select the description using sql command 

            sql_cmd = New SQLite.SQLiteCommand(str_sql_statement, sql_con)
            DB_Adap.SelectCommand = sql_cmd
            DB_Adap.Fill(DTEnv)
            sql_cmd.Dispose()

            ' Datenbank schließen 
            sql_con.Close()
            sql_con.Dispose()

        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try

        Dim i As Integer = 0
        For Each row As Object In DTEnv.Rows
            Me.LocationComboBox.Items.Add(row("Name"))
            LocationCol(i) = row("ColName")
            i += 1
        Next

    End Sub
    ''' <summary>
    ''' Two queries: Substances names go into SubstanceComboBox in result order, then every
    ''' Substance_Properties row becomes a grid row (Parameter, Unit, Value) with its ParamName
    ''' stored in SubDataParamNames at the same index. NumSubParam ends equal to the number of
    ''' property rows.
    ''' </summary>
    Public Sub ReadSubstanceData()

        ' Verbindung zur Datenbank herstellen
        Dim sql_con As System.Data.SQLite.SQLiteConnection
        Dim sql_cmd As System.Data.SQLite.SQLiteCommand
        sql_con = New SQLite.SQLiteConnection("Data Source=" & dbsource)
        sql_cmd = New SQLite.SQLiteCommand

        'Datenverbindung vorbereiten
        Dim DTSub As New DataTable

        Try
            ' Datenadapter und Dataset zur Aufbewahrung der Daten 
            Dim DB_Adap As New SQLite.SQLiteDataAdapter

            DTSub.Clear()

            ' Datenbank verbinden 
            sql_con.Open()

            Dim str_sql_statement As String = ""
            str_sql_statement = "SELECT Name FROM Substances"
            ' Select the description using sql command 

            sql_cmd = New SQLite.SQLiteCommand(str_sql_statement, sql_con)
            DB_Adap.SelectCommand = sql_cmd
            DB_Adap.Fill(DTSub)
            sql_cmd.Dispose()

            ' Datenbank schließen 
            sql_con.Close()
            sql_con.Dispose()

        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try

        For Each row As Object In DTSub.Rows
            Me.SubstanceComboBox.Items.Add(row("Name"))
        Next

        ' Verbindung zur Datenbank herstellen
        sql_con = New SQLite.SQLiteConnection("Data Source=" & dbsource)
        sql_cmd = New SQLite.SQLiteCommand

        'Datenverbindung vorbereiten
        DTSub = New DataTable

        Try
            ' Datenadapter und Dataset zur Aufbewahrung der Daten 
            Dim DB_Adap As New SQLite.SQLiteDataAdapter

            DTSub.Clear()

            ' Datenbank verbinden 
            sql_con.Open()

            Dim str_sql_statement As String = ""
            str_sql_statement = "SELECT Parameter, Unit, Value, ParamName FROM Substance_Properties"
            ' Select the description using sql command 

            sql_cmd = New SQLite.SQLiteCommand(str_sql_statement, sql_con)
            DB_Adap.SelectCommand = sql_cmd
            DB_Adap.Fill(DTSub)
            sql_cmd.Dispose()

            ' Datenbank schließen 
            sql_con.Close()
            sql_con.Dispose()

        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try

        ' Reset before counting so the count equals the rows added in this call.
        NumSubParam = 0

        Dim grid As DataGridView = Me.SubDataGridView

        For Each row As Object In DTSub.Rows
            SubDataParamNames(NumSubParam) = row("ParamName")
            grid.Rows.Add({row("Parameter"), row("Unit"), row("Value")})
            NumSubParam += 1
        Next
    End Sub

#End Region

#Region "Umweltdaten"
    ''' <summary>
    ''' Reads the environment parameters for the selected location. The column to read is the
    ''' location's ColName, so each location stores its values in its own column of the Environment
    ''' table. The grid is cleared and refilled, and EnvDataParamNames/NumEnvParam are rebuilt to
    ''' stay aligned with the new rows.
    ''' </summary>
    Private Sub LocationComboBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles LocationComboBox.SelectedIndexChanged


        Dim col As String = LocationCol(Me.LocationComboBox.SelectedIndex).ToString

        Dim sql_con As System.Data.SQLite.SQLiteConnection
        Dim sql_cmd As System.Data.SQLite.SQLiteCommand
        sql_con = New SQLite.SQLiteConnection("Data Source=" & dbsource)
        sql_cmd = New SQLite.SQLiteCommand

        'Datenverbindung vorbereiten
        Dim DTEnv As New DataTable

        Try
            ' Datenadapter und Dataset zur Aufbewahrung der Daten 
            Dim DB_Adap As New SQLite.SQLiteDataAdapter

            DTEnv.Clear()

            ' Datenbank verbinden 
            sql_con.Open()

            ' The column name is wrapped in double quotes with inner quotes doubled, so it is read
            ' as an SQL identifier even if it contains spaces or quotes.
            sql_cmd = New SQLite.SQLiteCommand("SELECT ParamName, Property, Unit, """ & col.Replace("""", """""") & """ FROM Environment", sql_con)
            DB_Adap.SelectCommand = sql_cmd
            DB_Adap.Fill(DTEnv)
            sql_cmd.Dispose()

            ' Datenbank schließen 
            sql_con.Close()
            sql_con.Dispose()

        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try

        NumEnvParam = 0
        With Me.EnvDataGridView
            .Rows.Clear()
            For Each row As Object In DTEnv.Rows
                EnvDataParamNames(NumEnvParam) = row("ParamName")
                ' row(col) reads the value by the same column name that was selected.
                .Rows.Add({row("Property"), row("Unit"), row(col)})
                NumEnvParam += 1
            Next
        End With

        DTEnv.Dispose()

    End Sub
    ''' <summary>
    ''' Three columns keyed "Param", "Unit" and "Val"; CreateStudy reads values through the "Val"
    ''' key. Adding rows by the user is off, so every row comes from the database.
    ''' </summary>
    Public Sub DesignEnvDataGrid()

        Dim ColNum As Integer

        Dim GridEnv As DataGridView = Me.EnvDataGridView
        With GridEnv
            .Columns.Add("Param", "Parameter")
            .Columns.Add("Unit", "Unit")

            .Columns.Add("Val", "Value")
            .Columns.Item(0).MinimumWidth = 300
            For ColNum = 1 To .Columns.Count - 1
                .Columns(ColNum).MinimumWidth = 50
            Next
            .AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
            For ColNum = 0 To .Columns.Count - 1
                .Columns(ColNum).DefaultCellStyle.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
                .Columns(ColNum).HeaderCell.Style.Alignment = .Columns(ColNum).DefaultCellStyle.Alignment
                .Columns(ColNum).SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
            Next
            .AllowUserToOrderColumns = False
            .AllowUserToAddRows = False

        End With
    End Sub
    ''' <summary>
    ''' Same layout as the environment grid with a narrower first column; the "Val" key is again
    ''' what CreateStudy reads.
    ''' </summary>
    Public Sub DesignSubstanceDataProperties()

        Dim ColNum As Integer
        Dim GridDat As DataGridView = Me.SubDataGridView
        With GridDat
            .Columns.Add("Param", "Parameter")
            .Columns.Add("Unit", "Unit")

            .Columns.Add("Val", "Value")
            .Columns.Item(0).MinimumWidth = 150
            For ColNum = 1 To .Columns.Count - 1
                .Columns(ColNum).MinimumWidth = 50
            Next
            .AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
            For ColNum = 0 To .Columns.Count - 1
                .Columns(ColNum).DefaultCellStyle.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
                .Columns(ColNum).HeaderCell.Style.Alignment = .Columns(ColNum).DefaultCellStyle.Alignment
                .Columns(ColNum).SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
            Next
            .AllowUserToOrderColumns = False
            .AllowUserToAddRows = False

        End With

    End Sub


#End Region

#Region "Substancedata"
    Private Sub SubDataGridView_CellContentClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles SubDataGridView.CellContentClick

    End Sub
#End Region

#Region "Buttons"
    ''' <summary>
    ''' Ends the whole application; the Exit menu item leads here too.
    ''' </summary>
    Private Sub ExitButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitButton.Click
        Application.Exit()

    End Sub
    ''' <summary>
    ''' Loads the selected substance's properties and writes them into the Value column by position:
    ''' grid row i receives the i-th selected column, so the Substance_Properties rows must be in
    ''' the order Molar_mass, LogKow, LogKaw, Henry, KOC, BCF, DT50_air, DT50_water, DT50_soil,
    ''' DT50_sed, DT50_susp, DT50_biota. The grid may have at most these twelve rows.
    ''' </summary>
    Private Sub SubstanceComboBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles SubstanceComboBox.SelectedIndexChanged

        Dim values(20) As Double
        Dim SelectedSubstance As String
        ' Verbindung zur Datenbank herstellen
        Dim sql_con As System.Data.SQLite.SQLiteConnection
        Dim sql_cmd As System.Data.SQLite.SQLiteCommand

        SelectedSubstance = Me.SubstanceComboBox.SelectedItem
        sql_con = New SQLite.SQLiteConnection("Data Source=" & dbsource)
        sql_cmd = New SQLite.SQLiteCommand
        'Datenverbindung vorbereiten
        Dim DTSub As New DataTable
        Try

            ' Datenadapter und Dataset zur Aufbewahrung der Daten 
            Dim DB_Adap As New SQLite.SQLiteDataAdapter
            DTSub.Clear()
            ' Datenbank verbinden 
            sql_con.Open()

            ' The substance is chosen by rowid = combo index + 1, which relies on the Substances
            ' rows being read in rowid order starting at 1 when the combo box was filled. Example:
            ' the third name (index 2) reads rowid 3.
            sql_cmd = New SQLite.SQLiteCommand("SELECT Molar_mass, LogKow, LogKaw, Henry, KOC, BCF, DT50_air , DT50_water , DT50_soil , DT50_sed , DT50_susp , DT50_biota FROM Substances WHERE rowid = " & (Me.SubstanceComboBox.SelectedIndex + 1).ToString, sql_con)
            DB_Adap.SelectCommand = sql_cmd
            DB_Adap.Fill(DTSub)
            sql_cmd.Dispose()
            ' Datenbank schließen 
            sql_con.Close()
            sql_con.Dispose()
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try

        With Me.SubDataGridView
            For i = 0 To .RowCount - 1
                Me.SubDataGridView.Item(2, i).Value = DTSub.Rows(0).Item(i)
            Next
        End With

        DTSub.Dispose()

    End Sub
    ''' <summary>
    ''' The study is built only when emission data exists; the main form is disabled while the
    ''' result form is shown.
    ''' </summary>
    Private Sub CalButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CalButton.Click

        If CheckInput() = True Then
            ' Es kann losgehen
            CreateStudy()
            ResultForm.Show()
            Me.Enabled = False
        End If
    End Sub
#End Region

#Region "create Study"
    ''' <summary>
    ''' Copies the three grids into a new Study. Values are read by grid position and then matched
    ''' to model properties through the ParamName arrays, so a reordered database table still maps
    ''' correctly as long as the names match.
    ''' </summary>
    Public Sub CreateStudy()

        Dim i, j, k As Integer
        NewStudy = New Study(SubstanceComboBox.SelectedItem)
        Dim Environ As New Environment(LocationComboBox.SelectedItem)

        ' One row per grid row, including the row for new entries, and seven columns: time plus
        ' six compartments. Empty cells stay 0; a cell value is converted to Double on assignment,
        ' so non-numeric text throws.
        Dim tempEmission(EmissionDataGridView.Rows.Count - 1, 6) As Double

        With Me.EmissionDataGridView

            For j = 0 To .Columns.Count - 1
                For i = 0 To .Rows.Count - 1
                    If .Item(j, i).Value Is Nothing Then

                    Else
                        tempEmission(i, j) = .Item(j, i).Value
                    End If

                Next
            Next

        End With

        ' neue Substance anlegen
        Dim tempSub As New Substance(SubstanceComboBox.SelectedItem, tempEmission, SPTvalues)
        ' Each Substance receives the SPT coefficient table, and the check box decides whether it
        ' is used.
        tempSub.UseSPT = SPTCheckBox.Checked

        ' Temporäre Speicherorte für Umwelt- und Substance-Einstellungen
        Dim tempenv(100) As Double

        With Me.EnvDataGridView
            For i = 0 To .Rows.Count - 1
                If .Item("Val", i).Value Is Nothing Then

                Else
                    ' Umweltwerte in Liste einpflegen
                    tempenv(i) = .Item("Val", i).Value
                End If

            Next
        End With

        With Environ
            ' FindIndex's result for a ParamName is used as the grid row index into tempenv;
            ' EnvDataParamNames holds those names in grid row order.
            .Height = tempenv(FindIndex("Height", EnvDataParamNames, NumEnvParam))
            .Area = tempenv(FindIndex("Area", EnvDataParamNames, NumEnvParam))
            .WaterFraction = tempenv(FindIndex("WaterFraction", EnvDataParamNames, NumEnvParam))
            .WaterDepth = tempenv(FindIndex("WaterDepth", EnvDataParamNames, NumEnvParam))
            .SoilDepth = tempenv(FindIndex("SoilDepth", EnvDataParamNames, NumEnvParam))
            .SedDepth = tempenv(FindIndex("SedDepth", EnvDataParamNames, NumEnvParam))
            .SuspFraction = tempenv(FindIndex("SuspFraction", EnvDataParamNames, NumEnvParam))
            .BiotaFraction = tempenv(FindIndex("BiotaFraction", EnvDataParamNames, NumEnvParam))
            .SoilDensity = tempenv(FindIndex("SoilDensity", EnvDataParamNames, NumEnvParam))
            .SoilOC = tempenv(FindIndex("SoilOC", EnvDataParamNames, NumEnvParam))
            .SedOC = tempenv(FindIndex("SedOC", EnvDataParamNames, NumEnvParam))
            .SuspOC = tempenv(FindIndex("SuspOC", EnvDataParamNames, NumEnvParam))
            .Temperature = tempenv(FindIndex("Temperature", EnvDataParamNames, NumEnvParam))
            .AirResidTime = tempenv(FindIndex("AirResidTime", EnvDataParamNames, NumEnvParam))
            .WaterResidTime = tempenv(FindIndex("WaterResidTime", EnvDataParamNames, NumEnvParam))
            .ConnectionFraction = tempenv(FindIndex("ConnectionFraction", EnvDataParamNames, NumEnvParam))
        End With

        ' Substancedaten einpflegen

        With Me.SubDataGridView
            ' tempenv is reused for the substance values. This is only correct because all
            ' environment values were already copied into Environ above; earlier indexes are
            ' overwritten and the later ones are not read.
            For k = 0 To .Rows.Count - 1
                If .Item("Val", k).Value Is Nothing Then

                Else
                    tempenv(k) = .Item("Val", k).Value
                End If

            Next
        End With

        With tempSub
            ' Lookups use the database ParamName strings, which need not equal the property names
            ' (DT50susp fills DT50suspsed).
            .MolarMass = tempenv(FindIndex("MolarMass", SubDataParamNames, NumSubParam))
            .LogKow = tempenv(FindIndex("LogKow", SubDataParamNames, NumSubParam))
            .LogKaw = tempenv(FindIndex("LogKaw", SubDataParamNames, NumSubParam))
            .Henry = tempenv(FindIndex("Henry", SubDataParamNames, NumSubParam))
            .KOC = tempenv(FindIndex("KOC", SubDataParamNames, NumSubParam))
            .BCF = tempenv(FindIndex("BCF", SubDataParamNames, NumSubParam))
            .DT50air = tempenv(FindIndex("DT50air", SubDataParamNames, NumSubParam))
            .DT50water = tempenv(FindIndex("DT50water", SubDataParamNames, NumSubParam))
            .DT50sed = tempenv(FindIndex("DT50sed", SubDataParamNames, NumSubParam))
            .DT50suspsed = tempenv(FindIndex("DT50susp", SubDataParamNames, NumSubParam))
            .DT50soil = tempenv(FindIndex("DT50soil", SubDataParamNames, NumSubParam))
            .DT50biota = tempenv(FindIndex("DT50biota", SubDataParamNames, NumSubParam))
            ' Counts data rows without the row for new entries. Example: three entered time points
            ' give RowCount 4, so NumEmissionData is 3 and ObsTime is tempEmission(2, 0), the time
            ' of the last data row.
            .NumEmissionData = EmissionDataGridView.RowCount - 1
            .ObsTime = tempEmission(EmissionDataGridView.RowCount - 2, 0) ' letzter Emissionszeitpunkt
            ' Studie abschliessen
        End With

        ' Both data objects must be assigned before CalculateDistribution runs.
        NewStudy.SubstanceData = tempSub
        NewStudy.EnvironmentalData = Environ

        ' Verteilungsdaten berechnen lassen
        NewStudy.CalculateDistribution()

    End Sub

#End Region

#Region "Menustrip"
    Private Sub ExitToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitToolStripMenuItem.Click
        ExitButton.PerformClick()
    End Sub
    Private Sub AboutToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AboutToolStripMenuItem.Click
        ReleaseForm.Show()
    End Sub

#End Region

    ''' <summary>
    ''' Returns True after reading a file, False when the dialog is cancelled. An exception while
    ''' reading leaves the function without a return value and reaches the caller.
    ''' </summary>
    Function txtDateiInput() As Boolean

        ' Textdatei wird geöffnet und die Zeit/Wert-Paare eingelesen 

        Dim OpenFileDialog1 As OpenFileDialog = New OpenFileDialog()
        Dim Datei As FileStream
        Dim DateiReader As StreamReader
        Dim eingabe As String
        Dim i, j As Integer

        OpenFileDialog1.Filter = "txt-files (*.txt)| *.txt"
        OpenFileDialog1.FilterIndex = 2

        If OpenFileDialog1.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
            dateiname = OpenFileDialog1.FileName
            Datei = New FileStream(dateiname, FileMode.Open)
            DateiReader = New StreamReader(Datei)
            ' Starting at -1 leaves i on the last filled index, so NumValues = i + 1; an empty
            ' file gives 0.
            i = -1
            Try
                Do While (DateiReader.Peek() <> -1)
                    i = i + 1
                    eingabe = DateiReader.ReadLine()
                    ' Each line must contain a tab. Without one, InStr gives 0, Mid receives length
                    ' -1 and throws. The time and values arrays hold 1001 entries, so a longer file
                    ' throws. Either way the file is closed.
                    time(i) = zahl(Trim(Mid(eingabe, 1, InStr(1, eingabe, Chr(9)) - 1)))    'PC bis Teilstring vor Tabulator
                    ' Keeps up to 1000 characters after the first tab as the value text; a second
                    ' tab stays in that text, and Val stops reading there.
                    eingabe = Mid(eingabe, InStr(1, eingabe, Chr(9)) + 1, 1000)      '1000 Zeichen ab Tabulator+1
                    values(i) = zahl(eingabe)
                Loop
            Finally
                DateiReader.Close()
            End Try
            NumValues = i + 1
            ' Clears time points left from a longer earlier file; values is not cleared.
            For j = NumValues To 1000
                time(j) = 0
            Next
            MsgBox(dateiname & " was read.")
            Return True
        End If

        Return False

    End Function
    ''' <summary>
    ''' Converts text to Double by replacing every comma with a point and parsing with Val, which
    ''' always treats the point as the decimal separator regardless of culture settings. Example:
    ''' "3,25" becomes "3.25", giving 3.25; "1,234,5" becomes "1.234.5" and Val stops at the second
    ''' point, giving 1.234. Empty or non-numeric text gives 0.
    ''' </summary>
    Function zahl(ByVal s As String) As Double

        'Versichert sich wie das Trennzeichen zwischen ganzem und gebrochenem Teil zu interpretieren ist

        Dim temps As String = s
        Dim komma As Integer

        Do While InStr(temps, ",") > 0  'Enthält s ein Komma als Trennzeichen zwischen ganzem und gebrochenem Teil?
            komma = InStr(temps, ",") 'ersetze Komma durch Punkt
            temps = Mid(temps, 1, komma - 1) & "." & Mid(temps, komma + 1, 1000)
        Loop

        Return Val(temps)

    End Function

#Region "Clipboard"
    ''' <summary>
    ''' Copies the entire emission grid with header text to the clipboard, then clears the selection
    ''' again. MultiSelect stays switched on afterwards.
    ''' </summary>
    Private Sub CopyToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CopyToolStripMenuItem.Click
        Dim dgv As DataGridView = Me.EmissionDataGridView

        dgv.MultiSelect = True
        dgv.SelectAll()
        dgv.ClipboardCopyMode = DataGridViewClipboardCopyMode.EnableAlwaysIncludeHeaderText
        Clipboard.SetDataObject(dgv.GetClipboardContent(), True)

        For Each item In dgv.SelectedCells
            item.selected = False

        Next

        dgv = Nothing


    End Sub
    ''' <summary>
    ''' Pastes tab-separated clipboard text into the emission grid, starting at the top-left
    ''' selected cell. Values that fall outside the existing rows or columns are skipped; no rows
    ''' are added.
    ''' </summary>
    Private Sub PasteToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PasteToolStripMenuItem.Click
        Dim dgv As DataGridView
        dgv = Me.EmissionDataGridView

        If dgv IsNot Nothing AndAlso Clipboard.ContainsText Then
            If dgv.SelectedCells.Count > 0 Then
                ' Lines are split on CR LF or LF. The loop below stops at r.Length - 2, dropping
                ' the last piece, which is empty when the text ends with a line break. A single
                ' line without a trailing break is therefore not pasted.
                Dim rowSplitter As String() = {vbCr & vbLf, vbLf}
                Dim columnSplitter As Char() = {vbTab}

                'get the indexes of the first selected cell
                Dim c As DataGridViewCell = GetTopLeftSelectedCell(dgv.SelectedCells)

                If Not IsNothing(c) Then
                    'get the text from clipboard
                    Dim txt As String = Clipboard.GetText(TextDataFormat.Text)

                    'store the column index
                    Dim iCol As Integer = c.ColumnIndex

                    'store the row index
                    Dim iRow As Integer = c.RowIndex

                    Dim nCols As Integer = dgv.Columns.Count

                    'split it into lines
                    Dim r = txt.Split(rowSplitter, StringSplitOptions.None)

                    'add each row into dgv
                    For k As Integer = 0 To r.Length - 2
                        'split row content into cell value 
                        Dim cv = r(k).Split(columnSplitter)
                        Dim nRows As Integer = dgv.Rows.Count
                        Dim aCell As DataGridViewCell

                        'add each cell value into dgv
                        For i = 0 To cv.Length - 1
                            ' Writes only inside the grid: row iRow + k below the row count and
                            ' column iCol + i below the column count.
                            If iRow + k <= nRows - 1 AndAlso iCol + i + 1 <= nCols Then

                                ' The test reads CurrentCell, which after the first written value
                                ' is set back to c, so it checks the anchor cell rather than
                                ' aCell. Only cells whose value type is not a value type (such as
                                ' String) are written.
                                If Not dgv.CurrentCell.ReadOnly And Not dgv.CurrentCell.ValueType.IsValueType Then
                                    aCell = dgv.Rows(iRow + k).Cells(iCol + i)

                                    dgv.CurrentCell = aCell
                                    dgv.BeginEdit(False)
                                    ' The text goes through the editing control, as if typed, so
                                    ' the grid's parsing and validation handle it.
                                    dgv.EditingControl.Text = cv(i)

                                    ' A failed validation ends the whole paste; values written
                                    ' before stay in the grid.
                                    If Not Me.Validate() Then
                                        ' escape changes due to a validation fail
                                        Exit Sub
                                    Else
                                        ' Moving the current cell back to the anchor commits
                                        ' aCell's edit, and keeps c current for the next value.
                                        dgv.CurrentCell = c
                                        dgv.EndEdit()
                                    End If
                                End If
                            End If
                        Next
                    Next
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Sorts the selected cells by row, then by column, and returns the first. Example: selected
    ''' cells at (row 2, col 1) and (row 1, col 3) give the cell at row 1, column 3. Returns Nothing
    ''' when the collection is Nothing or empty.
    ''' </summary>
    Public Function GetTopLeftSelectedCell(ByVal cells As DataGridViewSelectedCellCollection) As DataGridViewCell

        If Not IsNothing(cells) AndAlso cells.Count > 0 Then
            Dim lst As List(Of DataGridViewCell) = cells.Cast(Of DataGridViewCell)().OrderBy(Function(c) c.RowIndex).ThenBy(Function(c) c.ColumnIndex).Select(Function(c) c).ToList()
            Return lst(0)
        Else
            Return Nothing
        End If

    End Function

#End Region
End Class
