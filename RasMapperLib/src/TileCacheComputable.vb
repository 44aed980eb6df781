' Builds a tiled image cache of map results or of a terrain into a database file through
' GDALRaster.CreateOrAddTileDB. TileCacheComputeOptions gathers the output file, the zoom limit,
' naming fields, legend CSVs and a list of (profile name, index) pairs. TileCacheComputable takes
' those options plus either a results map or a terrain, and after Initialize supplies the progress
' window, Run picks the matching path. Each path gives CreateOrAddTileDB a function that handles
' one tile (z, x, y). It resamples data onto a grid in the project projection, warps it to the
' tile's 256 × 256 extent and returns PNG bytes. Results maps write one table per requested
' profile.
Imports System.Drawing.Imaging
Imports System.IO
Imports Geospatial.GDALAssist
Imports H5Assist
Imports RasMapperLib.Progress

<Runtime.InteropServices.ComVisible(False)>
Public Structure TileCacheComputeOptions
    Public DatasetIdentifier As String
    Public MaxZoom As Integer
    Public Filename As String
    Public ProjectName As String
    Public PlanName As String
    Public MapTypeName As String
    Public LegendValuesCSV As String
    Public LegendColorsCSV As String
    ''' <summary>
    ''' Each pair holds a display name and the index passed on as the profile index; -1,
    ''' Integer.MaxValue and Integer.MinValue stand for None, Max and Min.
    ''' </summary>
    Public DesiredProfiles As List(Of Tuple(Of String, Integer))

    Public Sub New(map As RASResultsMap, outputFilename As String, maxZoom As Integer, tableIdentifier As String, desiredProfiles As List(Of Tuple(Of String, Integer)))
        ConstructInternal(map, outputFilename, maxZoom, tableIdentifier, desiredProfiles)
    End Sub
    ''' <summary>
    ''' Turns profile names into pairs: the three special names get their sentinel indices, and any
    ''' other name gets its position in the results' ProfileNames, e.g. the third name maps to 2.
    ''' </summary>
    Public Sub New(map As RASResultsMap, outputFilename As String, maxZoom As Integer, tableIdentifier As String, desiredProfiles As List(Of String))
        Dim r = map.Results
        Dim l As New List(Of Tuple(Of String, Integer))
        For Each p In desiredProfiles
            If p = "None" Then
                l.Add(New Tuple(Of String, Integer)(p, -1))
            ElseIf p = "Max" Then
                l.Add(New Tuple(Of String, Integer)(p, Integer.MaxValue))
            ElseIf p = "Min" Then
                l.Add(New Tuple(Of String, Integer)(p, Integer.MinValue))
            Else
                l.Add(New Tuple(Of String, Integer)(p, r.ProfileNames.IndexOf(p)))
            End If
        Next
        ConstructInternal(map, outputFilename, maxZoom, tableIdentifier, l)
    End Sub
    ''' <summary>
    ''' Reverse of the name overload: sentinel indices get their special names, and any other index
    ''' is looked up in ProfileNames, so it must be within that list's range.
    ''' </summary>
    Public Sub New(map As RASResultsMap, outputFilename As String, maxZoom As Integer, tableIdentifier As String, desiredProfiles As List(Of Integer))
        Dim r = map.Results
        Dim l As New List(Of Tuple(Of String, Integer))
        For Each p In desiredProfiles
            If p = -1 Then
                l.Add(New Tuple(Of String, Integer)("None", p))
            ElseIf p = Integer.MaxValue Then
                l.Add(New Tuple(Of String, Integer)("Max", p))
            ElseIf p = Integer.MinValue Then
                l.Add(New Tuple(Of String, Integer)("Min", p))
            Else
                l.Add(New Tuple(Of String, Integer)(r.ProfileNames(p), p))
            End If
        Next
        ConstructInternal(map, outputFilename, maxZoom, tableIdentifier, l)
    End Sub
    Private Sub ConstructInternal(map As RASResultsMap, outputFilename As String, zoomLevel As Integer, tableIdentifier As String, profiles As List(Of Tuple(Of String, Integer)))
        ' Two extension strips take a source name like a.p01.hdf down to a.
        ProjectName = Path.GetFileNameWithoutExtension(Path.GetFileNameWithoutExtension(map.Results.SourceFilename))
        PlanName = map.Results.PlanShortID
        MapTypeName = map.MapType.DefaultLayerName
        Filename = outputFilename
        ' The map's fill must really be a SurfaceFill or DirectCast throws; its legend values and
        ' colors go into the two CSV fields stored with each table.
        DirectCast(map.SurfaceFill, SurfaceFill).GetCSV(LegendValuesCSV, LegendColorsCSV)
        DatasetIdentifier = tableIdentifier
        ' Creating the output folder up front lets the tile database be created at that path
        ' later.
        Dim directoryName As String = Path.GetDirectoryName(outputFilename)
        If Not Directory.Exists(directoryName) Then
            Directory.CreateDirectory(directoryName)
        End If
        MaxZoom = zoomLevel
        DesiredProfiles = profiles
    End Sub

End Structure


''' <summary>
''' Create a RAS tile cache SQLite database
''' </summary>
<Runtime.InteropServices.ComVisible(False)>
Public Class TileCacheComputable
    Implements IAmComputable

    ''' <summary>
    ''' Set only by Initialize; the results path writes log lines here, so Initialize must come
    ''' before Run for maps.
    ''' </summary>
    Private _cw As IDisplayProgress
    Private _map As RASResultsMap
    Private _terrain As TerrainLayer
    Private _cacheOptions As TileCacheComputeOptions

    ''' <summary>
    ''' Constructor for termporal datasets
    ''' </summary>
    Public Sub New(cacheOptions As TileCacheComputeOptions, map As RASResultsMap)
        _cacheOptions = cacheOptions
        _map = map
        _terrain = Nothing
    End Sub
    ''' <summary>
    ''' Constructor for terrains
    ''' </summary>
    Public Sub New(cacheOptions As TileCacheComputeOptions, terrain As TerrainLayer)
        _cacheOptions = cacheOptions
        _terrain = terrain
        _map = Nothing
    End Sub

    Public Sub Initialize(cw As IDisplayProgress) Implements IAmComputable.Initialize
        _cw = cw
        _cw.SetHeaderText("Compute Window - Creating RAS Tile Cache '" & _cacheOptions.DatasetIdentifier & "'")
    End Sub

    ''' <summary>
    ''' Each constructor stores one source and clears the other, so the exception is reached only
    ''' when the stored source was Nothing.
    ''' </summary>
    Public Sub Run(ProgressReport As Action(Of Integer), CheckPendingCancellation As Func(Of Boolean)) Implements IAmComputable.Run
        If _map IsNot Nothing Then
            RunResultsMap(ProgressReport, CheckPendingCancellation)
        ElseIf _terrain IsNot Nothing Then
            RunTerrain(ProgressReport, CheckPendingCancellation)
        Else
            Throw New NotImplementedException
        End If
    End Sub

    Private Sub RunResultsMap(ProgressReport As Action(Of Integer), CheckPendingCancellation As Func(Of Boolean))
        Dim terrain As TerrainLayer = _map.Terrain
        ' Tiles are addressed in this projection, while the map data lives in the project
        ' projection held in SharedData.
        Dim sourceSrs As New GDALAssist.EPSGProjection(900913)
        Dim destSrs As GDALAssist.Projection = SharedData.SRSProjection

        Dim maxZoom As Integer = _cacheOptions.MaxZoom
        Dim ee = _map.Extent
        ' The map extent is projected into tile space so the tiler knows which tiles each zoom
        ' level covers.
        Dim bboxSrcCorners As Corners = Projector.GetBoundingBox(New Corners(ee.MaxY, ee.MinX, ee.MaxX, ee.MinY), destSrs, sourceSrs)

        Dim profileIdx As Integer = 0
        Dim cache As New CacheCollection

        '' Unprojected tile counter
        Dim nTiles As Integer = 0
        ' Counts tiles for zooms 1 to maxZoom, and only for the log line; e.g. a zoom spanning
        ' tile columns 3 to 5 and rows 2 to 3 adds 3 × 2 = 6.
        For z As Integer = 1 To maxZoom
            Dim x0 As Integer = TiledRegion.GetLeftTileIdx(z, bboxSrcCorners)
            Dim x1 As Integer = TiledRegion.GetRightTileIdx(z, bboxSrcCorners)
            Dim y0 As Integer = TiledRegion.GetTopTileIdx(z, bboxSrcCorners)
            Dim y1 As Integer = TiledRegion.GetBotTileIdx(z, bboxSrcCorners)
            Dim wTiles As Integer = x1 - x0 + 1
            Dim hTiles As Integer = y1 - y0 + 1
            nTiles += wTiles * hTiles
        Next

        ' Called by the tiler once per tile; it returns PNG bytes, or Nothing when the tile can't
        ' be projected or warped. It reads profileIdx and the shared cache through the closure, so
        ' the profile loop below controls which profile it renders.
        Dim rasterAccessFunc As Func(Of Integer, Integer, Integer, Byte()) = _
            Function(z As Integer, x As Integer, y As Integer)
                Dim tileCorners = TiledRegion.GetTileMercatorBBox(z, x, y)
                Dim cellSize As Double = Nothing

                ' Projects the tile back into the project projection with a target cell size of
                ' one output pixel (tile width / 256); cellSize starts at 0 and is then checked
                ' and used as the grid's cell size.
                Dim bboxCorners As Corners = Projector.GetBoundingBox(tileCorners,
                                    sourceSrs, destSrs,
                                    tileCorners.Width / 256, cellSize)

                Dim left = bboxCorners.Left
                Dim right = bboxCorners.Right
                Dim bot = bboxCorners.Bottom
                Dim top = bboxCorners.Top
                ' Corners or cell size can come out NaN or infinite; such tiles get no image
                ' rather than a grid sized from those values.
                If Double.IsInfinity(left) OrElse Double.IsNaN(left) _
                        OrElse Double.IsInfinity(right) OrElse Double.IsNaN(right) _
                        OrElse Double.IsInfinity(bot) OrElse Double.IsNaN(bot) _
                        OrElse Double.IsInfinity(top) OrElse Double.IsNaN(top) _
                        OrElse Double.IsInfinity(cellSize) OrElse Double.IsNaN(cellSize) Then
                    Return Nothing
                End If

                ' Grid size in cells, rounded by CInt; e.g. a box 1000 units wide at cell size 4
                ' gives W = 250.
                Dim W As Integer = CInt(bboxCorners.Width / cellSize)
                Dim H As Integer = CInt(bboxCorners.Height / cellSize)

                Dim newRaster = New RasterM(H, W, right, left, top, bot)

                ' Resample the value grid
                Dim ngVals = New Single(H * W - 1) {}
                ' -9999 marks cells with no result, and the same value is passed to ComputeBitmap
                ' as its no-data value.
                Dim vals = New Single(H * W - 1) {}
                Utility.Math.ArraySetAll(vals, -9999.0F)

                ' Terrain elevations for the grid go into ngVals, which ComputeSwitch uses with
                ' the map points to write the chosen profile's results into vals.
                terrain.Resample(newRaster, ngVals)

                ' Own map points, not the geometry's cached ones, which the map view recomputes
                ' while this runs.
                Dim pts As New RASGeometryMapPoints(_map.Results.Geometry)
                pts.ComputeForRaster(newRaster)
                _map.Results.ComputeSwitch(_map, pts, profileIdx, ngVals,
                                                                        cache, vals)

                ' Wraps the grid with its upper-left corner and cell size in the project
                ' projection so it can be warped to exactly the tile's extent at 256 × 256.
                Using g As New GDALRaster(vals, W, H, destSrs, left, top, newRaster.CellSize)
                    Dim warped As RasterData(Of Single)
                    ' A warp that throws or returns Nothing makes this tile return Nothing instead
                    ' of stopping the export.
                    Try
                        warped = g.GetWarped(Of Single)(sourceSrs, tileCorners, 256, 256)
                        If warped Is Nothing Then
                            Return Nothing
                        End If
                    Catch
                        Return Nothing
                    End Try

                    ' Colors the warped band with the map's legend and returns it PNG-encoded.
                    Using bmp = DirectCast(_map.SurfaceFill, SurfaceFill).ComputeBitmap(-9999.0F, warped.Bands(0), 256, 256)
                        Dim tileImage = New MemoryStream()
                        bmp.Save(tileImage, ImageFormat.Png)
                        Return tileImage.ToArray()
                    End Using
                End Using
            End Function

        '' Open/create file if necessary, add data as new table
        If IO.File.Exists(_cacheOptions.Filename) Then
            _cw.AddLine("Adding dataset " & _cacheOptions.DatasetIdentifier & " to file " & _cacheOptions.Filename)
        Else
            _cw.AddLine("Creating file " & _cacheOptions.Filename & " with dataset " & _cacheOptions.DatasetIdentifier)
        End If

        '' Run each profile in a separate pass, 
        '' creating a new table each time

        Dim swatch As New Stopwatch
        Dim numProfiles As Integer = _cacheOptions.DesiredProfiles.Count
        Dim prevPctComplete As Single = 0

        ' Scales one profile's 0–100 progress into its share of the whole; e.g. with 4 profiles,
        ' 40% through the third (prev 50) reports 50 + 40/4 = 60.
        Dim perTileProgressReport As Action(Of Integer) = _
            Sub(percentComplete)
                ProgressReport(prevPctComplete + percentComplete / numProfiles)
            End Sub

        _cw.AddLine("Writing " & numProfiles.ToString & " profiles with " & nTiles.ToString & " tiles each.")

        ' Each pass sets profileIdx before the tiler calls rasterAccessFunc and writes that
        ' profile as its own table in the same file.
        For idx = 0 To numProfiles - 1
            profileIdx = _cacheOptions.DesiredProfiles(idx).Item2
            Dim profName = _cacheOptions.DesiredProfiles(idx).Item1

            _cw.StepStart(swatch, "Writing profile """ & profName &
                               """ (" & (idx + 1).ToString & " of " & numProfiles.ToString & ")")
            GDALRaster.CreateOrAddTileDB(_cacheOptions.Filename,
                                        bboxSrcCorners,
                                        _cacheOptions.DatasetIdentifier,
                                        _cacheOptions.ProjectName,
                                        _cacheOptions.PlanName,
                                        _cacheOptions.MapTypeName,
                                        _cacheOptions.LegendValuesCSV,
                                        _cacheOptions.LegendColorsCSV,
                                        profName, maxZoom, rasterAccessFunc, False, perTileProgressReport, CheckPendingCancellation)
            _cw.StepStop(swatch)

            ' Cancellation is checked between profiles, so tables already written stay in place.
            If CheckPendingCancellation.Invoke Then Exit For
            prevPctComplete += 100.0F / numProfiles
        Next

        _cw.AddBarrier()

        ' Progress is set to 100 whether or not the run was cancelled.
        ProgressReport.Invoke(100)
        If CheckPendingCancellation.Invoke Then
            _cw.AddLine("Export Canceled. Any completed tiles from '" & _cacheOptions.DatasetIdentifier &
                                "' are still viewable.", Color.Red)
        Else
            _cw.AddLine("Export Complete", Color.Green)
        End If
    End Sub

    ''' <summary>
    ''' Same tiling as RunResultsMap but for a terrain alone: one pass with an empty profile name,
    ''' no log lines, and the caller's progress callback passed straight through.
    ''' </summary>
    Private Sub RunTerrain(ProgressReport As Action(Of Integer), CheckPendingCancellation As Func(Of Boolean))
        Dim sourceSrs As New GDALAssist.EPSGProjection(900913)
        Dim destSrs As GDALAssist.Projection = SharedData.SRSProjection

        Dim maxZoom As Integer = _cacheOptions.MaxZoom
        Dim ee = _terrain.Extent
        Dim bboxSrcCorners As Corners = GDALAssist.Projector.GetBoundingBox(New Corners(ee.MaxY, ee.MinX, ee.MaxX, ee.MinY), destSrs, sourceSrs)


        Dim rasterAccessFunc As Func(Of Integer, Integer, Integer, Byte()) = _
            Function(z As Integer, x As Integer, y As Integer)
                Dim tileCorners = TiledRegion.GetTileMercatorBBox(z, x, y)
                Dim cellSize As Double = Nothing

                Dim bboxCorners As Corners = Projector.GetBoundingBox(tileCorners,
                                    sourceSrs, destSrs,
                                    tileCorners.Width / 256, cellSize)
                Dim left = bboxCorners.Left
                Dim right = bboxCorners.Right
                Dim bot = bboxCorners.Bottom
                Dim top = bboxCorners.Top
                If Double.IsInfinity(left) OrElse Double.IsNaN(left) _
                        OrElse Double.IsInfinity(right) OrElse Double.IsNaN(right) _
                        OrElse Double.IsInfinity(bot) OrElse Double.IsNaN(bot) _
                        OrElse Double.IsInfinity(top) OrElse Double.IsNaN(top) _
                        OrElse Double.IsInfinity(cellSize) OrElse Double.IsNaN(cellSize) Then
                    Return Nothing
                End If

                Dim W As Integer = CInt(bboxCorners.Width / cellSize)
                Dim H As Integer = CInt(bboxCorners.Height / cellSize)

                Dim newRaster = New RasterM()

                newRaster.Assign(H, W, right, left, top, bot)

                Dim vals = New Single(W * H - 1) {}

                ' Elevations are written straight into vals; no results computation or nodata
                ' prefill happens on this path.
                _terrain.Resample(newRaster, vals)

                Using g As New GDALRaster(vals, W, H, destSrs, left, top, newRaster.CellSize)
                    Dim warped As RasterData(Of Single)
                    Try
                        warped = g.GetWarped(Of Single)(sourceSrs, tileCorners, 256, 256)
                        If warped Is Nothing Then
                            Return Nothing
                        End If
                    Catch
                        Return Nothing
                    End Try

                    ' Colored by the terrain's own rendering instead of a results legend.
                    Using bmp = _terrain.ComputeBitmapSimple(warped.Bands(0), 256, 256)
                        Dim tileImage = New MemoryStream()
                        bmp.Save(tileImage, ImageFormat.Png)
                        Return tileImage.ToArray()
                    End Using
                End Using

            End Function


        GDALRaster.CreateOrAddTileDB(_cacheOptions.Filename,
                                        bboxSrcCorners,
                                        _cacheOptions.DatasetIdentifier,
                                        _cacheOptions.ProjectName,
                                        _cacheOptions.PlanName,
                                        _cacheOptions.MapTypeName,
                                        _cacheOptions.LegendValuesCSV,
                                        _cacheOptions.LegendColorsCSV,
                                        "", maxZoom, rasterAccessFunc, False, ProgressReport, CheckPendingCancellation)

    End Sub

    ''' <summary>
    ''' Nothing is left to do after Run, because CreateOrAddTileDB has already written the tiles.
    ''' </summary>
    Public Sub Complete() Implements IAmComputable.Complete

    End Sub

End Class
