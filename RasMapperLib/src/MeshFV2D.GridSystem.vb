' Builds a 2D finite-volume mesh (cells, faces and facepoints) from a perimeter polygon and a set
' of cell center points, and offers checks, hashing, HDF reading and square-cell caching for the
' finished mesh. The constructor runs a fixed chain of steps. It validates the input, makes the
' perimeter counter-clockwise and builds a perimeter TIN. It then triangulates the cell centers,
' builds connectivity and facepoints, applies breaklines, computes statistics and validates. Each
' step runs only if the previous one succeeded. GetValidateMeshTIN_NEW builds a fully enforced
' TIN, gives each triangle to an owning cell point (TrianglePass) and then repeatedly floods
' unowned "neutral" triangles into neighbouring cells (NeutralizeRecursive, NeutralizeTriangles,
' Floodfill), exporting each stage with RMExport.
Imports System.Drawing
Imports RasMapperLib.Mesh
Imports RasMapperLib.Utility
Imports RasMapperLib.Utility.Math

Imports TIN = RasMapperLib.DevelopmentTin
Imports Tri = RasMapperLib.TinHelpers.DevelopmentTriangle

Partial Public Class MeshFV2D
    Inherits Feature

    ''' <summary>
    ''' FacePoints of the mesh.
    ''' </summary>
    Public FacePoints As List(Of RasMapperLib.Mesh.FacePoint) = New List(Of RasMapperLib.Mesh.FacePoint)()
    ''' <summary>
    ''' Faces of the mesh.
    ''' </summary>
    Public Faces As List(Of RasMapperLib.Mesh.Face) = New List(Of RasMapperLib.Mesh.Face)()

    ''' <summary>
    ''' The nested Ifs mean any failed validation stops construction and leaves the completion state
    ''' unchanged. Progress is remapped per stage: TIN building reports 2–62 and connectivity 62–89.
    ''' For example, pctCmp 50 during TIN building gives 2 + 50*60/100 = 32.
    ''' </summary>
    Public Sub New(newVersionFlag As Boolean, perimeter As Polygon, cellCenters As IPoints, filterToleranceTIN As Double, Optional breakline As Polyline = Nothing, Optional ReportProgress As Action(Of Integer) = Nothing, Optional ReportMessage As Action(Of String) = Nothing)
        ' Missing callbacks are replaced with no-op lambdas, so every later ReportProgress and
        ' ReportMessage call can run without a Nothing check.
        If ReportProgress Is Nothing Then
            ReportProgress = Sub(s)
                             End Sub
        End If
        If ReportMessage Is Nothing Then
            ReportMessage = Sub(s)
                            End Sub
        End If

        Dim watch = Stopwatch.StartNew()

        ReportMessage("Validating input data...")
        If ValidateInput(perimeter, cellCenters) Then

            ' The CCW perimeter is stored before its extent is taken, so _Extent and every later
            ' use of _perimeter refer to the reoriented polygon. The caller's perimeter is still
            ' passed to GetValidateMeshTIN_NEW.
            _perimeter = GetCCWPerimeter(perimeter)
            Me._Extent = _perimeter.GetExtent()
            _filterToleranceTIN = filterToleranceTIN

            Dim perimeterTin = GetPerimeterTin(_perimeter)

            If ValidatePointsInsidePerim(cellCenters, perimeterTin) Then

                ReportProgress(2)
                ReportMessage("Creating the Mesh TIN...")

                Dim meshTin As DevelopmentTin = Nothing
                Dim senderProgress As Action(Of Integer) = Sub(pctCmp) ReportProgress(2 + pctCmp * 60 / 100)
                ' GetValidateMeshTIN_NEW fills meshTin by reference first. GetValidateMeshTIN then
                ' assigns meshTin again from a TIN of the cell centers alone, and the cells and
                ' faces below are built from that second TIN. Both calls report through the same
                ' 2–62 progress mapping.
                GetValidateMeshTIN_NEW(cellCenters, breakline, perimeter, meshTin, Me._Extent, senderProgress)
                If GetValidateMeshTIN(cellCenters, meshTin, Me._Extent, senderProgress) Then

                    ReportProgress(62)

                    ' The upper bound is Points.Count - 1 - SUPER_POINT_COUNT, so the array holds
                    ' one cell per TIN point apart from the super points. A TIN with N +
                    ' SUPER_POINT_COUNT points gives N cells.
                    Me._cells = New Mesh.Cell(meshTin.Points.Count - 1 - DelaunayTINFactory.SUPER_POINT_COUNT) {}

                    ' The capacity is the largest power of two not above the cell count. For 1000
                    ' cells, Log2 is about 9.97, the floor is 9, and the capacity is 512. For zero
                    ' cells, Log gives -Infinity and 2^-Infinity is 0, so the capacity is 0.
                    Me.FacePoints = New List(Of RasMapperLib.Mesh.FacePoint)(CInt(2 ^ (System.Math.Floor(System.Math.Log(Me._cells.Count(), 2)))))

                    ReportMessage("Setting Cell/Face connectivity...")
                    senderProgress = Sub(pctCmp) ReportProgress(62 + pctCmp * 27 / 100)
                    ' One perimeter spatial index is built here and shared by SetCellsAndFaces and
                    ' SetFacepoints.
                    Dim perimSpatialIndex = ComputePerimeterSpatialIndex()
                    SetCellsAndFaces(meshTin, perimeterTin, Nothing, perimSpatialIndex, senderProgress)

                    ReportProgress(89)

                    ' The reference to the TIN is dropped once connectivity is built; nothing
                    ' after this line reads meshTin.
                    meshTin = Nothing

                    ReportMessage("Generating Facepoints...")
                    If SetFacepoints(perimSpatialIndex, perimeterTin) Then

                        ' perimeterTin is released only after SetFacepoints, its last user, has
                        ' succeeded.
                        perimeterTin = Nothing

                        ReportProgress(95)
                        InternalFacepointInsertions()

                        ReportMessage("Validating Mesh connectivity...")
                        If ValidateDCSubgraphs() Then

                            ReportMessage("Applying Breaklines...")
                            If ApplyBreaklinesOld(breakline) Then

                                ReportProgress(98)

                                ReportMessage("Computing Cell statistics...")
                                ComputeCellStatistics()
                                ReportProgress(100)

                                ReportMessage("Validating Facepoints and Cells...")
                                If ValidateAreaCheck() Then

                                    ' Virtual cells are added after the area check but before the
                                    ' facepoint, face-length and faces-per-cell checks, so those
                                    ' three checks see the mesh with virtual cells included.
                                    AddVirtualCells()

                                    If ValidateAllFacepointsSet() Then
                                        If ValidateMinFaceLength() Then
                                            If ValidateNumFacesPerCell() Then

                                                watch.Stop()

                                                ' This is the only place where the completion state
                                                ' becomes Complete, so IsComplete is true only after
                                                ' every validation above has passed.
                                                _meshCompletionState = Mesh.MeshStatus.Complete

                                                _statusMessage = "Success: Created in " + Form.ElapsedTimeToString(watch)

                                            End If
                                        End If

                                    End If

                                End If

                            End If

                        End If

                    End If  '  not set facepoints

                End If 'validate cell points inside meshTIN

            End If ' validate points inside perim

        End If ' Input data was OK

    End Sub

    Public Function IsComplete() As Boolean
        Return MeshCompletionState = Mesh.MeshStatus.Complete
    End Function

    ''' <summary>
    ''' Checks two-way consistency of the connectivity. Every face listed by a cell must name that
    ''' cell as cellA or cellB. Every face must appear in the face list of each non -1 cell side and
    ''' of both facepoints. No facepoint may list the same face twice. The first mismatch returns
    ''' False.
    ''' </summary>
    Public Function SanityCheck() As Boolean
        For cellIdx As Integer = 0 To _cells.Count - 1
            Dim curCell As Mesh.Cell = _cells(cellIdx)
            For Each cellFace As Integer In curCell.Faces
                Dim curFace As Mesh.Face = Faces(cellFace)
                If curFace.cellA <> cellIdx AndAlso curFace.cellB <> cellIdx Then
                    Return False
                End If
            Next
        Next

        For faceIdx As Integer = 0 To Faces.Count - 1
            Dim curFace As Mesh.Face = Faces(faceIdx)

            ' A cellA or cellB value of -1 means no cell lies on that side, so there is no
            ' back-reference to check.
            If curFace.cellA <> -1 Then
                Dim cellA As Mesh.Cell = _cells(curFace.cellA)
                Dim foundInCellA As Boolean = False
                For Each cellFace As Integer In cellA.Faces
                    If cellFace = faceIdx Then
                        foundInCellA = True
                    End If
                Next
                If Not foundInCellA Then
                    Return False
                End If
            End If

            If curFace.cellB <> -1 Then
                Dim cellB As Mesh.Cell = _cells(curFace.cellB)
                Dim foundInCellB As Boolean = False
                For Each cellFace As Integer In cellB.Faces
                    If cellFace = faceIdx Then
                        foundInCellB = True
                    End If
                Next
                If Not foundInCellB Then
                    Return False
                End If
            End If

            ' Unlike the cell sides, fpA and fpB are used directly as indices, with no -1 case.
            Dim fpA As Mesh.FacePoint = FacePoints(curFace.fpA)
            Dim fpB As Mesh.FacePoint = FacePoints(curFace.fpB)

            Dim foundInFpA As Boolean = False
            For Each fpFace As Integer In fpA.Faces
                If fpFace = faceIdx Then
                    foundInFpA = True
                End If
            Next
            If Not foundInFpA Then
                Return False
            End If

            Dim foundInFpB As Boolean = False
            For Each fpFace As Integer In fpB.Faces
                If fpFace = faceIdx Then
                    foundInFpB = True
                End If
            Next
            If Not foundInFpB Then
                Return False
            End If
        Next

        For fpIdx As Integer = 0 To FacePoints.Count - 1
            Dim fp As Mesh.FacePoint = FacePoints(fpIdx)
            ' If Distinct shrinks the list, some face index occurs more than once in this
            ' facepoint's list. For example, faces {3, 7, 3} has Count 3 but Distinct Count 2.
            If fp.Faces.Count <> fp.Faces.Distinct().Count() Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Hands the cell array and the facepoint and face lists to the MeshMath renderer in this
    ''' order.
    ''' </summary>
    Public Sub LoadTo(meshMath As Render.MeshMath)
        meshMath.SetCells(_cells)
        meshMath.SetFacepoints(FacePoints)
        meshMath.SetFaces(Faces)
    End Sub

    ''' <summary>
    ''' Deferred from original FV2D!
    ''' </summary>
    Public Overrides Sub MD5HashAppend(hash As Hash)
        ' The hash covers every cell point in array order, followed by the perimeter. Reordering
        ' the cells or changing the perimeter therefore changes the hash.
        hash.Add(_cells.Select(Function(c) c.Point).ToArray)

        Perimeter.MD5HashAppend(hash)
    End Sub

    ''' <summary>
    ''' Builds the HDF dataset path under the mesh group. A group "G" gives "G/Cells Minimum
    ''' Elevation".
    ''' </summary>
    Public Shared Function CellMinimumDatset(meshgroup As String) As String
        Return meshgroup + "/Cells Minimum Elevation"
    End Function

    ''' <summary>
    ''' The caller must allocate cellMinimum with one entry per cell. A Nothing array, a missing
    ''' dataset or too few rows all return False. In those cases the array is not filled from the
    ''' file. The array reference itself is never replaced.
    ''' </summary>
    Public Shared Function GetCellMinimum(hr As H5Assist.H5Reader, meshgroup As String, ByRef cellMinimum As Single()) As Boolean
        If cellMinimum Is Nothing Then Return False

        Dim readMinElevValues As Boolean = False

        If hr.ExistsAsDataset(CellMinimumDatset(meshgroup)) Then
            Using cellMinReader As HDFBufferedReader(Of Single) = New HDFBufferedReader(Of Single)(hr, CellMinimumDatset(meshgroup))

                ' Values are read only when the dataset has at least as many rows as the array. For
                ' example, 100 cells need at least 100 rows, and 99 rows returns False.
                ' The first cellMinimum.Count rows are read in order.
                If cellMinReader.Rows >= cellMinimum.Count Then
                    For CellMinElev As Integer = 0 To cellMinimum.Count - 1
                        ' Rows are read one at a time in order, so row k goes to cellMinimum(k).
                        ' Any rows beyond the array length are ignored.
                        cellMinReader.ReadRow(cellMinimum(CellMinElev))
                    Next

                    readMinElevValues = True
                Else
                    readMinElevValues = False
                End If

            End Using
        End If

        Return readMinElevValues

    End Function

    ''' <summary>
    ''' Fills the SquareCells bit array once, with one bit per cell. Later calls reuse it for as
    ''' long as SquareCells is not Nothing.
    ''' </summary>
    Public Sub EnsureSquareCellsCached()
        If Me.SquareCells Is Nothing Then
            Me.SquareCells = New BitArray(_cells.Count)
            For cellIdx As Integer = 0 To _cells.Count - 1
                Me.SquareCells(cellIdx) = IsCellSquare(cellIdx)
            Next
        End If
    End Sub

    ''' <summary>
    ''' A cell counts as square only if it has exactly four faces and its four facepoints are the
    ''' corners of an axis-aligned square. Each corner's |dx| and |dy| from the corner centroid must
    ''' match the first corner's |dx| within 0.001. Corners (0,0),(2,0),(2,2),(0,2) give a centroid
    ''' of (1,1) and L=1, so the result is True. A 4x2 rectangle gives L=2 but |dy|=1, and a diamond
    ''' (1,0),(2,1),(1,2),(0,1) gives L=0 but |dy|=1, so both are False.
    ''' </summary>
    Private Function IsCellSquare(cidx As Integer) As Boolean
        If _cells(cidx).Faces.Count <> 4 Then
            Return False
        End If
        Dim cfp As List(Of Integer) = CellFacePoints(cidx)
        Dim fp0 As FacePoint = FacePoints(cfp(0))
        Dim fp1 As FacePoint = FacePoints(cfp(1))
        Dim fp2 As FacePoint = FacePoints(cfp(2))
        Dim fp3 As FacePoint = FacePoints(cfp(3))
        Dim xmin, xmax, ymin, ymax As Double
        ArrayMaxMin(New Double() {fp0.Point.X, fp1.Point.X, fp2.Point.X, fp3.Point.X}, xmax, xmin)
        ArrayMaxMin(New Double() {fp0.Point.Y, fp1.Point.Y, fp2.Point.Y, fp3.Point.Y}, ymax, ymin)
        Dim xv1, xv2, xv3, xv4 As Single
        Dim yv1, yv2, yv3, yv4 As Single
        ' The minimum is subtracted in Double before the value is stored as Single. This keeps the
        ' Single offsets small, so large map coordinates do not lose the precision needed for the
        ' 0.001 test.
        xv1 = fp0.Point.X - xmin
        xv2 = fp1.Point.X - xmin
        xv3 = fp2.Point.X - xmin
        xv4 = fp3.Point.X - xmin
        yv1 = fp0.Point.Y - ymin
        yv2 = fp1.Point.Y - ymin
        yv3 = fp2.Point.Y - ymin
        yv4 = fp3.Point.Y - ymin
        Dim sum_xv As Single = xv1 + xv2 + xv3 + xv4
        Dim sum_yv As Single = yv1 + yv2 + yv3 + yv4
        Dim cx As Single = sum_xv / 4
        Dim cy As Single = sum_yv / 4
        Dim L As Single = System.Math.Abs(xv1 - cx)
        If System.Math.Abs(System.Math.Abs(xv1 - cx) - L) > 0.001F OrElse System.Math.Abs(System.Math.Abs(yv1 - cy) - L) > 0.001F OrElse
           System.Math.Abs(System.Math.Abs(xv2 - cx) - L) > 0.001F OrElse System.Math.Abs(System.Math.Abs(yv2 - cy) - L) > 0.001F OrElse
           System.Math.Abs(System.Math.Abs(xv3 - cx) - L) > 0.001F OrElse System.Math.Abs(System.Math.Abs(yv3 - cy) - L) > 0.001F OrElse
           System.Math.Abs(System.Math.Abs(xv4 - cx) - L) > 0.001F OrElse System.Math.Abs(System.Math.Abs(yv4 - cy) - L) > 0.001F Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' The triangulation extent is widened more for small point sets: Ratio(3) below 100 points,
    ''' Ratio(2) below 1000 and Ratio(1.1) below 10000. At 10000 or more it stays unchanged, so 500
    ''' points use Ratio(2). MBR is ByVal, so the caller's extent variable keeps its value.
    ''' </summary>
    Private Function GetValidateMeshTIN(cellCenters As IPoints, ByRef meshTin As DevelopmentTin, MBR As Extent, ReportProgress As Action(Of Integer)) As Boolean
        Dim counter As List(Of Integer) = New List(Of Integer)()
        ' Every index that ComputeTIN passes to this callback is collected in counter, and
        ' ValidateDuplicatePoints later checks the TIN against those indices.
        Dim GetMassPoint_DeleteDupl As Action(Of Integer) = Sub(m) counter.Add(m)

        ' May still be problems with NM cells
        If cellCenters.PointMCount < 100 Then
            MBR = MBR.Ratio(3)
        ElseIf cellCenters.PointMCount < 1000 Then
            MBR = MBR.Ratio(2)
        ElseIf cellCenters.PointMCount < 10000 Then
            MBR = MBR.Ratio(1.1)
        End If

        Dim del As New DelaunayTINFactory(_filterToleranceTIN)
        meshTin = del.ComputeTIN(Nothing, Nothing, cellCenters, Nothing, False, Double.NaN, ReportProgress,
                                 Nothing, GetMassPoint_DeleteDupl, MBR, Double.NaN)

        Return ValidateDuplicatePoints(meshTin, cellCenters, counter)

    End Function

    ''' <summary>
    ''' validateDupPts is fixed to True here, so every RMExport stage runs. The steps run in order:
    ''' filter the breakline, triangulate the centers alone, and derive face segments from that base
    ''' TIN. Next comes a TIN enforced by the perimeter, the breakline and those segments, whose
    ''' triangles are given owners and neutralized and then merged into one polygon per cell for
    ''' export. Last, meshTin is rebuilt with only the perimeter and breakline enforced and is
    ''' checked for duplicates.
    ''' </summary>
    Private Function GetValidateMeshTIN_NEW(cellCenters As IPoints, breakline As Polyline, perim As Polygon, ByRef meshTin As DevelopmentTin, MBR As Extent, ReportProgress As Action(Of Integer)) As Boolean
        Dim validateDupPts As Boolean = True

        Dim counter As List(Of Integer) = New List(Of Integer)()
        Dim GetMassPoint_DeleteDupl As Action(Of Integer) = Sub(m) counter.Add(m)

        Dim TotalCellCenters As Integer = cellCenters.PointMCount

        ' Unlike GetValidateMeshTIN, the extent is always scaled by Ratio(2), whatever the point
        ' count.
        MBR = MBR.Ratio(2)

        Dim del As New DelaunayTINFactory(_filterToleranceTIN)

        ' A missing breakline becomes an empty polyline, so filtering, segment loops and the
        ' segment spatial index in TrianglePass all run over zero segments without a Nothing
        ' check.
        If breakline Is Nothing Then breakline = New Polyline(New PointMs)
        breakline = breakline.FilterXY_PRESERVEPARTS(_filterToleranceTIN)

        Dim baseTIN As DevelopmentTin = del.ComputeTIN(Nothing, Nothing, cellCenters, Nothing, False, Double.NaN, Nothing, Nothing,
                                                       GetMassPoint_DeleteDupl, MBR, Double.NaN)
        If validateDupPts Then RMExport("Base TIN", baseTIN)

        Dim naiiveSoftLine As PointMs = Nothing
        Dim naiiveSoftIndexes As List(Of Integer) = Nothing
        GetNaiiveFaceSegments(baseTIN, naiiveSoftLine, naiiveSoftIndexes)
        Dim naiiveSoftLine_Polyline As Polyline = New Polyline(naiiveSoftLine, naiiveSoftIndexes)

        If validateDupPts Then

            Dim RebuildBreakline As List(Of Polyline) = New List(Of Polyline)()
            ' Each breakline segment becomes its own two-point polyline, so the export shows
            ' segments one by one rather than as joined parts.
            For lb = 0 To breakline.SegmentCount - 1
                Dim BKlineSeg_AB As SegmentM = breakline.Segment(lb)
                RebuildBreakline.Add(New Polyline(New PointMs(New PointM() {BKlineSeg_AB.A, BKlineSeg_AB.B})))
            Next

            RMExport(Of Polyline)("Breakline Reconstruction", RebuildBreakline, Nothing, 1, 255)

        End If

        Dim TIN_With_Perimeter As DevelopmentTin
        ' This TIN gets no duplicate callback. Only the final meshTin build at the end fills
        ' counter for validation.
        TIN_With_Perimeter = del.ComputeTIN(perim, New List(Of Polyline)(New Polyline() {breakline, naiiveSoftLine_Polyline}), cellCenters, Nothing, False, Double.NaN, Nothing, Nothing, Nothing, MBR, Double.NaN)

        If validateDupPts Then RMExport("Fully Enforced TIN", TIN_With_Perimeter)

        ' TrianglePass relies on the cell centers being placed from this index on. TIN point
        ' ptIndexStartFrom + k is treated as cell center k.
        Dim ptIndexStartFrom As Integer = del.MassPointInsertionsStartHere

        Dim TriWithin As New Dictionary(Of Integer, Byte)

        ' Triangles blocked by PlinesBlockTIN
        Dim TriEdgeBlocked As New Dictionary(Of Integer, Byte)

        ' Triangle, node triplets OWNED by Cell
        Dim CellTriGroups As List(Of Integer)() = Nothing

        Dim PolylinesBlockTIN As List(Of Polyline) = Nothing

        Dim TriOwnedByCellPt() As Integer = Nothing
        TrianglePass(TIN_With_Perimeter, TotalCellCenters, ptIndexStartFrom, breakline, CellTriGroups, TriOwnedByCellPt, TriEdgeBlocked, PolylinesBlockTIN)

        If validateDupPts Then RMExport(Of Polyline)("Blocked Edges", PolylinesBlockTIN, Nothing, 1, 255)

        Dim NeutralTriangles As List(Of Integer) = GetNeutralTriangles(TIN_With_Perimeter, TriOwnedByCellPt)

        ' Sort all Nuetral Triangles into buckets
        Dim bucketPolys As List(Of Polygon) = New List(Of Polygon)()
        NeutralizeRecursive(TIN_With_Perimeter, ptIndexStartFrom, TriOwnedByCellPt, CellTriGroups, TriEdgeBlocked, bucketPolys)

        If validateDupPts Then RMExport(Of Polygon)("Bucket Polygons", bucketPolys, Color.Red, 1, 60)

        ' At this point, all neutral triangles have been removed and the grouping integrated into CellTris + TriOwnedByPt
        Dim NewCells As List(Of Mesh.Cell) = New List(Of Mesh.Cell)(CellTriGroups.Count - 1)
        Dim NewPolys As List(Of Polygon) = New List(Of Polygon)(CellTriGroups.Count - 1)
        ' Each cell's owned triangles, after neutralization, are merged into one polygon. These
        ' polygons are used only for the "Cell Polygons" export.
        For cellIdx As Integer = 0 To CellTriGroups.Count - 1

            Dim CellRevisedPoly As Polygon = MergeTrianglesToPolygon(TIN_With_Perimeter, CellTriGroups(cellIdx))

            NewPolys.Add(CellRevisedPoly)
        Next

        If validateDupPts Then RMExport(Of Polygon)("Cell Polygons", NewPolys, Color.AliceBlue, 1, 60)

        ' counter still holds indices from the base TIN build. Clearing it means
        ' ValidateDuplicatePoints sees only what the final meshTin build reports.
        counter.Clear()
        meshTin = del.ComputeTIN(perim, New List(Of Polyline)(New Polyline() {breakline}), cellCenters, Nothing, False, Double.NaN, ReportProgress, Nothing, GetMassPoint_DeleteDupl, MBR, Double.NaN)

        Return ValidateDuplicatePoints(meshTin, cellCenters, counter)
    End Function

    ''' <summary>
    ''' Performs a breadth-first flood over triangle adjacency (at0, at1, at2), starting at
    ''' startFromTri. It spreads only into triangles with the same triangleValues entry as the
    ''' start, skipping -1 neighbours, deleted triangles, edges blocked in the current triangle's
    ''' mask and triangles already visited. Mask bit 1 guards at0, bit 2 guards at1 and bit 4 guards
    ''' at2. When stopIfTriangleIndexFound is added, the flood stops at once. The default of -1 can
    ''' never stop it, because -1 neighbours are never added.
    ''' </summary>
    Private Function Floodfill(devTin As DevelopmentTin, startFromTri As Integer, triangleValues() As Integer, triangleEdgesBlocked As Dictionary(Of Integer, Byte), Optional stopIfTriangleIndexFound As Integer = -1) As List(Of Integer)
        Dim nodesPerNewCellIdx As Integer = triangleValues(startFromTri)
        Dim inGroup As New HashSet(Of Integer)
        inGroup.Add(startFromTri)
        Dim groupTris As New List(Of Integer)
        groupTris.Add(startFromTri)
        Dim newTris As List(Of Integer)
        Do While groupTris.Count > 0
            newTris = New List(Of Integer)
            For Each triIdx In groupTris
                Dim bst As Tri = devTin.Triangles.Item(triIdx)

                Dim adjTri0 As Integer = bst.at0
                Dim adjTri1 As Integer = bst.at1
                Dim adjTri2 As Integer = bst.at2

                Dim edgeBlock As Byte = 0
                ' Triangles with no entry in the dictionary have no blocked edges; TryGetValue
                ' then leaves edgeBlock at 0.
                triangleEdgesBlocked.TryGetValue(triIdx, edgeBlock)

                Dim BlockGrowth0 As Boolean = False
                Dim BlockGrowth1 As Boolean = False
                Dim BlockGrowth2 As Boolean = False
                If (edgeBlock And 1) > 0 Then
                    BlockGrowth0 = True
                End If
                If (edgeBlock And 2) > 0 Then
                    BlockGrowth1 = True
                End If
                If (edgeBlock And 4) > 0 Then
                    BlockGrowth2 = True
                End If

                If adjTri0 <> -1 AndAlso triangleValues(adjTri0) = nodesPerNewCellIdx AndAlso Not devTin.Triangles(adjTri0).IsDeleted AndAlso Not BlockGrowth0 AndAlso Not inGroup.Contains(adjTri0) Then
                    inGroup.Add(adjTri0)
                    newTris.Add(adjTri0)

                    If adjTri0 = stopIfTriangleIndexFound Then
                        Exit Do
                    End If
                End If
                If adjTri1 <> -1 AndAlso triangleValues(adjTri1) = nodesPerNewCellIdx AndAlso Not devTin.Triangles(adjTri1).IsDeleted AndAlso Not BlockGrowth1 AndAlso Not inGroup.Contains(adjTri1) Then
                    inGroup.Add(adjTri1)
                    newTris.Add(adjTri1)

                    If adjTri1 = stopIfTriangleIndexFound Then
                        Exit Do
                    End If
                End If
                If adjTri2 <> -1 AndAlso triangleValues(adjTri2) = nodesPerNewCellIdx AndAlso Not devTin.Triangles(adjTri2).IsDeleted AndAlso Not BlockGrowth2 AndAlso Not inGroup.Contains(adjTri2) Then
                    inGroup.Add(adjTri2)
                    newTris.Add(adjTri2)

                    If adjTri2 = stopIfTriangleIndexFound Then
                        Exit Do
                    End If
                End If
            Next
            ' Only triangles added in this round are expanded in the next one, and the loop ends
            ' when a round adds nothing.
            groupTris = newTris
        Loop

        Return inGroup.ToList

    End Function

    ''' <summary>
    ''' Repeats neutralization until no neutral triangles remain or a pass leaves their count
    ''' unchanged. For example, counts of 40 → 12 → 12 stop after the second pass, and 40 → 0 stops
    ''' after the first. triOwner is an array, so changes made by NeutralizeTriangles are seen here
    ''' and by the caller even though it is passed ByVal.
    ''' </summary>
    Private Sub NeutralizeRecursive(devTin As DevelopmentTin, ptIndexStartFrom As Integer, ByVal triOwner() As Integer, cellTris() As List(Of Integer), triangleEdgesBlocked As Dictionary(Of Integer, Byte), Optional bucketPolys As List(Of Polygon) = Nothing)

        Dim NTsCt_old As Integer = -1
        Do While True

            Dim NT As List(Of Integer) = GetNeutralTriangles(devTin, triOwner)
            ' When no progress was made, the centroids of the remaining neutral triangles are
            ' gathered into a Points object and the loop ends, leaving those triangles unowned.
            If NT.Count = NTsCt_old Then
                ' DEBUG Zone

                Dim RMLinesOut As PointMs = New PointMs()
                For Each GroupTri In NT
                    RMLinesOut.Add(devTin.TriangleCentroid(GroupTri))
                Next

                Dim JustCheckStil = New Points(RMLinesOut)
                Exit Do
            Else
                NTsCt_old = NT.Count

                If NT.Count = 0 Then
                    Exit Do
                End If

                NeutralizeTriangles(devTin, ptIndexStartFrom, triOwner, cellTris, triangleEdgesBlocked, NT, bucketPolys)
            End If

        Loop

    End Sub

    ''' <summary>
    ''' For each neutral triangle not yet handled, flood-fills its connected neutral bucket and
    ''' collects the cells that own neighbouring triangles across unblocked edges. Each bucket
    ''' triangle goes to the cell whose TIN point is nearest its centroid. A second flood then keeps
    ''' an assignment only if the triangle connects through same-owner triangles to its cell's first
    ''' triangle, so each cell stays one connected group.
    ''' </summary>
    Private Sub NeutralizeTriangles(devTin As DevelopmentTin, ptIndexStartFrom As Integer, ByVal triOwner() As Integer, cellTris() As List(Of Integer), triangleEdgesBlocked As Dictionary(Of Integer, Byte), neutralTriangles As List(Of Integer), Optional bucketPolys As List(Of Polygon) = Nothing)
        Dim processedTris As New BitArray(neutralTriangles.Count)

        For nIndex As Integer = 0 To neutralTriangles.Count - 1
            Dim ntIndex As Integer = neutralTriangles(nIndex)

            If processedTris.Item(nIndex) Then
                ' Skip it, marked by previous bucket
            Else
                Dim bucket As List(Of Integer) = Floodfill(devTin, ntIndex, triOwner, triangleEdgesBlocked)

                If bucketPolys IsNot Nothing Then bucketPolys.Add(MergeTrianglesToPolygon(devTin, bucket))

                ' Get Cell Owners for adjacent triangles
                Dim cellNodesTris As New Dictionary(Of Integer, PointM)
                For Each bTri As Integer In bucket

                    ' IndexOf maps the triangle index back to its position in neutralTriangles, so
                    ' triangles already swept into this bucket are skipped as later starting
                    ' points.
                    processedTris.Item(neutralTriangles.IndexOf(bTri)) = True

                    Dim bst As Tri = devTin.Triangles.Item(bTri)
                    Dim at0 As Integer = bst.at0
                    Dim at1 As Integer = bst.at1
                    Dim at2 As Integer = bst.at2
                    Dim cell0 As Integer
                    If at0 = -1 Then
                        cell0 = -1
                    Else
                        ' Neighbours inside the bucket still have owner -1, so only triangles
                        ' already owned by a cell add candidates to cellNodesTris.
                        cell0 = triOwner(bst.at0)
                    End If
                    Dim cell1 As Integer
                    If at1 = -1 Then
                        cell1 = -1
                    Else
                        cell1 = triOwner(bst.at1)
                    End If
                    Dim cell2 As Integer
                    If at2 = -1 Then
                        cell2 = -1
                    Else
                        cell2 = triOwner(bst.at2)
                    End If

                    Dim edgeBlock As Byte = 0
                    triangleEdgesBlocked.TryGetValue(bTri, edgeBlock)
                    Dim BlockGrowth0 As Boolean = False
                    Dim BlockGrowth1 As Boolean = False
                    Dim BlockGrowth2 As Boolean = False
                    If (edgeBlock And 1) > 0 Then
                        BlockGrowth0 = True
                    End If
                    If (edgeBlock And 2) > 0 Then
                        BlockGrowth1 = True
                    End If
                    If (edgeBlock And 4) > 0 Then
                        BlockGrowth2 = True
                    End If

                    ' Each cell is added once, keyed by its index and valued by its center point
                    ' at ptIndexStartFrom + cell. Neighbours across a blocked edge are not
                    ' candidates.
                    If cell0 <> -1 AndAlso Not BlockGrowth0 AndAlso Not cellNodesTris.ContainsKey(cell0) Then cellNodesTris.Add(cell0, devTin.Points(ptIndexStartFrom + cell0))
                    If cell1 <> -1 AndAlso Not BlockGrowth1 AndAlso Not cellNodesTris.ContainsKey(cell1) Then cellNodesTris.Add(cell1, devTin.Points(ptIndexStartFrom + cell1))
                    If cell2 <> -1 AndAlso Not BlockGrowth2 AndAlso Not cellNodesTris.ContainsKey(cell2) Then cellNodesTris.Add(cell2, devTin.Points(ptIndexStartFrom + cell2))

                Next

                ' A bucket with no owned neighbour across an unblocked edge is left neutral; a
                ' later pass may reach it once its neighbours gain owners.
                If cellNodesTris.Count = 0 Then
                Else

                    If cellNodesTris.Count = 0 Then
                        Throw New Exception("Disconnected group of triangles")
                    Else
                        ' Once a neutral group has been identified AND CellOwnerCounts filtered (to find ownership in any
                        ' one direct neighbor), we want to find the triangle within the group that is closest
                        ' to any one cell within this pick zone.
                        For Each triIdx In bucket
                            ' centroid of tri
                            Dim triCentroid As PointM = devTin.TriangleCentroid(triIdx)
                            ' Candidates are sorted by distance from the triangle centroid and the
                            ' first one wins. For a centroid at (0,0), a cell at (3,4) is 5 away
                            ' and a cell at (1,1) is about 1.41 away, so the cell at (1,1) is
                            ' chosen.
                            Dim cellUsed As KeyValuePair(Of Integer, PointM) = cellNodesTris.OrderBy(Function(cel) triCentroid.DistanceTo(cel.Value)).First
                            Dim minPt2PtCellLabel As Integer = cellUsed.Key

                            triOwner(triIdx) = minPt2PtCellLabel
                            cellTris(minPt2PtCellLabel).Add(triIdx)
                        Next

                        For Each triIdx In bucket
                            Dim cellIdx As Integer = triOwner(triIdx)
                            ' The cell's first recorded triangle is the connectivity target.
                            ' Because owners from this bucket are already written, the flood below
                            ' can pass through other triangles just given to the same cell.
                            Dim pickZoneTriangle As Integer = cellTris(cellIdx).First
                            Dim groupCell As List(Of Integer) = Floodfill(devTin, triIdx, triOwner, triangleEdgesBlocked, pickZoneTriangle)
                            If groupCell.Last <> pickZoneTriangle Then
                                ' remove it, it was assigned to the wrong cell
                                '  need to check if group contains the owner
                                triOwner(triIdx) = -1
                                cellTris(cellIdx).Remove(triIdx)
                            End If
                        Next
                    End If
                    ' do Recursive(out currently) because some triangles that were not originally deemed neutral
                    '  * may become neutral because of removal of a corrupted triangle and its owner group
                End If

            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the indices of triangles that have no owner and are not deleted. It assumes triOwner
    ''' has one entry per TIN triangle, which TrianglePass guarantees by its ReDim.
    ''' </summary>
    Private Function GetNeutralTriangles(devTin As DevelopmentTin, triOwner() As Integer) As List(Of Integer)
        Dim NT As New List(Of Integer)
        For i As Integer = 0 To triOwner.Count - 1
            If triOwner(i) = -1 AndAlso Not devTin.Triangles(i).IsDeleted Then
                NT.Add(i)
            End If
        Next
        Return NT
    End Function

    ''' <summary>
    ''' Blocking triangles that will remain part of cells in clean up, that is,
    ''' triangles fully contained by two previously defined cell and unaffected by any blocking polylines
    ''' </summary>
    Private Sub TrianglePass(devTin As DevelopmentTin, cellCt As Integer, ptIndexStartFrom As Integer, breakline As Polyline, ByRef cellTris() As List(Of Integer), ByRef triOwner() As Integer, ByRef triangleEdgesBlocked As Dictionary(Of Integer, Byte), Optional ByRef blockedSegs As List(Of Polyline) = Nothing)

        ' Both output arrays are reallocated here, so any arrays the caller passes in are
        ' replaced. Every triOwner entry is then set by the loop below.
        ReDim triOwner(devTin.Triangles.Count - 1)
        ReDim cellTris(cellCt - 1)

        For cellIdx As Integer = 0 To cellCt - 1
            cellTris(cellIdx) = New List(Of Integer)(8)
        Next

        blockedSegs = New List(Of Polyline)
        triangleEdgesBlocked = New Dictionary(Of Integer, Byte)

        ' Breakline segments go into a spatial index, so each triangle tests only segments near
        ' its bounding box, widened by the filter tolerance.
        Dim blockedBreaklinesSegIndex As SpatialIndex(Of Integer) = SpatialIndex.GetSegmentSpatialIndex(breakline)

        For triIdx As Integer = 0 To devTin.Triangles.Count - 1

            Dim bst As Tri = devTin.Triangles.Item(triIdx)
            Dim at0 As Integer = bst.at0
            Dim at1 As Integer = bst.at1
            Dim at2 As Integer = bst.at2
            Dim p0 As Integer = bst.p0
            Dim p1 As Integer = bst.p1
            Dim p2 As Integer = bst.p2

            Dim pt0 As PointM = devTin.Points(p0)
            Dim pt1 As PointM = devTin.Points(p1)
            Dim pt2 As PointM = devTin.Points(p2)

            ' Two indicator filters to avoid comparing node ownership in every triangle and every blocking line
            Dim maxx, minx, maxy, miny As Double
            MaxMin3(pt0.X, pt1.X, pt2.X, maxx, minx)
            MaxMin3(pt0.Y, pt1.Y, pt2.Y, maxy, miny)

            Dim closeSegs As List(Of Integer) = blockedBreaklinesSegIndex.GetElements(minx - _filterToleranceTIN, maxx + _filterToleranceTIN, miny - _filterToleranceTIN, maxy + _filterToleranceTIN, True)

            ' Also a triangle can exist INSIDE a blocking line poly

            Dim tedgeBlock As Byte = 0

            For Each hit In closeSegs
                Dim clineSeg As SegmentM = breakline.Segment(hit)

                Dim CloseToA As Boolean
                Dim CloseToB As Boolean
                Dim CloseToC As Boolean
                ' An edge is blocked when both of its end points are close to the same breakline
                ' segment. For a segment from (0,0) to (10,0) with tolerance 0.5, a triangle with
                ' points (2,0.1),(5,-0.2),(4,3) has pt0 and pt1 close, so bit 1 is set and the
                ' pt0–pt1 edge is recorded.
                CloseToA = clineSeg.CloseTo(pt0, _filterToleranceTIN)
                CloseToB = clineSeg.CloseTo(pt1, _filterToleranceTIN)
                CloseToC = clineSeg.CloseTo(pt2, _filterToleranceTIN)

                Dim ab As Boolean = False
                Dim bc As Boolean = False
                Dim ca As Boolean = False
                If CloseToA Then
                    If CloseToB Then ab = True
                End If
                If CloseToB Then
                    If CloseToC Then bc = True
                End If
                If CloseToC Then
                    If CloseToA Then ca = True
                End If

                ' we want end result of ALL blocked triangles

                If ab Then
                    ' Bits build up across all nearby segments, so an edge blocked by any one
                    ' segment stays blocked: bit 1 for pt0–pt1, 2 for pt1–pt2 and 4 for pt2–pt0.
                    tedgeBlock = tedgeBlock Or 1
                    ' must also add the two nodes to a blocked pline
                    blockedSegs.Add(New Polyline(New PointMs(New PointM() {pt0, pt1})))
                End If
                If bc Then
                    tedgeBlock = tedgeBlock Or 2
                    ' must also add the two nodes to a blocked pline
                    blockedSegs.Add(New Polyline(New PointMs(New PointM() {pt1, pt2})))
                End If
                If ca Then
                    tedgeBlock = tedgeBlock Or 4
                    ' must also add the two nodes to a blocked pline
                    blockedSegs.Add(New Polyline(New PointMs(New PointM() {pt0, pt2})))
                End If
            Next

            ' Only triangles with at least one blocked edge get a dictionary entry; readers treat
            ' a missing entry as 0.
            If tedgeBlock <> 0 Then
                ' do not continue growth in this direction across a blocked edge
                triangleEdgesBlocked.Add(triIdx, tedgeBlock)
            End If

            ' The owner is the first of p0, p1 and p2 whose offset from ptIndexStartFrom falls in
            ' [0, cellCt). With ptIndexStartFrom 4 and cellCt 10, p0=2 gives -2, which is no cell,
            ' and p1=7 gives cell 3. Triangles with no vertex in that range get -1 and count as
            ' neutral.
            Dim t0Pt As Integer = p0 - ptIndexStartFrom
            Dim t1Pt As Integer = p1 - ptIndexStartFrom
            Dim t2Pt As Integer = p2 - ptIndexStartFrom
            If t0Pt >= 0 AndAlso t0Pt < cellCt Then
                cellTris(t0Pt).Add(triIdx)
                triOwner(triIdx) = t0Pt
            ElseIf t1Pt >= 0 AndAlso t1Pt < cellCt Then
                cellTris(t1Pt).Add(triIdx)
                triOwner(triIdx) = t1Pt
            ElseIf t2Pt >= 0 AndAlso t2Pt < cellCt Then
                cellTris(t2Pt).Add(triIdx)
                triOwner(triIdx) = t2Pt
            Else
                'not a Cell
                triOwner(triIdx) = -1
                ' Nothing else to mark here, not adjacent to any XY points
            End If

        Next

    End Sub

End Class
