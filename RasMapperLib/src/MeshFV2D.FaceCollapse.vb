' Snaps interior face points of the 2D mesh onto nearby line segments, then collapses short faces
' and compacts the face and face point lists. MagnetizeFacepointsEnsureNonColinear looks for the
' nearest segment within a radius taken from local face lengths. It accepts a move only if
' ValidateFacepointMove keeps every surrounding cell passing ArePointsConvexEnough. When that
' fails it may instead collapse the face point's shortest face through CollapseFace.
' GetAllCollapsibleFaces and GetCollapsibleFaces choose short faces, and CollapseFaces collapses
' them before SqueezeNullFFP renumbers. Faces, FacePoints and _cells are edited in place, and
' CollapseFace leaves null entries so indices stay valid until SqueezeNullFFP removes them.
Imports RasMapperLib.Utility
Imports RasMapperLib.Mesh

Partial Public Class MeshFV2D
    Inherits Feature

    'Revised encapsulated class structure

    ''' <summary>
    ''' Public face points need to stay in a place that maintains local convexivity.
    ''' </summary>
    Private Function MagnetizeFacepointsEnsureNonColinear(ByVal lines As Polyline,
                                                         ByRef collapsedFaceCount As Integer,
                                                         Optional ByVal magneticRadiusFactor As Single = 0.5,
                                                         Optional ByVal useBackoffMethod As Boolean = False,
                                                         Optional ByRef intersectionMagnetization As Dictionary(Of Integer, Tuple(Of Integer, Integer)) = Nothing) _
                                                        As Dictionary(Of Integer, Tuple(Of Integer, Integer))
        'Returns a list of face points that have been successfully magnetized
        'in tuple (Fp idx, Part index, Segment index) format

        Dim result As New Dictionary(Of Integer, Tuple(Of Integer, Integer))
        ' The ByRef dictionary is always replaced by a new one, so anything the caller passed in
        ' is dropped. It ends up keyed by face point, holding the second (part, segment) pair of
        ' the self-intersection that point was snapped to.
        intersectionMagnetization = New Dictionary(Of Integer, Tuple(Of Integer, Integer))
        ' Every segment of every part is indexed with its (part, segment) pair, so each face point
        ' below only measures distance to segments near it.
        Dim lineSI As New SpatialIndex(Of Tuple(Of Integer, Integer))(_perimeter, 4096)
        For partIdx = 0 To lines.PartsCount - 1
            For segIdx = 0 To lines.PartSegmentCount(partIdx) - 1
                lineSI.Add(lines.PartSegment(partIdx, segIdx), New Tuple(Of Integer, Integer)(partIdx, segIdx))
            Next
        Next

        ' The breakline self-intersections are gathered only under the test flag. Otherwise both
        ' variables stay Nothing, and the block that reads them is gated by the same flag.
        Dim selfIntersections As List(Of PointIntersect) = Nothing
        Dim selfIntersectSI As SpatialIndex(Of PointIntersect) = Nothing
        If RASD2FlowArea.EnableTestMagnetizationChanges Then
            selfIntersections = lines.GetAllSelfIntersections
            selfIntersectSI = New SpatialIndex(Of PointIntersect)(_perimeter, 4096)
            For i = 0 To selfIntersections.Count - 1
                Dim m As PointIntersect = selfIntersections(i)
                selfIntersectSI.AddInBounds(m.Point, m)
            Next
        End If

        collapsedFaceCount = 0

        ' Face points are moved in place in index order, so validating a later face point sees the
        ' positions of earlier moved points.
        For fpidx = 0 To FacePoints.Count - 1
            If FacePoints(fpidx).IsNull Then Continue For
            If FacePointIsPerimeter(fpidx) Then Continue For
            ' An entry can already exist because a collapse stores its result under newFpIdx,
            ' which may be a higher index that this loop has not reached yet.
            If result.ContainsKey(fpidx) Then Continue For

            Dim lenCheckFaceIdx As Integer
            Dim minFaceLen As Single = 0
            ' The shortest face's index is kept, since it is the face that gets collapsed if a
            ' plain move is rejected.
            lenCheckFaceIdx = MinLenFaceIdx(fpidx, minFaceLen)
            Dim aveFaceLen As Single = AverageFaceLen(fpidx)
            ' Example: with the shortest face 4 and the average face 10, the radius is Min(4, 5) =
            ' 4, and the default factor of 0.5 makes it 2.
            Dim magRad As Single = System.Math.Min(minFaceLen, aveFaceLen * 0.5)
            magRad *= magneticRadiusFactor
            Dim fp As FacePoint = FacePoints(fpidx)

            ' The search box is twice the radius on each side, so a segment found by the spatial
            ' index still has to pass the exact distance test below.
            Dim testExtent As New Extent(New PointM(fp.Point), magRad * 2, magRad * 2)
            Dim lines2Test = lineSI.GetElements(testExtent, True)
            If lines2Test.Count = 0 Then Continue For

            Dim minDist As Double = Double.MaxValue
            Dim minPt As PointM
            Dim minTup As Tuple(Of Integer, Integer) = Nothing
            ' Keeps the closest candidate segment; minPt is the nearest point on it, and minTup is
            ' its (part, segment) pair.
            For Each m In lines2Test
                Dim seg As SegmentM = lines.PartSegment(m.Item1, m.Item2)
                Dim relPos As SegmentM.RelativePosition = SegmentM.RelativePosition.Undefined
                Dim dist As Single = seg.DistanceToPoint(New PointM(fp.Point.X, fp.Point.Y), relPos)
                If dist < minDist Then
                    Dim pt As PointM = New PointM(fp.Point)
                    Dim d As Double = 0
                    minPt = seg.NearestPoint(pt, d)
                    minDist = dist
                    minTup = m
                End If
            Next

            ' The comparison is strict: with a radius of 2, a segment exactly 2 away leaves the
            ' face point where it is.
            If minDist < magRad Then
                'Magnetize
                Dim switchPtMeta As Tuple(Of Integer, Integer) = Nothing
                If RASD2FlowArea.EnableTestMagnetizationChanges Then
                    Dim currMinDist As Double = Double.MaxValue
                    Dim currMinDistPt As PointM
                    Dim currMinDistPtSegA As New Tuple(Of Integer, Integer)(Nothing, Nothing)
                    Dim currMinDistPtSegB As New Tuple(Of Integer, Integer)(Nothing, Nothing)
                    ' Among self-intersections in the same box, only those where either crossing
                    ' segment belongs to the nearest segment's part are kept. The one closest to
                    ' minPt, not to the face point, is picked.
                    Dim switchPts As List(Of PointIntersect) = selfIntersectSI.GetElements(testExtent, True)
                    For Each m In switchPts
                        Dim AsegPartIdx As Integer = Nothing
                        Dim AsegSegIdx As Integer = Nothing
                        Dim BsegPartIdx As Integer = Nothing
                        Dim BsegSegIdx As Integer = Nothing
                        lines.GetPartialSegmentIndex(m.ASegmentIndex, AsegPartIdx, AsegSegIdx)
                        lines.GetPartialSegmentIndex(m.BSegmentIndex, BsegPartIdx, BsegSegIdx)

                        If AsegPartIdx = minTup.Item1 OrElse BsegPartIdx = minTup.Item1 Then
                            Dim dist As Double = m.Point.DistanceTo(minPt)
                            If dist < currMinDist Then
                                currMinDist = dist
                                currMinDistPtSegA = New Tuple(Of Integer, Integer)(AsegPartIdx, AsegSegIdx)
                                currMinDistPtSegB = New Tuple(Of Integer, Integer)(BsegPartIdx, BsegSegIdx)
                                currMinDistPt = m.Point
                            End If
                        End If
                    Next

                    ' If that intersection lies within the radius of minPt, the target becomes the
                    ' intersection. Its A segment becomes the main pair and its B segment is
                    ' recorded as the switch pair.
                    If currMinDist < magRad Then
                        minPt = currMinDistPt
                        minDist = currMinDist
                        minTup = currMinDistPtSegA
                        switchPtMeta = currMinDistPtSegB
                    End If
                End If

                Dim p2d As New Point2Double(minPt)

                ' Tries positions along testSeg, which starts at the target, with fractions 0,
                ' 0.1, … 0.9. The first one that validates is taken, and a point where no fraction
                ' passes stays unmoved. This branch records no intersection entry.
                If useBackoffMethod Then
                    Dim testSeg As New SegmentM(p2d, fp.Point)
                    Dim frac As Single = 0
                    Do
                        Dim p2d2 As New Point2Double(testSeg.PointAtFraction(frac))
                        If ValidateFacepointMove(fpidx, p2d2) Then
                            fp.Point = p2d2
                            FacePoints(fpidx) = fp
                            result.Add(fpidx, New Tuple(Of Integer, Integer)(minTup.Item1, minTup.Item2))
                            Exit Do
                        End If
                        ' Rounding to one decimal keeps the steps exact, so 0.9 is still tried and
                        ' the loop makes ten attempts.
                        frac = CSng(System.Math.Round(frac + 0.1, 1))
                    Loop While frac <= 0.9
                ElseIf ValidateFacepointMove(fpidx, p2d) Then
                    fp.Point = p2d
                    FacePoints(fpidx) = fp
                    result.Add(fpidx, New Tuple(Of Integer, Integer)(minTup.Item1, minTup.Item2))
                    If switchPtMeta IsNot Nothing Then
                        intersectionMagnetization.Add(fpidx, New Tuple(Of Integer, Integer)(switchPtMeta.Item1, switchPtMeta.Item2))
                    End If
                ElseIf RASD2FlowArea.EnableTestMagnetizationChanges AndAlso
                    ValidateFacepointMoveWithFaceCollapse(fpidx, p2d, lenCheckFaceIdx) Then

                    ' Fallback under the test flag: the point moves, and its shortest face is
                    ' collapsed onto the target. Results are keyed by the surviving index with
                    ' indexer assignment, so an existing key is overwritten instead of throwing.
                    fp.Point = p2d
                    FacePoints(fpidx) = fp
                    Dim newFpIdx As Integer = Nothing
                    CollapseFace(lenCheckFaceIdx, p2d, newFpIdx)
                    ' Only collapses made here are counted; plain and backoff moves leave the
                    ' count unchanged.
                    collapsedFaceCount += 1
                    result(newFpIdx) = New Tuple(Of Integer, Integer)(minTup.Item1, minTup.Item2)
                    If switchPtMeta IsNot Nothing Then
                        intersectionMagnetization(newFpIdx) = New Tuple(Of Integer, Integer)(switchPtMeta.Item1, switchPtMeta.Item2)
                    End If
                End If

            End If

        Next

        Return result
    End Function

    ''' <summary>
    ''' Each surrounding cell's ring is rebuilt from GetFPNext on its faces in their stored order,
    ''' with the candidate put in place of this face point. One ring failing ArePointsConvexEnough
    ''' rejects the move.
    ''' </summary>
    Private Function ValidateFacepointMove(ByVal fpIdx As Integer, ByVal candidateNewPt As Point2Double) As Boolean
        Dim cells As List(Of Integer) = GetCellsAroundFacepoint(fpIdx)
        For Each c In cells
            Dim myCell As Mesh.Cell = _cells(c)
            Dim testLoc As New List(Of Point2Double)
            For Each s In myCell.Faces.Select(Function(f) Faces(f).GetFPNext(c))
                If s = fpIdx Then
                    testLoc.Add(candidateNewPt)
                Else
                    testLoc.Add(FacePoints(s).Point)
                End If
            Next
            If Not ArePointsConvexEnough(testLoc) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Tests a move that also merges the face's two endpoints into the candidate point. The cells
    ''' around both endpoints are checked, then the face length is compared with the distance
    ''' between the two cell centers.
    ''' </summary>
    Private Function ValidateFacepointMoveWithFaceCollapse(ByVal fpMoveIdx As Integer,
                                                           ByVal candidateNewPt As Point2Double,
                                                           ByVal collapseFaceIdx As Integer) As Boolean

        Dim f As FacePoint = FacePoints(fpMoveIdx)
        Dim myFace As Face = Faces(collapseFaceIdx)
        Dim myOtherFpIdx As Integer = myFace.OtherFacepoint(fpMoveIdx)
        Dim myOtherFp As FacePoint = FacePoints(myOtherFpIdx)


        Dim cells0 As List(Of Integer) = GetCellsAroundFacepoint(fpMoveIdx)
        Dim cells1 As List(Of Integer) = GetCellsAroundFacepoint(myOtherFpIdx)
        cells0.AddRange(cells1)
        ' Distinct keeps the cells shared by both endpoints, such as the two beside the face, from
        ' being tested twice.
        cells0 = cells0.Distinct.ToList

        For Each c In cells0

            If c = -1 Then
                'the fpMove and fpOther both are on the perimeter, don't support that
                Return False
            End If

            Dim myCell As Mesh.Cell = _cells(c)
            Dim testLoc As New List(Of Point2Double)
            ' Skipping the collapsed face drops one of the two merged endpoints from cells that
            ' contain it. Both endpoints map to the candidate, so it appears once in those rings.
            For Each s In myCell.Faces
                If s = collapseFaceIdx Then Continue For

                Dim nfpIdx As Integer
                nfpIdx = Faces(s).GetFPNext(c)

                If nfpIdx = fpMoveIdx OrElse nfpIdx = myOtherFpIdx Then
                    testLoc.Add(candidateNewPt)
                Else
                    testLoc.Add(FacePoints(nfpIdx).Point)
                End If
            Next
            If Not ArePointsConvexEnough(testLoc) Then
                If SharedData.DebugMode Then
                    Dim rMapper As RASMapper = SharedData.RasMapper
                    ' With no mapper, Exit Function returns the default False, so the result
                    ' matches the non-debug path.
                    If rMapper Is Nothing Then Exit Function
                    rMapper.DebugExport(New Polygon(New PointMs(testLoc.Select(Function(p2d) p2d.ToPointM))), "Not Convex Enough")
                End If
                Return False
            End If
        Next

        'Ok, for lack of a better way to handle this at this time, check
        'Whether we would be intersecting with the duct line
        Dim fA As Integer = myFace.cellA
        ' A face with a missing cell on either side is never approved for this kind of collapse.
        Dim fB As Integer = myFace.cellB

        If fA = -1 OrElse fB = -1 Then Return False

        Dim p2dA As Point2Double = _cells(fA).Point
        Dim p2dB As Point2Double = _cells(fB).Point

        ' Example: if FaceCollapseBreaklineRatio were 0.5 and the cell centers were 10 apart, only
        ' a face shorter than 5 would pass.
        If FaceSimpleLength(collapseFaceIdx) < p2dA.DistanceTo(p2dB) * (RASD2FlowArea.FaceCollapseBreaklineRatio) Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Checks all n consecutive triples of the ring, wrapping around: n−2 in the loop and two
    ''' closing triples. For four points these are (0,1,2), (1,2,3), (2,3,0) and (3,0,1). Each cross
    ''' product, cast to Single, must exceed 0.0001. Fewer than three points throws.
    ''' </summary>
    Private Function ArePointsStrictlyConvex(ByVal pts As List(Of Point2Double)) As Boolean 'pts assumed to be fp locations around a cell.  No validation done.
        If pts Is Nothing OrElse pts.Count <= 2 Then Throw New ArgumentException("This isn't a polygon")
        Dim cpTest As Func(Of Point2Double, Point2Double, Point2Double, Boolean) = Function(pt1, pt2, pt3)
                                                                                       If CSng(Utilities.Vector.CrossProduct(pt1, pt2, pt3)) <= 0.0001F Then Return False
                                                                                       Return True
                                                                                   End Function
        Dim cnt As Integer = pts.Count
        For i = 0 To cnt - 3
            If cpTest(pts(i), pts(i + 1), pts(i + 2)) = False Then
                Return False
            End If
        Next
        If cpTest(pts(cnt - 2), pts(cnt - 1), pts(0)) = False Then
            Return False
        ElseIf cpTest(pts(cnt - 1), pts(0), pts(1)) = False Then
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Uses the same n wrapped triples as ArePointsStrictlyConvex. A triple fails when its cross
    ''' product is at or below 1e-8, or when AngleBetween is at least 2.9670596, so a positive turn
    ''' can still fail. Null or fewer than three points returns False instead of throwing.
    ''' </summary>
    Private Function ArePointsConvexEnough(ByVal pts As List(Of Point2Double)) As Boolean 'pts assumed to be fp locations around a cell.  No validation done.
        'This does the same thing, but breaks the threshold into an angular one as well.
        If pts Is Nothing OrElse pts.Count <= 2 Then Return False
        Dim cpTest As Func(Of Point2Double, Point2Double, Point2Double, Boolean) = Function(pt1, pt2, pt3)
                                                                                       If CSng(Utilities.Vector.CrossProduct(pt1, pt2, pt3)) <= 0.00000001F Then Return True
                                                                                       If CSng(Utilities.Vector.AngleBetween(pt2, pt3, pt1)) >= 2.9670596F Then Return True
                                                                                       Return False
                                                                                   End Function
        Dim cnt As Integer = pts.Count
        For i = 0 To cnt - 3
            If cpTest(pts(i), pts(i + 1), pts(i + 2)) Then
                Return False
            End If
        Next
        If cpTest(pts(cnt - 2), pts(cnt - 1), pts(0)) Then
            Return False
        ElseIf cpTest(pts(cnt - 1), pts(0), pts(1)) Then
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' A face qualifies when it is shorter than the cell-center distance × ActualMinFaceLengthRatio
    ''' × heuristicFactor and both cells have more than three faces. Example: centers 10 apart,
    ''' ratio 0.2 and factor 1 accept faces under 2.
    ''' </summary>
    Private Function GetAllCollapsibleFaces(ByRef needsAnotherPass As Boolean, Optional ByVal heuristicFactor As Single = 1) As List(Of Integer)
        Dim lResult As New List(Of Integer)
        needsAnotherPass = False
        For faceIdx As Integer = 0 To Faces.Count - 1
            If FaceIsPerimeter(faceIdx) Then Continue For
            Dim face As Face = Faces(faceIdx)
            Dim fpA As FacePoint = FacePoints(face.fpA)
            Dim fpB As FacePoint = FacePoints(face.fpB)
            Dim cA As Mesh.Cell = _cells(face.cellA)
            Dim cB As Mesh.Cell = _cells(face.cellB)

            Dim faceLen As Single = fpA.Point.DistanceTo(fpB.Point)
            Dim cellLen As Single = cA.Point.DistanceTo(cB.Point)

            If faceLen < (cellLen * ActualMinFaceLengthRatio * heuristicFactor) AndAlso cA.Faces.Count > 3 AndAlso cB.Faces.Count > 3 Then
                ' A qualifying face is skipped if either of its cells or either endpoint already
                ' touches a chosen face. The chosen set then shares no cell or face point and can
                ' be collapsed as one batch. needsAnotherPass tells the caller that skipped faces
                ' remain.
                If cA.Faces.Any(Function(s) lResult.Contains(s)) OrElse
                    cB.Faces.Any(Function(s) lResult.Contains(s)) Then
                    needsAnotherPass = True
                    Continue For
                End If

                If fpA.Faces.Any(Function(s) lResult.Contains(s)) OrElse
                    fpB.Faces.Any(Function(s) lResult.Contains(s)) Then
                    needsAnotherPass = True
                    Continue For
                End If

                lResult.Add(faceIdx)
            End If
        Next
        Return lResult
    End Function

    Private Function GetCollapsibleFaces(ByVal connectedToFacepoints As List(Of Integer), Optional ByVal heuristicFactor As Single = 1) As List(Of Integer)
        ' Only faces touching the given face points are considered, each once. Faces skipped for
        ' touching an already chosen one are simply dropped, with no flag for another pass.
        Dim searchList As List(Of Integer) = connectedToFacepoints.SelectMany(Function(fp) FacePoints(fp).Faces).Distinct.ToList

        Dim lResult As New List(Of Integer)
        For Each faceIdx In searchList
            If FaceIsPerimeter(faceIdx) Then Continue For
            Dim face As Face = Faces(faceIdx)
            Dim fpA As FacePoint = FacePoints(face.fpA)
            Dim fpB As FacePoint = FacePoints(face.fpB)
            Dim cA As Mesh.Cell = _cells(face.cellA)
            Dim cB As Mesh.Cell = _cells(face.cellB)

            Dim faceLen As Single = fpA.Point.DistanceTo(fpB.Point)
            Dim cellLen As Single = cA.Point.DistanceTo(cB.Point)

            If faceLen < (cellLen * ActualMinFaceLengthRatio * heuristicFactor) AndAlso cA.Faces.Count > 3 AndAlso cB.Faces.Count > 3 Then
                If cA.Faces.Any(Function(s) lResult.Contains(s)) OrElse
                    cB.Faces.Any(Function(s) lResult.Contains(s)) Then
                    Continue For
                End If

                If fpA.Faces.Any(Function(s) lResult.Contains(s)) OrElse
                    fpB.Faces.Any(Function(s) lResult.Contains(s)) Then
                    Continue For
                End If

                lResult.Add(faceIdx)
            End If
        Next
        Return lResult
    End Function

    ''' <summary>
    ''' Collapses each listed face to its midpoint, or to its perimeter endpoint. Collapsing nulls
    ''' entries instead of removing them, so later indices in the list still point to the right
    ''' faces until SqueezeNullFFP renumbers and reports success.
    ''' </summary>
    Private Function CollapseFaces(ByVal faceList As List(Of Integer)) As Boolean
        For Each fIdx In faceList
            CollapseFace(fIdx)
        Next
        Return SqueezeNullFFP()
    End Function

    ''' <summary>
    ''' Collapses face fCollapseIdx to point collapseToPoint.  If collapseToPoint is not present, collapse is 
    ''' to the midpoint of the face unless one of the facepoints is on the perimeter.  If a facepoint is on the 
    ''' perimeter, the mesh is squared to that point to preserve perimeter integrity.  The input mesh must have 
    ''' all perimeter facepoints as the first facepoints with indices (0-PerimeterFacepointsCount-1).
    ''' </summary>
    Private Sub CollapseFace(ByVal fCollapseIdx As Integer,
                             Optional ByVal collapseToPoint As Point2Double? = Nothing,
                             Optional ByRef newFpIdx As Integer = Nothing)
        Dim fcFace As Face = Faces(fCollapseIdx)
        Dim cellA As Mesh.Cell = _cells(fcFace.cellA)
        Dim boundary As Boolean
        Dim cellB As Mesh.Cell = Nothing
        ' A cellB of −1 marks a face on the boundary; cellB is then left as Nothing, and every
        ' later cellB step is skipped.
        If fcFace.cellB = -1 Then
            boundary = True
        Else
            cellB = _cells(fcFace.cellB)
        End If

        Dim fpAIdx As Integer = fcFace.fpA
        Dim fpBIdx As Integer = fcFace.fpB
        ' A perimeter face point takes the fpA role so its index survives the merge.
        If FacePointIsPerimeter(fpBIdx) AndAlso Not FacePointIsPerimeter(fpAIdx) Then
            fpAIdx = fcFace.fpB
            fpBIdx = fcFace.fpA
        End If
        Dim fpA As FacePoint = FacePoints(fpAIdx)
        Dim fpB As FacePoint = FacePoints(fpBIdx)

        'Boundary check
        Dim nullify As Boolean = FacePointIsPerimeter(fpAIdx) OrElse FacePointIsPerimeter(fpBIdx)

        'Test block
        If TypeOf cellA.Faces Is Integer() Then
            ' An array of faces is turned into a List so Remove works, and the cell is written
            ' back to _cells so the stored cell holds that list.
            cellA.Faces = cellA.Faces.ToList
            _cells(fcFace.cellA) = cellA
        End If
        If Not boundary AndAlso TypeOf cellB.Faces Is Integer() Then
            cellB.Faces = cellB.Faces.ToList
            _cells(fcFace.cellB) = cellB
        End If

        ' Each adjoining cell loses one face, which is why the face selectors require more than
        ' three faces on both sides.
        cellA.Faces.Remove(fCollapseIdx)
        If Not boundary Then cellB.Faces.Remove(fCollapseIdx)

        Dim fpCollapsed As FacePoint
        ' An explicit point takes priority; otherwise a perimeter endpoint keeps its location.
        ' With no perimeter endpoint, (0,0)–(2,4) collapses to (1,2).
        If collapseToPoint Is Nothing OrElse Not collapseToPoint.HasValue Then
            If FacePointIsPerimeter(fpAIdx) Then
                fpCollapsed = New FacePoint(fpA.Point)
            ElseIf FacePointIsPerimeter(fpBIdx) Then
                fpCollapsed = New FacePoint(fpB.Point)
            Else
                fpCollapsed = New FacePoint(fpA.Point.MidPoint(fpB.Point))
            End If
        Else
            fpCollapsed = New FacePoint(collapseToPoint.Value)
        End If

        Dim newFaceList As New List(Of Integer)

        ' Builds the merged face ring in fpA's order. At the collapsed face, fpB's remaining faces
        ' are spliced in by stepping CCW Count−1 times from it. Example: fpA [1,5,7] and fpB
        ' [5,8,9], collapsing 5, give 1, then 8 and 9 in fpB's CCW order, then 7.
        For Each fcA In fpA.Faces
            If fcA = fCollapseIdx Then
                Dim idx = fpB.Faces.IndexOf(fCollapseIdx)
                For i = 0 To fpB.Faces.Count - 2
                    Dim newIdx = fpB.CCWFaceByLocalIndex(idx)
                    newFaceList.Add(fpB.Faces(newIdx))
                    idx = newIdx
                Next

            Else
                newFaceList.Add(fcA)
            End If
        Next
        fpCollapsed.Faces = newFaceList
        ' fpA's index survives with the merged faces, and fpB's slot is nulled rather than
        ' removed, so no other index shifts before SqueezeNullFFP.
        FacePoints(fpAIdx) = fpCollapsed
        FacePoints(fpBIdx) = FacePoint.NullFacePoint
        newFpIdx = fpAIdx
        'Now we need to invert all the fpB references in the faces at this point
        For Each faceIdx In fpCollapsed.Faces
            Dim f As Face = Faces(faceIdx)
            If f.fpA = fpBIdx Then
                f.fpA = fpAIdx
            ElseIf f.fpB = fpBIdx Then
                f.fpB = fpAIdx
            End If
            Faces(faceIdx) = f
        Next

        'If this is a facepoint that is meant to be *_________* on the perimeter, the 
        'start and end facepoints must remain the same.  Notwithstanding the
        'jagged nature of the perimeter, it should be rectangular, starting above
        'and to the west and moving clockwise to the upper east.
        If nullify Then
            Dim validationTest As Func(Of Integer, Boolean) = Function(f)
                                                                  Dim c As Integer = Faces(f).cellB
                                                                  If c = -1 Then Return True
                                                                  If CellIsVirtual(c) Then Return True
                                                                  Return False
                                                              End Function
            ' Rotates the merged list until its first and last faces each have no cellB or a
            ' virtual cellB. It stops after Count rotations if no such arrangement exists.
            Dim ci = 0
            Do Until (validationTest(newFaceList.First) AndAlso validationTest(newFaceList.Last)) OrElse ci = newFaceList.Count
                newFaceList.Add(newFaceList.First)
                newFaceList.RemoveAt(0)
                ci += 1
            Loop
        End If

        ' The face is nulled last, after every cell and face point reference to it has been
        ' removed.
        Faces(fCollapseIdx) = Face.NullFace
    End Sub
    ''' <summary>
    ''' Removes null faces and face points in two passes. Two passes are needed because face point
    ''' lists must be updated with new face indices before face points themselves are renumbered.
    ''' Faces and FacePoints are replaced only after both passes validate.
    ''' </summary>
    Private Function SqueezeNullFFP() As Boolean
        Dim brokenAddresses As New List(Of Integer) 'list of cell numbers in which a broken address was discovered
        'This situation should be handled in an exception handler
        Dim newFaces(0 To Faces.Count - Faces.Where(Function(f) f.IsNull).Count - 1) As Face
        Dim newFacePoints(0 To FacePoints.Count - FacePoints.Where(Function(fp) fp.IsNull).Count - 1) As FacePoint
        Dim offset As Integer = 0

        ' offset counts the null faces seen so far. Faces 0,1,2(null),3,4,5 renumber as 3→2, 4→3,
        ' 5→4, and faces before the first null keep their index and need no updates.
        For oldFaceIdx = 0 To Faces.Count - 1
            Dim t As Face = Faces(oldFaceIdx)
            If t.IsNull Then
                offset += 1
                Continue For
            ElseIf offset = 0 Then
                newFaces(oldFaceIdx) = t
                Continue For
            End If
            Dim newFaceIdx As Integer = oldFaceIdx - offset
            Dim cellAIdx As Integer = t.cellA
            Dim cellA As Mesh.Cell = _cells(cellAIdx)
            Dim idxA As Integer = cellA.Faces.IndexOf(oldFaceIdx)
            ' A cell or face point that lacks the face it should list records the cell indices and
            ' stops the pass. ValidateSqueezeErrors then decides whether to return False before
            ' the lists are replaced.
            If idxA = -1 Then
                brokenAddresses.Add(cellAIdx)
                Exit For
            End If
            cellA.Faces(idxA) = newFaceIdx
            Dim cellBIdx As Integer = t.cellB
            If cellBIdx <> -1 Then
                Dim cellB As Mesh.Cell = _cells(t.cellB)
                Dim idxB As Integer = cellB.Faces.IndexOf(oldFaceIdx)
                If idxB = -1 Then
                    brokenAddresses.Add(cellBIdx)
                    Exit For
                End If
                cellB.Faces(idxB) = newFaceIdx
            End If

            ' These are still old face point indices, since face points are renumbered only in the
            ' second pass; null endpoints are skipped.
            Dim fpA As Integer = t.fpA
            Dim fpB As Integer = t.fpB

            Dim fpAPt As FacePoint = FacePoints(fpA)
            Dim fpBPt As FacePoint = FacePoints(fpB)

            If Not fpAPt.IsNull Then
                Dim fpA2FaceIdx As Integer = fpAPt.Faces.IndexOf(oldFaceIdx)
                If fpA2FaceIdx = -1 Then
                    brokenAddresses.Add(cellAIdx)
                    brokenAddresses.Add(cellBIdx)
                    Exit For
                End If
                fpAPt.Faces(fpA2FaceIdx) = newFaceIdx
            End If
            If Not fpBPt.IsNull Then
                Dim fpB2FaceIdx As Integer = fpBPt.Faces.IndexOf(oldFaceIdx)
                If fpB2FaceIdx = -1 Then
                    brokenAddresses.Add(cellAIdx)
                    brokenAddresses.Add(cellBIdx)
                    Exit For
                End If
                fpBPt.Faces(fpB2FaceIdx) = newFaceIdx
            End If

            newFaces(newFaceIdx) = t

        Next

        If Not ValidateSqueezeErrors(brokenAddresses) Then Return False

        offset = 0

        ' Renumbers face points with the same offset scheme. t.Faces already holds new face
        ' indices from the first pass, which is why newFaces can be indexed by them here.
        For oldFpIdx = 0 To FacePoints.Count - 1
            Dim t As FacePoint = FacePoints(oldFpIdx)
            If t.IsNull Then
                offset += 1
                Continue For
            ElseIf offset = 0 Then
                newFacePoints(oldFpIdx) = t
                Continue For
            End If

            Dim newFpIdx As Integer = oldFpIdx - offset
            For Each faceIdx In t.Faces
                Dim f As Face = newFaces(faceIdx)
                If f.fpA = oldFpIdx Then
                    f.fpA = newFpIdx
                ElseIf f.fpB = oldFpIdx Then
                    f.fpB = newFpIdx
                Else
                    ' A face listed by a face point must name that point as one of its ends,
                    ' otherwise the squeeze throws instead of returning False.
                    Throw New Exception("Bad Face/FacePoint pointer agreement")
                End If
                newFaces(faceIdx) = f
            Next
            newFacePoints(newFpIdx) = t
        Next

        If Not ValidateSqueezeErrors(brokenAddresses) Then Return False

        ' Cells were already updated in place during the first pass; only the face and face point
        ' lists are swapped here.
        Faces = newFaces.ToList
        FacePoints = newFacePoints.ToList

        Return True
    End Function

End Class
