' Reads time-varying wind from a results HDF5 file and resamples it onto display rasters.
' EnsureMetadataLoaded runs once, lazily, from the extent, resampling and time accessors. It reads
' the projection, the native grid and the timestamps. Each timestamp becomes one band, and band i
' is row i of the VX and VY datasets. ResampleVelocities reads one row of each component for the
' chosen band and maps it onto the requested raster. If either projection is missing it resamples
' on a shared grid; otherwise it warps between projections. Point time series call that path once
' per band with a one-cell raster.
Imports Geospatial.Rasters
Imports Geospatial.Vectors
Imports Geospatial.GDALAssist
Imports H5Assist

   ''' <summary>
   ''' Wind layer.
   ''' __NOTE__: Must have ShowMeteorology=True in RASResults to plot this layer and the animation time slider will appear.
   ''' </summary>
Public Class ResultWindLayer
	Inherits MultiBandInterpolatedLayer
       Implements IWindLayer
       Implements IVelocityLayer

#Region "Members"
       ''' <summary>
       ''' Group that holds the wind datasets and their Projection and Raster metadata. The three
       ''' dataset paths below are built from this value when fields initialise, so changing it
       ''' later does not move them.
       ''' </summary>
       Private _windFolder As String = "Event Conditions/Meteorology/Wind"
       Private _datasetTime As String = _windFolder & "/Timestamp"
       Private _datasetVX As String = _windFolder & "/VX"
       Private _datasetVY As String = _windFolder & "/VY"
       Private _windMode As MeteorologyMode
       ''' <summary>
       ''' Grid definition read from the file. Row data from VX and VY are laid out on this grid's
       ''' cells.
       ''' </summary>
       Private _nativeRaster As RasterM
       ''' <summary>
       ''' Parsed from the Timestamp dataset in the same order as _loadedBands, so a band index is
       ''' also a time index.
       ''' </summary>
       Protected _loadedTimes As Date()
       Private _nativeProjection As Projection
#End Region


#Region "Properties"
       ''' <summary>
       ''' Extent in the shared display projection when both projections are known, otherwise the
       ''' native extent.
       ''' </summary>
       Public Overrides ReadOnly Property Extent() As Extent
           Get
               EnsureMetadataLoaded()
               Return _projectedLocalExtent
           End Get
       End Property

       Public Overrides ReadOnly Property NativeProjection() As Projection
           Get
               EnsureMetadataLoaded()
               Return _nativeProjection
           End Get
       End Property

       Public Overrides ReadOnly Property NativeExtent() As Extent
           Get
               EnsureMetadataLoaded()
               Return Me._nativeExtent
           End Get
       End Property

       Public ReadOnly Property Result() As RASResults
           Get
               Return _Result
           End Get
       End Property
       Public Property OverrideProjection As Geospatial.GDALAssist.Projection
           Get
               Return _windOverrideProj
           End Get
           Set(value As Projection)
               _windOverrideProj = value
           End Set
       End Property
       ''' <summary>
       ''' Wind is always reported unscaled. Setting a ratio is not supported.
       ''' </summary>
       Public Property Ratio As Single Implements IMeteorologyLayer.Ratio
           Get
               Return 1.0F
           End Get
           Set(value As Single)
               Throw New NotImplementedException
           End Set
       End Property

       Private Shadows _RasterInterpMode As Geospatial.Rasters.InterpolationMode = 0
       Public Property RasterInterpMode() As Geospatial.Rasters.InterpolationMode Implements IMeteorologyLayer.RasterInterpMode
           Get
               Return Me._RasterInterpMode
           End Get
           Set(value As Geospatial.Rasters.InterpolationMode)
               Me._RasterInterpMode = value
           End Set
       End Property

       Private _Result As RASResults
       Private _windOverrideProj As Projection

#End Region


#Region "Constructors"

       ''' <summary>
       ''' The results object is kept only for the Result property. The file name goes to the base
       ''' layer, which the metadata and data reads use.
       ''' </summary>
       Public Sub New(res As RASResults)
           MyBase.New("Wind Layer", res.SourceFilename)
           Me._Result = res
       End Sub

       Public Overrides Function GetStaticPlotOptions() As System.Collections.Generic.List(Of PlotOption)
           Return MyBase.GetStaticPlotOptions()
       End Function

#End Region

       ''' <summary>
       ''' _loadedBands doubles as the "already tried" flag. It is replaced with an empty list
       ''' before any reading, so a missing file, a missing dataset or an exception leaves zero
       ''' bands and is never retried.
       ''' </summary>
       Public Overrides Sub EnsureMetadataLoaded()
           If _loadedBands Is Nothing Then
               _loadedBands = New List(Of String)
               If Not SourceFileExists Then
                   Me.ErrorMessage = "Source file does not exist."
               Else
                   Try
                       Using hdf5 = New H5Reader(Me.SourceFilename)
                           ' Must have time-dependent wind data in file.  Use the timestamps dataset as a sentinel.
                           If Not hdf5.ExistsAsDataset(_datasetTime) Then
                               Me.ErrorMessage = _datasetTime & "not found."
                               Exit Sub
                           End If
                           If Not hdf5.ExistsAsDataset(_datasetVX) Then
                               Me.ErrorMessage = _datasetVX & "not found."
                               Exit Sub
                           End If
                           If Not hdf5.ExistsAsDataset(_datasetVY) Then
                               Me.ErrorMessage = _datasetVY & "not found."
                               Exit Sub
                           End If
                           ' Read projection, figure out extent.
                           Dim wkt As String = hdf5.TryReadStringAttributeScalar(_windFolder, "Projection", "")
                           ' With no projection attribute, _nativeProjection stays Nothing.
                           ' Resampling then falls back to treating native and output grids as
                           ' sharing coordinates.
                           If String.IsNullOrEmpty(wkt) Then
                               ' Shoudln't happen.
                           Else
                               _nativeProjection = New WKTProjection(wkt)
                           End If
                           _nativeRaster = Nothing
                           If (HDF5Storage.TryReadRaster(hdf5, _windFolder, _nativeRaster, "Raster")) = False Then
                               Me.ErrorMessage = "Could not find spatial information for embedded Wind layer."
                               Exit Sub
                           End If
                           _nativeExtent = _nativeRaster.ComputeExtent()
                           If Not SharedData.SRSProjection Is Nothing AndAlso Not _nativeProjection Is Nothing Then
                               ' The native extent is reprojected as a bounding box into the
                               ' display projection, so Extent and GetWindTimeSeries test points
                               ' in display coordinates.
                               _projectedLocalExtent = Utilities.Converter.Convert(Geospatial.GDALAssist.Projector.GetBoundingBox(Utilities.Converter.Convert(_nativeRaster.ComputeExtent()), _nativeProjection, SharedData.SRSProjection, 6))
                           Else
                               _projectedLocalExtent = _nativeExtent
                           End If
                           ' Read time stamps as DateTime.
                           Dim tsTimeStamps As String() = Nothing
                           hdf5.ReadDataset(_datasetTime, tsTimeStamps)
                           _loadedBands.AddRange(tsTimeStamps)
                           ' One Date per timestamp string. A string Date.Parse cannot read
                           ' throws, which is caught below and clears all bands.
                           ReDim _loadedTimes(tsTimeStamps.Count - 1)
                           For iRead As Integer = 0 To tsTimeStamps.Count - 1
                               _loadedTimes(iRead) = Date.Parse(tsTimeStamps(iRead))
                           Next
                       End Using
                   Catch ex As Exception
                       _loadedBands = New List(Of String)
                       Me.ErrorMessage = ex.Message
                   End Try
               End If
           End If
       End Sub

       ''' <summary>
       ''' The magnitude array is filled through the velMag argument. Throwaway component arrays are
       ''' allocated for vx and vy. False is returned only if reading or resampling throws.
       ''' </summary>
       Public Overrides Function Resample(raster As RasterM, ByRef values As Single()) As Boolean
           EnsureMetadataLoaded()
           Try
               Me.ResampleVelocities(raster, Nothing, Nothing, values)
               Return True
           Catch ex As Exception
               Return False
           End Try
       End Function

       Protected Overrides Function NeedNewBitmap(raster As RasterM) As Boolean
           ' A change of animation band must force a redraw even when the raster itself is
           ' unchanged.
           If _renderedLastWithIndex <> Me._currentBandIndex Then
               Return True
           End If
           Return MyBase.NeedNewBitmap(raster)
       End Function

       Public Sub GetCurrentVelocities(ByRef vx() As Single, ByRef vy() As Single, Optional ByRef velMag() As Single = Nothing) Implements IVelocityLayer.GetCurrentVelocities
           Me.ResampleVelocities(Me.CurrentPlottedRaster, vx, vy, velMag)
       End Sub

       Public Sub ResampleVelocities(raster As RasterM, ByRef vx As Single(), ByRef vy As Single(), Optional ByRef velMag As Single() = Nothing)
           ResampleVelocities(Me._currentBandIndex, raster, vx, vy, velMag)
       End Sub

       ''' <summary>
       ''' Output arrays are resized to the raster's cell count only when the length differs, then
       ''' filled with NoData. A band index outside 0..band count-1 leaves every cell as NoData. A
       ''' Nothing raster returns before anything is touched.
       ''' </summary>
       Public Sub ResampleVelocities(profileIndex As Integer, raster As RasterM, ByRef vx As Single(), ByRef vy As Single(), Optional ByRef velMag As Single() = Nothing)
           If raster Is Nothing Then Exit Sub
           If vx Is Nothing OrElse vx.Length <> raster.CellCount Then ReDim vx(raster.CellCount - 1)
           If vy Is Nothing OrElse vy.Length <> raster.CellCount Then ReDim vy(raster.CellCount - 1)
           If velMag Is Nothing OrElse velMag.Length <> raster.CellCount Then ReDim velMag(raster.CellCount - 1)
           Utility.Math.ArraySetAll(vx, Me.NoData)
           Utility.Math.ArraySetAll(vy, Me.NoData)
           Utility.Math.ArraySetAll(velMag, Me.NoData)
           If profileIndex >= 0 AndAlso profileIndex < _loadedBands.Count Then
               Dim dataVx As Single() = Nothing
               Dim dataVy As Single() = Nothing
               ' The file is opened on every call, and only the one row for this band is read from
               ' each component dataset.
               Using hdf5 = New H5Reader(Me.SourceFilename)
                   hdf5.ReadRow(_datasetVX, profileIndex, dataVx)
                   hdf5.ReadRow(_datasetVY, profileIndex, dataVy)
               End Using
               ' Without both projections, the native data are wrapped as in-memory rasters and
               ' resampled straight onto the output grid.
               If SharedData.SRSProjection Is Nothing OrElse _nativeProjection Is Nothing Then
                   ' This assumes a common grid definition...
                   Dim rdNative = Utilities.Converter.Convert(Me._nativeRaster)
                   Dim rdLocal = Utilities.Converter.Convert(raster)
                   Dim memRasterVX As MemoryRaster(Of Single) = MemoryRaster(Of Single).FromBuffer(Of Single)(rdNative, dataVx)
                   Dim memRasterVY As MemoryRaster(Of Single) = MemoryRaster(Of Single).FromBuffer(Of Single)(rdNative, dataVy)
                   Dim args As New ResampleArgs(rdLocal)
                   memRasterVX.Resample(args, vx)
                   memRasterVY.Resample(args, vy)
                   Geospatial.VelocityMath.ComputeMagnitude(vx, vy, velMag, Me.NoData)
               Else
                   ' With both projections, each component is warped independently from the native
                   ' projection to the display projection. Cells the warp leaves as NoData keep
                   ' NoData.
                   ImageLayer.WarpData(_nativeProjection, _nativeRaster, dataVx, SharedData.SRSProjection, raster, vx, NoData)
                   ImageLayer.WarpData(_nativeProjection, _nativeRaster, dataVy, SharedData.SRSProjection, raster, vy, NoData)
                   For iy As Integer = 0 To vx.Length - 1
                       Dim vx1 As Single = vx(iy)
                       Dim vy1 As Single = vy(iy)
                       ' Magnitude is computed only where both components are valid. For example,
                       ' vx 3 and vy 4 give 5; if either is NoData, the cell stays NoData.
                       If vx1 <> NoData AndAlso vy1 <> NoData Then
                           velMag(iy) = CSng(Math.Sqrt(vx1 * vx1 + vy1 * vy1))
                       End If
                   Next
               End If
           End If
       End Sub

       ''' <summary>
       ''' Returns a copy, so callers cannot change the loaded times.
       ''' </summary>
       Public Overrides Function TryGetDatetimes() As System.Collections.Generic.List(Of Date)
           EnsureMetadataLoaded()
           If _loadedTimes Is Nothing Then Return New List(Of Date)
           Return _loadedTimes.ToList()
       End Function

       Public Function RasterizeSaveData(hdfFilename As String, folder As String, res As RASResults, Optional prog As Global.Utility.Progress.ProgressReporter = Nothing) As Boolean Implements IMeteorologyLayer.RasterizeSaveData
           Throw New NotImplementedException
       End Function

       Public Sub AlertTimeWindowChanged(startDt As Date, endDt As Date) Implements IMeteorologyLayer.AlertTimeWindowChanged
           Throw New NotImplementedException
       End Sub

       ''' <summary>
       ''' Only the wind speeds are passed back as values. Directions are computed into a temporary
       ''' array and dropped.
       ''' </summary>
       Private Function GetTimeSeries(pt As PointM, ByRef values As Single(), ByRef times As Date()) As Boolean Implements IMeteorologyLayer.GetTimeSeries
           Return GetWindTimeSeries(pt, values, Nothing, times)
       End Function

       Public Function GetWindTimeSeries(pt As PointM, ByRef magnitudes As Single(), ByRef directions As Single(), ByRef times As Date()) As Boolean Implements IWindLayer.GetWindTimeSeries
           ' Points outside the layer's display extent return False without reading the file.
           If Not Me.Extent.Contains(pt) Then Return False
           ' A single cell of size 1, offset by half a cell so it sits on the query point, makes
           ' each resample pick up the wind at that point.
           Dim onePointRaster = New RasterM(pt.Translate(-0.5, -0.5), 1, 1, 1.0)
           times = TryGetDatetimes().ToArray()
           ' Magnitudes and directions are sized by the time count. This equals the band count
           ' used in the loop because both come from the same timestamp list.
           ReDim magnitudes(times.Count - 1)
           ReDim directions(times.Count - 1)
           Dim vx As Single() = Nothing
           Dim vy As Single() = Nothing
           ' Read one point at a time.
           For i As Integer = 0 To _loadedBands.Count - 1
               ' Each band is a separate resample, and each one reopens the file. Cost grows with
               ' the number of timestamps.
               ResampleVelocities(i, onePointRaster, vx, vy)
               Dim mag As Single, dir As Single
               ' The single cell's components are converted to a speed and a direction for that
               ' time step.
               WindLayer.ConvertToMagDir(vx(0), vy(0), mag, dir)
               magnitudes(i) = mag
               directions(i) = dir
           Next
           Return True
       End Function

   End Class
