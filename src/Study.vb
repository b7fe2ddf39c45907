Imports System
Public Class Study

    Private NameValue As String
    Private StudyDate As String
    Private EntriesResultValue As Integer

    ''' <summary>
    ''' Indices 0 to 1000, one per emission row, so NumEmissionData must not exceed 1001.
    ''' </summary>
    Private GlobalDT50Value(1000) As Double
    Private PlateauFactorValue(1000) As Double
    Private SubstVal As Substance
    Private EnvVal As Environment

    Public Sub New()
        Name = "Study"
        ' The two constructors format StudyDate differently: this one uses day/month/year, the
        ' other the current culture's default.
        StudyDate = Date.Today.ToString("dd/MM/yyyy")
    End Sub
    Public Sub New(ByVal StudyName As String)
        Name = StudyName
        StudyDate = Date.Today.ToString
    End Sub

    Public Property Name As String
        Set(ByVal value As String)
            NameValue = value
        End Set
        Get
            Return NameValue
        End Get
    End Property
    Public Property SubstanceData As Substance
        Set(ByVal value As Substance)
            SubstVal = value
        End Set
        Get
            Return SubstVal
        End Get
    End Property
    Public Property EnvironmentalData As Environment
        Set(ByVal value As Environment)
            EnvVal = value
        End Set
        Get
            Return EnvVal
        End Get
    End Property

    Default Public Property GlobalDT50(ByVal Index As Integer) As Double
        Get
            Return GlobalDT50Value(Index)
        End Get
        Set(ByVal value As Double)
            GlobalDT50Value(Index) = value
        End Set
    End Property
    ''' <summary>
    ''' Accumulation factor 1 / (1 - e^(-8760·y)) for emission row Index; a one-year overall
    ''' half-life gives 2.
    ''' </summary>
    Public Property PlateauFactor(ByVal Index As Integer) As Double
        Get
            Return PlateauFactorValue(Index)
        End Get
        Set(ByVal value As Double)
            PlateauFactorValue(Index) = value
        End Set
    End Property
    Public Property EntriesResult As Integer
        Get
            Return EntriesResultValue
        End Get
        Set(ByVal value As Integer)
            EntriesResultValue = value
        End Set
    End Property

    ''' <summary>
    ''' Bilinear interpolation in SubstVal.SPT over log10 Henry (clamped to -4..4, rows 0..8) and
    ''' log10 KOC (clamped to 0..7, columns 0..7), so SPT must be at least 9 by 8. For example,
    ''' log10 Henry -1.5 and log10 KOC 2.25 blend rows 2 and 3 with weight 0.5 and columns 2 and 3
    ''' with weight 0.25. A Henry or KOC of zero gives a log of minus infinity, which clamps to the
    ''' lowest row or column.
    ''' </summary>
    Function SludgeFraction() As Double
        Dim LogHenry, LogKOC, FirstRowValue, Lower, Upper As Double
        SludgeFraction = 0D
        With SubstVal
            LogHenry = Math.Min(Math.Max(Math.Log10(.Henry), -4), 4)
            LogKOC = Math.Min(Math.Max(Math.Log10(.KOC), 0), 7)
        End With
        Lower = SubstVal.SPT(Int(LogHenry) + 4, Int(LogKOC))
        ' At log10 KOC of 7, and at log10 Henry of 4 below, there is no next column or row, so the
        ' edge value is used as is.
        If LogKOC <> 7 Then
            Upper = SubstVal.SPT(Int(LogHenry) + 4, Int(LogKOC) + 1)
            FirstRowValue = Lower + (Upper - Lower) * (LogKOC - Int(LogKOC))
        Else : FirstRowValue = Lower
        End If
        If LogHenry <> 4 Then
            Lower = SubstVal.SPT(Int(LogHenry) + 5, Int(LogKOC))
            If LogKOC <> 7 Then
                Upper = SubstVal.SPT(Int(LogHenry) + 5, Int(LogKOC) + 1)
                SludgeFraction = Lower + (Upper - Lower) * (LogKOC - Int(LogKOC))
            Else : SludgeFraction = Lower
            End If
            SludgeFraction = FirstRowValue + (SludgeFraction - FirstRowValue) * (LogHenry - Int(LogHenry))
        Else : SludgeFraction = FirstRowValue
        End If

    End Function

    ''' <summary>
    ''' Fills in missing partition properties on SubstVal and solves the six-compartment steady
    ''' state for every emission row. It then steps hourly over ObsTime years. Compartments 1 to 6
    ''' are air, water, soil, sediment, suspended matter and biota, and Emission columns follow the
    ''' same order.
    ''' </summary>
    Public Sub CalculateDistribution()

        Dim Pairs(6, 6) As Double
        Dim Overall(3) As Double
        Dim Amount(6) As Double
        Dim TransferCoeff(6, 6) As Double
        Dim Augmented(6, 7) As Double
        Dim SystemMatrix(6, 6) As Double
        Dim Increment(6) As Double
        Dim FlushRate(6) As Double
        Dim Diagonal(), Loss(), Concentration(), Conductance(), DegRate(), Fugacity() As Double
        Dim Capacity(), Volume(), Contact() As Double
        Dim FirstComp As Byte, SecondComp As Byte
        Dim GasConstant, BiotaFactor, TimeStep, Resistance, TotalLoss, LossRate, RelTotal, RateSum, Exchange As Double
        Dim y1 As Integer
        Dim EmissionRow As Integer
        Dim LL As Integer
        Dim ResultRow As Integer
        Dim HourlyEmission(,) As Double

        ' Each row of Pairs is one exchange pair of compartments: air-water, air-soil,
        ' water-sediment, water-suspended, water-biota. TransferCoeff holds the matching
        ' coefficient for each side of the pair.
        Pairs(1, 1) = 1
        Pairs(1, 2) = 2
        Pairs(2, 1) = 1
        Pairs(2, 2) = 3
        Pairs(3, 1) = 2
        Pairs(3, 2) = 4
        Pairs(4, 1) = 2
        Pairs(4, 2) = 5
        Pairs(5, 1) = 2
        Pairs(5, 2) = 6

        TransferCoeff(1, 1) = 10
        TransferCoeff(1, 2) = 0.05
        TransferCoeff(2, 1) = 2
        TransferCoeff(2, 2) = 0.01
        TransferCoeff(3, 1) = 0.001
        TransferCoeff(3, 2) = 0.0001
        TransferCoeff(4, 1) = 0.001
        TransferCoeff(4, 2) = 0.0001
        TransferCoeff(5, 1) = 0.001
        TransferCoeff(5, 2) = 0.0001


        For y1 = 1 To 6
            FlushRate(y1) = 0
        Next y1
        'Air:
        FlushRate(1) = EnvVal.AirResidTime
        ' Residence time becomes a per-hour flushing rate; a value of zero or less means no
        ' advective loss. Suspended matter is flushed with the water.
        If FlushRate(1) > 0 Then FlushRate(1) = 1 / FlushRate(1) / 24
        FlushRate(2) = EnvVal.WaterResidTime
        If FlushRate(2) > 0 Then FlushRate(2) = 1 / FlushRate(2) / 24
        FlushRate(5) = FlushRate(2)
        ReDim Diagonal(6)
        ReDim Loss(6)
        ReDim Concentration(6)
        ReDim Conductance(6)
        ReDim DegRate(6)
        ReDim Fugacity(6)
        GasConstant = 8.314
        BiotaFactor = 1
        ReDim Capacity(6)
        ReDim Volume(6)
        ReDim Contact(6)

        RelTotal = 0
        RateSum = 0

        With SubstVal

            ' Concentration first holds the DT50 values. They are turned into rates in DegRate
            ' before the scenario loop reuses Concentration, so that order must stay.
            Concentration = New Double() {0, .DT50air, .DT50water, .DT50soil, .DT50sed, .DT50suspsed, .DT50biota}
            ' -99 marks a missing value. The fill-ins write back into SubstVal and depend on
            ' order: Kow and Kaw must be set before Henry, KOC and BCF are derived from them.
            If Not (.LogKow = -99) Then .Kow = 10 ^ .LogKow
            If Not (.LogKaw = -99) Then .Kaw = 10 ^ .LogKaw
            If .Henry = -99 Then .Henry = .Kaw * GasConstant * EnvVal.Temperature
            If .KOC = -99 Then .KOC = 0.411 * .Kow
            If .BCF = -99 Then .BCF = 0.048 * .Kow

        End With

        ' Capacity per compartment. Soil, sediment and suspended matter scale the water capacity
        ' by KOC, organic carbon percent and SoilDensity, and biota scales it by BCF.
        Capacity(1) = 1 / (GasConstant * EnvVal.Temperature)
        Capacity(2) = 1 / SubstVal.Henry
        Capacity(3) = Capacity(2) * SubstVal.KOC * (EnvVal.SoilOC / 100) * EnvVal.SoilDensity
        Capacity(4) = Capacity(2) * SubstVal.KOC * (EnvVal.SedOC / 100) * EnvVal.SoilDensity
        Capacity(5) = Capacity(2) * SubstVal.KOC * (EnvVal.SuspOC / 100) * EnvVal.SoilDensity
        Capacity(6) = Capacity(2) * SubstVal.BCF * BiotaFactor

        ' Compartment volumes. Height is scaled by 1000 and soil and sediment depths are divided
        ' by 100, while WaterDepth is used as is, so each input carries its own unit.
        Volume(1) = EnvVal.Area * 1000000 * EnvVal.Height * 1000
        Volume(2) = EnvVal.Area * 1000000 * EnvVal.WaterDepth * (EnvVal.WaterFraction / 100)
        Volume(3) = EnvVal.Area * 1000000 * (EnvVal.SoilDepth / 100) * (100 - EnvVal.WaterFraction) / 100
        Volume(4) = EnvVal.Area * 1000000 * (EnvVal.SedDepth / 100) * (EnvVal.WaterFraction / 100)
        Volume(5) = Volume(2) * EnvVal.SuspFraction / 1000000
        Volume(6) = Volume(2) * EnvVal.BiotaFraction / 1000000

        Contact(1) = EnvVal.Area * EnvVal.WaterFraction / 100
        Contact(2) = EnvVal.Area * (100 - EnvVal.WaterFraction) / 100
        Contact(3) = EnvVal.Area * EnvVal.WaterFraction / 100
        Contact(4) = Volume(5) / 1.6666666666666667E-05
        Contact(5) = Volume(6) / 0.0016666666666666668
        Dim Hours As Integer, z1, q As Integer, p3, q1 As Integer

        ' Rounded to whole hours when stored as Integer; ObsTime 2 gives 17520.
        Hours = SubstVal.ObsTime * 24 * 365 'hourly basis
        TimeStep = 1
        ResultRow = 0
        EmissionRow = 0
        ReDim HourlyEmission(Hours, 6)
        'The parameter substance input is in years. The model works here with hours.
        For q = 1 To Hours Step TimeStep 'building the matrix of variations cum amounts.
            ' Column 0 of EmissionInput holds times in years. EmissionRow moves on to the last row
            ' whose time this hour has passed. Before the first row's time and past the last row's,
            ' that row's rates are used flat; between it and the next row, LINT interpolates them.
            Do While EmissionRow < SubstVal.NumEmissionData - 1 AndAlso (q / 24 / 365) > SubstVal.EmissionInput(EmissionRow + 1, 0)
                EmissionRow = EmissionRow + 1
            Loop
            If (q / 24 / 365) <= SubstVal.EmissionInput(EmissionRow, 0) OrElse EmissionRow = SubstVal.NumEmissionData - 1 Then
                For y1 = 1 To 6
                    HourlyEmission(q, y1) = SubstVal.EmissionInput(EmissionRow, y1)
                Next y1
            Else
                For y1 = 1 To 6
                    HourlyEmission(q, y1) = LINT(New Double() {SubstVal.EmissionInput(EmissionRow, 0), SubstVal.EmissionInput(EmissionRow + 1, 0)}, New Double() {SubstVal.EmissionInput(EmissionRow, y1), SubstVal.EmissionInput(EmissionRow + 1, y1)}, q / 24 / 365)
                Next y1
            End If
        Next q
        Dim EmissionTotal() As Double
        ' relEmission column 0 copies the time, and columns 1 to 6 become percent of the row
        ' total. A row totalling zero or less keeps its raw values, so its sum stays at or below
        ' zero and the scenario loop always skips it.
        ReDim EmissionTotal(0 To SubstVal.NumEmissionData - 1)
        For z1 = 0 To SubstVal.NumEmissionData - 1
            SubstVal.relEmission(z1, 0) = SubstVal.Emission(z1, 0)
            For q1 = 1 To 6
                EmissionTotal(z1) += SubstVal.Emission(z1, q1)
            Next
        Next

        For z1 = 0 To SubstVal.NumEmissionData - 1
            For q1 = 1 To 6
                If EmissionTotal(z1) > 0 Then
                    SubstVal.relEmission(z1, q1) = 100 * (SubstVal.EmissionInput(z1, q1) / EmissionTotal(z1))
                Else : SubstVal.relEmission(z1, q1) = SubstVal.EmissionInput(z1, q1)
                End If
            Next
        Next

        ' Moves ConnectionFraction percent times SludgeFraction percent of the water emission to
        ' soil; 80 and 25 move 20 percent. HourlyEmission is built before this step, so it is
        ' moved separately.
        ' Emission is rewritten from EmissionInput, so a second call moves the share only once.
        If SubstVal.UseSPT Then
            For p3 = 1 To Hours
                HourlyEmission(p3, 3) = HourlyEmission(p3, 3) + HourlyEmission(p3, 2) * (EnvVal.ConnectionFraction) / 100 * (SludgeFraction) / 100
                HourlyEmission(p3, 2) = HourlyEmission(p3, 2) - HourlyEmission(p3, 2) * (EnvVal.ConnectionFraction) / 100 * (SludgeFraction) / 100
            Next p3

            For z1 = 0 To SubstVal.NumEmissionData - 1
                SubstVal.relEmission(z1, 3) = SubstVal.relEmission(z1, 3) + SubstVal.relEmission(z1, 2) * (EnvVal.ConnectionFraction) / 100 * (SludgeFraction) / 100
                SubstVal.relEmission(z1, 2) = SubstVal.relEmission(z1, 2) - SubstVal.relEmission(z1, 2) * (EnvVal.ConnectionFraction) / 100 * (SludgeFraction) / 100
                SubstVal.Emission(z1, 3) = SubstVal.EmissionInput(z1, 3) + SubstVal.EmissionInput(z1, 2) * (EnvVal.ConnectionFraction) / 100 * (SludgeFraction) / 100
                SubstVal.Emission(z1, 2) = SubstVal.EmissionInput(z1, 2) - SubstVal.EmissionInput(z1, 2) * (EnvVal.ConnectionFraction) / 100 * (SludgeFraction) / 100
            Next
        End If

        ' Each pair's conductance uses two resistances in series, one per side, times the contact
        ' value in Contact. Conductance(6) stays zero because there are only five pairs.
        For y1 = 1 To 5
            FirstComp = Pairs(y1, 1)
            SecondComp = Pairs(y1, 2)
            Resistance = 1 / (TransferCoeff(y1, 1) * Capacity(FirstComp)) + 1 / (TransferCoeff(y1, 2) * Capacity(SecondComp))
            Conductance(y1) = Contact(y1) / Resistance
        Next y1
        Conductance(6) = 0

        For y1 = 1 To 6 ' damping constant
            ' A DT50 of zero means no degradation, not instant loss.
            If (Concentration(y1) <> 0) Then
                ' ln 2 / DT50 / 24 gives a per-hour rate; a DT50 of 1 gives about 0.0289.
                DegRate(y1) = Math.Log(2) / Concentration(y1) / 24
            Else : DegRate(y1) = 0
            End If
        Next y1

        RateSum = 0
        For y1 = 1 To 6
            RateSum += DegRate(y1) + FlushRate(y1)
        Next y1


        For y1 = 1 To 6
            Fugacity(y1) = 0
        Next y1

        For y1 = 1 To 6
            Diagonal(y1) = 0
            For q1 = 1 To 7
                Augmented(y1, q1) = 0
            Next q1
        Next y1

        ' Off-diagonals are minus the pair conductances. Each diagonal is the sum of its
        ' conductances plus the compartment's degradation and flushing loss, which gives the
        ' steady-state mass balance.
        For y1 = 1 To 5
            FirstComp = Pairs(y1, 1)
            SecondComp = Pairs(y1, 2)
            Augmented(FirstComp, SecondComp) = -Conductance(y1)
            Augmented(SecondComp, FirstComp) = -Conductance(y1)
        Next y1

        For y1 = 1 To 6
            For q1 = 1 To 6
                Diagonal(y1) = Diagonal(y1) - Augmented(y1, q1) 'steady-state
            Next q1
            Diagonal(y1) = Diagonal(y1) + Volume(y1) * Capacity(y1) * (DegRate(y1) + FlushRate(y1))
            Augmented(y1, y1) = Diagonal(y1)
        Next y1

        ' SystemMatrix keeps the unsolved matrix because GaussJordan changes the array it is
        ' given; Augmented is refilled from SystemMatrix for every emission row.
        For y1 = 1 To 6
            For q1 = 1 To 6
                SystemMatrix(y1, q1) = Augmented(y1, q1)
            Next q1
        Next y1


        For z1 = 0 To SubstVal.NumEmissionData - 1
            RelTotal = 0
            For y1 = 1 To 6
                RelTotal = RelTotal + SubstVal.relEmission(z1, y1)
            Next y1
            If RelTotal > 0 Then
                'N.B.: the substance.relEmission is percentage scale
                'Solutions matrix:

                For y1 = 1 To 6
                    For q1 = 1 To 6
                        Augmented(y1, q1) = SystemMatrix(y1, q1)
                    Next q1
                Next y1

                For y1 = 1 To 6
                    ' The system is linear, so feeding percentages instead of absolute emissions
                    ' leaves the shares, the half-life and the plateau factor unchanged.
                    Augmented(y1, 7) = SubstVal.relEmission(z1, y1) / SubstVal.MolarMass
                Next y1

                Augmented = GaussJordan(Augmented, 6)

                For y1 = 1 To 6
                    Fugacity(y1) = Augmented(y1, 7)
                Next y1

                For y1 = 1 To 6
                    Concentration(y1) = Fugacity(y1) * Capacity(y1)
                Next y1

                Overall(2) = 0
                For y1 = 1 To 6
                    Amount(y1) = Concentration(y1) * Volume(y1)
                    Overall(2) += Amount(y1)
                Next y1

                TotalLoss = 0
                For y1 = 1 To 6 ' system propaerty: parameter L
                    Loss(y1) = Volume(y1) * Concentration(y1) * (DegRate(y1) + FlushRate(y1))
                    TotalLoss = TotalLoss + Loss(y1)
                Next y1

                ' Overall loss rate per hour is total degradation plus flushing over the total
                ' amount held. If it is zero, Overall(3) keeps the previous row's value and the
                ' plateau factor becomes infinite.
                LossRate = TotalLoss / Overall(2)

                If LossRate <> 0 Then
                    ' 8760 hours per year, so the half-life is in years.
                    Overall(3) = Math.Log(2) / LossRate / 8760
                End If
                PlateauFactorValue(z1) = 1 + Math.Exp(-LossRate * 8760) / (1 - Math.Exp(-LossRate * 8760))
                GlobalDT50Value(z1) = Overall(3)

                For y1 = 1 To 6
                    ' Both become percentages: Loss of the total loss, Amount of the total amount.
                    Loss(y1) = Loss(y1) * 100 / TotalLoss
                    Amount(y1) = Amount(y1) * 100 / Overall(2)
                Next y1
                For y1 = 1 To 6
                    SteadyState(z1, y1) = Amount(y1)
                Next y1
                TotalLoss = 0

                For y1 = 1 To 6 ' system propaerty: parameter L
                    Loss(y1) = Volume(y1) * Concentration(y1) * (DegRate(y1) + FlushRate(y1))
                    TotalLoss = TotalLoss + Loss(y1)
                Next y1

            End If
        Next z1
        For y1 = 1 To 6
            ' The dynamic run starts from an empty environment, not from the steady state just
            ' solved.
            Fugacity(y1) = 0
        Next y1
        'Finite difference methods

        For LL = 1 To Hours Step TimeStep
            ' Explicit one-hour step: emission in, minus degradation and flushing, minus net
            ' exchange. The diagonal of SystemMatrix drops out, since its difference
            ' Fugacity(y1) - Fugacity(y1) is zero. Every Volume(y1)*Capacity(y1) must be nonzero.
            For y1 = 1 To 6
                Exchange = 0
                For q1 = 1 To 6
                    Exchange = Exchange - SystemMatrix(y1, q1) * (Fugacity(y1) - Fugacity(q1))
                Next q1
                Increment(y1) = (TimeStep / (Volume(y1) * Capacity(y1))) * ((HourlyEmission(LL, y1) / SubstVal.MolarMass) - Volume(y1) * Capacity(y1) * Fugacity(y1) * (DegRate(y1) + FlushRate(y1)) - Exchange)
            Next y1
            'Increment(y1) is ug
            For y1 = 1 To 6
                ' All six increments are computed before any is applied, so each step uses the
                ' previous hour's values.
                Fugacity(y1) = Fugacity(y1) + Increment(y1)
            Next
            'so i have calculated the internal contribution Increment(k) and the Fugacity at the
            'time LL with the external emissions.
            If (LL Mod 240) = 0 Then
                Result(ResultRow, 0) = LL / 24 / 365
                For y1 = 1 To 6
                    Result(ResultRow, y1) = Fugacity(y1) * Capacity(y1) * Volume(y1)
                Next y1
                ResultRow = ResultRow + 1
            End If
            EntriesResult = ResultRow
        Next LL

    End Sub

    ''' <summary>
    ''' Gauss-Jordan elimination on an n by n+1 augmented matrix using indices 1 to n; row and
    ''' column 0 are ignored. The pivot is the first nonzero entry at or below the diagonal, and
    ''' setting l = n ends that search. A column with no nonzero entry is skipped, leaving that
    ''' unknown undetermined. The array is changed in place and returned.
    ''' </summary>
    Function GaussJordan(ByVal a As Double(,), ByVal n As Integer) As Double(,)

        '       Purpose: Solve for a vector X(dim=n) which satisfies A*X=B
        '       Input:  A(I,J) - Matrix of coefficients of X, normally dim=NxN
        '               B(I)   - Matrix of elements
        '       Output: B(I)   - Solution vector X
        '       Note: A(I,J) and B(I) are destroyed after solution


        Dim Swap As Double, Factor As Double
        Dim i As Integer, l As Integer
        Dim PivotFound As Byte
        Dim j As Integer, Row As Integer, Col As Integer


        For i = 1 To n
            PivotFound = 0
            For l = i To n

                If a(l, i) <> 0 Then

                    For j = 1 To n + 1
                        Swap = a(i, j)
                        a(i, j) = a(l, j)
                        a(l, j) = Swap
                    Next j

                    PivotFound = 1
                    l = n
                End If
            Next l
            If PivotFound <> 0 Then

                Factor = 1 / a(i, i)
                For j = 1 To n + 1
                    a(i, j) = Factor * a(i, j)
                Next j

                For Row = 1 To n
                    If Row <> i Then
                        Factor = -a(Row, i)
                        For Col = 1 To n + 1
                            a(Row, Col) = a(Row, Col) + Factor * a(i, Col)
                        Next Col
                    End If
                Next Row
            End If
        Next i
        GaussJordan = a
    End Function


End Class
