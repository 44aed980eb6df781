' Builds a 2D finite-volume mesh feature in one of two ways: by reading a stored mesh from an HDF5
' geometry group, or by generating one from a perimeter polygon and cell-center points. The HDF
' path reads its datasets in a fixed sequence (cells, then faces, then facepoints), each read from
' row-aligned parallel datasets. Failures there are reported through _statusMessage and
' _meshCompletionState rather than thrown. The generating path runs a chain of build and
' validation steps, and any step returning False ends construction before Complete is set. Shared
' fields hold settings and plot-option lists seen by every mesh instance, and the RMExport
' overloads push debug layers to the open map.
Imports System.Drawing
Imports RasMapperLib.Mesh
Imports H5Assist
Imports Utility.Progress

<System.Runtime.InteropServices.ComVisible(False)>
Partial Public Class MeshFV2D
    Inherits Feature

    ''' <summary>
    ''' Key and display-name strings; the plot-option names double as the identifiers of the
    ''' PlotOption objects created below.
    ''' </summary>
    Private Const sVersion As String = "Version"
    Public Const VERSION As String = "1.0"
    Private Const sDataDate As String = "Data Date"
    Private Const sDisableEdgeLines As String = "Disable Mesh Edges"
    Private Const sCellNumbers As String = "Mesh Cell Numbers"
    Private Const sFaceNumbers As String = "Mesh Face Numbers"
    Private Const sFaceMinimumElevation As String = "Mesh Face Minimum Elevation"
    Private Const sFacePointNumbers As String = "Mesh Face Point Numbers"
    Private Const sFaceMidpoints As String = "Mesh Face Midpoints"
    Private Const sRasterizeTin As String = "Rasterize Mesh as TIN"
    Private Const sGraphConnectivity As String = "Mesh Graph (Connectivity)"
    Private Const sCellCount As String = "Cell Count"
    Public Const sCellVolumeElevation As String = "Cells Volume Elevation"
    Public Const sFacesAreaElevation As String = "Faces Area Elevation"

    ''' <summary>
    ''' Gets all the plot options available for MeshFV2D
    ''' </summary>
    Public Overrides Function AvailablePlotOptions(debugMode As Boolean) As List(Of PlotOption)
        ' Delegates to the shared lookup, so the result depends only on debugMode and never on
        ' this instance's state.
        Return GetAvailablePlotOptions(debugMode)
    End Function

    ''' <summary>
    ''' Defaults of fraction of user units as 5%.  This is the fraction of 
    ''' max cell width in a perimeter used to determine valid vs unuseable.
    ''' </summary>
    Public Const DefaultMinFaceLengthRatio As Double = 0.05
    ''' <summary>
    ''' Shared by every mesh in the process; change it only through TrySetMinFaceLengthRatio or
    ''' ResetMinFaceLengthRatio so the range check is kept.
    ''' </summary>
    Public Shared ActualMinFaceLengthRatio As Double = DefaultMinFaceLengthRatio
    ''' <summary>
    ''' Accepts only the open interval (0, 1): 0.1 is stored and returns True, while 0, 1.0 or a
    ''' negative value return False and leave the current ratio untouched.
    ''' </summary>
    Public Shared Function TrySetMinFaceLengthRatio(v As Double) As Boolean
        If v > 0.0 AndAlso v < 1.0 Then
            MeshFV2D.ActualMinFaceLengthRatio = v
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Restores the shared ratio to the 0.05 default.
    ''' </summary>
    Public Shared Sub ResetMinFaceLengthRatio()
        MeshFV2D.ActualMinFaceLengthRatio = MeshFV2D.DefaultMinFaceLengthRatio
    End Sub

    Public Const DefaultValidatePolygonContainsCell As Boolean = False
    ''' <summary>
    ''' When True, the generating constructor runs ComputeCellStatistics_WithPgonCheck plus
    ''' ValidatePointInCell instead of plain ComputeCellStatistics.
    ''' </summary>
    Public Shared ActualValidatePolygonContainsCell As Boolean = False
    Public Shared USE_FACE_MIDSIDE_CACHING As Boolean = False
    Private Const EXTERNAL_FACE_SPLITTING As Boolean = True
    Public Const DefaultMannN As Single = 0.06F
    Public Const MinFaceLenSI As Double = 0.003
    Public Const MinFaceLenUS As Double = 0.01

    Private _perimeter As Polygon
    Private _cells As Cell()

    Private _statusMessage As String
    ''' <summary>
    ''' Starts empty and is replaced with a fresh empty list when generation hits an unexpected
    ''' exception.
    ''' </summary>
    Private _badIndexes As List(Of Integer) = New List(Of Integer)
    Private _meshCompletionState As MeshStatus

    Public FatalPerimeterError As Boolean = False

    Private _cellMaximumAreaIndex As Integer
    Private _cellMinimumAreaIndex As Integer
    Private _cellMaximumArea As Single
    Private _cellMinimumArea As Single
    Private _cellAverageArea As Single
    Private _cellsTotalArea As Double
    Private _cellMinimumElevationSet As Boolean = False
    Public SquareCells As BitArray
    ''' <summary>
    ''' ReadOnly, yet the generating constructor may still assign it; until then it holds the US
    ''' minimum face length.
    ''' </summary>
    Private ReadOnly _filterToleranceTIN As Double = MinFaceLenUS

    Public Const DefaultPixelRenderingCutoff As Integer = 5
    Public Shared PixelRenderingCutoff As Integer = DefaultPixelRenderingCutoff
    Public Const COLLAPSE_PERIMETER_FACES As Boolean = True
    Public Const MAX_ALLOWED_FACE_COUNT_PER_CELL As Integer = 8

    Private _virtCellCt As Integer = -1
    Private _faceNormal As Vector2D() = Nothing
    Private _extent As Extent = Nothing
    Public FaceInvLengths As Single()
    Private Const siGamma As Single = 9810.0F
    Private Const uscGamma As Single = 62.4F
    Private _faceMidside As FaceMidside() = Nothing
    Private _faceCentroidStation As Single()
    Private prevPts As List(Of PointM)
    Private prevPolys As List(Of Polygon)
    Private prevICSln As Single()
    Private prevApprFactor As Single = -1.0F
    Private prevIterCt As Integer = -1

    ''' <summary>
    ''' The third constructor argument differs between these options; the shared constructor later
    ''' keeps only those whose IsDebugOption is False for the non-debug list.
    ''' </summary>
    Private Shared ReadOnly _poDisableMeshEdges As PlotOption = New PlotOption(sDisableEdgeLines, "", False)
    Private Shared ReadOnly _poCellNumbers As PlotOption = New PlotOption(sCellNumbers, "", False)
    Private Shared ReadOnly _poFaceNumbers As PlotOption = New PlotOption(sFaceNumbers, "", False)
    Private Shared ReadOnly _poFaceMinElev As PlotOption = New PlotOption(sFaceMinimumElevation, "", False)
    Private Shared ReadOnly _poFacePointNumbers As PlotOption = New PlotOption(sFacePointNumbers, "", False)
    Private Shared ReadOnly _poRasterizeTIN As PlotOption = New PlotOption(sRasterizeTin, "", True)
    Private Shared ReadOnly _poGraphConnectivity As PlotOption = New PlotOption(sGraphConnectivity, "", True)
    Private Shared ReadOnly _poFaceMidpoints As PlotOption = New PlotOption(sFaceMidpoints, "", True)

    Private Shared ReadOnly _debugPlotOptions As New List(Of PlotOption)
    Private Shared ReadOnly _plotOptions As New List(Of PlotOption)

    ''' <summary>
    ''' Runs once before first use of the class: fills the debug list with all eight options in
    ''' display order, then copies the non-debug subset in the same order.
    ''' </summary>
    Shared Sub New()
        _debugPlotOptions.Add(_poDisableMeshEdges)
        _debugPlotOptions.Add(_poCellNumbers)
        _debugPlotOptions.Add(_poFaceNumbers)
        _debugPlotOptions.Add(_poFaceMinElev)
        _debugPlotOptions.Add(_poFacePointNumbers)
        _debugPlotOptions.Add(_poFaceMidpoints)
        _debugPlotOptions.Add(_poRasterizeTIN)
        _debugPlotOptions.Add(_poGraphConnectivity)

        _plotOptions.AddRange((From po In _debugPlotOptions Where Not po.IsDebugOption))
    End Sub

    ''' <summary>
    ''' Returns the shared list objects themselves, so a caller that edits the returned list changes
    ''' it for every mesh.
    ''' </summary>
    Public Shared Function GetAvailablePlotOptions(debugMode As Boolean) As List(Of PlotOption)
        If debugMode Then
            Return _debugPlotOptions
        Else
            Return _plotOptions
        End If
    End Function

    ''' <summary>
    ''' The Double constants narrow to Single on return; SI units give 0.003, any other unit setting
    ''' gives 0.01.
    ''' </summary>
    Private Function MinAllowedFaceLength() As Single
        ' MinFaceLenSI and MinFaceLenUS, as Single.
        If SharedData.Units = SharedData.EnumUnits.SIUnits Then
            Return MinFaceLenSI
        Else
            Return MinFaceLenUS
        End If
    End Function

    ''' <summary>
    ''' Uses the private parameterless constructor, giving an empty mesh whose status reads "Mesh
    ''' not created" with UnknownError.
    ''' </summary>
    Public Shared Function NullMesh() As MeshFV2D
        Return New MeshFV2D()
    End Function

    Private Sub New()
        ' ReDim to -1 gives a zero-length array rather than Nothing, so Count and loops over cells
        ' see zero items.
        ReDim _cells(-1)
        Faces = New List(Of Face)
        FacePoints = New List(Of FacePoint)
        _perimeter = Polygon.NullPolygon()
        _extent = Extent.NullExtent()

        _meshCompletionState = MeshStatus.UnknownError
        _statusMessage = "Mesh not created"
    End Sub

    ''' <summary>
    ''' Overload which handles specifying which mesh to return. 
    ''' </summary>
    ''' <param name="filename">HDF file name which contains the jumbled geometry</param>
    ''' <param name="meshname">the esri-safe mesh name which identifies the mesh group in a geom file</param>
    Public Sub New(filename As String, meshname As String, Optional reporter As ProgressReporter = Nothing)
        ' The Using block disposes the reader once construction ends; unlike the H5Reader
        ' overload, this one does not place the mesh in SharedData's cache.
        Using hr As New H5Reader(filename)
            ConstructFromHDF5(hr, meshname, reporter)
        End Using
    End Sub

    Public Sub New(hr As H5Reader, meshname As String, Optional reporter As ProgressReporter = Nothing)
        ConstructFromHDF5(hr, meshname, reporter)
        ' ConstructFromHDF5 reports failures through status fields instead of exceptions, so the
        ' mesh is cached whatever completion state it ended with.
        SharedData.SetCachedMesh(hr.Filename, meshname, Me)
    End Sub

    ''' <summary>
    ''' Reads datasets strictly in this order because several later steps index into earlier arrays:
    ''' face cell indexes point into _cells, and face point indexes point into FacePoints.
    ''' </summary>
    Private Sub ConstructFromHDF5(hr As H5Reader, meshname As String, Optional reporter As ProgressReporter = Nothing)

        ' Substituting ProgressReporter.None lets every ReportProgress call below run without a
        ' null check.
        If reporter Is Nothing Then reporter = ProgressReporter.None
        Dim sw = Stopwatch.StartNew()
        Dim meshGroupName = MakeMeshGroupName(meshname)
        If Not hr.ExistsAsGroup(meshGroupName) Then
            Me._statusMessage = "Mesh error for " & meshname.InSingleQuotes & " in " & hr.Filename.InSingleQuotes & ". Edit and recompute this mesh."
            Me._meshCompletionState = MeshStatus.UnknownError
            Return
        End If

        Try
            Dim attributeNames As List(Of String) = hr.GetAttributeNames(meshGroupName)
            ' Attributes
            Dim extents As Double() = {0} ' X Min, Y Min, X Max, Y Max    
            If attributeNames.Contains("Extents") Then
                hr.ReadAttribute(Of Double)(meshGroupName, "Extents", extents)
                Me._extent = New Extent(extents)
            Else
                Me._extent = Nothing
            End If

            ' Missing statistics attributes fall back to -1 for the index and 0 for the sizes
            ' rather than failing the read.
            If attributeNames.Contains("Cell Maximum Index") Then hr.ReadAttributeScalar(Of Integer)(meshGroupName, "Cell Maximum Index", _cellMaximumAreaIndex) Else _cellMaximumAreaIndex = -1
            If attributeNames.Contains("Cell Maximum Size") Then hr.ReadAttributeScalar(Of Single)(meshGroupName, "Cell Maximum Size", _cellMaximumArea) Else _cellMaximumArea = 0
            If attributeNames.Contains("Cell Minimum Size") Then hr.ReadAttributeScalar(Of Single)(meshGroupName, "Cell Minimum Size", _cellMinimumArea) Else _cellMinimumArea = 0
            If attributeNames.Contains("Cell Average Size") Then hr.ReadAttributeScalar(Of Single)(meshGroupName, "Cell Average Size", _cellAverageArea) Else _cellAverageArea = 0

            ' Perimeter Polygon
            If hr.ExistsAsDataset(meshGroupName & "/Perimeter") Then
                ' Each row is one x,y vertex; if the dataset is absent, _perimeter is left
                ' unassigned by this method.
                Using hbr As New HDFBufferedReader(Of Double)(hr, meshGroupName & "/Perimeter")
                    Dim pgon As New PointMs
                    pgon.Capacity = hbr.Rows
                    Dim x As Double, y As Double
                    For i As Integer = 0 To hbr.Rows - 1
                        hbr.ReadRow(x, y)
                        pgon.Add(x, y)
                    Next
                    Me._perimeter = New Polygon(pgon)
                End Using
            End If
            If Not hr.ExistsAsDataset(meshGroupName & "/Cells Center Coordinate") Then
                Me._statusMessage = "Mesh error for " & meshname.InSingleQuotes & " in " & hr.Filename.InSingleQuotes & ". Edit and recompute this mesh."
                Me._meshCompletionState = MeshStatus.UnknownError
                Return
            End If
            ' Cells
            Using hbr As New HDFBufferedReader(Of Double)(hr, meshGroupName & "/Cells Center Coordinate")
                ' One cell per row, so a cell's index equals its row in the center-coordinate
                ' dataset.
                ReDim _cells(hbr.Rows - 1)
                Dim x As Double, y As Double
                For cellIdx As Integer = 0 To hbr.Rows - 1
                    hbr.ReadRow(x, y)
                    _cells(cellIdx) = New Cell(x, y)
                Next
            End Using

            reporter.ReportProgress(5)
            ' Cell Faces
            Using hrInfo As New HDFBufferedReader(Of Integer)(hr, meshGroupName & "/Cells Face and Orientation Info"),
                     hrValue As New HDFBufferedReader(Of Integer)(hr, meshGroupName & "/Cells Face and Orientation Values")

                ' Each Info row gives a start and count per cell, but the start is ignored and
                ' Values rows are read sequentially, so Values must be stored in cell order. For
                ' example, counts 4 then 3 give cell 0 value rows 0–3 and cell 1 rows 4–6.
                ' Orientation is read and discarded.
                Dim fIndex As Integer, fCount As Integer, f As Integer, fOri As Integer
                For cellIdx As Integer = 0 To _cells.Count - 1
                    Dim meshCell = _cells(cellIdx)
                    hrInfo.ReadRow(fIndex, fCount)
                    Dim faceIdxList(fCount - 1) As Integer
                    meshCell.Faces = faceIdxList
                    For fn As Integer = 0 To fCount - 1
                        hrValue.ReadRow(f, fOri)
                        ' assume that the faces are already sorted properly, in fact the entire point of this is to skip this step previously done in memory
                        faceIdxList(fn) = f
                    Next
                    ' Storing the local copy back keeps the Faces assignment even where Cell has
                    ' value semantics; the index array filled above is the same array object that
                    ' was assigned.
                    _cells(cellIdx) = meshCell
                Next
            End Using
            reporter.ReportProgress(30)
            ' check to see if min list exists....if so use it, if not ignore
            If hr.ExistsAsDataset(CellMinimumDatset(meshGroupName)) Then
                Using hrValue As New HDFBufferedReader(Of Single)(hr, CellMinimumDatset(meshGroupName))
                    For i As Integer = 0 To _cells.Count - 1
                        Dim c = _cells(i)
                        If c.Faces.Count > 1 Then
                            hrValue.ReadRow(c.MinimumElevation)
                            _cells(i) = c
                        End If
                    Next
                End Using
                _cellMinimumElevationSet = True
            End If

            ' Faces pt 1
            Using hrPtIdxs As New HDFBufferedReader(Of Integer)(hr, meshGroupName & "/Faces FacePoint Indexes"),
                         hrCellIdxs As New HDFBufferedReader(Of Integer)(hr, meshGroupName & "/Faces Cell Indexes")
                Dim meshFace As Face
                Me.Faces.Capacity = hrPtIdxs.Rows
                For i As Integer = 0 To hrPtIdxs.Rows - 1
                    meshFace = New Face()
                    hrPtIdxs.ReadRow(meshFace.fpA, meshFace.fpB)
                    hrCellIdxs.ReadRow(meshFace.cellA, meshFace.cellB)
                    Me.Faces.Add(meshFace)
                Next
            End Using
            reporter.ReportProgress(55)

            Using hrPerimInfo As New HDFBufferedReader(Of Integer)(hr, meshGroupName & "/Faces Perimeter Info"),
                         hrPerimVal As New HDFBufferedReader(Of Double)(hr, meshGroupName & "/Faces Perimeter Values")
                Dim meshFace As Face
                Dim fPerimIdx As Integer, fPerimCt As Integer
                Dim pX As Double, pY As Double
                For i As Integer = 0 To Me.Faces.Count - 1
                    meshFace = Me.Faces(i)
                    ' Info gives the number of intermediate perimeter points for each face; values
                    ' are read sequentially, and faces with a zero count leave InternalPoints
                    ' unassigned.
                    hrPerimInfo.ReadRow(fPerimIdx, fPerimCt)
                    If (fPerimCt > 0) Then
                        Dim pm = New PointMs
                        For pv As Integer = 0 To fPerimCt - 1
                            hrPerimVal.ReadRow(pX, pY)
                            pm.Add(pX, pY)
                        Next
                        meshFace.InternalPoints = pm
                    End If
                Next
            End Using
            reporter.ReportProgress(63)

            ' face min elevations
            ' this is for faces that are added. if not existing, then still create the list but leave as default values
            If hr.ExistsAsDataset(meshGroupName & "/Faces Minimum Elevation") Then
                Using hrValue As New HDFBufferedReader(Of Single)(hr, meshGroupName & "/Faces Minimum Elevation")
                    If hrValue.Rows = Faces.Count Then
                        For i As Integer = 0 To Faces.Count - 1
                            hrValue.ReadRow(Faces(i).MinimumElevation)
                        Next
                    End If
                End Using
            End If

            ' FacePoints - Point [x,y]
            Using hrValue As New HDFBufferedReader(Of Double)(hr, meshGroupName & "/FacePoints Coordinate")
                ' Facepoint index equals row index, which is what the fpA/fpB values read earlier
                ' refer to.
                FacePoints.Capacity = hrValue.Rows
                Dim x As Double, y As Double
                Dim fp As FacePoint
                For i As Integer = 0 To hrValue.Rows - 1
                    hrValue.ReadRow(x, y)
                    fp = New FacePoint(New PointM(x, y))
                    Me.FacePoints.Add(fp)
                Next
            End Using
            reporter.ReportProgress(80)

            ' FacePoints - Face Info
            Using hrInfo As New HDFBufferedReader(Of Integer)(hr, meshGroupName & "/FacePoints Face and Orientation Info"),
                  hrValue As New HDFBufferedReader(Of Integer)(hr, meshGroupName & "/FacePoints Face and Orientation Values")

                ' Same start/count pattern as the cell faces: the start is ignored, orientation is
                ' discarded, and a zero count yields an empty index array.
                Dim fIndex As Integer, fCount As Integer, f As Integer, fOri As Integer
                For i As Integer = 0 To FacePoints.Count - 1
                    Dim fp = Me.FacePoints(i)
                    hrInfo.ReadRow(fIndex, fCount)
                    Dim faceIdxList(fCount - 1) As Integer
                    fp.Faces = faceIdxList
                    If fCount > 0 Then
                        For fn As Integer = 0 To fCount - 1
                            hrValue.ReadRow(f, fOri)
                            fp.Faces(fn) = f
                        Next
                    End If
                    FacePoints(i) = fp
                Next
            End Using
            ' The reported milestones (5, 30, 55, 63, 80, 100) mark which dataset group has
            ' finished.
            reporter.ReportProgress(100)
            sw.Stop()
            ' Milliseconds divided by 1000, for example 1530 ms becomes "1.53 seconds".
            Me._statusMessage = "Success: Existing mesh read from hdf file in " & (sw.ElapsedMilliseconds / 1000).ToString & " seconds."
            Me._meshCompletionState = MeshStatus.Complete
        Catch ex As Exception
            Me._statusMessage = "Unknown error reading mesh from '" & hr.Filename & "'. Recompute this geometry."
            Me._meshCompletionState = MeshStatus.UnknownError
        End Try


    End Sub

    ''' <summary>
    ''' Each validation or build step returns False on failure, and the constructor then returns
    ''' early, so Complete is set only when every step succeeds.
    ''' </summary>
    Public Sub New(perimeter As Polygon, cellCenters As IPoints, Optional breakline As Polyline = Nothing, Optional reporter As ProgressReporter = Nothing)
        If reporter Is Nothing Then reporter = ProgressReporter.None
        Dim sw = Stopwatch.StartNew()
        Try
            reporter.ReportMessage("Validating input data...", MessageType.Status)
            ' The counter-clockwise copy replaces the caller's polygon, and every later step works
            ' from this normalized perimeter.
            _perimeter = GetCCWPerimeter(perimeter)
            If Not ValidateInput(_perimeter, cellCenters) Then Return
            _extent = _perimeter.GetExtent()
            ' Allowed despite ReadOnly because assignment happens inside a constructor.
            _filterToleranceTIN = GetFilterTolerance(_perimeter)
            Dim perimTin As DevelopmentTin = GetPerimeterTin(_perimeter)
            If Not ValidatePointsInsidePerim(cellCenters, perimTin) Then Return
            reporter.ReportProgress(2)

            ' The perimeter is buffered inward by a tenth of the filter tolerance, for example
            ' -0.01 when the tolerance is 0.1. If buffering yields Nothing, the outer perimeter
            ' TIN is reused as the inner one.
            Dim bufferedPerim As Polygon = GeoProcessing.BufferPolygon(_perimeter, -1.0 * (_filterToleranceTIN / 10.0), 1000.0)
            Dim innerPerimTin As DevelopmentTin = Nothing
            If bufferedPerim IsNot Nothing Then
                innerPerimTin = GetPerimeterTin(bufferedPerim)
            Else
                innerPerimTin = perimTin
            End If

            reporter.ReportMessage("Creating the Mesh TIN...", MessageType.Status)
            Dim meshTin As DevelopmentTin = Nothing
            Dim progressAction As Action(Of Integer) = Sub(pct) reporter.ReportProgress(pct)
            If Not GetValidateMeshTIN(cellCenters, meshTin, _extent, progressAction) Then Return
            reporter.ReportProgress(62)

            ' The TIN carries DelaunayTINFactory.SUPER_POINT_COUNT extra points beyond the cell
            ' centers, so the cell array is sized to the TIN point count minus that constant.
            ReDim _cells(meshTin.Points.Count - 1 - DelaunayTINFactory.SUPER_POINT_COUNT)
            ' Initial capacity is the largest power of two not above the cell count: 1000 cells
            ' give log2 ≈ 9.97, floor 9, capacity 512.
            FacePoints = New List(Of FacePoint)(CInt(Math.Pow(2, Math.Floor(Math.Log(_cells.Count, 2)))))

            reporter.ReportMessage("Setting Cell/Face connectivity...", MessageType.Status)
            ' The same perimeter spatial index is shared by SetCellsAndFaces and SetFacepoints.
            Dim perimIndex As DistinctSpatialIndex = ComputePerimeterSpatialIndex()
            SetCellsAndFaces(meshTin, perimTin, innerPerimTin, perimIndex, progressAction)
            reporter.ReportProgress(89)
            ' Dropping the TIN reference lets it be collected once connectivity has been copied
            ' into cells and faces.
            meshTin = Nothing

            reporter.ReportMessage("Generating Facepoints...", MessageType.Status)
            If Not SetFacepoints(perimIndex, perimTin) Then Return
            reporter.ReportProgress(95)
            perimTin = Nothing
            InternalFacepointInsertions()

            reporter.ReportMessage("Validating Mesh connectivity...", MessageType.Status)
            If Not ValidateDCSubgraphs() Then Return

            reporter.ReportMessage("Applying Breaklines...", MessageType.Status)
            If Not ApplyBreaklinesOld(breakline) Then Return
            reporter.ReportProgress(98)

            ' keepCollapsing is handed to GetAllCollapsibleFaces; the loop ends when it comes back
            ' False, when no faces are returned, or after 8 passes. A failed collapse ends
            ' construction.
            Dim keepCollapsing As Boolean = True
            Dim iter As Integer = 0
            Do While keepCollapsing AndAlso iter < 8
                Dim collapsibleFaces As List(Of Integer) = GetAllCollapsibleFaces(keepCollapsing, 1.0F)
                If collapsibleFaces.Count = 0 Then Exit Do
                If Not CollapseFaces(collapsibleFaces) Then Return
                iter += 1
            Loop

            reporter.ReportMessage("Computing Cell statistics...", MessageType.Status)
            ' The shared switch chooses between statistics with a containment check and the plain
            ' statistics pass.
            If ActualValidatePolygonContainsCell Then
                Dim badCells As List(Of Integer) = ComputeCellStatistics_WithPgonCheck()
                If Not ValidatePointInCell(badCells) Then Return
            Else
                ComputeCellStatistics()
            End If
            reporter.ReportProgress(100)

            reporter.ReportMessage("Validating Facepoints and Cells...", MessageType.Status)
            If Not ValidateAreaCheck() Then Return
            ' Virtual cells are added after the area check and before the facepoint, face-length
            ' and faces-per-cell checks, so those checks see them.
            AddVirtualCells()
            If Not ValidateAllFacepointsSet() Then Return
            If Not ValidateMinFaceLength() Then Return
            If Not ValidateNumFacesPerCell() Then Return
        Catch ex As Exception
            _badIndexes = New List(Of Integer)
            _meshCompletionState = MeshStatus.UnknownError
            _statusMessage = "Unknown Error: " & ex.Message
            Return
        End Try
        sw.Stop()
        _meshCompletionState = MeshStatus.Complete
        _statusMessage = "Success: Created in " & Utility.Form.ElapsedTimeToString(sw)
    End Sub

    ''' <summary>
    ''' The tolerance is the smaller of a unit cap (0.03 SI, 0.1 otherwise) and 0.0001 × the
    ''' extent's DeltaXY. For example, a US extent with DeltaXY 500 gives 0.05, while DeltaXY 5000
    ''' gives 0.5, capped to 0.1. NaN or zero uses the cap.
    ''' </summary>
    Private Shared Function GetFilterTolerance(perim As Polygon) As Double
        Dim maxTolerance As Double
        If SharedData.Units = SharedData.EnumUnits.SIUnits Then
            maxTolerance = 0.03
        Else
            maxTolerance = 0.1
        End If
        Dim deltaXY As Double = perim.ComputeExtent().DeltaXY
        If Double.IsNaN(deltaXY) OrElse deltaXY = 0 Then
            Return maxTolerance
        Else
            Return Math.Min(maxTolerance, deltaXY * 0.0001)
        End If
    End Function

    ''' <summary>
    ''' Exports the TIN's triangles as a polygon layer named after layerName.
    ''' </summary>
    Private Sub RMExport(layerName As String, tin As DevelopmentTin)
        RMExport(layerName, tin.DebugExportTrisAsPolygonLayer(layerName))
    End Sub

    ''' <summary>
    ''' Debug output: a copy of the layer is added to the open map in debug mode.
    ''' </summary>
    Private Sub RMExport(layerName As String, layer As FeatureLayer)
        ' The null-conditional call does nothing when no RasMapper instance is set.
        SharedData.RasMapper?.DebugExport(layer)
    End Sub

    ''' <summary>
    ''' The layer type is chosen from T, and any T other than Polygon, Polyline or Points returns
    ''' without exporting. The color defaults to black, and alpha applies only to the fill brush:
    ''' 128 gives a half-transparent fill with an opaque outline.
    ''' </summary>
    Private Sub RMExport(Of T As Feature)(layerName As String, fts As List(Of T), Optional clr As Color? = Nothing, Optional size As Integer = 1, Optional alpha As Byte = 255)
        If Not clr.HasValue Then clr = Color.Black
        Dim layer As FeatureLayer = Nothing
        If GetType(T) Is GetType(Polygon) Then
            layer = New PolygonFeatureLayer(layerName)
        ElseIf GetType(T) Is GetType(Polyline) Then
            layer = New PolylineFeatureLayer(layerName)
        ElseIf GetType(T) Is GetType(Points) Then
            layer = New MultiPointFeatureLayer(layerName)
        Else
            Return
        End If
        For Each ft As T In fts
            layer.AddFeature(ft)
        Next
        layer.Symbology = New Symbology(New Pen(clr.Value, size), New SolidBrush(Color.FromArgb(alpha, clr.Value)), PointSymbol.DefaultCircle)
        RMExport(layerName, layer)
    End Sub
End Class
