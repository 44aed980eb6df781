Imports Geospatial.Rasters
Imports Geospatial.GDALAssist
Imports H5Assist

''' <summary>
''' Generic wind layer that works for more than one type of underlying source
''' __NOTE__: Must have ShowMeteorology=True in RASResults to plot this layer and the animation time slider will appear.
''' </summary>
Public Class ConstantWindLayer
Inherits InterpolatedLayer
    Implements IWindLayer
    Implements IVelocityLayer

#Region "Constants"
    ''' <summary>
    ''' Profile option displayed in methods/properties relevant to velocity.
    ''' </summary>
    Private Const ProfileDisplayName As String = "Constant Value"
    ''' <summary>
    ''' Point Attribute name for wind velocity value (field added to extracted point shapefiles)
    ''' </summary>
    Public Const ConstantValueAttribute As String = "Constant Value"
    ''' <summary>
    ''' Point Attribute name for velocity units (field added to extracted point shapefiles)
    ''' </summary>
    Public Const ConstantUnitsAttribute As String = "Constant Units"
#End Region

#Region "Members"
    ''' <summary>
    ''' ReadOnly and zero by default. Only the (name, vx, vy) constructor sets them, so the
    ''' other constructors give a zero vector.
    ''' </summary>
    Private ReadOnly _vx As Single = 0.0
    Private ReadOnly _vy As Single = 0.0
    Private _CanProvideMinMax As Boolean = False
    Private _CanAnimate As Boolean = False
    Private _IsProfile As Boolean = True
    Private _IsMinProfile As Boolean = False
    Private _IsMaxProfile As Boolean = False
    Private _IsNullProfile As Boolean = False
    Private _CanZoomToLayer As Boolean = False
    ''' <summary>
    ''' Shadows hides the base member with the same name; RasterInterpMode reads and writes this
    ''' field.
    ''' </summary>
    Private Shadows _RasterInterpMode As Geospatial.Rasters.InterpolationMode
    Private _OverrideProjection As Projection
    Private _Ratio As Single = 1.0F
#End Region

#Region "Methods And Properties Specific to ConstantWindLayer"

    ''' <summary>
    ''' X component of constant velocity
    ''' </summary>
    Public ReadOnly Property VX() As Single
        Get
            Return _vx
        End Get
    End Property

    ''' <summary>
    ''' Y component of constant velocity
    ''' </summary>
    Public ReadOnly Property VY() As Single
        Get
            Return _vy
        End Get
    End Property
#End Region

#Region "Methods And Properties for IVelocity"
    ''' <summary>
    ''' Diasbled for this type of layer.
    ''' </summary>
    ''' <remarks>
    ''' Diasbled for this type of layer.
    ''' </remarks>
    Public ReadOnly Property CanProvideMinMax() As Boolean Implements IAnimatingLayer.CanProvideMinMax
        Get
            Return _CanProvideMinMax
        End Get
    End Property

    Public ReadOnly Property CanAnimate() As Boolean
        Get
            Return _CanAnimate
        End Get
    End Property

    ''' <summary>
    ''' Always true
    ''' </summary>
    ''' <remarks>
    ''' Constant wind is considered profile.
    ''' </remarks>
    Public ReadOnly Property IsProfile() As Boolean Implements IAnimatingLayer.IsProfile
        Get
            Return _IsProfile
        End Get
    End Property

    ''' <summary>
    ''' Always false
    ''' </summary>
    ''' <remarks>
    ''' Constant wind not based on Min/Max profile(s).
    ''' </remarks>
    Public ReadOnly Property IsMinProfile() As Boolean Implements IAnimatingLayer.IsMinProfile
        Get
            Return _IsMinProfile
        End Get
    End Property

    ''' <summary>
    ''' Always false
    ''' </summary>
    ''' <remarks>
    ''' Constant wind not based on Min/Max profile(s).
    ''' </remarks>
    Public ReadOnly Property IsMaxProfile() As Boolean Implements IAnimatingLayer.IsMaxProfile
        Get
            Return _IsMaxProfile
        End Get
    End Property

    ''' <summary>
    ''' Always false
    ''' </summary>
    ''' <remarks>
    ''' Null profile is for output variables (average velocity, shear stress, etc.).  
    ''' Constant wind layer does not represent an output velocity variable.
    ''' </remarks>
    Public ReadOnly Property IsNullProfile() As Boolean Implements IAnimatingLayer.IsNullProfile
        Get
            Return _IsNullProfile
        End Get
    End Property

    ''' <summary>
    ''' There is one profile, so the index is always 0 and assigned values are discarded.
    ''' </summary>
    Public Property CurrentProfileIndex() As Integer
        Get
            Return 0
        End Get
        Set(ByVal value As Integer)
        End Set
    End Property

    ''' <summary>
    ''' Always "Constant Value"
    ''' </summary>
    ''' <remarks>
    ''' For constant wind this will always be "Constant Value".
    ''' </remarks>
    Public ReadOnly Property CurrentProfileName() As String
        Get
            Return ProfileDisplayName
        End Get
    End Property

    ''' <summary>
    ''' Always returns an array of one item
    ''' </summary>
    ''' <remarks>
    ''' For constant wind always "Constant Value".
    ''' </remarks>
    Public ReadOnly Property AvailableProfiles() As System.Collections.Generic.IList(Of String) Implements IAnimatingLayer.AvailableProfiles
        Get
            ' Each call returns a new one-element array.
            Return {ProfileDisplayName}
        End Get
    End Property
#End Region

#Region "Methods And Properties for ILayer"
    Public Overrides ReadOnly Property CanZoomToLayer() As Boolean
        Get
            Return _CanZoomToLayer
        End Get
    End Property

    ''' <summary>
    ''' Always infinite extent for constant wind layer
    ''' </summary>
    Public Overrides ReadOnly Property Extent() As Extent
        Get
            ' A uniform wind has no bounds, so the extent is infinite and zooming to the layer
            ' stays disabled.
            Return RasMapperLib.Extent.Infinite
        End Get
    End Property

    Public Property RasterInterpMode() As Geospatial.Rasters.InterpolationMode Implements IMeteorologyLayer.RasterInterpMode
        Get
            Return Me._RasterInterpMode
        End Get
        Set(value As Geospatial.Rasters.InterpolationMode)
            Me._RasterInterpMode = value
        End Set
    End Property

    Public Property OverrideProjection As Projection
        Get
            Return Me._OverrideProjection
        End Get
        Set(value As Projection)
            Me._OverrideProjection = value
        End Set
    End Property

    ''' <summary>
    ''' Ratio scales only the computed magnitude, never VX or VY.
    ''' </summary>
    Public Property Ratio() As Single Implements IMeteorologyLayer.Ratio
        Get
            Return Me._Ratio
        End Get
        Set(value As Single)
            Me._Ratio = value
        End Set
    End Property
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Extrapolation of constant wind data over the grid for Unsteady Flow Solutions
    ''' </summary>
    Public Sub New()
        MyBase.New("Constant Wind Vector")
    End Sub

    Public Sub New(ByVal lyrName As String, ByVal vxSpd As Single, ByVal vySpd As Single)
        MyBase.New(lyrName)
        _vx = vxSpd
        _vy = vySpd
    End Sub

    ''' <summary>
    ''' Extrapolation of constant wind data over the grid for Unsteady Flow Solutions.
    ''' </summary>
    ''' <param name="res"></param>
    Public Sub New(res As RASResults)
        ' The results object supplies only the source file name; the velocity stays zero.
        MyBase.New("Constant Wind Vector", res.SourceFilename)
    End Sub
#End Region

    Public Sub GetCurrentVelocities(ByRef vx() As Single, ByRef vy() As Single, Optional ByRef velMag() As Single = Nothing) Implements IVelocityLayer.GetCurrentVelocities
        ResampleVelocities(Me.CurrentPlottedRaster, vx, vy, velMag)
    End Sub

    Public Overrides Function Resample(raster As RasterM, ByRef values As Single()) As Boolean
        If raster Is Nothing Then Return False
        ' Resampling of magnitude of constant wind vector.
        Dim magnitude As Single = CSng(Math.Sqrt(_vx * _vx + _vy * _vy)) * Ratio
        ' The caller's buffer is reused when its length already equals the cell count;
        ' otherwise a new buffer of that length replaces it, so every cell is written.
        If values Is Nothing OrElse values.Length <> raster.CellCount Then
            ReDim values(raster.CellCount - 1)
        End If
        ' Every cell gets the same scaled magnitude. Example: vx 3, vy 4 and Ratio 0.5 give
        ' 2.5 in every cell.
        Utility.Math.ArraySetAll(values, magnitude)
        Return True
    End Function

    Public Sub ResampleVelocities(raster As RasterM, ByRef vx As Single(), ByRef vy As Single(), Optional ByRef velMag As Single() = Nothing)
        ' Resampling of constant wind in output raster's coordinate system.
        If raster Is Nothing Then Return
        ' Same length rule as in Resample: each component array is reused when it matches
        ' raster.CellCount and reallocated when it does not.
        If vx Is Nothing OrElse vx.Length <> raster.CellCount Then ReDim vx(raster.CellCount - 1)
        If vy Is Nothing OrElse vy.Length <> raster.CellCount Then ReDim vy(raster.CellCount - 1)
        ' The components are written unscaled; only the magnitude carries Ratio. Example: vx
        ' 3, vy 4 and Ratio 2 give vx 3, vy 4 and magnitude 10 in every cell.
        Utility.Math.ArraySetAll(vx, _vx)
        Utility.Math.ArraySetAll(vy, _vy)
        Dim velocityMagnitude = CSng(Math.Sqrt(_vx * _vx + _vy * _vy)) * Ratio
        If velMag Is Nothing OrElse velMag.Length <> raster.CellCount Then ReDim velMag(raster.CellCount - 1)
        Utility.Math.ArraySetAll(velMag, velocityMagnitude)
    End Sub

    ''' <summary>
    ''' Writes one time-independent record: a single timestamp, 1x1 VX and VY datasets, element
    ''' sampling on a one-cell raster, then metadata. Returns False if sampling fails or any
    ''' step throws; the error message goes to prog.
    ''' </summary>
    Public Function RasterizeSaveData(hdfFilename As String, windFolder As String, res As RASResults, Optional prog As Global.Utility.Progress.ProgressReporter = Nothing) As Boolean Implements IMeteorologyLayer.RasterizeSaveData
        ' The no-op reporter replaces Nothing so later calls need no null checks.
        If prog Is Nothing Then prog = Global.Utility.Progress.ProgressReporter.None
        Dim geom As RASGeometry = res.Geometry
        Try
            Using hdfOut = New H5Writer(hdfFilename)
                ' The group is created only when absent, so an existing wind folder in the
                ' file is reused.
                If Not hdfOut.ExistsAsGroup(windFolder) Then
                    hdfOut.CreateGroup(windFolder)
                End If
                ' timestamp for constant wind
                Dim timeStamps = {DateTime.MinValue.ToString("ddMMMyyyy HH:mm:ss.fff")}
                ' The only timestamp is built from DateTime.MinValue, so the file holds one
                ' time entry for the whole wind record.
                Dim dsTimeStamps As String = windFolder & "/Timestamp"
                hdfOut.WriteArray(dsTimeStamps, timeStamps)
                ' Velocity values.
                Dim dsVx As String = windFolder & "/VX"
                Dim dsVy As String = windFolder & "/VY"
                ' In VB, New Single(0, 0) has upper bound 0 in both dimensions, so each
                ' dataset holds exactly one value.
                Dim vx As Single(,) = New Single(0, 0) {}
                Dim vy As Single(,) = New Single(0, 0) {}
                vx(0, 0) = Me._vx
                vy(0, 0) = Me._vy
                hdfOut.WriteArray(dsVx, vx)
                hdfOut.WriteArray(dsVy, vy)
                ' Constant wind layer over a broad extent.
                Dim raster = New RasterM(1, 1, RasMapperLib.Extent.PracticallyInfinite)
                ' The single cell spans a practically infinite extent, so every element of the
                ' geometry lies inside it and samples the same vector.
                If Not geom.SampleElementsAndSave(hdfOut, raster, Nothing, windFolder, prog) Then
                    Return False
                End If
                MultiBandInterpolatedLayer.SaveMetadata(hdfOut, windFolder, RasMapperLib.SharedData.VelocityUnits, "Wind", raster, Nothing, prog)
            End Using
        Catch ex As Exception
            ' Any exception is turned into a reported error and a False return instead of
            ' propagating.
            prog.ReportMessage("Error processing wind data: " & ex.Message, Global.Utility.Progress.MessageType.Error)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' With a single profile there is nothing to switch to; this and the Min/Max setters do
    ''' nothing.
    ''' </summary>
    Public Sub TrySetProfile(profile As String) Implements IAnimatingLayer.TrySetProfile
    End Sub

    Public Sub SetToMaxProfile() Implements IAnimatingLayer.SetToMaxProfile
    End Sub

    Public Sub SetToMinProfile() Implements IAnimatingLayer.SetToMinProfile
    End Sub

    ''' <summary>
    ''' No time series exists for a constant vector: returns False and leaves the ByRef
    ''' arguments as they were.
    ''' </summary>
    Public Function GetWindTimeSeries(pt As PointM, ByRef magnitudes As Single(), ByRef directions As Single(), ByRef times As Date()) As Boolean Implements IWindLayer.GetWindTimeSeries
        Return False
    End Function

    Public Function GetTimeSeries(pt As PointM, ByRef values As Single(), ByRef times As Date()) As Boolean Implements IMeteorologyLayer.GetTimeSeries
        Return False
    End Function

    ''' <summary>
    ''' Nothing to do.
    ''' </summary>
    ''' <param name="startDt"></param>
    ''' <param name="endDt"></param>
    Public Sub AlertTimeWindowChanged(startDt As Date, endDt As Date) Implements IMeteorologyLayer.AlertTimeWindowChanged
    End Sub

End Class
