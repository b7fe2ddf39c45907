''' <summary>
''' One environment scenario, as Study.CalculateDistribution reads it. Units follow the
''' scenario table of the database.
''' </summary>
Public Class Environment

    Dim ScenarioNameValue As String
    Dim HeightValue As Double
    Dim AreaValue As Double
    Dim WaterFractionValue As Double
    Dim WaterDepthValue As Double
    Dim SoilDepthValue As Double
    Dim SedDepthValue As Double
    Dim SuspFractionValue As Double
    Dim BiotaFractionValue As Double
    Dim SoilDensityValue As Double
    Dim SoilOCValue As Double
    Dim SedOCValue As Double
    Dim SuspOCValue As Double
    Dim TemperatureValue As Double
    Dim AirResidTimeValue As Double
    Dim WaterResidTimeValue As Double
    Dim ConnectionFractionValue As Double

    ''' <summary>
    ''' Height of the air compartment in km.
    ''' </summary>
    Public Property Height As Double
        Set(ByVal value As Double)
            HeightValue = value
        End Set
        Get
            Return HeightValue
        End Get
    End Property
    ''' <summary>
    ''' Area in km2.
    ''' </summary>
    Public Property Area As Double
        Set(ByVal value As Double)
            AreaValue = value
        End Set
        Get
            Return AreaValue
        End Get
    End Property
    ''' <summary>
    ''' Share of the area covered by water, in percent.
    ''' </summary>
    Public Property WaterFraction As Double
        Set(ByVal value As Double)
            WaterFractionValue = value
        End Set
        Get
            Return WaterFractionValue
        End Get
    End Property
    ''' <summary>
    ''' Water depth in m.
    ''' </summary>
    Public Property WaterDepth As Double
        Set(ByVal value As Double)
            WaterDepthValue = value
        End Set
        Get
            Return WaterDepthValue
        End Get
    End Property
    ''' <summary>
    ''' Soil depth in cm.
    ''' </summary>
    Public Property SoilDepth As Double
        Set(ByVal value As Double)
            SoilDepthValue = value
        End Set
        Get
            Return SoilDepthValue
        End Get
    End Property
    ''' <summary>
    ''' Sediment depth in cm.
    ''' </summary>
    Public Property SedDepth As Double
        Set(ByVal value As Double)
            SedDepthValue = value
        End Set
        Get
            Return SedDepthValue
        End Get
    End Property
    ''' <summary>
    ''' Suspended sediment in ppm of the water volume.
    ''' </summary>
    Public Property SuspFraction As Double
        Set(ByVal value As Double)
            SuspFractionValue = value
        End Set
        Get
            Return SuspFractionValue
        End Get
    End Property
    ''' <summary>
    ''' Biota in ppm of the water volume.
    ''' </summary>
    Public Property BiotaFraction As Double
        Set(ByVal value As Double)
            BiotaFractionValue = value
        End Set
        Get
            Return BiotaFractionValue
        End Get
    End Property
    ''' <summary>
    ''' Density of the soil, sediment and suspended solids in kg/L.
    ''' </summary>
    Public Property SoilDensity As Double
        Set(ByVal value As Double)
            SoilDensityValue = value
        End Set
        Get
            Return SoilDensityValue
        End Get
    End Property
    ''' <summary>
    ''' Organic carbon of soil, in percent.
    ''' </summary>
    Public Property SoilOC As Double
        Set(ByVal value As Double)
            SoilOCValue = value
        End Set
        Get
            Return SoilOCValue
        End Get
    End Property
    ''' <summary>
    ''' Organic carbon of sediment, in percent.
    ''' </summary>
    Public Property SedOC As Double
        Set(ByVal value As Double)
            SedOCValue = value
        End Set
        Get
            Return SedOCValue
        End Get
    End Property
    ''' <summary>
    ''' Organic carbon of suspended sediment, in percent.
    ''' </summary>
    Public Property SuspOC As Double
        Set(ByVal value As Double)
            SuspOCValue = value
        End Set
        Get
            Return SuspOCValue
        End Get
    End Property
    ''' <summary>
    ''' Temperature in K.
    ''' </summary>
    Public Property Temperature As Double
        Set(ByVal value As Double)
            TemperatureValue = value
        End Set
        Get
            Return TemperatureValue
        End Get
    End Property
    ''' <summary>
    ''' Residence time of air in days; zero or less means no advective loss.
    ''' </summary>
    Public Property AirResidTime As Double
        Set(ByVal value As Double)
            AirResidTimeValue = value
        End Set
        Get
            Return AirResidTimeValue
        End Get
    End Property
    ''' <summary>
    ''' Residence time of water in days; zero or less means no advective loss.
    ''' </summary>
    Public Property WaterResidTime As Double
        Set(ByVal value As Double)
            WaterResidTimeValue = value
        End Set
        Get
            Return WaterResidTimeValue
        End Get
    End Property
    ''' <summary>
    ''' Share of the water emission that reaches a sewage treatment plant, in percent.
    ''' </summary>
    Public Property ConnectionFraction As Double
        Set(ByVal value As Double)
            ConnectionFractionValue = value
        End Set
        Get
            Return ConnectionFractionValue
        End Get
    End Property

    Sub New(ByVal Name As String)
        ScenarioNameValue = Name
    End Sub

End Class
