''' <summary>
''' Converts points, TIN triangles and polygons into Clipper integer paths by multiplying
''' coordinates by precisionShift, runs a Clipper union, difference, intersection or offset, and
''' turns the integer result back into a multi-part Polygon by dividing by the same factor. Merges
''' add the first path as subject and the later ones as clip, so one non-zero union covers them all.
''' Where a Clipper call is wrapped in Try, a failure comes back as Nothing. The converters turn a
''' Nothing or empty solution into a Nothing polygon, so callers should expect Nothing rather than
''' an exception. Each function uses one precisionShift for both directions, so output coordinates
''' come back in the input's units.
''' </summary>
Public Module GeoProcessing

    ''' <summary>
    ''' Merges all of the triangles in a TIN together into a polygon
    ''' </summary>
    ''' <param name="tin">The TIN to be merged.</param>
    ''' <param name="filterTolerance">Optional. Used to simplify the resulting point by Douglas-Peucker simplification.</param>
    ''' <param name="precisionShift">Optional. Used to specify the precision by which to convert the double precision TIN coordinates to Clipper ints.
    ''' Should be set to 1000 for typical foot units.</param>
    <Runtime.CompilerServices.Extension>
    Public Function MergeTin(tin As Tin, Optional filterTolerance As Double = Double.NaN,
                             Optional precisionShift As Double = 1000) As Polygon

        ' Each TIN point is scaled once into clPts, so triangles that share a vertex index get
        ' identical integer coordinates and their common edges match exactly in the union. For
        ' example, x = 12.3456 with precisionShift 1000 gives CLng(12345.6) = 12346.
        Dim n As Integer = tin.Count

        Dim clPts(n) As ClipperLib.IntPoint
        For i As Integer = 0 To n - 1
            Dim pt = tin.PointM(i)
            clPts(i).X = CLng(pt.X * precisionShift)
            clPts(i).Y = CLng(pt.Y * precisionShift)
        Next

        Dim thisClip As New List(Of ClipperLib.IntPoint)
        Dim clipper As New ClipperLib.Clipper()
        ' Each triangle becomes a closed four-point path, with its first vertex repeated. Only
        ' triangle 0 is the subject and every later one is a clip path. A non-zero union of
        ' subject and clip then merges all triangles into one outline.
        For triIdx As Integer = 0 To tin.TriangleCount - 1
            Dim i0, i1, i2 As Integer
            tin.TrianglePoints(triIdx, i0, i1, i2)
            thisClip.Clear()
            thisClip.Add(clPts(i0))
            thisClip.Add(clPts(i1))
            thisClip.Add(clPts(i2))
            thisClip.Add(clPts(i0))
            If triIdx = 0 Then
                clipper.AddPath(thisClip, ClipperLib.PolyType.ptSubject, True)
            Else
                clipper.AddPath(thisClip, ClipperLib.PolyType.ptClip, True)
            End If
        Next

        ' MergeClipperPoints returns Nothing if Clipper throws, and the converter maps that to a
        ' Nothing polygon. A filterTolerance other than NaN simplifies each ring on the way back.
        Return ConvertClipperPointsToPolygon(MergeClipperPoints(clipper), filterTolerance, precisionShift)
    End Function

    ''' <summary>
    ''' CLng rounds to the nearest integer rather than truncating, so 1.2346 with precisionShift
    ''' 1000 becomes 1235.
    ''' </summary>
    Public Function MakeIntPoint(pt As PointM, Optional precisionShift As Double = 1000) As ClipperLib.IntPoint
        Dim intPt As ClipperLib.IntPoint
        intPt.X = CLng(pt.X * precisionShift)
        intPt.Y = CLng(pt.Y * precisionShift)
        Return intPt
    End Function

    ''' <summary>
    ''' Appends to intPoints without clearing it, so a caller that reuses the list must clear it
    ''' first, as ContourTIN does before each triangle.
    ''' </summary>
    Public Sub PointMsToIntPoints(pts As PointMs, intPoints As List(Of ClipperLib.IntPoint), Optional precisionShift As Double = 1000)
        For i = 0 To pts.Count - 1
            intPoints.Add(MakeIntPoint(pts(i), precisionShift))
        Next
    End Sub

    ''' <summary>
    ''' Contours the M attributes of a TIN to create an areal polygon.
    ''' </summary>
    <Runtime.CompilerServices.Extension>
    Public Function ContourTINM(tin As Tin, minM As Single, maxM As Single,
                                Optional filterTolerance As Double = Double.NaN,
                                Optional precisionShift As Double = 1000) As Polygon

        ' The selector makes ContourTIN read each point's M value; ContourTINZ differs only in
        ' reading Z.
        Return ContourTIN(tin, minM, maxM, Function(ptm As PointM) ptm.M, filterTolerance, precisionShift)

    End Function

    ''' <summary>
    ''' Contours the Z attributes of a TIN to create an areal polygon.
    ''' </summary>
    <Runtime.CompilerServices.Extension>
    Public Function ContourTINZ(tin As Tin, minZ As Single, maxZ As Single, Optional filterTolerance As Double = Double.NaN,
                                Optional precisionShift As Double = 1000) As Polygon

        Return ContourTIN(tin, minZ, maxZ, Function(ptm As PointM) ptm.Z, filterTolerance, precisionShift)

    End Function

    ''' <summary>
    ''' For each triangle, TriangleContour is given minV, maxV and the selector V and writes into
    ''' pm. pm is reused across triangles and is read only when it is left nonempty. Each nonempty
    ''' result is scaled to integer units and added to the clipper, and one union merges them. If no
    ''' triangle yields points, the clipper holds no paths, the union solution is empty and the
    ''' result is Nothing.
    ''' </summary>
    <Runtime.CompilerServices.Extension>
    Public Function ContourTIN(tin As Tin, minV As Single, maxV As Single, V As Func(Of PointM, Double),
                               Optional filterTolerance As Double = Double.NaN, Optional precisionShift As Double = 1000) As Polygon

        Dim clipper As New ClipperLib.Clipper
        Dim pm As New PointMs
        Dim ptClip As New List(Of ClipperLib.IntPoint)
        ' Tracks whether a subject path exists yet, because the first triangles may yield nothing.
        ' The first nonempty contour becomes the subject and later ones become clip paths.
        Dim firstPoly As Boolean = False
        For i As Integer = 0 To tin.TriangleCount - 1
            tin.TriangleContour(i, minV, maxV, V, pm)
            If pm.Count <> 0 Then
                ptClip.Clear()
                PointMsToIntPoints(pm, ptClip, precisionShift)
                If Not firstPoly Then
                    firstPoly = True
                    clipper.AddPath(ptClip, ClipperLib.PolyType.ptSubject, True)
                Else
                    clipper.AddPath(ptClip, ClipperLib.PolyType.ptClip, True)
                End If
            End If
        Next

        Return ConvertClipperPointsToPolygon(MergeClipperPoints(clipper), filterTolerance, precisionShift)

    End Function

    ''' <summary>
    ''' Each polygon's points, in reverse order, form one integer path; all points of a polygon go
    ''' into that single path. The first polygon is the subject and the rest are clip paths. The
    ''' union is converted back through ConvertClipperPointsToPolygon2 without filtering. The list
    ''' needs at least one polygon, because polygons(0) is read.
    ''' </summary>
    <Runtime.CompilerServices.Extension>
    Public Function MergePolygons(polygons As IList(Of Polygon), Optional precisionShift As Double = 1000) As Polygon

        Dim thisClip As New List(Of ClipperLib.IntPoint)
        Dim clipper As New ClipperLib.Clipper()
        Dim offX As Double = polygons(0).FirstPointM.X
        Dim offY As Double = polygons(0).FirstPointM.Y
        offX = 0.0
        offY = 0.0

        For i As Integer = 0 To polygons.Count - 1
            ConvertSimpleFeatureToClipperPoints(polygons(i), thisClip, precisionShift, offX, offY)
            If i = 0 Then
                clipper.AddPath(thisClip, ClipperLib.PolyType.ptSubject, True)
            Else
                clipper.AddPath(thisClip, ClipperLib.PolyType.ptClip, True)
            End If
        Next

        Return ConvertClipperPointsToPolygon2(MergeClipperPoints(clipper), Double.NaN, precisionShift, offX, offY)
    End Function

    ''' <summary>
    ''' preservePgon is added as the clip path and trimPgon as the subject. The difference therefore
    ''' returns the area of trimPgon lying outside preservePgon. A Clipper exception returns
    ''' Nothing.
    ''' </summary>
    <Runtime.CompilerServices.Extension>
    Public Function ClipPolygon(preservePgon As Polygon, trimPgon As Polygon, Optional precisionShift As Double = 1000) As Polygon

        Dim thisClip As New List(Of ClipperLib.IntPoint)
        Dim clipper As New ClipperLib.Clipper()
        Dim offX As Double = preservePgon.FirstPointM.X
        Dim offY As Double = preservePgon.FirstPointM.Y
        offX = 0.0
        offY = 0.0

        ConvertSimpleFeatureToClipperPoints(preservePgon, thisClip, precisionShift, offX, offY)
        clipper.AddPath(thisClip, ClipperLib.PolyType.ptClip, True)
        ConvertSimpleFeatureToClipperPoints(trimPgon, thisClip, precisionShift, offX, offY)
        clipper.AddPath(thisClip, ClipperLib.PolyType.ptSubject, True)

        Dim solution As New List(Of List(Of ClipperLib.IntPoint))

        Try
            clipper.Execute(ClipperLib.ClipType.ctDifference, solution, ClipperLib.PolyFillType.pftNonZero, ClipperLib.PolyFillType.pftNonZero)
        Catch ex As Exception
            Return Nothing
        End Try

        Return ConvertClipperPointsToPolygon(solution, Double.NaN, precisionShift)

    End Function

    ''' <summary>
    ''' Works like the single-polygon form, but every polygon in preservePgons is a clip path. With
    ''' non-zero fill, overlapping clip paths count as one area, so the result is trimPgon minus
    ''' their combined area.
    ''' </summary>
    <Runtime.CompilerServices.Extension>
    Public Function ClipPolygon(preservePgons As List(Of Polygon), trimPgon As Polygon, Optional precisionShift As Double = 1000) As Polygon

        Dim thisClip As New List(Of ClipperLib.IntPoint)
        Dim clipper As New ClipperLib.Clipper()
        Dim offX As Double = trimPgon.FirstPointM.X
        Dim offY As Double = trimPgon.FirstPointM.Y
        offX = 0.0
        offY = 0.0

        For i As Integer = 0 To preservePgons.Count - 1
            ConvertSimpleFeatureToClipperPoints(preservePgons(i), thisClip, precisionShift, offX, offY)
            clipper.AddPath(thisClip, ClipperLib.PolyType.ptClip, True)
        Next
        ConvertSimpleFeatureToClipperPoints(trimPgon, thisClip, precisionShift, offX, offY)
        clipper.AddPath(thisClip, ClipperLib.PolyType.ptSubject, True)

        Dim solution As New List(Of List(Of ClipperLib.IntPoint))

        Try
            clipper.Execute(ClipperLib.ClipType.ctDifference, solution, ClipperLib.PolyFillType.pftNonZero, ClipperLib.PolyFillType.pftNonZero)
        Catch ex As Exception
            Return Nothing
        End Try

        Return ConvertClipperPointsToPolygon(solution, Double.NaN, precisionShift)

    End Function

    ''' <summary>
    ''' Offsets the line as an open path with square ends and square joins. The offset distance is
    ''' bufDistance scaled to integer units, so 2.5 with precisionShift 1000 offsets by 2500.
    ''' ClipperOffset(2, 0.25) sets a miter limit of 2 and an arc tolerance of 0.25 integer units.
    ''' </summary>
    <Runtime.CompilerServices.Extension>
    Public Function BufferLine(line As Polyline, bufDistance As Double, Optional precisionShift As Double = 1000) As Polygon

        Dim co As New ClipperLib.ClipperOffset(2, 0.25)

        Dim offX As Double = line.FirstPointM.X
        Dim offY As Double = line.FirstPointM.Y
        offX = 0
        offY = 0

        Dim intPolygon As New List(Of ClipperLib.IntPoint)
        ConvertSimpleFeatureToClipperPoints(line, intPolygon, precisionShift, offX, offY)

        co.AddPath(intPolygon, ClipperLib.JoinType.jtSquare, ClipperLib.EndType.etOpenSquare)

        Dim solution As New List(Of List(Of ClipperLib.IntPoint))
        solution.Add(intPolygon)

        Try
            co.Execute(solution, bufDistance * precisionShift)
        Catch ex As Exception
            Return Nothing
        End Try

        Return ConvertClipperPointsToPolygon(solution, Double.NaN, precisionShift)

    End Function

    ''' <summary>
    ''' Clears intPolygon, then writes the points of pts in reverse order, subtracting the offset
    ''' before scaling. Capacity is grown once up front so the loop does not reallocate. Every point
    ''' of the feature goes into this one path, whatever parts it has.
    ''' </summary>
    Public Sub ConvertSimpleFeatureToClipperPoints(pts As Points, intPolygon As List(Of ClipperLib.IntPoint), _
                                                   precisionShift As Double, offsetX As Double, offsetY As Double)

        intPolygon.Clear()
        If pts.Count > intPolygon.Capacity Then
            intPolygon.Capacity = pts.Count
        End If
        Dim pt As PointM
        For i As Integer = pts.Count - 1 To 0 Step -1
            pt = pts.PointM(i)
            intPolygon.Add(New ClipperLib.IntPoint((pt.X - offsetX) * precisionShift, (pt.Y - offsetY) * precisionShift))
        Next

    End Sub

    ''' <summary>
    ''' Performs the same ring conversion and sliver filter as ConvertClipperPointsToPolygon. The
    ''' difference is that offsetX and offsetY are added to each coordinate after scaling down,
    ''' which reverses the offset subtracted by ConvertSimpleFeatureToClipperPoints.
    ''' </summary>
    Public Function ConvertClipperPointsToPolygon2(mergedClip As List(Of List(Of ClipperLib.IntPoint)), _
                                                   Optional filterTolerance As Double = Double.NaN, _
                                                   Optional precisionShift As Double = 1000.0, _
                                                   Optional offsetX As Double = 0.0, Optional offsetY As Double = 0.0) As Polygon

        If mergedClip Is Nothing OrElse mergedClip.Count = 0 Then Return Nothing

        Dim f As Double = 1 / precisionShift
        Dim capacity As Integer = 0
        For Each pts As List(Of ClipperLib.IntPoint) In mergedClip
            If pts Is Nothing Then Continue For
            capacity += pts.Count + 1
        Next
        Dim ptMs As New PointMs
        ptMs.Capacity = capacity
        Dim ringPts As New PointMs 'one at a time
        Dim partitions As New List(Of Integer)

        For Each pts As List(Of ClipperLib.IntPoint) In mergedClip
            If pts.Count = 0 Then Continue For
            Dim pt As ClipperLib.IntPoint
            ringPts.Clear()
            If ringPts.Capacity < pts.Count Then ringPts.Capacity = pts.Count
            For i As Integer = 0 To pts.Count - 1
                pt = pts(i)
                ringPts.Add(pt.X * f + offsetX, pt.Y * f + offsetY)
            Next
            If Not Double.IsNaN(filterTolerance) Then
                ringPts.FilterXY(filterTolerance)
            End If
            ringPts.Add(ringPts.First)
            Dim addPart As Boolean = True
            Dim area = ringPts.ComputeArea
            If area < 0 Then
                Dim length = ringPts.ComputeLength
                addPart = (Math.Abs(area / length) > f)
            End If
            If addPart Then
                partitions.Add(ptMs.Count)
                ptMs.AddRangeReverse(ringPts)
            End If
        Next
        If ptMs.Count > 0 Then
            Return New Polygon(ptMs, partitions.ToArray)
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Merges two polygons together to create a new polgyon. Polygons are instructed to perform a topological merge.
    ''' </summary>
    ''' <param name="precisionShift">Optional. Used to specify the precision by which to convert the double precision coordinates to Clipper ints.</param>
    <Runtime.CompilerServices.Extension()>
    Public Function MergePolygons(a As Polygon, b As Polygon, Optional precisionShift As Double = 1000) As Polygon

        ' A Nothing argument acts as empty: the other polygon instance is returned as is, and two
        ' Nothing arguments give Nothing.
        If a Is Nothing And b Is Nothing Then
            Return Nothing
        ElseIf a Is Nothing Then
            Return b
        ElseIf b Is Nothing Then
            Return a
        End If

        Dim clipper As New ClipperLib.Clipper
        Dim ptClip As New List(Of ClipperLib.IntPoint)

        ConvertSimplePolygonToClipperPoints(a, ptClip, precisionShift)
        clipper.AddPath(ptClip, ClipperLib.PolyType.ptSubject, True)
        ConvertSimplePolygonToClipperPoints(b, ptClip, precisionShift)
        clipper.AddPath(ptClip, ClipperLib.PolyType.ptClip, True)

        ' The union's rings are unioned again on their own, as subject paths only, before
        ' conversion.
        Dim mergedClip = MergeClipperPoints(clipper)
        Dim clipper2 As New ClipperLib.Clipper
        clipper2.AddPaths(mergedClip, ClipperLib.PolyType.ptSubject, True)

        Return ConvertClipperPointsToPolygon(MergeClipperPoints(clipper2), Double.NaN, precisionShift)

    End Function

    ''' <summary>
    ''' Offsets the closed outline by dist with square joins; a negative dist shrinks it, per
    ''' ClipperOffset. Exceptions from Execute propagate to the caller.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function BufferPolygon(a As Polygon, dist As Double, Optional precisionShift As Double = 1000) As Polygon

        If a Is Nothing Then
            Return Nothing
        End If

        Dim co As New ClipperLib.ClipperOffset(2, 0.25)
        Dim ptClip As New List(Of ClipperLib.IntPoint)

        ConvertSimplePolygonToClipperPoints(a, ptClip, precisionShift)
        co.AddPath(ptClip, ClipperLib.JoinType.jtSquare, ClipperLib.EndType.etClosedPolygon)
        Dim solution As New List(Of List(Of ClipperLib.IntPoint))
        ' Scales the distance to integer units, so 10 with precisionShift 1000 offsets by 10000.
        dist *= precisionShift

        co.Execute(solution, dist)
        Return ConvertClipperPointsToPolygon(solution, Double.NaN, precisionShift)

    End Function

    ''' <summary>
    ''' Intersects one polygon with another to create a new polygon. Polygons are instructed to perform a topological intersection.
    ''' </summary>
    ''' <param name="precisionShift">Optional. Used to specify the precision by which to convert the double precision coordinates to Clipper ints.
    ''' Should be set to 1000 for typical foot units.</param>
    <Runtime.CompilerServices.Extension()>
    Public Function IntersectPolygon(preservePgon As Polygon, clippedPgon As Polygon, Optional precisionShift As Double = 1000) As Polygon

        ' Both polygons become single reversed integer paths. The intersection keeps only the area
        ' covered by both, and a Clipper exception returns Nothing.
        Dim clipper As New ClipperLib.Clipper
        Dim ptClip As New List(Of ClipperLib.IntPoint)

        ConvertSimplePolygonToClipperPoints(preservePgon, ptClip, precisionShift)
        clipper.AddPath(ptClip, ClipperLib.PolyType.ptSubject, True)
        ConvertSimplePolygonToClipperPoints(clippedPgon, ptClip, precisionShift)
        clipper.AddPath(ptClip, ClipperLib.PolyType.ptClip, True)

        Dim solution As New List(Of List(Of ClipperLib.IntPoint))

        Try
            clipper.Execute(ClipperLib.ClipType.ctIntersection, solution, ClipperLib.PolyFillType.pftNonZero, ClipperLib.PolyFillType.pftNonZero)
        Catch ex As Exception
            Return Nothing
        End Try

        Return ConvertClipperPointsToPolygon(solution, Double.NaN, precisionShift)

    End Function

    ''' <summary>
    ''' Unions every subject and clip path already added to the clipper, using non-zero fill. It
    ''' returns Nothing instead of throwing, and the converters map that Nothing to a Nothing
    ''' polygon.
    ''' </summary>
    Public Function MergeClipperPoints(clipper As ClipperLib.Clipper) As List(Of List(Of ClipperLib.IntPoint))
        Dim solution As New List(Of List(Of ClipperLib.IntPoint))
        Try
            clipper.Execute(ClipperLib.ClipType.ctUnion, solution, ClipperLib.PolyFillType.pftNonZero, ClipperLib.PolyFillType.pftNonZero)
        Catch ex As Exception
            Return Nothing
        End Try
        Return solution
    End Function

    ''' <summary>
    ''' Follows the same pattern as MergeClipperPoints, but keeps only the area shared by the
    ''' subject and clip paths.
    ''' </summary>
    Private Function IntersectClipperPoints(clipper As ClipperLib.Clipper) As List(Of List(Of ClipperLib.IntPoint))
        Dim solution As New List(Of List(Of ClipperLib.IntPoint))
        Try
            clipper.Execute(ClipperLib.ClipType.ctIntersection, solution, ClipperLib.PolyFillType.pftNonZero, ClipperLib.PolyFillType.pftNonZero)
        Catch ex As Exception
            Return Nothing
        End Try
        Return solution
    End Function

    ''' <summary>
    ''' Works like ConvertSimpleFeatureToClipperPoints with no offset. It clears intPolygon first,
    ''' which is why the callers can reuse one list for consecutive AddPath calls.
    ''' </summary>
    Public Sub ConvertSimplePolygonToClipperPoints(polygon As Polygon, intPolygon As List(Of ClipperLib.IntPoint), Optional precisionShift As Double = 1000)

        intPolygon.Clear()
        If polygon.Count > intPolygon.Capacity Then
            intPolygon.Capacity = polygon.Count
        End If
        Dim pt As PointM
        For i As Integer = polygon.Count - 1 To 0 Step -1
            pt = polygon.PointM(i)
            intPolygon.Add(New ClipperLib.IntPoint(pt.X * precisionShift, pt.Y * precisionShift))
        Next

    End Sub

    ''' <summary>
    ''' Appends the scaled points to intPolygon, closes the ring by adding the list's first element
    ''' again, then empties the caller's points. intPolygon is not cleared, so that first element
    ''' may come from an earlier call.
    ''' </summary>
    Public Sub ConvertDoublePointsToLongPoints(points As PointMs, intPolygon As List(Of ClipperLib.IntPoint), Optional precisionShift As Double = 1000)
        For i = 0 To points.Count - 1
            Dim pt = points(i)
            Dim intPt = New ClipperLib.IntPoint(CLng(pt.X * precisionShift), CLng(pt.Y * precisionShift))
            intPolygon.Add(intPt)
        Next
        intPolygon.Add(intPolygon.First)
        points.Clear()
    End Sub

    Public Function ConvertClipperPointsToPolygon(mergedClip As List(Of List(Of ClipperLib.IntPoint)), _
                                                  Optional filterTolerance As Double = Double.NaN, _
                                                  Optional precisionShift As Double = 1000.0) As Polygon

        If mergedClip Is Nothing OrElse mergedClip.Count = 0 Then Return Nothing

        ' f converts integer units back to coordinates (0.001 with the default 1000) and also
        ' serves as the sliver threshold below. capacity reserves each ring's points plus one
        ' closing point.
        Dim f As Double = 1 / precisionShift
        Dim capacity As Integer = 0
        For Each pts As List(Of ClipperLib.IntPoint) In mergedClip
            If pts Is Nothing Then Continue For
            capacity += pts.Count + 1
        Next
        Dim ptMs As New PointMs
        ptMs.Capacity = capacity
        Dim ringPts As New PointMs 'one at a time
        Dim partitions As New List(Of Integer)

        For Each pts As List(Of ClipperLib.IntPoint) In mergedClip
            If pts.Count = 0 Then Continue For
            Dim pt As ClipperLib.IntPoint
            ringPts.Clear()
            If ringPts.Capacity < pts.Count Then ringPts.Capacity = pts.Count
            For i As Integer = 0 To pts.Count - 1
                pt = pts(i)
                ringPts.Add(pt.X * f, pt.Y * f)
            Next
            If Not Double.IsNaN(filterTolerance) Then
                ringPts.FilterXY(filterTolerance)
            End If
            ' Closes the ring after filtering, so the closing point matches the filtered start.
            ringPts.Add(ringPts.First)
            Dim addPart As Boolean = True
            Dim area = ringPts.ComputeArea
            ' Negative-area rings are kept only if area divided by perimeter exceeds f, which
            ' drops thin slivers. With f = 0.001, an area of -0.0005 and a length of 2 give
            ' 0.00025, so that ring is discarded. Rings with zero or positive area are always
            ' kept.
            If area < 0 Then
                Dim length = ringPts.ComputeLength
                addPart = (Math.Abs(area / length) > f)
            End If
            If addPart Then
                ' partitions records the index in ptMs where each ring starts. The ring is then
                ' appended in reverse order.
                partitions.Add(ptMs.Count)
                ptMs.AddRangeReverse(ringPts)
            End If
        Next
        ' Returns Nothing when every ring was empty or discarded.
        If ptMs.Count > 0 Then
            Return New Polygon(ptMs, partitions.ToArray)
        Else
            Return Nothing
        End If

    End Function


    ''' <summary>
    ''' Uses the same ring conversion and sliver filter as ConvertClipperPointsToPolygon. The points
    ''' are collected in a List(Of PointM), and that list and the partition list go to
    ''' Polygon.FromBuffersMutable.
    ''' </summary>
    Public Function ConvertClipperPointsToPolygon_MEMORYREUSE(mergedClip As List(Of List(Of ClipperLib.IntPoint)),
                                                  Optional filterTolerance As Double = Double.NaN,
                                                  Optional precisionShift As Double = 1000.0) As Polygon

        ' IsNullOrEmpty covers both the Nothing returned by a failed merge and an empty solution.
        If mergedClip.IsNullOrEmpty Then Return Nothing

        Dim f As Double = 1 / precisionShift
        Dim capacity As Integer = 0

        For Each pts As List(Of ClipperLib.IntPoint) In mergedClip
            If pts Is Nothing Then Continue For
            capacity += pts.Count + 1
        Next
        Dim ptMs As List(Of PointM) = New List(Of PointM)(capacity)
        Dim partitions As New List(Of Integer)

        Dim ringPts As PointMs = New PointMs  ' Make this one reusable too so we don't thrash memory allocations
        For Each pts As List(Of ClipperLib.IntPoint) In mergedClip
            If pts.Count = 0 Then Continue For
            Dim pt As ClipperLib.IntPoint
            ringPts.Clear()
            If ringPts.Capacity < pts.Count Then ringPts.Capacity = pts.Count
            For i As Integer = 0 To pts.Count - 1
                pt = pts(i)
                ringPts.Add(pt.X * f, pt.Y * f)
            Next
            If Not Double.IsNaN(filterTolerance) Then
                ringPts.FilterXY(filterTolerance)
            End If
            ringPts.Add(ringPts.First)
            Dim addPart As Boolean = True
            Dim area = ringPts.ComputeArea
            If area < 0 Then
                Dim length = ringPts.ComputeLength
                addPart = (Math.Abs(area / length) > f)
            End If
            If addPart Then
                partitions.Add(ptMs.Count)
                ptMs.AddRangeReverse(ringPts)
            End If
        Next
        If ptMs.Count > 0 Then
            Return Polygon.FromBuffersMutable(ptMs, partitions)
        Else
            Return Nothing
        End If

    End Function

End Module
