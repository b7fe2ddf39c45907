' Holds one substance's properties and emission schedule, which Study reads and partly rewrites
' while it calculates. The caller passes the emission rows and the SPT table to the constructor,
' then sets the partition values, half-lives, observation time and NumEmissionData before Study
' runs. Study fills any value left at -99 from the others. It also writes relEmission, and
' rewrites Emission when UseSPT is on. EmissionInput keeps the caller's rows, so the calculation
' can be run again.
Imports System
Public Class Substance

    Dim SubstanceNameValue As String
    Dim MolarMassValue As Double
    Dim LogKowValue As Double
    Dim LogKawValue As Double
    Dim HenryValue As Double
    Dim KOCValue As Double
    Dim BCFValue As Double
    Dim DT50airValue As Double
    Dim DT50waterValue As Double
    Dim DT50sedValue As Double
    Dim DT50suspsedValue As Double
    Dim DT50soilValue As Double
    Dim DT50biotaValue As Double
    ''' <summary>
    ''' Working copy of the emission rows. Study overwrites its water and soil columns from
    ''' EmissionInput when UseSPT is set.
    ''' </summary>
    Dim EmissionValue(,) As Double
    Dim EmissionInputValue(,) As Double
    Dim NumEmissionDataValue As Integer
    Dim EmissionTimeValue As Double
    ''' <summary>
    ''' In years. Study multiplies it by 24 * 365 to get the number of hourly steps, so 2 gives
    ''' 17520 steps.
    ''' </summary>
    Dim ObsTimeValue As Double
    Dim KowValue As Double
    Dim KawValue As Double
    Dim SPTValues(,) As Double
    Dim UseSPTValue As Boolean
    ''' <summary>
    ''' Fixed at rows 0 to 1000 and columns 0 to 6, so NumEmissionData may not exceed 1001.
    ''' </summary>
    Dim relEmissionValue(1000, 6) As Double

    ''' <summary>
    ''' Count of emission rows that Study walks, 0 to NumEmissionData - 1. It must be at least 1 and
    ''' no larger than the row count of the emission array.
    ''' </summary>
    Public Property NumEmissionData As Integer
        Set(ByVal value As Integer)
            NumEmissionDataValue = value
        End Set
        Get
            Return NumEmissionDataValue
        End Get
    End Property
    Public Property UseSPT As Boolean
        Set(ByVal value As Boolean)
            UseSPTValue = value
        End Set
        Get
            Return UseSPTValue
        End Get
    End Property
    Public Property ObsTime As Double
        Set(ByVal value As Double)
            ObsTimeValue = value
        End Set
        Get
            Return ObsTimeValue
        End Get
    End Property
    Public Property EmissionTime As Double
        Set(ByVal value As Double)
            EmissionTimeValue = value
        End Set
        Get
            Return EmissionTimeValue
        End Get
    End Property
    ''' <summary>
    ''' Column 0 is a time in years. Columns 1 to 6 are compartment rates, in the order Study uses
    ''' for DT50: air, water, soil, sediment, suspended sediment, biota.
    ''' </summary>
    Default Public Property Emission(ByVal Index1 As Integer, ByVal Index2 As Integer) As Double
        Set(ByVal value As Double)
            EmissionValue(Index1, Index2) = value
        End Set
        Get
            Return EmissionValue(Index1, Index2)
        End Get
    End Property
    ''' <summary>
    ''' The emission rows as the caller handed them in. Study reads these, so a second calculation
    ''' does not move the SPT share again.
    ''' </summary>
    Public ReadOnly Property EmissionInput(ByVal Index1 As Integer, ByVal Index2 As Integer) As Double
        Get
            Return EmissionInputValue(Index1, Index2)
        End Get
    End Property
    ''' <summary>
    ''' Study writes column 0 as the row's time. Columns 1 to 6 become each compartment's percentage
    ''' of the row total, or the raw rate when that total is zero.
    ''' </summary>
    Public Property relEmission(ByVal Index1 As Integer, ByVal Index2 As Integer) As Double
        Get
            Return relEmissionValue(Index1, Index2)
        End Get
        Set(ByVal value As Double)
            relEmissionValue(Index1, Index2) = value
        End Set
    End Property
    ''' <summary>
    ''' Each DT50 is in days, since Study turns it into an hourly rate as ln 2 / DT50 / 24. Zero
    ''' means no degradation in that compartment.
    ''' </summary>
    Public Property DT50biota As Double
        Set(ByVal value As Double)
            DT50biotaValue = value
        End Set
        Get
            Return DT50biotaValue
        End Get
    End Property
    Public Property DT50soil As Double
        Set(ByVal value As Double)
            DT50soilValue = value
        End Set
        Get
            Return DT50soilValue
        End Get
    End Property
    Public Property DT50suspsed As Double
        Set(ByVal value As Double)
            DT50suspsedValue = value
        End Set
        Get
            Return DT50suspsedValue
        End Get
    End Property
    Public Property DT50sed As Double
        Set(ByVal value As Double)
            DT50sedValue = value
        End Set
        Get
            Return DT50sedValue
        End Get
    End Property
    Public Property DT50water As Double
        Set(ByVal value As Double)
            DT50waterValue = value
        End Set
        Get
            Return DT50waterValue
        End Get
    End Property
    Public Property DT50air As Double
        Set(ByVal value As Double)
            DT50airValue = value
        End Set
        Get
            Return DT50airValue
        End Get
    End Property
    Public Property BCF As Double
        Set(ByVal value As Double)
            BCFValue = value
        End Set
        Get
            Return BCFValue
        End Get
    End Property
    ''' <summary>
    ''' -99 means unknown, and Study then sets it to 0.411 * Kow. When UseSPT is on it must be
    ''' positive, because SludgeFraction takes its log10.
    ''' </summary>
    Public Property KOC As Double
        Set(ByVal value As Double)
            KOCValue = value
        End Set
        Get
            Return KOCValue
        End Get
    End Property
    ''' <summary>
    ''' -99 means unknown, and Study derives it as Kaw * R * T. It must be nonzero, since the water
    ''' capacity is 1 / Henry.
    ''' </summary>
    Public Property Henry As Double
        Set(ByVal value As Double)
            HenryValue = value
        End Set
        Get
            Return HenryValue
        End Get
    End Property
    Public Property LogKaw As Double
        Set(ByVal value As Double)
            LogKawValue = value
        End Set
        Get
            Return LogKawValue
        End Get
    End Property
    ''' <summary>
    ''' -99 means not given. Otherwise Study sets Kow to 10 ^ LogKow, overwriting any Kow set
    ''' directly.
    ''' </summary>
    Public Property LogKow As Double
        Set(ByVal value As Double)
            LogKowValue = value
        End Set
        Get
            Return LogKowValue
        End Get
    End Property
    ''' <summary>
    ''' Study divides every emission rate by this, so it must be nonzero.
    ''' </summary>
    Public Property MolarMass As Double
        Set(ByVal value As Double)
            MolarMassValue = value
        End Set
        Get
            Return MolarMassValue
        End Get
    End Property
    Public Property SubstanceName As String
        Set(ByVal value As String)
            SubstanceNameValue = value
        End Set
        Get
            Return SubstanceNameValue
        End Get
    End Property
    Public Property Kaw As Double
        Set(ByVal value As Double)
            KawValue = value
        End Set
        Get
            Return KawValue
        End Get
    End Property
    Public Property Kow As Double
        Set(ByVal value As Double)
            KowValue = value
        End Set
        Get
            Return KowValue
        End Get
    End Property
    ''' <summary>
    ''' Study interpolates in this grid with rows from Int(log10 Henry) + 4 and + 5, which run 0 to
    ''' 8. Its columns come from Int(log10 KOC) and + 1, which run 0 to 7.
    ''' </summary>
    Public Property SPT(ByVal Index1 As Integer, ByVal Index2 As Integer) As Double
        Set(ByVal value As Double)
            SPTValues(Index1, Index2) = value
        End Set
        Get
            Return SPTValues(Index1, Index2)
        End Get
    End Property

    ''' <summary>
    ''' The emission array is kept as EmissionInput and copied into Emission, so Study's changes
    ''' to Emission do not reach the caller's array. SPT is kept by reference.
    ''' </summary>
    Sub New(ByVal Name As String, ByVal Emission(,) As Double, ByVal SPT(,) As Double)
        SubstanceName = Name
        EmissionInputValue = Emission
        ' Clone copies the Double values, so writes to EmissionValue leave EmissionInputValue
        ' unchanged.
        EmissionValue = Emission.Clone
        SPTValues = SPT
    End Sub

End Class
