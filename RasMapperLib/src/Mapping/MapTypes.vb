' Defines a fixed catalogue of result map kinds as shared read-only instances. Each instance
' carries its XML, display and layer names, its capability flags, a unit kind, and a default
' colour scale with default values. Shared initializers run in declaration order, so the
' default-value arrays come first, then the instances, then the lists that group the instances by
' use. LoadFromXMLName and LoadFromDescription search AvailableTypes to turn saved strings back
' into instances, and XMLSave writes the string that LoadFromXMLName reads. Each instance builds
' its default surface fill once, in the constructor.
Imports System
Imports System.Collections.Generic

Namespace Mapping
Public Class MapTypes
    ''' <summary>
    ''' These arrays must stay above the instances that use them, because a shared array declared
    ''' below an instance would still be Nothing when that instance is built. Some instances receive
    ''' the same array: Courant, Froude and ResidenceTime share one, Duration and Recession share
    ''' one, and Depth and CellWet share one. DefaultValues hands out the stored array itself, so
    ''' writing into it changes every type that shares it.
    ''' </summary>
    Private Shared ReadOnly DepthDefaultValues() As Double = {0, 15}
    Private Shared ReadOnly WSELDefaultValues() As Double = {0, 100}
    Private Shared ReadOnly FlowDefaultValues() As Double = {0, 10000}
    Private Shared ReadOnly DepthMMCDefaultValues() As Double = {0, 2, 6, 15}
    Private Shared ReadOnly VelocityDefaultValues() As Double = {0, 2, 4, 6, 8, 10, 15}
    Private Shared ReadOnly DVDefaultValues() As Double = {0, 10}
    Private Shared ReadOnly DVSquaredDefaultValues() As Double = {0, 30}
    Private Shared ReadOnly CourantDefaultValues() As Double = {0, 0.25, 0.5, 0.75, 1.0, 1.25, 1.5, 1.75, 2.0}
    Private Shared ReadOnly ArrivalTimeDefaultValues() As Double = {0, 1, 2, 4, 6, 8}
    Private Shared ReadOnly DurationDefaultValues() As Double = {0, 1, 3, 6, 12, 24}
    Private Shared ReadOnly ShearDefaultValues() As Double = {0, 0.1, 0.5, 1, 2, 5}
    Private Shared ReadOnly StreamPowerDefaultValues() As Double = {0, 2, 5, 10, 25, 50}
    Private Shared ReadOnly IceDefaultValues() As Double = {0, 10}
    Private Shared ReadOnly DepthForecastDefaultValues() As Double = {0, 2, 6, 15}
    Private Shared ReadOnly ManningsDefaultValues() As Double = {0, 0.02, 0.06, 0.15, 0.3}

    ''' <summary>
    ''' After the four names, the arguments are, in order: can animate, static min/max profile,
    ''' dynamic min/max profile, needs depth threshold, valid in 1D, storage and 2D areas, unit
    ''' kind, colour scale and default values. Every instance here leaves out the two optional
    ''' arguments, so each gets DefaultUseDatasetMinMax False and a stretched surface fill.
    ''' </summary>
    Public Shared ReadOnly Depth As New MapTypes("depth", "Depth", "Depth", "Flood Inundation Depths", True, True, True, False, True, True, True, UnitType.Length, ColorScales.Depth, DepthDefaultValues)
    ''' <summary>
    ''' LaplacianU, LaplacianV, DepthRange, VelocityRange and ArrivalRange are not in
    ''' AvailableTypes, so neither lookup function can return them; their XML names load as Unknown.
    ''' </summary>
    Public Shared ReadOnly LaplacianU As New MapTypes("laplacianU", "Laplacian U", "Laplacian U", "Laplacian U", True, False, False, False, False, False, True, UnitType.Unitless, ColorScales.Depth, New Double() {0, 0.1})
    Public Shared ReadOnly LaplacianV As New MapTypes("laplacianV", "Laplacian V", "Laplacian V", "Laplacian V", True, False, False, False, False, False, True, UnitType.Unitless, ColorScales.Depth, New Double() {0, 0.1})
    Public Shared ReadOnly Elevation As New MapTypes("elevation", "Water Surface Elevation", "WSE", "Water Surface Elevations", True, True, True, False, True, True, True, UnitType.Length, ColorScales.WaterSurfaceElevation, WSELDefaultValues)
    Public Shared ReadOnly Flow As New MapTypes("flow", "Flow (1D Only)", "Flow", "Total Flow", True, True, True, False, True, False, False, UnitType.VolumetricFlow, ColorScales.Depth, FlowDefaultValues)
    Public Shared ReadOnly Courant As New MapTypes("courant", "Courant", "Courant", "Courant Description", True, False, False, False, True, False, True, UnitType.Unitless, ColorScales.Courant, CourantDefaultValues)
    Public Shared ReadOnly Froude As New MapTypes("froude", "Froude", "Froude", "Froude Description", True, False, False, False, True, False, True, UnitType.Unitless, ColorScales.Courant, CourantDefaultValues)
    Public Shared ReadOnly ResidenceTime As New MapTypes("residenceTime", "Residence Time (2D Only)", "Residence Time", "Residence Time", True, False, False, False, False, False, True, UnitType.Unitless, ColorScales.Courant, CourantDefaultValues)
    Public Shared ReadOnly Velocity As New MapTypes("velocity", "Velocity", "Velocity", "Velocities", True, True, True, False, True, False, True, UnitType.Speed, ColorScales.Velocity, VelocityDefaultValues)
    Public Shared ReadOnly DepthTimesVelocity As New MapTypes("depth and velocity", "Depth * Velocity", "D * V", "Depth times Velocity", True, True, False, False, True, False, True, UnitType.LengthTimesSpeed, ColorScales.Hazard, DVDefaultValues)
    Public Shared ReadOnly DepthTimesVelocitySquared As New MapTypes("depth and velocity squared", "Depth * Velocity^2", "D * V^2", "Depth times Velocity squared", True, True, False, False, True, False, True, UnitType.LengthTimesSpeedSquared, ColorScales.Hazard, DVSquaredDefaultValues)
    ''' <summary>
    ''' ArrivalTime, ArrivalTimeMax, Duration, Recession, FractionInundated and ArrivalRange set all
    ''' three profile flags False, so HasProfile is False for each of them. All of these except
    ''' ArrivalTimeMax pass True for needing a depth threshold.
    ''' </summary>
    Public Shared ReadOnly ArrivalTime As New MapTypes("arrival time", "Arrival Time", "Arrival Time", "The time (from a specified Start Time) for water to reach a specified flood depth", False, False, False, True, True, True, True, UnitType.Time, ColorScales.ArrivalTime, ArrivalTimeDefaultValues)
    Public Shared ReadOnly ArrivalTimeMax As New MapTypes("arrival time max", "Arrival Time (Max)", "Arrival Time (Max)", "The time (from a specified Start Time) for water to reach its maximum flood depth", False, False, False, False, True, True, True, UnitType.Time, ColorScales.ArrivalTime, ArrivalTimeDefaultValues)
    Public Shared ReadOnly Duration As New MapTypes("duration", "Duration", "Duration", "Length of Time a location is inundated to a specified flood depth", False, False, False, True, True, True, True, UnitType.Time, ColorScales.Duration, DurationDefaultValues)
    Public Shared ReadOnly Recession As New MapTypes("recession", "Recession", "Recession", "Length of Time until a location ceases to be inundated to a specified flood depth", False, False, False, True, True, True, True, UnitType.Time, ColorScales.Duration, DurationDefaultValues)
    Public Shared ReadOnly FractionInundated As New MapTypes("fraction inundated", "Percent Time Inundated", "Percent Time Inundated", "Percent of Time a location is inundated during the simulation", False, False, False, True, True, True, True, UnitType.Percent, ColorScales.GreenRed, {0, 100})
    Public Shared ReadOnly ShearStress As New MapTypes("Shear", "Shear Stress", "Shear Stress", "Shear Stress", True, True, True, False, True, False, True, UnitType.PoundsPerArea, ColorScales.Shear, ShearDefaultValues)
    Public Shared ReadOnly StreamPower As New MapTypes("stream power", "Stream Power", "Stream Power", "Stream Power", True, True, True, False, True, False, True, UnitType.PoundsPerLengthTime, ColorScales.StreamPower, StreamPowerDefaultValues)
    Public Shared ReadOnly CellWet As New MapTypes("wet cells", "Wet Cells", "Wet Cells", "Fill cell with wet/dry value", True, True, True, True, True, True, True, UnitType.Length, ColorScales.Depth, DepthDefaultValues)
    Public Shared ReadOnly Arbitrary2D As New MapTypes("Sediment", "Sediment", "Sediment", "Sediment", True, False, False, False, False, False, True, UnitType.Unitless, ColorScales.Depth, New Double() {0, 1})
    Public Shared ReadOnly DepthRange As New MapTypes("depth range", "Depth Range", "Depth Range", "Depth Range", True, True, True, False, True, True, True, UnitType.Length, ColorScales.Depth, New Double() {0, 1})
    Public Shared ReadOnly VelocityRange As New MapTypes("velocity range", "Velocity Range", "Velocity Range", "Velocity Range", True, True, True, False, True, True, True, UnitType.Speed, ColorScales.Depth, New Double() {0, 1})
    Public Shared ReadOnly ArrivalRange As New MapTypes("arrival time range", "Arrival Time Range", "Arrival Time Range", "Arrival Time Range", False, False, False, True, True, True, True, UnitType.Time, ColorScales.Depth, New Double() {0, 1})
    ''' <summary>
    ''' Unknown is the fallback that LoadFromXMLName returns. Every flag is False and its unit is
    ''' Unitless, so HasProfile and all four unit properties report False for it.
    ''' </summary>
    Public Shared ReadOnly Unknown As New MapTypes("Unknown", "Unknown", "Unknown", "Unknown", False, False, False, False, False, False, False, UnitType.Unitless, ColorScales.Depth, New Double() {0, 1})

    ' Types that can be generated from within a 2D or 1D Computational Mesh
    Public Shared ReadOnly AvailableTypes As New List(Of MapTypes)(New MapTypes() _
        {Elevation, Velocity, Flow, Depth,
         Courant, Froude, ResidenceTime, ShearStress, DepthTimesVelocity, DepthTimesVelocitySquared,
         ArrivalTime, ArrivalTimeMax, Duration, Recession, FractionInundated, StreamPower, Arbitrary2D, CellWet})

    ''' <summary>
    ''' Holds the same entries as AvailableTypes without Arbitrary2D, with Recession placed ahead of
    ''' Duration.
    ''' </summary>
    Public Shared ReadOnly UnsteadyTypes As New List(Of MapTypes)(New MapTypes() _
        {Elevation, Velocity, Flow, Depth,
         Courant, Froude, ResidenceTime, ShearStress, DepthTimesVelocity, DepthTimesVelocitySquared,
         ArrivalTime, ArrivalTimeMax, Recession, Duration, FractionInundated, StreamPower, CellWet})

    ' Types that can be generated from the TimeSeries Results Extension
    Public Shared ReadOnly TimeSeriesPlotTypes As New List(Of MapTypes)(New MapTypes() _
        {Elevation, Velocity, Depth})


    ''' <summary>
    ''' None of these types needs a depth threshold, and none uses time units.
    ''' </summary>
    Public Shared ReadOnly SteadyTypes As New List(Of MapTypes)(New MapTypes() _
        {Elevation, Velocity, Flow, Depth, ShearStress, DepthTimesVelocity, DepthTimesVelocitySquared, StreamPower})

    Public Shared ReadOnly UncertaintyAnalysisTypes As New List(Of MapTypes)(New MapTypes() _
        {FractionInundated})

    ''' <summary>
    ''' Generic 2D types defined ahead for known unsteady output datasets, matched by HDF5Dataset.
    ''' None are defined here, so every dataset gets only its plain generic entry.
    ''' </summary>
    Public Shared ReadOnly UnsteadyGeneric2DDefinedTypes As New List(Of Generic2DMapType)

    ''' <summary>
    ''' Maps a saved XML name back to its instance and never returns Nothing. For example,
    ''' "velocity" gives Velocity, while "depth range" gives Unknown because DepthRange is not in
    ''' AvailableTypes.
    ''' </summary>
    Public Shared Function LoadFromXMLName(name As String) As MapTypes
        ' This is a linear scan, and the first entry whose XMLName matches wins.
        Dim mt As MapTypes = AvailableTypes.FirstOrDefault(Function(t As MapTypes) t.XMLName = name)
        If mt Is Nothing Then mt = Unknown
        Return mt
    End Function

    ''' <summary>
    ''' Matches against Description, the display name, and returns Nothing when nothing matches. For
    ''' example, "Water Surface Elevation" gives Elevation, but "WSE" gives Nothing because "WSE" is
    ''' only the layer name.
    ''' </summary>
    Public Shared Function LoadFromDescription(desc As String) As MapTypes
        Return AvailableTypes.FirstOrDefault(Function(mt As MapTypes) mt.Description = desc)
    End Function

    ''' <summary>
    ''' Protected, so new map kinds come only from derived types. The two optional arguments default
    ''' to False for dataset min/max and True for a stretched fill.
    ''' </summary>
    Protected Sub New(xmlName As String, longName As String, layerName As String, longDesc As String, supportsTimeProfile As Boolean, supportsStaticMinMaxProfile As Boolean, supportsDynamicMinMaxProfile As Boolean, needsDepthThreshold As Boolean, validIn1D As Boolean, validInStorage As Boolean, validIn2D As Boolean, unitType As UnitType, defaultCS As ColorScale, defaultValues() As Double, Optional defaultUseDatasetMinMax As Boolean = False, Optional defaultStretchedSurfaceFill As Boolean = True)
        Me._XMLName = xmlName
        ' Description takes the second argument (the display name), while LongDescription takes
        ' the fourth.
        Me._Description = longName
        Me._DefaultLayerName = layerName
        Me._LongDescription = longDesc
        Me._CanAnimate = supportsTimeProfile
        Me._SupportsStaticMinMaxProfile = supportsStaticMinMaxProfile
        Me._SupportsDynamicMinMaxProfile = supportsDynamicMinMaxProfile
        Me._NeedsDepthThreshold = needsDepthThreshold
        Me._validIn1DAreas = validIn1D
        Me._validInStorageAreas = validInStorage
        Me._validIn2DAreas = validIn2D
        Me._unitType = unitType
        Me._DefaultUseDatasetMinMax = defaultUseDatasetMinMax
        ' The colour scale must be stored before the fill is built below, because that step reads
        ' it back through DefaultColorScale.
        _DefaultColorScale = defaultCS
        _DefaultValues = defaultValues
        ' When IsNullOrEmpty holds, the fill is built over {0, 1} instead, but DefaultValues still
        ' returns the array exactly as passed. For Depth, the fill is built over {0, 15} with
        ' stretching on.
        If defaultValues.IsNullOrEmpty Then
            _DefaultSurfaceFill = DefaultColorScale.ToSurfaceFill(New Double() {0, 1}, defaultStretchedSurfaceFill)
        Else
            _DefaultSurfaceFill = DefaultColorScale.ToSurfaceFill(defaultValues, defaultStretchedSurfaceFill)
        End If
    End Sub

    ''' <summary>
    ''' Returns False whenever either side is Nothing, even when both are, so code must test for
    ''' Nothing with Is. Otherwise Equals decides, which in this class is the inherited reference
    ''' equality.
    ''' </summary>
    Public Shared Operator =(a As MapTypes, b As MapTypes) As Boolean
        If a Is Nothing OrElse b Is Nothing Then Return False
        Return a.Equals(b)
    End Operator

    ''' <summary>
    ''' Because this negates =, two Nothing operands compare as unequal here.
    ''' </summary>
    Public Shared Operator <>(a As MapTypes, b As MapTypes) As Boolean
        Return Not (a = b)
    End Operator

    ''' <summary>
    ''' This is the key written by XMLSave and matched by LoadFromXMLName; it is kept exactly as
    ''' given, for example "Shear" for ShearStress.
    ''' </summary>
    Public ReadOnly Property XMLName As String
        Get
            Return _XMLName
        End Get
    End Property
    Private _XMLName As String

    Public ReadOnly Property Description As String
        Get
            Return _Description
        End Get
    End Property
    Private _Description As String

    Public ReadOnly Property DefaultLayerName As String
        Get
            Return _DefaultLayerName
        End Get
    End Property
    Private _DefaultLayerName As String

    Public ReadOnly Property LongDescription As String
        Get
            Return _LongDescription
        End Get
    End Property
    Private _LongDescription As String

    Public ReadOnly Property CanAnimate As Boolean
        Get
            Return _CanAnimate
        End Get
    End Property
    Private _CanAnimate As Boolean
    Public ReadOnly Property SupportsStaticMinMaxProfile As Boolean
        Get
            Return _SupportsStaticMinMaxProfile
        End Get
    End Property
    Private _SupportsStaticMinMaxProfile As Boolean
    Public ReadOnly Property SupportsDynamicMinMaxProfile As Boolean
        Get
            Return _SupportsDynamicMinMaxProfile
        End Get
    End Property
    Private _SupportsDynamicMinMaxProfile As Boolean
    Public ReadOnly Property NeedsDepthThreshold As Boolean
        Get
            Return _NeedsDepthThreshold
        End Get
    End Property
    Private _NeedsDepthThreshold As Boolean
    Private _validIn1DAreas As Boolean
    Private _validInStorageAreas As Boolean
    Private _validIn2DAreas As Boolean
    Private _unitType As UnitType

    ''' <summary>
    ''' True when a map of this type takes its colour range from the dataset's own min and max.
    ''' </summary>
    Public ReadOnly Property DefaultUseDatasetMinMax As Boolean
        Get
            Return _DefaultUseDatasetMinMax
        End Get
    End Property
    Private _DefaultUseDatasetMinMax As Boolean

    ''' <summary>
    ''' Writes the type's XML name as the MapType attribute, the name LoadFromXMLName reads back.
    ''' </summary>
    Public Overridable Sub XMLSave(node As System.Xml.XmlElement)
        node.SetAttribute("MapType", XMLName)
    End Sub

    Public ReadOnly Property DefaultColorScale As ColorScale
        Get
            Return _DefaultColorScale
        End Get
    End Property
    Private _DefaultColorScale As ColorScale

    ''' <summary>
    ''' Returns the stored array, not a copy, so changes made through it affect every type sharing
    ''' that array.
    ''' </summary>
    Public ReadOnly Property DefaultValues As Double()
        Get
            Return _DefaultValues
        End Get
    End Property
    Private _DefaultValues As Double()

    Public ReadOnly Property DefaultSurfaceFill As SurfaceFill
        Get
            Return _DefaultSurfaceFill
        End Get
    End Property
    Private _DefaultSurfaceFill As SurfaceFill

    ''' <summary>
    ''' True when any of the three profile flags is set. For example, DepthTimesVelocity has True,
    ''' True, False, which gives True, while ArrivalTimeMax has False, False, False, which gives
    ''' False.
    ''' </summary>
    Public ReadOnly Property HasProfile As Boolean
        Get
            Return CanAnimate OrElse SupportsStaticMinMaxProfile OrElse SupportsDynamicMinMaxProfile
        End Get
    End Property

    ''' <summary>
    ''' Only four of the ten unit kinds have a test property. A type such as Courant (Unitless) or
    ''' Flow (VolumetricFlow) reports False for all four.
    ''' </summary>
    Public ReadOnly Property TimeUnits As Boolean
        Get
            Return _unitType = UnitType.Time
        End Get
    End Property

    Public ReadOnly Property LengthUnits As Boolean
        Get
            Return _unitType = UnitType.Length
        End Get
    End Property

    Public ReadOnly Property SpeedUnits As Boolean
        Get
            Return _unitType = UnitType.Speed
        End Get
    End Property

    Public ReadOnly Property PercentUnits As Boolean
        Get
            Return _unitType = UnitType.Percent
        End Get
    End Property

    ''' <summary>
    ''' Outside code reads units only through the Boolean unit properties; derived types pass one
    ''' to the constructor.
    ''' </summary>
    Public Enum UnitType
        Length
        Speed
        LengthTimesSpeed
        LengthTimesSpeedSquared
        PoundsPerArea
        PoundsPerLengthTime
        VolumetricFlow
        Time
        Percent
        Unitless
    End Enum

End Class
End Namespace
