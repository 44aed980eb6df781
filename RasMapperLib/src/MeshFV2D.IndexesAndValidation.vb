Imports RasMapperLib.Mesh

Partial Public Class MeshFV2D
    Inherits Feature


    ''' <summary>
    ''' Not parallelized. Don't use on many cells, 500 max
    ''' </summary>
    Public Function ComputeCellSpatialIndexWithAreas(skipVirtualCells As Boolean) As SpatialIndex(Of Tuple(Of Integer, Single))
        Dim spatIndex As New SpatialIndex(Of Tuple(Of Integer, Single))(_extent)
        If skipVirtualCells Then
            For cidx = 0 To _cells.Count - 1
                ' Virtual cells are left out of the index only when asked.
                If Not CellIsVirtual(cidx) Then
                    Dim poly = CellPolygon(cidx)
                    ' The area is stored as Single.
                    spatIndex.Add(poly, Tuple.Create(cidx, CSng(poly.Area)))
                End If
            Next
        Else
            For cidx = 0 To _cells.Count - 1
                Dim poly = CellPolygon(cidx)
                spatIndex.Add(poly, Tuple.Create(cidx, CSng(poly.Area)))
            Next
        End If
        Return spatIndex
    End Function

    Public Function ComputeAllCellAreas() As Single()
        Dim cellArea(_cells.Count - 1) As Single
        Utility.Parallel.SmartFor(_cells.Count,
                Sub(cidx1, cidx2)
                    For cidx = cidx1 To cidx2
                        ' The Double area is narrowed to Single on store.
                        cellArea(cidx) = CellPolygon(cidx).Area
                    Next
                End Sub, 4000)
        Return cellArea
    End Function

    Public Function ComputeFaceSpatialIndex() As DistinctSpatialIndex
        Dim spatIndex As New DistinctSpatialIndex(_extent, Faces.Count)

        For fidx = 0 To Faces.Count - 1
            Dim face As Face = Faces(fidx)
            ' Faces with an unset facepoint (-1) are left out of the index.
            If face.fpA <> -1 AndAlso face.fpB <> -1 Then
                Dim ptO As Point2Double = FacePoints(face.fpA).Point
                Dim ptN As Point2Double = FacePoints(face.fpB).Point

                ' Faces with internal points are indexed as a polyline through those points. All
                ' others are indexed as a straight segment.
                If face.InternalPoints IsNot Nothing AndAlso face.InternalPoints.Count > 0 Then
                    Dim poly = New PointMs
                    poly.Add(New PointM(ptO))
                    poly.AddRange(face.InternalPoints)
                    poly.Add(New PointM(ptN))
                    spatIndex.Add(New Polyline(poly), fidx)
                Else
                    spatIndex.Add(New SegmentM(ptO, ptN), fidx)
                End If
            End If
        Next
        Return spatIndex
    End Function

    Public Function ComputeFacepointSpatialIndex() As SpatialIndex(Of Integer)
        Dim spatIndex As New DistinctSpatialIndex(_extent, FacePoints.Count)

        For fpidx = 0 To FacePoints.Count - 1
            Dim fp As FacePoint = FacePoints(fpidx)
            ' Null facepoints are skipped, so the stored indexes can have gaps.
            If Not fp.IsNull Then
                spatIndex.Add(fp.Point, fpidx)
            End If
        Next
        Return spatIndex
    End Function

    ''' <summary>Determine minimum face on facepoint.</summary>
    Private Function MinLenFaceIdx(fpIdx As Integer, ByRef faceLen As Single) As Integer
        ' grab min length faceidx and facepoint current connecting to facepoint stuck
        Dim minLen As Single = Single.MaxValue
        ' With no faces, the result is -1 and faceLen is Single.MaxValue.
        Dim minLenIdx As Integer = -1
        ' grab min length faceidx and facepoint current connecting to facepoint stuck
        With FacePoints(fpIdx)
            For Each faceIdx As Integer In .Faces
                Dim face As Face = Faces(faceIdx)
                Dim fp2 As FacePoint = FacePoints(face.OtherFacepoint(fpIdx))
                ' The difference is taken in Double before narrowing, so large coordinates do not
                ' lose a small offset.
                Dim dx As Single = CSng(.Point.X - fp2.Point.X)
                Dim dy As Single = CSng(.Point.Y - fp2.Point.Y)
                Dim len As Single = CSng(Math.Sqrt(dx * dx + dy * dy))
                If len < minLen Then
                    minLenIdx = faceIdx
                    minLen = len
                End If
            Next
        End With
        faceLen = minLen
        Return minLenIdx
    End Function

    Private Function MinFaceLen(fpIdx As Integer) As Single
        ' Find Minimum Face Length
        Dim minLen As Single = Single.MaxValue
        With FacePoints(fpIdx)
            For Each faceIdx As Integer In .Faces
                Dim face As Face = Faces(faceIdx)
                Dim fp2 As FacePoint = FacePoints(face.OtherFacepoint(fpIdx))
                Dim dx As Single = CSng(.Point.X - fp2.Point.X)
                Dim dy As Single = CSng(.Point.Y - fp2.Point.Y)
                Dim len As Single = CSng(Math.Sqrt(dx * dx + dy * dy))
                minLen = Math.Min(minLen, len)
            Next
        End With
        ' This returns Single.MaxValue when the facepoint has no faces.
        Return minLen
    End Function

    Private Function AverageFaceLen(fpIdx As Integer) As Single
        Dim ave As Single = 0
        With FacePoints(fpIdx)
            For Each faceIdx As Integer In .Faces
                Dim face As Face = Faces(faceIdx)
                Dim fp2 As FacePoint = FacePoints(face.OtherFacepoint(fpIdx))
                Dim dx As Single = CSng(.Point.X - fp2.Point.X)
                Dim dy As Single = CSng(.Point.Y - fp2.Point.Y)
                Dim len As Single = CSng(Math.Sqrt(dx * dx + dy * dy))
                ave += len
            Next
            ' No faces gives 0/0, which is NaN for Single rather than an exception.
            Return ave / .Faces.Count
        End With
    End Function

    Private Sub AddBeginning(list As List(Of Integer), newElement As Integer)
        Dim prev As New List(Of Integer)
        ' This has the same effect as Insert(0, ...) but goes through a copy. The caller's list
        ' instance is kept, and each call is O(n).
        prev.AddRange(list)
        list.Clear()
        list.Add(newElement)
        list.AddRange(prev)
    End Sub

    Private Function ComputeFPPrev(cellIdx As Integer, localFaceIdx As Integer, ccwPerimeter As Polygon,
                                   ByRef ptOnPoly As PointOnPolyline, ByRef isPoP As Boolean,
                                   badPoints As List(Of Integer)) As Point2Double
        ' Locate cell, localFaceIdx, cellij =sCell.Faces[numFace]
        Dim cell As Cell = _cells(cellIdx)
        Dim faceIdx As Integer = cell.Faces(localFaceIdx)
        Dim iCell As Integer = Faces(faceIdx).OtherCell(cellIdx)
        Dim faceCCWPrevIdx As Integer = cell.NextCWFaceByLocalIndex(localFaceIdx)
        Dim iCellPrev As Integer = Faces(faceCCWPrevIdx).OtherCell(cellIdx)

        ' If iCell==-1 and iCellMinus1 = -1, then error. You have a single cell with all external faces.
        ' Current RHS method inviolate except for cell sq
        If iCell = -1 Then
            If iCellPrev = -1 Then
                ' This throws when two consecutive faces of the cell both lead outside.
                Throw New NotImplementedException
                ' Need to set FP on perimeter of a cell with outside boundry faces
            Else
                ' Need to set FP to orthogonal to sl by intersecting with perimeter. Project perpendicular perimeter for wet out scenario
                Dim cellPrev As Cell = _cells(iCellPrev)
                ' Line from cell to CellPrev
                Dim slToPrev As New SegmentM(New PointM(cell.Point), New PointM(cellPrev.Point))
                ' Project the mid point of sl on to perimeter identifying the cell center at the same time
                ptOnPoly = Project(slToPrev, ccwPerimeter, True)
                isPoP = True
                Return New Point2Double(ptOnPoly.PointM)
            End If
        Else
            Dim cellij As Cell = _cells(iCell)
            If iCellPrev = -1 Then
                ' Need to set FP to orthogonal to sl by intersecting with perimeter. Project perpendicular perimeter for dry in scenario
                ' Line from cell to 
                Dim slToPrev As New SegmentM(New PointM(cell.Point), New PointM(cellij.Point))
                ' Project the mid point of seg on to perimeter identifying the cell center at the same time
                ptOnPoly = Project(slToPrev, ccwPerimeter, False)
                isPoP = True

                Return New Point2Double(ptOnPoly.PointM)
            Else
                ' If both cells exist and there is a RHS cell

                ' Next both CCW and CW indexes
                ' if iCell == iCellPrev then error ... two verts are identical
                ' next triangulate

                If iCell = iCellPrev Then
                    ' Both faces lead to the same neighbour, so no triangle exists. The
                    ' neighbour's index is recorded, and callers must check for UndefinedPoint.
                    badPoints.Add(iCell)
                    Return Point2Double.UndefinedPoint
                Else
                    Dim cellijPrev As Cell = _cells(iCellPrev)
                    Dim ptTri As New PointM(cell.Point)
                    Dim ptNext As New PointM(cellij.Point)
                    Dim ptNextCW As New PointM(cellijPrev.Point)
                    Dim px, py As Double
                    ' The facepoint becomes the centre of the circle through the three cell
                    ' centres, so it is equidistant from all three.
                    CircleM.ComputeCenter(ptTri, ptNext, ptNextCW, px, py)
                    isPoP = False
                    Return New Point2Double(px, py)
                End If
            End If
        End If

    End Function

    Private Function Project(seg As SegmentM, ccwperimeter As Polygon, useRHR As Boolean) As PointOnPolyline
        ' face as a stick or spear.
        '           cell
        '            /\
        ' cellPrev  /  \ cellNext
        '         /    \
        '        +------+ 
        '
        ' Right hand rule points up into the triange
        ' Compute a unit vector normal to the face based on the right hand rule.
        Dim normal As PointM
        If useRHR Then
            normal = seg.PerpendicularUnitVector
        Else
            normal = seg.PerpendicularUnitVector.NegateXY
        End If
        Dim ptOnSeg As PointM = seg.MidPoint
        ' This casts from the segment midpoint along the normal onto the perimeter, with 1e-6
        ' passed on as the tolerance.
        Return ccwperimeter.NearestPointOnPolyline(ptOnSeg, normal, 0.000001)
    End Function

    Private Function GetCellsAroundFacepoint(fp As Integer) As List(Of Integer)
        Dim fpFaces As List(Of Integer) = FacePoints(fp).Faces.ToList
        Dim otherCellsCCW As New List(Of Integer)
        For Each faceidx As Integer In fpFaces
            ' Taking cellA when the point is the face's fpB, and cellB otherwise, picks the cell
            ' on the same side of each face as seen from this facepoint.
            If Faces(faceidx).fpB = fp Then
                otherCellsCCW.Add(Faces(faceidx).cellA)
            Else
                otherCellsCCW.Add(Faces(faceidx).cellB)
            End If
        Next
        If FacePointIsPerimeter(fp) Then            ' No faces to a perimeter face
            ' A perimeter facepoint's fan of faces is open, so the cellB of the last face is added
            ' to close the list. That value can be -1.
            otherCellsCCW.Add(Faces(fpFaces.Last).cellB)
        End If
        Return otherCellsCCW
    End Function

    Private Function FacePointIsPerimeter(fp As Integer) As Boolean
        Dim fpoint As FacePoint = FacePoints(fp)
        If fpoint.Faces.IsNullOrEmpty Then
            Return False
        Else
            For Each faceIdx As Integer In fpoint.Faces
                ' Only cellB is checked, so this relies on perimeter faces keeping the outside (-1
                ' or a virtual cell) on cellB. A null or empty face list returns False.
                Dim cellBIdx As Integer = Faces(faceIdx).cellB
                If cellBIdx = -1 Then
                    Return True
                ElseIf CellIsVirtual(cellBIdx) Then
                    Return True
                End If
            Next
        End If
        Return False
    End Function

    Private Sub PopulateCellsWithInputPoints(cellCenters As IPoints)
        Dim c As New Cell
        ReDim _cells(cellCenters.PointMCount - 1)
        For i = 0 To cellCenters.PointMCount - 1
            c.Point = New Point2Double(cellCenters.PointM(i))
            _cells(i) = c
        Next
    End Sub

#Region "Input Perimeter and Cell Validation"

    Private Function GetPointsOutsidePerimeter(points As IPoints, perimeterTIN As DevelopmentTin) As List(Of Integer)
        Dim idxs As New List(Of Integer)
        For i = 0 To points.PointMCount - 1
            ' Indexes are returned in ascending input order.
            If Not perimeterTIN.ContainsPoint(points.PointM(i)) Then
                idxs.Add(i)
            End If
        Next
        Return idxs
    End Function

    Private Function GetPerimeterTin(perimeter As Polygon) As DevelopmentTin
        Dim tolerance As Double = 0.000001
        Dim fact As New DelaunayTINFactory(tolerance)
        ' The TIN is built from the perimeter alone and is used only for the containment test.
        Return fact.ComputeTIN(perimeter, Nothing, Nothing, Nothing, False, Double.NaN, Nothing, Nothing, Nothing, Nothing, Double.NaN)
    End Function

    Private Function GetCCWPerimeter(perimeter As Polygon) As Polygon
        Dim ccwPerimeter As Polygon = perimeter
        ' The perimeter is reversed whenever its signed area is positive. With Nothing the
        ' comparison yields Nothing, which If treats as False, so Nothing is returned.
        If ccwPerimeter?.Area > 0 Then
            ccwPerimeter = perimeter.Reverse
        End If
        Return ccwPerimeter
    End Function

    Private Function ValidateInput(perim As Polygon, cells As IPoints) As Boolean
        If Not perim.IsValid Then
            _statusMessage = "Need at least three points on perimeter of the 2D-area."
            _meshCompletionState = MeshStatus.FewerThanMinPerimeterPoints
            Return False
        End If
        Dim ptIdx As Integer = -1
        ' ptIdx is filled by the check and reported as the bad perimeter index.
        If perim.HasConsecutiveIdenticalPoints(ptIdx) Then
            _statusMessage = "Polygon error - please inspect your perimeter for duplicate points."
            _meshCompletionState = MeshStatus.PerimeterPolygonError
            _badIndexes = {ptIdx}.ToList
            Return False
        End If
        ' Zero or one cell fails.
        If cells.PointMCount <= 1 Then
            _statusMessage = "Need at least two cells in the 2D-area."
            _meshCompletionState = MeshStatus.FewerThanMinNumCells
            Return False
        End If
        Return True
    End Function

    Private Function ValidatePointsInsidePerim(cellCenters As IPoints, perimeterDevTin As DevelopmentTin) As Boolean
        Dim badPointsWatch As Stopwatch = Stopwatch.StartNew
        Dim badPoints As List(Of Integer) = GetPointsOutsidePerimeter(cellCenters, perimeterDevTin)
        badPointsWatch.Stop()
        If badPoints.Count > 0 Then
            _statusMessage = badPoints.Count.ToString + " point(s) detected outside the perimeter of the 2D-area."
            _meshCompletionState = MeshStatus.PointsOutsidePerimeter
            _badIndexes = badPoints
            ' Cells are filled from the input points with matching indexes, so the reported bad
            ' indexes also name cells.
            PopulateCellsWithInputPoints(cellCenters)
            Return False
        End If
        Return True
    End Function

    Private Function ValidateDuplicatePoints(meshTIN As DevelopmentTin, cellCenters As IPoints, duplicatePoints As List(Of Integer)) As Boolean
        ' A failed TIN is reported before duplicates are looked at.
        If meshTIN Is Nothing Then
            _statusMessage = "Error creating mesh."
            _meshCompletionState = MeshStatus.UnknownError
            PopulateCellsWithInputPoints(cellCenters)
            Return False
        ElseIf duplicatePoints.Count > 0 Then
            _statusMessage = duplicatePoints.Count.ToString + " near-duplicate point(s) detected."
            _meshCompletionState = MeshStatus.DuplicatePoints
            _badIndexes = duplicatePoints
            PopulateCellsWithInputPoints(cellCenters)
            Return False
        End If
        Return True
    End Function

    Private Function ValidatePerimeterErrors(pointOnPerimeterErrors As List(Of Integer)) As Boolean
        ' The integer count is read as a Boolean, and any nonzero value fails. Failure is decided
        ' on the raw list, so a list holding only -1 still fails and reports a count of zero.
        If pointOnPerimeterErrors.Count Then
            ' Distinct runs first so that the single Remove below drops every -1. Reassigning the
            ' parameter leaves the caller's list untouched.
            pointOnPerimeterErrors = pointOnPerimeterErrors.Distinct().ToList
            If pointOnPerimeterErrors.Contains(-1) Then
                pointOnPerimeterErrors.Remove(-1)
            End If
            _meshCompletionState = MeshStatus.FacePerimeterConnectionError
            _badIndexes = pointOnPerimeterErrors
            _statusMessage = pointOnPerimeterErrors.Count.ToString + " face errors detected on the perimeter of the mesh."
            Return False
        End If
        Return True
    End Function

    Private Function ValidateSqueezeErrors(cellErrs As List(Of Integer)) As Boolean
        If cellErrs.Count Then
            ' Distinct runs first so that the single Remove below drops every -1. The caller's
            ' list is not changed.
            cellErrs = cellErrs.Distinct().ToList
            If cellErrs.Contains(-1) Then
                cellErrs.Remove(-1)
            End If
            _meshCompletionState = MeshStatus.CellAreaTotalError
            _badIndexes = cellErrs
            _statusMessage = cellErrs.Count.ToString + " cell errors detected in the mesh."
            Return False
        End If
        Return True
    End Function

    Private Function ValidateDCSubgraphs() As Boolean
        'look for disconnected subgraphs in our mesh
        Dim markedCells As New Collections.BitArray(_cells.Count)
        ' Byte holds subgraph numbers 0 to 254 here, because the search loop stops once 255
        ' subgraphs are counted.
        Dim subgraphIdxs(_cells.Count - 1) As Byte
        Dim subgraphCount As Integer = 0

        Dim subgraphBFS As New Action(Of Integer)(
        Sub(ciStart As Integer)
            Dim queue As New Queue(Of Integer)
            queue.Enqueue(ciStart)
            markedCells(ciStart) = True
            subgraphIdxs(ciStart) = subgraphCount

            While queue.Count > 0
                Dim ci As Integer = queue.Dequeue

                'add all neighbors to the Q
                'in order to reduce branches, we add all neighbor cells (valid or not) - but don't check them until we come back to dequeue them (and the if statements will catch and skip invalid cells)
                Dim face As Face
                Dim neighborCell As Integer 'don't need to ensure adjacent (identical facepoints)
                'VB.net doesn't short circuit if statemnts, unless you use AndAlso
                'so break up the validation here, and keep cell validation until dequeued to
                'reduce branches

                For fi As Integer = 0 To _cells(ci).Faces.Count - 1
                    face = Faces(_cells(ci).Faces(fi))
                    If ci = face.cellA Then neighborCell = face.cellB Else neighborCell = face.cellA
                    ' A negative neighbour is the outside. Virtual cells are not excluded and are
                    ' traversed like any other cell.
                    If neighborCell < 0 Then Continue For

                    'skip already discovered
                    If markedCells(neighborCell) Then Continue For

                    'count as found
                    markedCells(neighborCell) = True
                    subgraphIdxs(neighborCell) = subgraphCount
                    queue.Enqueue(neighborCell)

                Next 'each face around the dequeued cell
            End While 'dequeued all cells in this subgraph
        End Sub)

        'try to find the maximum number of subgraphs (255 - protects us from corrupt file/memory geometries)
        Dim nextUnvisitedCellSearchIdx As Func(Of Integer) = Function()
                                                                 If Not markedCells.Cast(Of Boolean)().Contains(False) Then Return -1
                                                                 ' This scans from index 0 on every call, so the
                                                                 ' total cost grows with cells times subgraphs.
                                                                 For i = 0 To _cells.Count - 1
                                                                     If markedCells(i) = False Then Return i
                                                                 Next
                                                                 Return -1
                                                             End Function
        Dim graphNextSubgraph As New Action(Of Integer)(
        Sub(ciStart As Integer)
            'found new unvisited cell, graph next subgraph
            subgraphBFS(ciStart)
            subgraphCount += 1
        End Sub)

        Dim ciNext As Integer = nextUnvisitedCellSearchIdx()
        ' Cells still unvisited when the cap is reached keep the default subgraph 0, so they are
        ' grouped with the first subgraph.
        While ciNext <> -1 AndAlso subgraphCount < 255
            graphNextSubgraph(ciNext)
            ciNext = nextUnvisitedCellSearchIdx()
        End While
        'next subgraph (BFS)

        'if > 1 subgraphs, all but the largest subgraph must be pruned
        If subgraphCount > 1 Then
            'find the largest subgraph
            Dim cidxsForEachSubgraphIdx As New Dictionary(Of Integer, List(Of Integer))
            For si = 0 To _cells.Count - 1
                Dim subGraphIdx As Integer = subgraphIdxs(si)
                If Not cidxsForEachSubgraphIdx.ContainsKey(subGraphIdx) Then cidxsForEachSubgraphIdx.Add(subGraphIdx, New List(Of Integer))
                cidxsForEachSubgraphIdx(subGraphIdx).Add(si)
            Next

            Dim mainSubGraphIdx As Integer = -1
            Dim mainSubGraphCount As Integer = -1
            For Each sgi As Integer In cidxsForEachSubgraphIdx.Keys
                ' The comparison is strict, so on a tie the subgraph enumerated first stays the
                ' main one.
                If cidxsForEachSubgraphIdx(sgi).Count > mainSubGraphCount Then
                    mainSubGraphIdx = sgi
                    mainSubGraphCount = cidxsForEachSubgraphIdx(sgi).Count
                End If
            Next

            'add to badIndexes method to prune
            Dim badCidxs As New List(Of Integer)
            For Each sgi In cidxsForEachSubgraphIdx.Keys
                If sgi <> mainSubGraphIdx Then badCidxs.AddRange(cidxsForEachSubgraphIdx(sgi))
            Next
            _badIndexes = badCidxs
            _meshCompletionState = MeshStatus.DisconnectedGraphs
            _statusMessage = badCidxs.Count.ToString + " cell(s) are not connected to the mesh."
            Return False
        End If
        Return True
    End Function

    Private Function ValidateAreaCheck() As Boolean
        ' Abs is used because the perimeter's signed area depends on its orientation.
        Dim perimArea As Double = Math.Abs(_perimeter.Area)
        Dim computedRatio As Double = _cellsTotalArea / perimArea
        ' This is a relative tolerance. For a perimeter area of 1,000,000, the cells must total
        ' between 999,999 and 1,000,001.
        If Math.Abs(1 - computedRatio) > 0.000001 Then
            _meshCompletionState = MeshStatus.CellAreaTotalError
            ' Here the 0.01 constant acts as an area fraction. With a perimeter area of 50,000,
            ' the largest cell is named only if it exceeds 500.
            If _cellMaximumArea > MinFaceLenUS * perimArea Then
                _badIndexes = New List(Of Integer) From {_cellMaximumAreaIndex}
                _statusMessage = "Total area from all cells does not match the perimeter area. Possible face errors on the perimeter of the mesh." & " Cell " & _cellMaximumAreaIndex.ToString & " is potentially bad."
            Else
                _badIndexes = New List(Of Integer)
                _statusMessage = "Total area from all cells does not match the perimeter area. Possible face errors on the perimeter of the mesh."
            End If
            Return False
        End If
        If _cellMinimumArea < 0 Then
            _meshCompletionState = MeshStatus.CellAreaTotalError
            _badIndexes = New List(Of Integer) From {_cellMinimumAreaIndex}
            _statusMessage = "Some cells have negative area. Possible face errors on the perimeter of the mesh." & " Cell " & _cellMinimumAreaIndex.ToString & " is bad."
            Return False
        End If
        Return True
    End Function

    Private Function ValidatePointInCell(badCells As List(Of Integer)) As Boolean
        If badCells.Count = 0 Then
            Return True
        Else
            _meshCompletionState = MeshStatus.CellAreaTotalError
            _badIndexes = badCells.ToList
            _statusMessage = "Some cell points were outside of their representative polygon. This can occur when breaklines haven't been enforced properly, or they're using a large cell-size."
            Return False
        End If
    End Function

    Private Function ValidateMinFaceLength() As Boolean
        Dim Badlength As New HashSet(Of Integer)
        Dim minFaceLen As Single

        'compute min face length: one millionth of the extent of the mesh, or 0.001 length units, whichever is smaller
        Dim meshWidth As Double = Math.Max(Perimeter.MaxX - Perimeter.MinX, Perimeter.MaxY - Perimeter.MinY)
        ' A mesh 5,000 units wide gives 0.005, so 0.001 is used. A mesh 200 units wide gives
        ' 0.0002.
        minFaceLen = CSng(Math.Min(1.0E-03, meshWidth / 1000000))
        For Facei As Integer = 0 To Me.Faces.Count - 1
            If Me.FaceSegment(Facei).Length < minFaceLen Then
                Dim FaceRef As Face = Me.Faces(Facei)
                'add any non-virtual cell(s) to the output
                If FaceRef.cellA <> -1 AndAlso Not CellIsVirtual(FaceRef.cellA) Then
                    Badlength.Add(FaceRef.cellA)
                End If
                If FaceRef.cellB <> -1 AndAlso Not CellIsVirtual(FaceRef.cellB) Then
                    Badlength.Add(FaceRef.cellB)
                End If
            End If
        Next

        If Badlength.Count > 0 Then
            _meshCompletionState = MeshStatus.MinFaceLenError
            _statusMessage = "Some faces were below the minimum-length constraints. (" & minFaceLen.ToString & SharedData.ShortLengthUnits & ")"
            _badIndexes = Badlength.ToList
            Return False
        Else
            'all good
            Return True
        End If
    End Function

    Private Function ValidateAllFacepointsSet() As Boolean
        For Each face In Me.Faces
            If face.fpB = -1 OrElse face.fpA = -1 Then
                _meshCompletionState = MeshStatus.UnknownError
                _statusMessage = "Unknown Error: Some facepoints were not set correctly."
                ' _badIndexes is left as earlier checks set it.
                Return False
            End If
        Next
        Return True
    End Function

    Private Function ValidateNumFacesPerCell() As Boolean
        Dim overMaxFace As New List(Of Integer)
        For i = 0 To _cells.Count - 1
            ' Virtual cells are counted too, since every cell is scanned.
            If _cells(i).Faces.Count > MAX_ALLOWED_FACE_COUNT_PER_CELL Then
                overMaxFace.Add(i)
            End If
        Next
        If overMaxFace.Count Then
            _badIndexes = overMaxFace
            _meshCompletionState = MeshStatus.MaxFacesExceeded
            _statusMessage = overMaxFace.Count.ToString + " cell(s) with more than 8 sides."
            Return False
        Else
            Return True
        End If
    End Function

#End Region

    Private Function ValidateCell(cidx As Integer) As Boolean
        ' A cell with zero or negative area fails before its topology is looked at.
        If Me.CellPolygonArea(cidx) <= 0 Then Return False

        Dim c As Cell = _cells(cidx)
        For Each fidx In c.Faces
            Dim f As Face = Faces(fidx)
            ' Every face listed on the cell must name it on one side, and both facepoints of that
            ' face must list the face back.
            If f.cellA <> cidx AndAlso f.cellB <> cidx Then
                'cell is sending or receiving me, but I'm not receiving or sending it
                Return False
            End If
            Dim fPtB As FacePoint = FacePoints(f.fpA)
            Dim fPtE As FacePoint = FacePoints(f.fpB)
            If fPtB.Faces.Contains(fidx) = False Then
                Return False
            End If
            If fPtE.Faces.Contains(fidx) = False Then
                Return False
            End If
        Next

        If Me.CellPolygon(cidx).SelfIntersects Then Return False

        Return True
    End Function

    Public Function TryAutoFix(ByRef suggestedNewCells As List(Of PointM), ByRef suggestedRemoveCells As List(Of Integer)) As Boolean
        suggestedNewCells = New List(Of PointM)
        suggestedRemoveCells = New List(Of Integer)
        If MeshCompletionState = MeshStatus.MaxFacesExceeded Then
            'first off, try to split a few big cells that have more than 8 sides

            Dim cIdxsWE8sides As New HashSet(Of Integer)
            For cidx = 0 To NonVirtualCellCount - 1
                Dim c As Cell = _cells(cidx)
                If c.Faces.Count > MAX_ALLOWED_FACE_COUNT_PER_CELL Then
                    'find largest face w/o breaklines, and add it
                    Dim largeFaces As List(Of Integer) = c.Faces.Where(Function(fidx) Faces(fidx).InternalPoints.IsNullOrEmpty).OrderByDescending(Function(fidx) Me.FaceSimpleLength(fidx)).ToList

                    'if the cell is potentially very large, then try to split it in two by adding 2 points
                    For i = 0 To Math.Min(2, largeFaces.Count) - 1
                        Dim lfidx As Integer = largeFaces(i)
                        ' The set holds face indexes, so a face shared by two over-limit cells
                        ' yields only one suggested point.
                        If cIdxsWE8sides.Contains(lfidx) = False Then
                            suggestedNewCells.Add(FaceSegment(lfidx).MidPoint)
                            cIdxsWE8sides.Add(lfidx)
                        End If
                    Next
                End If
            Next

            ' This returns True even if no point was suggested. suggestedRemoveCells is always
            ' empty here.
            Return True
        End If
        ' Any other status returns False with both lists empty.
        Return False
    End Function

    ''' <summary>Matches faces, cells up in 2D area meshes and returns index pairs</summary>
    ''' <param name="meshA">The template meshfv2d to match to.</param>
    ''' <param name="meshB">The other template meshfv2d to be matched to the minimum of them.</param>
    Public Shared Sub MatchMeshes(meshA As MeshFV2D, meshB As MeshFV2D,
                                  ByRef faceMatches As Tuple(Of Integer, Boolean)(), ByRef cellMatches As Integer())
        'Tuple of index, side:  true = meshA, false = meshB

        Dim meshUnioned As Extent = meshA.GetExtent.UnionXY(meshB.GetExtent).Ratio(1.01)   'tiny bit bigger so we don't have points existing right on border
        Dim setIndex As New SpatialIndex(Of Tuple(Of Boolean, Integer))(meshUnioned)
        ' The smaller of the two tolerances decides a match.
        Dim tol As Double = Math.Min(meshA.LengthTolerance, meshB.LengthTolerance)

        ReDim faceMatches(meshA.FaceCount - 1)
        ' Virtual cells are not matched. The array covers only the non-virtual cells of meshA.
        ReDim cellMatches(meshA.NonVirtualCellCount - 1)
        ' VB lambdas cannot capture ByRef parameters, so the arrays are copied into locals. Both
        ' names refer to the same array objects, so writes made in the parallel loops reach the
        ' caller.
        Dim faceMatchArr As Tuple(Of Integer, Boolean)() = faceMatches
        Dim cellMatchArr As Integer() = cellMatches

        'match faces
        For i As Integer = 0 To meshA.Faces.Count - 1
            setIndex.Add(meshA.FaceSegment(i).MidPoint, Tuple.Create(True, i))
        Next
        For i As Integer = 0 To meshB.Faces.Count - 1
            setIndex.Add(meshB.FaceSegment(i).MidPoint, Tuple.Create(False, i))
        Next

        'now find match
        Parallel.For(0, setIndex.Bins.Count,
        Sub(idx)
            Dim a As Tuple(Of Boolean, Integer)() = setIndex.Bins(idx).ToArray
            Dim i As Integer = 0
            While i < a.Count
                ' An A entry is tested only when a B entry sits directly after it in the same bin.
                ' A match therefore depends on the order of entries within the bin, and any other
                ' arrangement leaves the A entry unmatched.
                If a(i).Item1 AndAlso (i < a.Count - 1) AndAlso a(i + 1).Item1 = False _
                AndAlso meshA.FaceSegment(a(i).Item2).MidPoint.DistanceTo(meshB.FaceSegment(a(i + 1).Item2).MidPoint) <= tol Then
                    'a match, set the match arrays
                    faceMatchArr(a(i).Item2) = Tuple.Create(a(i + 1).Item2, True)
                    i += 1  'skip next loop (just processed inner loop too)
                ElseIf a(i).Item1 Then
                    ' A meshA entry without a partner is marked -1 with its own side flag.
                    faceMatchArr(a(i).Item2) = Tuple.Create(-1, a(i).Item1)
                End If
                i += 1
            End While
        End Sub)

        'match cells
        Dim pointIndex As New SpatialIndex(Of Tuple(Of Boolean, Integer))(meshUnioned)
        'shortcut, assume that a virtual cell on meshA does not map to any cell on meshB, so start index at 0
        For ci = 0 To meshA.NonVirtualCellCount - 1
            pointIndex.Add(meshA.Cell(ci).Point, Tuple.Create(True, ci))
        Next
        For ci = 0 To meshB.NonVirtualCellCount - 1
            pointIndex.Add(meshB.Cell(ci).Point, Tuple.Create(False, ci))
        Next

        Parallel.For(0, pointIndex.Bins.Count,
        Sub(idx)
            Dim a As Tuple(Of Boolean, Integer)() = pointIndex.Bins(idx).ToArray
            Dim i As Integer = 0
            While i < a.Count
                ' This uses the same adjacent-pair rule as for faces, applied to cell centres
                ' instead of face midpoints.
                If a(i).Item1 AndAlso (i < a.Count - 1) AndAlso a(i + 1).Item1 = False _
                AndAlso meshA.Cell(a(i).Item2).Point.DistanceTo(meshB.Cell(a(i + 1).Item2).Point) <= tol Then
                    'a match, set the match arrays
                    cellMatchArr(a(i).Item2) = a(i + 1).Item2
                    ' MeshA cells without a partner are marked -1 below.
                    i += 1 'skip next bin (just processed inner loop as well)
                ElseIf a(i).Item1 Then
                    cellMatchArr(a(i).Item2) = -1
                End If
                i += 1
            End While
        End Sub)

    End Sub

    ''' <summary>Applies breaklines - breaklines are modelled as cell-less faces with designated internal points </summary>
    ''' <param name="lines">The polyline to include in the mesh - polyline points are immediate facepoints</param>
    ''' <remarks>Polylines will be broken on cell faces if needed, and also directly on facepoints. Element polylines
    ''' can clip the same face twice, and share a face within the polyline, but cannot do anything more convoluted.
    ''' However, individual polylines are allowed to bisect the same faces, anywhere.
    ''' </remarks>
    Public Function ApplyBreaklinesOld(lines As Polyline) As Boolean
        ' No lines, or lines with no segments, count as success with the mesh unchanged.
        If lines Is Nothing OrElse lines.SegmentCount = 0 Then Return True

        'patch together facepoint to facepoint
        Dim nullFFPCount As Integer = 0
        ' The bias is passed to the magnetizing step and becomes 1 when the test flag is set.
        Dim neededBias As Single = 0.5
        'We want to have some control over bias improvements.  


        If RASD2FlowArea.EnableTestMagnetizationChanges Then neededBias = 1

        Dim facepointMapRight As Dictionary(Of Integer, Tuple(Of Integer, Integer)) = Nothing
        ' facepointMapRight is filled by this call and then used by EnforceInternalPoints.
        Dim facePointIdxsMapped As Dictionary(Of Integer, Tuple(Of Integer, Integer)) = MagnetizeFacepointsEnsureNonColinear(lines, nullFFPCount, neededBias, False, facepointMapRight)

        ' No facepoint was mapped onto the lines, so nothing is enforced or squeezed.
        If facePointIdxsMapped.Count = 0 Then Return True
        'now (fpIdx, Tuple(pLine, ptIdx)) maps a facepoint to it's new polyline point
        EnforceInternalPoints(lines, facePointIdxsMapped, facepointMapRight)

        'Freshly inserted facepoints have their faces nulled and have no cells, so we can squeeze them.
        Dim squeezed As Boolean = True
        If nullFFPCount > 0 Then squeezed = SqueezeNullFFP()

        Return squeezed
    End Function

End Class
