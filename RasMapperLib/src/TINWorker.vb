''' <summary>
''' Builds TINs by incremental Delaunay insertion inside a four-point frame, or by ear clipping. The
''' point, triangle and breakline arrays are reused between calls and can hold more slots than their
''' counts.
''' </summary>
Public Class TINWorker
    Public resizeIncrment As Integer = 100
    Dim _ptCount As Integer
    Dim _pt() As PointM
    Dim _ptData() As PtData 'parallel array to _pt()
    Dim _triangleCount As Integer
    Dim _triangle() As TinHelpers.TriangleStruct
    Dim _triangleData() As TriangleData 'parallel array to _triangle()
    Dim _breakLineEdgeCount As Integer
    Dim _breakLineEdge() As TinHelpers.EdgeStruct
    Dim _nearPointTolerance As Double = 0.0#
    Dim _deletedTriangles As New Stack(Of Integer)
    Private _trianglesToDelete As New Stack(Of Integer) 'used when addingPt
    Dim _IHEdge(10) As EdgeData 'Initially allocate memory for 11 entries; will resize as needed. Edges in the incremental hull.
    ''' <summary>
    ''' Counts restart at zero but arrays only grow, so stale entries from earlier runs stay past
    ''' the counts. Triangle arrays get three slots per expected point.
    ''' </summary>
    Private Sub Reset(pointEstimate As Integer, breakLineEdgeEstimate As Integer)
        _ptCount = 0
        _triangleCount = 0
        _breakLineEdgeCount = 0
        If _pt Is Nothing OrElse _pt.Count < pointEstimate Then
            ReDim _pt(pointEstimate)
            ReDim _ptData(pointEstimate)
        End If
        If _triangle Is Nothing OrElse _triangle.Count < pointEstimate * 3 Then
            ReDim _triangle(pointEstimate * 3)
            ReDim _triangleData(pointEstimate * 3)
        End If
        If _breakLineEdge Is Nothing OrElse _breakLineEdge.Count < breakLineEdgeEstimate Then
            ReDim _breakLineEdge(breakLineEdgeEstimate)
        End If
    End Sub
    Public Function DelaunayTIN(perimeter As Polygon, breaklines As List(Of Polyline), points As Points, maxEdgeLength As Double, nearPointTolerance As Double) As TIN
        _nearPointTolerance = nearPointTolerance
        ' Caps the snap distance at a tenth of maxEdgeLength; for example, maxEdgeLength 10 and
        ' tolerance 2 gives 1. The midpoint of an edge longer than maxEdgeLength is over
        ' maxEdgeLength/2 from its endpoints, so it never snaps back onto them.
        If _nearPointTolerance * 10.0# > maxEdgeLength Then
            _nearPointTolerance = maxEdgeLength * 0.1
        End If
        'Handle maxEdgeLength parameter by densifying the input lines/polygons 
        If maxEdgeLength < Double.MaxValue Then
            If perimeter IsNot Nothing Then
                perimeter = perimeter.Densify(maxEdgeLength)
            End If
            If breaklines IsNot Nothing Then
                For n As Integer = 0 To breaklines.Count - 1
                    breaklines(n) = breaklines(n).Densify(maxEdgeLength)
                Next
            End If
        End If
        'size the point and triangle arrays to the max number of points. Not all of these estimates will be used. That's ok.
        Dim ptIndex1 As Integer = 0
        Dim pointEstimate As Integer = 0
        If perimeter IsNot Nothing Then pointEstimate += perimeter.Count
        If breaklines IsNot Nothing Then
            For Each line In breaklines
                pointEstimate += line.Count
            Next
        End If
        ' Breakline edges come only from perimeter and breakline vertices, so their count is taken
        ' before scattered points are added.
        Dim breaklineEdgeEstimate As Integer = pointEstimate
        If points IsNot Nothing Then pointEstimate += points.Count
        Reset(pointEstimate, breaklineEdgeEstimate)

        'Use the perimeter and point extent to construct initial 2-triangle mesh
        Dim ext As Extent = Nothing
        If perimeter IsNot Nothing Then
            ext = New Extent(CType(perimeter, Feature))
        End If
        If breaklines IsNot Nothing Then
            For Each line In breaklines
                ext = utilVector.MaximumExtent(ext, line)
            Next
        End If
        If points IsNot Nothing Then
            ext = utilVector.MaximumExtent(ext, points)
        End If

        'enlarge the extent to avoid clipping issues
        Dim bigExt = ext.Ratio(3.0#)
        ' These four corners must be the first points after Reset. Later code treats indices 0 to
        ' 3 as the enclosing frame: it skips their edges when splitting and drops every triangle
        ' that uses them.
        AddPoint(New PointM(bigExt.MinX, bigExt.MaxY, 0.0#, 0.0#))
        AddPoint(New PointM(bigExt.MaxX, bigExt.MaxY, 0.0#, 0.0#))
        AddPoint(New PointM(bigExt.MinX, bigExt.MinY, 0.0#, 0.0#))
        AddPoint(New PointM(bigExt.MaxX, bigExt.MinY, 0.0#, 0.0#))

        'Add two triangles to mesh. 0=top left; 1=top right, 2=bottom left, 3=bottom right
        Dim t0 As Integer = AddTriangle(0, 3, 1)
        Dim t1 As Integer = AddTriangle(0, 2, 3)
        _triangle(t0).AdjacentTriangle(0, 3) = t1
        _triangle(t1).AdjacentTriangle(0, 3) = t0

        'add breaklines. The first point added makes a closed ring if the input is a Polygon; unclosed if the input is a Polyline
        Dim ptIndex0 As Integer = 0
        ptIndex1 = 0
        If perimeter IsNot Nothing Then
            For n As Integer = 0 To perimeter.Count - 1
                ' ptIndex1 comes back as the reused vertex index when the point snaps. So a ring
                ' whose last vertex repeats the first within _nearPointTolerance closes onto the
                ' first vertex instead of adding a copy.
                DelaunayInsertPoint(perimeter.PointM(n), ptIndex1)
                If n > 0 Then
                    AddBreakLineEdge(ptIndex1, ptIndex0)
                End If
                ptIndex0 = ptIndex1
            Next
        End If

        If breaklines IsNot Nothing Then
            For Each line In breaklines
                For n As Integer = 0 To line.Count - 1
                    DelaunayInsertPoint(line.PointM(n), ptIndex1)
                    If n > 0 Then
                        AddBreakLineEdge(ptIndex1, ptIndex0)
                    End If
                    ptIndex0 = ptIndex1
                Next
            Next
        End If

        'Add (regular points). These must be inserted with nextBreaklineIndex=-1
        If points IsNot Nothing Then
            For n As Integer = 0 To points.Count - 1
                DelaunayInsertPoint(points.PointM(n))
            Next
        End If

        'Densify the triangles
        'break any triangle edges (other than breaklines) that are too long.
        Dim splitEdge As Boolean
        Do
            splitEdge = False
            'walk through the triangles, split edges longer than maxEdgeLength
            For ndxt As Integer = 0 To _triangleCount - 1
                For i As Integer = 0 To 2
                    Dim i0 = _triangle(ndxt).EdgePoint0(i)
                    Dim i1 = _triangle(ndxt).EdgePoint1(i)
                    'we'll assume the original 4 points were larger than the current maxEdgeLength so skip them. 
                    If i0 > 3 AndAlso i1 > 3 AndAlso _pt(i0).DistanceTo(_pt(i1)) > maxEdgeLength Then
                        Dim seg As Segment
                        seg.Assign(_pt(i0), _pt(i1))
                        Dim newPt = seg.PtAtFraction(0.5)
                        If DelaunayInsertPoint(newPt) Then
                            splitEdge = True
                        End If
                    End If
                Next
            Next
        Loop While splitEdge

        'we won't split breakline segments shorter than 1/10 maxLength.
        'this prevents splitting segments forever when the intersection of 
        'two chains is denser than maxLength.
        Dim minLength = maxEdgeLength * 0.1
        Do
            splitEdge = False
            'walk through the breakline edges, split those that are not a triangle edge
            For ndx As Integer = 0 To _breakLineEdgeCount - 1
                Dim i0 = _breakLineEdge(ndx).p0
                Dim i1 = _breakLineEdge(ndx).p1
                If _pt(i0).DistanceTo(_pt(i1)) > minLength Then
                    Dim ndxTriangle = FindTriangleWithEdge(i0, i1)
                    If ndxTriangle = -1 Then
                        Dim seg As Segment
                        seg.Assign(_pt(i0), _pt(i1))
                        Dim newPt = seg.PtAtFraction(0.5)
                        Dim newPtNdx As Integer
                        DelaunayInsertPoint(newPt, newPtNdx)
                        If newPtNdx <> i0 AndAlso newPtNdx <> i1 Then
                            _breakLineEdge(ndx).p1 = newPtNdx
                            AddBreakLineEdge(i1, newPtNdx)
                            splitEdge = True
                        End If
                    End If
                End If
            Next
        Loop While splitEdge

        'Remove extra points and triangles
        RemoveExternalPointsAndTriangles(perimeter)

        'Create and return the completed TIN
        Return New TIN(_ptCount, _pt, _triangleCount, _triangle)
    End Function

    Private Function FindTriangleContainingPt(pt As PointM) As Integer
        ' Static keeps the last found triangle between calls, so points inserted near each other
        ' need only short walks.
        Static currentTriangle As Integer = 0
        If currentTriangle < 0 Then currentTriangle = 0 'This will happen if the user specified initial triangle is removed.
        If currentTriangle > _triangleCount - 1 Then currentTriangle = 0 'just being careful here
        Dim i As Integer = 0
        Do
            ' A negative cross product puts pt right of the edge, outside this counterclockwise
            ' triangle, so the walk steps across that edge. A point on an edge counts as inside.
            ' The walk gives up with -1 after _triangleCount steps or when it leaves the mesh.
            If CrossProduct(_pt(_triangle(currentTriangle).p0), _pt(_triangle(currentTriangle).p1), pt) < 0.0# Then
                currentTriangle = _triangle(currentTriangle).at0
            ElseIf CrossProduct(_pt(_triangle(currentTriangle).p1), _pt(_triangle(currentTriangle).p2), pt) < 0.0# Then
                currentTriangle = _triangle(currentTriangle).at1
            ElseIf CrossProduct(_pt(_triangle(currentTriangle).p2), _pt(_triangle(currentTriangle).p0), pt) < 0.0# Then
                currentTriangle = _triangle(currentTriangle).at2
            Else
                Return currentTriangle
            End If
            i += 1
        Loop Until currentTriangle = -1 Or i = _triangleCount
        Return -1
    End Function
    Private Function CrossProduct(a As PointM, b As PointM, c As PointM) As Double
        Dim vx = b.X - a.X
        Dim vy = b.Y - a.Y
        Dim wx = c.X - a.X
        Dim wy = c.Y - a.Y
        Return vx * wy - vy * wx
    End Function
    Private Function FindTriangleWithPt(p As Integer) As Integer
        Static currentTriangle As Integer = 0
        If currentTriangle < 0 Then currentTriangle = 0 'This will happen if the user specified initial triangle is removed.
        If currentTriangle > _triangleCount - 1 Then currentTriangle = 0 'just being careful here
        Dim i As Integer = 0
        Do
            'return if _triangle p0, p1 or p2 is p
            If _triangle(currentTriangle).p0 = p OrElse _triangle(currentTriangle).p1 = p OrElse _triangle(currentTriangle).p2 = p Then Return currentTriangle
            If CrossProduct(_pt(_triangle(currentTriangle).p0), _pt(_triangle(currentTriangle).p1), _pt(p)) < 0.0# Then
                currentTriangle = _triangle(currentTriangle).at0
            ElseIf CrossProduct(_pt(_triangle(currentTriangle).p1), _pt(_triangle(currentTriangle).p2), _pt(p)) < 0.0# Then
                currentTriangle = _triangle(currentTriangle).at1
            ElseIf CrossProduct(_pt(_triangle(currentTriangle).p2), _pt(_triangle(currentTriangle).p0), _pt(p)) < 0.0# Then
                currentTriangle = _triangle(currentTriangle).at2
            Else
                Return currentTriangle 'point is inside this triangle
            End If
            i += 1
        Loop Until currentTriangle = -1 Or i = _triangleCount
        Return -1
    End Function
    Private Function FindTriangleWithEdge(p0 As Integer, p1 As Integer) As Integer
        Dim t As Integer = FindTriangleWithPt(p0) 'any triangle containing p0
        If t = -1 Then Return t
        If _triangle(t).p0 = p1 OrElse _triangle(t).p1 = p1 OrElse _triangle(t).p2 = p1 Then Return t
        Dim tNext As Integer = t
        ' Rotates clockwise around p0 by crossing the edge that starts at p0 in each
        ' counterclockwise triangle, and stops after a full turn back to t.
        Do
            'Find the next triangle attached to p0 going clockwise
            'Check for p1 in new t
            If _triangle(tNext).p0 = p0 Then
                tNext = _triangle(tNext).at0
            ElseIf _triangle(tNext).p1 = p0 Then
                tNext = _triangle(tNext).at1
            Else
                tNext = _triangle(tNext).at2
            End If
            If _triangle(tNext).p0 = p1 OrElse _triangle(tNext).p1 = p1 OrElse _triangle(tNext).p2 = p1 Then Return tNext
        Loop Until t = tNext
        'if we get here the pts are not connected by a triangle side.
        Return -1
    End Function
    Private Function DelaunayInsertPoint(pt As PointM, Optional ByRef ptIndex As Integer = 0) As Boolean
        Dim p0, p1 As Integer
        Dim triangle As Integer = FindTriangleContainingPt(pt)
        ptIndex = -1
        ' A point within _nearPointTolerance of a corner of its containing triangle reuses that
        ' vertex. Its Z and M replace the stored values unless NaN, and no triangle changes.
        If pt.DistanceTo(_pt(_triangle(triangle).p0)) < _nearPointTolerance Then
            ptIndex = _triangle(triangle).p0
        ElseIf pt.DistanceTo(_pt(_triangle(triangle).p1)) < _nearPointTolerance Then
            ptIndex = _triangle(triangle).p1
        ElseIf pt.DistanceTo(_pt(_triangle(triangle).p2)) < _nearPointTolerance Then
            ptIndex = _triangle(triangle).p2
        End If
        If ptIndex >= 0 Then 'We are on a point
            If Not Double.IsNaN(pt.Z) Then _pt(ptIndex).Z = pt.Z
            If Not Double.IsNaN(pt.M) Then _pt(ptIndex).M = pt.M
            Return False 'We didn't insert anything
        End If
        'See this for example: http: //www.uff.br/cgtea/proceedings/papers/74.pdf

        ptIndex = AddPoint(pt)
        ' The containing triangle is always removed. Neighbours are then removed while their
        ' circumcircle contains pt, spreading outward from each removed triangle.
        _trianglesToDelete.Push(triangle) 'start with the containing triangle
        Do While _trianglesToDelete.Count
            triangle = _trianglesToDelete.Pop
            DeleteTriangle(triangle)
            CheckTriangle(_triangle(triangle).at0, pt) 'New code for Locks measurement tool - delaunay insert recursion was ending too early
            CheckTriangle(_triangle(triangle).at1, pt)
            CheckTriangle(_triangle(triangle).at2, pt)
        Loop
        'We have now deleted the triangles that need to change. Connect the bounding edges to the new pt.
        Dim IHEdgeCount As Integer = 0
        For Each triangle In _deletedTriangles
            For i As Integer = 0 To 2
                Dim adjacentTriangle As Integer = _triangle(triangle).AdjacentTriangle(i)
                ' An edge is on the cavity boundary when the triangle across it is kept, or when
                ' there is none (the outer edge of the mesh). atOut keeps that neighbour so the
                ' new triangle can be linked back to it.
                If adjacentTriangle = -1 OrElse Not _triangleData(adjacentTriangle).deleted Then
                    If IHEdgeCount = _IHEdge.Count Then
                        ReDim Preserve _IHEdge(IHEdgeCount + 10)
                    End If
                    _IHEdge(IHEdgeCount).p0 = _triangle(triangle).EdgePoint0(i)
                    _IHEdge(IHEdgeCount).p1 = _triangle(triangle).EdgePoint1(i)
                    'edge p0-p1 is part of the incremental hull. 
                    'These triangles still use the edge. New (inserted) triangles will be built from _IHEdge(i).p0 to p1 and newOwner.
                    _IHEdge(IHEdgeCount).atOut = adjacentTriangle
                    IHEdgeCount += 1
                End If
            Next
        Next

        'create new triangles
        For n As Integer = 0 To IHEdgeCount - 1
            p0 = _IHEdge(n).p0
            p1 = _IHEdge(n).p1
            triangle = AddTriangle(p0, p1, ptIndex)
            _triangle(triangle).at0 = _IHEdge(n).atOut
            If _triangle(triangle).at0 >= 0 Then _triangle(_triangle(triangle).at0).AdjacentTriangle(p0, p1) = triangle
            _IHEdge(n).atIn = triangle
            _ptData(p0).triRight = triangle
            _ptData(p1).triLeft = triangle
        Next

        'Link the other side of the new triangle to adjacent triangles 
        For n As Integer = 0 To IHEdgeCount - 1
            p0 = _IHEdge(n).p0
            p1 = _IHEdge(n).p1
            triangle = _IHEdge(n).atIn
            ' Each hull edge p0->p1 stored its new triangle as triRight of p0 and triLeft of p1.
            ' So the neighbour across p1-new is the triangle whose edge starts at p1, and the one
            ' across new-p0 is the triangle whose edge ends at p0. The loop above must fill both
            ' first.
            _triangle(triangle).at1 = _ptData(p1).triRight
            _triangle(triangle).at2 = _ptData(p0).triLeft
        Next
        Return True

    End Function
    Private Sub CheckTriangle(at As Integer, pt As PointM)
        If at = -1 Then Return
        If _triangleData(at).deleted Then Return
        If _triangleData(at).circumcircle.ContainsPoint(pt) Then
            _trianglesToDelete.Push(at)
        End If
    End Sub

    Private Structure PtData
        Public triLeft As Integer
        Public triRight As Integer
        Public finalIndex As Integer
    End Structure
    Private Structure TriangleData
        Public circumcircle As circle
        Public deleted As Boolean
        Public finalIndex As Integer
    End Structure
    ''' <summary>
    ''' _ptData grows together with _pt so the two stay parallel.
    ''' </summary>
    Private Function AddPoint(pt As PointM) As Integer
        If _ptCount = _pt.Count Then
            ReDim Preserve _pt(_ptCount + resizeIncrment)
            ReDim Preserve _ptData(_ptCount + resizeIncrment)
        End If
        _pt(_ptCount) = pt
        _ptCount += 1
        Return _ptCount - 1
    End Function
    Private Structure EdgeData
        Public p0 As Integer
        Public p1 As Integer
        Public atOut As Integer
        Public atIn As Integer
    End Structure
    Private Function AddTriangle(p0 As Integer, p1 As Integer, p2 As Integer) As Integer
        Dim tNdx As Integer
        ' Deleted slots are refilled before the arrays grow. Until
        ' RemoveExternalPointsAndTriangles compacts them, _triangleCount counts slots, not live
        ' triangles.
        If _deletedTriangles.Count Then
            tNdx = _deletedTriangles.Pop
        Else
            tNdx = _triangleCount
            If _triangleCount = _triangle.Count Then
                ReDim Preserve _triangle(_triangleCount + resizeIncrment), _triangleData(_triangleCount + resizeIncrment)
            End If
            _triangleCount += 1
        End If
        _triangle(tNdx).AssignPoints(p0, p1, p2)
        _triangleData(tNdx).circumcircle.Compute(_pt(p0), _pt(p1), _pt(p2))
        _triangleData(tNdx).deleted = False
        Return tNdx
    End Function
    ''' <summary>
    ''' Only marks the slot. Its points and neighbours stay readable until AddTriangle refills it,
    ''' and DelaunayInsertPoint relies on that.
    ''' </summary>
    Private Sub DeleteTriangle(t As Object)
        _deletedTriangles.Push(t)
        _triangleData(t).deleted = True
    End Sub

    Private Sub AddBreakLineEdge(p0 As Integer, p1 As Integer)
        If _breakLineEdgeCount = _breakLineEdge.Count Then
            ReDim Preserve _breakLineEdge(_breakLineEdgeCount + resizeIncrment)
        End If
        _breakLineEdge(_breakLineEdgeCount).AssignPts(p0, p1)
        _breakLineEdgeCount += 1
    End Sub
    Private Sub RemoveExternalPointsAndTriangles(perimeter As Polygon)
        Dim finalTriangleCount = 0
        'label inside triangles and delete outside triangles.
        For n As Integer = 0 To _triangleCount - 1
            'remove triangles attached to the original 4 enclosing triangle points
            If _triangle(n).p0 < 4 Or _triangle(n).p1 < 4 Or _triangle(n).p2 < 4 Then
                _triangleData(n).deleted = True
            Else
                ' Other triangles are kept when there is no perimeter or their centroid lies inside it. Kept
                ' ones get final indices in ascending order, so finalIndex never exceeds n.
                Dim x = (_pt(_triangle(n).p0).X + _pt(_triangle(n).p1).X + _pt(_triangle(n).p2).X) / 3.0#
                Dim y = (_pt(_triangle(n).p0).Y + _pt(_triangle(n).p1).Y + _pt(_triangle(n).p2).Y) / 3.0#
                If perimeter Is Nothing OrElse perimeter.Contains(x, y) Then
                    _triangleData(n).deleted = False
                    _triangleData(n).finalIndex = finalTriangleCount
                    finalTriangleCount += 1
                Else
                    _triangleData(n).deleted = True
                End If
            End If
        Next

        'set final point index to 0 for all active points.
        For n As Integer = 0 To _ptCount - 1
            _ptData(n).finalIndex = 0
        Next

        'count the remaining triangles that reference each point
        For n As Integer = 0 To _triangleCount - 1
            If Not _triangleData(n).deleted Then
                _ptData(_triangle(n).p0).finalIndex += 1
                _ptData(_triangle(n).p1).finalIndex += 1
                _ptData(_triangle(n).p2).finalIndex += 1
            End If
        Next
        'set point index so it equals _pt() array index after removing all the unreferenced points
        Dim finalPointCount = 0
        ' For example, reference counts 0, 2, 0, 5 become final indices -1, 0, -1, 1. The four
        ' frame corners always end at -1, since every triangle using them was dropped.
        For n As Integer = 0 To _ptCount - 1
            If _ptData(n).finalIndex = 0 Then   'Don't test < 1 in case we have a negative number
                'point has no triangle. mark for deletion
                _ptData(n).finalIndex = -1 'mark the pt data as no longer needed.
            Else
                'point is still active
                _ptData(n).finalIndex = finalPointCount 'triangles refer to points in the final _pt() after adjustment below.
                finalPointCount += 1
            End If
        Next
        'move the points to the index assigned in the code block above. Note that finalIndex <= n
        For n As Integer = 0 To _ptCount - 1
            If _ptData(n).finalIndex >= 0 Then
                Dim i = _ptData(n).finalIndex
                ' Copying forward in place works because each target slot is at or below its
                ' source, and sources below n have already been moved.
                _pt(i) = _pt(n)
            End If
        Next
        'now _pt() is properly re-indexed
        _ptCount = finalPointCount

        'adjust pt indexes in the _triangle() array.
        For n As Integer = 0 To _triangleCount - 1
            If Not _triangleData(n).deleted Then
                Dim t = _triangleData(n).finalIndex
                _triangle(t) = _triangle(n)
                _triangle(t).p0 = _ptData(_triangle(n).p0).finalIndex
                _triangle(t).p1 = _ptData(_triangle(n).p1).finalIndex
                _triangle(t).p2 = _ptData(_triangle(n).p2).finalIndex
                ' Neighbour indices refer to the old numbering, so they are cleared rather than
                ' carried into the TIN.
                _triangle(t).at0 = -1
                _triangle(t).at1 = -1
                _triangle(t).at2 = -1
            End If
        Next
        'now the triangles are reindexed to remove all the unused and inactive ones.
        _triangleCount = finalTriangleCount

    End Sub
    'tolerance Is in units of the DEM
    Public Function EarClipPolygonTIN(polygon As Polygon, Optional filterTolerance As Double = 0.1) As TIN
        'In this routine linked list item value contain the index of the _pt() array.
        If polygon.Count < 3 Then Return Nothing
        polygon = polygon.FilterXY(filterTolerance)
        Reset(polygon.Count, 0)
        Dim linkedList = New LinkedList(Of Integer) 'every point added to the triangle is removed from the linked list

        'Put the 0-based polygon points in array to _pt() array.
        'keep indexes in the linked list
        Dim pt As PointM
        ' The last polygon vertex is left out; LLNext and LLPrevious wrap around the list ends to
        ' close the ring.
        For n As Integer = 0 To polygon.Count - 2
            linkedList.AddLast(n)
            pt.Assign(polygon.X(n), polygon.Y(n), polygon.Z(n), polygon.M(n))
            AddPoint(pt)
        Next
        Dim current = linkedList.First
        Dim sameCount As Integer = -1

        ' sameCount holds the list size seen at the last visit to First. If the size is unchanged,
        ' a whole pass removed no ear and Nothing is returned; for example, 6 nodes at two visits
        ' to First.
        Do While linkedList.Count <> 3
            If current Is linkedList.First Then
                If sameCount = linkedList.Count Then
                    Return Nothing
                Else
                    sameCount = linkedList.Count
                End If
            End If
            Dim previous = LLPrevious(current, linkedList)
            Dim [next] = LLNext(current, linkedList)
            Dim pPrevious = previous.Value
            Dim pCurrent = current.Value
            Dim pNext = [next].Value
            ' current is an ear candidate when next is not left of previous->current, meaning a
            ' convex or straight corner of a clockwise ring.
            If Not CLeftOfAB(pPrevious, pCurrent, pNext) Then
                Dim temp = LLNext([next], linkedList)
                Dim pNotInTriangle = False
                ' pNotInTriangle turns True when any other remaining vertex lies strictly inside
                ' the candidate triangle, and that blocks clipping it.
                Do While temp IsNot previous AndAlso pNotInTriangle = False
                    pNotInTriangle = PointInTriangle(_pt(temp.Value), pPrevious, pCurrent, pNext)
                    temp = LLNext(temp, linkedList)
                Loop
                If Not pNotInTriangle Then
                    ' The order previous, next, current turns a clockwise corner into a
                    ' counterclockwise triangle, matching the Delaunay mesh.
                    AddTriangle(pPrevious, pNext, pCurrent)
                    linkedList.Remove(current)
                End If
            End If
            current = [next]
        Loop
        'Only three points are left, which define the last triangle.
        If linkedList.Count = 3 Then
            ' First, Last, First.Next applies the same reversal to the final three nodes.
            AddTriangle(linkedList.First.Value, linkedList.Last.Value, linkedList.First.Next.Value)
            Return New TIN(_ptCount, _pt, _triangleCount, _triangle)
        Else
            Return Nothing
        End If
    End Function
    Private Function LLPrevious(lln As LinkedListNode(Of Integer), ll As LinkedList(Of Integer)) As LinkedListNode(Of Integer)
        If lln.Previous Is Nothing Then Return ll.Last Else Return lln.Previous
    End Function
    Private Function LLNext(lln As LinkedListNode(Of Integer), ll As LinkedList(Of Integer)) As LinkedListNode(Of Integer)
        If lln.Next Is Nothing Then Return ll.First Else Return lln.Next
    End Function
    Private Function CLeftOfAB(a As Integer, b As Integer, c As Integer) As Boolean
        Dim vx = _pt(b).X - _pt(a).X
        Dim vy = _pt(b).Y - _pt(a).Y
        Dim wx = _pt(c).X - _pt(a).X
        Dim wy = _pt(c).Y - _pt(a).Y
        Return vx * wy - vy * wx > 0.0#    'left of line AB when Z(cross product) > 0
    End Function
    Private Function PointInTriangle(pt As PointM, p0 As Integer, p1 As Integer, p2 As Integer) As Boolean
        Dim v0x = _pt(p1).X - _pt(p0).X
        Dim v0y = _pt(p1).Y - _pt(p0).Y
        Dim v1x = _pt(p2).X - _pt(p0).X
        Dim v1Y = _pt(p2).Y - _pt(p0).Y
        Dim v2x = pt.X - _pt(p0).X
        Dim v2y = pt.Y - _pt(p0).Y
        Dim axy = v0x * v0x + v0y * v0y
        Dim bxy = v0x * v1x + v0y * v1Y
        Dim cxy = v0x * v2x + v0y * v2y
        Dim dxy = v1x * v1x + v1Y * v1Y
        Dim exy = v1x * v2x + v1Y * v2y
        ' For collinear corners this divides by zero, making u and v infinite or NaN. The test
        ' then returns False, so such a triangle never blocks clipping.
        Dim denom As Double = 1.0# / (axy * dxy - bxy * bxy)
        Dim u As Double = (dxy * cxy - bxy * exy) * denom
        Dim v As Double = (axy * exy - bxy * cxy) * denom
        ' The strict comparisons let vertices lying on the triangle's edges through.
        If u > 0.0# AndAlso v > 0.0# AndAlso u + v < 1.0# Then Return True Else Return False
    End Function
End Class
