Imports H5Assist
Imports System.IO
Imports System.Threading
Imports System.Collections.Concurrent
Imports TiffAssist
Imports System.ComponentModel
Imports Utility

''' <summary>
''' Writes one GeoTIFF per terrain raster file, with matching tiling and extent, and a VRT mosaic of
''' those files that serves as the layer's source.
''' </summary>
Public Class StoredResultMap
    Inherits ResultMapBase

#Region " Object Creation "

    Public Sub New(res As RASResults)
        MyBase.New(res)
    End Sub

#End Region ' Object Creation

#Region " Properties "

    Private _overwriteTerrainLayerName As String
    ''' <summary>
    ''' Relates to "Use Terrain" configuration.
    ''' </summary>
    Public Property OverwriteTerrainLayerName As String
        Get
            Return _overwriteTerrainLayerName
        End Get
        Set(value As String)
            _overwriteTerrainLayerName = value
        End Set
    End Property

#End Region ' Properties

#Region " XML Persistence "

    Protected Overrides Sub XMLSaveMapParameters(paramNode As System.Xml.XmlElement)
        ' Stored relative to the RasMap file so the project folder can be moved.
        Dim VRTfile As String = RasMapperLib.Utilities.Path.MakeRelative(Me.SourceFilename, SharedData.RasMapFilename)
        paramNode.SetAttribute("StoredFilename", VRTfile)
        ' Written only when set; loading falls back to an empty string when the attribute is
        ' absent.
        If _overwriteTerrainLayerName <> "" Then paramNode.SetAttribute("Terrain", _overwriteTerrainLayerName)

    End Sub

    Protected Overrides Sub XMLLoadParameters(paramNode As System.Xml.XmlElement)
        _overwriteTerrainLayerName = Utilities.XML.StringAttribute(paramNode, "Terrain", "")
    End Sub

#End Region ' XML Persistence

#Region " User Interface "

    Protected Overrides Sub LoadContextMenuItems(sender As Object, e As CancelEventArgs)
        MyBase.LoadContextMenuItems(sender, e)
        Dim cms As ContextMenuStrip = ContextMenuStrip

        ' The command is offered only while the stored files are missing or stale, or always in
        ' debug mode.
        If Me.CheckStoredMapStatus() <> Mapping.StoredMapStatus.FilesUpToDate OrElse SharedData.DebugMode Then
            ' Inserted two positions after the Properties item.
            cms.Items.Insert(cms.Items.IndexOf(_mnuPropertiesTSI) + 2, New ToolStripMenuItem("Compute/Update Stored Map",
                                   Nothing,
                                   Sub()
                                       ComputeUpdateStoredMap()
                                   End Sub))
        End If

    End Sub

#End Region ' User Interface

#Region " Overrides --- File Map Data / Performance Parameters "

    Public ReadOnly Property VRTFilename As String
        Get
            Return Me.StoredMapBaseFilename & ".vrt"
        End Get
    End Property


    ''' <summary>
    ''' Always derived from the stored base name; assigned values are ignored.
    ''' </summary>
    Public Overrides Property SourceFilename As String
        Get
            Return VRTFilename
        End Get
        Set(value As String)
            ' Do nothing; renders this property to be ReadOnly
        End Set
    End Property

    Private ReadOnly Property DescriptionParameters As String
        Get
            Return (Me.GetDescriptionParams())
        End Get
    End Property

    Public ReadOnly Property Description As String
        Get
            Return Me.BaseDescription + DescriptionParameters
        End Get
    End Property

    Public ReadOnly Property LayerNameWithParameters As String
        Get
            Return Me.LayerName + DescriptionParameters
        End Get
    End Property
    Private _overwriteOutputFilename As String = ""
    Public Property OverwriteOutputFilename As String
        Get
            Return _overwriteOutputFilename
        End Get
        Set(value As String)
            ' The extension is stripped so ".vrt" and the per-file suffixes can be added to the
            ' stored base name.
            _overwriteOutputFilename = Path.Combine(Path.GetDirectoryName(value), Path.GetFileNameWithoutExtension(value))
        End Set
    End Property
    ''' <summary>
    ''' Without an override the name comes from the description, with ":" and "*" replaced because
    ''' they are not allowed in Windows file names. If the override is a rooted path, Path.Combine
    ''' returns it unchanged and the output folder is ignored.
    ''' </summary>
    Private ReadOnly Property StoredMapBaseFilename As String
        Get
            Dim desc As String
            ' look for an overwrite, if it is blank, just rebuild the path name based on the description
            If String.IsNullOrEmpty(_overwriteOutputFilename) Then
                desc = Description
                desc = desc.Replace(":", " ")
                desc = desc.Replace("*", "_")
                Return Path.Combine(Results.OutputFolder, desc)
            Else
                Return Path.Combine(Results.OutputFolder, _overwriteOutputFilename)
            End If
        End Get
    End Property

    Private _OutputModeAnimateable As Boolean = False
    Public Overrides ReadOnly Property OutputModeAnimateable As Boolean
        Get
            Return _OutputModeAnimateable
        End Get
    End Property

    ''' <summary>
    ''' Never assigned in this class, so the written metadata always gets Nothing for rounding.
    ''' </summary>
    Private _OutputModeRounding As RoundTo = Nothing
    Public Overrides ReadOnly Property OutputModeRounding As TiffAssist.RoundTo
        Get
            Return _OutputModeRounding
        End Get
    End Property

    ''' <summary>
    ''' Plots this map, renders to a raster
    ''' </summary>
    ''' <param name="plot">The plot that specifies what we render</param>
    ''' <param name="g">The graphics surface on which to render the output</param>
    ''' <param name="retnValues">Stores drawn map values, </param>
    Private Sub RenderModeStored(plot As Plot, g As Graphics, ByRef retnValues As Single())
        ' Any status other than up to date only sets the error message; drawing still goes ahead
        ' whenever the VRT exists.
        Dim key = CheckStoredMapStatus()
        If key <> Mapping.StoredMapStatus.FilesUpToDate Then
            ErrorMessage = key.Description
        End If
        If File.Exists(VRTFilename) Then
            Dim bufferClr = plot.BufferColors
            ' The first GDAL resampling name is used.
            Dim rsmp As String = SharedData.GDALResampleNames.First
            retnValues = InterpolatedLayer.ReadRasterValues(VRTFilename, plot.Raster, rsmp, Me.SurfaceFill, bufferClr, False, "")
            Dim cp As ContourProperties = Me.Symbology.ContourProperties
            If cp.PlotContours Then
                InterpolatedLayer.ComputeRasterContours(plot.Raster, retnValues, plot.BufferValues(Me.NoData), cp, bufferClr)
            End If
            ' Colors are drawn only when values were read.
            If Not retnValues Is Nothing Then
                plot.WriteColorsToGraphics(g)
            End If
        Else
            ErrorMessage = "Stored map files not found"
        End If

    End Sub

    ''' <summary>
    ''' Gets velocities for rendering on a vector plot
    ''' </summary>
    Public Shadows Sub GetCurrentVelocities(ByRef vx As Single(), ByRef vy As Single(), Optional ByRef velMag As Single() = Nothing)
        Dim mapPts As RASGeometryMapPoints = Me.Results.Geometry.MapPixels(CurrentPlottedRaster)
        Dim cached = SharedData.GetMapCache(Results)
        Render.VelocityRenderer.Compute(Me.Results, Profile.ProfileIndex, mapPts, Terrain.CurrentPlottedValues, vx, vy, velMag, cached, Nothing)

    End Sub

#End Region ' Overrides --- File Map Data / Performance Parameters

#Region " Stored Results map functions "

    ''' <summary>
    ''' Checks run in order: results file, VRT file, terrain, then timestamps. The map is current
    ''' when the VRT is at least as new as the results file; equal write times count as up to date.
    ''' </summary>
    Public Function CheckStoredMapStatus() As Mapping.StoredMapStatus
        If Results Is Nothing OrElse Not File.Exists(Results.SourceFilename) Then
            Return Mapping.StoredMapStatus.ResultsDontExist
        End If

        Dim expectedTIFFBaseFilename As String = VRTFilename

        ' Run through the tests to check the map status
        If Not File.Exists(expectedTIFFBaseFilename) Then
            Return Mapping.StoredMapStatus.NotCreatedYet
        ElseIf Me.Terrain Is Nothing Then
            Return Mapping.StoredMapStatus.TerrainNotFound
        ElseIf File.GetLastWriteTime(Results.SourceFilename) > File.GetLastWriteTime(expectedTIFFBaseFilename) Then
            Return Mapping.StoredMapStatus.FilesOutOfDate
        Else
            Return Mapping.StoredMapStatus.FilesUpToDate
        End If
    End Function

    ''' <summary>
    ''' The wait cursor covers only the computation; the node and map are redrawn afterwards to show
    ''' the new status.
    ''' </summary>
    Private Sub ComputeUpdateStoredMap()
        Using New WaitCursor(SharedData.RasMapper)
            Me.StoreMapPopup()
        End Using
        Me.DrawNode(Nothing)
        SharedData.RASMapperReplot(Nothing)
    End Sub

    Public Function StoreMapPopup() As Boolean
        Dim b As Boolean = False
        ' b stays False unless StoreMap runs inside the compute window and succeeds.
        SimpleComputeWindow.Compute(Sub(reporter) b = Me.StoreMap(reporter), "Computing '" & Me.MapType.Description & "'", SharedData.RasMapper, False)
        Return b
    End Function

    ''' <summary>
    ''' A null reporter is replaced by the no-op reporter, so later calls need no null checks.
    ''' </summary>
    Public Function StoreMap(Optional reporter As Global.Utility.Progress.ProgressReporter = Nothing) As Boolean
        If reporter Is Nothing Then
            reporter = Global.Utility.Progress.ProgressReporter.None
        End If


        ' Nothing is written unless the results data is available.
        If Not Me.EnsureDataExists() Then
            reporter.ReportMessage("Generating stored map failed, do the results exist?", Global.Utility.Progress.MessageType.Info)
            Return False
        End If

        If Not Directory.Exists(Results.OutputFolder) Then
            Directory.CreateDirectory(Results.OutputFolder)
        End If

        Me.ErrorMessage = ""
        Dim geom As RASGeometry = Results.Geometry


        ' Called only for their side effects; the returned tables are discarded.
        geom.D2FlowArea.FeatureTable()
        geom.XSInterpolationSurface.FeatureTable()
        geom.StorageArea.FeatureTable()

        reporter.ReportMessage("Generating stored map: '" & Me.Description & "'", Global.Utility.Progress.MessageType.Info)

        ' Terrain is required (for precision in water surfaces)
        Dim terrain As TerrainLayer
        terrain = Me.Terrain

        ' Returns False without a progress message; the reason is left in ErrorMessage.
        If terrain Is Nothing Then
            Me.ErrorMessage = "Associated terrain is undefined or unavailable."
            Return False
        End If

        Dim mapBaseFilename As String = StoredMapBaseFilename
        StoreMaps(geom, terrain, mapBaseFilename, reporter)

        ' Let the user know how well we did
        If Me.ErrorMessage = "" Then
            reporter.ReportMessage("Stored map '" & System.IO.Path.GetFileName(StoredMapBaseFilename) & "' created.", Global.Utility.Progress.MessageType.Info)
            Return True
        Else
            reporter.ReportMessage("Error Generating stored map: " & Me.ErrorMessage, Global.Utility.Progress.MessageType.Info)
            Return False
        End If
    End Function

    Private Sub StoreMaps(geometry As RASGeometry,
                               terrain As TerrainLayer,
                               mapBaseFilename As String,
                               reporter As Global.Utility.Progress.ProgressReporter)
        Dim stp As Stopwatch = Stopwatch.StartNew()
        ' Held as Double so each file's tile count divides to a fraction. Example: files of 300
        ' and 100 tiles out of 400 give 0.75 and 0.25.
        Dim numTilesTotal As Double = terrain.RasterFilesTileCount
        Dim progPctCmp As Integer = 0
        ' Rendering cutoff is set to 0 for the whole store and put back when the store ends,
        ' whether or not it succeeds.
        Dim prevMaxWidth As Integer = MeshFV2D.PixelRenderingCutoff
        MeshFV2D.PixelRenderingCutoff = 0
        Try

        Dim rastFileTileCounts As Integer() = terrain.RasterFilesIndividualTileCount
        Dim tileCountProportion(rastFileTileCounts.Count - 1) As Single
        For i As Integer = 0 To tileCountProportion.Count - 1
            tileCountProportion(i) = rastFileTileCounts(i) / numTilesTotal
        Next

        Dim progressAtEndOfPrevFiles As Integer = 0
        geometry.D2FlowArea.FeatureTable()
        geometry.XSInterpolationSurface.FeatureTable()
        geometry.StorageArea.FeatureTable()

        Dim mapPointTLS As New ThreadLocal(Of RASGeometryMapPoints)(Function() New RASGeometryMapPoints(geometry))
        Dim mapPoints As RASGeometryMapPoints = mapPointTLS.Value
        Dim arrivalSimulationTime = Me.ArrivalTimeParameters.GetArrivalStartingSimulationTime(Results)

        ' Large float buffers to be passed between parallel threads.  We need to have them available and keep them allocated
        ' to avoid garbage collection problems.
        Dim bufferAvail As New Stack(Of Single())
        Dim bufAvailSyncObj = New Object

        ' for pipelining reading and mapping --- start Mapping

        Dim bufferReCreator As New Func(Of Single())(Function()
                                                         SyncLock bufAvailSyncObj
                                                             If bufferAvail.Count > 0 Then
                                                                 ' Get an available buffer from the stack
                                                                 '  instead of clearing it to 0, might need to initialize it to NoData for correct viewing.
                                                                 Return bufferAvail.Pop()
                                                             Else
                                                                 ' Create a new one if the stack is empty
                                                                 Return New Single(65535) {}
                                                             End If
                                                         End SyncLock
                                                     End Function)

        Dim bufReleaser As New Action(Of Single())(Sub(buf As Single())
                                                       SyncLock bufAvailSyncObj
                                                           ' The pool keeps at most 65 buffers; any beyond that
                                                           ' are dropped and left to the garbage collector.
                                                           If bufferAvail.Count > 64 Then Return
                                                           bufferAvail.Push(buf)
                                                       End SyncLock
                                                   End Sub)


        ' for pipelining reading and mapping --- end Mapping

        ' Render the mesh cell spatial indexes and inverse faces lengths so the render can
        ' take advantage of multiple CPUs.  For some reason, the first access to these items is
        ' NOT multi-threaded
        For Each mesh As MeshFV2D In geometry.D2FlowArea.Meshes
            ' Built here on one thread before the parallel loop, as the comment above explains;
            ' the returned values are not used.
            Dim cellIdx = SharedData.GetMeshCellSpatialIndex(mesh)
            Dim cellArea = SharedData.GetMeshCellAreas(mesh)
            ' Ensure that the cell face lengths are also calculated
            mesh.EnsureFaceInvLengths()
        Next
        Dim filesProcessed As New List(Of String)

        Dim cached = SharedData.GetMapCache(Results)

        Dim syncDataCache = New Object
        Dim syncObj = New Object
        Dim rsltRenderer = Render.Renderer.GetSimplifiedComputer(cached, Profile.ProfileIndex, MapType, Results, bufferReCreator, bufReleaser)
        ' Stitched once before any tile of any terrain file is read.
        terrain.Level0StitchTIN()
        Using h5Reader As New H5Reader(terrain.SourceFilename)
            For rastIdx As Integer = 0 To terrain.RasterFileCount - 1
                ' For the current raster file, make the corresponding map file (ex: Depth (Max).01 Feb 2096 14-00.02Feb1996 02-40.tif) 
                Dim mapFilename As String = mapBaseFilename & "." & terrain.RasterBaseName(rastIdx) & sGeoTiffExtension
                Dim mapFolder As String = Path.GetDirectoryName(mapFilename)
                If Not Directory.Exists(mapFolder) Then Directory.CreateDirectory(mapFolder)
                ' An old output file is removed first so a file that now has no data cannot
                ' survive from an earlier run.
                If File.Exists(mapFilename) Then File.Delete(mapFilename)
                ' Copied so the closures below capture this file's index.
                Dim rastFileCurrent As Integer = rastIdx
                Dim reportFileProgress As Action(Of Integer) =
                    Sub(progressWithin As Integer)
                        ' Writing tiles covers the first 60% of this file's share of overall
                        ' progress. Example: a share of 0.25 at 50% within the file, after earlier
                        ' files reached 0, gives 0.6 * 50 * 0.25 = 7.5, which CInt rounds to 8.
                        Dim progressAtCurrentTile As Integer = CInt(progressAtEndOfPrevFiles + 0.6 * progressWithin * tileCountProportion(rastFileCurrent))
                        ' progPctCmp only increases, so reported progress never moves backwards
                        ' across the three phases.
                        If progPctCmp < progressAtCurrentTile Then
                            reporter.ReportProgress(progressAtCurrentTile)
                            reporter.ReportMessage("File " & (rastFileCurrent + 1).ToString & " of " & terrain.RasterFileCount.ToString & ": " & progressWithin.ToString & "% processed", Global.Utility.Progress.MessageType.Info)
                            progPctCmp = progressAtCurrentTile
                        End If
                    End Sub

                ' Read in the tiff file (to parallel with the map creation, we need sync object)
                Dim tileSync = New Object
                Dim hasData = False
                Dim OutGridWidth As Integer
                Dim OutGridHeight As Integer
                Dim UpperLeftCellCenter As Extent
                Using tiff As New FloatTiffReader(terrain(rastIdx))
                    OutGridWidth = tiff.GetImageWidth(0)
                    OutGridHeight = tiff.GetImageHeight(0)
                    Dim tileWidth As Integer = tiff.GetTileHeight(0)
                    Dim tileHeight As Integer = tiff.GetTileHeight(0)
                    Dim tileCount As Integer = tiff.GetNumTiles(0)
                    Dim file_NoDataVal As Single = tiff.GetNoData(0)
                    ' The extent's MinX and MaxY later become the upper-left origin of the
                    ' georeferencing.
                    UpperLeftCellCenter = terrain.RasterFileExtent(rastIdx)

                    ' Output NoData matches the terrain file's NoData.
                    Dim metadata = New TiffMetadata(Of Single)(file_NoDataVal)
                    metadata.Artist = "GARNEMEX-RAS"
                    ' Give the data type a sensible name
                    metadata.DataType = Me.MapType.Description
                    metadata.DataUnits = Me.MapUnits
                    metadata.ImageDescription = Me.Description
                    ' Set the rounding for how we will save out the file
                    metadata.Rounding = OutputModeRounding

                    ' Setup for writing
                    Using tiffWriter As New FloatTiffWriter(mapFilename,
                                                       tiff.GetImageWidth(0),
                                                       tiff.GetImageHeight(0),
                                                       True,
                                                       metadata,
                                                       "8", True)

                        ' The blank tile is filled with the terrain NoData value and encoded once,
                        ' then reused for every tile that needs no computation. At 256 by 256 that
                        ' is 262,144 bytes.
                        Dim tileSize As Integer = terrain.RasterFileTileSize(rastIdx, 0)
                        Dim blankTileBuf(tileSize * tileSize - 1) As Single
                        Utility.Math.ArraySetAll(blankTileBuf, file_NoDataVal)
                        ' Encode the blank tile into a byte array
                        Dim writeTileBytes(blankTileBuf.Count * 4 - 1) As Byte
                        Buffer.BlockCopy(blankTileBuf, 0, writeTileBytes, 0, writeTileBytes.Count)
                        writeTileBytes = tiffWriter.GetRawTile(0, writeTileBytes)
                        ' Define a holding bag for tiles that need to be written to the TIFF (so that writes can happen in parallel here, 
                        ' but writes are done in order as much as possible in TIFF writer; blank tiles are written last)
                        Dim writeTileTasks As New List(Of Threading.Tasks.Task)
                        ' List of prepared tiles waiting to be saved
                        Dim bufferReady As New ConcurrentBag(Of Tuple(Of Integer, Single()))
                        Dim blankTilesToWrite As New ConcurrentBag(Of Integer)

                        Dim writeBufferReadyCount As Integer = 0
                        Dim tileSaveComplete = False
                        Dim tileWriteProgressCount As Integer = 0
                        ' Single consumer: only this task calls the TIFF writer. It drains
                        ' rendered tiles until the producers are done and the bag is empty, then
                        ' writes every blank tile last from the shared encoded buffer and exits.
                        Dim tileWriter = New Threading.Tasks.Task(Sub()
                                                                      Do
                                                                          If tileSaveComplete AndAlso bufferReady.Count = 0 Then ' waiting for data prep task to finish and notify us
                                                                              Dim sw = Stopwatch.StartNew
                                                                              Dim blankTileCount = blankTilesToWrite.Count
                                                                              While blankTilesToWrite.Count > 0
                                                                                  Dim tbToWrite = 0
                                                                                  If blankTilesToWrite.TryTake(tbToWrite) Then
                                                                                      tiffWriter.WriteRawTile(tbToWrite, writeTileBytes)
                                                                                  End If
                                                                              End While
                                                                              sw.Stop()
                                                                              Exit Do
                                                                          ElseIf Not bufferReady.Count = 0 Then
                                                                              writeBufferReadyCount = System.Math.Max(writeBufferReadyCount, bufferReady.Count)
                                                                              tileWriteProgressCount += 1
                                                                              ' Blank tiles still pending are counted as done.
                                                                              ' Example: 1000 tiles, 300 written, 200 blank gives
                                                                              ' 100 * 500 / 1000 = 50%.
                                                                              Dim perC As Integer = CInt(100 * (tileWriteProgressCount + blankTilesToWrite.Count) / rastFileTileCounts(rastFileCurrent))
                                                                              reportFileProgress(perC)
                                                                              Dim tile As Tuple(Of Integer, Single()) = Nothing
                                                                              If bufferReady.TryTake(tile) Then
                                                                                  tiffWriter.WriteTile(tile.Item1, tile.Item2)
                                                                                  bufReleaser(tile.Item2)
                                                                              End If
                                                                          Else
                                                                              ' Sleeps when idle instead of spinning.
                                                                              Threading.Thread.Sleep(50) ' Yield so that we don't hog threads
                                                                          End If
                                                                      Loop
                                                                  End Sub)

                        tileWriter.Start()

                        Dim tasks As New Threading.Tasks.ParallelOptions
                        ' At most 32 tiles are processed at once.
                        tasks.MaxDegreeOfParallelism = 32
                        Threading.Tasks.Parallel.For(0, tileCount, tasks, Sub(n As Integer)
                                                                              ' Don't overload system with too many files; only allow the queue to build so large
                                                                              While bufferReady.Count > 50
                                                                                  Thread.Sleep(50)
                                                                              End While
                                                                              ' Determine which tile we're working on and its bounds
                                                                              ' Then see if this tile's bounds in processing coordinates overlays with the
                                                                              ' given spatial extent and spatial index for our mesh.  If not, maybe we can just
                                                                              ' write out a blank tile
                                                                              Dim plainTileBounds As RasterM = terrain.RasterFilePlainTile(rastFileCurrent, 0, n)
                                                                              ' Has terrain data, and does the geometry overlap?
                                                                              If terrain.TileHasData(rastFileCurrent, 0, n) AndAlso geometry.Overlaps(plainTileBounds) Then
                                                                                  ' OK, it's a tile we will need to compute (have terrain and cell/geometry overlap)

                                                                                  ' HDFPInvokeDotNet reads only one tile at a time but has its own set of synchronizing mechanisms
                                                                                  ' We keep that separate, and only sync routines that combine the results and
                                                                                  ' create the output file.
                                                                                  Dim gridData As Single() = bufferReCreator()
                                                                                  Dim readTask As New Threading.Tasks.Task(Sub()
                                                                                                                               ' The shared H5 reader and terrain TIFF reader are
                                                                                                                               ' used from many tile workers, so reads of this file
                                                                                                                               ' are serialized through tileSync.
                                                                                                                               SyncLock tileSync
                                                                                                                                   ' this tile's masked data (vert at pt is below terrain, out beyond extents of 
                                                                                                                                   ' values set to NoData)
                                                                                                                                   terrain.ReadMaskedTile(rastFileCurrent, 0, n, gridData, h5Reader, tiff, syncDataCache, Nothing)
                                                                                                                               End SyncLock
                                                                                                                           End Sub)
                                                                                  ' Each worker thread gets its own map points
                                                                                  ' instance. The task below may run elsewhere but is
                                                                                  ' waited on before this thread starts another tile,
                                                                                  ' so the instance is never shared by two tiles at
                                                                                  ' once.
                                                                                  Dim tileMapPoints As RASGeometryMapPoints = mapPointTLS.Value
                                                                                  ' sets each cell in geomMapPts to be the geometry selected at that terrain coordinate value (X, Y)
                                                                                  Dim mapPointsTask As New Threading.Tasks.Task(Sub() tileMapPoints.ComputeForRaster(plainTileBounds))
                                                                                  Dim mapVal As Single() = Nothing
                                                                                  ' compute only depends on geomMapPts, terrain values, and other items
                                                                                  Dim renderTask As New Threading.Tasks.Task(Sub()
                                                                                                                                 mapVal = rsltRenderer(tileMapPoints, gridData)
                                                                                                                             End Sub)
                                                                                  ' Reading the terrain and computing map points run
                                                                                  ' concurrently; rendering needs both, so it starts
                                                                                  ' only after both waits return.
                                                                                  readTask.Start()
                                                                                  mapPointsTask.Start()
                                                                                  readTask.Wait()
                                                                                  mapPointsTask.Wait()
                                                                                  renderTask.Start()
                                                                                  renderTask.Wait()

                                                                                  ' Release the gridData buffer
                                                                                  bufReleaser(gridData)
                                                                                  ' A tile counts as data when any value differs from
                                                                                  ' -9999. The scan stops being done once one tile has
                                                                                  ' data, and hasData only ever goes from False to
                                                                                  ' True.
                                                                                  If Not hasData Then
                                                                                      Utility.Parallel.SmartFor(mapVal.Count, Sub(start As Integer, finish As Integer)
                                                                                                                                  For z = start To finish
                                                                                                                                      If mapVal(z) <> NoData Then
                                                                                                                                          hasData = True
                                                                                                                                          Exit For
                                                                                                                                      End If
                                                                                                                                  Next
                                                                                                                              End Sub, 256)
                                                                                  End If

                                                                                  ' only write tiles in order, not necessarily on the thread that the tile processing is done on
                                                                                  ' processing is done in a separate thread
                                                                                  bufferReady.Add(New Tuple(Of Integer, Single())(n, mapVal))
                                                                              Else
                                                                                  ' A blank tile (outside of geometry boundary)
                                                                                  blankTilesToWrite.Add(n)
                                                                              End If
                                                                          End Sub) ' For tile

                        ' Must be set only after Parallel.For returns, so no producer can add a
                        ' tile after the writer sees an empty bag and stops; the Wait then keeps
                        ' the writer open until all tiles, blank ones included, are written.
                        tileSaveComplete = True
                        tileWriter.Wait()

                    End Using ' Tiff writer

                End Using ' tiff
                reporter.ReportMessage("Computing histogram...", Global.Utility.Progress.MessageType.Info)
                ' A file with no non -9999 value is deleted and left out of the mosaic, so only
                ' files with data reach the VRT.
                If hasData Then
                    filesProcessed.Add(mapFilename)

                    ' The histogram report is the last part of tile processing (assume that is 20% total)
                    ' MapFiles (includes hist) = 60%, Overlays = 20%, Hist = 20%
                    reportFileProgress =
                        Sub(progressWithin As Integer)
                            ' The histogram covers 60% to 80% of this file's share. Example: a
                            ' share of 0.25 at 100% gives 15 + 5 = 20 points past the earlier
                            ' files.
                            Dim progressAtCurrentTile As Integer = CInt(progressAtEndOfPrevFiles + 60 * tileCountProportion(rastFileCurrent) + 0.2 * tileCountProportion(rastFileCurrent) * progressWithin)
                            If progPctCmp < progressAtCurrentTile Then
                                reporter.ReportProgress(progressAtCurrentTile)
                                progPctCmp = progressAtCurrentTile
                            End If
                        End Sub
                    InterpolatedLayer.AddHistogram(mapFilename, Nothing, reportFileProgress, Nothing)

                    reporter.ReportMessage("Adding Overlays...", Global.Utility.Progress.MessageType.Info)
                    ' The overlay report is the second part of tile processing (assume that is 20% total)
                    reportFileProgress =
                        Sub(progressWithin As Integer)
                            ' Overlays cover the last 80% to 100% of this file's share, so the
                            ' three phases together add exactly the file's share.
                            Dim progressAtCurrentTile As Integer = CInt(progressAtEndOfPrevFiles + 80 * tileCountProportion(rastFileCurrent) + 0.2 * tileCountProportion(rastFileCurrent) * progressWithin)
                            If progPctCmp < progressAtCurrentTile Then
                                reporter.ReportProgress(progressAtCurrentTile)
                                progPctCmp = progressAtCurrentTile
                            End If
                        End Sub

                    ' Add the georeferencing information to the file
                    ' use internal georef data to set gdal coordinates of the created file
                    Dim gdalProgress As New GDALAssist.GDALProgressTracker()
                    Dim stdOutParser As New Action(Of Char)(Sub(c As Char)
                                                                Dim pct As Integer? = gdalProgress.ParseGDALStdOut(c)
                                                                If pct.HasValue Then
                                                                    reportFileProgress(pct.Value)
                                                                End If
                                                            End Sub)

                    ' Only do one AddSRS at a time due to some thread safety with HDFPInvokeDotNet uses
                    SyncLock syncObj
                        InterpolatedLayer.AddSRSGeorefAddo(mapFilename,
                                                       OutGridWidth,
                                                       OutGridHeight,
                                                       UpperLeftCellCenter.MinX,
                                                       UpperLeftCellCenter.MaxY,
                                                       terrain.RasterFileCellSize(rastIdx),
                                                       False,
                                                       stdOutParser,
                                                       Nothing,
                                                       Nothing)
                    End SyncLock
                Else
                    File.Delete(mapFilename)
                End If

                ' Each file's share is rounded on its own, so the running total can drift from
                ' 100; the final ReportProgress(100) closes the gap.
                progressAtEndOfPrevFiles += CInt(100.0F * tileCountProportion(rastFileCurrent))
            Next
        End Using

        ' Create the VRT file
        If filesProcessed.Count > 0 Then
            ' The VRT lists only files that held data. With none, no VRT is written and the error
            ' message makes StoreMap return False.
            InterpolatedLayer.CreateVRT(filesProcessed.ToArray, VRTFilename, Nothing)
            filesProcessed.Add(VRTFilename)
        Else
            Me.ErrorMessage = "No files were created (all cells were NoData)"
        End If
        ' The map cache is cleared once all files are stored.
        cached.Clear()

        mapPointTLS.Dispose()
        reporter.ReportProgress(100)
        stp.Stop()
        Finally
            ' Reset the MeshFV2D rendering parameters
            MeshFV2D.PixelRenderingCutoff = prevMaxWidth
        End Try
    End Sub

    ''' <summary>
    ''' NaN means there is no default. Depth, Flow, Velocity and ShearStress return both as NaN,
    ''' FractionInundated is fixed at 0 to 1, and Elevation uses the global water surface range.
    ''' </summary>
    Public Sub GetColorStatsOrReasonableDefaults(ByRef min As Double, ByRef max As Double)
        min = Double.NaN
        max = Double.NaN
        Dim res As RASResults = Me.Results
        If res IsNot Nothing Then
            Select Case Me.MapType
                Case Mapping.MapTypes.Elevation
                    res.GetGlobalMinMaxWSEL(min, max)
                    Return
                Case Mapping.MapTypes.Depth, Mapping.MapTypes.Flow, Mapping.MapTypes.Velocity
                    Return
                Case Mapping.MapTypes.FractionInundated
                    min = 0
                    max = 1
                    Return
                Case Mapping.MapTypes.ShearStress
                    Return
                Case Else
                    min = Double.NaN
                    max = Double.NaN
            End Select
        End If
    End Sub
#End Region ' Stored Results map functions

#Region " Drawing "

    ''' <summary>
    ''' The save icon is drawn right after the layer text; the legend is drawn only when this node
    ''' and all its parents are checked.
    ''' </summary>
    Protected Overrides Sub DrawNodeInternal(g As Graphics)
        If Me.IsVisible Then
            DrawNodeText(g, LayerNameWithParameters)

            Dim bitmap As Bitmap = My.Resources.save10x10
            g.DrawImageUnscaled(bitmap, Bounds.Left + DrawNodeTextSize.Width, Bounds.Top + 1)
            If Me.NodeAndAllParentsChecked Then
                Dim r As Rectangle = GetNodeSymbologyRectangle()
                SurfaceFill.PlotLegend(g, r, True, True, False)
            End If
        End If
    End Sub

#End Region
End Class
