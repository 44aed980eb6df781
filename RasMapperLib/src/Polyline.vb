' Holds a line as an ordered list of PointM vertices, inherited from Points, optionally split into
' parts by a list of ascending part start indexes. Segments are not stored. Segment(i) builds them
' from consecutive vertices, and _segmentPointAIndex maps a global segment number to its first
' vertex so that no segment bridges two parts. Part starts must be set after the points, because
' building that map reads the point count; the constructors and FromBuffers keep that order.
' Almost every editing method returns a new Polyline. Distances along the line ("stations") drive
' the nearest-point, splitting, subsection and tick-drawing code. Length, centroid,
' self-intersections and the part-to-first-segment table are cached on first use.
Imports System.Drawing

''' <summary>
''' The part lookups below (GetPartIndex, PointCountInPart, GetPartialSegmentIndex) assume that
''' _partStartIndex is in ascending order.
''' </summary>
Public Class Polyline
    Inherits Points
    Implements ISegments
    ''' <summary>
    ''' Every call returns the same shared instance with no points, so IsValid is False for it.
    ''' </summary>
    Public Shared Function NullPolyline() As Polyline
        Return _nullPolyline
    End Function
    ''' <summary>
    ''' A Nothing reference counts as invalid, so callers need no separate null check.
    ''' </summary>
    Public Shared Function IsValidPolyline(pline As Polyline) As Boolean
        If pline Is Nothing Then Return False
        Return pline.IsValid()
    End Function
    ''' <summary>
    ''' Only the vertex count is checked. Parts, duplicate vertices and zero-length segments do not
    ''' affect the result, so a multi-part line whose parts have one point each still passes if it
    ''' has two or more points in total.
    ''' </summary>
    Public Overridable Function IsValid() As Boolean
        If [Count] < 2 Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Compares only the X and Y of each vertex with the next one by flat index, so the last vertex
    ''' of one part is also compared with the first vertex of the next part. On a hit, dupIdx
    ''' receives the index of the second point of the pair. It is left unchanged when the method
    ''' returns False.
    ''' </summary>
    Public Overridable Function HasConsecutiveIdenticalPoints(Optional ByRef dupIdx As Integer = -1) As Boolean
        If Not IsValid() Then Return False
        For i As Integer = 1 To [Count] - 1
            Dim pt1 As PointM = PointM(i - 1)
            Dim pt2 As PointM = PointM(i)
            If pt1.EqualXY(pt2) Then
                dupIdx = i
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Works like HasConsecutiveIdenticalPoints but uses DistanceTo with a strict "&lt;". Two
    ''' points exactly tol apart are therefore not reported, and no index is returned.
    ''' </summary>
    Public Overridable Function HasConsecutiveNearybyPoints(Optional tol As Double = 0.00001) As Boolean
        If Not IsValid() Then Return False
        For i As Integer = 1 To [Count] - 1
            Dim pt1 As PointM = PointM(i - 1)
            Dim pt2 As PointM = PointM(i)
            If pt1.DistanceTo(pt2) < tol Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Leaves every field at its default. It is used for derived types and for the shared empty
    ''' instance pattern.
    ''' </summary>
    Protected Sub New()
    End Sub
    ''' <summary>
    ''' Creates a single-part line. _partStartIndex and _segmentPointAIndex stay Nothing, so segment
    ''' i runs from vertex i to vertex i+1.
    ''' </summary>
    Public Sub New(pointMs As PointMs)
        MyBase.New(pointMs)
    End Sub
    ''' <summary>
    ''' A Nothing list gives a single-part line. Otherwise the list is turned into an array, which
    ''' InitializePartStarts copies again, so later changes to the caller's list do not reach this
    ''' line.
    ''' </summary>
    Public Sub New(pointMs As PointMs, partStartIndex As IList(Of Integer))
        MyBase.New(pointMs)
        If partStartIndex Is Nothing Then
            InitializePartStarts(Nothing)
            Return
        End If
        InitializePartStarts(partStartIndex.ToArray())
    End Sub
    ''' <summary>
    ''' Accepts an array of part starts. The array is copied in InitializePartStarts, so the caller
    ''' may reuse it.
    ''' </summary>
    Public Sub New(pointMs As PointMs, partStartIndex As Integer())
        MyBase.New(pointMs)
        InitializePartStarts(partStartIndex)
    End Sub
    ''' <summary>
    ''' Adopts the given points through the base buffer override and keeps the line single-part. The
    ''' segment count is simply the point count minus one.
    ''' </summary>
    Public Shared Function FromBuffers(points As IList(Of PointM)) As Polyline
        Dim pline As New Polyline(New PointMs())
        pline.OverrideBuffersAndReinitialize(points)
        pline._segmentCount = pline.Count - 1
        Return pline
    End Function
    ''' <summary>
    ''' Returns a copy of the part starts, or Nothing for a single-part line. Callers must handle
    ''' Nothing.
    ''' </summary>
    Public Function PartStartArrayToList() As List(Of Integer)
        If _partStartIndex Is Nothing Then Return Nothing
        Return _partStartIndex.ToList()
    End Function
    ''' <summary>
    ''' A null or empty list means one part. Otherwise the starts are copied into a new array before
    ''' the segment table is built from them.
    ''' </summary>
    Private Sub InitializePartStarts(partStartIndex As Integer())
        If partStartIndex.IsNullOrEmpty() Then
            _segmentCount = Count - 1
            Return
        End If
        Dim idxList As Integer() = New Integer(partStartIndex.Count - 1) {}
        Array.Copy(partStartIndex, idxList, partStartIndex.Count)
        _partStartIndex = idxList
        InitializeSegmentFirstIndexes()
    End Sub
    'Same as above, but does not copy memory. 
    Private Sub InitializePartStartsReuseBuff(partStartIndex As IList(Of Integer))
        If partStartIndex.IsNullOrEmpty() Then
            _segmentCount = Count - 1
            Return
        End If
        _partStartIndex = partStartIndex
        InitializeSegmentFirstIndexes()
    End Sub
    ''' <summary>
    ''' Each part of n points has n-1 segments, so the total is the point count minus the part
    ''' count. A part with zero points would subtract one too many, so one is added back for each
    ''' such part. Example: 5 points with starts {0,3} give parts of 3 and 2 points, so 5-2 = 3
    ''' segments, and the loop below fills the first-vertex table with {0,1,3}. Segment 2 therefore
    ''' starts at vertex 3, and the part boundary between vertices 2 and 3 is skipped.
    ''' </summary>
    Private Sub InitializeSegmentFirstIndexes()
        If _partStartIndex.IsNullOrEmpty() Then Throw New Exception("Initialize PartStartIndex first.")
        _segmentCount = Count - _partStartIndex.Count
        For i As Integer = 0 To _partStartIndex.Count - 1
            If PointCountInPart(i) = 0 Then
                _segmentCount += 1
            End If
        Next
        ' Keeps the array size below from going negative.
        If _segmentCount < 0 Then _segmentCount = 0
        _segmentPointAIndex = New Integer(_segmentCount - 1) {}
        Dim segCount As Integer = 0
        For i As Integer = 0 To _partStartIndex.Count - 1
            Dim currPointIndex As Integer = _partStartIndex(i)
            ' A part with one point runs this loop zero times and so contributes no segment.
            For j As Integer = 0 To PointCountInPart(i) - 2
                _segmentPointAIndex(segCount) = (currPointIndex + j)
                segCount += 1
            Next
        Next
    End Sub
    ''' <summary>
    ''' The cached centroid depends on the vertices, so it is dropped whenever the base class
    ''' reports a change to the point data.
    ''' </summary>
    Protected Overrides Sub PointDataChanged()
        MyBase.PointDataChanged()
        _centroid = Nothing
    End Sub
    ''' <summary>
    ''' The part start list is stored as given, without copying. See InitializePartStartsReuseBuff.
    ''' </summary>
    Public Shared Function FromBuffers(points As IList(Of PointM), partStartIndex As IList(Of Integer)) As Polyline
        Dim pline As New Polyline(New PointMs())
        pline.OverrideBuffersAndReinitialize(points, partStartIndex)
        Return pline
    End Function
    ''' <summary>
    ''' The points must be replaced first, because the part setup reads Count to size the segment
    ''' table.
    ''' </summary>
    Protected Overloads Sub OverrideBuffersAndReinitialize(points As IList(Of PointM), partStartIndexes As IList(Of Integer))
        OverrideBuffersAndReinitialize(points)
        InitializePartStartsReuseBuff(partStartIndexes)
    End Sub
    ''' <summary>
    ''' Appends to the caller's buffers, without clearing them, a copy of the vertices with point
    ''' inserted at insertIndex. Only part starts strictly greater than insertIndex shift up by one.
    ''' Example: starts {0,3}. Inserting at 2 moves the second start to 4, so part 0 grows.
    ''' Inserting at 3 leaves the start at 3, so the new point becomes the first point of part 1.
    ''' </summary>
    Protected Overloads Sub Insert(point As PointM, insertIndex As Integer, newPointMs As PointMs, newPartStarts As List(Of Integer))
        For i As Integer = 0 To insertIndex - 1
            newPointMs.Add(_pointM(i))
        Next
        newPointMs.Add(point)
        For i As Integer = insertIndex To Count - 1
            newPointMs.Add(_pointM(i))
        Next
        If _partStartIndex IsNot Nothing Then
            For i As Integer = 0 To _partStartIndex.Count - 1
                If _partStartIndex(i) > insertIndex Then
                    newPartStarts.Add((_partStartIndex(i) + 1))
                Else
                    newPartStarts.Add(_partStartIndex(i))
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Removes one vertex using a minimum of two points per part. A part that already has only two
    ''' points is dropped whole rather than left with one point. Nothing is returned unless more
    ''' than two points remain in total.
    ''' </summary>
    Public Overloads Function Remove(removeIndex As Integer) As Polyline
        Dim newPointMs As New PointMs()
        Dim newPartStarts As New List(Of Integer)()
        Remove(removeIndex, newPointMs, newPartStarts, minPointsPerPart:=2)
        If newPointMs.Count > 2 Then Return New Polyline(newPointMs, newPartStarts.ToArray())
        Return Nothing
    End Function
    ''' <summary>
    ''' Rebuilds the point list and the part starts into the caller's buffers. Only the part holding
    ''' removeIndex changes: it loses that vertex when it has more than minPointsPerPart points, and
    ''' it disappears otherwise. Example: 5 points with starts {0,3}. Removing index 1 gives starts
    ''' {0,2} and 4 points. Removing index 4 drops the two-point part 1 and leaves 3 points with
    ''' starts {0}.
    ''' </summary>
    Protected Overloads Sub Remove(removeIndex As Integer, newPointMs As PointMs, newPartStarts As List(Of Integer), minPointsPerPart As Integer)
        Dim partIndex As Integer = GetPartIndex(removeIndex)
        For p As Integer = 0 To PartsCount() - 1
            If p = partIndex Then
                If (PointCountInPart(p) > minPointsPerPart) Then
                    newPartStarts.Add(newPointMs.Count)
                    For i As Integer = PartStartIndex(p) To PartEndIndex(p)
                        If removeIndex <> i Then
                            newPointMs.Add(_pointM(i))
                        End If
                    Next
                End If
            Else
                newPartStarts.Add(newPointMs.Count)
                For i As Integer = PartStartIndex(p) To PartEndIndex(p)
                    newPointMs.Add(_pointM(i))
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' The part starts pass through the IList constructor, which copies them, so the clone shares
    ''' no part table with this line.
    ''' </summary>
    Public Overloads Function Clone() As Polyline
        Dim pts As New PointMs()
        CopyTo(pts)
        Return New Polyline(pts, _partStartIndex)
    End Function

    ''' <summary>
    ''' The result is built with the single-part constructor, so part boundaries are not carried
    ''' over.
    ''' </summary>
    Public Overloads Function DiscretizeLine(spacing As Single) As Polyline
        Return New Polyline(New PointMs(_pointM).DiscretizeLine(spacing))
    End Function
    ''' <summary>
    ''' As GetOffsetPolygon(width), half the width to each side, but each offset point keeps the Z
    ''' (and M) of the vertex it comes from.
    ''' </summary>
    Public Function GetOffsetPolygonZ(width As Double, Optional ByRef leftOffset As PointMs = Nothing, Optional ByRef rightOffset As PointMs = Nothing) As Polygon
        ' The output buffers are always replaced with new lists, unlike in GetOffsetPolygon, which
        ' clears buffers that the caller supplies.
        leftOffset = New PointMs()
        rightOffset = New PointMs()
        Dim half As Double = width * 0.5
        ' Each segment is offset on its own and both of its ends are added on each side. An
        ' interior vertex therefore appears twice per side, once from each neighbouring segment,
        ' until TrimSelfIntersections runs. Segment(i) works over all parts, so parts are joined
        ' into one outline.
        For i As Integer = 0 To SegmentCount() - 1
            Dim seg As SegmentM = Segment(i)
            Dim n As PointM = seg.PerpendicularUnitVector()
            leftOffset.Add(seg.A.Translate(n.X * half, n.Y * half))
            leftOffset.Add(seg.B.Translate(n.X * half, n.Y * half))
            rightOffset.Add(seg.A.Translate(-n.X * half, -n.Y * half))
            rightOffset.Add(seg.B.Translate(-n.X * half, -n.Y * half))
        Next
        leftOffset.TrimSelfIntersections()
        rightOffset.TrimSelfIntersections()
        ' The ring runs forward along the +normal side and back along the -normal side, so the
        ' polygon is traced in one continuous loop.
        Dim ring As New PointMs()
        ring.AddRange(leftOffset)
        For i As Integer = rightOffset.Count - 1 To 0 Step -1
            ring.Add(rightOffset(i))
        Next
        Return New Polygon(ring)
    End Function

    ''' <summary>
    ''' The vertices as points on this line: each vertex is the start (fraction 0) of its segment,
    ''' and the last vertex of each part the end (fraction 1) of that part's last segment.
    ''' </summary>
    Public Function CopyPointsAsPointOnPolyline() As List(Of PointOnPolyline)
        ' The capacity is only a hint. The list gets one entry per segment plus one end entry per
        ' part that has segments.
        Dim pops As New List(Of PointOnPolyline)(Count)
        Dim n As Integer = SegmentCount()
        For s As Integer = 0 To n - 1
            Dim seg As SegmentM = Segment(s)
            pops.Add(New PointOnPolyline(seg.A, s, 0))
            ' For a single-part line, _segmentPointAIndex is Nothing and segment s starts at
            ' vertex s.
            Dim aIndex As Integer = If(_segmentPointAIndex Is Nothing, s, _segmentPointAIndex(s))
            ' An end entry is added only when the next segment does not start at this segment's B
            ' vertex, which happens at a part end and at the last segment (marked -1). Example:
            ' starts {0,3} with 5 points give first vertices {0,1,3}. Segment 1 starts at 1 but
            ' the next starts at 3, not 2, so vertex 2 is added with fraction 1.
            Dim nextAIndex As Integer = If(s = n - 1, -1, If(_segmentPointAIndex Is Nothing, s + 1, _segmentPointAIndex(s + 1)))
            If nextAIndex <> aIndex + 1 Then pops.Add(New PointOnPolyline(seg.B, s, 1))
        Next
        Return pops
    End Function

    ''' <summary>
    ''' This line with a vertex added at each profile station that falls inside a segment, and every
    ''' vertex given the profile's elevation at its station (distance from the start) as Z. pts
    ''' receives the new vertices. The profile must be sorted by station.
    ''' </summary>
    Public Function MakePolylineZFromProfile(profile As Profile, ByRef pts As List(Of PointM)) As Polyline
        pts = New List(Of PointM)
        ' With no profile, zAt gives NaN. The station is narrowed to Single for Profile.Query.
        Dim zAt = Function(station As Double) As Double
                      If profile Is Nothing OrElse profile.Count = 0 Then Return Double.NaN
                      Return profile.Query(CSng(station))
                  End Function
        Dim station0 As Double = 0
        Dim j As Integer = 0
        For s As Integer = 0 To SegmentCount() - 1
            Dim seg As SegmentM = Segment(s)
            Dim station1 As Double = station0 + seg.Length
            ' Each segment adds only its A vertex. The B vertex of the final segment is added
            ' after the profile points.
            pts.Add(seg.A.SetZ(zAt(station0)))
            If profile IsNot Nothing Then
                ' Skips profile points at or before the segment start, so a profile station that
                ' falls exactly on a vertex is not added a second time. That vertex already took
                ' its Z from zAt.
                While j < profile.Count AndAlso profile(j).X <= station0
                    j += 1
                End While
                ' Adds profile points strictly inside the segment, placed by distance along it and
                ' carrying the profile's Y as Z. Example: segment lengths 10 and 5 with profile
                ' stations 0, 4, 10 and 12 give vertices at stations 0, 4 (added), 10, 12 (added)
                ' and 15.
                While j < profile.Count AndAlso profile(j).X < station1
                    pts.Add(seg.PointAtDistance(profile(j).X - station0).SetZ(profile(j).Y))
                    j += 1
                End While
            End If
            If s = SegmentCount() - 1 Then pts.Add(seg.B.SetZ(zAt(station1)))
            station0 = station1
        Next
        ' The new vertices form one single-part line with no part starts.
        Return New Polyline(New PointMs(pts))
    End Function

    ''' <summary>
    ''' Buffers supplied by the caller are cleared and refilled, so the caller can reuse them
    ''' between calls. New buffers are created only when Nothing is passed.
    ''' </summary>
    Public Overloads Function GetOffsetPolygon(width As Single, Optional ByRef leftOffset As PointMs = Nothing, Optional ByRef rightOffset As PointMs = Nothing) As Polygon
        Dim ofsFact As New OffsetStreamLinesFactory()
        If leftOffset Is Nothing Then
            leftOffset = New PointMs()
        Else
            leftOffset.Clear()
        End If
        If rightOffset Is Nothing Then
            rightOffset = New PointMs()
        Else
            rightOffset.Clear()
        End If

        ' The offset works on a copy of the vertex list, and the left and right offset lines are
        ' written into the two buffers.
        OffsetStreamLinesFactory.ComputeSimpleOffset(width, Me.CopyPoints(), leftOffset, rightOffset)
        ' Joining the left side forward and the right side reversed closes the two offset lines
        ' into one ring.
        Dim polyPointM As New PointMs(leftOffset.Count + rightOffset.Count)
        For i As Integer = 0 To leftOffset.Count - 1
            polyPointM.Add(leftOffset(i))
        Next
        For i As Integer = rightOffset.Count - 1 To 0 Step -1
            polyPointM.Add(rightOffset(i))
        Next
        Return New Polygon(polyPointM)
    End Function
    ''' <summary>
    ''' Works like the width overload, but each side gets its own offset distance through
    ''' ComputeDirectionalOffset.
    ''' </summary>
    Public Overloads Function GetOffsetPolygon(distLeft As Single, distRight As Single, Optional ByRef leftOffset As PointMs = Nothing, Optional ByRef rightOffset As PointMs = Nothing) As Polygon
        Dim ofsFact As New OffsetStreamLinesFactory()
        If leftOffset Is Nothing Then
            leftOffset = New PointMs()
        Else
            leftOffset.Clear()
        End If
        If rightOffset Is Nothing Then
            rightOffset = New PointMs()
        Else
            rightOffset.Clear()
        End If
        OffsetStreamLinesFactory.ComputeDirectionalOffset(distLeft, distRight, Me.CopyPoints(), leftOffset, rightOffset)
        Dim polyPointM As New PointMs(leftOffset.Count + rightOffset.Count)
        For i As Integer = 0 To leftOffset.Count - 1
            polyPointM.Add(leftOffset(i))
        Next
        For i As Integer = rightOffset.Count - 1 To 0 Step -1
            polyPointM.Add(rightOffset(i))
        Next
        Return New Polygon(polyPointM)
    End Function
    ''' <summary>
    ''' Builds two polygons, each bounded by the centreline and one offset line. Left: the left
    ''' offset forward, then the line's vertices reversed. Right: the line's vertices forward, then
    ''' the right offset reversed. The two polygons share the centreline as an edge.
    ''' </summary>
    Public Overloads Sub GetOffsetPolygons(distLeft As Single, distRight As Single, ByRef leftPolygon As Polygon, ByRef rightPolygon As Polygon)
        Dim ofsFact As New OffsetStreamLinesFactory()
        Dim leftOffset As New PointMs()
        Dim rightOffset As New PointMs()
        OffsetStreamLinesFactory.ComputeDirectionalOffset(distLeft, distRight, Me.CopyPoints(), leftOffset, rightOffset)
        Dim combinedPointMs As PointMs

        combinedPointMs = New PointMs(leftOffset.Count + Me.Count)
        For i As Integer = 0 To leftOffset.Count - 1
            combinedPointMs.Add(leftOffset(i))
        Next
        For i As Integer = Me.Count - 1 To 0 Step -1
            combinedPointMs.Add(Me.PointM(i))
        Next
        leftPolygon = New Polygon(combinedPointMs)

        combinedPointMs = New PointMs(rightOffset.Count + Me.Count)
        For i As Integer = 0 To Me.Count - 1
            combinedPointMs.Add(Me.PointM(i))
        Next
        For i As Integer = rightOffset.Count - 1 To 0 Step -1
            combinedPointMs.Add(rightOffset(i))
        Next
        rightPolygon = New Polygon(combinedPointMs)
    End Sub
    ''' <summary>
    ''' Works like the overload above, but the line is first extended at both ends by
    ''' distBufferUpAndDown, so the side polygons reach past the line's ends. The line needs at
    ''' least one segment, because Segment(0) is read directly.
    ''' </summary>
    Public Overloads Sub GetOffsetPolygons(distLeft As Single, distRight As Single, distBufferUpAndDown As Single, ByRef leftPolygon As Polygon, ByRef rightPolygon As Polygon)
        Dim ofsFact As New OffsetStreamLinesFactory()
        Dim leftOffset As New PointMs()
        Dim rightOffset As New PointMs()
        Dim seg1 As SegmentM = [Segment](0)
        ' The extension call receives the segment's own length plus the buffer. The moved A end
        ' becomes a new first vertex ahead of the copied points.
        seg1.ExtendA(seg1.Length + distBufferUpAndDown)
        Dim seg2 As SegmentM = [Segment]([SegmentCount]() - 1)
        seg2.ExtendB(seg2.Length + distBufferUpAndDown)
        ' The layout is the extended start, then all original vertices, then the extended end, so
        ' the offsets and both polygons use the lengthened line.
        Dim extendedPointMs As New PointMs(PointMCount + 2)
        extendedPointMs.Add(seg1.A)
        Me.CopyTo(extendedPointMs)
        extendedPointMs.Add(seg2.B)
        OffsetStreamLinesFactory.ComputeDirectionalOffset(distLeft, distRight, extendedPointMs, leftOffset, rightOffset)
        Dim combinedPointMs As PointMs

        combinedPointMs = New PointMs(leftOffset.Count + extendedPointMs.Count)
        For i As Integer = 0 To leftOffset.Count - 1
            combinedPointMs.Add(leftOffset(i))
        Next
        For i As Integer = extendedPointMs.Count - 1 To 0 Step -1
            combinedPointMs.Add(extendedPointMs.PointM(i))
        Next
        leftPolygon = New Polygon(combinedPointMs)

        combinedPointMs = New PointMs(rightOffset.Count + extendedPointMs.Count)
        For i As Integer = 0 To extendedPointMs.Count - 1
            combinedPointMs.Add(extendedPointMs.PointM(i))
        Next
        For i As Integer = rightOffset.Count - 1 To 0 Step -1
            combinedPointMs.Add(rightOffset(i))
        Next
        rightPolygon = New Polygon(combinedPointMs)
    End Sub

    ''' <summary>
    ''' This method and the Set* methods below copy the vertices, change the copy and return a new
    ''' line with the same part starts. This line is left unchanged.
    ''' </summary>
    Public Overloads Function RemoveZM() As Polyline
        Dim pts As New PointMs()
        Me.CopyTo(pts)
        pts.RemoveZM()
        Return New Polyline(pts, _partStartIndex)
    End Function
    Public Overloads Function SetZ(z As Double) As Polyline
        Dim pts As New PointMs()
        Me.CopyTo(pts)
        pts.SetZ(z)
        Return New Polyline(pts, _partStartIndex)
    End Function
    Public Overloads Function SetM(m As Double) As Polyline
        Dim pts As New PointMs()
        Me.CopyTo(pts)
        pts.SetM(m)
        Return New Polyline(pts, _partStartIndex)
    End Function
    Public Overloads Function SetZM(z As Double, m As Double) As Polyline
        Dim pts As New PointMs()
        Me.CopyTo(pts)
        pts.SetZM(z, m)
        Return New Polyline(pts, _partStartIndex)
    End Function
    Public Overloads Function SetLinearZ(startZ As Double, endZ As Double) As Polyline
        Dim pts As New PointMs()
        Me.CopyTo(pts)
        pts.SetLinearZ(startZ, endZ)
        Return New Polyline(pts, _partStartIndex)
    End Function
    Public Overloads Function SetLinearM(startM As Double, endM As Double) As Polyline
        Dim pts As New PointMs()
        Me.CopyTo(pts)
        pts.SetLinearM(startM, endM)
        Return New Polyline(pts, _partStartIndex)
    End Function
    Public Overloads Function SetLinearZM(startZ As Double, endZ As Double, startM As Double, endM As Double) As Polyline
        Dim pts As New PointMs()
        Me.CopyTo(pts)
        pts.SetLinearZM(startZ, endZ, startM, endM)
        Return New Polyline(pts, _partStartIndex)
    End Function

    ''' <summary>
    ''' The vertices are copied and reversed. Each part's new start is its old end index mirrored
    ''' (Count-1-end), taken from the last part to the first. Example: 5 points with starts {0,3}.
    ''' Part 1 ends at 4, which gives 0. Part 0 ends at 2, which gives 2. The new starts are {0,2}.
    ''' </summary>
    Public Overloads Function Reverse() As Polyline
        Dim pts As New PointMs()
        Me.CopyTo(pts)
        pts.Reverse()
        If _partStartIndex Is Nothing Then Return New Polyline(pts)
        Dim newPartStarts As New List(Of Integer)()
        For p As Integer = PartsCount() - 1 To 0 Step -1
            newPartStarts.Add(Count - 1 - PartEndIndex(p))
        Next
        Return New Polyline(pts, newPartStarts.ToArray())
    End Function

    ''' <summary>
    ''' The filter runs over the whole vertex list, and the result is single-part, so part
    ''' boundaries are lost. FilterXY_PRESERVEPARTS keeps them.
    ''' </summary>
    Public Overloads Function FilterXY(tolerance As Double) As Polyline
        Dim pts As New PointMs()
        Me.CopyTo(pts)
        pts.FilterXY(tolerance)
        Return New Polyline(pts)
    End Function
    ''' <summary>
    ''' Filters each part on its own, so no filtering decision crosses a part boundary. Each start
    ''' is the output count before that part is added. If a part filtered to no points, its start
    ''' would equal the next one, and InitializeSegmentFirstIndexes counts such a part as having no
    ''' segments.
    ''' </summary>
    Public Overloads Function FilterXY_PRESERVEPARTS(tolerance As Double) As Polyline
        Dim pts As New PointMs()
        Dim partStarts As New List(Of Integer)()
        For p As Integer = 0 To PartsCount() - 1
            partStarts.Add(pts.Count)
            Dim partPts As New PointMs()
            For i As Integer = PartStartIndex(p) To PartEndIndex(p)
                partPts.Add(Me.PointM(i))
            Next
            partPts.FilterXY(tolerance)
            pts.AddRange(partPts)
        Next
        Return New Polyline(pts, partStarts.ToArray())
    End Function
    ''' <summary>
    ''' Each point is compared with the last point kept, not with its original neighbour. A run of
    ''' small steps is therefore thinned until the distance from the kept point reaches tol. Example
    ''' with tol 0.001: x = 0, 0.0006, 0.0012 keeps 0 and 0.0012. The result is single-part.
    ''' </summary>
    Public Overloads Function DedupeXY(Optional tol As Single = .001) As Polyline
        Dim pts As New PointMs()
        If [Count] = 0 Then Return New Polyline(pts)

        pts.Add(_pointM(0))
        For i As Integer = 1 To _pointM.Count - 1
            If _pointM(i).DistanceTo(pts.Last()) >= tol Then
                pts.Add(_pointM(i))
            End If
        Next
        Return New Polyline(pts)
    End Function

    ''' <summary>
    ''' The densified copy is returned as a single-part line.
    ''' </summary>
    Public Overloads Function Densify(maxSegmentLength As Double) As Polyline
        Dim pts As New PointMs()
        Me.CopyTo(pts)
        pts.Densify(maxSegmentLength)
        Return New Polyline(pts)
    End Function
    ''' <summary>
    ''' Spaces points evenly along one part. The number of pieces is rounded up, so the actual step
    ''' never exceeds maxStep. Example: length 10 with maxStep 3 gives 4 pieces of 2.5 and points at
    ''' 0, 2.5, 5, 7.5 and 10. maxStep must be positive. A part of zero length gives a step of 0/0
    ''' (NaN), the loop adds nothing, and only the start point is returned.
    ''' </summary>
    Public Overloads Function DiscretizePart(partIndex As Integer, maxStep As Double) As PointMs
        Dim pts As New PointMs()
        If PointCountInPart(partIndex) = 0 Then Return pts

        pts.Add(_pointM(PartStartIndex(partIndex)))
        Dim len As Double = PartLength(partIndex)
        Dim numSplits As Integer = CInt(Math.Ceiling(len / maxStep))
        Dim actualStep As Double = len / numSplits
        Dim lenCum As Double = 0
        Dim target As Double = actualStep
        For i As Integer = 0 To PartSegmentCount(partIndex) - 1
            Dim seg As SegmentM = PartSegment(partIndex, i)
            Dim segLen As Double = seg.Length
            ' The "<=" lets a target that falls exactly on a vertex be placed on the segment
            ' ending there, at fraction 1. Several targets can fall on one long segment.
            While target <= lenCum + segLen
                Dim lenNeeded As Double = target - lenCum
                Dim frac As Double = lenNeeded / segLen
                pts.Add(seg.PointAtFraction(frac))
                target += actualStep
            End While
            lenCum += segLen
        Next
        Return pts
    End Function

    ''' <summary>
    ''' Appends the vertices of one part, end index included, without clearing pointMs.
    ''' </summary>
    Public Overloads Sub CopyTo(pointMs As PointMs, partIndex As Integer)
        For i As Integer = PartStartIndex(partIndex) To PartEndIndex(partIndex)
            pointMs.Add(_pointM(i))
        Next
    End Sub

    ''' <summary>
    ''' The part starts are passed through unchanged and copied by the constructor.
    ''' </summary>
    Public Overloads Function Transform(transformer As Transform) As Polyline
        Dim newPoints As New PointMs()
        newPoints.AddRange(_pointM)
        newPoints.Transform(transformer)
        If _partStartIndex Is Nothing Then Return New Polyline(newPoints)
        Return New Polyline(newPoints, _partStartIndex)
    End Function

    ''' <summary>
    ''' The option names are the keys PlotGraphic reads from its PlotOptionCollection. debugMode
    ''' does not change the list.
    ''' </summary>
    Public Shared Function GetAvailablePlotOptions(debugMode As Boolean) As List(Of PlotOption)
        Return New List(Of PlotOption)(New PlotOption() {New PlotOption(sDirectionalArrows, "", False),
                                                         New PlotOption(sDrawStationingTicks, "", False),
                                                         New PlotOption(sDrawPoints, "", False),
                                                         New PlotOption(sLabelSegments, "", False)})
    End Function
#Region "Parts and Points"
    ''' <summary>
    ''' A Nothing part table means one part that covers every vertex.
    ''' </summary>
    Public Function PartsCount() As Integer
        If _partStartIndex Is Nothing Then Return 1
        Return _partStartIndex.Count
    End Function
    ''' <summary>
    ''' Each part ends where the next part starts, and the last part runs to Count. Example: starts
    ''' {0,3} with 5 points give 3 and 2 points.
    ''' </summary>
    Public Function PointCountInPart(partIndex As Integer) As Integer
        If _partStartIndex Is Nothing Then Return [Count]
        If partIndex < _partStartIndex.Count - 1 Then
            Return _partStartIndex(partIndex + 1) - _partStartIndex(partIndex)
        Else
            Return [Count] - _partStartIndex(partIndex)
        End If
    End Function
    Public Function PartStartIndex(partIndex As Integer) As Integer
        If _partStartIndex Is Nothing Then Return 0
        Return _partStartIndex(partIndex)
    End Function
    ''' <summary>
    ''' The index returned is inclusive. For the last part or a single-part line, it is the last
    ''' vertex.
    ''' </summary>
    Public Function PartEndIndex(partIndex As Integer) As Integer
        If _partStartIndex Is Nothing Then Return [Count] - 1
        If partIndex = _partStartIndex.Count - 1 Then Return [Count] - 1
        Return _partStartIndex(partIndex + 1) - 1
    End Function
    ''' <summary>
    ''' A linear scan returns the last part whose start is not after pointIndex. An index before
    ''' every start maps to part 0, and an index past the end maps to the last part.
    ''' </summary>
    Public Function GetPartIndex(pointIndex As Integer) As Integer
        If _partStartIndex Is Nothing Then Return 0
        For i As Integer = 1 To _partStartIndex.Count - 1
            If _partStartIndex(i) > pointIndex Then Return i - 1
        Next
        Return _partStartIndex.Count - 1
    End Function
#End Region
    Private _segmentCount As Integer
    ''' <summary>
    ''' Nothing for a single-part line. Otherwise, entry s holds the vertex where global segment s
    ''' starts.
    ''' </summary>
    Private _segmentPointAIndex As Integer() = Nothing
    ''' <summary>
    ''' Fewer than two points means no segments, whatever the part table holds.
    ''' </summary>
    Public Function SegmentCount() As Integer Implements ISegments.SegmentCount
        If [Count] <= 1 Then Return 0
        If _segmentPointAIndex Is Nothing Then Return [Count] - 1
        Return _segmentPointAIndex.Count
    End Function

    ''' <summary>
    ''' Index is the global segment number here. PartSegment sets Index to the start vertex instead.
    ''' </summary>
    Public Function Segment(index As Integer) As SegmentM Implements ISegments.Segment
        Dim segmentStartPointIndex As Integer
        If _segmentPointAIndex Is Nothing Then segmentStartPointIndex = index Else segmentStartPointIndex = _segmentPointAIndex(index)
        Dim seg As New SegmentM()
        seg.A = _pointM(segmentStartPointIndex)
        seg.B = _pointM((segmentStartPointIndex + 1))
        seg.Index = index
        Return seg
    End Function
    ''' <summary>
    ''' For a part with one point this gives 0. For a part with no points it gives -1.
    ''' </summary>
    Public Function PartSegmentCount(partIndex As Integer) As Integer
        If _partStartIndex Is Nothing Then
            Return [Count] - 1
        End If

        Return PointCountInPart(partIndex) - 1
    End Function
    ''' <summary>
    ''' NaN marks the length as not yet computed. The getter sums the segment lengths once and keeps
    ''' the result until ResetLength is called.
    ''' </summary>
    Private _length As Double = Double.NaN
    Public Overridable ReadOnly Property Length() As Double
        Get
            If Double.IsNaN(_length) Then
                _length = 0
                For i = 0 To SegmentCount() - 1
                    _length += Segment(i).Length
                Next
            End If
            Return _length
        End Get
    End Property
    Protected Sub ResetLength()
        _length = Double.NaN
    End Sub

    ''' <summary>
    ''' Sums every preceding segment on each call, which costs time in proportion to the segment
    ''' index. DistanceAlongFast reuses cumulative lengths instead.
    ''' </summary>
    Public Function DistanceAlong(ptOnPoly As PointOnPolyline) As Double
        Dim totDist As Double = 0
        For i As Integer = 0 To ptOnPoly.SegmentIndex - 1
            totDist += Segment(i).Length()
        Next
        totDist += (Segment(ptOnPoly.SegmentIndex()).Length() * ptOnPoly.Fraction())
        Return totDist
    End Function

    ''' <summary>
    ''' Like DistanceAlong, but only segments earlier in the same part are counted, so the distance
    ''' restarts at zero at each part start.
    ''' </summary>
    Public Function DistanceAlongPart(ptOnPoly As PointOnPolyline) As Double
        Dim partIdx As Integer, partSegIdx As Integer
        GetPartialSegmentIndex(ptOnPoly.SegmentIndex(), partIdx, partSegIdx)
        Dim totDist As Double = 0.0
        For i As Integer = 0 To partSegIdx - 1
            totDist += PartSegment(partIdx, i).Length()
        Next
        totDist += (Segment(ptOnPoly.SegmentIndex()).Length() * ptOnPoly.Fraction())
        Return totDist
    End Function

    ''' <summary>
    ''' pts must be ordered by segment index and then fraction, because the walk only moves forward.
    ''' A point whose segment was already passed, or whose index is past the last segment, leaves
    ''' its entry and the later entries at 0. An empty list gives an empty array.
    ''' </summary>
    Public Function DistancesAlongSorted(pts As List(Of PointOnPolyline)) As Single()
        Dim distances(pts.Count - 1) As Single
        If pts.IsNullOrEmpty() Then Return distances

        Dim totDist As Double = 0

        Dim distIdx As Integer = 0
        Dim currPt As PointOnPolyline = pts.First()

        For i As Integer = 0 To SegmentCount - 1
            Dim seg As SegmentM = Segment(i)
            Dim segLength As Double = seg.Length
            ' Several points on the same segment are handled here before the running total moves
            ' on to the next segment.
            While currPt.SegmentIndex() = i
                Dim segFrac As Double = currPt.Fraction
                distances(distIdx) = totDist + (segFrac * segLength)

                distIdx += 1
                If distIdx = pts.Count Then Return distances

                currPt = pts(distIdx)
            End While

            totDist += segLength
        Next
        Return distances
    End Function

    ''' <summary>
    ''' The result is negative when the stop point lies before the start point.
    ''' </summary>
    Public Function LengthAlong(startPtOnPoly As PointOnPolyline, stopPtOnPoly As PointOnPolyline) As Double
        Dim startDist As Double = DistanceAlong(startPtOnPoly)
        Return DistanceAlong(stopPtOnPoly) - startDist
    End Function
    Public Function PartLength(partIndex As Integer) As Double
        Dim l As Double = 0
        For i = 0 To PartSegmentCount(partIndex) - 1
            l += PartSegment(partIndex, i).Length
        Next
        Return l
    End Function
    ''' <summary>
    ''' Entry i is the distance from the start to the end of segment i. Example: lengths 3, 4 and 5
    ''' give {3, 7, 12}.
    ''' </summary>
    Public Function CumulativeSegmentLengths() As Double()
        Dim lengths(SegmentCount() - 1) As Double
        Dim total As Double = 0
        For i = 0 To lengths.Length - 1
            total += Segment(i).Length
            lengths(i) = total
        Next
        Return lengths
    End Function
    ''' <summary>
    ''' Pass Nothing or an empty array on the first call. The array built then is handed back
    ''' through the ByRef argument, so later calls can reuse it. Entry SegmentIndex-1 is the
    ''' distance at the start of the point's segment.
    ''' </summary>
    Public Function DistanceAlongFast(ptOnPoly As PointOnPolyline, ByRef cumulativeSegmentLengths() As Double) As Double
        If cumulativeSegmentLengths.IsNullOrEmpty() Then cumulativeSegmentLengths = Me.CumulativeSegmentLengths()
        Dim dist As Double = 0
        If (ptOnPoly.SegmentIndex > 0) Then dist += cumulativeSegmentLengths(ptOnPoly.SegmentIndex - 1)
        dist += Segment(ptOnPoly.SegmentIndex).Length * ptOnPoly.Fraction
        Return dist
    End Function

#Region "Points"
    ''' <summary>
    ''' Caches the point halfway along the line's length, not an area centroid. It is cleared in
    ''' PointDataChanged.
    ''' </summary>
    Private _centroid As Point = Nothing
    Public Overrides Function Centroid() As PointM
        If _centroid Is Nothing Then
            _centroid = New Point(Me.PointAtFraction(0.5).PointM)
        End If
        Return _centroid.PointM
    End Function
    ''' <summary>
    ''' When the layer asks for centred labels, the label goes at the halfway point along the line
    ''' rather than at the position the base class chooses.
    ''' </summary>
    Public Overrides Function LabelPoint(layer As FeatureLayer) As PointM
        If layer.LabelFeatureCenter() Then
            Return Me.Midpoint().PointM
        Else
            Return MyBase.LabelPoint(layer)
        End If
    End Function
#End Region

#Region "Parts and Segments"

    ''' <summary>
    ''' Assumes the part has more than localSegmentIdx points. Index is set to the start vertex, not
    ''' the global segment number. Example: with starts {0,3}, PartSegment(1,0).Index is 3, while
    ''' the same segment from Segment(2) has Index 2.
    ''' </summary>
    Public Function PartSegment(partIndex As Integer, localSegmentIdx As Integer) As SegmentM
        Dim segmentStartPointIndex As Integer
        If _partStartIndex Is Nothing Then
            segmentStartPointIndex = localSegmentIdx
        Else
            segmentStartPointIndex = _partStartIndex(partIndex) + localSegmentIdx
        End If
        Dim seg As New SegmentM()
        seg.A = _pointM(segmentStartPointIndex)
        seg.B = _pointM((segmentStartPointIndex + 1))
        seg.Index = segmentStartPointIndex
        Return seg
    End Function
    ''' <summary>
    ''' Entry p is the global number of the first segment of part p. The table is built lazily and
    ''' only when the line has parts.
    ''' </summary>
    Private _partFirstSegmentIndex As Integer() = Nothing
    Private Sub EnsureSegmentPartStarts()
        ' Built only once. Example: 5 points with starts {0,3}, and parts with 2 and 1 segments,
        ' give {0,2}.
        If _partFirstSegmentIndex Is Nothing AndAlso _partStartIndex IsNot Nothing Then
            _partFirstSegmentIndex = New Integer(_partStartIndex.Count - 1) {}
            Dim segStart As Integer = 0
            For p As Integer = 0 To PartsCount() - 1
                _partFirstSegmentIndex(p) = segStart
                segStart += PartSegmentCount(p)
            Next
        End If
    End Sub
    ''' <summary>
    ''' A single-part line maps the global index straight to part 0. Otherwise a binary search finds
    ''' the part. A miss returns the complement of the insertion point, and one less than that point
    ''' is the last part that starts before the index. Example: table {0,2}, global 1 gives a search
    ''' result of -2, complement 1, part 0 and local 1. Global 2 is found directly and gives part 1,
    ''' local 0.
    ''' </summary>
    Public Sub GetPartialSegmentIndex(globalSegIdx As Integer, ByRef partIndex As Integer, ByRef localSegIdx As Integer)
        EnsureSegmentPartStarts()
        If _partFirstSegmentIndex Is Nothing OrElse _partFirstSegmentIndex.Count <= 1 Then
            partIndex = 0
            localSegIdx = globalSegIdx
            Return
        End If

        Dim p As Integer = Array.BinarySearch(_partFirstSegmentIndex, globalSegIdx)
        If p < 0 Then
            p = (Not p) - 1
        End If

        partIndex = p
        localSegIdx = globalSegIdx - _partFirstSegmentIndex(p)
    End Sub
    ''' <summary>
    ''' The chord from the first vertex to the last vertex, which ignores parts.
    ''' </summary>
    Public Function SegmentFirstToLast() As SegmentM
        Dim seg As New SegmentM()
        seg.A = _pointM(0)
        seg.B = _pointM(Count - 1)
        Return seg
    End Function
    Public Function SegmentFirstToLast(partIndex As Integer) As SegmentM
        Dim seg As New SegmentM()
        seg.A = _pointM(PartStartIndex(partIndex))
        seg.B = _pointM(PartEndIndex(partIndex))
        Return seg
    End Function
    ''' <summary>
    ''' Builds new segments between consecutive vertices of one part. A part with one point yields
    ''' an empty list.
    ''' </summary>
    Public Function Segments(partIndex As Integer) As List(Of SegmentM)
        Dim segs As New List(Of SegmentM)()
        If PointCountInPart(partIndex) = 0 Then Return segs
        For i As Integer = PartStartIndex(partIndex) To (PartEndIndex(partIndex) - 1)
            segs.Add(New SegmentM(_pointM(i), _pointM(i + 1)))
        Next
        Return segs
    End Function
#End Region

#Region "Sub-polyline"
    ''' <summary>
    ''' The subsection is always single-part.
    ''' </summary>
    Public Overridable Overloads Function PolylineSubsection(startPoint As PointOnPolyline, endPoint As PointOnPolyline) As Polyline
        Dim pointMs As New PointMs()
        PointSubsection(startPoint, endPoint, pointMs)
        Return New Polyline(pointMs)
    End Function
    ''' <summary>
    ''' The stations are converted to points on the line first, so values beyond the ends are
    ''' clamped to the first or last point.
    ''' </summary>
    Public Overloads Function PolylineSubsection(startSta As Single, endSta As Single) As Polyline
        Dim pointMs As New PointMs()
        PointSubsection(PointAtDistance(startSta), PointAtDistance(endSta), pointMs)
        Return New Polyline(pointMs)
    End Function
    ''' <summary>
    ''' The result is the start point, then the vertices after its segment up to the end point's
    ''' segment start, then the end point when its fraction is above 0. At fraction 0 the end point
    ''' already equals the last vertex added. Segment indexes are used directly as vertex indexes,
    ''' which matches a single-part line. Example: start on segment 1, end on segment 3 at fraction
    ''' 0 gives start, v2, v3.
    ''' </summary>
    Public Overloads Sub PointSubsection(startPoint As PointOnPolyline, endPoint As PointOnPolyline, pointMs As PointMs)
        pointMs.Clear()

        pointMs.Add(startPoint.PointM)

        For i As Integer = startPoint.SegmentIndex + 1 To endPoint.SegmentIndex
            pointMs.Add(_pointM(i))
        Next

        If (endPoint.Fraction) > 0 Then pointMs.Add(endPoint.PointM)
    End Sub
    ''' <summary>
    ''' Collects vertices 0 through the point's segment start, then the point itself when it lies
    ''' inside the segment. Any previous contents of pointMs are discarded.
    ''' </summary>
    Public Sub PointsBeforePoP(point As PointOnPolyline, pointMs As PointMs)
        pointMs.Clear()

        For i As Integer = 0 To point.SegmentIndex()
            pointMs.Add(_pointM(i))
        Next

        If (point.Fraction > 0) Then pointMs.Add(point.PointM)
    End Sub
    ''' <summary>
    ''' Collects the point, then every vertex after its segment start to the end of the line.
    ''' </summary>
    Public Sub PointsAfterPoP(point As PointOnPolyline, pointMs As PointMs)
        pointMs.Clear()

        pointMs.Add(point.PointM)

        For i As Integer = point.SegmentIndex + 1 To [Count] - 1
            pointMs.Add(_pointM(i))
        Next
    End Sub
#End Region

#Region "Spatial selection"
    ''' <summary>
    ''' Picks the segment's start or end vertex by whether the fraction is below 0.5, so the choice
    ''' follows position along the segment. distance is then the real distance from that vertex to
    ''' the point.
    ''' </summary>
    Public Function NearestPointIndex(ptOnPoly As PointOnPolyline, ByRef distance As Double) As Integer
        Dim closePointIdx As Integer = 0
        Dim segStartIdx As Integer = ptOnPoly.SegmentIndex()
        If _segmentPointAIndex IsNot Nothing Then segStartIdx = _segmentPointAIndex(ptOnPoly.SegmentIndex())
        If ptOnPoly.Fraction() < 0.5 Then
            closePointIdx = segStartIdx
        Else
            closePointIdx = segStartIdx + 1
        End If
        distance = _pointM(closePointIdx).DistanceTo(ptOnPoly.PointM())
        Return closePointIdx
    End Function

    ''' <summary>
    ''' Each segment is stored under its global segment number, which the searches below use to call
    ''' Segment(i).
    ''' </summary>
    Public Function GenerateSegmentSpatialIndex() As SpatialIndex(Of Integer)
        Dim segIdx As New SpatialIndex(Of Integer)(Me, 4096)
        For i As Integer = 0 To Me.SegmentCount - 1
            segIdx.Add(Me.Segment(i), i)
        Next
        Return segIdx
    End Function

#Region "Intersection"
    Public Overloads Function Intersects(polyline As Polyline) As Boolean
        Return GetLineIntersection(polyline) IsNot Nothing
    End Function
    ''' <summary>
    ''' Checks every segment pair in order, with no spatial index, and returns the first hit found
    ''' in this line's segment order. The -1 used for the other segment index in the SegmentM
    ''' overloads is replaced here by the other line's segment number j.
    ''' </summary>
    Public Function GetLineIntersection(polyline As Polyline) As PointIntersect
        Dim xThis As Double, xOther As Double
        Dim w As Double, z As Double

        For i As Integer = 0 To SegmentCount() - 1
            Dim thisSeg As SegmentM = [Segment](i)
            For j As Integer = 0 To polyline.SegmentCount() - 1
                If thisSeg.Intersects(polyline.Segment(j), xThis, xOther, w, z, 0.000001) Then
                    Return New PointIntersect(xThis, xOther, i, w, j, z)
                End If
            Next
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Like GetLineIntersection, but every intersecting pair is collected instead of stopping at
    ''' the first.
    ''' </summary>
    Public Function GetLineIntersectionMulti(polyline As Polyline) As List(Of PointIntersect)
        Dim lintersects As New List(Of PointIntersect)()
        Dim xThis As Double, xOther As Double
        Dim w As Double, z As Double
        For i As Integer = 0 To SegmentCount() - 1
            Dim thisSeg As SegmentM = [Segment](i)
            For j As Integer = 0 To polyline.SegmentCount() - 1
                If thisSeg.Intersects(polyline.Segment(j), xThis, xOther, w, z, 0.000001) Then
                    lintersects.Add(New PointIntersect(xThis, xOther, i, w, j, z))
                End If
            Next
        Next
        Return lintersects
    End Function

    ''' <summary>
    ''' Get all self intersections from the line.
    ''' </summary>
    Public Function GetAllSelfIntersections() As List(Of PointIntersect)
        ' The result is computed once and reused on later calls. Segments are grouped into spatial
        ' bins, and only pairs within a bin are tested.
        If _selfIntersections IsNot Nothing Then Return _selfIntersections
        _selfIntersections = New List(Of PointIntersect)()

        Dim segIdx = GenerateSegmentSpatialIndex()
        ' A pair of segments can share more than one bin and so be found more than once. This set
        ' keys each pair as (smaller index, larger index) so that each pair is kept only once.
        Dim selfIntersAdded As New HashSet(Of Tuple(Of Integer, Integer))()

        'use a thread-safe merge on some collection
        Dim threadLocalIntersections As New System.Threading.ThreadLocal(Of List(Of PointIntersect))(Function() New List(Of PointIntersect), True)

        ' Builds the part table before the parallel loop, so GetPartialSegmentIndex only reads it
        ' from the worker threads instead of building it concurrently.
        EnsureSegmentPartStarts()
        ' Each worker adds to its own thread-local list, so no locking is needed. The True
        ' argument keeps every thread's list readable through Values after the loop. The order of
        ' results can vary between runs.
        System.Threading.Tasks.Parallel.ForEach(segIdx.Bins, Sub(bin As List(Of Integer))
                                                                 Dim lIntersects = threadLocalIntersections.Value
                                                                 For j As Integer = 0 To bin.Count() - 2
                                                                     Dim firstSegIdx As Integer = bin(j)
                                                                     Dim firstSeg As SegmentM = Me.Segment(firstSegIdx)
                                                                     Dim firstPartIdx As Integer, firstLocalSegIdx As Integer
                                                                     Me.GetPartialSegmentIndex(firstSegIdx, firstPartIdx, firstLocalSegIdx)
                                                                     For k As Integer = j + 1 To bin.Count() - 1
                                                                         Dim secnSegIdx As Integer = bin(k)
                                                                         'get partial index
                                                                         Dim secPartIdx As Integer, secndLocalSegIdx As Integer
                                                                         Me.GetPartialSegmentIndex(secnSegIdx, secPartIdx, secndLocalSegIdx)

                                                                         'is it the same part and are they consectutive, then continue
                                                                         If firstPartIdx <> secPartIdx OrElse ((secndLocalSegIdx <> firstLocalSegIdx) AndAlso (Not secndLocalSegIdx = firstLocalSegIdx - 1) AndAlso (Not secndLocalSegIdx = firstLocalSegIdx + 1)) Then
                                                                             Dim secondSeg As SegmentM = Me.Segment(secnSegIdx)
                                                                             Dim x1 As Double, x2 As Double, w1 As Double, w2 As Double
                                                                             If firstSeg.Intersects(secondSeg, x1, x2, w1, w2, 0.000001) Then
                                                                                 Dim ptInt As New PointIntersect(x1, x2, firstSegIdx, w1, secnSegIdx, w2)
                                                                                 lIntersects.Add(ptInt)
                                                                             End If
                                                                         End If
                                                                     Next
                                                                 Next
                                                             End Sub)
        ' Merges the per-thread lists. When a pair was found in several bins, the first copy seen
        ' is the one kept.
        For Each lIntersects In threadLocalIntersections.Values
            For Each selfIntersect In lIntersects
                Dim seg1 As Integer = selfIntersect.ASegmentIndex
                Dim seg2 As Integer = selfIntersect.BSegmentIndex
                Dim thisIdx As Tuple(Of Integer, Integer)
                If seg1 < seg2 Then
                    thisIdx = New Tuple(Of Integer, Integer)(seg1, seg2)
                Else
                    thisIdx = New Tuple(Of Integer, Integer)(seg2, seg1)
                End If
                If selfIntersAdded.Add(thisIdx) Then
                    _selfIntersections.Add(selfIntersect)
                End If
            Next
        Next

        Return _selfIntersections

    End Function

    Public Overloads Function Intersects(seg As SegmentM) As Boolean
        Return GetLineIntersection(seg) IsNot Nothing
    End Function
    ''' <summary>
    ''' The other index is -1 because the other shape is a single segment, not part of a line.
    ''' </summary>
    Public Function GetLineIntersection(segment As SegmentM) As PointIntersect
        Dim xThis As Double, xOther As Double
        Dim w As Double, z As Double
        For i As Integer = 0 To SegmentCount() - 1
            If Me.Segment(i).Intersects(segment, xThis, xOther, w, z, 0.000001) Then
                Return New PointIntersect(xThis, xOther, i, w, -1, z)
            End If
        Next
        Return Nothing
    End Function
    Public Function GetLineIntersectionMulti(segment As SegmentM) As List(Of PointIntersect)
        Dim lintersects As New List(Of PointIntersect)()
        Dim xThis As Double, xOther As Double
        Dim w As Double, z As Double
        For i As Integer = 0 To SegmentCount() - 1
            If Me.Segment(i).Intersects(segment, xThis, xOther, w, z, 0.000001) Then
                lintersects.Add(New PointIntersect(xThis, xOther, i, w, -1, z))
            End If
        Next
        Return lintersects
    End Function
#End Region
#End Region

#Region "Spatial relations (without topo)"
    ''' <summary>
    ''' True when any segment of the other line crosses this line or comes within nearDistance of
    ''' it.
    ''' </summary>
    Public Overloads Function Intersects(polyline As Polyline, nearDistance As Double) As Boolean
        For i As Integer = 0 To polyline.SegmentCount() - 1
            If Me.Intersects(polyline.Segment(i), nearDistance) Then Return True
        Next
        Return False
    End Function
    Public Overloads Function Intersects(seg As SegmentM, nearDistance As Double) As Boolean
        For i As Integer = 0 To SegmentCount() - 1
            Dim thisSeg = Segment(i)
            ' The crossing test uses a fixed tolerance of 0.01, which does not depend on
            ' nearDistance.
            If thisSeg.Intersects(seg, 0.01) Then Return True
            'Check distance between segments
            Dim xSegA As PointM = seg.A
            Dim xSegB As PointM = seg.B
            Dim thisA As PointM = thisSeg.A
            Dim thisB As PointM = thisSeg.B

            ' For two segments that do not cross, the closest approach is always at one of the
            ' four endpoints, so testing each endpoint against the other segment is enough. The
            ' relative-position argument is reset before each call.
            Dim pt As PointM = xSegA
            Dim rp As SegmentM.RelativePosition = SegmentM.RelativePosition.Undefined
            If thisSeg.DistanceToPoint(pt, rp) < nearDistance Then Return True
            pt = xSegB
            rp = SegmentM.RelativePosition.Undefined
            If thisSeg.DistanceToPoint(pt, rp) < nearDistance Then Return True

            pt = thisA
            rp = SegmentM.RelativePosition.Undefined
            If seg.DistanceToPoint(pt, rp) < nearDistance Then Return True

            pt = thisB
            rp = SegmentM.RelativePosition.Undefined
            If seg.DistanceToPoint(pt, rp) < nearDistance Then Return True
        Next
        Return False
    End Function
    ''' <summary>
    ''' First, every vertex of this line must lie within nearDistance of the other line. Then the
    ''' other line's vertices between the points where this line's ends project onto it must lie
    ''' within nearDistance of this line. If this line runs opposite to the other, the end projects
    ''' to an earlier segment than the start, and the second loop does not run.
    ''' </summary>
    Public Function RoughlyFollows(plineOther As Polyline, nearDistance As Double) As Boolean
        Dim dist As Double
        Dim startPt As PointOnPolyline = plineOther.NearestPointOnPolyline(Me.FirstPointM(), dist)
        If dist > nearDistance Then Return False
        For i As Integer = 1 To Me.PointMCount() - 2
            Dim ptm As PointM = Me.PointM(i)
            plineOther.NearestPointOnPolyline(ptm, dist)
            If dist > nearDistance Then Return False
        Next
        Dim endPT As PointOnPolyline = plineOther.NearestPointOnPolyline(Me.LastPointM(), dist)
        If dist > nearDistance Then Return False
        'Check between
        For i As Integer = startPt.SegmentIndex() + 1 To endPT.SegmentIndex()
            Dim ptm As PointM = plineOther.PointM(i)
            Me.NearestPointOnPolyline(ptm, dist)
            If dist > nearDistance Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Returns False when any vertex of this line lies inside the polygon buffered by tol, as
    ''' judged by the TIN. It also returns False when a polygon vertex between the projections of
    ''' this line's ends is farther than tol from this line and its nearest point on this line lies
    ''' inside. Building the TIN is done here only when none is passed, so callers testing many
    ''' lines against one polygon can pass it in.
    ''' </summary>
    Public Function RoughlyFollowsOrIsOutside(pgon As Polygon, tol As Double, Optional devTin As DevelopmentTin = Nothing) As Boolean
        If devTin Is Nothing Then
            devTin = PolygonFeatureLayer.ComputeDevelopmentTIN(pgon)
        End If

        'must be inside tol
        For i As Integer = 0 To Me.PointMCount() - 1
            Dim ptm As PointM = Me.PointM(i)
            If devTin.ContainsPointBufferedFavorOutOfBounds(ptm, tol) Then
                Return False
            End If
        Next

        'check at the first and last points to find corresponding bridging points
        Dim dist As Double
        Dim startPt As PointOnPolyline = pgon.NearestPointOnPolyline(Me.FirstPointM(), dist)
        Dim endPT As PointOnPolyline = pgon.NearestPointOnPolyline(Me.LastPointM(), dist)

        For i As Integer = startPt.SegmentIndex() + 1 To endPT.SegmentIndex()
            Dim ptm As PointM = pgon.PointM(i)
            Dim pt As PointOnPolyline = Me.NearestPointOnPolyline(ptm, dist)
            If dist > tol Then
                'Test containment. allow lines to be out
                If devTin.ContainsPointBufferedFavorOutOfBounds(pt.PointM, tol) Then
                    Return False
                End If
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' The opposite test: every vertex of this line must be inside the buffered polygon, and so
    ''' must the nearest point on this line for each polygon vertex between the projections of the
    ''' line's ends. Pass a prebuilt TIN to avoid building one on each call.
    ''' </summary>
    Public Function IsStrictlyInside(pgon As Polygon, nearDistance As Double, Optional devTin As DevelopmentTin = Nothing) As Boolean
        If devTin Is Nothing Then
            devTin = PolygonFeatureLayer.ComputeDevelopmentTIN(pgon)
        End If

        'must be inside tol
        For i As Integer = 0 To Me.PointMCount() - 1
            Dim ptm As PointM = Me.PointM(i)
            If Not devTin.ContainsPointBufferedFavorOutOfBounds(ptm, nearDistance) Then
                Return False
            End If
        Next

        'check at the first and last points to find corresponding bridging points
        Dim dist As Double
        Dim startPt As PointOnPolyline = pgon.NearestPointOnPolyline(Me.FirstPointM(), dist)
        Dim endPT As PointOnPolyline = pgon.NearestPointOnPolyline(Me.LastPointM(), dist)

        For i As Integer = startPt.SegmentIndex() + 1 To endPT.SegmentIndex()
            Dim ptm As PointM = pgon.PointM(i)
            Dim pt As PointOnPolyline = Me.NearestPointOnPolyline(ptm, dist)
            If Not devTin.ContainsPointBufferedFavorOutOfBounds(pt.PointM, nearDistance) Then
                Return False
            End If
        Next
        Return True
    End Function

#End Region

#Region "Points on polyline"
    ''' <summary>
    ''' Returns Double.MaxValue when the line has no segments.
    ''' </summary>
    Public Function DistanceToPoint(ptM As PointM) As Double
        Dim minDist As Double = Double.MaxValue
        For i As Integer = 0 To SegmentCount() - 1
            Dim dist As Double = Segment(i).DistanceToPoint(ptM)
            If dist < minDist Then minDist = dist
        Next
        Return minDist
    End Function
    ''' <summary>
    ''' The strict "&lt;" keeps the earliest segment when two are equally near. For a line with one
    ''' point, that point is returned and actualDistance is left as passed.
    ''' </summary>
    Public Function NearestPointOnPolyline(ptM As PointM, Optional ByRef actualDistance As Double = 0) As PointOnPolyline
        If Count = 0 Then Return Nothing
        If Count = 1 Then Return FirstPointOnPolyline()
        actualDistance = Double.MaxValue
        Dim segIdx As Integer
        For i As Integer = 0 To SegmentCount() - 1
            Dim dist As Double = Segment(i).DistanceToPoint(ptM)
            If dist < actualDistance Then
                actualDistance = dist
                segIdx = i
            End If
        Next
        Dim seg As SegmentM = Segment(segIdx)
        Dim fraction As Double
        Dim pm As PointM = seg.NearestPoint(ptM, fraction)
        Return New PointOnPolyline(pm, segIdx, fraction)
    End Function
    ''' <summary>
    ''' Like NearestPointOnPolyline(ptM), over the segments from startFrom's segment onward, so
    ''' points walked along the line project forward from the previous projection. With startFrom
    ''' Nothing every segment is searched.
    ''' </summary>
    Public Function NearestPointOnPolyline(ptM As PointM, startFrom As PointOnPolyline) As PointOnPolyline
        ' The start segment is clamped into the valid range, and only that segment and later ones
        ' are searched, so the result never moves back along the line.
        If startFrom Is Nothing Then Return NearestPointOnPolyline(ptM)
        If Count = 0 Then Return Nothing
        If Count = 1 Then Return FirstPointOnPolyline()
        Dim minDist As Double = Double.MaxValue
        Dim segIdx As Integer = Math.Min(Math.Max(startFrom.SegmentIndex, 0), SegmentCount() - 1)
        For i As Integer = segIdx To SegmentCount() - 1
            Dim dist As Double = Segment(i).DistanceToPoint(ptM)
            If dist < minDist Then
                minDist = dist
                segIdx = i
            End If
        Next
        Dim fraction As Double
        Dim pm As PointM = Segment(segIdx).NearestPoint(ptM, fraction)
        Return New PointOnPolyline(pm, segIdx, fraction)
    End Function
    ''' <summary>
    ''' The nearest point on the segments that the segment spatial index (built into segmentIndex
    ''' when Nothing) finds within searchDistance of ptM, or Nothing when there are none.
    ''' actualDistance is the distance to the point returned.
    ''' </summary>
    Public Function NearestPointOnPolyline(ptM As PointM, searchDistance As Double, ByRef segmentIndex As SpatialIndex(Of Integer), ByRef actualDistance As Double) As PointOnPolyline
        ' A spatial index built here is handed back through the ByRef argument for reuse. The
        ' candidates are visited in ascending order, so ties go to the lowest segment number. When
        ' nothing is found within searchDistance, the result is Nothing and actualDistance stays
        ' at Double.MaxValue.
        If segmentIndex Is Nothing Then segmentIndex = GenerateSegmentSpatialIndex()
        actualDistance = Double.MaxValue
        Dim segIdx As Integer = -1
        For Each i As Integer In segmentIndex.GetElements(ptM, searchDistance).OrderBy(Function(n) n)
            Dim dist As Double = Segment(i).DistanceToPoint(ptM)
            If dist < actualDistance Then
                actualDistance = dist
                segIdx = i
            End If
        Next
        If segIdx = -1 Then Return Nothing
        Dim fraction As Double
        Dim pm As PointM = Segment(segIdx).NearestPoint(ptM, fraction)
        Return New PointOnPolyline(pm, segIdx, fraction)
    End Function
    ''' <summary>
    ''' Casts a ray from ptm along vector. The ray's length is the diagonal of the line's bounding
    ''' box. Among the segments the ray crosses, the one with the smallest fourth output of
    ''' Intersects is kept, and the third output is used as the fraction along that segment.
    ''' </summary>
    Public Function NearestPointOnPolyline(ptm As PointM, vector As PointM, Optional tolerance As Double = 0.000001) As PointOnPolyline
        'Get a 2nd PointM outside the bounds of the polyline in the direction of the vector
        Dim len As Double = (((Me.MaxX - Me.MinX) ^ 2) + ((Me.MaxY - Me.MinY) ^ 2)) ^ (1 / 2)
        Dim pmVector As PointM = vector.UnitVector().Ratio(len)
        Dim outerPtM As PointM = ptm.Translate(pmVector)
        Dim outerSeg As New SegmentM(ptm, outerPtM)

        'Find intersection dist between
        Dim pointOnPoly As PointOnPolyline = Nothing
        Dim closestDist As Double = Double.MaxValue
        For i As Integer = 0 To Me.SegmentCount - 1
            Dim seg As SegmentM = Me.Segment(i)
            Dim thisX1 As Double, thisX2 As Double, otherX1 As Double, otherX2 As Double
            If seg.Intersects(outerSeg, thisX1, thisX2, otherX1, otherX2, tolerance) Then
                If otherX2 < closestDist Then
                    pointOnPoly = New PointOnPolyline(seg.PointAtFraction(otherX1), i, otherX1)
                    closestDist = otherX2
                End If
            End If
        Next

        ' When the ray meets no segment, the result falls back to the plain nearest point on the
        ' line.
        If Not closestDist < Double.MaxValue Then
            Return Me.NearestPointOnPolyline(ptm, 0)
        End If

        Return pointOnPoly
    End Function
#End Region

#Region "MapFeature"
    ''' <summary>
    ''' True as soon as any segment is within nearDistance of the point.
    ''' </summary>
    Public Overrides Function SpatialSelect(PointM As PointM, nearDistance As Double) As Boolean
        For i As Integer = 0 To SegmentCount() - 1
            If Segment(i).SpatialSelect(PointM, nearDistance) Then
                Return True
            End If
        Next
        Return False
    End Function
    Public Overrides Function SpatialSelect(extent As Extent) As Boolean
        For i As Integer = 0 To SegmentCount() - 1
            If Segment(i).SpatialSelect(extent) Then
                Return True
            End If
        Next
        Return False
    End Function
#End Region

#Region "Point at location on polyline"
    Public Function FirstPointOnPolyline() As PointOnPolyline
        If Count = 0 Then Return Nothing
        Return New PointOnPolyline(_pointM.First(), 0, 0)
    End Function
    ''' <summary>
    ''' Reports the last vertex as the end (fraction 1) of the last segment. For a line with one
    ''' point, that is segment -1.
    ''' </summary>
    Public Function LastPointOnPolyline() As PointOnPolyline
        If Count = 0 Then Return Nothing
        Return New PointOnPolyline(_pointM.Last(), SegmentCount() - 1, 1)
    End Function
    Public Function Midpoint() As PointOnPolyline
        Return Me.PointAtFraction(0.5)
    End Function
    ''' <summary>
    ''' Walks the segments, adding up length, until the total reaches the target. The fraction is
    ''' the remainder divided by that segment's length. Example: lengths 3, 4 and 5 (total 12) at
    ''' fraction 0.5 give a target of 6, which falls on segment 1 at (6-3)/4 = 0.75.
    ''' </summary>
    Public Function PointAtFraction(fraction As Double) As PointOnPolyline
        If fraction <= 0 Then Return FirstPointOnPolyline()
        If fraction >= 1 Then Return LastPointOnPolyline()

        Dim sd As Double = 0
        fraction = Utility.Math.GetInRange(fraction, 0, 1)
        Dim target As Double = Length * fraction
        For i As Integer = 0 To SegmentCount() - 1
            Dim prevSD As Double = sd
            Dim segLength As Double = Segment(i).Length
            sd += segLength
            If sd >= target Then
                Dim lenToTarget As Double = target - prevSD
                Dim failSafefraction As Double = lenToTarget / segLength
                Return New PointOnPolyline(Segment(i).PointAtFraction(failSafefraction), i, failSafefraction)
            End If
        Next
        Return LastPointOnPolyline()
    End Function
    ''' <summary>
    ''' Works the same way as PointAtFraction, with the target given directly as a distance.
    ''' Distances at or past either end return the first or last point.
    ''' </summary>
    Public Function PointAtDistance(distance As Double) As PointOnPolyline
        If distance <= 0 Then Return FirstPointOnPolyline()
        If distance >= Length Then Return LastPointOnPolyline()

        Dim sd As Double = 0
        For i As Integer = 0 To SegmentCount() - 1
            Dim prevSD As Double = sd
            Dim segLength As Double = Segment(i).Length
            sd += segLength
            If sd >= distance Then
                Dim lenToTarget As Double = distance - prevSD
                Dim failSafeFrac As Double = lenToTarget / segLength
                Return New PointOnPolyline(Segment(i).PointAtFraction(failSafeFrac), i, failSafeFrac)
            End If
        Next
        Return LastPointOnPolyline()
    End Function
    ''' <summary>
    ''' The distances must be ascending, because the walk only moves forward. Distances past the end
    ''' are filled with the last point. A distance of 0 or less is not clamped and gets a fraction
    ''' of 0 or less on segment 0. An empty or Nothing list returns Nothing.
    ''' </summary>
    Public Function PointsAtDistancesSorted(distances As List(Of Double)) As List(Of PointOnPolyline)
        If distances.IsNullOrEmpty Then Return Nothing

        Dim list As New List(Of PointOnPolyline)(distances.Count)
        Dim sd As Double = 0
        Dim prevSD As Double = 0
        Dim distIdx As Integer = 0
        Dim currDist As Double = distances.First
        For i As Integer = 0 To SegmentCount() - 1
            prevSD = sd
            Dim seg As SegmentM = Segment(i)
            Dim segLength As Double = seg.Length
            sd += segLength

            While sd >= currDist
                Dim lenToTarget As Double = currDist - prevSD
                Dim failSafeFrac As Double = lenToTarget / segLength
                list.Add(New PointOnPolyline(seg.PointAtFraction(failSafeFrac), i, failSafeFrac))

                distIdx += 1
                ' Exit For leaves the segment loop from inside the While once every distance has a
                ' point.
                If distIdx = distances.Count Then Exit For
                currDist = distances(distIdx)
            End While
        Next

        Dim lastPtOnPoly As PointOnPolyline = LastPointOnPolyline()
        While distances.Count > list.Count
            list.Add(lastPtOnPoly)
        End While
        Return list
    End Function
#End Region

#Region "Splitting and adding points"
    ''' <summary>
    ''' The piece count is the length divided by the requested size and rounded to the nearest
    ''' integer. Example: length 100 with size 30 gives 3 pieces of 33.33 and points at 0, 33.33,
    ''' 66.67 and 100. One piece or fewer returns only the two end points.
    ''' </summary>
    Public Function SplitLineEvenly(approxSplitLength As Double, Optional ByRef actualSplitLength As Double = 0) As List(Of PointOnPolyline)
        Dim splitCount As Integer = CInt(Me.Length / approxSplitLength)
        If splitCount <= 1 Then
            actualSplitLength = Me.Length
            Return New PointOnPolyline() {FirstPointOnPolyline(), LastPointOnPolyline()}.ToList
        End If

        actualSplitLength = Me.Length / splitCount
        Dim splitPline As List(Of PointOnPolyline) = SplitLineExactly(actualSplitLength)
        ' Rounding can make the last split target fall just past the length. In that case the end
        ' point is added so there are always splitCount+1 points.
        If splitPline.Count() <> splitCount + 1 Then
            splitPline.Add(LastPointOnPolyline())
        End If
        Return splitPline
    End Function
    ''' <summary>
    ''' Returns the first point, then a point at every whole multiple of splitLength, stopping once
    ''' the next multiple exceeds the length. Example: length 10 with split 4 gives 0, 4 and 8. With
    ''' addLastPoint, 10 is added because it is more than 0.0001 away from 8.
    ''' </summary>
    Public Function SplitLineExactly(splitLength As Double, Optional addLastPoint As Boolean = False) As List(Of PointOnPolyline)
        If splitLength <= 0 Then Return New List(Of PointOnPolyline)()
        Dim plineLen As Double = Me.Length
        Dim maxpoints As Integer = CInt(Math.Ceiling(plineLen / splitLength)) + 1
        Dim sd As Double = 0
        Dim targetSplit As Double = splitLength
        Dim splitLine As New List(Of PointOnPolyline)(maxpoints)
        splitLine.Add(FirstPointOnPolyline())
        Dim prevSD As Double = 0
        For i As Integer = 0 To SegmentCount() - 1
            prevSD = sd
            Dim seg As SegmentM = Segment(i)
            Dim segLen As Double = seg.Length
            sd += segLen
            While sd >= targetSplit
                Dim lenToTarget As Double = targetSplit - prevSD
                Dim failSafeFrac As Double = lenToTarget / segLen
                splitLine.Add(New PointOnPolyline(seg.PointAtFraction(failSafeFrac), i, failSafeFrac))
                targetSplit += splitLength
                If targetSplit > plineLen Then
                    Exit For
                End If
            End While
        Next
        If addLastPoint Then
            If splitLine.Last().PointM.DistanceTo(LastPointOnPolyline.PointM()) > 0.0001 Then
                splitLine.Add(LastPointOnPolyline())
            End If
        End If
        Return splitLine
    End Function
    ''' <summary>
    ''' The piece count is rounded up, so any line longer than splitLengthDivisor is split, and the
    ''' end point is always included.
    ''' </summary>
    Public Function SplitLineTargetValues(splitLengthDivisor As Double) As List(Of PointOnPolyline)
        Dim pieces As Int32 = CInt(Math.Ceiling(Me.Length() / splitLengthDivisor))
        If pieces <= 1 Then Return New PointOnPolyline() {FirstPointOnPolyline(), LastPointOnPolyline()}.ToList
        Return SplitLineExactly(splitLengthDivisor, True)
    End Function
#End Region

#Region "String"
    ''' <summary>
    ''' Fractions of exactly 0 or 1 return the stored vertex without interpolating. segIndex is
    ''' treated as a vertex index, which matches a single-part line.
    ''' </summary>
    Public Function PointMOnLine(segIndex As Integer, fraction As Double) As PointM
        If fraction = 0 Then Return _pointM(segIndex)
        If fraction = 1 Then Return _pointM(segIndex + 1)
        Return [Segment](segIndex).PointAtFraction(fraction)
    End Function
    Public Overrides Function ToString() As String
        Return "Polyline" & PointLabel(HasZ, HasM)
    End Function
    ''' <summary>
    ''' Parts are separated by two point separators in a row. Example: with ";" a two-part line
    ''' becomes "p0;p1;;p2;p3".
    ''' </summary>
    Protected Overrides Function ToSString(separatorCharacter As String, pointSeparatorCharacter As String, xyFormat As String, zmFormat As String) As String
        Dim sb As New System.Text.StringBuilder()
        For pIdx As Integer = 0 To PartsCount() - 1
            If pIdx > 0 Then
                sb.Append(pointSeparatorCharacter + pointSeparatorCharacter)
            End If
            For i As Integer = PartStartIndex(pIdx) To PartEndIndex(pIdx)
                sb.Append(_pointM(i).ToSString(separatorCharacter, xyFormat, zmFormat, True, True))
                If i < PartEndIndex(pIdx) Then
                    sb.Append(pointSeparatorCharacter)
                End If
            Next
        Next
        Return sb.ToString()
    End Function
#End Region

#Region "MapFeature"
    ''' <summary>
    ''' A polyline is drawn with a pen only. These flags never change in the code shown.
    ''' </summary>
    Private _UsesPointSymbol As Boolean = False
    Public Overrides ReadOnly Property UsesPointSymbol() As Boolean
        Get
            Return _UsesPointSymbol
        End Get
    End Property
    Private _UsesPen As Boolean = True
    Public Overrides ReadOnly Property UsesPen() As Boolean
        Get
            Return _UsesPen
        End Get
    End Property
    Private _UsesBrush As Boolean = False
    Public Overrides ReadOnly Property UsesBrush() As Boolean
        Get
            Return _UsesBrush
        End Get
    End Property
    Private _UsesSurfaceFill As Boolean = False
    Public Overrides ReadOnly Property UsesSurfaceFill() As Boolean
        Get
            Return _UsesSurfaceFill
        End Get
    End Property

    ''' <summary>
    ''' The keys PlotGraphic looks up in its PlotOptionCollection. GetAvailablePlotOptions offers
    ''' the same names.
    ''' </summary>
    Public Const sDirectionalArrows As String = "Directional Arrows"
    Public Const sDrawStationingTicks As String = "Stationing Tick Marks"
    Public Const sDrawPoints As String = "Draw Points"
    Public Const sLabelSegments As String = "Label Segment Indexes"

    Public Overrides Function PlotFeature(plot As Plot, g As Graphics, symbology As Symbology, Optional plotOptions As PlotOptionCollection = Nothing) As Boolean
        Return PlotGraphic(plot.Raster(), g, symbology.Pen, plotOptions)
    End Function
    Public Overrides Function PlotGraphic(raster As RasterM, g As Graphics, symbology As Symbology) As Boolean
        Return PlotGraphic(raster, g, symbology.Pen, Nothing)
    End Function
    Public Overloads Function PlotGraphic(raster As RasterM, g As Graphics, pen As Pen, Optional plotOptions As PlotOptionCollection = Nothing) As Boolean
        ' A Static local in an instance method is kept per Polyline instance, so this pen is
        ' created once for each line that is drawn.
        Static pointPen As New Pen(Brushes.Black, 2.0!)

        Dim segmentsWithDrawnTicks As HashSet(Of Integer) = Nothing
        If plotOptions IsNot Nothing AndAlso plotOptions(sDrawStationingTicks) Then
            segmentsWithDrawnTicks = New HashSet(Of Integer)()
        End If

        ' When the whole line is inside the raster, segments are drawn directly. A segment whose
        ' ends map to the same pixel is skipped, along with its points and ticks. This branch
        ' returns True even if every segment was skipped.
        If raster.Contains(Me) Then
            For i As Integer = 0 To SegmentCount() - 1
                Dim seg As SegmentM = [Segment](i)
                Dim ptA As System.Drawing.Point = raster.PixelPoint(seg.A)
                Dim ptB As System.Drawing.Point = raster.PixelPoint(seg.B)
                If ptA.X <> ptB.X OrElse ptA.Y <> ptB.Y Then
                    g.DrawLine(pen, ptA, ptB)
                    If plotOptions IsNot Nothing AndAlso plotOptions(sDrawPoints) Then
                        g.DrawEllipse(pointPen, ptA.X - 3, ptA.Y - 3, 6, 6)
                        ' Each segment draws a circle at its start. Only the last segment also
                        ' draws its end, so no vertex is circled twice.
                        If i = Me.SegmentCount - 1 Then
                            g.DrawEllipse(pointPen, ptB.X - 3, ptB.Y - 3, 6, 6)
                        End If
                    End If
                    'Record that that segment had ticks drawn
                    If segmentsWithDrawnTicks IsNot Nothing Then
                        segmentsWithDrawnTicks.Add(i)
                    End If
                End If
            Next

            If plotOptions IsNot Nothing AndAlso plotOptions(sDirectionalArrows) Then DrawArrowHead(raster, g, pen)
            If plotOptions IsNot Nothing AndAlso plotOptions(sLabelSegments) Then LabelSegments(raster, g, pen)
            ' Ticks are drawn only on the segments recorded above, so ticks do not appear on
            ' segments that were not drawn.
            If plotOptions IsNot Nothing AndAlso plotOptions(sDrawStationingTicks) Then RenderTicksEfficient(segmentsWithDrawnTicks, raster, g)
            Return True
        ElseIf raster.Overlaps(Me) Then
            Dim plotted As Boolean = False
            For i As Integer = 0 To SegmentCount() - 1
                Dim seg As SegmentM = [Segment](i)
                If seg.PlotGraphic(raster, g, pen) Then
                    If segmentsWithDrawnTicks IsNot Nothing Then
                        segmentsWithDrawnTicks.Add(i)
                    End If
                    If plotOptions IsNot Nothing AndAlso plotOptions(sDrawPoints) Then
                        Dim ptA As System.Drawing.Point = raster.PixelPoint(seg.A)
                        Dim ptB As System.Drawing.Point = raster.PixelPoint(seg.B)
                        g.DrawEllipse(pointPen, ptA.X - 3, ptA.Y - 3, 6, 6)
                        If i = Me.SegmentCount - 1 Then
                            g.DrawEllipse(pointPen, ptB.X - 3, ptB.Y - 3, 6, 6)
                        End If
                    End If
                    plotted = True
                End If
            Next
            If plotted AndAlso plotOptions IsNot Nothing AndAlso plotOptions(sDirectionalArrows) Then DrawArrowHead(raster, g, pen)
            If plotted AndAlso plotOptions IsNot Nothing AndAlso plotOptions(sLabelSegments) Then LabelSegments(raster, g, pen)
            If plotted AndAlso plotOptions IsNot Nothing AndAlso plotOptions(sDrawStationingTicks) Then RenderTicksEfficient(segmentsWithDrawnTicks, raster, g)
            Return plotted
        Else
            Return False
        End If
    End Function
    Private Shared _arrowPen As New Pen(Brushes.Black, 1.0!)
    ''' <summary>
    ''' The arrow points from the point at 95% of the length toward the last vertex, in pixel space.
    ''' Its size is capped at 20 pixels, and it is shorter when that last 5% spans fewer pixels on
    ''' screen.
    ''' </summary>
    Private Sub DrawArrowHead(raster As RasterM, g As Graphics, pen As Pen)
        If [IsValid]() Then
            Dim ptm1 As PointM = Me.PointAtDistance(Me.Length * 0.95).PointM()
            Dim ptm2 As PointM = Me.LastPointM()
            Dim seg As New SegmentM(ptm1, ptm2)
            Dim pixPoint As System.Drawing.Point = raster.CreatePixelPoint(seg.A.X, seg.A.Y)
            Dim pixPoint2 As System.Drawing.Point = raster.CreatePixelPoint(seg.B.X, seg.B.Y)
            Dim dx As Integer = pixPoint2.X - pixPoint.X
            Dim dy As Integer = pixPoint2.Y - pixPoint.Y
            Dim arrowLength As Integer = CInt(Math.Sqrt((CDbl(dx) * CDbl(dx)) + (CDbl(dy) * CDbl(dy))))
            arrowLength = Math.Min(arrowLength, 20)
            Utility.Drawing.DrawArrowHead(g, pen, pixPoint2.X, pixPoint2.Y, pixPoint.X, pixPoint.Y, arrowLength)
        End If
    End Sub

    ''' <summary>
    ''' Writes each segment's global number above its midpoint, for midpoints inside the raster.
    ''' DrawStringCheckOverlap handles labels that collide.
    ''' </summary>
    Protected Sub LabelSegments(raster As RasterM, g As Graphics, pen As Pen)
        Static aBrush As Brush = New SolidBrush(Color.Black)
        Static aPen2 As Pen = New Pen(Brushes.Black, 2.0!)
        Static aPen1 As Pen = New Pen(Brushes.Black, 1.0!)
        Dim aFont As Font = SharedData.RegularFont
        For i As Integer = 0 To SegmentCount() - 1
            Dim midpt As PointM = [Segment](i).MidPoint()
            If raster.Contains(midpt) Then
                Dim midptPixel As System.Drawing.Point = raster.CreatePixelPoint(midpt)
                Utility.Drawing.DrawStringCheckOverlap(raster, Nothing, g, aFont, aBrush, Utility.Drawing.StringPosition.Above, midptPixel.X, midptPixel.Y, i.ToString)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Aims for one major tick about every 100 cells. The target is scaled by a power of ten into
    ''' the range 1 to 10, and the nearest of 1, 2.5, 5 and 10 is picked. The minor spacing is a
    ''' fifth of the major spacing. Example: cell size 3 gives 300, scale 100 and 3; 2.5 is nearest,
    ''' so the ticks are 250 major and 50 minor.
    ''' </summary>
    Private Sub ComputeBestTickSizes(raster As RasterM, ByRef majorTickDistance As Double, ByRef minorTickDistance As Double)
        Dim polylineLength As Double = Length
        Dim tickSize As Double = 100.0# * raster.CellSize
        Dim m As Double = Math.Pow(10.0#, Math.Floor(Math.Log10(tickSize)))
        Dim dist As Double = tickSize / m
        Static acceptableNumbers As Single() = New Single() {1.0!, 2.5!, 5.0!, 10.0!}
        'Evaluate which is closer to the desired target distance
        Dim dDiff As Single = Single.MaxValue
        Dim bestDist As Single = 0.0!
        For i As Integer = 0 To acceptableNumbers.Length - 1
            Dim testDist As Single = acceptableNumbers(i)
            Dim checkDist As Single = Math.Abs(dist - testDist)
            If checkDist < dDiff Then
                dDiff = checkDist
                bestDist = testDist
            End If
        Next
        majorTickDistance = bestDist * m
        minorTickDistance = majorTickDistance / 5.0#
    End Sub
    ''' <summary>
    ''' Places ticks by splitting the whole line rather than per segment. Major ticks are labelled i
    ''' times the spacing, and the last one is labelled with the total length. Minor ticks are drawn
    ''' without labels.
    ''' </summary>
    Private Sub RenderTicks(raster As RasterM, g As Graphics)
        Dim majorTickDistance As Double
        Dim minorTickDistance As Double
        Dim polylineLength As Double = Length

        ComputeBestTickSizes(raster, majorTickDistance, minorTickDistance)
        Dim majorTicks As List(Of PointOnPolyline) = SplitLineTargetValues(majorTickDistance)
        Dim minorTicks As List(Of PointOnPolyline) = SplitLineExactly(minorTickDistance)
        Static tickPen As Pen = New Pen(Brushes.Black, 2.0!)
        Static minorTickPen As Pen = New Pen(Brushes.Black, 1.0!)
        Dim QuarterLength As Single = CSng(10 * raster.CellSize * 2.0)
        Dim MinorTickLength As Single = CSng(7.5 * raster.CellSize * 2.0)

        Dim BestRounding As Integer
        ' Uses the same digit thresholds as ComputeBestRoundingDisplay: wider tick spacing shows
        ' fewer decimals.
        If majorTickDistance > 1000.0# Then
            BestRounding = 0
        ElseIf majorTickDistance > 100.0# Then
            BestRounding = 1
        ElseIf majorTickDistance > 10.0# Then
            BestRounding = 2
        ElseIf majorTickDistance > 1.0# Then
            BestRounding = 3
        ElseIf majorTickDistance > 0.1 Then
            BestRounding = 4
        ElseIf majorTickDistance > 0.01 Then
            BestRounding = 5
        Else
            BestRounding = 6
        End If

        Dim labelFont As Font = SharedData.RegularFont
        Dim aBrush As Brush = New SolidBrush(Color.Black)

        Dim RenderTickLabel As Action(Of List(Of PointOnPolyline), Double, Pen, Boolean) = _
            Sub(plineSplit As List(Of PointOnPolyline), tickSize As Double, pen As Pen, renderTB As Boolean)
                If Not plineSplit.IsNullOrEmpty Then
                    For i As Integer = 0 To plineSplit.Count - 1
                        Dim pt As PointOnPolyline = plineSplit(i)
                        Dim ptLoc As PointM = pt.PointM()
                        Dim labelVal As Double
                        If i = plineSplit.Count - 1 Then
                            labelVal = Length
                        Else
                            labelVal = i * majorTickDistance
                        End If
                        If raster.Contains(ptLoc) Then
                            Dim segIdx As Integer = pt.SegmentIndex()
                            Dim seg = Segment(segIdx)
                            ' A zero-length segment has no direction, so a neighbouring segment
                            ' supplies the tick's orientation.
                            If seg.Length = 0 Then
                                If segIdx > 0 Then
                                    seg = Segment(segIdx - 1)
                                Else
                                    If segIdx >= SegmentCount() Then Continue For
                                    seg = Segment(segIdx + 1)
                                End If
                            End If
                            Dim tickSeg As SegmentM = seg.PerpendicularSegment(tickSize)
                            tickSeg.MoveMidpointTo(ptLoc)
                            tickSeg.PlotGraphic(raster, g, pen)
                            If renderTB Then
                                Dim stationValue As String = Math.Round(labelVal, BestRounding).ToString()
                                Dim textLocation As System.Drawing.Point
                                ' The label goes at the tick end with the larger X and moves 30
                                ' pixels toward smaller pixel Y when that end also has the larger
                                ' Y.
                                If (tickSeg.A.X > tickSeg.B.X) Then
                                    textLocation = raster.PixelPoint(tickSeg.A)
                                    If tickSeg.A.Y > tickSeg.B.Y Then
                                        textLocation.Y -= 30
                                    End If
                                Else
                                    textLocation = raster.PixelPoint(tickSeg.B)
                                    If tickSeg.B.Y > tickSeg.A.Y Then
                                        textLocation.Y -= 30
                                    End If
                                End If

                                Utility.Drawing.DrawStringCheckOverlap(raster, Nothing, g, labelFont, aBrush, Utility.Drawing.StringPosition.Left, textLocation.X, textLocation.Y, stationValue)
                            End If
                        End If
                    Next
                End If
            End Sub

        RenderTickLabel(majorTicks, QuarterLength, tickPen, True)
        RenderTickLabel(minorTicks, MinorTickLength, minorTickPen, False)
        aBrush.Dispose()
    End Sub

    ''' <summary>
    ''' The minor spacing is a fifth of the major spacing, so every fifth minor tick coincides with
    ''' a major tick and is skipped.
    ''' </summary>
    Private Const MajorMinorTickRatio As Integer = 5
    ''' <summary>
    ''' Draws ticks only on the segments that were actually plotted, working out which tick
    ''' multiples fall inside each segment from the cumulative lengths. The entry for segment i is
    ''' the distance at the segment's end, so distAtA holds the end station and distAtB the start
    ''' station. Station values within 0.0001 of 0 or of the total length are snapped to them.
    ''' </summary>
    Private Sub RenderTicksEfficient(segsPlotted As HashSet(Of Integer), raster As RasterM, g As Graphics)
        Static currBrush As Brush = New SolidBrush(Color.Black)
        Static majorTickPen As Pen = New Pen(Brushes.Black, 2.0!)
        Static minorTickPen As Pen = New Pen(Brushes.Black, 1.0!)

        Dim rFont As Font = SharedData.RegularFont
        Dim lineLength As Double = Length
        If segsPlotted Is Nothing OrElse segsPlotted.Count = 0 Then Return
        Dim majorTickDistance As Double
        Dim minorTickDistance As Double
        ComputeBestTickSizes(raster, majorTickDistance, minorTickDistance)
        Dim maxDepthRounding As Integer = ComputeBestRoundingDisplay(majorTickDistance)
        Dim quarterLength As Single = CSng(10 * raster.CellSize * 2.0)
        Dim MinorTickLength As Single = CSng(7.5 * raster.CellSize * 2.0)

        Dim cumulLengths As Double() = CumulativeSegmentLengths()
        For Each i As Integer In segsPlotted
            Dim seg As SegmentM = [Segment](i)
            Dim segLen As Double = seg.Length
            If segLen <= 0 Then Continue For
            Dim distAtA As Double = cumulLengths(i)
            Dim distAtB As Double = distAtA - segLen
            If Math.Abs(distAtB - 0.0#) < 0.0001 Then distAtB = 0.0#
            If Math.Abs(lineLength - distAtA) < 0.0001 Then distAtA = lineLength

            ' The tick numbers run from the first whole multiple at or after the segment start to
            ' the last one at or before its end.
            Dim tickIdxStartMajor As Integer = CInt(Math.Ceiling(distAtB / majorTickDistance))
            Dim tickIdxEndMajor As Integer = CInt(Math.Floor(distAtA / majorTickDistance))
            Dim tickIdxStartMinor As Integer = CInt(Math.Ceiling(distAtB / minorTickDistance))
            Dim tickIdxEndMinor As Integer = CInt(Math.Floor(distAtA / minorTickDistance))
            ' The last segment gets one more tick number. Its station is then clamped to the line
            ' length, so a tick lands at the very end labelled with the total length. Example:
            ' length 12 with major spacing 5, where the last segment runs from 7 to 12. The
            ' numbers 2 and 3 give ticks at 10 and 12.
            If i = Me.SegmentCount - 1 Then
                tickIdxEndMajor += 1
                tickIdxEndMinor += 1
            End If

            For j As Integer = tickIdxStartMajor To tickIdxEndMajor
                Dim lenAlong As Double = j * majorTickDistance
                If lenAlong > lineLength Then lenAlong = lineLength
                Dim distAlongSeg As Double = lenAlong - distAtB
                ' Major ticks allow 0.0001 of slack at the segment ends. Minor ticks below use
                ' exact bounds.
                If distAlongSeg < -0.0001 OrElse distAlongSeg > segLen + 0.0001 Then Continue For
                Dim ptAt = seg.PointAtDistance(distAlongSeg)
                If raster.Contains(ptAt) Then
                    Dim tickSeg As SegmentM = seg.PerpendicularSegment(quarterLength)
                    tickSeg.MoveMidpointTo(ptAt)
                    tickSeg.PlotGraphic(raster, g, majorTickPen)

                    Dim stationValue As String = Math.Round(lenAlong, maxDepthRounding).ToString()
                    Dim maxTextLoc As System.Drawing.Point
                    Dim tbTextPos As Utility.Drawing.StringPosition = Utility.Drawing.BestSegmentLabelStringPosition(tickSeg, raster, maxTextLoc)
                    Utility.Drawing.DrawStringCheckOverlap(raster, Nothing, g, rFont, currBrush, tbTextPos, maxTextLoc.X, maxTextLoc.Y, stationValue)
                End If
            Next

            For j As Integer = tickIdxStartMinor To tickIdxEndMinor
                If j Mod MajorMinorTickRatio = 0 Then Continue For
                Dim lenAlong As Double = j * minorTickDistance
                If lenAlong > lineLength Then lenAlong = lineLength
                Dim distAlongSeg As Double = lenAlong - distAtB
                If distAlongSeg < 0.0 OrElse distAlongSeg > segLen Then Continue For
                Dim ptAt = seg.PointAtDistance(distAlongSeg)
                If raster.Contains(ptAt) Then
                    Dim tickSeg As SegmentM = seg.PerpendicularSegment(MinorTickLength)
                    tickSeg.MoveMidpointTo(ptAt)
                    tickSeg.PlotGraphic(raster, g, minorTickPen)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Returns the number of decimals for station labels. Wider tick spacing shows fewer decimals.
    ''' Example: spacing 250 returns 1, and spacing 2.5 returns 3.
    ''' </summary>
    Public Shared Function ComputeBestRoundingDisplay(majorTickDist As Double) As Integer
        If majorTickDist > 1000.0# Then
            Return 0
        ElseIf majorTickDist > 100.0# Then
            Return 1
        ElseIf majorTickDist > 10.0# Then
            Return 2
        ElseIf majorTickDist > 1.0# Then
            Return 3
        ElseIf majorTickDist > 0.1 Then
            Return 4
        ElseIf majorTickDist > 0.01 Then
            Return 5
        Else
            Return 6
        End If
    End Function

    ''' <summary>
    ''' Each segment's ends are passed through the transform before conversion to pixels, and
    ''' segments that collapse to one pixel are skipped. There is no containment or overlap test, so
    ''' the result is always True.
    ''' </summary>
    Public Overrides Function PlotGraphicTransform(raster As RasterM, g As Graphics, transform As Transform, symbology As Symbology) As Boolean
        For i As Integer = 0 To SegmentCount() - 1
            Dim seg As SegmentM = [Segment](i)
            Dim pt1 As PointM = seg.A
            Dim pt2 As PointM = seg.B
            transform.TransformPointM(pt1)
            transform.TransformPointM(pt2)
            Dim ptA As System.Drawing.Point = raster.PixelPoint(pt1)
            Dim ptB As System.Drawing.Point = raster.PixelPoint(pt2)
            If ptA.X <> ptB.X OrElse ptA.Y <> ptB.Y Then
                g.DrawLine(symbology.Pen, ptA, ptB)
            End If
        Next
        Return True
    End Function

    Public Overrides Function AvailablePlotOptions(debugMode As Boolean) As List(Of PlotOption)
        Return GetAvailablePlotOptions(debugMode)
    End Function
#End Region

    Public Overrides Function GetMutableView() As EditLayers.IEditableFeature
        Return New PolylineEditable(Me)
    End Function

    ''' <summary>
    ''' Nothing means one part covering all vertices. Otherwise it holds the ascending start vertex
    ''' of each part.
    ''' </summary>
    Protected _partStartIndex As IList(Of Integer) = Nothing

    ''' <summary>
    ''' The empty instance returned by NullPolyline. It is shared by every caller.
    ''' </summary>
    Private Shared _nullPolyline As New Polyline(New PointMs())

    ''' <summary>
    ''' Filled on the first call to GetAllSelfIntersections and returned as is on later calls.
    ''' </summary>
    Private _selfIntersections As List(Of PointIntersect)
End Class
