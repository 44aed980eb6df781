' Gathers several geometry tasks: resolving the land cover layer, rasterizing cross-section
' terrain into a tiled float GeoTIFF, building a merged model region polygon shapefile, comparing
' a hash of river, bank, edge, cross-section and junction data with the one stored in the HDF
' file, and completing or validating the geometry. Terrain export runs in order: a prompt for
' filename and cell size, CreateXSGeoTiff filling each tile through GenerateXSTerrain, then
' histogram and georeferencing passes on the closed file. CompleteForComputations runs its Ensure
' steps in a fixed order and stops at the first failure. It records the outcome through
' WriteMetaAttributes, and GeometryFileComplete reads that outcome back.
Imports System.IO, System.Reflection
Imports RasMapperLib.Utility
Imports Utility
Imports Utility.Progress
Imports System.Diagnostics
Imports H5Assist
Imports RasMapperLib.Mapping
Imports TiffAssist
Imports Geospatial.GDALAssist
Imports System.Runtime.InteropServices

Partial Public Class RASGeometry
    Inherits Layer


#Region "Landcover"

    ''' <summary>
    ''' Resolves the land cover lazily, and only when none is held and the stored filename exists on
    ''' disk. With a running mapper it reuses a map layer whose source is that file; failing that,
    ''' it builds a Mannings_n LandCover and adds it to the layer group so later lookups find it.
    ''' Without a mapper it builds one detached. A missing file leaves the result Nothing.
    ''' </summary>
    Public Property LandCover() As LandCover
        Get
            If _landCover Is Nothing AndAlso File.Exists(_landCoverFilename) Then
                If SharedData.RasMapper IsNot Nothing Then
                    _landCover = TryCast(SharedData.RasMapper.MapLayersGroup.FindLayerBySourceFilename(_landCoverFilename), LandCover)
                    If _landCover Is Nothing Then
                        _landCover = New LandCover("Mannings_n", _landCoverFilename)
                        SharedData.RasMapper.MapLayersGroup.Nodes.Add(_landCover)
                    End If
                Else
                    _landCover = New LandCover("Mannings_n", _landCoverFilename)
                End If
            End If
            Return _landCover
        End Get
        Set(ByVal value As LandCover)
            ' Keeps the stored filename and layer name in step with the assigned layer, blanking
            ' both for Nothing, and calls WriteParameters on every assignment.
            _landCover = value
            If _landCover Is Nothing Then
                _landCoverFilename = ""
                _landCoverLayername = ""
            Else
                _landCoverFilename = _landCover.SourceFilename
                _landCoverLayername = _landCover.Name
            End If
            WriteParameters()
        End Set
    End Property

#End Region

#Region "Terrain"
    ''' <summary>
    ''' Allows the UI to export a channel and overbank terrain geotiff to the extent of the cross sections
    ''' </summary>
    Public Sub mnuCreateXSTerrainChannelAndOverbank()
        ' Passes True for includeOverbanks, so cells beyond the bank stations are filled as well.
        ' The completion message is reported once Compute returns.
        Dim cellSize As Double
        Dim newFilename As String = Nothing
        If PromptUserXSGeotiffParams(cellSize, newFilename) Then
            SimpleComputeWindow.Compute(Sub(prog) CreateXSGeoTiff(True, cellSize, newFilename, AddressOf prog.ReportProgress), "Exporting Channel & Overbank Terrain data", SharedData.RasMapper, False)
            SharedData.ReportMessage("'" & System.IO.Path.GetFileName(newFilename) & "' export completed", False, False)
        End If
    End Sub

    ''' <summary>
    ''' Allows the UI to export a channel-only terrain geotiff to the extent of the cross sections
    ''' </summary>
    Public Sub mnuCreateXSTerrainChannelOnly()
        ' Same flow as the channel-and-overbank export, but with includeOverbanks False, so only
        ' cells between the banks (M from -1 to 1) receive elevations.
        Dim cellSize As Double
        Dim newFilename As String = Nothing
        If PromptUserXSGeotiffParams(cellSize, newFilename) Then
            SimpleComputeWindow.Compute(Sub(prog) CreateXSGeoTiff(False, cellSize, newFilename, AddressOf prog.ReportProgress), "Exporting Channel Terrain data", SharedData.RasMapper, False)
            SharedData.ReportMessage("'" & System.IO.Path.GetFileName(newFilename) & "' export completed", False, False)
        End If
    End Sub

    ''' <summary>
    ''' Function: prompts the user for a cell size and filename to write a channel-from-xs terrain geotiff
    ''' </summary>
    ''' <param name="cellSize">cell size (units see LengthUnits variable)</param>
    ''' <param name="newFilename">new geotiff filename to be written</param>
    ''' <returns>False if no filename chosen or parameters can't be converted.  True if successful.</returns>
    Public Function PromptUserXSGeotiffParams(ByRef cellSize As Double, ByRef newFilename As String) As Boolean
        ' An empty or cancelled filename returns False before any cell size is asked for.
        newFilename = GetExportFilename("Enter Tif Filename", "GeoTif (*.tif)|*.tif")
        If String.IsNullOrEmpty(newFilename) Then Return False

        ' The extension check ignores case. For example, 'terrain' becomes 'terrain.tif' while
        ' 'terrain.TIF' is kept as is.
        If Right(newFilename, 4).ToLower <> ".tif" Then newFilename &= ".tif"
        Dim input As String = InputBox("Enter raster cell size", "Export Terrain")

        ' An empty entry counts as a cancel and returns False silently. Text that does not parse
        ' as a Double shows a message before returning False.
        If String.IsNullOrEmpty(input) Then Return False
        If Not Double.TryParse(input, cellSize) Then
            MessageBox.Show("Cell-size couldn't be parsed: " & input)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Creates a geotiff from this rascrosssection.Layer
    ''' </summary>
    ''' <param name="includeOverbanks">flag: does the resulting geotiff include overbanks or only channel extent.</param>
    ''' <param name="cellSize">cell size in model units</param>
    ''' <param name="newFilename">new geotiff filename to be written</param>
    ''' <param name="reportProgress">optional, if not provided then progress is to be shown by caller</param>
    ''' <remarks>This solution is to interpolate from upstream xs to downstream xs, therefore upstream xs in this class must be porcessed into profile points.</remarks>
    Public Sub CreateXSGeoTiff(ByVal includeOverbanks As Boolean,
                               ByVal cellSize As Double,
                               ByVal newFilename As String,
                               Optional ByVal ReportProgress As Action(Of Integer) = Nothing)

        ' A no-op delegate stands in for a missing callback so the tile loop can report progress
        ' unconditionally.
        If ReportProgress Is Nothing Then ReportProgress = Sub(i)
                                                           End Sub

        Dim tracker As GDALProgressTracker
        Dim gdalReportProgress As Action(Of Integer) = AddressOf ReportProgressGdal
        Dim numBckgndTilesWide, numBckgndTilesTall As Integer
        Dim xsLayer As RASXS = XS
        Dim xsPts As DataTable = xsLayer.FeatureTable()
        Dim xsExtent As Extent = xsLayer.Extent
        Dim xsis As RASXSInterpolationSurface = Me.XSInterpolationSurface
        ' force the XSinterpsurface to be in sync with the XS
        xsis.EnsureInterpolationSurface()
        Dim xsisPts As DataTable = xsis.FeatureTable()

        ' The size is checked before it divides the extent below, where zero or a negative value
        ' would give an infinite or negative raster size.
        If cellSize <= 0 Then
            MessageBox.Show("Cell size must be greater than zero.")
            Exit Sub
        End If

        Dim tileSize = 256
        ' Rows and columns round up so the raster covers the whole cross-section extent. For
        ' example, DeltaX 1000 with cell size 30 gives Ceiling(33.33) = 34 columns.
        Dim heightRaster = CInt(System.Math.Ceiling(xsExtent.DeltaY / cellSize))
        Dim widthRaster = CInt(System.Math.Ceiling(xsExtent.DeltaX / cellSize))

        ' Rasters narrower than two cells in either direction are refused with a message, and no
        ' file is created.
        If heightRaster < 2 Then
            MessageBox.Show("Cross Section vertical range is " & Format(xsExtent.DeltaY) & " and with specified cell size " & Format(cellSize) & " results in less than one row. Reduce cell size and try again.")
            Exit Sub
        End If
        If widthRaster < 2 Then
            MessageBox.Show("Cross Section horizontal range is " & Format(xsExtent.DeltaX) & " and with specified cell size " & Format(cellSize) & " results in less than one row. Reduce cell size and try again.")
            Exit Sub
        End If

        ' -9999 is the nodata value. Each tile starts filled with it, and cells that no reach
        ' triangle covers keep it.
        Dim background As Single = -9999
        Dim catName As String = ""

        ' Create a writer object that will create the geotiff
        Dim xmin As Double = xsExtent.MinX
        ' The raster is anchored at the upper-left corner (MinX, MaxY) of the cross-section
        ' extent, the same origin later passed to AddSRSGeorefAddo.
        Dim ymax As Double = xsExtent.MaxY
        Dim geotiffmetadata = New TiffMetadata(Of Single)(background)
        With geotiffmetadata
            .DataType = "Elevation"
            .DataUnits = SharedData.LengthUnits
            .TileHeight = tileSize
            .TileWidth = tileSize
        End With

        ' The writer is disposed at the end of the Using block, before the histogram and
        ' georeferencing passes reopen the file by name.
        Using writer = New FloatTiffWriter(newFilename, widthRaster, heightRaster, True, geotiffmetadata, catName, True)

            numBckgndTilesWide = writer.GetNumTilesWide()
            numBckgndTilesTall = writer.GetNumTilesTall()
            Dim numTilesTotal As Integer = numBckgndTilesWide * numBckgndTilesTall
            ' The bounds are widened to whole tiles so every tile maps to a full
            ' tileSize-by-tileSize block of cells. For example, one tile wide at cell size 30
            ' reaches xmin + 1 * 30 * 256 = xmin + 7680.
            Dim xMaxHigher As Double = xmin + numBckgndTilesWide * cellSize * tileSize
            Dim yMinLower As Double = ymax - numBckgndTilesTall * cellSize * tileSize

            ' wholeRasterM treats each tile as one cell, so CellIndex(ytile, xtile) yields the
            ' tile number that WriteTile expects. tilePiece is refilled by SetCellTileRasterM for
            ' every tile and reused.
            Dim wholeRasterM As New RasterM(numBckgndTilesTall, numBckgndTilesWide, xMaxHigher, xmin, ymax, yMinLower)
            Dim tilePiece As New RasterM()

            ' One buffer of tileSize squared values serves all tiles. Resetting it to background
            ' before each tile keeps the previous tile's elevations from carrying over.
            Dim values((tileSize * tileSize) - 1) As Single
            'cycle through each tile in the file by raster index x and y
            For ytile As Integer = 0 To numBckgndTilesTall - 1
                For xtile As Integer = 0 To numBckgndTilesWide - 1

                    Dim tilenum As Integer = wholeRasterM.CellIndex(ytile, xtile)
                    wholeRasterM.SetCellTileRasterM(tilenum, tileSize, tilePiece)
                    Call Utility.Math.ArraySetAll(values, background)

                    ' Passing True skips a second surface rebuild, since
                    ' EnsureInterpolationSurface already ran above.
                    GenerateXSTerrain(tilePiece, values, includeOverbanks, True)

                    Call writer.WriteTile(tilenum, values)
                    ' Progress is reported on every 50th tile number as a percent of all tiles.
                    ' For example, tile 100 of 400 reports 25.
                    If (tilenum Mod 50 = 0) Then
                        ReportProgress(CInt(100 * tilenum / numTilesTotal))
                    End If
                Next
            Next
        End Using

        ' From here on the caller's callback is replaced by the internal stage reporters, first
        ' for the histogram and then for SRS, georeferencing and overviews.
        ReportProgress = AddressOf ReportProgressHist
        InterpolatedLayer.AddHistogram(newFilename, Nothing, ReportProgress, Nothing)

        'Add SRS, georef and overviews
        ReportProgress = AddressOf ReportProgressGdal
        tracker = New GDALProgressTracker(ReportProgress)
        InterpolatedLayer.AddSRSGeorefAddo(newFilename,
                         widthRaster, heightRaster,
                         xmin, ymax, cellSize, False,
                         AddressOf tracker.ReportProgressChar, Nothing, Nothing)

    End Sub

    ''' <summary>
    ''' Sends percent values to a progress reporter labelled for the histogram stage.
    ''' </summary>
    Private Sub ReportProgressHist(percent As Integer)
        SharedData.GetProgressReporter("Computing histogram:")(percent)
    End Sub

    ''' <summary>
    ''' Sends percent values to a progress reporter labelled for the georeferencing and overview
    ''' stage.
    ''' </summary>
    Private Sub ReportProgressGdal(percent As Integer)
        SharedData.GetProgressReporter("Adding georeferencing and overviews:")(percent)
    End Sub

    ''' <summary>
    ''' Fills values for the cells of raster reach by reach. It rasterizes each reach's normalized
    ''' TIN between an upstream and a downstream cross section, then blends the two profiles at each
    ''' cell. values is indexed by the raster's cell index and should already hold the background,
    ''' because cells outside all triangles are left untouched.
    ''' </summary>
    Public Sub GenerateXSTerrain(ByVal raster As RasterM, ByVal values() As Single, ByVal includeOverbanks As Boolean, Optional ByVal xsisAlreadyValid As Boolean = False)

        Dim rasterizer As New RasterizeTriangle(raster)
        Dim xsLayer As RASXS = Me.XS
        ' Brought up to date before GetStationComputer below, which maps M values to stations on
        ' each cross section.
        xsLayer.EnsureBanklineCenterStationValues()
        Dim xsPts As DataTable = xsLayer.FeatureTable()
        Dim xsis As RASXSInterpolationSurface = Me.XSInterpolationSurface
        If Not xsisAlreadyValid Then xsis.EnsureInterpolationSurface()

        ' FeatureCount - 1 is the last reach index, so the loop visits every interpolation surface
        ' feature. With zero features it does not run.
        Dim numUsReaches As Integer = xsis.FeatureCount() - 1
        For ireach As Integer = 0 To numUsReaches
            ' The normalized TIN carries Z = 1 at the upstream XS down to 0 at the downstream XS and M from -2
            ' (left edge) through -1 and 1 (banks) to 2 (right edge).
            Dim reachTin As Tin = xsis.GetNormalizedMTIN(ireach)

            ' Reaches with no TIN, or whose TIN misses this raster, contribute nothing.
            If reachTin IsNot Nothing AndAlso raster.Overlaps(reachTin) Then
                Dim nodeIndexUS As Integer = xsis.GetUpstreamXSID(ireach)
                Dim nodeIndexDS As Integer = xsis.GetDownstreamXSID(ireach)
                Dim xsUs As Profile = xsLayer.GetProfile(nodeIndexUS)
                Dim xsDs As Profile = xsLayer.GetProfile(nodeIndexDS)
                ' Station computers turn a cell's normalized M into a station along each bounding
                ' cross section, so both profiles are queried at the same relative position across
                ' the channel.
                Dim staUs As Func(Of Single, Single) = xsLayer.GetStationComputer(nodeIndexUS)
                Dim staDs As Func(Of Single, Single) = xsLayer.GetStationComputer(nodeIndexDS)
                Dim pointA As PointM, pointB As PointM, pointC As PointM

                For iTri As Integer = 0 To reachTin.TriangleCount() - 1
                    reachTin.TrianglePointMs(iTri, pointA, pointB, pointC)
                    ' The callback receives the cell index, the interpolated Z as lhsM (the
                    ' upstream weight) and the interpolated M as valueAtM.
                    rasterizer.ComputeCellsZM(pointA, pointB, pointC,
                                                  Sub(cellIndex, lhsM, valueAtM)
                                                      If cellIndex < 0 OrElse cellIndex >= values.Length Then Exit Sub ' return nothing is out of the limits of our array

                                                      If Not includeOverbanks Then
                                                          ' M -1 and 1 are the banks of both cross sections.
                                                          If valueAtM < -1.0F OrElse valueAtM > 1.0F Then
                                                              ' skip because this cell falls in the left or right overbanks
                                                              Exit Sub
                                                          End If
                                                      End If

                                                      ' The M position is a station on each bounding cross section; the
                                                      ' profile elevations there are weighted by Z (upstream) and 1 - Z.
                                                      ' Where reaches overlap, the later reach overwrites.
                                                      values(cellIndex) = xsUs.Query(staUs(valueAtM)) * lhsM + xsDs.Query(staDs(valueAtM)) * (1 - lhsM)
                                                  End Sub)
                Next
            End If
        Next
    End Sub


#End Region

    ''' <summary>
    ''' Builds one outline of the whole model. Each 2D mesh perimeter, each storage area polygon and
    ''' the merged outline of each interpolation-surface TIN are combined by MergePolygons and
    ''' written as a single-feature shapefile named after the chosen file.
    ''' </summary>
    Public Sub mnuCreateModelRegionPolygon(ByVal sender As Object, ByVal e As EventArgs)

        Dim polyFN As String = GetExportFilename("Model Region Polygon Shapefile Name", "Shapefile (*.shp)|*.shp")
        If String.IsNullOrEmpty(polyFN) Then Exit Sub

        ' This tolerance is applied when each TIN is merged into an outline polygon.
        Dim tolerance As Double = FilterToleranceXY
        ' Refreshed first so that Tins() reflects the current cross sections.
        XSInterpolationSurface.EnsureInterpolationSurface()

        ' The capacity is sized from the three feature counts that feed the list.
        Dim polygons As New List(Of Polygon)(D2FlowArea.FeatureCount() + StorageArea.FeatureCount() + XSInterpolationSurface.FeatureCount())
        For Each mesh As MeshFV2D In D2FlowArea.Meshes()
            polygons.Add(mesh.Perimeter)
        Next
        For Each stor As Polygon In StorageArea.Polygons()
            polygons.Add(stor)
        Next
        For Each surfaceTin As Tin In XSInterpolationSurface.Tins()
            Dim poly As Polygon = GeoProcessing.MergeTin(surfaceTin, tolerance, 1000.0)
            ' A TIN that yields no outline is left out rather than passing Nothing to the merge.
            If poly IsNot Nothing Then
                polygons.Add(poly)
            End If
        Next
        Dim regionPolygon As Polygon = GeoProcessing.MergePolygons(polygons, 1000.0)
        Dim shapeName As String = Path.GetFileNameWithoutExtension(polyFN)
        Dim polylayer As New PolygonFeatureLayer(shapeName)
        polylayer.AddFeature(regionPolygon)
        Dim writeMessage As String = ""
        ' The layer gets its source filename and joins the map group only when the shapefile write
        ' reports success.
        If ShapefileStorage.WriteShapefile(polylayer, polyFN, writeMessage) Then
            polylayer.SourceFilename = polyFN
            SharedData.RasMapper.MapLayersGroup.Nodes.Add(polylayer)
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when a source hash can be computed and it does not match the hash stored
    ''' in the HDF file. An uncomputable hash means no recompute.
    ''' </summary>
    Private Function HashNeedToRecompute() As Boolean
        Dim computedSourceHash() As Byte = ComputeSourceDataHash()
        If computedSourceHash Is Nothing Then Return False
        Dim storedSourceHash() As Byte = ReadStoredHash()
        If Hash.HashEquals(computedSourceHash, storedSourceHash) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' No hash is produced for empty cross-section or river layers, or for a result file. Otherwise
    ''' river, bank line, edge line, cross-section and junction data are appended in that fixed
    ''' order. The same data therefore gives the same bytes, and reordering the appends would make
    ''' every stored hash mismatch.
    ''' </summary>
    Private Function ComputeSourceDataHash() As Byte()
        If XS.FeatureCount() = 0 Then Return Nothing
        If River.FeatureCount() = 0 Then Return Nothing

        If IsResultFile Then
            Return Nothing
        End If

        Dim junctionLayer As RASJunction = Me.Junctions
        Dim riverLayer As RASRiver = Me.River
        Dim xsLayer As RASXS = Me.XS
        Dim sourceHash As New Utility.Hash
        riverLayer.MD5HashAppend(sourceHash)
        BankLines.MD5HashAppend(sourceHash)
        EdgeLines.MD5HashAppend(sourceHash)
        xsLayer.MD5HashAppend(sourceHash)
        junctionLayer.MD5HashAppend(sourceHash)
        Return sourceHash.HashBytes
    End Function

    ''' <summary>
    ''' Reads the Source Data Hash attribute of the Cross Section Interpolation Surfaces group. A
    ''' missing file or missing attribute gives Nothing.
    ''' </summary>
    Private Function ReadStoredHash() As Byte()
        If Not File.Exists(Me.SourceFilename) Then Return Nothing
        Using raf As New H5Reader(Me.SourceFilename)

            Dim computedHash() As Byte = Nothing
            Dim xsis As RASXSInterpolationSurface = Me.XSInterpolationSurface
            If Not raf.TryReadAttribute(Of Byte)("Geometry/Cross Section Interpolation Surfaces", "Source Data Hash", computedHash) Then
                Return Nothing
            End If
            Return computedHash
        End Using
    End Function

    ''' <summary>
    ''' Runs each Ensure step in order, from bank lines, edge lines and the interpolation surface
    ''' through 2D property tables, boundary and initial conditions, and on to the structure checks.
    ''' It stops at the first step that returns False. Success writes the complete flag as true and
    ''' reports LAYER=COMPLETE, while any failure or exception writes it as false and returns False.
    ''' </summary>
    Public Function CompleteForComputations(Optional ByVal prog As ProgressReporter = Nothing) As Boolean
        Try
            ' Without a reporter, progress is written to the console as fractions.
            If prog Is Nothing Then prog = ProgressReporter.ConsoleWriteFraction()

            'ensure all the parts of the river geometry are valid:
            If Not Me.BankLines.EnsureBankLines() Then
                GeometryCompletionProblem(prog)
                Return False
            End If
            If Not Me.EdgeLines.EnsureEdgeLines() Then
                GeometryCompletionProblem(prog)
                Return False
            End If
            If Not Me.XSInterpolationSurface.EnsureInterpolationSurface() Then
                GeometryCompletionProblem(prog)
                Return False
            End If
            If Not Me.D2FlowArea.EnsurePropertyTables(False, True, False) Then
                GeometryCompletionProblem(prog)
                Return False
            End If
            If Not Me.BoundaryConditionLines.EnsureConnectivity(prog) Then
                GeometryCompletionProblem(prog)
                Return False
            End If
            If Not Me.InitialConditionPoints.EnsureInitialConditions() Then
                GeometryCompletionProblem(prog)
                Return False
            End If
            If Not Me.CulvertBarrels.EnsureConnectivity(prog) Then
                GeometryCompletionProblem(prog)
                Return False
            End If
            If Not Me.GateOpenings.EnsureConnectivity(prog) Then
                GeometryCompletionProblem(prog)
                Return False
            End If
            If Not Me.StructureTimeSeries.EnsureConnectivity() Then
                GeometryCompletionProblem(prog)
                Return False
            End If
            If Not Me.StructureRatingCurves.EnsureConnectivity() Then
                GeometryCompletionProblem(prog)
                Return False
            End If

            WriteMetaAttributes(True)
            prog.ReportMessage("LAYER=COMPLETE", MessageType.MetaData)
            prog.ReportProgress(100) ' why do we do a 100 here? So that the counters will display 100% when completed because the system only increments by 5% are less (don't we?)
            Return True
        Catch ex As Exception
            WriteMetaAttributes(False)
            prog.ReportError("Error completing geometry for computations:")
            prog.ReportError(ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Shared by every failed Ensure step, so each early exit leaves the same flag and progress
    ''' state.
    ''' </summary>
    Private Sub GeometryCompletionProblem(ByVal prog As ProgressReporter)
        WriteMetaAttributes(False)
        prog.ReportMessage("LAYER=Error", MessageType.MetaData)
        prog.ReportProgress(0) 'I put this in there because I don't think that progress can go backwards and without this line the progress counter never shows a value 
        'other than 100% when we exit early, since it hasn't gotten to the first 5% yet.
        prog.ReportProgress(-100) 'I put this in there to show that we're setting the progress back to the beginning and then leaving the progress to show 0% in the event of an error.  This
        'Might carry over as a problem when we step through more complex geometries in other modules in the future.
    End Sub

    ''' <summary>
    ''' Opens the geometry HDF file for writing. It stores the complete flag as a string, writes the
    ''' SRS, then stamps the last-write times of executables found near this assembly as attributes.
    ''' </summary>
    Private Sub WriteMetaAttributes(ByVal complete As Boolean)
        Using h5 As New H5Writer(Me.SourceFilename, True, False)
            h5.WriteAttribute(RASGeometry.sGeometry, RASGeometry.sGeometryCompleteAttribute, Utility.General.BooleanToString(complete))
            SharedData.HDFWriteSRS(h5)
            ' Failures while stamping file dates are swallowed, and the complete flag and SRS are
            ' already written by this point.
            Try
                Dim rasGeomVersionFile = Assembly.GetExecutingAssembly.Location
                Dim rasVersionDirectory = System.IO.Path.GetDirectoryName(rasGeomVersionFile)
                ' In a 64-bit process the executables are looked up one directory above the
                ' assembly's folder.
                If Environment.Is64BitProcess Then
                    ' one more level up
                    rasVersionDirectory = Directory.GetParent(rasVersionDirectory).FullName
                End If
                ' Each executable that exists gets an attribute named after its file with ' Date'
                ' appended, for example 'RasSteady64.exe Date'. Missing files are skipped.
                Dim updateExternalFileReference As Action(Of String) = Sub(externalFile As String)
                                                                           Dim externalFilename As String = System.IO.Path.Combine(rasVersionDirectory, externalFile)
                                                                           If System.IO.File.Exists(externalFilename) Then
                                                                               Dim finfo = New FileInfo(externalFilename)
                                                                               h5.WriteAttribute(sGeometry, System.IO.Path.GetFileName(externalFilename) & " Date", finfo.LastWriteTime.ToString())
                                                                           End If
                                                                       End Sub
                updateExternalFileReference("RasUnsteady64.exe")
                updateExternalFileReference("RasSteady64.exe")
                updateExternalFileReference("RasSediment64.exe")
                updateExternalFileReference("RasGeomPreprocess64.exe")
                updateExternalFileReference("RasUnsteadySediment64.exe") ' rasUnsteadySediment64 version will propogate to unsteady plan file as last run version, not unsteady64 or unsteady
                If File.Exists(rasGeomVersionFile) Then
                    Dim finf = New FileInfo(rasGeomVersionFile)
                    h5.WriteAttribute(RASGeometry.sGeometry, System.IO.Path.GetFileName(rasGeomVersionFile) & " Date", finf.LastWriteTime.ToString())
                End If
                Dim rasVersionFile As String = System.IO.Path.Combine(rasVersionDirectory, "Ras.exe")
                If File.Exists(rasVersionFile) Then
                    Dim finf = New FileInfo(rasVersionFile)
                    h5.WriteAttribute(RASGeometry.sGeometry, System.IO.Path.GetFileName(rasVersionFile) & " Date", finf.LastWriteTime.ToString())
                End If
            Catch ex As Exception

            End Try

        End Using
    End Sub

    ''' <summary>
    ''' Reads back the flag that WriteMetaAttributes stores. A missing file, a missing attribute or
    ''' any read error all count as not complete.
    ''' </summary>
    Public Shared Function GeometryFileComplete(ByVal hdfFilename As String) As Boolean
        If Not File.Exists(hdfFilename) Then Return False
        Try
            Dim geometryComplete As String = ""
            Using raf As New H5Reader(hdfFilename)
                If Not raf.ExistsAsAttribute(sGeometry, sGeometryCompleteAttribute) Then
                    Return False
                End If
                raf.ReadAttributeScalar(sGeometry, sGeometryCompleteAttribute, geometryComplete)
            End Using
            Return Utility.General.StringToBoolean(geometryComplete)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Sub AutoUpdateAll(update As Boolean)
        EditorSettings.SetUpdateAll(update)
    End Sub

    ''' <summary>
    ''' Rebuilds the error list from a freshly created river map. Each reach, junction, cross
    ''' section, bank line, flow path, storage area and river station that has errors gets one
    ''' collection tied to its layer and ID, and intersection errors are added as they come.
    ''' </summary>
    Public Sub ValidateGeometry(ByVal forceShowErrors As Boolean)
        Errors.ClearErrors()

        Dim map As RiverMap = CreateRiverMap(True)

        Dim sw As New Stopwatch()

        sw.Start()
        For Each mapRiver As RiverMap.River In map.Rivers
            For Each reach As RiverMap.Reach In mapRiver.Reaches
                If reach.Errors.Count > 0 Then
                    Errors.AddError(New GeometryErrorCollection(Me.River, reach.ID, reach.Errors))
                End If
            Next
        Next
        For Each jun As RiverMap.Junction In map.Junctions
            If jun.Errors.Count > 0 Then
                Errors.AddError(New GeometryErrorCollection(Me.Junctions, jun.ID, jun.Errors))
            End If
        Next
        For Each crossSection As RiverMap.CrossSection In map.CrossSections
            If crossSection.Errors.Count > 0 Then
                Errors.AddError(New GeometryErrorCollection(Me.XS, crossSection.ID, crossSection.Errors))
            End If
        Next
        For Each bbl As RiverMap.Bankline In map.Banklines
            If bbl.Errors.Count > 0 Then
                Errors.AddError(New GeometryErrorCollection(Me.BankLines, bbl.ID, bbl.Errors))
            End If
        Next
        For Each fp As RiverMap.FlowPathLine In map.FlowPathLines
            If fp.Errors.Count > 0 Then
                Errors.AddError(New GeometryErrorCollection(Me.FlowPathLines, fp.ID, fp.Errors))
            End If
        Next
        For Each sa As RiverMap.StorageArea In map.StorageAreas
            If sa.Errors.Count > 0 Then
                Errors.AddError(New GeometryErrorCollection(Me.StorageArea, sa.ID, sa.Errors))
            End If
        Next
        For Each rs As RiverMap.RiverStation In map.RiverStations
            If rs.Errors.Count > 0 Then
                Errors.AddError(New GeometryErrorCollection(Me.RiverStationing, rs.ID, rs.Errors))
            End If
        Next
        For Each interiorError As GeometryIntersectionErrorCollection In map.IntersectionErrors
            Errors.AddError(interiorError)
        Next
        ' forceShowErrors can only turn the error layer on, never off.
        If forceShowErrors AndAlso Not Errors.Checked Then
            Errors.Checked = True
        End If
        ' The error layer is redrawn and the map replotted even when no errors were found.
        Errors.DrawNode(Nothing)
        sw.Stop()

        SharedData.RASMapperReplot(Nothing)
    End Sub

#Region "Map Geometry"

    ''' <summary>
    ''' Holds a wait cursor on the mapper while CreateRiverMap runs. The cursor object is disposed
    ''' whether the build returns or throws.
    ''' </summary>
    Public Function CreateRiverMapWithWaitCursor(Optional loadSpatialIntersectionData As Boolean = True) As RiverMap
        Using cur As New WaitCursor(SharedData.RasMapper)
            Return CreateRiverMap(loadSpatialIntersectionData)
        End Using
    End Function

#End Region

End Class
