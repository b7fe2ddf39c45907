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
        Dim x1, x2, x3, x4, x5 As Double
        SludgeFraction = 0D
        With SubstVal
            x1 = Math.Min(Math.Max(Math.Log10(.Henry), -4), 4)
            x2 = Math.Min(Math.Max(Math.Log10(.KOC), 0), 7)
        End With
        x4 = SubstVal.SPT(Int(x1) + 4, Int(x2))
        ' At log10 KOC of 7, and at log10 Henry of 4 below, there is no next column or row, so the
        ' edge value is used as is.
        If x2 <> 7 Then
            x5 = SubstVal.SPT(Int(x1) + 4, Int(x2) + 1)
            x3 = x4 + (x5 - x4) * (x2 - Int(x2))
        Else : x3 = x4
        End If
        If x1 <> 4 Then
            x4 = SubstVal.SPT(Int(x1) + 5, Int(x2))
            If x2 <> 7 Then
                x5 = SubstVal.SPT(Int(x1) + 5, Int(x2) + 1)
                SludgeFraction = x4 + (x5 - x4) * (x2 - Int(x2))
            Else : SludgeFraction = x4
            End If
            SludgeFraction = x3 + (SludgeFraction - x3) * (x1 - Int(x1))
        Else : SludgeFraction = x3
        End If

    End Function

    ''' <summary>
    ''' Fills in missing partition properties on SubstVal and solves the six-compartment steady
    ''' state for every emission row. It then steps hourly over ObsTime years. Compartments 1 to 6
    ''' are air, water, soil, sediment, suspended matter and biota, and Emission columns follow the
    ''' same order.
    ''' </summary>
    Public Sub CalculateDistribution()

        Dim M(6, 6) As Double
        Dim W3(3) As Double
        Dim K2(6) As Double
        Dim S(6, 6) As Double
        Dim V2(6, 7) As Double
        Dim I3(6, 6) As Double
        Dim u(6) As Double
        Dim L1(6) As Double
        Dim X3(), K1(), O4(), I(), p1(), w1() As Double
        Dim k(), w(), x1() As Double
        Dim R As Byte, P As Byte
        Dim O, X, O1, H, Y2, y, W4, d1, X2 As Double
        Dim y1 As Integer
        Dim P2 As Integer
        Dim LL As Integer
        Dim M1 As Integer
        Dim L(,) As Double

        ' Each row of M is one exchange pair of compartments: air-water, air-soil, water-sediment,
        ' water-suspended, water-biota. S holds the matching coefficient for each side of the
        ' pair.
        M(1, 1) = 1
        M(1, 2) = 2
        M(2, 1) = 1
        M(2, 2) = 3
        M(3, 1) = 2
        M(3, 2) = 4
        M(4, 1) = 2
        M(4, 2) = 5
        M(5, 1) = 2
        M(5, 2) = 6

        S(1, 1) = 10
        S(1, 2) = 0.05
        S(2, 1) = 2
        S(2, 2) = 0.01
        S(3, 1) = 0.001
        S(3, 2) = 0.0001
        S(4, 1) = 0.001
        S(4, 2) = 0.0001
        S(5, 1) = 0.001
        S(5, 2) = 0.0001


        For y1 = 1 To 6
            L1(y1) = 0
        Next y1
        'Air:
        L1(1) = EnvVal.AirResidTime
        ' Residence time becomes a per-hour flushing rate; a value of zero or less means no
        ' advective loss. Suspended matter is flushed with the water.
        If L1(1) > 0 Then L1(1) = 1 / L1(1) / 24
        L1(2) = EnvVal.WaterResidTime
        If L1(2) > 0 Then L1(2) = 1 / L1(2) / 24
        L1(5) = L1(2)
        ReDim X3(6)
        ReDim K1(6)
        ReDim O4(6)
        ReDim I(6)
        ReDim p1(6)
        ReDim w1(6)
        O = 8.314
        X = 1
        ReDim k(6)
        ReDim w(6)
        ReDim x1(6)

        W4 = 0
        d1 = 0

        With SubstVal

            ' O4 first holds the DT50 values. They are turned into rates in p1 before the scenario
            ' loop reuses O4 for concentrations, so that order must stay.
            O4 = New Double() {0, .DT50air, .DT50water, .DT50soil, .DT50sed, .DT50suspsed, .DT50biota}
            ' -99 marks a missing value. The fill-ins write back into SubstVal and depend on
            ' order: Kow and Kaw must be set before Henry, KOC and BCF are derived from them.
            If Not (.LogKow = -99) Then .Kow = 10 ^ .LogKow
            If Not (.LogKaw = -99) Then .Kaw = 10 ^ .LogKaw
            If .Henry = -99 Then .Henry = .Kaw * O * EnvVal.Temperature
            If .KOC = -99 Then .KOC = 0.411 * .Kow
            If .BCF = -99 Then .BCF = 0.048 * .Kow

        End With

        ' Capacity per compartment. Soil, sediment and suspended matter scale the water capacity
        ' by KOC, organic carbon percent and SoilDensity, and biota scales it by BCF.
        k(1) = 1 / (O * EnvVal.Temperature)
        k(2) = 1 / SubstVal.Henry
        k(3) = k(2) * SubstVal.KOC * (EnvVal.SoilOC / 100) * EnvVal.SoilDensity
        k(4) = k(2) * SubstVal.KOC * (EnvVal.SedOC / 100) * EnvVal.SoilDensity
        k(5) = k(2) * SubstVal.KOC * (EnvVal.SuspOC / 100) * EnvVal.SoilDensity
        k(6) = k(2) * SubstVal.BCF * X

        ' Compartment volumes. Height is scaled by 1000 and soil and sediment depths are divided
        ' by 100, while WaterDepth is used as is, so each input carries its own unit.
        w(1) = EnvVal.Area * 1000000 * EnvVal.Height * 1000
        w(2) = EnvVal.Area * 1000000 * EnvVal.WaterDepth * (EnvVal.WaterFraction / 100)
        w(3) = EnvVal.Area * 1000000 * (EnvVal.SoilDepth / 100) * (100 - EnvVal.WaterFraction) / 100
        w(4) = EnvVal.Area * 1000000 * (EnvVal.SedDepth / 100) * (EnvVal.WaterFraction / 100)
        w(5) = w(2) * EnvVal.SuspFraction / 1000000
        w(6) = w(2) * EnvVal.BiotaFraction / 1000000

        x1(1) = EnvVal.Area * EnvVal.WaterFraction / 100
        x1(2) = EnvVal.Area * (100 - EnvVal.WaterFraction) / 100
        x1(3) = EnvVal.Area * EnvVal.WaterFraction / 100
        x1(4) = w(5) / 1.6666666666666667E-05
        x1(5) = w(6) / 0.0016666666666666668
        Dim j As Integer, z1, q As Integer, p3, q1 As Integer

        ' Rounded to whole hours when stored as Integer; ObsTime 2 gives 17520.
        j = SubstVal.ObsTime * 24 * 365 'hourly basis
        O1 = 1
        M1 = 0
        P2 = 0
        ReDim L(j, 6)
        'The parameter substance input is in years. The model works here with hours.
        For q = 1 To j Step O1 'building the matrix of variations cum amounts.
            ' Column 0 of EmissionInput holds times in years. P2 moves on to the last row whose time
            ' this hour has passed. Before the first row's time and past the last row's, that
            ' row's rates are used flat; between rows P2 and P2 + 1, LINT interpolates them.
            Do While P2 < SubstVal.NumEmissionData - 1 AndAlso (q / 24 / 365) > SubstVal.EmissionInput(P2 + 1, 0)
                P2 = P2 + 1
            Loop
            If (q / 24 / 365) <= SubstVal.EmissionInput(P2, 0) OrElse P2 = SubstVal.NumEmissionData - 1 Then
                For y1 = 1 To 6
                    L(q, y1) = SubstVal.EmissionInput(P2, y1)
                Next y1
            Else
                For y1 = 1 To 6
                    L(q, y1) = LINT(New Double() {SubstVal.EmissionInput(P2, 0), SubstVal.EmissionInput(P2 + 1, 0)}, New Double() {SubstVal.EmissionInput(P2, y1), SubstVal.EmissionInput(P2 + 1, y1)}, q / 24 / 365)
                Next y1
            End If
        Next q
        Dim a() As Double
        ' relEmission column 0 copies the time, and columns 1 to 6 become percent of the row
        ' total. A row totalling zero or less keeps its raw values, so its sum stays at or below
        ' zero and the scenario loop always skips it.
        ReDim a(0 To SubstVal.NumEmissionData - 1)
        For z1 = 0 To SubstVal.NumEmissionData - 1
            SubstVal.relEmission(z1, 0) = SubstVal.Emission(z1, 0)
            For q1 = 1 To 6
                a(z1) += SubstVal.Emission(z1, q1)
            Next
        Next

        For z1 = 0 To SubstVal.NumEmissionData - 1
            For q1 = 1 To 6
                If a(z1) > 0 Then
                    SubstVal.relEmission(z1, q1) = 100 * (SubstVal.EmissionInput(z1, q1) / a(z1))
                Else : SubstVal.relEmission(z1, q1) = SubstVal.EmissionInput(z1, q1)
                End If
            Next
        Next

        ' Moves ConnectionFraction percent times SludgeFraction percent of the water emission to
        ' soil; 80 and 25 move 20 percent. L is built before this step, so it is moved separately.
        ' Emission is rewritten from EmissionInput, so a second call moves the share only once.
        If SubstVal.UseSPT Then
            For p3 = 1 To j
                L(p3, 3) = L(p3, 3) + L(p3, 2) * (EnvVal.ConnectionFraction) / 100 * (SludgeFraction) / 100
                L(p3, 2) = L(p3, 2) - L(p3, 2) * (EnvVal.ConnectionFraction) / 100 * (SludgeFraction) / 100
            Next p3

            For z1 = 0 To SubstVal.NumEmissionData - 1
                SubstVal.relEmission(z1, 3) = SubstVal.relEmission(z1, 3) + SubstVal.relEmission(z1, 2) * (EnvVal.ConnectionFraction) / 100 * (SludgeFraction) / 100
                SubstVal.relEmission(z1, 2) = SubstVal.relEmission(z1, 2) - SubstVal.relEmission(z1, 2) * (EnvVal.ConnectionFraction) / 100 * (SludgeFraction) / 100
                SubstVal.Emission(z1, 3) = SubstVal.EmissionInput(z1, 3) + SubstVal.EmissionInput(z1, 2) * (EnvVal.ConnectionFraction) / 100 * (SludgeFraction) / 100
                SubstVal.Emission(z1, 2) = SubstVal.EmissionInput(z1, 2) - SubstVal.EmissionInput(z1, 2) * (EnvVal.ConnectionFraction) / 100 * (SludgeFraction) / 100
            Next
        End If

        ' Each pair's conductance uses two resistances in series, one per side, times the contact
        ' value in x1. I(6) stays zero because there are only five pairs.
        For y1 = 1 To 5
            R = M(y1, 1)
            P = M(y1, 2)
            H = 1 / (S(y1, 1) * k(R)) + 1 / (S(y1, 2) * k(P))
            I(y1) = x1(y1) / H
        Next y1
        I(6) = 0

        For y1 = 1 To 6 ' damping constant
            ' A DT50 of zero means no degradation, not instant loss.
            If (O4(y1) <> 0) Then
                ' ln 2 / DT50 / 24 gives a per-hour rate; a DT50 of 1 gives about 0.0289.
                p1(y1) = Math.Log(2) / O4(y1) / 24
            Else : p1(y1) = 0
            End If
        Next y1

        d1 = 0
        For y1 = 1 To 6
            d1 += p1(y1) + L1(y1)
        Next y1


        For y1 = 1 To 6
            w1(y1) = 0
        Next y1

        For y1 = 1 To 6
            X3(y1) = 0
            For q1 = 1 To 7
                V2(y1, q1) = 0
            Next q1
        Next y1

        ' Off-diagonals are minus the pair conductances. Each diagonal is the sum of its
        ' conductances plus the compartment's degradation and flushing loss, which gives the
        ' steady-state mass balance.
        For y1 = 1 To 5
            R = M(y1, 1)
            P = M(y1, 2)
            V2(R, P) = -I(y1)
            V2(P, R) = -I(y1)
        Next y1

        For y1 = 1 To 6
            For q1 = 1 To 6
                X3(y1) = X3(y1) - V2(y1, q1) 'steady-state
            Next q1
            X3(y1) = X3(y1) + w(y1) * k(y1) * (p1(y1) + L1(y1))
            V2(y1, y1) = X3(y1)
        Next y1

        ' I3 keeps the unsolved matrix because GaussJordan changes the array it is given; V2 is
        ' refilled from I3 for every emission row.
        For y1 = 1 To 6
            For q1 = 1 To 6
                I3(y1, q1) = V2(y1, q1)
            Next q1
        Next y1


        For z1 = 0 To SubstVal.NumEmissionData - 1
            W4 = 0
            For y1 = 1 To 6
                W4 = W4 + SubstVal.relEmission(z1, y1)
            Next y1
            If W4 > 0 Then
                'N.B.: the substance.relEmission is percentage scale
                'Solutions matrix:

                For y1 = 1 To 6
                    For q1 = 1 To 6
                        V2(y1, q1) = I3(y1, q1)
                    Next q1
                Next y1

                For y1 = 1 To 6
                    ' The system is linear, so feeding percentages instead of absolute emissions
                    ' leaves the shares, the half-life and the plateau factor unchanged.
                    V2(y1, 7) = SubstVal.relEmission(z1, y1) / SubstVal.MolarMass
                Next y1

                V2 = GaussJordan(V2, 6)

                For y1 = 1 To 6
                    w1(y1) = V2(y1, 7)
                Next y1

                For y1 = 1 To 6
                    O4(y1) = w1(y1) * k(y1)
                Next y1

                W3(2) = 0
                For y1 = 1 To 6
                    K2(y1) = O4(y1) * w(y1)
                    W3(2) += K2(y1)
                Next y1

                Y2 = 0
                For y1 = 1 To 6 ' system propaerty: parameter L
                    K1(y1) = w(y1) * O4(y1) * (p1(y1) + L1(y1))
                    Y2 = Y2 + K1(y1)
                Next y1

                ' Overall loss rate per hour is total degradation plus flushing over the total
                ' amount held. If it is zero, W3(3) keeps the previous row's value and the plateau
                ' factor becomes infinite.
                y = Y2 / W3(2)

                If y <> 0 Then
                    ' 8760 hours per year, so the half-life is in years.
                    W3(3) = Math.Log(2) / y / 8760
                End If
                PlateauFactorValue(z1) = 1 + Math.Exp(-y * 8760) / (1 - Math.Exp(-y * 8760))
                GlobalDT50Value(z1) = W3(3)

                For y1 = 1 To 6
                    ' Both become percentages: K1 of the total loss, K2 of the total amount.
                    K1(y1) = K1(y1) * 100 / Y2
                    K2(y1) = K2(y1) * 100 / W3(2)
                Next y1
                For y1 = 1 To 6
                    SteadyState(z1, y1) = K2(y1)
                Next y1
                Y2 = 0

                For y1 = 1 To 6 ' system propaerty: parameter L
                    K1(y1) = w(y1) * O4(y1) * (p1(y1) + L1(y1))
                    Y2 = Y2 + K1(y1)
                Next y1

            End If
        Next z1
        For y1 = 1 To 6
            ' The dynamic run starts from an empty environment, not from the steady state just
            ' solved.
            w1(y1) = 0
        Next y1
        'Finite difference methods

        For LL = 1 To j Step O1
            ' Explicit one-hour step: emission in, minus degradation and flushing, minus net
            ' exchange. The diagonal of I3 drops out, since its difference w1(y1) - w1(y1) is
            ' zero. Every w(y1)*k(y1) must be nonzero.
            For y1 = 1 To 6
                X2 = 0
                For q1 = 1 To 6
                    X2 = X2 - I3(y1, q1) * (w1(y1) - w1(q1))
                Next q1
                u(y1) = (O1 / (w(y1) * k(y1))) * ((L(LL, y1) / SubstVal.MolarMass) - w(y1) * k(y1) * w1(y1) * (p1(y1) + L1(y1)) - X2)
            Next y1
            'u(y1) is ug
            For y1 = 1 To 6
                ' All six increments are computed before any is applied, so each step uses the
                ' previous hour's values.
                w1(y1) = w1(y1) + u(y1)
            Next
            'so i have calculated the internal contribution u(k) and the w1 at the time
            'LL with the external emissions.
            If (LL Mod 240) = 0 Then
                Result(M1, 0) = LL / 24 / 365
                For y1 = 1 To 6
                    Result(M1, y1) = w1(y1) * k(y1) * w(y1)
                Next y1
                M1 = M1 + 1
            End If
            EntriesResult = M1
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


        Dim B As Double, C As Double
        Dim i As Integer, l As Integer
        Dim k As Byte
        Dim j As Integer, Y7 As Integer, k1 As Integer


        For i = 1 To n
            k = 0
            For l = i To n

                If a(l, i) <> 0 Then

                    For j = 1 To n + 1
                        B = a(i, j)
                        a(i, j) = a(l, j)
                        a(l, j) = B
                    Next j

                    k = 1
                    l = n
                End If
            Next l
            If k <> 0 Then

                C = 1 / a(i, i)
                For j = 1 To n + 1
                    a(i, j) = C * a(i, j)
                Next j

                For Y7 = 1 To n
                    If Y7 <> i Then
                        C = -a(Y7, i)
                        For k1 = 1 To n + 1
                            a(Y7, k1) = a(Y7, k1) + C * a(i, k1)
                        Next k1
                    End If
                Next Y7
            End If
        Next i
        GaussJordan = a
    End Function


End Class
