''' <summary>
''' Computes a results map over the terrain's full resolution and stores it to disk: one GeoTIFF
''' per terrain raster file ("Base.RasterName.tif", on the same tile grid as the terrain file),
''' each with histogram, georeferencing and overviews, and a VRT ("Base.vrt") over the files that
''' hold data.
''' </summary>
Public Class MapProcessingEngine

    ''' <summary>
    ''' Written for every cell without a value. It is also the nodata value in the TIFF metadata,
    ''' and NaN results are turned into it.
    ''' </summary>
    Private Const NoData As Single = -9999.0F

    ''' <summary>
    ''' Problems are left in map.ErrorMessage (empty on success), as StoreMap reads it afterwards.
    ''' </summary>
    Public Shared Sub StoreMap(map As RASResultsMap, terrain As TerrainLayer, mapBaseFilename As String, reporter As Global.Utility.Progress.ProgressReporter)
        ' A missing reporter is replaced so that the calls below never need a null check.
        If reporter Is Nothing Then reporter = Global.Utility.Progress.ProgressReporter.None()
        Dim results As RASResults = map.Results
        Dim geometry As RASGeometry = results.Geometry
        Dim vrtFilename As String = mapBaseFilename & ".vrt"

        ' This check runs before the cutoff and cache are touched, so the early return needs no
        ' cleanup and skips the final 100% report.
        If terrain.RasterFileCount = 0 Then
            map.ErrorMessage = "Terrain '" & terrain.SourceFilename & "' has no raster files."
            Return
        End If

        ' Mesh lookups are built once, on this thread, before the tiles run in parallel.
        Dim prevCutoff As Integer = MeshFV2D.PixelRenderingCutoff
        ' The previous value is restored in Finally, whether the run succeeds, fails or is
        ' cancelled.
        MeshFV2D.PixelRenderingCutoff = 0
        For Each mesh As MeshFV2D In geometry.D2FlowArea.Meshes
            SharedData.GetMeshCellSpatialIndex(mesh)
            SharedData.GetMeshCellAreas(mesh)
            mesh.EnsureFaceInvLengths()
        Next

        ' One cache is shared by every tile's ComputeSwitch call across all files, and it is
        ' cleared in Finally.
        Dim cache = SharedData.GetMapCache(map)
        ' Math.Max keeps the progress division away from zero. The total covers the tiles of all
        ' files, and tilesDone is never reset, so progress climbs once to 90 over the whole run.
        Dim totalTiles As Double = Math.Max(1, terrain.RasterFilesTileCount)
        Dim tilesDone As Integer = 0
        ' Starting at -1 means the first finished tile is reported even when its percentage rounds
        ' to 0.
        Dim lastProgress As Integer = -1
        Dim progressLock As New Object
        Dim filesWritten As New List(Of String)

        ' ReadMaskedTile needs the stitch TIN read first.
        terrain.Level0StitchTIN()
        Try
            ' One HDF reader serves every raster file; it is shared by the parallel tiles under
            ' readLock.
            Using hr As New H5Assist.H5Reader(terrain.SourceFilename)
                For rastIdx As Integer = 0 To terrain.RasterFileCount - 1
                    If reporter.CancelRequested Then Exit For
                    ' With base "Depth (Max)" and raster base name "Terrain.dem", the file is
                    ' "Depth (Max).Terrain.dem" followed by the GeoTIFF extension.
                    Dim mapFilename As String = mapBaseFilename & "." & terrain.RasterBaseName(rastIdx) & InterpolatedLayer.sGeoTiffExtension
                    Dim mapFolder As String = IO.Path.GetDirectoryName(mapFilename)
                    If Not IO.Directory.Exists(mapFolder) Then IO.Directory.CreateDirectory(mapFolder)
                    ' Any earlier output is deleted so the writer starts from an empty file.
                    If IO.File.Exists(mapFilename) Then IO.File.Delete(mapFilename)
                    reporter.ReportMessage("File " & (rastIdx + 1).ToString & " of " & terrain.RasterFileCount.ToString & ": " & IO.Path.GetFileName(mapFilename))

                    ' The loop counter is copied so that the lambda below captures a fixed value
                    ' for this file.
                    Dim fileIndex As Integer = rastIdx
                    ' Tiles running in parallel only ever set this to True, so it ends True if any
                    ' tile of this file produced a real value.
                    Dim hasData As Boolean = False
                    Dim width, height As Integer
                    Using tiff As New TiffAssist.FloatTiffReader(terrain(rastIdx))
                        width = tiff.GetImageWidth(0)
                        height = tiff.GetImageHeight(0)
                        Dim tileCount As Integer = tiff.GetNumTiles(0)
                        ' The tile size sets the TIFF tile dimensions and the length of the blank
                        ' tile, tileSize² values.
                        Dim tileSize As Integer = terrain.RasterFileTileSize(rastIdx, 0)

                        Dim metadata As New TiffAssist.TiffMetadata(Of Single)(NoData)
                        metadata.DataType = map.MapType.Description
                        metadata.DataUnits = map.MapUnits
                        metadata.ImageDescription = map.Description
                        metadata.Rounding = map.OutputModeRounding
                        metadata.TileWidth = tileSize
                        metadata.TileHeight = tileSize

                        Dim readLock As New Object
                        Dim writeLock As New Object
                        Using writer As New TiffAssist.FloatTiffWriter(mapFilename, width, height, True, metadata, "", True)
                            ' Tiles that were skipped or produced nothing are written as
                            ' NoData-only tiles.
                            Dim blank(tileSize * tileSize - 1) As Single
                            Global.Utility.Math.ArraySetAll(blank, NoData)
                            ' Holds each finished tile's values by tile index until the ordered
                            ' write below. All computed tiles of one file stay in memory until
                            ' then.
                            Dim computed As New Concurrent.ConcurrentDictionary(Of Integer, Single())
                            Dim options As New ParallelOptions With {.MaxDegreeOfParallelism = Environment.ProcessorCount}
                            Parallel.For(0, tileCount, options,
                                Sub(t As Integer, state As ParallelLoopState)
                                    ' Stop halts further iterations. Skipped tiles have no entry,
                                    ' but the file is deleted after the loop on cancel anyway.
                                    If reporter.CancelRequested Then
                                        state.Stop()
                                        Return
                                    End If
                                    Dim tileRaster As RasterM = terrain.RasterFilePlainTile(fileIndex, 0, t)
                                    ' Tiles without terrain data, or outside the geometry, are not
                                    ' computed and end up blank.
                                    If terrain.TileHasData(fileIndex, 0, t) AndAlso geometry.Overlaps(tileRaster) Then
                                        Dim terrainValues() As Single = Nothing
                                        ' The reader and the TIFF are shared by all threads, so
                                        ' tile reads run one at a time.
                                        SyncLock readLock
                                            terrain.ReadMaskedTile(fileIndex, 0, t, terrainValues, hr, tiff)
                                        End SyncLock
                                        ' Each tile builds its own map points, so this work runs
                                        ' without a lock.
                                        Dim mapPoints As New RASGeometryMapPoints(geometry)
                                        mapPoints.ComputeForRaster(tileRaster)
                                        Dim values() As Single = Nothing
                                        ' A tile is kept only when ComputeSwitch succeeds and
                                        ' returns values.
                                        If results.ComputeSwitch(map, mapPoints, map.ProfileIndex, terrainValues, cache, values, False) AndAlso values IsNot Nothing Then
                                            For Each v In values
                                                If v <> NoData AndAlso Not Single.IsNaN(v) Then
                                                    hasData = True
                                                    Exit For
                                                End If
                                            Next
                                            For n = 0 To values.Length - 1
                                                ' NaN is replaced so that the file uses the single
                                                ' nodata value.
                                                If Single.IsNaN(values(n)) Then values(n) = NoData
                                            Next
                                            computed(t) = values
                                        End If
                                    End If
                                    SyncLock progressLock
                                        tilesDone += 1
                                        ' Percent of the 90 allotted to tiles: 40 of 120 tiles
                                        ' gives 30.
                                        Dim p = CInt(90.0 * tilesDone / totalTiles)
                                        ' Reporting only on an increase keeps calls to one per
                                        ' whole percent.
                                        If p > lastProgress Then
                                            lastProgress = p
                                            reporter.ReportProgress(p)
                                        End If
                                    End SyncLock
                                End Sub)
                            ' The TIFF is written in tile order from one thread.
                            For t = 0 To tileCount - 1
                                Dim values() As Single = Nothing
                                If computed.TryGetValue(t, values) Then
                                    writer.WriteTile(t, values)
                                Else
                                    ' A fresh copy of the blank tile is passed each time, so the
                                    ' shared blank array is never handed out.
                                    writer.WriteTile(t, CType(blank.Clone(), Single()))
                                End If
                            Next
                        End Using
                    End Using

                    If reporter.CancelRequested Then
                        ' A cancelled file is incomplete, so it is deleted and no further raster
                        ' files are processed.
                        IO.File.Delete(mapFilename)
                        Exit For
                    End If

                    If hasData Then
                        reporter.ReportMessage("Computing histogram...")
                        Dim buckets() As Integer = Nothing
                        TiffAssist.FloatTiffWriter.ComputeSetHistogram(mapFilename, 256, buckets, Global.Utility.Progress.ProgressReporter.None())
                        reporter.ReportMessage("Adding Overlays...")
                        Dim ext As Extent = terrain.RasterFileExtent(rastIdx)
                        ' The georeference uses the terrain file's upper-left corner (MinX, MaxY)
                        ' and cell size, so the map lines up with that terrain file.
                        InterpolatedLayer.AddSRSGeorefAddo(mapFilename, width, height, ext.MinX, ext.MaxY, terrain.RasterFileCellSize(rastIdx),
                                                           False, Nothing, Nothing, Nothing)
                        filesWritten.Add(mapFilename)
                    Else
                        ' A file without any value is left out of the VRT.
                        IO.File.Delete(mapFilename)
                    End If
                Next
            End Using

            ' Outcomes: cancelled, then a VRT over the files that hold data, then an error when no
            ' file held any value.
            If reporter.CancelRequested Then
                map.ErrorMessage = "Cancelled."
            ElseIf filesWritten.Count > 0 Then
                reporter.ReportMessage("Creating VRT...")
                InterpolatedLayer.CreateVRT(filesWritten.ToArray(), vrtFilename, Nothing)
            Else
                map.ErrorMessage = "No files were created (all cells were NoData)"
            End If
        Catch ex As Exception
            ' An exception ends the whole run with its message kept. Files already finished stay
            ' on disk.
            map.ErrorMessage = ex.Message
        Finally
            MeshFV2D.PixelRenderingCutoff = prevCutoff
            cache.Clear()
        End Try
        ' Reached after success, cancel or error, but not after the early return for missing
        ' raster files.
        reporter.ReportProgress(100)
    End Sub

End Class
