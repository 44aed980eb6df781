Imports RasMapperLib.Mesh
Imports RasMapperLib.TinHelpers

Partial Public Class MeshFV2D
    Inherits Feature

#Region "MeshFV2d Settings (presently hardcoded)"

#End Region

#Region "Meshing Subroutines"

    '''<remarks>Review histoirical dev version if we need to understand failed merge of naiive faces to parent linestring. This code is inferior and appears incorrect.</remarks>
    Private Sub GetNaiiveFaceSegments(baseTin As DevelopmentTin, ByRef faceSegs As PointMs, ByRef facePlineStarts As List(Of Integer))
        Dim i As Integer ' naiive triangle index
        Dim c As Integer ' point index (within points() array, not handles)

        ' get naiive circumcircles
        Dim cc As New List(Of PointM)(baseTin.Triangles.Count)
        For i = 0 To baseTin.Triangles.Count - 1
            cc.Add(baseTin.TriangleCircumcircle(i))
        Next

        ' define plines
        Dim doneWith As New BitArray(baseTin.Triangles.Count) ' all entries are defaulted to false

        ' Only the initial capacity; the list grows as segments are added.
        faceSegs = New PointMs(CInt(baseTin.Points.Count / 2.0))
        facePlineStarts = New List(Of Integer)

        ' c is the index in faceSegs where the next segment's first point lands; each segment adds
        ' two points, so facePlineStarts reads 0, 2, 4, ...
        c = 0 ' we are only adding points to the polyline (not considering vertices), so this is the plainum
        Dim lastSuperPoint As Integer = DelaunayTINFactory.SUPER_POINT_COUNT - 1
        For i = 0 To baseTin.Triangles.Count - 1
            Dim t As DevelopmentTriangle = baseTin.Triangles(i)

            Dim at0 As Integer = t.at0
            Dim at1 As Integer = t.at1
            Dim at2 As Integer = t.at2
            Dim tp0 As Integer = t.p0
            Dim tp1 As Integer = t.p1
            Dim tp2 As Integer = t.p2
            Dim p0 As PointM = cc(i)

            ' Line passing through the circumcenter of this triangle and its neighbor,
            ' only if the shared edge has no super points
            If at0 <> -1 AndAlso doneWith(at0) = False AndAlso tp0 > lastSuperPoint AndAlso tp1 > lastSuperPoint Then
                faceSegs.Add(New SegmentM(p0, cc(at0)))
                facePlineStarts.Add(c)
                c += 2
            End If

            If at1 <> -1 AndAlso doneWith(at1) = False AndAlso tp2 > lastSuperPoint AndAlso tp1 > lastSuperPoint Then
                faceSegs.Add(New SegmentM(p0, cc(at1)))
                facePlineStarts.Add(c)
                c += 2
            End If

            If at2 <> -1 AndAlso doneWith(at2) = False AndAlso tp0 > lastSuperPoint AndAlso tp2 > lastSuperPoint Then
                faceSegs.Add(New SegmentM(p0, cc(at2)))
                facePlineStarts.Add(c)
                c += 2
            End If

            doneWith(i) = True
        Next
    End Sub

    ''' <summary>
    ''' A segment is a face when it has length and its midpoint lies inside the perimeter.
    ''' </summary>
    Private Function SegmentIsFace(seg As SegmentM) As Boolean
        Return seg.Length() > 0 AndAlso _perimeter.Contains(seg.MidPoint())
    End Function

    ''' <summary>
    ''' Merge the tris
    ''' </summary>
    Private Function MergeTrianglesToPolygon(devTin As DevelopmentTin, ByVal tris As List(Of Integer)) As Polygon
        ' We already know that cell contains four triangles, so this *hack* of taking the 
        ' exterior points for each triangle should give us the polygon we are searching 
        ' for. 
        ' Save the exterior points of the polygon.
        Dim hs As New HashSet(Of Integer)(tris)
        Dim extPntHlpr As New List(Of Tuple(Of Integer, Integer))
        ' An edge is on the outline when the triangle across it is not in the set; a missing
        ' neighbour (-1) also counts as outside.
        For Each t In hs

            ' A face needs to be added iff it does not exist in tris()
            Dim tri As DevelopmentTriangle = devTin.Triangles(t)
            Dim tp0 As Integer = tri.p0
            Dim tp1 As Integer = tri.p1
            Dim tp2 As Integer = tri.p2


            ' Add the face associeted with the naiive triangle located at tri index 0 (tp0t0p1) if the triangle at index 0
            ' (tp0t0p1) does not exist in tris()
            If Not hs.Contains(tri.at0) Then
                extPntHlpr.Add(New Tuple(Of Integer, Integer)(tp0, tp1))
            End If

            ' Add the face associeted with the naiive triangle located at tri index 1 (tp1t1p2) if the triangle at index 1
            ' (tp1t1p2) does not exist in tris()
            If Not hs.Contains(tri.at1) Then
                extPntHlpr.Add(New Tuple(Of Integer, Integer)(tp1, tp2))
            End If

            ' Add the face associeted with the naiive triangle located at tri index 2 (tp2t2p0) if the triangle at index 2
            ' (tp2t2p0) does not exist in tris()
            If Not hs.Contains(tri.at2) Then
                extPntHlpr.Add(New Tuple(Of Integer, Integer)(tp2, tp0))
            End If
        Next

        ' Create array of the pairs. 
        ' Start at from LAST tuple and follow till we reach
        ' the beginning.
        Dim extPnts As New PointMs(8)

        ' Boundary edges keep each triangle's vertex order, so the chain follows Item1 to Item2.
        ' Starting at the end point of the last edge and stopping at its start point lists every
        ' boundary vertex once; the closing edge is implied.
        Dim currentTuple As Tuple(Of Integer, Integer) = extPntHlpr.Last
        Dim currentExtPnt1 As Integer = currentTuple.Item2
        Dim ept1 As Integer = currentTuple.Item1

        extPnts.Add(devTin.Points(currentExtPnt1))
        extPntHlpr.RemoveAt(extPntHlpr.Count - 1)
        Do
            If extPntHlpr.Count = 0 Then
                ' Running out of edges, or finding no edge that continues the chain, means the
                ' triangles do not form a single closed outline, for example when they are not
                ' contiguous.
                Throw New NotImplementedException
            End If
            ' Get the pair where this is the first item.
            Dim nxtTuple As Tuple(Of Integer, Integer) = extPntHlpr.FirstOrDefault(Function(tup) tup.Item1 = currentExtPnt1)

            ' Reality checking.
            If nxtTuple Is Nothing Then
                Throw New NotImplementedException
            End If

            ' Remove the first item from the list.
            extPntHlpr.Remove(nxtTuple)

            If nxtTuple.Item1 = currentExtPnt1 Then
                ' We have just removed one of the entries from the list of facePoints. 
                ' Check to see if we should stop.
                currentExtPnt1 = nxtTuple.Item2
                extPnts.Add(devTin.Points(currentExtPnt1))

                ' If added the last facepoint, then terminate.
                If currentExtPnt1 = ept1 Then
                    Exit Do
                End If
            Else
                ' We have an opposite ordering 
                currentExtPnt1 = nxtTuple.Item1
                extPnts.Add(devTin.Points(currentExtPnt1))

                ' If added the last facepoint, then terminate.
                If currentExtPnt1 = ept1 Then
                    Exit Do
                End If

            End If

        Loop While True
        Dim msCell As New Polygon(extPnts)

        ' The ring is reversed when needed so the returned polygon has a non-positive signed area.
        If msCell.Area > 0 Then msCell = msCell.Reverse
        Return msCell

    End Function
    ''' <summary>
    ''' Builds one cell per real TIN point; a face between two cells is shared by both, and a face
    ''' with only cellA set lies on the perimeter.
    ''' </summary>
    Private Sub SetCellsAndFaces(meshTIN As DevelopmentTin, perimeterDevTIN As DevelopmentTin, bufferedPerimeterDevTIN As DevelopmentTin, perimeterSpatialIndex As DistinctSpatialIndex, reportProgress As Action(Of Integer))

        '' --- Faces
        ' Each triangle knows the triangle it CW and CCW from it (if existent)
        '
        ' How to use:
        ' for each triangle we know which triangle on each side, and we know the two vertices that separate the two.
        Dim manifoldPointA As PointM, manifoldPointB As PointM

#Region "--- Faces ---"
        Dim faceSeg As SegmentM

        For ti As Integer = 0 To meshTIN.Triangles.Count - 1
            ' Progress is reported every 1000 triangles as a whole percentage, e.g. triangle 5000
            ' of 20000 reports 25.
            If ti Mod 1000 = 0 Then reportProgress.Invoke(CInt(100 * ti / meshTIN.Triangles.Count))

            Dim t As DevelopmentTriangle = meshTIN.Triangles(ti)

            ' Add each cell's sides if the cell doesn't exist
            Dim pnts As Integer() = { ' only the points (global index of points)
                                     t.p0,
                                     t.p1,
                                     t.p2
                                   }
            For pi As Integer = 0 To 2
                Dim p As Integer = pnts(pi)

                ' The first X points are excluded as super
                p -= DelaunayTINFactory.SUPER_POINT_COUNT

                ' If the point is real (not super) and the cell is empty
                If p >= 0 AndAlso _cells(p).IsInitialized = False Then

                    ' Attempt to add the cell faces
                    Dim triEdgeTris As List(Of Tuple(Of Integer, Integer, Integer)) = meshTIN.TriEdgeTri((p + DelaunayTINFactory.SUPER_POINT_COUNT), ti)

                    ' push the cell
                    Dim msCell As New Cell() With {
                        .Point = New Point2Double(meshTIN.Points(p + DelaunayTINFactory.SUPER_POINT_COUNT)), ' We only store its center point
                        .Faces = New List(Of Integer)
                    }

                    For tIndex As Integer = 0 To triEdgeTris.Count - 1
                        Dim tCCW As Integer = triEdgeTris(tIndex).Item1
                        Dim opp As Integer = triEdgeTris(tIndex).Item2 - DelaunayTINFactory.SUPER_POINT_COUNT
                        Dim tCW As Integer = triEdgeTris(tIndex).Item3

                        Dim isCcwPerimeter As Boolean = False
                        Dim isCwPerimeter As Boolean = False

                        If opp >= 0 Then
                            Dim oppCell As Cell = _cells(opp)

                            ' If a face has already been created.
                            If oppCell.IsInitialized Then
                                ' Reuse a face on the opposite cell
                                For Each c As Integer In oppCell.Faces
                                    If Faces(c).IsEitherCell(p) Then
                                        ' Face has been identified as two-sided. Save it to the list
                                        msCell.Faces.Add(c)

                                        ' When the neighbour's next CW face is one-sided, this
                                        ' cell gets a one-sided face right after the shared one;
                                        ' otherwise the shared face alone is added.
                                        Dim nxt As Integer = oppCell.NextCWFaceByGlobalIndex(c)
                                        If Faces(nxt).OtherCell(opp) <> -1 Then Exit For

                                        ' The next face of the opposite cell is one-sided, so add a one-sided face
                                        Dim f As New Face
                                        f.cellA = p

                                        ' Add the face
                                        Faces.Add(f)

                                        ' Add the face
                                        msCell.Faces.Add(Faces.Count - 1)

                                        ' Now continue to the next triangle
                                        Exit For
                                    End If
                                Next
                            Else
                                ' Add a two-sided regular face
                                Dim f As New Face
                                f.cellA = p
                                f.cellB = opp

                                faceSeg = New SegmentM(meshTIN.Points(p + DelaunayTINFactory.SUPER_POINT_COUNT),
                                                       meshTIN.Points(opp + DelaunayTINFactory.SUPER_POINT_COUNT))

                                manifoldPointA = meshTIN.TriangleCircumcircle(tCCW)
                                manifoldPointB = meshTIN.TriangleCircumcircle(tCW)

                                ' CCW
                                If Not bufferedPerimeterDevTIN.ContainsPoint(manifoldPointA) OrElse meshTIN.Triangles(tCCW).IsDeleted Then
                                    isCcwPerimeter = True
                                End If

                                ' CW
                                If Not bufferedPerimeterDevTIN.ContainsPoint(manifoldPointB) OrElse meshTIN.Triangles(tCW).IsDeleted Then
                                    isCwPerimeter = True
                                End If

                                ' The face is kept if the circumcenters are not closer than the min face tolerance,
                                ' or if either neighboring triangle is on the perimeter.
                                Dim mnLen As Double = faceSeg.Length * ActualMinFaceLengthRatio
                                If Not manifoldPointA.DistanceTo(manifoldPointB) < mnLen OrElse isCcwPerimeter OrElse isCwPerimeter Then

                                    Dim fSeg As New SegmentM(manifoldPointA, manifoldPointB)
                                    ' If both triangles are on the perimeter, use the decision segment to determine to keep or not
                                    If Not isCcwPerimeter OrElse Not isCwPerimeter OrElse SegmentIsFace(fSeg) Then

                                        ' Add the two-sided face
                                        Faces.Add(f)

                                        msCell.Faces.Add(Faces.Count - 1)

                                        ' The one-sided face is added right after the two-sided
                                        ' face whose CW end lies on the perimeter.
                                        If isCwPerimeter Then
                                            ' Add a one-sided face if its CW neighbor is on the perimeter
                                            Dim f2 As New Face
                                            f2.cellA = p
                                            Faces.Add(f2)

                                            msCell.Faces.Add(Faces.Count - 1)
                                        End If
                                    End If

                                End If
                            End If

                        End If
                    Next


                    ' Faces become an array once the cell is complete; later insertions copy to a
                    ' list and back.
                    msCell.Faces = msCell.Faces.ToArray

                    ' Add the cell to the list
                    _cells(p) = msCell

                End If
            Next
        Next
#End Region

    End Sub
    Private Sub AdHocFixPerimeterIssues(perimeterDevTIN As DevelopmentTin)
        Dim ip As PointM
        Dim f As Face

        ' Check the facepoints on the perimeter first
        For fi As Integer = 0 To Faces.Count - 1
            f = Faces(fi)
            Dim fpts As PointMs = PointsOnFace(fi)

            Dim isPerimeterError As Boolean = False

            For pi As Integer = 0 To fpts.Count - 1
                ip = fpts(pi)

                If perimeterDevTIN.ContainsPointBufferedFavorInBounds(ip, _filterToleranceTIN / 10) = False Then
                    isPerimeterError = True
                    Exit For
                End If

            Next

            If isPerimeterError Then
                ' Facepoints of the face that lies outside the perimeter
                Dim fpA As FacePoint = FacePoints(f.fpA)
                Dim fpB As FacePoint = FacePoints(f.fpB)

            End If


        Next


    End Sub
    ''' <summary>
    ''' Creates facepoints where faces meet, links each face to its facepoints per cell and copies
    ''' perimeter vertices into faces along the boundary; returns the result of validating the
    ''' problem cells.
    ''' </summary>
    Private Function SetFacepoints(perimeterSpatialIndex As DistinctSpatialIndex, perimDevTin As DevelopmentTin) As Boolean

        '' --- FacePoints
        ' for faces that don't meet at a point
        Dim pointsOnPerimeter As New Dictionary(Of Integer, PointOnPolyline)
        Dim pointsToCollapse As New List(Of Integer)
        Dim problemCells As New List(Of Integer)
        Dim minFaceLength As Single = MinAllowedFaceLength()
        ' Perimeter faces longer than 60% of the perimeter are collapsed, e.g. a perimeter of 1000
        ' allows faces up to 600.
        Dim maxAllowedFaceLength As Single = CSng(_perimeter.Length * 0.6)

        ' for each cell
        For ci As Integer = 0 To _cells.Count - 1
            Dim c As Cell = _cells(ci)

            For fi As Integer = 0 To c.Faces.Count - 1

                ' If the face hasn't been visited extend it
                ' We start CCW, and then look ahead CW to actually build out the face
                If Faces(c.Faces(fi)).GetFPPrev(ci) = -1 Then
                    ' We want to extend the facepoint
                    Dim onOpenCell As Boolean = False
                    Dim onClosedCell As Boolean
                    Dim ptOp As PointOnPolyline = Nothing
                    Dim fp As Point2Double = ComputeFPPrev(ci, fi, _perimeter, ptOp, onOpenCell, problemCells)

                    If fp.IsUndefined = False Then

                        ' push the point
                        Dim m As New FacePoint(fp)
                        Dim fpFaces As New List(Of Integer)
                        m.Faces = fpFaces
                        FacePoints.Add(m)
                        Dim fpIdx As Integer = FacePoints.Count - 1

                        ' add the face
                        Dim cellA As Integer = ci
                        Dim cA As Cell = _cells(ci)
                        Dim currentFaceIndex As Integer = c.Faces(fi)
                        Dim f As Face = Faces(currentFaceIndex)

                        f.SetFPPrev(cellA, fpIdx)
                        fpFaces.Add(currentFaceIndex)

                        ' Search CCW: We only grab unvisited facepoints in this direction
                        onClosedCell = False
                        ' Walk CCW around the facepoint through neighbouring cells, stamping it as
                        ' FPPrev on every face met. A one-sided face ends the walk at the
                        ' perimeter.
                        While True
                            If f.OtherCell(cellA) = -1 Then
                                ' End of the cell; can't advance
                                If Not onOpenCell Then problemCells.Add(ci)

                                ' The first walk reaching a perimeter face records its perimeter
                                ' position; the second uses both positions to copy the perimeter
                                ' vertices between them into the face's internal points and
                                ' removes the entry.
                                If pointsOnPerimeter.ContainsKey(currentFaceIndex) Then
                                    Dim opp As PointOnPolyline = pointsOnPerimeter.Item(currentFaceIndex)
                                    ' Both perimeter positions are needed to take the stretch
                                    ' between them; without them, perimeter post-processing is
                                    ' flagged off and validation runs on the cells found so far.
                                    If ptOp Is Nothing OrElse opp Is Nothing Then
                                        FatalPerimeterError = True
                                        Return ValidatePerimeterErrors(problemCells)
                                    End If

                                    Dim mergedPoints As New PointMs
                                    ' The CW pass gives the two positions in the opposite order,
                                    ' matching its opposite walking direction.
                                    _perimeter.PointsBetweenExclusive(ptOp, opp, mergedPoints)
                                    pointsOnPerimeter.Remove(currentFaceIndex)
                                    f.InternalPoints = mergedPoints

                                    ' Check this face for length minimum and maximum criteria
                                    ' if it is too short or too long we need to collapse it.
                                    Dim l As Double = FaceSegment(currentFaceIndex).Length
                                    ' Too short and too long perimeter faces are both queued;
                                    ' CollapseFaces runs later only if no problem cells were
                                    ' found.
                                    If l < minFaceLength Then
                                        pointsToCollapse.Add(currentFaceIndex)
                                    ElseIf l > maxAllowedFaceLength Then
                                        pointsToCollapse.Add(currentFaceIndex)
                                    End If

                                    f.SetFPPrev(cellA, fpIdx)
                                Else
                                    pointsOnPerimeter.Add(currentFaceIndex, ptOp)
                                    f.SetFPPrev(cellA, fpIdx)
                                End If

                                onClosedCell = True

                                If fpFaces.Contains(currentFaceIndex) Then
                                    Exit While
                                Else
                                    ' The CCW walk prepends and the CW walk appends, so fpFaces
                                    ' ends up ordered from the CCW end to the CW end.
                                    AddBeginning(fpFaces, currentFaceIndex)
                                    Exit While

                                End If
                            Else
                                ' Visit the next cell
                                cellA = f.OtherCell(cellA)
                                cA = _cells(cellA)

                                ' Visit the next face
                                currentFaceIndex = cA.NextCCWFaceByGlobalIndex(currentFaceIndex)
                                f = Faces(currentFaceIndex)

                                ' Meeting fpIdx again means the walk closed around an interior
                                ' facepoint; any other stamped value means two facepoints claim
                                ' the same corner.
                                Select Case f.GetFPPrev(cellA)
                                    Case fpIdx
                                        ' We've finished wrapping around a facepoint
                                        Exit While

                                    Case -1
                                        ' Unvisited facepoint.
                                        f.SetFPPrev(cellA, fpIdx)
                                        AddBeginning(fpFaces, currentFaceIndex)
                                        Continue While

                                    Case Else
                                        ' The facepoint has already been visited
                                        Throw New Exception("Something went wrong here.")
                                End Select
                            End If
                        End While

                        ' Search the next face CW -- no need to look back CCW again
                        If onClosedCell = True Then
                            cellA = ci
                            cA = _cells(ci)
                            currentFaceIndex = c.NextCWFaceByLocalIndex(fi)
                            f = Faces(currentFaceIndex)
                            f.SetFPNext(cellA, fpIdx)
                            fpFaces.Add(currentFaceIndex)

                            While True
                                ' We only grab unvisited NextCW facepoints (we've already visited the previous CCW points)
                                If f.OtherCell(cellA) = -1 Then
                                    ' End of the cell; can't advance
                                    If Not onOpenCell Then problemCells.Add(ci)

                                    If pointsOnPerimeter.ContainsKey(currentFaceIndex) Then
                                        Dim opp As PointOnPolyline = pointsOnPerimeter.Item(currentFaceIndex)

                                        Dim mergedPoints As New PointMs
                                        If ptOp Is Nothing OrElse opp Is Nothing Then
                                            FatalPerimeterError = True
                                            Return ValidatePerimeterErrors(problemCells)
                                        End If
                                        _perimeter.PointsBetweenExclusive(opp, ptOp, mergedPoints)
                                        pointsOnPerimeter.Remove(currentFaceIndex)
                                        f.InternalPoints = mergedPoints
                                        Dim l As Double = FaceSegment(currentFaceIndex).Length
                                        If l < minFaceLength Then
                                            pointsToCollapse.Add(currentFaceIndex)
                                        ElseIf l > maxAllowedFaceLength Then
                                            pointsToCollapse.Add(currentFaceIndex)
                                        End If

                                        f.SetFPNext(cellA, fpIdx)
                                    Else
                                        pointsOnPerimeter.Add(currentFaceIndex, ptOp)
                                        f.SetFPNext(cellA, fpIdx)
                                    End If

                                    If fpFaces.Contains(currentFaceIndex) Then
                                        Exit While
                                    Else
                                        fpFaces.Add(currentFaceIndex)
                                        Exit While

                                    End If
                                Else
                                    ' Visit the next cell
                                    cellA = f.OtherCell(cellA)
                                    cA = _cells(cellA)

                                    ' Visit the next face
                                    currentFaceIndex = cA.NextCWFaceByGlobalIndex(currentFaceIndex)
                                    f = Faces(currentFaceIndex)

                                    If f.GetFPNext(cellA) = fpIdx Then
                                        ' We've finished wrapping around a facepoint
                                        Exit While
                                    ElseIf f.GetFPNext(cellA) <> -1 Then
                                        ' The facepoint has already been visited
                                        Throw New Exception("Something went wrong here.")
                                    End If

                                    ' Unvisited facepoint. 
                                    f.SetFPNext(cellA, fpIdx)
                                    fpFaces.Add(currentFaceIndex)

                                End If
                            End While
                        End If

                    End If
                End If
            Next
        Next

#Region "Clean up edge facepoints, make sure we are not using zero-sided facepoints"

        ' Assuming all facepoints were correctly added... just clean up which faces we
        ' are removing for he facepoints that do not exist on the border
        For fpi As Integer = 0 To FacePoints.Count - 1
            If FacePointIsPerimeter(fpi) Then
                Dim fp As FacePoint = FacePoints(fpi)

                ' A facepoint on the perimeter must join exactly three faces; otherwise the cells
                ' on both sides of each of its faces are flagged.
                If fp.Faces.Count <> 3 Then
                    For Each fcs In fp.Faces
                        problemCells.Add(Faces(fcs).cellA)
                        problemCells.Add(Faces(fcs).cellB)
                    Next
                End If
            End If
        Next
        ' Faces are collapsed only on a mesh with no problem cells; a failure there returns False
        ' without running validation.
        If problemCells.Count = 0 Then
            If CollapseFaces(pointsToCollapse) = False Then
                Return False
            End If
        End If
#End Region

#Region "Merge points landing on the perimeter into the perimeter"

        ' Merge points that are not added... The Segments that don't
        ' intersect two or more perimeter segments should be used as facepoints
        ' The remaining segments should be compared to the perimeter and, if they
        ' intersect twice, the intermediate perimeter points should be moved into
        ' a polyline

        Dim segment As SegmentM
        Dim intersects As List(Of PointIntersect)

        For fi As Integer = 0 To Faces.Count - 1
            ' Don't deal with faces on the perimeter
            If FaceIsPerimeter(fi) Then Continue For

            segment = FaceSegment(fi)

            If Not SegmentIsFace(segment) Then Continue For

            intersects = _perimeter.GetLineIntersectionMulti(segment)

            ' Ignore intersections that just touch at one point
            ' Those points should change to facepoints, otherwise, the 
            ' earlier cell should have put them there.
            If intersects.Count <= 1 Then
                Continue For
            End If

            ' Projection onto the boundary should happen
            Dim pInc As Integer
            ' pInc is +1 or -1 and gives the direction to walk the perimeter between crossings.
            If intersects.Count > 2 Then
                pInc = _perimeter.GetTravelDirection(intersects(0).APointOnPolyline, intersects(1).APointOnPolyline, intersects(2).APointOnPolyline)
            ElseIf intersects.Count = 2 Then
                pInc = _perimeter.GetTravelDirectionShortestArc(intersects(0).APointOnPolyline, intersects(1).APointOnPolyline)
            Else
                Continue For
            End If

            ' Gather the points
            Dim mergePts As New PointMs
            For j As Integer = 0 To intersects.Count - 2
                Dim p0 As PointIntersect = intersects(j)
                Dim p1 As PointIntersect = intersects(j + 1)
                Dim pMidSegment As New SegmentM(p0.Point, p1.Point)
                Dim pMidPoint As PointM = pMidSegment.MidPoint

                ' Only stretches whose midpoint lies outside the area are replaced by the
                ' perimeter between the two crossings.
                If Not perimDevTin.ContainsPoint(pMidPoint) Then
                    ' Add the intersection point to the perimeter
                    mergePts.Add(p0.Point)
                    Dim a As Integer = p0.ASegmentIndex
                    ' The walk ends one segment before p1's segment in direction pInc. For p0 on
                    ' segment 3, p1 on segment 6 and pInc = 1, the end points B of segments 3, 4
                    ' and 5 are added.
                    Dim b As Integer = p1.ASegmentIndex - pInc

                    For k As Integer = a To b Step pInc
                        If pInc = 1 Then
                            mergePts.Add(_perimeter.Segment(k).B)
                        Else
                            mergePts.Add(_perimeter.Segment(k).A)
                        End If
                    Next

                    ' Add the intersection point to the perimeter
                    mergePts.Add(p1.Point)
                    Dim f As Face = Faces(fi)
                    If f.InternalPoints Is Nothing Then
                        f.InternalPoints = New PointMs(mergePts.Count)
                        mergePts.CopyTo(f.InternalPoints)
                        Faces(fi) = f
                    Else
                        ' Add the new points to the facepoints.
                        f.InternalPoints.AddRange(mergePts)
                    End If
                End If
            Next
        Next
#End Region

#Region "Check for internal perimeter facepoints. Reduce them"

        ' A point shared by the internal points of two faces of the same
        ' cell flags that cell.
        For cellIdx As Integer = 0 To _cells.Count - 1
            Dim meshCell As Cell = _cells(cellIdx)
            Dim seenPoints As HashSet(Of PointM) = Nothing

            For i As Integer = 0 To meshCell.Faces.Count - 1
                Dim meshFace As Face = Faces(meshCell.Faces(i))
                If meshFace.InternalPoints.IsNullOrEmpty = False Then
                    If seenPoints Is Nothing Then seenPoints = New HashSet(Of PointM)

                    Dim hasDups As Boolean = False
                    For j As Integer = 0 To meshFace.InternalPoints.Count - 1
                        Dim p As PointM = meshFace.InternalPoints(j)
                        If Not seenPoints.Contains(p) Then
                            seenPoints.Add(p)
                        Else
                            ' The facepoint already existed.
                            hasDups = True
                            Exit For
                        End If
                    Next
                    If hasDups Then
                        ' Duplicate face points. RED FLAG
                        problemCells.Add(cellIdx)
                        Exit For
                    End If

                End If
            Next

        Next

#End Region

        Return ValidatePerimeterErrors(problemCells)
    End Function
    Private Sub InternalFacepointInsertions()
        For ci As Integer = 0 To _cells.Count - 1
            ' Virtual cells are appended after all real cells, so the first virtual cell ends the
            ' loop.
            If CellIsVirtual(ci) Then Exit For
            If CellIsPerimeter(ci) Then
                Dim cellTrueArea As Double = CellPolygonArea(ci)

                ' try to insert a facepoint
                While SplitExternalCellMaintainIndexing(ci, cellTrueArea)
                    ' Nothing to do; each call inserts at most one facepoint.
                End While

            End If
        Next
    End Sub
    ''' <summary>
    ''' Attempt to insert a facepoint on a perimeter face of the cell.
    ''' </summary>
    ''' <returns>True if a facepoint was inserted.</returns>
    ''' <remarks>Picks the face internal point giving the largest expansion of the cell polygon.</remarks>
    Private Function SplitExternalCellMaintainIndexing(cIdx As Integer, cellTrueArea As Double) As Boolean


        Dim cFpList As List(Of Integer) = CellFacePoints(cIdx)
        ' If we already have eight points we can't insert another facepoint.
        If cFpList.Count >= MAX_ALLOWED_FACE_COUNT_PER_CELL Then Return False

        ' Get the area of the polygon through the cell's facepoints
        Dim splitCenterList As PointMs = New PointMs(cFpList.Select(Function(fpIdx) FacePoints(fpIdx).PointM))
        Dim cPoly As New Polygon(splitCenterList)
        Dim cPolyArea As Double = cPoly.Area
        If cPolyArea < 0 Then cPolyArea *= -1
        ' Keeps the ratios below from dividing by zero for a degenerate facepoint polygon.
        If cPolyArea = 0 Then cPolyArea = 0.000000000000001

        ' Ensure that this cell is sufficiently small to be split with internal facepoint(s).
        ' We are not considering previous areas from the split, but are evaluating from the 
        ' true cell area (computed using a polygon)
        If cellTrueArea / cPolyArea < 1.2 Then Return False
        Dim c As Cell = _cells(cIdx)

        Dim biggestExpansion As Double = Double.MinValue, biggerstId As Integer = -1, expandedFpIdx As Integer = -1

        For Each fIdx In c.Faces
            If Not FaceIsPerimeter(fIdx) Then Continue For

            Dim f As Face = Faces(fIdx)

            If Not f.InternalPoints.IsNullOrEmpty Then

                ' Get the index of the CW facepoint
                Dim nxtFpIdx As Integer = cFpList.IndexOf(f.GetFPNext(cIdx))

                ' Insert a slot for the candidate point
                splitCenterList.Insert(nxtFpIdx, Nothing)

                For piIdx As Integer = 0 To f.InternalPoints.Count - 1
                    splitCenterList(nxtFpIdx) = f.InternalPoints(piIdx)

                    Dim expandedPoly As New Polygon(splitCenterList)
                    Dim expansionArea As Double = Math.Abs(expandedPoly.Area)
                    If expansionArea > biggestExpansion Then
                        biggerstId = fIdx
                        expandedFpIdx = piIdx
                        biggestExpansion = expansionArea
                    End If
                Next

                ' Remove the candidate slot before scoring the next face
                splitCenterList.RemoveAt(nxtFpIdx)

            End If

        Next

        ' The best candidate must also enlarge the polygon to at least 1.2 times its area; with no
        ' candidate, biggestExpansion stays at Double.MinValue and this returns False.
        If 1.2 > (biggestExpansion / cPolyArea) Then Return False

        If biggerstId <> -1 Then
            InsertBoundaryFacepointMaintainIndexing(biggerstId, cIdx, expandedFpIdx)
            Return True
        End If

        Return False
    End Function
    Private Sub InsertBoundaryFacepointMaintainIndexing(fIdx As Integer, cIdx As Integer, faceInternalPtIdx As Integer)
        Dim f As Face = Faces(fIdx)
        Dim c As Cell = _cells(cIdx)

        ' Rebuild only the faces internal points between newly added internal 
        ' points and old fpNext (Insert Before old faceInternalPtIdx) 
        Dim newB As New Face(f.cellA, f.cellB)
        ' Half-housekeeping (more in a sec)
        newB.SetFPPrev(cIdx, FacePoints.Count)
        Dim oldFpNextIdx As Integer = f.GetFPNext(cIdx)
        newB.SetFPNext(cIdx, oldFpNextIdx)
        Dim oldFpNext As FacePoint = FacePoints(oldFpNextIdx)
        Dim oldfpNextLclIdx As Integer = oldFpNext.Faces.IndexOf(fIdx)
        ' The old facepoint is pointing to the new face now
        oldFpNext.Faces(oldfpNextLclIdx) = Faces.Count
        ' Gather the internal points for the new face
        If faceInternalPtIdx < f.InternalPoints.Count - 1 Then
            ' Splitting at internal point k divides the points: with [a, b, c, d] and k = 1, f
            ' keeps [a], b becomes the new facepoint and newB gets [c, d].
            newB.InternalPoints = New PointMs(f.InternalPoints.GetRange(faceInternalPtIdx + 1, f.InternalPoints.Count - faceInternalPtIdx - 1))
        End If
        Faces.Add(newB)

        ' Set a new FacePoint on the perimeter
        Dim pt As PointM = f.InternalPoints(faceInternalPtIdx)
        Dim newFp As New FacePoint(pt)
        ' The new perimeter facepoint joins only the two halves of the split face.
        newFp.Faces = New Integer() {Faces.Count - 1, fIdx}
        FacePoints.Add(newFp)
        ' Change the old face to point to the new facepoint
        f.SetFPNext(cIdx, FacePoints.Count - 1)
        ' Trim the face internal points
        If faceInternalPtIdx > 0 Then
            f.InternalPoints = New PointMs(f.InternalPoints.GetRange(0, faceInternalPtIdx))
        Else
            f.InternalPoints = Nothing
        End If
        Faces(fIdx) = f

        ' Finally insert the new face into the cell after the current one
        Dim vLclIdx As Integer = c.Faces.IndexOf(fIdx)
        Dim cFaceList As List(Of Integer) = c.Faces.ToList
        ' newB goes right after f so the cell's face list keeps the two halves next to each other
        ' in their original place.
        cFaceList.Insert(vLclIdx + 1, Faces.Count - 1)
        c.Faces = cFaceList.ToArray

        _cells(cIdx) = c

    End Sub
    Private Sub ComputeCellStatistics()

        _cellMaximumAreaIndex = -1
        _cellMinimumAreaIndex = -1
        _cellMaximumArea = 0
        ' Starting the minimum at Single.MaxValue lets the first cell set it; the maximum starts
        ' at 0, so its index stays -1 if no cell has positive area.
        _cellMinimumArea = Single.MaxValue
        _cellsTotalArea = 0

        Dim currentCellArea As Double

        For i = 0 To _cells.Count - 1

            currentCellArea = CellPolygonArea(i)

            If currentCellArea > _cellMaximumArea Then
                _cellMaximumArea = CSng(currentCellArea)
                _cellMaximumAreaIndex = i
            End If

            If currentCellArea < _cellMinimumArea Then
                _cellMinimumArea = CSng(currentCellArea)
                _cellMinimumAreaIndex = i
            End If

            _cellsTotalArea += currentCellArea
        Next

        ' Areas are summed in Double and stored as Single; with no cells this is 0 / 0 and the
        ' average becomes NaN.
        _cellAverageArea = CSng(_cellsTotalArea / _cells.Count)
    End Sub
    Private Function ComputeCellStatistics_WithPgonCheck() As List(Of Integer)

        _cellMaximumAreaIndex = -1
        _cellMinimumAreaIndex = -1
        _cellMaximumArea = 0
        _cellMinimumArea = Single.MaxValue
        _cellsTotalArea = 0
        Dim rtrnList As New List(Of Integer)
        Dim currentCellArea As Double
        Dim cellPgon As Polygon

        ' Ensure that all cells contain their circumcentered ref point.
        For i = 0 To _cells.Count - 1
            cellPgon = CellPolygon(i)
            Dim meshCell As Cell = Cell(i)
            If cellPgon.Contains(meshCell.Point.ToPointM) = False Then
                rtrnList.Add(i)
            End If
            currentCellArea = CellPolygonArea(i)

            If currentCellArea > _cellMaximumArea Then
                _cellMaximumArea = CSng(currentCellArea)
                _cellMaximumAreaIndex = i
            End If

            If currentCellArea < _cellMinimumArea Then
                _cellMinimumArea = CSng(currentCellArea)
                _cellMinimumAreaIndex = i
            End If

            _cellsTotalArea += currentCellArea
        Next

        _cellAverageArea = CSng(_cellsTotalArea / _cells.Count)
        Return rtrnList

    End Function
    ''' <summary>
    ''' Adds one virtual cell beyond each one-sided face, placed at the middle of that face.
    ''' </summary>
    Private Sub AddVirtualCells()
        Dim vCells As New List(Of Cell)
        For fi As Integer = 0 To Faces.Count - 1
            Dim f As Face = Faces(fi)
            If f.cellB = -1 Then
                ' Create a virtual cell
                Dim mPnt As Point2Double
                ' Without internal points the middle is the midpoint between the two facepoints;
                ' otherwise it is half way along the line through both facepoints and the internal
                ' points.
                If f.InternalPoints Is Nothing OrElse f.InternalPoints.Count = 0 Then
                    Dim FpA As FacePoint = FacePoints(f.fpA)
                    mPnt = FpA.Point.MidPoint(FacePoints(f.fpB).Point)
                Else
                    Dim segPts As New PointMs()
                    segPts.Add(New PointM(FacePoints(f.fpA).Point))
                    segPts.AddRange(f.InternalPoints)
                    segPts.Add(New PointM(FacePoints(f.fpB).Point))
                    mPnt = New Point2Double(segPts.PointMAtFraction(0.5))
                End If

                Dim v As New Cell(mPnt)
                v.Faces = New Integer() {fi}

                vCells.Add(v)
            End If
        Next
        Dim origCellCount As Integer = _cells.Count
        ' Virtual cells are appended after the real cells; with none, the array keeps its size.
        ReDim Preserve _cells(origCellCount + vCells.Count - 1)
        For cellIndex As Integer = origCellCount To _cells.Count - 1
            _cells(cellIndex) = vCells(cellIndex - origCellCount)
            ' Linking the face to its virtual cell leaves no face with cellB = -1, so a second
            ' call adds no cells.
            Faces(_cells(cellIndex).Faces(0)).cellB = cellIndex
        Next

    End Sub
    Private Sub SplitInternalFacepoints()
        For fi As Integer = 0 To Faces.Count - 1
            Dim f As Face = Faces(fi)
            If f.InternalPoints IsNot Nothing Then
                If f.InternalPoints.Count > 0 Then
                    Dim segPts As PointMs = f.InternalPoints

                End If
            End If
        Next

    End Sub

#End Region

#Region "Data Page Accessor Functions"
    Public Function ComputeCellSpatialIndex(skipVirtualCells As Boolean) As DistinctSpatialIndex
        ' An unreadable mesh gets the default index.
        If IsReadable = False Then Return DistinctSpatialIndex.DefaultSpatialIndex
        Dim rSi As New DistinctSpatialIndex(_extent, _cells.Count, 4096)
        ' Skipping virtual cells indexes only the real cells, under their original cell indices.
        If skipVirtualCells Then
            ' Don't add virtual cells to the index
            For i As Integer = 0 To _cells.Count - 1
                If CellIsVirtual(i) Then Continue For
                rSi.Add(CellPolygon(i), i)
            Next
        Else
            For i As Integer = 0 To _cells.Count - 1
                rSi.Add(CellPolygon(i), i)
            Next
        End If
        Return rSi
    End Function

#End Region


End Class
