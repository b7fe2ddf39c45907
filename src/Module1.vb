' Shared state and helpers for a model of how a chemical spreads across six environmental
' compartments. It holds two database paths, the compartment names, the current study and two
' result arrays. WriteReport builds a tab-separated text report from MainForm's controls and
' NewStudy. It uses DGVtoString for the grids, reads Result and SteadyState as they were filled
' elsewhere, and uses AUC (built on Trapezoid) for the area under each compartment's curve. LINT,
' FindIndex and Maximum are standalone numeric and lookup helpers.
Imports System.Text

Module Module1

    ''' <summary>
    ''' Path to the database file in a Data folder under the parent of the user's application-data
    ''' folder.
    ''' </summary>
    Public dbsource As String = IO.Path.GetDirectoryName(Application.UserAppDataPath) + "\Data\StockPoll.sqlite"
    ''' <summary>
    ''' Same file name, but in a Data folder beside the executable.
    ''' </summary>
    Public SourcePath As String = IO.Path.GetDirectoryName(Application.ExecutablePath) + "\Data\StockPoll.sqlite"
    ''' <summary>
    ''' Index k names the compartment held in column k+1 of Result and SteadyState; column 0 holds
    ''' time.
    ''' </summary>
    Public CompartmentNames() As String = {"Air", "Water", "Soil", "Sediment", "Susp. sediment", "Biota"}
    Public NewStudy As New Study("New Study")
    ''' <summary>
    ''' Result has 10001 rows of 7 columns, and NewStudy.EntriesResult gives how many rows are used.
    ''' SteadyState has one row per emission year.
    ''' </summary>
    Public Result(10000, 6), SteadyState(1000, 6) As Double

    ''' <summary>
    ''' Applies Arial 10 to the header style and to the columns that exist at call time; columns
    ''' added later keep their own font.
    ''' </summary>
    Public Sub DesignDataGridView(ByVal DGV As DataGridView)
        With DGV
            .ColumnHeadersDefaultCellStyle.Font = New Font("Arial", 10, System.Drawing.FontStyle.Regular)
            For j = 0 To .ColumnCount - 1
                .Columns(j).DefaultCellStyle.Font = New Font("Arial", 10, System.Drawing.FontStyle.Regular)
            Next
        End With
    End Sub

    ''' <summary>
    ''' Writes the visible headers on one line, then one line per grid row with only visible cells.
    ''' Every value, including the last, is followed by a tab.
    ''' </summary>
    Public Function DGVtoString(ByVal DGV As DataGridView) As String
        Dim r As String = ""

        With DGV
            For i = 0 To .ColumnCount - 1
                If .Columns(i).Visible Then
                    r &= .Columns(i).HeaderText.ToString & vbTab
                End If
            Next
            r &= vbCrLf

            For i = 0 To .Rows.Count - 1

                For j = 0 To .ColumnCount - 1
                    If .Columns(j).Visible Then
                        ' A Nothing cell still adds its tab, so the later values in that row stay
                        ' under their headers.
                        If .Item(j, i).Value Is Nothing Then
                            r &= vbTab
                        Else
                            r &= .Item(j, i).Value.ToString & vbTab
                        End If
                    End If
                Next
                r &= vbCrLf
            Next
        End With
        Return r

    End Function

    ''' <summary>
    ''' Builds the report section by section. It needs MainForm's combo boxes, labels and grids to
    ''' exist, and it reads NewStudy, SteadyState and Result.
    ''' </summary>
    Public Function WriteReport() As StringBuilder

        Dim r As New StringBuilder
        Dim Compartment, year, i, h, k, l, m As Integer
        Dim float As Double
        r.AppendLine()
        r.AppendLine("StockPollutionModel")
        r.AppendLine("Calculation of the Distribution of Chemicals in the Environment")
        r.AppendLine()
        r.AppendLine()
        r.AppendLine("Version:" & vbTab & "Draft")
        r.AppendLine("Date of this report:" & vbTab & Date.Today.ToString("dd/MM/yyyy") & " " & Now.ToShortTimeString)
        r.AppendLine()
        r.AppendLine("Name of Study:")
        r.AppendLine()
        r.AppendLine()
        r.AppendLine("Environment")
        r.AppendLine("Scenario:" + vbTab + MainForm.LocationComboBox.SelectedItem)
        r.AppendLine()
        r.AppendLine(DGVtoString(MainForm.EnvDataGridView))
        r.AppendLine()
        r.AppendLine()
        r.AppendLine()
        r.AppendLine(MainForm.SubstanceLabel.Text + vbTab + MainForm.SubstanceComboBox.SelectedItem)
        r.AppendLine()
        r.AppendLine()
        r.AppendLine(DGVtoString(MainForm.SubDataGridView))
        r.AppendLine()
        r.AppendLine()
        r.AppendLine()
        r.AppendLine()
        r.AppendLine("Emission")
        r.AppendLine()
        r.AppendLine()
        r.AppendLine(DGVtoString(MainForm.EmissionDataGridView))
        r.AppendLine()
        r.AppendLine()
        r.AppendLine()

        ' With SPT on, prints the relEmission table. Each row writes seven values, column 0 under
        ' "Time (a)" and columns 1–6 under the six names.
        If NewStudy.SubstanceData.UseSPT Then
            r.AppendLine("By user entered emmision data of water and soil is modified to consider the effect of a sewage water treatment plant (SPT).")
            r.AppendLine("rel. Emission (after SPT)")
            r.Append("Time (a)" & vbTab)
            For Compartment = 0 To 5
                r.Append(CompartmentNames(Compartment) & vbTab)
            Next
            r.AppendLine()

            For year = 0 To NewStudy.SubstanceData.NumEmissionData - 1
                For Compartment = 0 To 6
                    float = NewStudy.SubstanceData.relEmission(year, Compartment)
                    r.Append(float.ToString("0.000") & vbTab)
                Next
                r.AppendLine()
            Next
        Else
            r.AppendLine("By user entered emmision data is used. The effect of a sewage water treatment plant (SPT) on the emission of water and soil is not considered.")
        End If
        r.AppendLine()
        r.AppendLine()
        r.AppendLine("Results")
        r.AppendLine()
        r.AppendLine("Level III steady state distributions")
        r.AppendLine()
        r.AppendLine()
        r.Append("Time (a)" & vbTab)
        For i = 0 To 5
            r.Append(CompartmentNames(i) & "(%)" & vbTab)
        Next

        r.Append("Global half life (a) " & vbTab)
        r.AppendLine("Plateau factor (-) ")
        r.AppendLine()

        For year = 0 To NewStudy.SubstanceData.NumEmissionData - 1
            ' Only years whose NewStudy(year) value is above zero get a row; that value is printed
            ' as the global half life.
            If NewStudy(year) > 0 Then
                float = NewStudy.SubstanceData(year, 0)
                r.Append(float.ToString & vbTab)

                For h = 1 To 6
                    r.Append(SteadyState(year, h).ToString("0.000") & vbTab)
                Next

                float = NewStudy(year)
                r.Append(float.ToString("0.00") & vbTab)
                float = NewStudy.PlateauFactor(year)
                r.Append(float.ToString("0.00"))
                r.AppendLine()
            End If
        Next


        r.AppendLine()
        r.AppendLine()
        r.AppendLine()
        r.AppendLine("Level IV area under the curve (trapezoidal rule)")
        r.AppendLine()
        r.AppendLine()
        For k = 0 To 5
            r.Append(vbTab & CompartmentNames(k))
        Next

        r.AppendLine()

        r.Append("AUC" & vbTab)
        For l = 0 To 5
            ' Integrates all six columns of the used Result rows against time in column 0. Index
            ' l+1 skips entry 0, which AUC leaves at zero.
            r.Append(AUC(Result, 0, NewStudy.EntriesResult - 1, 6)(l + 1).ToString("0.000") & vbTab)
        Next

        r.AppendLine()
        r.AppendLine()
        r.AppendLine("Level IV change of residue in time")
        r.AppendLine()
        r.Append("Time (a)" & vbTab)

        For m = 0 To 5
            r.Append(CompartmentNames(m) & vbTab)
        Next
        r.AppendLine()

        ' Each row prints time, then the six compartment values, in the same order as the header
        ' above.
        For i = 0 To NewStudy.EntriesResult - 1
            For h = 0 To 6
                r.Append(Result(i, h).ToString("0.000") & vbTab)
            Next
            r.AppendLine()
        Next

        Return r

    End Function

    ''' <summary>
    ''' Evaluates the straight line through (X(0),Y(0)) and (X(1),Y(1)) at xWert. For example,
    ''' X={0,2}, Y={1,5} gives slope 2, so xWert=1 returns 3.
    ''' </summary>
    Public Function LINT(ByVal X As Array, ByVal Y As Array, ByVal xWert As Double) As Double
        Return (Y(1) - Y(0)) / (X(1) - X(0)) * xWert + Y(0) - (Y(1) - Y(0)) / (X(1) - X(0)) * X(0)
    End Function

    Public Function ReplaceSpaces(ByVal a As String) As String
        Return a.Replace(" ", "")

    End Function

    Public Function ReplaceDots(ByVal a As String) As String

        Return a.Replace(".", "")

    End Function

    ''' <summary>
    ''' Scans Names(0) through Names(NumParam) inclusive, and setting i to NumParam ends the loop
    ''' after the first match. With no match it returns 0, just as a match at index 0 would.
    ''' </summary>
    Public Function FindIndex(ByVal Name As String, ByVal Names() As String, ByVal NumParam As Integer) As Integer

        Dim y As Integer = 0

        For i = 0 To NumParam
            If Names(i) = Name Then
                y = i
                i = NumParam
            End If
        Next
        Return y

    End Function

    ''' <summary>
    ''' Entry 0 of the returned array stays 0, and entry j sums the trapezoids between consecutive
    ''' rows of column j against column 0. For example, times 0,1,2 with values 2,4,4 give 3+4=7. If
    ''' Endindex is not above Startindex, the result is 0.
    ''' </summary>
    Public Function AUC(ByVal Data(,) As Double, ByVal Startindex As Integer, ByVal Endindex As Integer, ByVal Colindex As Integer) As Double()
        Dim Result As Double()
        ReDim Result(Colindex)
        Dim jcol, irow As Integer
        For jcol = 1 To Colindex
            For irow = Startindex To Endindex - 1
                Result(jcol) += Trapezoid(Data(irow, 0), Data(irow + 1, 0), Data(irow, jcol), Data(irow + 1, jcol))
            Next
        Next
        Return Result
    End Function


    ''' <summary>
    ''' 1 / 2 is floating-point division, so the factor is 0.5. For example, a=0, b=1, fa=2, fb=4
    ''' gives 3.
    ''' </summary>
    Public Function Trapezoid(ByVal a As Double, ByVal b As Double, ByVal fa As Double, ByVal fb As Double) As Double
        Return 1 / 2 * (b - a) * (fa + fb)
    End Function

    ''' <summary>
    ''' Returns {row of the maximum, as a Double; maximum value}, searching rows Startindex through
    ''' Endindex inclusive. The strict &gt; keeps the first row when the maximum occurs more than
    ''' once.
    ''' </summary>
    Public Function Maximum(ByVal Data(,) As Double, ByVal Startindex As Integer, ByVal Endindex As Integer, ByVal Colindex As Integer) As Double()
        Dim Position, irow As Integer
        Dim Temp As Double
        Dim MaxArray(1) As Double
        Temp = Data(Startindex, Colindex)
        Position = Startindex
        For irow = Startindex To Endindex
            If Data(irow, Colindex) > Temp Then
                Position = irow
                Temp = Data(irow, Colindex)
            End If
        Next
        MaxArray(0) = Position
        MaxArray(1) = Temp
        Return MaxArray
    End Function

End Module
