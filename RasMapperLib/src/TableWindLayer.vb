Imports Geospatial.Rasters
Imports Geospatial.GDALAssist
Imports H5Assist

''' <summary>
''' Layer for displaying wind values stored in arrays outside of HDF5.
''' Wind vectors are defined on the grid specified with the arrays.
''' Velocity values are assumed to be in the same order as the elements of the grid.
''' </summary>
Public Class TableWindLayer
Inherits InterpolatedLayer
    Implements IWindLayer
    Implements IVelocityLayer

#Region "Constants"
    ''' <summary>
    ''' Profile option displayed in methods/properties relevant to velocity.
    ''' </summary>
    Private Const ProfileDisplayName As String = "Constant Table"
#End Region

#Region "Members"
    Private _vx() As Single
    Private _vy() As Single
    Private _raster As RasterM
    Private _CanProvideMinMax As Boolean = False
    Private _CanAnimate As Boolean = False
    Private _IsProfile As Boolean = True
    Private _IsMinProfile As Boolean = False
    Private _IsMaxProfile As Boolean = False
    Private _IsNullProfile As Boolean = False
    Private _CanZoomToLayer As Boolean = False
    Private _OverrideProjection As Projection
    Private _Ratio As Single = 1.0F
    ''' <summary>
    ''' Shadows hides the base member with the same name; RasterInterpMode uses this field.
    ''' </summary>
    Private Shadows _RasterInterpMode As Geospatial.Rasters.InterpolationMode = 0

#End Region

#Region "Methods And Properties Specific to TableWindLayer"

    Public ReadOnly Property VX() As Single()
        Get
            Return _vx
        End Get
    End Property

    Public ReadOnly Property VY() As Single()
        Get
            Return _vy
        End Get
    End Property
    Public ReadOnly Property Raster() As RasterM
        Get
            Return _raster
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
    ''' The table is a single profile, so the index is always 0 and assigned values are
    ''' discarded.
    ''' </summary>
    Public Property CurrentProfileIndex() As Integer
        Get
            Return 0
        End Get
        Set(ByVal value As Integer)
        End Set
    End Property

    ''' <summary>
    ''' Always "Constant Table"
    ''' </summary>
    ''' <remarks>
    ''' For table wind this will always be "Constant Table".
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
    ''' For table wind always "Constant Table".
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
            ' Reports an infinite extent whatever _raster covers, and zooming to the layer
            ' stays disabled.
            Return RasMapperLib.Extent.Infinite
        End Get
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
    ''' Ratio is stored here but not applied by ResampleVelocities.
    ''' </summary>
    Public Property Ratio() As Single Implements IMeteorologyLayer.Ratio
        Get
            Return Me._Ratio
        End Get
        Set(value As Single)
            Me._Ratio = value
        End Set
    End Property
    
    Public Property RasterInterpMode() As Geospatial.Rasters.InterpolationMode Implements IMeteorologyLayer.RasterInterpMode
        Get
            Return Me._RasterInterpMode
        End Get
        Set(value As Geospatial.Rasters.InterpolationMode)
            Me._RasterInterpMode = value
        End Set
    End Property

#End Region

#Region "Constructors"
    ''' <summary>
    ''' Extrapolation of constant wind data over the grid for Unsteady Flow Solutions
    ''' </summary>
    Public Sub New()
        MyBase.New("Wind Data")
    End Sub

    ''' <summary>
    ''' Arrays are reference types: the references are stored, not copied, so later changes by
    ''' the caller show in this layer.
    ''' </summary>
    Public Sub New(ByVal lyrName As String, ByVal vx() As Single, ByVal vy() As Single)
        MyBase.New(lyrName)
        _vx = vx
        _vy = vy
    End Sub

    ''' <summary>
    ''' Extrapolation of constant wind data over the grid for Unsteady Flow Solutions.
    ''' </summary>
    ''' <param name="res"></param>
    Public Sub New(res As RASResults)
        MyBase.New("Wind Data", res.SourceFilename)
    End Sub
#End Region

    Public Sub GetCurrentVelocities(ByRef vx() As Single, ByRef vy() As Single, Optional ByRef velMag() As Single = Nothing) Implements IVelocityLayer.GetCurrentVelocities
        ResampleVelocities(Me.CurrentPlottedRaster, vx, vy, velMag)
    End Sub

    Public Overrides Function Resample(raster As RasterM, ByRef values As Single()) As Boolean
        If raster Is Nothing OrElse Me._raster Is Nothing Then Return False
        ' The buffer is sized to the cell count before it is passed on as velMag.
        If values Is Nothing OrElse values.Length <> raster.CellCount Then
            ReDim values(raster.CellCount - 1)
        End If
        ' Temporary arrays stand in for vx and vy and are discarded; only the magnitude
        ' reaches values.
        ResampleVelocities(raster, Nothing, Nothing, values)
        Return True
    End Function

    Public Sub ResampleVelocities(raster As RasterM, ByRef vx As Single(), ByRef vy As Single(), Optional ByRef velMag As Single() = Nothing)
        ' With no source grid nothing is written, and the output arrays are left as they were.
        If raster Is Nothing OrElse Me._raster Is Nothing Then Exit Sub
        If vx Is Nothing OrElse vx.Length <> raster.CellCount Then ReDim vx(raster.CellCount - 1)
        If vy Is Nothing OrElse vy.Length <> raster.CellCount Then ReDim vy(raster.CellCount - 1)
        If velMag Is Nothing OrElse velMag.Length <> raster.CellCount Then ReDim velMag(raster.CellCount - 1)
        Utility.Math.ArraySetAll(vx, Me.NoData)
        Utility.Math.ArraySetAll(vy, Me.NoData)
        Utility.Math.ArraySetAll(velMag, Me.NoData)
        ' Nearest-cell lookup: each output cell centre is mapped to a source row and column.
        ' Centres outside the source grid keep NoData.
        For i As Integer = 0 To raster.CellCount - 1
            Dim pt As PointM = raster.CellCenter(i)
            Dim col As Integer = _raster.Col(pt.X)
            Dim row As Integer = _raster.Row(pt.Y)
            If col >= 0 AndAlso col < _raster.Cols AndAlso row >= 0 AndAlso row < _raster.Rows Then
                ' _vx and _vy must follow _raster's cell order and hold at least _raster's
                ' cell count, since CellIndex indexes them directly.
                Dim srcIndex As Integer = _raster.CellIndex(row, col)
                Dim vx1 As Single = _vx(srcIndex)
                Dim vy1 As Single = _vy(srcIndex)
                vx(i) = vx1
                vy(i) = vy1
                ' Example: a source cell with vx 6 and vy 8 gives magnitude 10.
                velMag(i) = CSng(Math.Sqrt(vx1 * vx1 + vy1 * vy1))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Writes a single timestamp, the full VX and VY arrays, element sampling on _raster, then
    ''' metadata. Returns False on sampling failure or on any exception, which is reported
    ''' through prog.
    ''' </summary>
    Public Function RasterizeSaveData(hdfFilename As String, windFolder As String, res As RASResults, Optional prog As Global.Utility.Progress.ProgressReporter = Nothing) As Boolean Implements IMeteorologyLayer.RasterizeSaveData
        If prog Is Nothing Then prog = Global.Utility.Progress.ProgressReporter.None
        Dim geom As RASGeometry = res.Geometry
        Try
            Using hdfOut = New H5Writer(hdfFilename)
                If Not hdfOut.ExistsAsGroup(windFolder) Then
                    hdfOut.CreateGroup(windFolder)
                End If
                ' timestamp for constant wind
                Dim timeStamps = {DateTime.MinValue.ToString("ddMMMyyyy HH:mm:ss.fff")}
                Dim dsTimeStamps As String = windFolder & "/Timestamp"
                hdfOut.WriteArray(dsTimeStamps, timeStamps)
                ' Velocity values.
                Dim dsVx As String = windFolder & "/VX"
                Dim dsVy As String = windFolder & "/VY"
                ' Written as one-dimensional arrays in the cell order of _raster.
                hdfOut.WriteArray(dsVx, _vx)
                hdfOut.WriteArray(dsVy, _vy)
                ' The datasets above are already written when sampling fails, so they stay in
                ' the file after a False return.
                If Not geom.SampleElementsAndSave(hdfOut, Me._raster, Nothing, windFolder, prog) Then
                    Return False
                End If
                MultiBandInterpolatedLayer.SaveMetadata(hdfOut, windFolder, RasMapperLib.SharedData.VelocityUnits, "Wind", _raster, Nothing, prog)
            End Using
        Catch ex As Exception
            prog.ReportMessage("Error processing wind data: " & ex.Message, Global.Utility.Progress.MessageType.Error)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' With one profile there is nothing to switch to; this and the Min/Max setters do nothing.
    ''' </summary>
    Public Sub TrySetProfile(profile As String) Implements IAnimatingLayer.TrySetProfile
    End Sub

    Public Sub SetToMaxProfile() Implements IAnimatingLayer.SetToMaxProfile
    End Sub

    Public Sub SetToMinProfile() Implements IAnimatingLayer.SetToMinProfile
    End Sub

    ''' <summary>
    ''' A table has no time axis: returns False and leaves the ByRef arguments as they were.
    ''' </summary>
    Public Function GetWindTimeSeries(pt As PointM, ByRef magnitudes As Single(), ByRef directions As Single(), ByRef times As Date()) As Boolean Implements IWindLayer.GetWindTimeSeries
        Return False
    End Function

    Public Function GetTimeSeries(pt As PointM, ByRef values As Single(), ByRef times As Date()) As Boolean Implements IMeteorologyLayer.GetTimeSeries
        Return False
    End Function

    Public Sub AlertTimeWindowChanged(startDt As Date, endDt As Date) Implements IMeteorologyLayer.AlertTimeWindowChanged
        ' Nothing to do.
    End Sub

End Class
