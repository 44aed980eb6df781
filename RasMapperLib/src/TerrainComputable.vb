''' <summary>
''' Builds a terrain from elevation rasters. Each source (highest priority first) becomes a tiled
''' GeoTIFF "Name.Source.tif" beside the terrain HDF, with one overview directory per pyramid level.
''' The HDF holds, for each GeoTIFF, the group "Terrain/Name.Source" with the attributes "File" and
''' "File Last-Write" and, per level, the datasets "Mask" (one row of cell flags per tile),
''' "Perimeter" (the extra column, row and corner of each tile) and "MinMax" (min, max and the
''' no-data flag of each tile). With stitching on, the level-0 seams between the sources are kept
''' as "Terrain/Stitches" and as a stitch TIN, and a VRT covers the GeoTIFFs.
''' </summary>
Public Class TerrainComputable
    Implements RasMapperLib.Progress.IAmComputable

    Private Const TileSize As Integer = 256
    Private Const NoData As Single = -9999.0F
    Private Const GeoTiffExtension As String = ".tif"

    Private ReadOnly _metadata As TiffAssist.TiffMetadata(Of Single)
    Private ReadOnly _useStitches As Boolean
    Private ReadOnly _projection As GDALAssist.Projection
    Private ReadOnly _inputFiles As List(Of String)
    Private ReadOnly _outputFolder As String
    Private ReadOnly _terrainName As String
    Private ReadOnly _cellSize As Single
    Private ReadOnly _mergeInputs As Boolean
    Private ReadOnly _overwriteExisting As Boolean
    Private ReadOnly _addToMap As Boolean
    Private _cw As RasMapperLib.Progress.IDisplayProgress
    Private _tiffFilenames As New List(Of String)
    Private _succeeded As Boolean = False

    ''' <summary>
    ''' A level-0 grid of one source in the terrain's projection: row-major values with NoData where
    ''' the source has none.
    ''' </summary>
    Private Class SourceGrid
        Public Name As String
        Public SourceFile As String
        Public Values As Single()
        Public Cols As Integer
        Public Rows As Integer
        Public Left As Double
        Public Top As Double
        Public CellSize As Double

        Public Function Value(r As Integer, c As Integer) As Single
            If r < 0 OrElse c < 0 OrElse r >= Rows OrElse c >= Cols Then Return NoData
            Return Values(r * Cols + c)
        End Function

        ''' <summary>True where all four cell centres around (r, c)..(r + 1, c + 1) hold data.</summary>
        Public Function BlockHasData(r As Integer, c As Integer) As Boolean
            Return Value(r, c) <> NoData AndAlso Value(r, c + 1) <> NoData AndAlso
                   Value(r + 1, c) <> NoData AndAlso Value(r + 1, c + 1) <> NoData
        End Function

        ''' <summary>True when the render block holding the map point has data.</summary>
        Public Function CoversPoint(x As Double, y As Double) As Boolean
            Dim c = CInt(Math.Floor((x - Left) / CellSize - 0.5))
            Dim r = CInt(Math.Floor((Top - y) / CellSize - 0.5))
            Return BlockHasData(r, c)
        End Function

        ''' <summary>Value of the cell holding the map point (NoData outside).</summary>
        Public Function ValueAt(x As Double, y As Double) As Single
            Dim c = CInt(Math.Floor((x - Left) / CellSize))
            Dim r = CInt(Math.Floor((Top - y) / CellSize))
            Return Value(r, c)
        End Function
    End Class

    Public Sub New(metadata As TiffAssist.TiffMetadata(Of Single), useStitches As Boolean, projection As GDALAssist.Projection,
                   inputFiles As List(Of String), outputFolder As String, terrainName As String,
                   cellSize As Single, mergeInputs As Boolean, overwriteExisting As Boolean, addToMap As Boolean)
        _metadata = metadata
        _useStitches = useStitches
        _projection = projection
        _inputFiles = inputFiles
        _outputFolder = outputFolder
        _terrainName = terrainName
        _cellSize = cellSize
        _mergeInputs = mergeInputs
        _overwriteExisting = overwriteExisting
        _addToMap = addToMap
    End Sub

    Public ReadOnly Property TerrainFilename As String
        Get
            Return IO.Path.Combine(_outputFolder, _terrainName & ".hdf")
        End Get
    End Property

    Public ReadOnly Property VRTFilename As String
        Get
            Return IO.Path.ChangeExtension(TerrainFilename, ".vrt")
        End Get
    End Property

    Public ReadOnly Property Succeeded As Boolean
        Get
            Return _succeeded
        End Get
    End Property

    Public Sub Initialize(cw As RasMapperLib.Progress.IDisplayProgress) Implements RasMapperLib.Progress.IAmComputable.Initialize
        _cw = cw
        _cw.SetHeaderText("Creating Terrain " & _terrainName)
    End Sub

    Public Sub Run(ProgressReport As Action(Of Integer), CheckPendingCancellation As Func(Of Boolean)) Implements RasMapperLib.Progress.IAmComputable.Run
        Dim prog As New Global.Utility.Progress.ActionProgressReporter(
            Sub(i As Integer) If ProgressReport IsNot Nothing Then ProgressReport(i),
            Sub(msg As String, msgType As Global.Utility.Progress.MessageType) If _cw IsNot Nothing Then _cw.AddLine(msg),
            Function() CheckPendingCancellation IsNot Nothing AndAlso CheckPendingCancellation())
        Run(prog)
    End Sub

    ''' <summary>
    ''' Writes the GeoTIFFs and the terrain HDF, then the VRT and histogram. Errors are reported and
    ''' leave no terrain HDF behind.
    ''' </summary>
    Public Sub Run(prog As Global.Utility.Progress.ProgressReporter)
        If prog Is Nothing Then prog = Global.Utility.Progress.ProgressReporter.None()
        _succeeded = False
        _tiffFilenames.Clear()
        Try
            If IO.File.Exists(TerrainFilename) Then
                If Not _overwriteExisting Then
                    prog.ReportError("Terrain file " & TerrainFilename & " already exists.")
                    Return
                End If
                IO.File.Delete(TerrainFilename)
                If IO.File.Exists(VRTFilename) Then IO.File.Delete(VRTFilename)
            End If
            If Not IO.Directory.Exists(_outputFolder) Then IO.Directory.CreateDirectory(_outputFolder)

            ' Read every source onto its own grid in the terrain projection.
            Dim grids As New List(Of SourceGrid)
            For i = 0 To _inputFiles.Count - 1
                prog.ReportMessage("Reading " & _inputFiles(i), Global.Utility.Progress.MessageType.Status)
                grids.Add(ReadSource(_inputFiles(i), prog))
                prog.ReportProgress(CInt(20.0 * (i + 1) / _inputFiles.Count))
                If prog.CancelRequested Then Return
            Next
            ' Two sources with the same file name would share a group and a GeoTIFF name.
            Dim used As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each g In grids
                Dim baseName = g.Name
                Dim n = 2
                Do While Not used.Add(g.Name)
                    g.Name = baseName & "_" & n.ToString()
                    n += 1
                Loop
            Next
            If _mergeInputs AndAlso grids.Count > 1 Then
                prog.ReportMessage("Merging inputs", Global.Utility.Progress.MessageType.Status)
                grids = New List(Of SourceGrid) From {MergeGrids(grids)}
            End If

            Dim stitches As New List(Of SegmentM)
            Using hw As New H5Assist.H5Writer(TerrainFilename, True, True)
                hw.CreateGroup("Terrain")
                For i = 0 To grids.Count - 1
                    prog.ReportMessage("Writing " & grids(i).Name & GeoTiffExtension, Global.Utility.Progress.MessageType.Status)
                    WriteRaster(hw, grids, i, stitches)
                    prog.ReportProgress(20 + CInt(60.0 * (i + 1) / grids.Count))
                    If prog.CancelRequested Then Exit For
                Next
                If _useStitches AndAlso Not prog.CancelRequested AndAlso stitches.Count > 0 Then
                    prog.ReportMessage("Computing stitches (" & stitches.Count & " segments)", Global.Utility.Progress.MessageType.Status)
                    WriteStitches(hw, stitches)
                End If
            End Using
            If prog.CancelRequested Then
                IO.File.Delete(TerrainFilename)
                prog.ReportWarning("Terrain creation cancelled.")
                Return
            End If

            prog.ReportMessage("Computing histograms", Global.Utility.Progress.MessageType.Status)
            For Each tif In _tiffFilenames
                Dim buckets() As Integer = Nothing
                TiffAssist.FloatTiffWriter.ComputeSetHistogram(tif, 256, buckets, Global.Utility.Progress.ProgressReporter.None())
            Next
            prog.ReportProgress(90)
            prog.ReportMessage("Creating VRT", Global.Utility.Progress.MessageType.Status)
            Try
                If Not IO.File.Exists(VRTFilename) Then
                    ' GDAL draws later sources over earlier ones, so the highest priority goes last.
                    InterpolatedLayer.CreateVRT(_tiffFilenames.AsEnumerable().Reverse().ToArray(), VRTFilename, Nothing)
                End If
            Catch ex As Exception
                ' The terrain is complete without it: the layer builds a missing VRT when it opens.
                prog.ReportWarning("The VRT could not be created now (" & ex.Message & "); it is built when the terrain is opened.")
            End Try
            _succeeded = True
            prog.ReportProgress(100)
            prog.ReportMessage("Terrain complete: " & TerrainFilename, Global.Utility.Progress.MessageType.Success)
        Catch ex As Exception
            _succeeded = False
            prog.ReportError("Error creating terrain: " & ex.Message)
            Try
                If IO.File.Exists(TerrainFilename) Then IO.File.Delete(TerrainFilename)
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Adds the new terrain to the open map when asked (run on the window's thread by the
    ''' progress window once Run has succeeded).
    ''' </summary>
    Public Sub Complete() Implements RasMapperLib.Progress.IAmComputable.Complete
        If Not _succeeded OrElse Not _addToMap OrElse SharedData.RasMapper Is Nothing Then Return
        Dim fn = TerrainFilename
        If SharedData.RasMapper.InvokeRequired Then
            SharedData.RasMapper.Invoke(Sub() SharedData.RasMapper.AddFiles({fn}))
        Else
            SharedData.RasMapper.AddFiles({fn})
        End If
    End Sub

#Region "Reading"

    Private Function ReadSource(filename As String, prog As Global.Utility.Progress.ProgressReporter) As SourceGrid
        Dim g As New SourceGrid
        g.SourceFile = filename
        g.Name = _terrainName & "." & IO.Path.GetFileNameWithoutExtension(filename)
        Using gr As New GDALAssist.GDALRaster(filename)
            Dim srcNoData As Double = gr.GetNoData()(0)
            Dim srcProj = gr.GetProjection()
            Dim reproject = _projection IsNot Nothing AndAlso Not String.IsNullOrEmpty(_projection.GetWKT()) AndAlso
                            srcProj IsNot Nothing AndAlso Not String.IsNullOrEmpty(srcProj.GetWKT()) AndAlso
                            Not srcProj.IsEqual(_projection)
            Dim values() As Single = Nothing
            If Not reproject AndAlso Single.IsNaN(_cellSize) Then
                Dim ext = gr.GetFullNativeExtents()
                gr.ReadBand(Of Single)(1, values)
                g.Cols = gr.PixelsWide
                g.Rows = gr.PixelsTall
                g.Left = ext.Left
                g.Top = ext.Top
                g.CellSize = Math.Max(ext.Width / g.Cols, ext.Height / g.Rows)
            Else
                If reproject Then prog.ReportMessage("Reprojecting " & IO.Path.GetFileName(filename), Global.Utility.Progress.MessageType.Status)
                Dim box = If(reproject, gr.GetProjectedExtents(_projection), gr.GetFullNativeExtents())
                Dim cs As Double = _cellSize
                If Single.IsNaN(_cellSize) Then
                    cs = Math.Sqrt(box.Width * box.Height / (CDbl(gr.PixelsWide) * gr.PixelsTall))
                End If
                g.Cols = Math.Max(1, CInt(Math.Ceiling(box.Width / cs - 0.000001)))
                g.Rows = Math.Max(1, CInt(Math.Ceiling(box.Height / cs - 0.000001)))
                g.Left = box.Left
                g.Top = box.Top
                g.CellSize = cs
                Dim grid As New GDALAssist.Corners(box.Top, box.Left, box.Left + g.Cols * cs, box.Top - g.Rows * cs)
                Dim data = If(reproject, gr.GetWarped(Of Single)(_projection, grid, g.Cols, g.Rows),
                                         gr.ReadRasterSimple(Of Single)(grid, g.Cols, g.Rows))
                values = data.Bands(0)
            End If
            For n = 0 To values.Length - 1
                Dim v = values(n)
                If Single.IsNaN(v) OrElse (Not Double.IsNaN(srcNoData) AndAlso v = CSng(srcNoData)) Then values(n) = NoData
            Next
            g.Values = values
        End Using
        Return g
    End Function

    ''' <summary>
    ''' One grid over all sources at the finest cell size; each cell takes the first source (in
    ''' priority order) with data there.
    ''' </summary>
    Private Function MergeGrids(grids As List(Of SourceGrid)) As SourceGrid
        Dim cs = grids.Min(Function(g) g.CellSize)
        Dim left = grids.Min(Function(g) g.Left)
        Dim top = grids.Max(Function(g) g.Top)
        Dim right = grids.Max(Function(g) g.Left + g.Cols * g.CellSize)
        Dim bottom = grids.Min(Function(g) g.Top - g.Rows * g.CellSize)
        Dim m As New SourceGrid With {.Name = _terrainName & ".Merged", .SourceFile = grids(0).SourceFile,
                                      .CellSize = cs, .Left = left, .Top = top,
                                      .Cols = Math.Max(1, CInt(Math.Ceiling((right - left) / cs - 0.000001))),
                                      .Rows = Math.Max(1, CInt(Math.Ceiling((top - bottom) / cs - 0.000001)))}
        Dim values(m.Cols * m.Rows - 1) As Single
        Parallel.For(0, m.Rows, Sub(r)
                                    Dim y = top - (r + 0.5) * cs
                                    For c = 0 To m.Cols - 1
                                        Dim x = left + (c + 0.5) * cs
                                        Dim v = NoData
                                        For Each g In grids
                                            v = g.ValueAt(x, y)
                                            If v <> NoData Then Exit For
                                        Next
                                        values(r * m.Cols + c) = v
                                    Next
                                End Sub)
        m.Values = values
        Return m
    End Function

#End Region

#Region "Writing"

    Private Function NewMetadata(lowRes As Boolean) As TiffAssist.TiffMetadata(Of Single)
        Dim md As New TiffAssist.TiffMetadata(Of Single)(NoData, _metadata.Rounding)
        md.DataType = _metadata.DataType
        md.DataUnits = _metadata.DataUnits
        md.Artist = _metadata.Artist
        md.Software = _metadata.Software
        md.ImageDescription = _metadata.ImageDescription
        md.MaxReasonableValue = _metadata.MaxReasonableValue
        md.MinReasonableValue = _metadata.MinReasonableValue
        md.TileWidth = TileSize
        md.TileHeight = TileSize
        md.IsLowResOverlay = lowRes
        Return md
    End Function

    ''' <summary>
    ''' Writes one source as a GeoTIFF with its pyramid, and its group in the HDF. Level-0 seams with
    ''' the other sources are added to stitches.
    ''' </summary>
    Private Sub WriteRaster(hw As H5Assist.H5Writer, grids As List(Of SourceGrid), index As Integer, stitches As List(Of SegmentM))
        Dim src = grids(index)
        Dim tifName = src.Name & GeoTiffExtension
        Dim tifPath = IO.Path.Combine(_outputFolder, tifName)
        Dim group = "Terrain/" & src.Name
        hw.CreateGroup(group)
        hw.WriteAttribute(Of String)(group, "File", tifName)
        hw.WriteAttribute(Of String)(group, "File Last-Write", IO.File.GetLastWriteTime(src.SourceFile).ToString("dd MMM yyyy HH:mm:ss"))

        ' Higher-priority sources own the ground they cover.
        Dim earlier = grids.Take(index).ToList()
        Dim others = grids.Where(Function(g, i) i <> index).ToList()

        Dim level As Integer = 0
        Dim lvl = src
        Do
            ' Level 0 rounds the values in place as the tiles are written, so masks and perimeters
            ' use the stored values.
            WriteLevel(tifPath, lvl, level)
            WriteLevelDatasets(hw, group, lvl, level, earlier, others, stitches)
            If lvl.Cols <= TileSize AndAlso lvl.Rows <= TileSize Then Exit Do
            lvl = Downsample(lvl)
            level += 1
        Loop

        Global.Geospatial.GDALAssist.Metadata.SetLocationInfo(tifPath, src.Left, src.Top, src.CellSize)
        If _projection IsNot Nothing AndAlso Not String.IsNullOrEmpty(_projection.GetWKT()) Then
            Global.Geospatial.GDALAssist.Metadata.SetProjectionInfo(tifPath, _projection)
        End If
        _tiffFilenames.Add(tifPath)
    End Sub

    Private Sub WriteLevel(tifPath As String, g As SourceGrid, level As Integer)
        Dim tilesWide = CInt(Math.Ceiling(g.Cols / TileSize))
        Dim tilesTall = CInt(Math.Ceiling(g.Rows / TileSize))
        Using ftw As New TiffAssist.FloatTiffWriter(tifPath, g.Cols, g.Rows, True, NewMetadata(level > 0), "", level = 0)
            Dim tile(TileSize * TileSize - 1) As Single
            For tr = 0 To tilesTall - 1
                For tc = 0 To tilesWide - 1
                    For r = 0 To TileSize - 1
                        For c = 0 To TileSize - 1
                            tile(r * TileSize + c) = g.Value(tr * TileSize + r, tc * TileSize + c)
                        Next
                    Next
                    ftw.WriteTile(tr * tilesWide + tc, tile)
                    ' Keep the rounded values.
                    For r = 0 To TileSize - 1
                        Dim gr = tr * TileSize + r
                        If gr >= g.Rows Then Exit For
                        For c = 0 To TileSize - 1
                            Dim gc = tc * TileSize + c
                            If gc >= g.Cols Then Exit For
                            g.Values(gr * g.Cols + gc) = tile(r * TileSize + c)
                        Next
                    Next
                Next
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Mask bit 0x1 marks a render block (between the centres of cells (r, c) and (r + 1, c + 1))
    ''' that this raster draws: all four corners hold data and no higher-priority raster covers it.
    ''' At level 0 the bits 0x8 (D-A), 0x10 (A-B), 0x4 (B-C) and 0x2 (C-D) mark the outer sides of
    ''' the ground this raster draws that face data of another raster (not its own NoData holes),
    ''' and those sides become stitch segments: the stitch TIN made
    ''' of them fills the gaps between rasters, such as the cell between the last cell centres of
    ''' two rasters that meet edge to edge.
    ''' </summary>
    Private Sub WriteLevelDatasets(hw As H5Assist.H5Writer, group As String, g As SourceGrid, level As Integer,
                                   earlier As List(Of SourceGrid), others As List(Of SourceGrid), stitches As List(Of SegmentM))
        Dim tilesWide = CInt(Math.Ceiling(g.Cols / TileSize))
        Dim tilesTall = CInt(Math.Ceiling(g.Rows / TileSize))
        Dim tileCount = tilesWide * tilesTall
        Dim cs = g.CellSize
        Dim owned(g.Rows * g.Cols - 1) As Boolean
        Parallel.For(0, g.Rows, Sub(r)
                                    For c = 0 To g.Cols - 1
                                        If Not g.BlockHasData(r, c) Then Continue For
                                        Dim x = g.Left + (c + 1) * cs
                                        Dim y = g.Top - (r + 1) * cs
                                        Dim covered = False
                                        For Each e In earlier
                                            If e.CoversPoint(x, y) Then covered = True : Exit For
                                        Next
                                        owned(r * g.Cols + c) = Not covered
                                    Next
                                End Sub)
        Dim isOwned = Function(r As Integer, c As Integer) r >= 0 AndAlso c >= 0 AndAlso r < g.Rows AndAlso c < g.Cols AndAlso owned(r * g.Cols + c)
        ' True when another raster holds data at a corner (cell centre) of block (r, c).
        Dim otherHasData = Function(r As Integer, c As Integer) others.Any(Function(o) {0, 1, 2, 3}.Any(Function(k) o.ValueAt(g.Left + (c + 0.5 + k Mod 2) * cs, g.Top - (r + 0.5 + k \ 2) * cs) <> NoData))

        Dim mask(tileCount - 1, TileSize * TileSize - 1) As Byte
        Dim perimeter(tileCount - 1, 2 * TileSize) As Single
        Dim minMax(tileCount - 1, 2) As Single
        For tr = 0 To tilesTall - 1
            For tc = 0 To tilesWide - 1
                Dim t = tr * tilesWide + tc
                Dim mn = Single.MaxValue
                Dim mx = Single.MinValue
                Dim anyData = False
                For rr = 0 To TileSize - 1
                    Dim r = tr * TileSize + rr
                    For cc = 0 To TileSize - 1
                        Dim c = tc * TileSize + cc
                        If Not isOwned(r, c) Then Continue For
                        Dim flags As Byte = 1
                        If level = 0 AndAlso _useStitches Then
                            If Not isOwned(r, c - 1) AndAlso otherHasData(r, c - 1) Then flags = flags Or CByte(&H8)
                            If Not isOwned(r - 1, c) AndAlso otherHasData(r - 1, c) Then flags = flags Or CByte(&H10)
                            If Not isOwned(r, c + 1) AndAlso otherHasData(r, c + 1) Then flags = flags Or CByte(&H4)
                            If Not isOwned(r + 1, c) AndAlso otherHasData(r + 1, c) Then flags = flags Or CByte(&H2)
                            If flags <> 1 Then AddStitches(g, r, c, flags, stitches)
                        End If
                        mask(t, rr * TileSize + cc) = flags
                        anyData = True
                        For Each v In {g.Value(r, c), g.Value(r, c + 1), g.Value(r + 1, c), g.Value(r + 1, c + 1)}
                            If v < mn Then mn = v
                            If v > mx Then mx = v
                        Next
                    Next
                Next
                ' The extra column (one value per row), then the extra row with the corner.
                For rr = 0 To TileSize - 1
                    perimeter(t, rr) = g.Value(tr * TileSize + rr, (tc + 1) * TileSize)
                Next
                For cc = 0 To TileSize
                    perimeter(t, TileSize + cc) = g.Value((tr + 1) * TileSize, tc * TileSize + cc)
                Next
                If anyData Then
                    minMax(t, 0) = mn
                    minMax(t, 1) = mx
                    minMax(t, 2) = 0.0F
                Else
                    minMax(t, 0) = NoData
                    minMax(t, 1) = NoData
                    minMax(t, 2) = 1.0F
                End If
            Next
        Next
        Dim levelGroup = group & "/" & Format(level)
        hw.CreateGroup(levelGroup)
        hw.WriteArray(Of Byte)(levelGroup & "/Mask", mask)
        hw.WriteArray(Of Single)(levelGroup & "/Perimeter", perimeter)
        hw.WriteArray(Of Single)(levelGroup & "/MinMax", minMax)
    End Sub

    ''' <summary>
    ''' The flagged sides of render block (r, c) as segments between cell centres; M is the cell
    ''' size.
    ''' </summary>
    Private Sub AddStitches(g As SourceGrid, r As Integer, c As Integer, flags As Byte, stitches As List(Of SegmentM))
        If Not _useStitches Then Return
        Dim cs = g.CellSize
        Dim pt = Function(rr As Integer, cc As Integer) New PointM(g.Left + (cc + 0.5) * cs, g.Top - (rr + 0.5) * cs, g.Value(rr, cc), cs)
        Dim a = pt(r, c)
        Dim b = pt(r, c + 1)
        Dim cc2 = pt(r + 1, c + 1)
        Dim d = pt(r + 1, c)
        If (flags And &H8) <> 0 Then stitches.Add(New SegmentM(d, a))
        If (flags And &H10) <> 0 Then stitches.Add(New SegmentM(a, b))
        If (flags And &H4) <> 0 Then stitches.Add(New SegmentM(b, cc2))
        If (flags And &H2) <> 0 Then stitches.Add(New SegmentM(cc2, d))
    End Sub

    ''' <summary>
    ''' Stitch segments as rows of x0, y0, z0, x1, y1, z1, cell size, and the TIN made from them as
    ''' " Points" (x, y, z, m) and " Triangles" (three point indexes).
    ''' </summary>
    Private Sub WriteStitches(hw As H5Assist.H5Writer, stitches As List(Of SegmentM))
        Dim rows(stitches.Count - 1, 6) As Double
        Dim minSide = Double.MaxValue
        For n = 0 To stitches.Count - 1
            Dim s = stitches(n)
            rows(n, 0) = s.A.X : rows(n, 1) = s.A.Y : rows(n, 2) = s.A.Z
            rows(n, 3) = s.B.X : rows(n, 4) = s.B.Y : rows(n, 5) = s.B.Z
            rows(n, 6) = s.A.M
            minSide = Math.Min(minSide, s.A.M)
        Next
        hw.WriteArray(Of Double)(HECTerrain.Terrain.GetStitchesName(), rows)

        Dim factory As New DelaunayTINFactory(Math.Min(0.01, minSide * 0.1))
        Dim devtin As DevelopmentTin = factory.ComputeTIN(Nothing, Nothing, Nothing, New Terrain.StitchCache(stitches), True, Double.NaN, Nothing, Nothing, Nothing, Nothing, Double.NaN)
        If devtin Is Nothing Then Return
        Dim tin = devtin.MakeCleanTin()
        If tin Is Nothing OrElse tin.TriangleCount = 0 Then Return
        Dim pts(tin.PointMCount - 1, 3) As Double
        For n = 0 To tin.PointMCount - 1
            Dim p = tin.PointM(n)
            pts(n, 0) = p.X : pts(n, 1) = p.Y : pts(n, 2) = p.Z : pts(n, 3) = p.M
        Next
        Dim tris(tin.TriangleCount - 1, 2) As Integer
        For t = 0 To tin.TriangleCount - 1
            Dim tri = tin.Triangle(t)
            tris(t, 0) = tri.p0 : tris(t, 1) = tri.p1 : tris(t, 2) = tri.p2
        Next
        hw.WriteArray(Of Double)(HECTerrain.Terrain.GetStitchTinName() & " Points", pts)
        hw.WriteArray(Of Integer)(HECTerrain.Terrain.GetStitchTinName() & " Triangles", tris)
    End Sub

    ''' <summary>Next pyramid level: each cell is the mean of the data cells in its 2 x 2 block.</summary>
    Private Shared Function Downsample(g As SourceGrid) As SourceGrid
        Dim d As New SourceGrid With {.Name = g.Name, .SourceFile = g.SourceFile, .Left = g.Left, .Top = g.Top,
                                      .CellSize = g.CellSize * 2,
                                      .Cols = CInt(Math.Ceiling(g.Cols / 2.0)), .Rows = CInt(Math.Ceiling(g.Rows / 2.0))}
        Dim values(d.Cols * d.Rows - 1) As Single
        Parallel.For(0, d.Rows, Sub(r)
                                    For c = 0 To d.Cols - 1
                                        Dim sum As Double = 0
                                        Dim n As Integer = 0
                                        For Each v In {g.Value(2 * r, 2 * c), g.Value(2 * r, 2 * c + 1), g.Value(2 * r + 1, 2 * c), g.Value(2 * r + 1, 2 * c + 1)}
                                            If v <> NoData Then sum += v : n += 1
                                        Next
                                        values(r * d.Cols + c) = If(n = 0, NoData, CSng(sum / n))
                                    Next
                                End Sub)
        d.Values = values
        Return d
    End Function

#End Region

End Class
