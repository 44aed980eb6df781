Imports System.Drawing

Public Class Polygon
   Inherits Polyline
   '-------------------------------------------------
   ' Area Variables and Functions
   '-------------------------------------------------
   ' This area may be positive or negative, but follows the typical definition of area
   ' of a polygon.  Clockwise makes a negative area and counter clockwise makes it
   ' positive
   Private _area As Double = Double.NaN


   ' Area of each individual polygon part
   Private _partArea() As Double

   Private _centroid As Point = Nothing

   Private _partSpIndex As DistinctSpatialIndex = Nothing

   Private _UsesPointSymbol As Boolean = False
   Private _UsesPen As Boolean = True
   Private _UsesBrush As Boolean = True
   Private _UsesSurfaceFill As Boolean = False

   ' One shared pen serves every instance and call instead of creating one per draw.
   Private Shared ReadOnly _pointPen As New Pen(Brushes.Black, 2)

   ''' <summary>
   ''' One shared empty instance is returned to every caller.
   ''' </summary>
   Private Shared _nullPolygon As New Polygon(New PointMs)
   Public Shared Function NullPolygon() As Polygon
       Return _nullPolygon
   End Function

   Protected Sub New()

   End Sub

   Public Sub New(ByVal pointMs As PointMs)
       Me.New(pointMs, DirectCast(Nothing, Integer()))
   End Sub


   Protected Sub New(ByVal pointMs As PointMs, _
                     ByVal partStartIndex As IList(Of Integer))
       ' The ring is closed before the base stores the points, so a single-part polygon always
       ' ends with its first point again.
       MyBase.New(EnsureFirstPointEqualsLast(pointMs, partStartIndex), partStartIndex)
       Initialize()
   End Sub

   Public Sub New(ByVal pointMs As PointMs, _
                  ByVal partStartIndex() As Integer)
       MyBase.New(EnsureFirstPointEqualsLast(pointMs, partStartIndex), partStartIndex)
       Initialize()
   End Sub

   Public Shared Shadows Function GetAvailablePlotOptions(ByVal debugMode As Boolean) As List(Of PlotOption)
       Dim plotOptions As New List(Of PlotOption)
       plotOptions.Add(New PlotOption(sLabelSegments, "", False))
       plotOptions.Add(New PlotOption(sDrawPoints, "", False))
       Return plotOptions
   End Function


   ''' <summary>
   ''' Clears the cached values derived from the points so they are recomputed on next use.
   ''' </summary>
   Protected Overrides Sub PointDataChanged()
       MyBase.PointDataChanged()
       _area = Double.NaN
       _centroid = Nothing
       _partSpIndex = Nothing
       If _partArea IsNot Nothing Then
           Utility.Math.ArrayToNan(_partArea)
       End If
   End Sub

   ''' <summary>
   ''' The four corners are counter-clockwise when Y points up. The constructor repeats the first
   ''' corner to close the ring.
   ''' </summary>
   Public Shared Function FromExtent(ByVal ext As IExtent) As Polygon
       Dim pms As New PointMs
       pms.Add(ext.MaxX, ext.MaxY)
       pms.Add(ext.MinX, ext.MaxY)
       pms.Add(ext.MinX, ext.MinY)
       pms.Add(ext.MaxX, ext.MinY)
       Return New Polygon(pms)
   End Function

   ''' <summary>
   ''' The first part as the geospatial library's ring (X and Y; the repeated closing point is left
   ''' off).
   ''' </summary>
   Public Function Convert() As Geospatial.Vectors.Polygon
       Dim ring As New Geospatial.Vectors.Polygon()
       Dim last As Integer = If(PartsCount() > 1, PartStartIndex(1) - 1, Count - 1)
       For i As Integer = 0 To last - 1
           ring.Add(PointM(i).Convert())
       Next
       Return ring
   End Function

   Public Shared Function FromBuffers(ByVal points As IList(Of PointM)) As Polygon
       Dim pgon As New Polygon(New PointMs)
       pgon.OverrideBuffersAndReinitialize(points)
       Return pgon
   End Function

   ''' <summary>
   ''' A copy of this polygon (same parts) turned by angleDegrees about center, in the sense
   ''' AffineFeature turns its shapes.
   ''' </summary>
   Public Function Rotate(ByVal angleDegrees As Double, ByVal center As PointM) As Polygon
       Dim pms = AffineFeature.RotatePointsAroundCenterPoint(New PointMs(CopyPointList()), center, angleDegrees)
       Return New Polygon(pms, PartStartArrayToList())
   End Function

   Private Sub Initialize()
       ' One NaN slot per part marks its area as not yet computed. With zero parts the array is
       ' empty.
       ReDim Preserve _partArea(PartsCount() - 1)
       Utility.Math.ArrayToNan(_partArea)
   End Sub


   ''' <summary>
   ''' Only a single part is closed here; multipart input is returned as given, as are null and
   ''' empty lists. ToList makes a new list, so the caller's list is not changed.
   ''' </summary>
   Protected Shared Function EnsureFirstPointEqualsLast(ByVal pms As IList(Of PointM), _
                                              Optional ByVal partStartIndex As IList(Of Integer) = Nothing) As IList(Of PointM)
       If pms.IsNullOrEmpty Then
           Return pms
       End If

       If partStartIndex Is Nothing OrElse partStartIndex.Count <= 1 Then
           ' There is only one part, so wee need to check that last point is same
           ' as first
           Dim first As PointM = pms.First
           Dim last As PointM = pms.Last
           If first.EqualXY(last) = False Then
               pms = pms.ToList
               pms.Add(first)
           End If
       End If
       Return pms
   End Function

   ''' <summary>
   ''' Same rule as the list overload: only single-part input gets its first point appended, and
   ''' null or empty input comes back as it is.
   ''' </summary>
   Protected Shared Function EnsureFirstPointEqualsLast(ByVal pms As PointMs, _
                                              Optional ByVal partStartIndex As IList(Of Integer) = Nothing) As PointMs
       If pms.IsNullOrEmpty Then
           Return pms
       End If

       If partStartIndex Is Nothing OrElse partStartIndex.Count <= 1 Then
           ' There is only one part, so wee need to check that last point is same
           ' as first
           Dim first As PointM = pms.First
           Dim last As PointM = pms.Last
           If first.EqualXY(last) = False Then
               pms = pms.Clone
               pms.Add(first)
           End If
       End If
       Return pms
   End Function

   ''' <summary>
   ''' Closes the stored ring in place. An array cannot grow with Add, so ReDim Preserve makes one
   ''' more element and the first point is copied into it. Part starts stay valid because the point
   ''' goes at the very end.
   ''' </summary>
   Protected Sub EnsureFirstPointEqualsLast()
       If _pointM.Count > 0 Then
           If _pointM.First.EqualXY(_pointM.Last) = False Then
               If TypeOf _pointM Is PointM() Then
                   Dim arr() As PointM = DirectCast(_pointM, PointM())
                   ReDim Preserve arr(_pointM.Count)
                   arr(arr.Count - 1) = arr(0)
                   _pointM = arr
               Else
                   ' Expected this was added to this polygon so is probably is
                   ' a polygon.  However, not sure if it is...  But we do know
                   ' we don't have to renumber parts
                   _pointM.Add(_pointM(0))
               End If
           End If
       End If
   End Sub

   Public Shared Function IsValidPolygon(ByVal pgon As Polygon) As Boolean
       If pgon Is Nothing Then
           Return False
       End If

       Return pgon.IsValid
   End Function

   ''' <summary>
   ''' A closed ring needs four points (three corners plus the repeated first); an open one needs
   ''' three.
   ''' </summary>
   Public Overrides Function IsValid() As Boolean
       If Count = 0 Then
           Return False
       End If
       If _pointM.First.EqualXY(_pointM.Last) Then
           If Count >= 4 Then
               Return True
           Else
               Return False
           End If
       Else
           If Count >= 3 Then
               Return True
           Else
               Return False
           End If
       End If

   End Function

   ''' <summary>
   ''' The overload below closes a single-part ring before storing it, then resets the per-part
   ''' area cache.
   ''' </summary>
   Public Shared Function FromBuffersMutable(ByVal points As IList(Of PointM), _
                                             ByVal partStartIndexes As IList(Of Integer)) As Polygon
       Dim pgon As New Polygon(New PointMs)
       pgon.OverrideBuffersAndReinitialize(points, partStartIndexes)
       Return pgon
   End Function

   Protected Overloads Sub OverrideBuffersAndReinitialize(ByVal points As IList(Of PointM), _
                                                          ByVal partStartIndexes As IList(Of Integer))
       MyBase.OverrideBuffersAndReinitialize(EnsureFirstPointEqualsLast(points, partStartIndexes), partStartIndexes)
       Initialize()
   End Sub

   ''' <summary>
   ''' Cached in _centroid until PointDataChanged clears it. An empty polygon gives (NaN, NaN), and
   ''' one or two points give the first point, since there is no area to weight.
   ''' </summary>
   Public Overrides Function Centroid() As PointM
       If _centroid Is Nothing Then
           ' FYI It correctly computes the center of area even for non-convex polygons
           ' also handles holes?
           ' FYI The following algorithm is recommended for computing centroids of large dense polygons,
           ' because of its superior numerical accuracy. The polygon is divided into triangles, not necessarily
           ' convex, with vertices A, B, C taken anticlockwise. Let D be the area of ABC, taken positive for
           ' anticlockwise order, negative for clockwise. Let E, F, G be the vertices in order of any other
           ' triangle, and let K be the area of EFG. Then K is always taken positive; its sign is taken care
           ' of by that of D.
           Dim d As Double
           Dim e As Double
           Dim f As Double
           Dim cx As Double = 0
           Dim cy As Double = 0
           Dim sumArea As Double = 0
           If _pointM.Count = 0 Then
               Return New PointM(Double.NaN, Double.NaN)
           ElseIf _pointM.Count <= 2 Then
               Return _pointM.First
           End If

           '// triangulate the polygon
           ' FYI I am pretty sure this does not triangulate a polygon.
           ' In addition, if there are multiple parts the triangles can easily overlap
           ' The outer part is oriented one way and the inner parts are oriented opposite that

           For j As Integer = 0 To PartsCount() - 1
               ' Fans triangles out from the first vertex of the part. f is twice the signed area
               ' of triangle (start, i, i+1), and d, e are three times its centroid. Summing f*d
               ' and dividing by 3*sum(f) gives the area-weighted mean. Example:
               ' (0,0),(1,0),(0,1) gives d=1, e=1, f=1, so cx = cy = 1/(3*1) = 1/3.
               For i As Integer = PartStartIndex(j) + 1 To PartEndIndex(j) - 1
                   d = _pointM(PartStartIndex(j)).X + _pointM(i).X + _pointM(i + 1).X
                   e = _pointM(PartStartIndex(j)).Y + _pointM(i).Y + _pointM(i + 1).Y
                   f = (_pointM(i).X - _pointM(PartStartIndex(j)).X) * _
                       (_pointM(i + 1).Y - _pointM(PartStartIndex(j)).Y) - _
                       (_pointM(i + 1).X - _pointM(PartStartIndex(j)).X) * _
                       (_pointM(i).Y - _pointM(PartStartIndex(j)).Y)
                   cx += f * d
                   cy += f * e
                   sumArea += f
               Next

           Next
           '// compute the resulting polygon centroid
           cx = cx / (3 * sumArea)
           cy = cy / (3 * sumArea)
           _centroid = New Point(cx, cy)
       End If
       Return _centroid.PointM
   End Function

   ' This area may be positive or negative, but follows the typical definition of area
   ' of a polygon.  Clockwise makes a negative area and counter clockwise makes it
   ' positive
   Public ReadOnly Property Area() As Double
       Get
           ' Sums trapezoids between each segment and the line y = MinY. For a closed ring the
           ' base line cancels out, since a constant height times the summed DeltaX is zero; MinY
           ' only keeps the heights non-negative. Example: a 2 x 2 square gives a magnitude of 4,
           ' with the sign following the winding. Cached until PointDataChanged resets it to NaN.
           If Double.IsNaN(_area) = True Then
               _area = 0
               Dim baseY As Double = MinY
               For i As Integer = 0 To SegmentCount() - 1
                   Dim s As SegmentM = Segment(i)
                   Dim deltax As Double = s.DeltaX
                   Dim h1 As Double = s.A.Y - baseY
                   Dim h2 As Double = s.B.Y - baseY

                   _area += (h1 + h2) * deltax
               Next
               _area *= 0.5
           End If
           Return _area
       End Get
   End Property

   ''' <summary>
   ''' Inserts before the closing point so the ring stays closed. Example: A,B,C,A (Count 4)
   ''' inserts at 3, giving A,B,C,P,A. A new polygon is returned and this one is unchanged.
   ''' </summary>
   Public Function Add(ByVal point As PointM) As Polygon
       If Count = 0 Then
           Return Insert(point, 0)
       ElseIf Count = 1 Then
           Return Insert(point, 1)
       Else
           Return Insert(point, Count - 1)
       End If
   End Function

   Public Overloads Function Insert(ByVal point As PointM, ByVal insertIndex As Integer) As Polygon
       Dim pms As New PointMs
       Dim starts As New List(Of Integer)
       Insert(point, insertIndex, pms, starts)
       Return New Polygon(pms, starts.ToArray)
   End Function

   ''' <summary>
   ''' A closed triangle has four points, so a result of three or fewer points is returned as
   ''' Nothing.
   ''' </summary>
   Public Overloads Function Remove(ByVal removeIndex As Integer) As Polygon
       Dim pms As New PointMs
       Dim starts As New List(Of Integer)
       Remove(removeIndex, pms, starts, 3)
       If pms.Count > 3 Then
           Return New Polygon(pms, starts.ToArray)
       Else
           Return Nothing
       End If
   End Function



   Public Overloads Function Contains(ByVal PointM As PointM) As Boolean
       Return Contains(PointM.X, PointM.Y)
   End Function

   Public Function ContainsAny(ByVal pts As IPoints) As Boolean
       For i As Integer = 0 To pts.PointMCount - 1
           If Contains(pts.PointM(i)) Then
               Return True
           End If
       Next i
       Return False
   End Function


   Public Function ContainsAll(ByVal pts As IPoints) As Boolean
       For i As Integer = 0 To pts.PointMCount - 1
           If Contains(pts.PointM(i)) = False Then
               Return False
           End If
       Next i
       Return True
   End Function

   ''' <summary>
   ''' ContainsFuzzy counts points within tol of the outline as inside.
   ''' </summary>
   Public Function ContainsAny(ByVal pts As IPoints, ByVal tol As Double) As Boolean
       For i As Integer = 0 To pts.PointMCount - 1
           Dim pt As PointM = pts.PointM(i)
           If ContainsFuzzy(pt.X, pt.Y, tol) Then
               Return True
           End If
       Next i
       Return False
   End Function

   Public Function ContainsAll(ByVal pts As IPoints, ByVal tol As Double) As Boolean
       For i As Integer = 0 To pts.PointMCount - 1
           Dim pt As PointM = pts.PointM(i)
           If ContainsFuzzy(pt.X, pt.Y, tol) = False Then
               Return False
           End If
       Next i
       Return True
   End Function

   Public Overloads Function Contains(ByVal px As Double, ByVal py As Double) As Boolean
       'How to determine if a point is inside a polygon

       ' -- Example implementation of MapWindow polygon point clipper
       ' -- Uses the ray casting algorithm
       ' -- Basically, anything to the right of the point in question counts as an
       ' -- intersection.  iNumIntersectionsToRight returns the number of these 
       ' -- intersections.  If this number is odd, the point is inside the polygon

       ' NOTE:  This has been shown to give a random result when the point is 
       ' along one of the sides of the polygon

       If px < MinX OrElse px > MaxX OrElse _
          py < MinY OrElse py > MaxY Then
           ' A point outside the bounding box cannot be inside, so the segment walk is skipped.
           Return False
       End If

       Dim intersectionCount As Integer = 0

       For i As Integer = 0 To SegmentCount() - 1
           Dim seg As SegmentM = Segment(i)
           ' The half-open test (one end <= px, the other > px) counts a vertex shared by two
           ' segments only once. It also never admits a vertical segment, so InterpolatedY is
           ' never asked for a segment with no X extent.
           If (seg.A.X <= px AndAlso seg.B.X > px) OrElse
               (seg.B.X <= px AndAlso seg.A.X > px) Then
               ' Counts segments lying below the point at px, which are the crossings of a ray
               ' going down from the point. An odd count means inside.
               If py > seg.InterpolatedY(px) Then
                   intersectionCount += 1
               End If
           End If
       Next i

       Return intersectionCount Mod 2 > 0   ' Return true if the intersection count is odd
   End Function

   Public Function ContainsFuzzy(ByVal px As Double, _
                                 ByVal py As Double, _
                                 Optional ByVal tol As Double = 0.00001) As Boolean
       ' NOTE:  This routine was refined from the old version to more consistently
       ' handle points with special interaction with Y.  For example, if you query
       ' to see if (.2, 1.1) is inside a polygon that has (2, 1), we would like to
       ' return that it is.   While it will not contain the coordinate, it will contain
       ' (o.2,1)

       ' NOTE:  This may also need to be refined more when looking at special cases
       ' with X

       ' NOTE:  This has also been refined to handle the special case when a point
       ' is along the polygon and has the same X for both the point and the end
       ' point of the line

       'How to determine if a point is inside a _polygon

       ' -- Example implementation of MapWindow polygon point clipper
       ' -- Uses the ray casting algorithm
       ' -- Basically, anything to the right of the point in question counts as an
       ' -- intersection.  iNumIntersectionsToRight returns the number of these 
       ' -- intersections.  If this number is odd, the point is inside the _polygon

       If px + tol < MinX OrElse px - tol > MaxX OrElse _
          py + tol < MinY OrElse py - tol > MaxY Then
           ' The box test is widened by tol on each side so points just outside the outline can
           ' still reach the segment checks.
           Return False
       End If

       Dim intersectionCount As Integer = 0

       For i As Integer = 0 To SegmentCount() - 1
           Dim seg As SegmentM = Segment(i)
           ' Widening the X range by tol lets segments within tol of px take part, including
           ' vertical ones, which the second branch below handles.
           If (seg.A.X - tol <= px AndAlso seg.B.X + tol > px) OrElse
               (seg.B.X - tol <= px AndAlso seg.A.X + tol > px) Then
               Dim pyToSeg As Double = seg.InterpolatedY(px) - py

               ' Added a check to see if the py is within tol of the segment
               If Math.Abs(pyToSeg) < tol Then
                   ' A point within tol vertically of a segment counts as inside, so points on
                   ' the outline return True here.
                   Return True

               ElseIf Math.Abs(seg.A.X - px) < tol AndAlso _
                   Math.Abs(seg.A.X - seg.B.X) < tol Then
                   ' If the point and the segment have the point X and
                   ' their X is within tol, then we have a special situation
                   ' to check intersection.  We essentially have to check if the
                   ' y of the point is within tol of the line instead of having the
                   ' y of the point above the line
                   Dim myMaxY As Double
                   Dim myMinY As Double
                   If seg.A.Y > seg.B.Y Then
                       myMaxY = seg.A.Y
                       myMinY = seg.B.Y
                   Else
                       myMaxY = seg.B.Y
                       myMinY = seg.A.Y
                   End If
                   If py - tol < myMaxY AndAlso _
                       py + tol > myMinY Then
                       ' It is inside or touching the line
                       Return True
                   End If
               End If

               ' If the point is above the segment it adds one to the intersection
               ' count
               If pyToSeg < 0 Then
                   ' pyToSeg < 0 means the segment is below the point, matching the downward ray
                   ' count in Contains.
                   intersectionCount += 1
               End If
           End If
       Next i

       Return intersectionCount Mod 2 > 0   ' Return true if the intersection count is odd
   End Function


   Public Overloads Function Contains(ByVal pgon As Polygon) As Boolean
       Return Contains(DirectCast(pgon, Polyline))
   End Function

   ''' <summary>
   ''' Every vertex must be inside and no edge may cross the outline. A line that leaves and
   ''' re-enters between vertices is caught by the crossing test.
   ''' </summary>
   Public Overloads Function Contains(ByVal pline As Polyline) As Boolean
       ' NOTE:  We are not checking tolerance at all here
       If ContainsAll(pline) = False Then
           Return False
       End If
       If Intersects(pline) Then
           Return False
       End If
       Return True
   End Function

   ''' <summary>
   ''' The stretches of the polyline that lie inside this polygon, each as (start, end) distance
   ''' along the polyline. The line is cut where it crosses the polygon's outline (holes included)
   ''' and each piece is kept when its middle is inside. segmentIndex is the index of this
   ''' polygon's segments; when Nothing it is built here and handed back for reuse.
   ''' </summary>
   Public Function GetContainedSubsegments(ByVal polyline As Polyline, Optional ByRef segmentIndex As SpatialIndex(Of Integer) = Nothing) As List(Of Tuple(Of Double, Double))
       Dim intervals As New List(Of Tuple(Of Double, Double))
       If Not Polyline.IsValidPolyline(polyline) Then Return intervals
       If segmentIndex Is Nothing Then segmentIndex = SpatialIndex.GetSegmentSpatialIndex(Me)
       Dim cumulative() As Double = polyline.CumulativeSegmentLengths()
       Dim stations As New List(Of Double) From {0, polyline.Length}
       For i As Integer = 0 To polyline.SegmentCount - 1
           Dim seg As SegmentM = polyline.Segment(i)
           Dim startStation As Double = If(i = 0, 0, cumulative(i - 1))
           For Each s As Integer In segmentIndex.GetElements(seg)
               Dim x, y, t1, t2 As Double
               If seg.Intersects(Me.Segment(s), x, y, t1, t2) Then stations.Add(startStation + t1 * seg.Length)
           Next
       Next
       stations.Sort()
       For k As Integer = 0 To stations.Count - 2
           Dim s0 As Double = stations(k)
           Dim s1 As Double = stations(k + 1)
           If s1 <= s0 Then Continue For
           If Not Contains(polyline.PointAtDistance((s0 + s1) / 2).PointM) Then Continue For
           If intervals.Count > 0 AndAlso intervals.Last().Item2 = s0 Then
               intervals(intervals.Count - 1) = New Tuple(Of Double, Double)(intervals.Last().Item1, s1)
           Else
               intervals.Add(New Tuple(Of Double, Double)(s0, s1))
           End If
       Next
       Return intervals
   End Function

   Public Overloads Function Contains(ByVal ext As Extent) As Boolean
       Return Contains(ext.ToPolygon)
   End Function

   ''' <summary>
   ''' All four tests are needed. A polygon lying wholly inside the other has no crossings and is
   ''' found only by the ContainsAny of the outer one. Cheaper vertex tests run before crossing
   ''' tests, and any hit returns at once.
   ''' </summary>
   Public Function AreaIntersects(ByVal pgon As Polygon) As Boolean
       If ContainsAny(pgon) Then
           Return True
       End If

       If Intersects(pgon) Then
           Return True
       End If

       If pgon.ContainsAny(Me) Then
           Return True
       End If

       If pgon.Intersects(Me) Then
           Return True
       End If

       Return False
   End Function

   Public Function AreaIntersects(ByVal ext As Extent) As Boolean
       Return AreaIntersects(ext.ToPolygon)
   End Function

   ''' <summary>
   ''' Same four checks, with buffer used as the tolerance for both containment and crossings.
   ''' </summary>
   Public Function AreaIntersectsBuffered(ByVal pgon As Polygon, _
                                          ByVal buffer As Double) As Boolean
       If ContainsAny(pgon, buffer) Then
           Return True
       End If

       If Intersects(pgon, buffer) Then
           Return True
       End If

       If pgon.ContainsAny(Me, buffer) Then
           Return True
       End If

       If pgon.Intersects(Me, buffer) Then
           Return True
       End If

       Return False
   End Function


   Public Function ContainsOrIntersects(ByVal pline As Polyline) As Boolean
       If ContainsAny(pline) Then
           Return True
       End If

       If Intersects(pline) Then
           Return True
       End If

       Return False
   End Function

   ''' <summary>
   ''' Returns Nothing, not an empty list, both for an invalid line and for a line wholly outside,
   ''' so callers must check for Nothing.
   ''' </summary>
   Public Function ClipPolyline(ByVal pline As Polyline) As List(Of Polyline)
       If Polyline.IsValidPolyline(pline) = False Then
           Return Nothing
       End If

       Dim ptints As List(Of PointIntersect) = GetLineIntersectionMulti(pline)
       If ptints.IsNullOrEmpty Then
           ' pline is either completely inside this polygon or it
           ' is completely outside this polygon

           If Contains(pline.FirstPointM) Then
               ' All lines interior
               Return {pline.Clone}.ToList
           Else
               ' All lines exterior, so nothing is returned
               Return Nothing
           End If

       End If
       Dim plines As New List(Of Polyline)

       ' Crossings are ordered by position along pline (segment, then fraction) so consecutive
       ' entries alternate between entering and leaving.
       ptints = (From ptint In ptints Order By ptint.BSegmentIndex, ptint.BFraction).ToList
       ' We need to change the boolean to false or true so we don't have to check the
       ' First Point OnPolyline
       Dim keepLine As Boolean = Not Contains(pline.FirstPointM)

       Dim lastPoP As PointOnPolyline = pline.FirstPointOnPolyline
       For i As Integer = 0 To ptints.Count
           Dim nextPop As PointOnPolyline
           If i = ptints.Count Then
               ' We have reached the end, so just set to the last point on polyline
               nextPop = pline.LastPointOnPolyline
           Else
               ' Set our next point from the point intersect computed
               nextPop = ptints(i).BPointOnPolyline
           End If


           ' keepLine is inverted: True means the stretch up to the next crossing is outside and
           ' is skipped. A line starting inside therefore starts with False, and the flag flips
           ' at every crossing.
           If keepLine = True Then
               ' Keep last point and don't add to points.  Just set flag so it is used
               ' to start the next polyline
               lastPoP = nextPop
               keepLine = False
           Else
               Dim pms As New PointMs
               pms.Add(lastPoP.PointM)

               Dim startIdx As Integer = lastPoP.SegmentIndex + 1
               ' A crossing at a fraction near 1 already sits on the next vertex, so that vertex
               ' is skipped to avoid a duplicate point. A fraction near 0 at the end does the
               ' same for the closing vertex. Example: a crossing at segment 2, fraction 1 starts
               ' copying at vertex 4 instead of 3.
               If lastPoP.Fraction > 0.9999 Then
                   startIdx += 1
               End If

               Dim endIdx As Integer = nextPop.SegmentIndex

               If nextPop.Fraction < 0.0001 Then
                   endIdx -= 1
               End If

               For idx As Integer = startIdx To endIdx
                   pms.Add(pline.PointM(idx))
               Next idx
               pms.Add(nextPop.PointM)
               plines.Add(New Polyline(pms))
               keepLine = True
           End If

       Next i

       Return plines

   End Function

   ''' <summary>
   ''' Generates the points throughout the line and the polygon.  This does
   ''' not check if the ends of the line are inside the polygon or not.  This
   ''' assumes they are not.  The function will return a list of tuples.
   ''' The first value is the point that transitions from "outside to inside".
   ''' The second value is the point that transitions from "inside to outside".
   ''' So, the two transition points for the first intersection are
   ''' list(0).Item1 and list(0).item2.  The second intersection points are
   ''' list(1).Item1 and list(1).item2.  And so on.
   ''' </summary>
   ''' <param name="pline">polyline to be evaluated into parts inside or outside the
   ''' polygon.  This is assued to not have either end inside
   ''' the polygon.</param>
   Public Function EntryExitPoints(ByVal pline As Polyline) As List(Of Tuple(Of PointOnPolyline, PointOnPolyline))
       ' Takes the A side of each crossing because pline is the caller here, so positions are
       ' measured along the line.
       Dim ptints As List(Of PointIntersect) = pline.GetLineIntersectionMulti(Me)
       Dim bpops As List(Of PointOnPolyline) = (From pointIntersect In ptints Select pointIntersect.APointOnPolyline).ToList

       Dim startPt As PointM = pline.FirstPointM
       Dim endPt As PointM = pline.LastPointM
       ' An end lying inside the polygon is added as a boundary point so entries and exits still
       ' pair up.
       If Contains(startPt) Then
           bpops.Insert(0, pline.FirstPointOnPolyline)
       End If
       If Contains(endPt) Then
           bpops.Add(pline.LastPointOnPolyline)
       End If

       Dim pts As New List(Of Tuple(Of PointOnPolyline, PointOnPolyline))
       ' Pairs points two by two. With an odd count the last point has no partner and is dropped.
       For i As Integer = 0 To bpops.Count - 2 Step 2
           Dim a As PointOnPolyline = bpops(i)
           Dim b As PointOnPolyline = bpops(i + 1)
           pts.Add(New Tuple(Of PointOnPolyline, PointOnPolyline)(a, b))
       Next i
       Return pts
   End Function

   ''' <summary>
   ''' Indexes each part by its own extent so drawing can find the parts touching a view without
   ''' clipping all of them. Parts with no points are left out.
   ''' </summary>
   Public Function GeneratePartSpatialIndex() As DistinctSpatialIndex
       Dim distSpIdx As New DistinctSpatialIndex(Me, PartsCount, 4096)
       For iPart As Integer = 0 To PartsCount() - 1
           Dim cntPart As Integer = PointCountInPart(iPart)
           If cntPart = 0 Then
               Continue For ' the For iPart
           End If

           Dim lstParts As New List(Of Point2Double)(cntPart)
           For i As Integer = PartStartIndex(iPart) To PartEndIndex(iPart)
               lstParts.Add(New Point2Double(_pointM(i)))
           Next i
           Dim ext As New Extent(lstParts)

           distSpIdx.Add(ext, iPart)
       Next iPart
       Return distSpIdx
   End Function

   ''' <summary>
   ''' Built on first use and kept until PointDataChanged clears it.
   ''' </summary>
   Public Function GetPartSpatialIndex() As DistinctSpatialIndex
       If _partSpIndex IsNot Nothing Then
           Return _partSpIndex
       End If
       _partSpIndex = GeneratePartSpatialIndex()
       Return _partSpIndex
   End Function

   Public Function PointCloseToPerimeter(ByVal point As PointM, _
                                         ByVal nearDistance As Double) As Boolean
       For i As Integer = 0 To SegmentCount() - 1
           Dim s As SegmentM = Segment(i)
           If s.DistanceToPoint(point, SegmentM.RelativePosition.Undefined) < nearDistance Then
               Return True
           End If
       Next i
       Return False
   End Function

   Public Function PointCloseToPerimeter(ByVal point As PointM, _
                                         ByVal nearDistance As Double, _
                                         ByVal segmentSpatialIndex As SpatialIndex(Of Integer)) As Boolean
       ' If makes way more sense to test if a point is within a tolerance
       ' distance of a perimeter using the SpatialIndex.  Otherwise we would have to compute
       ' the distance from the point to every segment in the line.
       Dim rcr As RowColRangeM = segmentSpatialIndex.Raster.RowColRange(point, nearDistance, True)
       ' Only grid cells within nearDistance of the point are visited. A segment listed in
       ' several cells may be tested more than once, which does not change the result.
       For iRow As Integer = rcr.MinRow To rcr.MaxRow
           For iCol As Integer = rcr.MinCol To rcr.MaxCol
               Dim lst As List(Of Integer) = segmentSpatialIndex(iRow, iCol)
               If lst Is Nothing Then
                   Continue For ' For iCol
               End If

               For Each segIdx As Integer In lst
                   Dim seg As SegmentM = Segment(segIdx)
                   If seg.DistanceToPoint(point, SegmentM.RelativePosition.Undefined) < nearDistance Then
                       Return True
                   End If
               Next segIdx
           Next iCol
       Next iRow
       Return False
   End Function

   Public Function GetTravelDirection(ByVal startPoP As PointOnPolyline, _
                                      ByVal midPoP As PointOnPolyline, _
                                      ByVal endPoP As PointOnPolyline) As Integer


       If IsPointBetweenCCW(startPoP, midPoP, endPoP) Then
           Return 1 ' ccw
       Else
           Return -1 ' cw
       End If

   End Function


   Public Function GetTravelDirectionShortestArc(ByVal startPoP As PointOnPolyline, _
                                                 ByVal endPoP As PointOnPolyline) As Integer
       ' Distance from start to end going forward along the ring, wrapped by Length. Example:
       ' Length 100, start at 90 and end at 10 gives -80 + 100 = 20, under half, so 1. Exactly
       ' half also returns 1.
       Dim startDist As Double = DistanceAlong(startPoP)
       Dim distToEnd As Double = DistanceAlong(endPoP) - startDist

       If distToEnd < 0 Then
           distToEnd += Length
       End If

       If distToEnd <= 0.5 * Length Then
           Return 1 ' ccw
       Else
           Return -1 ' cw
       End If
   End Function


   Public Function IsPointBetweenCCW(ByVal startPoP As PointOnPolyline, _
                                     ByVal midPoP As PointOnPolyline, _
                                     ByVal endPoP As PointOnPolyline) As Boolean

       ' Tests whether mid is met when moving forward along the ring from start to end.
       If startPoP.SegmentIndex = endPoP.SegmentIndex Then
           ' Most likely case is both start and end point of the motion remains
           ' within the same segment
           If startPoP.Fraction = endPoP.Fraction Then
               If midPoP.SegmentIndex = startPoP.SegmentIndex AndAlso _
                   midPoP.Fraction = startPoP.Fraction Then
                   Return True
               Else
                   Return False
               End If

           ElseIf startPoP.Fraction < endPoP.Fraction Then
               ' Forward motion is on the same segment
               If midPoP.SegmentIndex = startPoP.SegmentIndex AndAlso _
                   midPoP.Fraction > startPoP.Fraction AndAlso _
                   midPoP.Fraction < endPoP.Fraction Then
                   Return True
               Else
                   Return False
               End If

           Else ' startPoP.fraction > endPoP.Fraction
               ' Backward motion is on the same segment.
               ' It is a little trickier to determine if we pass or don't pass 
               ' a point on this segment.  We could go backwards past the start fraction
               ' and if we reach then the mid fraction is will be on the segment, 
               ' but would indicate we pass the point.  We could also head the otherway
               ' and pass the endSeg drectly.
               If midPoP.SegmentIndex = startPoP.SegmentIndex AndAlso _
                   midPoP.Fraction > endPoP.Fraction AndAlso _
                   midPoP.Fraction < startPoP.Fraction Then
                   ' Moving forward from a fraction past end on the same segment goes around the
                   ' whole ring, so only the gap between end and start is not passed.
                   Return False
               Else
                   Return True
               End If

           End If

       Else
           ' This is the standard case, the point is somewhere else on the polygon
           Dim i As Integer = startPoP.SegmentIndex
           ' Walks segments forward, wrapping from SegmentCount to 0. Start and end are on
           ' different segments here, so with valid indexes the end segment is reached within one
           ' lap and the loop ends.
           Do
               If i = SegmentCount() Then
                   i = 0
               End If
               If i = midPoP.SegmentIndex Then
                   ' We do not want to allow the same index if the same fraction,
                   ' because then we would be considering if mid is between start
                   ' and start which is a special condition we have already checked
                   If midPoP.SegmentIndex = startPoP.SegmentIndex Then
                       ' We know these are not the same fraction, so we just need to 
                       ' check if our mid fraction is in front of start or not. This 
                       ' might be weird if we start at a end or start point
                       If midPoP.Fraction > startPoP.Fraction Then
                           Return True
                       Else
                           ' The points are the not same nut the start and mid points 
                           ' are at the same spot and we pass mid as we move
                           Return False
                       End If
                   ElseIf midPoP.SegmentIndex = endPoP.SegmentIndex Then
                       If midPoP.Fraction < endPoP.Fraction Then
                           Return True
                       Else
                           ' The points are the not same nut the end and mid points 
                           ' are at the same spot and we want to pass end once we reach mid
                           Return False
                       End If
                   Else
                       ' We know endPoP and startPoP are not on the same segment index
                       ' and we have reached our midSeg
                       Return True
                   End If

               ElseIf i = endPoP.SegmentIndex Then
                   ' We know the endSeg is not the midSeg and thus the midSeg is not
                   ' between our point
                   Return False
               End If
               i += 1 ' Increment the loop one more
           Loop
       End If


   End Function


   ''' <summary>
   ''' mask is indexed by the cell numbers RasterizePolygon reports and must hold every one of
   ''' them. Cells not reported are left as they were, so one mask can collect several polygons.
   ''' Returns whether any cell was set, which is False when the raster does not overlap.
   ''' </summary>
   Public Function Rasterize(ByVal raster As RasterM, _
                             ByVal mask() As Boolean) As Boolean
       Dim didRasterizeAnyCell As Boolean = False
       If raster.Overlaps(Me) Then
           Dim rasterizer As New RasterizePolygon(raster)
           Dim action As New Action(Of Integer)(Sub(n As Integer)
                                                    mask(n) = True
                                                    didRasterizeAnyCell = True
                                                End Sub)
           rasterizer.ComputeCells(Me, action)
       End If
       Return didRasterizeAnyCell
   End Function

   ''' <summary>
   ''' Same as Rasterize for a typed grid, writing setValue into each covered cell.
   ''' </summary>
   Public Function RasterizeOnto(Of T As Structure)(ByVal raster As RasterM, _
                        ByVal mask() As T, _
                        ByVal setValue As T) As Boolean
       Dim didRasterizeAnyCell As Boolean = False
       If raster.Overlaps(Me) Then
           Dim rasterize As New RasterizePolygon(raster)
           Dim action As New Action(Of Integer)(Sub(n As Integer)
                                                    mask(n) = setValue
                                                    didRasterizeAnyCell = True
                                                End Sub)
           rasterize.ComputeCells(Me, action)
       End If
       Return didRasterizeAnyCell
   End Function

   ''' <summary>
   ''' Same trapezoid sum as Area, restricted to one part and cached per part in _partArea. The
   ''' shared MinY base is fine for the same reason, as long as the part's last point repeats its
   ''' first.
   ''' </summary>
   Public Function PartArea(ByVal partIndex As Integer) As Double
       If Double.IsNaN(_partArea(partIndex)) = True Then
           _partArea(partIndex) = 0
           Dim A As Double
           Dim seg As SegmentM
           Dim baseY As Double = MinY
           For idx As Integer = PartStartIndex(partIndex) + 1 To PartEndIndex(partIndex)
               seg.A = PointM(idx - 1)
               seg.B = PointM(idx)

               A = seg.DeltaX
               Dim h1 As Double = seg.A.Y - baseY
               Dim h2 As Double = seg.B.Y - baseY
               _partArea(partIndex) += 0.5 * (h1 + h2) * A
           Next idx
       End If

       Return _partArea(partIndex)
   End Function

   ''' <summary>
   ''' Interior and exterior are read only from the sign of the part area, so they depend on
   ''' winding. A part of zero area is neither.
   ''' </summary>
   Public Function PartIsInterior(ByVal partIndex As Integer) As Boolean
       Return (PartArea(partIndex) < 0)
   End Function

   Public Function PartIsExterior(ByVal partIndex As Integer) As Boolean
       Return (PartArea(partIndex) > 0)
   End Function


   ''' <summary>
   ''' Null and empty polygons are dropped, and Nothing is returned when none remain. starts
   ''' records where each part begins in the merged list. With more than one part the constructor
   ''' does not close rings, so each part is kept as copied.
   ''' </summary>
   Public Shared Function MergeToMultipartPolygon(ByVal polygons As IList(Of Polygon)) As Polygon
       polygons = polygons.Where(Function(pg) (pg IsNot Nothing AndAlso pg.Count > 0)).ToList
       If polygons.Count = 0 Then
           Return Nothing
       End If

       Dim totalParts As Integer = polygons.Sum(Function(pg) pg.PartsCount)
       Dim retPms As New PointMs
       Dim starts(totalParts - 1) As Integer

       Dim iPart As Integer = 0
       For iPoly As Integer = 0 To polygons.Count - 1
           Dim pgon As Polygon = polygons(iPoly)
           Dim cntParts As Integer = pgon.PartsCount

           For iPartPgon As Integer = 0 To cntParts - 1
               starts(iPart) = retPms.Count
               pgon.CopyTo(retPms, iPartPgon)
               iPart += 1
           Next iPartPgon

       Next iPoly

       Return New Polygon(retPms, starts)
   End Function

   ''' <summary>
   ''' A single part comes back as this polygon, or reversed. Otherwise each part, holes included,
   ''' becomes its own polygon. forcePositiveArea reverses any part whose area is negative.
   ''' </summary>
   Public Function ExplodeMultipartPolygon(Optional ByVal forcePositiveArea As Boolean = False) As List(Of Polygon)
       Dim pgons As New List(Of Polygon)

       If PartsCount() = 1 Then
           If forcePositiveArea AndAlso Area < 0 Then
               pgons.Add(Reverse)
           Else
               pgons.Add(DirectCast(EnsureImmutable(), Polygon))
           End If
           Return pgons
       End If


       For iPart As Integer = 0 To PartsCount() - 1
           Dim pgon As Polygon = GetPartAsPolygon(iPart)

           If forcePositiveArea AndAlso pgon.Area < 0 Then
               pgon = pgon.Reverse ' Reverse direction so we have a positive area
           End If
           pgons.Add(pgon)

       Next iPart

       Return pgons
   End Function

   Public Function GetPartPoints(ByVal partIdx As Integer) As PointMs
       Dim outPms As New PointMs

       Dim startIdx As Integer = PartStartIndex(partIdx)
       Dim endIdx As Integer = PartEndIndex(partIdx)

       ' Stops before the part's end index, leaving out the repeated closing point; the
       ' single-part Polygon constructor adds it back.
       For i As Integer = startIdx To endIdx - 1
           outPms.Add(PointM(i))
       Next i
       Return outPms
   End Function

   Public Function GetPartAsPolygon(ByVal partIdx As Integer) As Polygon
       Dim pms As PointMs = GetPartPoints(partIdx)
       Return New Polygon(pms)
   End Function

   Public Function ExplodeMultipartPolygonMaintainHoles() As List(Of Polygon)
       Dim pgons As New List(Of Polygon)
       If PartsCount() = 1 Then
           pgons.Add(DirectCast(EnsureImmutable(), Polygon))
           Return pgons
       End If

       Dim pgonSort As New List(Of Tuple(Of Integer, Double))(PartsCount)
       For iPart As Integer = 0 To PartsCount() - 1
           Dim a As Double = PartArea(iPart)
           pgonSort.Add(New Tuple(Of Integer, Double)(iPart, a))
       Next
       ' Parts are sorted by signed area, lowest first. Each part not yet used becomes an outer
       ' ring, and later unused parts it contains are appended to it as extra parts and marked
       ' used.
       pgonSort = pgonSort.OrderBy(Function(kvp) kvp.Item2).ToList

       Dim usedPgons(PartsCount() - 1) As Boolean
       For idx As Integer = 0 To pgonSort.Count - 1
           Dim outerPartIdx As Integer = pgonSort(idx).Item1

           If usedPgons(outerPartIdx) = False Then
               Dim outerPms As PointMs = GetPartPoints(outerPartIdx)
               Dim afterIdx As New List(Of Integer)
               ' 0 is the start of the outer ring; each appended part records where it begins.
               afterIdx.Add(0)
               Dim pgon As New Polygon(outerPms)

               For innerIdx As Integer = idx + 1 To pgonSort.Count - 1
                   Dim innerPartIdx As Integer = pgonSort(innerIdx).Item1

                   If usedPgons(innerPartIdx) = False Then
                       Dim innerPms As PointMs = GetPartPoints(innerPartIdx)
                       Dim pg As New Polygon(innerPms)

                       If pgon.Contains(pg) Then
                           afterIdx.Add(outerPms.Count)
                           outerPms.AddRange(innerPms)
                           usedPgons(innerPartIdx) = True
                       End If

                   End If

               Next innerIdx

               pgons.Add(New Polygon(outerPms, afterIdx.ToArray))
               usedPgons(outerPartIdx) = True
           End If

       Next

       Return pgons
   End Function

   Public Overrides Function LabelPoint(ByVal layer As FeatureLayer) As PointM
       Return Centroid()
   End Function

   ''' <summary>
   ''' Reversing the point order reverses the winding and so flips the sign of Area.
   ''' </summary>
   Public Function Reverse() As Polygon
       Dim pms As New PointMs
       pms.Capacity = Count
       For iPt As Integer = Count - 1 To 0 Step -1
           pms.Add(PointM(iPt))
       Next iPt
       Return New Polygon(pms)
   End Function


   Public Function FilterXY(ByVal tolerance As Double) As Polygon
       Dim pms As New PointMs
       CopyTo(pms)
       pms.FilterXY(tolerance)
       Return New Polygon(pms)
   End Function

   ''' <summary>
   ''' Searches for a tolerance at which FilterXY leaves exactly targetPointCount points. lowTol
   ''' always holds a tolerance that gave fewer points than the target, and highTol one that gave
   ''' more. highPgon is the latest result under the target.
   ''' </summary>
   Public Function FilterXYIterative(ByVal iterationCount As Integer, _
                                     ByVal targetPointCount As Integer) As Polygon
       Dim pms As New PointMs
       CopyTo(pms)

       If PointMCount() <= targetPointCount Then
           Return New Polygon(pms)
       End If

       Dim lowTol As Double
       Dim highTol As Double
       Dim highPgon As Polygon = Nothing

       Dim tol As Double = 1
       Dim tolPgon As Polygon = FilterXY(tol)
       If tolPgon.PointMCount = targetPointCount Then
           Return tolPgon

       ElseIf tolPgon.PointMCount < targetPointCount Then
           lowTol = tol
           highPgon = tolPgon

           ' Brackets the target by halving from 1 (0.5, 0.25, ...) or, in the other branch,
           ' doubling (2, 4, ...), for at most 100 steps. If no bracket is found, the unfiltered
           ' copy is returned.
           For i As Integer = 0 To 99
               tol = tol / 2

               Dim pl As Polygon = FilterXY(tol)

               If pl.PointMCount = targetPointCount Then
                   Return pl
               ElseIf pl.PointMCount < targetPointCount Then
                   lowTol = tol
                   highPgon = pl
               Else
                   highTol = tol
                   GoTo Refine
               End If
           Next i
           Return New Polygon(pms)
       Else
           highTol = tol

           For i As Integer = 0 To 99
               tol = tol * 2

               Dim pl As Polygon = FilterXY(tol)

               If pl.PointMCount = targetPointCount Then
                   Return pl
               ElseIf pl.PointMCount > targetPointCount Then
                   highTol = tol
               Else
                   lowTol = tol
                   highPgon = pl
                   GoTo Refine
               End If
           Next i
           Return New Polygon(pms)
Refine:

           ' Bisects between the two bracket tolerances iterationCount times. If no exact match
           ' turns up, the last result with fewer points than the target is returned.
           For i As Integer = 0 To iterationCount - 1 Step 1
               Dim tempTol As Double = (highTol + lowTol) / 2
               Dim pl As Polygon = FilterXY(tempTol)

               If pl.PointMCount = targetPointCount Then
                   Return pl
               ElseIf pl.PointMCount > targetPointCount Then
                   highTol = tempTol
               Else
                   lowTol = tempTol
                   highPgon = pl
               End If
           Next i

           Return highPgon
       End If

   End Function


   'This routine computes the areas of all points and removes the smallest area
   'points until there are only a specified number of points.
   Public Function FilterByArea(ByVal maxPoints As Integer, _
                                Optional ByVal usePseudoPQueue As Boolean = True, _
                                 Optional ByVal pQueueSize As Integer = 1000) As Polygon
       ' NOTE:  Since polygon needs a closed ring, there must be at least
       ' 3 points or it would no longer be a polygon
       If maxPoints < 3 Then
           ' Fewer than three points could not form a ring.
           maxPoints = 3
       End If


       ' Repeatedly removes the vertex whose triangle with its two neighbours has the least area,
       ' until maxPoints remain.
       Dim pms As New PointMs(maxPoints)
       CopyTo(pms)

       ' The queue holds only the pQueueSize smallest areas. When it runs dry it is rebuilt from
       ' all remaining points.
       If usePseudoPQueue Then
           Dim pQueue As New PseudoPriorityQueue(, pQueueSize)
           For i As Integer = 0 To pms.PointMCount() - 1
               Dim a As Double = GetArea(i, pms)
               pQueue.TryAdd(i, a)
           Next i

           Do While pms.Count > maxPoints
               Dim i As Integer = pQueue.TakeMin
               If i = -1 Then
                   ' The pQueue is empty.  We need to reload it with the remaining indexes it is
                   ' missing
                   pQueue.Regenerate()
                   For j As Integer = 0 To pms.PointMCount() - 1
                       Dim a As Double = GetArea(j, pms)
                       pQueue.TryAdd(j, a)
                   Next j
                   i = pQueue.TakeMin ' Take the new min to correct the now corrupted min
               End If
               ' Removing point i changes only the triangles of its neighbours, now at i-1 and i,
               ' so only those two are recomputed.
               pms.RemoveAt(i)

               pQueue.NotifyValueChanged(i - 1, GetArea(i - 1, pms))
               pQueue.NotifyValueChanged(i, GetArea(i, pms))
           Loop
       Else

           ' We are going to brute force compute the area all points to determine which
           ' ones to remove, then update using the both the point prior to the removed
           ' point and the one after it.
           ' I briefly considered using something like a binary search tree to organize the
           ' points and areas, but decided to wait to do that if time permitted with
           ' less important issues to handle first.  A binary search sort of structure
           ' would stop from having to constantly recompute the smallest area because we have
           ' everything pre-computed and ordered by area.  That said instead of brute forcing
           ' the computation of size, it might "quite possibly" be faster (and more importantly)
           ' closer to the exact replication of the GTT code to do some sort of proper sort
           ' on the computed areas.  Possibly revisit implementing the BST when there is time.
           Dim areas As New List(Of Double)
           For i As Integer = 0 To PointMCount() - 1
               Dim a As Double = GetArea(i, pms)
               areas.Add(a)
           Next i

           Do While pms.Count > maxPoints
               Dim iMin As Integer = 0
               For i As Integer = 1 To pms.Count - 1
                   If areas(i) < areas(iMin) Then
                       iMin = i
                   End If
               Next i
               pms.RemoveAt(iMin)
               areas.RemoveAt(iMin)
               ' We just removed a point, so we are going to update the area
               ' of the one before and the point that replaced the removed point
               If areas(iMin - 1) < Double.MaxValue Then
                   areas(iMin - 1) = GetArea(iMin - 1, pms)
               End If
               If areas(iMin) < Double.MaxValue Then
                   areas(iMin) = GetArea(iMin, pms)
               End If
           Loop
       End If


       Return New Polygon(pms)
   End Function

   ''' <summary>
   ''' Shoelace area of the triangle formed by point i and its neighbours. Example:
   ''' (0,0),(1,1),(2,0) gives |0 + 2 + 0 - 0| / 2 = 1.
   ''' </summary>
   Private Function GetArea(ByVal i As Integer, _
                            ByVal pms As PointMs) As Double

       ' We are going to give the first and last point
       ' an artificially high area so it never removes
       ' that end point.  This might be an interesting
       ' idea to explore at a later point.  Never let
       ' the first or the last get removed
       If i = 0 OrElse i = pms.Count - 1 Then
           ' The first and last points have only one neighbour, and this value keeps them from
           ' ever being chosen for removal.
           Return Double.MaxValue
       End If
       Return Math.Abs((pms(i - 1).Y * pms(i).X + _
                  pms(i).Y * pms(i + 1).X + _
                  pms(i + 1).Y * pms(i - 1).X - _
                  (pms(i - 1).X * pms(i).Y + _
                   pms(i).X * pms(i + 1).Y + _
                   pms(i + 1).X * pms(i - 1).Y)) / 2)
   End Function


   Public Function Densify(ByVal maxSegmentLength As Double) As Polygon
       Dim pms As New PointMs
       CopyTo(pms)
       pms.Densify(maxSegmentLength)
       Return New Polygon(pms)
   End Function

   Public Function IsVertexVerticallyBetweenNeighbors(ByVal partIndex As Integer, _
                                                      ByVal partPointIndex As Integer) As Boolean
       ' Important to get this right, but if index is correct, next and previous
       ' point indexes should be gotten correctly
       Dim midY As Double = _pointM(partPointIndex).Y
       Dim nextIdx As Integer = GetNextPointOnPart(partIndex, partPointIndex)
       Dim prevIdx As Integer = GetPreviousPointOnPart(partIndex, partPointIndex)
       Dim nextY As Double = _pointM(nextIdx).Y - midY
       Dim prevY As Double = _pointM(prevIdx).Y - midY

       ' True when the neighbours lie on opposite sides in Y. With one neighbour level it is True
       ' only if the other is above, and with both level it is False. Example: Y 0, 1, 2 gives
       ' True; Y 2, 1, 2 gives False.
       If nextY = 0 AndAlso prevY = 0 Then
           Return False
       ElseIf nextY = 0 Then
           Return (prevY > 0)
       ElseIf prevY = 0 Then
           Return (nextY > 0)
       End If

       Return (Math.Sign(nextY) <> Math.Sign(prevY))

   End Function

   Public Function IsVertexVerticallyBetweenNeighborsPrev(ByVal partIndex As Integer, _
                                                      ByVal partPointIndex As Integer) As Boolean


       ' Important to get this right, but if index is correct, next and previous
       ' point indexes should be gotten correctly
       Dim midY As Double = _pointM(partPointIndex).Y

       ' We need to get the next point that has
       ' has a different Y than our midY
       Dim nextIdx As Integer = partPointIndex
       ' Skips neighbours at the same Y as the vertex, so a flat run counts as one step. The part
       ' needs at least one point with a different Y for these searches to end.
       Do
           nextIdx = GetNextPointOnPart(partIndex, nextIdx)
       Loop While _pointM(nextIdx).Y = midY

       ' We need to get the previous point that has
       ' has a different Y than our midY
       Dim prevIdx As Integer = partPointIndex
       Do
           prevIdx = GetPreviousPointOnPart(partIndex, prevIdx)
       Loop While _pointM(prevIdx).Y = midY

       Dim nextY As Double = _pointM(nextIdx).Y - midY
       ' prevY is taken as vertex minus previous, so equal signs mean Y keeps rising or keeps
       ' falling through the vertex. Example: Y 0, 1, 2 gives 1 and 1, so True.
       Dim prevY As Double = midY - PointM(prevIdx).Y


       Return (Math.Sign(nextY) = Math.Sign(prevY))

   End Function

   Public Function GetNextPointOnPart(ByVal partIndex As Integer, _
                                      ByVal pointIndex As Integer) As Integer
       Dim idx As Integer = pointIndex + 1
       ' Wraps to index 1, not 0, because index 0 and the last point of a closed ring are the
       ' same place. The compare is against the part's point count, so this wrap fits a part
       ' starting at index 0.
       If idx = PointCountInPart(partIndex) Then
           Return 1
       Else
           Return idx
       End If

   End Function

   Public Function GetPreviousPointOnPart(ByVal partIndex As Integer, _
                                          ByVal pointIndex As Integer) As Integer
       Dim idx As Integer = pointIndex - 1
       ' Wraps to the point before the part end, skipping the repeated closing point.
       If idx < PartStartIndex(partIndex) Then
           Return PartEndIndex(partIndex) - 1
       Else
           Return idx
       End If

   End Function

   Public Overrides Function PolylineSubsection(ByVal startPoint As PointOnPolyline, _
                                                ByVal endPoint As PointOnPolyline) As Polyline
       Dim pms As New PointMs
       PointsBetweenInclusive(startPoint, endPoint, pms)
       Return New Polyline(pms)

   End Function

   Public Sub PointsBetweenInclusive(ByVal startPoint As PointOnPolyline, _
                                     ByVal endPoint As PointOnPolyline, _
                                     ByVal pointMs As PointMs)
       Debug.Assert(PartsCount() = 1, "Function incorrectly assumes polygon has one part")
       pointMs.Add(startPoint.PointM)

       PointsBetweenExclusive(startPoint, endPoint, pointMs)

       ' At fraction 0 the end point is the start of its segment, already added as a vertex by
       ' PointsBetweenExclusive.
       If endPoint.Fraction > 0 Then
           ' If the end point is not at the beginning of it's segment we will add it
           pointMs.Add(endPoint.PointM)
       End If
   End Sub

   Public Sub PointsBetweenExclusive(ByVal startPoint As PointOnPolyline, _
                                     ByVal endPoint As PointOnPolyline, _
                                     ByVal pointMs As PointMs)
       Debug.Assert(PartsCount() = 1, "Function incorrectly assumes polygon has one part")
       If startPoint.LessThan(endPoint) Then
           For i As Integer = startPoint.SegmentIndex + 1 To endPoint.SegmentIndex
               pointMs.Add(_pointM(i))
           Next i
       Else
           ' When end comes before start the walk wraps. It runs to the last point, which repeats
           ' point 0, then resumes from 1 so point 0 is not added twice.
           For i As Integer = startPoint.SegmentIndex + 1 To Count - 1
               pointMs.Add(_pointM(i))
           Next i
           For i As Integer = 1 To endPoint.SegmentIndex
               pointMs.Add(_pointM(i))
           Next i
       End If
   End Sub


   Public Function SelfIntersects() As Boolean
       For iPart As Integer = 0 To PartsCount() - 1
           If SelfIntersects(iPart) Then
               Return True
           End If
       Next
       Return False
   End Function

   Public Function SelfIntersects(ByVal partIndex As Integer) As Boolean
       Dim lst As New List(Of SegmentM)
       For iSeg As Integer = 0 To PartSegmentCount(partIndex) - 1
           lst.Add(PartSegment(partIndex, iSeg))
       Next iSeg

       ' Each segment is compared with every segment except itself and its two neighbours, which
       ' always share an end point. Neighbours wrap because the ring is closed. Crossings use a
       ' fixed tolerance of 0.01, and n² pairs are tested.
       For iTrueSeg As Integer = 0 To lst.Count - 1
           Dim iTrueSeg_Minus1 = iTrueSeg - 1
           Dim iTrueSeg_Plus1 = iTrueSeg + 1

           If iTrueSeg_Minus1 < 0 Then
               iTrueSeg_Minus1 = lst.Count - 1
           End If

           If iTrueSeg_Plus1 > lst.Count - 1 Then
               iTrueSeg_Plus1 = 0
           End If

           For iCheckSeg As Integer = 0 To lst.Count - 1
               If iCheckSeg = iTrueSeg_Minus1 OrElse _
                   iCheckSeg = iTrueSeg OrElse _
                   iCheckSeg = iTrueSeg_Plus1 Then
                   ' Cannot self intersect with these segments
               ElseIf lst(iTrueSeg).Intersects(lst(iCheckSeg), 0.01) Then
                   Return True
               End If
           Next iCheckSeg
       Next iTrueSeg

       Return False
   End Function

   ''' <summary>
   ''' Clips one ring (startIndex to endIndex) against a rectangle, one edge at a time. Each edge
   ''' gets parametric entry and exit values. Output points go to cx/cy and their number to nc.
   ''' Returns True only when at least three points came out, the fewest that can be filled.
   ''' </summary>
   Public Function ClipPolygon(ByVal extent As IExtent, _
                                ByVal startIndex As Integer, _
                                ByVal endIndex As Integer, _
                                ByRef nc As Integer, _
                                ByRef cx() As Double, _
                                ByRef cy() As Double) As Boolean
       ' Initialize the number of points in the clipped polygon to 0
       nc = 0

       ' Test for N intersection between polygon and the rectangular extent.
       ' If none, return False.

       Dim cnt As Integer = (endIndex - startIndex + 1) * 3
       ' Each edge adds at most three points: an entry point, an exit point or corner, and its
       ' end vertex. Three slots per vertex therefore always suffice. The arrays are ByRef and
       ' only ever grown, so one pair can be reused for every part of a plot.
       If cx Is Nothing OrElse cx.Count < cnt Then
           ReDim cx(cnt - 1)
       End If
       If cy Is Nothing OrElse cy.Count < cnt Then
           ReDim cy(cnt - 1)
       End If

       If _pointM.Count <= 2 Then Return False

       Dim dx, dy As Double
       Dim xMin, xMax, yMin, yMax As Double
       Dim tx1, ty1, tx2, ty2, tu1, tu2, tv1, tv2, t1, t2 As Double
       For i As Integer = startIndex To endIndex

           ' Generate the direction vector (dx, dy)
           If i < endIndex Then
               ' The edge from the last vertex runs back to startIndex, so the ring is treated as
               ' closed whatever its last point is.
               dx = _pointM(i + 1).X - _pointM(i).X
               dy = _pointM(i + 1).Y - _pointM(i).Y
           Else
               dx = _pointM(startIndex).X - _pointM(i).X
               dy = _pointM(startIndex).Y - _pointM(i).Y
           End If

           ' (dx, dy) simplified.
           If dx > 0.0# Or (dx = 0.0# And _pointM(i).X > extent.MaxX) Then
               ' xMin/xMax are swapped by direction so that xMin is always the side the edge
               ' crosses first. The same holds for yMin/yMax below. A zero dx picks the order
               ' from where the vertex lies relative to the rectangle.
               xMin = extent.MinX
               xMax = extent.MaxX
           Else
               xMin = extent.MaxX
               xMax = extent.MinX
           End If

           If dy > 0.0# Or (dy = 0.0# And _pointM(i).Y > extent.MaxY) Then
               yMin = extent.MinY
               yMax = extent.MaxY
           Else
               yMin = extent.MaxY
               yMax = extent.MinY
           End If

           ' t is the fraction along the edge: 0 at P[i] and 1 at the next vertex.
           ' Double.MinValue stands for minus infinity when the edge is parallel to that side, so
           ' it never wins a larger-than test.
           If dx <> 0.0# Then
               tx1 = (xMin - _pointM(i).X) / dx
           Else
               tx1 = Double.MinValue
           End If
           If dy <> 0.0# Then
               ty1 = (yMin - _pointM(i).Y) / dy
           Else
               ty1 = Double.MinValue
           End If

           If tx1 < ty1 Then
               tu1 = tx1
               tv1 = ty1
           Else
               tu1 = ty1
               tv1 = tx1
           End If

           ' We select the far intersection between P[i]->P[i+1]
           ' and the far edges of R.
           If tu1 <= 1.0# Then
               ' tu1 is the earlier and tv1 the later of the two entry values. tu1 above 1 means
               ' the edge ends before reaching either entry side, so nothing is added.
               If 0.0# < tu1 Then
                   ' Commit the near intersection to the output.
                   ClipPolygonAdd(xMin, yMin, nc, cx, cy)
               End If
               If tv1 <= 1.0# Then
                   ' tx2 and ty2 are the exit values. For an edge parallel to a side, plus
                   ' infinity means it stays between that pair of sides and minus infinity means
                   ' it never is between them.
                   If dx <> 0.0# Then
                       ' (dx <> 0, -inf < t1 < +inf)
                       tx2 = (xMax - _pointM(i).X) / dx
                   ElseIf extent.MinX <= _pointM(i).X And _
                           _pointM(i).X <= extent.MaxX Then
                       ' (dx = 0, x1 in [cxmin, cxmax], t1 = +inf)
                       tx2 = Double.MaxValue
                   Else
                       ' (dx = 0, x1 not in [cxmin, cxmax], t1 = -inf)
                       tx2 = Double.MinValue
                   End If

                   If dy <> 0.0# Then
                       ' (dy <> 0, -inf < t1 < +inf)
                       ty2 = (yMax - _pointM(i).Y) / dy
                   ElseIf extent.MinY <= _pointM(i).Y And _
                       _pointM(i).Y <= extent.MaxY Then
                       ' (dy = 0, y1 in [cymin, cymax], t1 = +inf)
                       ty2 = Double.MaxValue
                   Else
                       ' (dy = 0, y1 not in [cymin, cymax], t1 = -inf)
                       ty2 = Double.MinValue
                   End If

                   If tx2 < ty2 Then
                       tu2 = tx2
                   Else
                       tu2 = ty2
                   End If

                   ' tv1 <= tu2 means the edge really passes through the rectangle. Otherwise it
                   ' only passes a corner region, and that corner of the rectangle is added so
                   ' the output keeps following the rectangle boundary.
                   If 0.0# < tv1 Or 0.0# < tu2 Then
                       If tv1 <= tu2 Then
                           If 0.0# < tv1 Then
                               ' Commit the far intersection to the output.

                               If tx1 > ty1 Then
                                   ClipPolygonAdd(xMin, _
                                                   _pointM(i).Y + tx1 * dy, _
                                                   nc, cx, cy)
                               Else
                                   ClipPolygonAdd(_pointM(i).X + _
                                                   ty1 * dx, yMin, _
                                                   nc, cx, cy)
                               End If
                           End If

                           If 1.0# > tu2 Then
                               ' Commit the near intersection to the output.
                               If tx2 < ty2 Then
                                   ClipPolygonAdd(xMax, _
                                                   _pointM(i).Y + tx2 * dy, _
                                                   nc, cx, cy)
                               Else
                                   ClipPolygonAdd(_pointM(i).X + _
                                                   ty2 * dx, yMax, _
                                                   nc, cx, cy)

                               End If
                           ElseIf i < endIndex Then
                               ' Commit P2 to the output.
                               ClipPolygonAdd(_pointM(i + 1).X, _
                                               _pointM(i + 1).Y, nc, cx, cy)
                           Else
                               ClipPolygonAdd(_pointM(startIndex).X, _
                                               _pointM(startIndex).Y, nc, cx, cy)

                           End If

                       ElseIf tx1 > ty1 Then
                           ' Commit the near-right intersection to the output.
                           ClipPolygonAdd(xMin, yMax, nc, cx, cy)

                       Else
                           ' Commit the near-top intersection to the output.
                           ClipPolygonAdd(xMax, yMin, nc, cx, cy)
                       End If

                   End If
               End If
           End If
       Next i

       Return (2 < nc)

   End Function

   Private Sub ClipPolygonAdd(ByVal x As Double, _
                              ByVal y As Double, _
                              ByRef nc As Integer, _
                              ByRef cx() As Double, _
                              ByRef cy() As Double)
       cx(nc) = x
       cy(nc) = y
       nc += 1
   End Sub

   Public Overrides Function SpatialSelect(ByVal PointM As PointM, _
                                           ByVal nearDistance As Double) As Boolean
       Return Contains(PointM)

   End Function

   ''' <summary>
   ''' Rejects by bounding box first. When the base test fails, one corner of the extent decides
   ''' whether the extent lies inside the polygon.
   ''' </summary>
   Public Overrides Function SpatialSelect(ByVal extent As Extent) As Boolean
       If extent.MBROverlaps(Me) = False Then
           Return False
       End If

       If MyBase.SpatialSelect(extent) = False Then
           Return Contains(extent.UpperLeftPoint)
       Else
           Return True
       End If
   End Function

   Public Overrides Function ToString() As String
       Return "Polygon" & PointLabel(HasZ, HasM)
   End Function

   Public Overrides ReadOnly Property UsesPointSymbol() As Boolean
       Get
           Return _UsesPointSymbol
       End Get
   End Property

   Public Overrides ReadOnly Property UsesPen() As Boolean
       Get
           Return _UsesPen
       End Get
   End Property

   Public Overrides ReadOnly Property UsesBrush() As Boolean
       Get
           Return _UsesBrush
       End Get
   End Property

   Public Overrides ReadOnly Property UsesSurfaceFill() As Boolean
       Get
           Return _UsesSurfaceFill
       End Get
   End Property

   Public Overrides Function PlotFeature(Plot As Plot, ByVal g As Graphics, ByVal symbology As Symbology, Optional ByVal plotOptions As PlotOptionCollection = Nothing) As Boolean

       Return PlotFeature(Plot, g, symbology.Pen, DirectCast(symbology.PolygonBrush, System.Drawing.Brush), plotOptions)

   End Function


   Public Overloads Function PlotFeature(Plot As Plot, ByVal g As Graphics, ByVal pen As Pen, ByVal brush As System.Drawing.Brush, Optional ByVal plotOptions As PlotOptionCollection = Nothing) As Boolean
       Return PlotInternal(Plot.Raster, g, pen, brush, Nothing, plotOptions)

   End Function

   ' Not sure where this routine will end up in the code.  In the future it may be moved
   ' to another location
   Private Sub PlotOptionFuture(ByVal featurelayer As FeatureLayer, ByVal Plot As Plot, ByVal g As Graphics, ByVal brush As System.Drawing.Brush, ByVal intersected As List(Of Integer))
       Dim raster As RasterM = Plot.Raster
   End Sub

   Private Function PlotInternal(ByVal raster As RasterM, ByVal g As Graphics, ByVal pen As Pen, ByVal brush As System.Drawing.Brush, Optional ByVal transform As Transform = Nothing, Optional ByVal plotOptions As PlotOptionCollection = Nothing) As Boolean
       If pen Is Nothing Then
           Throw New ArgumentNullException("Pen")
       End If
       If brush Is Nothing Then
           Throw New ArgumentNullException("Brush")
       End If
       ' A polygon inside the view is drawn from all its points. One that only overlaps the view
       ' is clipped part by part to the view's rectangle first.
       If raster.Contains(Me) Then
           ' Cannot simply create a pixel rectangle, which would be much more
           ' efficient.  Some Polygons seem to need every point to plot correctly.

           If PartsCount() = 1 Then
               Dim pixPts() As System.Drawing.Point
               If transform Is Nothing Then
                   pixPts = raster.CreatePixelPoints(Me, True)
               Else
                   pixPts = raster.CreatePixelPoints(Me, transform, True)
               End If
               If pixPts.IsNullOrEmpty Then
                   Return False
               End If
               g.FillPolygon(brush, pixPts)
               If pixPts.Count > 1 Then
                   g.DrawLines(pen, pixPts)
               End If

           Else
               ' All parts go into one path. GraphicsPath fills with the alternate rule by
               ' default, so a part lying inside another is drawn as a hole.
               Using gr As New System.Drawing.Drawing2D.GraphicsPath

                   For i As Integer = 0 To PartsCount() - 1
                       Dim pixPts() As System.Drawing.Point
                       If transform Is Nothing Then
                           pixPts = raster.CreatePixelPoints(Me, PartStartIndex(i), PartEndIndex(i))
                       Else
                           pixPts = raster.CreatePixelPoints(Me, transform, PartStartIndex(i), PartEndIndex(i))
                       End If

                       ' Parts reduced to two or fewer pixel points cannot enclose anything and
                       ' are left out.
                       If pixPts.Count > 2 Then
                           gr.StartFigure()
                           gr.AddLines(pixPts)
                           gr.CloseFigure()
                       End If

                   Next i

                   'FillPolygon
                   If gr.PointCount > 0 Then

                       g.FillPath(brush, gr)

                   End If

                   For i As Integer = 0 To SegmentCount() - 1
                       Dim segPlot As SegmentM = Segment(i)
                       If transform IsNot Nothing Then
                           transform.TransformPointM(segPlot.A)
                           transform.TransformPointM(segPlot.B)
                       End If
                       segPlot.PlotGraphic(raster, g, pen)
                   Next i

               End Using
           End If

           If plotOptions IsNot Nothing AndAlso plotOptions(sLabelSegments) Then
               LabelSegments(raster, g, pen)
           End If

           If plotOptions IsNot Nothing AndAlso plotOptions(sDrawPoints) Then
               For i As Integer = 0 To SegmentCount() - 1
                   Dim segPlot As SegmentM = Segment(i)
                   Dim rcm1 As System.Drawing.Point = raster.PixelPoint(segPlot.A)
                   Dim rcm2 As System.Drawing.Point = raster.PixelPoint(segPlot.B)
                   ' Segments whose ends fall on the same pixel are not drawn.
                   If rcm1.X <> rcm2.X Or rcm1.Y <> rcm2.Y Then
                       g.DrawLine(pen, rcm1, rcm2)
                       If plotOptions IsNot Nothing AndAlso plotOptions(sDrawPoints) Then
                           Dim xx, yy As Integer
                           xx = Int(rcm1.X)
                           yy = Int(rcm1.Y)
                           g.DrawEllipse(_pointPen, xx - 3, yy - 3, 6, 6)
                           If i = SegmentCount() - 1 Then
                               xx = Int(rcm2.X)
                               yy = Int(rcm2.Y)
                               g.DrawEllipse(_pointPen, xx - 3, yy - 3, 6, 6)
                           End If
                       End If
                   End If

               Next i
           End If

           Return True
       ElseIf raster.Overlaps(Me) Then
           Dim didPlot As Boolean = False
           Dim partCount As Integer
           ' pxs and pys are shared by every ClipPolygon call below and only grow.
           Dim pxs() As Double = Nothing
           Dim pys() As Double = Nothing
           Dim spIndex As DistinctSpatialIndex = GetPartSpatialIndex()
           ' Only parts whose extent overlaps the view are clipped and outlined.
           Dim lstParts As List(Of Integer) = spIndex.GetDistinctElements(raster.ComputeExtent)

           Using grpath As New System.Drawing.Drawing2D.GraphicsPath
               For Each part As Integer In lstParts
                   If ClipPolygon(raster, PartStartIndex(part), PartEndIndex(part), partCount, pxs, pys) = True Then
                       Dim pts() As System.Drawing.Point = raster.CreatePixelPoints(partCount, pxs, pys, True)
                       If pts.Count > 2 Then
                           grpath.StartFigure()
                           grpath.AddLines(pts)
                           grpath.CloseFigure()
                       End If
                   End If
               Next part

               'FillPolygon
               If grpath.PointCount > 0 Then
                   g.FillPath(brush, grpath)
                   didPlot = True
               End If

           End Using

           For Each part As Integer In lstParts
               For i As Integer = 0 To PartSegmentCount(part) - 1
                   Dim s As SegmentM = PartSegment(part, i)
                   If s.PlotGraphic(raster, g, pen) = True Then
                       didPlot = True
                   End If
                   If plotOptions IsNot Nothing AndAlso plotOptions(sDrawPoints) Then
                       Dim rcm1 As System.Drawing.Point = raster.PixelPoint(s.A)
                       Dim rcm2 As System.Drawing.Point = raster.PixelPoint(s.B)

                       Dim xx, yy As Integer
                       xx = Int(rcm1.X)
                       yy = Int(rcm1.Y)
                       g.DrawEllipse(_pointPen, xx - 3, yy - 3, 6, 6)
                       If i = SegmentCount() - 1 Then
                           xx = Int(rcm2.X)
                           yy = Int(rcm2.Y)
                           g.DrawEllipse(_pointPen, xx - 3, yy - 3, 6, 6)
                       End If

                   End If
               Next i
           Next


           If plotOptions IsNot Nothing AndAlso plotOptions(sLabelSegments) Then
               LabelSegments(raster, g, pen)
           End If

           Return didPlot

       Else
           ' Nothing to plot.  Not contained.  Not overlapped
           Return False
       End If

   End Function

   ''' <summary>Draws the polygon on a raster with the pen and brush (as the Plot form).</summary>
   Public Overloads Function PlotFeature(raster As RasterM, ByVal g As Graphics, ByVal pen As Pen, ByVal brush As System.Drawing.Brush, Optional ByVal plotOptions As PlotOptionCollection = Nothing) As Boolean
       Return PlotInternal(raster, g, pen, brush, Nothing, plotOptions)
   End Function

   ''' <summary>
   ''' Fills the polygon with a hatch of the given style and colour over a transparent background,
   ''' outlined with the pen.
   ''' </summary>
   Public Function PlotHatched(ByVal raster As RasterM, ByVal g As Graphics, ByVal outlinePen As System.Drawing.Pen,
                               ByVal hatchStyle As System.Drawing.Drawing2D.HatchStyle, ByVal hatchColor As Color,
                               Optional ByVal plotOptions As PlotOptionCollection = Nothing) As Boolean
       Using hb As New System.Drawing.Drawing2D.HatchBrush(hatchStyle, hatchColor, Color.Transparent)
           Return PlotInternal(raster, g, outlinePen, hb, Nothing, plotOptions)
       End Using
   End Function

   Public Function PlotHatched(ByVal plot As Plot, _
                               ByVal g As Graphics, _
                               ByVal outlinePen As System.Drawing.Pen) As Boolean

       Using hb As New System.Drawing.Drawing2D.HatchBrush(System.Drawing.Drawing2D.HatchStyle.DiagonalCross, Color.Gray, Color.Transparent)

           Return PlotFeature(plot, g, outlinePen, hb)
       End Using

   End Function

   Public Overrides Function PlotGraphic(ByVal raster As RasterM, _
                                         ByVal g As Graphics, _
                                         ByVal symbology As Symbology) As Boolean
       Return PlotInternal(raster, g, symbology.Pen, symbology.PolygonBrush)

   End Function

   Public Overrides Function PlotGraphicTransform(ByVal raster As RasterM, _
                                                  ByVal g As Graphics, _
                                                  ByVal transform As Transform, _
                                                  ByVal symbology As Symbology) As Boolean

       Return PlotInternal(raster, g, symbology.Pen, symbology.PolygonBrush, transform)

   End Function


   Public Overrides Function GetMutableView() As EditLayers.IEditableFeature
       Return New PolygonEditable(Me)
   End Function

   ''' <summary>
   ''' Writes the part count, the first point index of each part, then the points as
   ''' PointMs.WriteToBinaryXY does (Z and M are not kept). The shared Stream(br) reads it back.
   ''' </summary>
   Public Sub Stream(ByVal bw As System.IO.BinaryWriter)
       bw.Write(PartsCount())
       For p As Integer = 0 To PartsCount() - 1
           bw.Write(PartStartIndex(p))
       Next
       Dim pts As New PointMs(CType(Me, IPoints))
       pts.WriteToBinaryXY(bw)
   End Sub

   Public Shared Function Stream(ByVal br As System.IO.BinaryReader) As Polygon
       Dim starts(br.ReadInt32() - 1) As Integer
       For p As Integer = 0 To starts.Length - 1
           starts(p) = br.ReadInt32()
       Next
       Dim pts As New PointMs
       pts.ReadFromBinaryXY(br)
       Return New Polygon(pts, starts)
   End Function

   ''' <summary>
   ''' Fixed-capacity list of (point index, area) pairs kept in ascending order of value. Values
   ''' that would fall past the capacity are dropped, so only the smallest are tracked.
   ''' </summary>
   Public Class PseudoPriorityQueue
       ' Keeps separate arrays, the first contains the index
       ' to the value, the first contains the actual computed
       ' value.  The values are ordered from low to high.  The
       ' first value is the index to the smallest value.  The
       ' second is the second smallest value, and thus we continue
       ' So, the first value in the values is the smallest value.
       Public LastValidIndex As Integer = -1
       Public Indexes() As Integer
       Public Values() As Double

       Public Sub New(Optional ByVal data As IList(Of Double) = Nothing, _
                      Optional ByVal sz As Integer = 100)
           ' Capacity is at least 16.
           If sz < 16 Then
               sz = 16
           End If
           ReDim Indexes(sz - 1)
           ReDim Values(sz - 1)

           Regenerate(data)
       End Sub

       ''' <summary>
       ''' Empties every slot (index -1, value Double.MaxValue) and optionally refills from data.
       ''' </summary>
       Public Sub Regenerate(Optional ByVal data As IList(Of Double) = Nothing)
           LastValidIndex = -1
           For i As Integer = 0 To Indexes.Length - 1
               Indexes(i) = -1
               Values(i) = Double.MaxValue
           Next i
           If data IsNot Nothing Then
               For i As Integer = 0 To data.Count - 1
                   TryAdd(i, data(i))
               Next i
           End If
       End Sub


       Public Sub TryAdd(ByVal idx As Integer, _
                         ByVal value As Double)

           If LastValidIndex = -1 Then
               Indexes(0) = idx
               Values(0) = value
               LastValidIndex = 0

           ElseIf value > Values(LastValidIndex) Then
               ' We need to add it at the end if we have room. If the array is full we just get
               ' rid of it since it is not a valid point to keep.  This might seem a little harsh
               ' but we really want to keep it to the smallest ones only.
               If LastValidIndex <> Values.Count - 1 Then
                   ' A value larger than the current largest goes at the end while there is room.
                   ' When the list is full it is discarded.
                   LastValidIndex += 1
                   Indexes(LastValidIndex) = idx
                   Values(LastValidIndex) = value
               End If
               ' If the array is full then our new value does not make the cut and we just throw it away
           Else
               ' Inserts before the first stored value larger than value, keeping the order
               ' ascending. Under 8 entries the scan is linear over the whole list; otherwise a
               ' halving search first narrows the range.
               Dim searchAndInsert As New Action(Of Integer, Integer)(Sub(start As Integer, last As Integer)
                                                                          For i As Integer = start To last

                                                                              Dim pVal As Double = Values(i)
                                                                              If value < pVal Then
                                                                                  ' Add the value at this index value and push the 
                                                                                  ' remaining values down.
                                                                                  InsertAndPushBack(i, idx, value)
                                                                                  Return
                                                                              End If

                                                                          Next i
                                                                      End Sub)

               ' NOTE:  Trying binary search first
               If LastValidIndex < 8 Then
                   ' The array is too small to bother with an intelligent search, just linear
                   ' search from 0 to the Last Valid index
                   searchAndInsert(0, LastValidIndex)
               Else
                   ' The array is big enough, do a binary search until we narrow it down to a smaller one 
                   ' and then check that array 
                   Dim probeIdx As Integer = LastValidIndex \ 2
                   Dim probeStep As Integer = probeIdx \ 2
                   Do While probeIdx > 0 AndAlso probeStep > 4
                       Dim pval As Double = Values(probeIdx)
                       If value = pval Then
                           InsertAndPushBack(probeIdx, idx, value)
                           Return
                       ElseIf value < pval Then
                           Dim pval2 = Values(probeIdx - 1)
                           If value >= pval2 Then
                               ' We found it
                               InsertAndPushBack(probeIdx, idx, value)
                               Return
                           End If
                           ' Start over
                           probeIdx -= probeStep
                           probeStep = probeStep \ 2
                       Else
                           ' Start over
                           probeIdx += probeStep
                           probeStep = probeStep \ 2
                       End If
                   Loop
                   ' We did not find a spot to add the value.  We must have reached the
                   ' end of the binary search
                   If probeIdx < 0 Then
                       probeIdx = 0
                   End If
                   ' After the halving search, a window of probeStep*2+1 on each side of probeIdx is
                   ' scanned linearly, clamped to 0 and LastValidIndex.
                   Dim start = probeIdx - ((probeStep * 2) + 1)
                   If start < 0 Then
                       start = 0
                   End If
                   Dim last = probeIdx + ((probeStep * 2) + 1)
                   If last > LastValidIndex Then
                       last = LastValidIndex
                   End If
                   searchAndInsert(start, last)

               End If

           End If
       End Sub

       ''' <summary>
       ''' Removes and returns the point index with the smallest value, or -1 when empty. Stored
       ''' indexes above it are lowered by one because the caller then removes that point, shifting
       ''' every later point down.
       ''' </summary>
       Public Function TakeMin() As Integer
           If LastValidIndex = -1 Then
               Return -1
           End If

           ' Regardless it will be a new minimum not the minimum returned needs to be returned
           Dim i As Integer = Indexes(0)

           For j As Integer = 1 To LastValidIndex
               Dim idx As Integer = Indexes(j)
               If idx > i Then
                   '  This index value will move front to back
                   idx -= 1
               End If
               Indexes(j - 1) = idx
               Values(j - 1) = Values(j)
           Next j
           LastValidIndex -= 1


           Return i

       End Function

       Public Sub NotifyValueChanged(ByVal idx As Integer, _
                                     ByVal newValue As Double)
           Dim foundIt As Boolean = False
           For i As Integer = 0 To LastValidIndex
               If Indexes(i) = idx Then
                   RemoveAndPull(i)
                   foundIt = True
                   Exit For
               End If
           Next i

           If foundIt = True Then
               TryAdd(idx, newValue)
           ElseIf LastValidIndex > 0 Then
               Dim lastValInLst As Double = Values(LastValidIndex)
               If newValue < lastValInLst Then
                   TryAdd(idx, newValue)
               End If
           End If
       End Sub

       ''' <summary>
       ''' Removes the entry at localIdx and closes the gap.
       ''' </summary>
       Private Sub RemoveAndPull(ByVal localIdx As Integer)
           ' We need to remove the value at idx and shift all values
           ' down one
           For i As Integer = localIdx + 1 To LastValidIndex
               Indexes(i - 1) = Indexes(i)
               Values(i - 1) = Values(i)
           Next i
           LastValidIndex -= 1
       End Sub

       Private Sub InsertAndPushBack(ByVal localIdx As Integer, _
                                     ByVal pushIdx As Integer, _
                                     ByVal value As Double)
           ' AAAA - Indexes before replacement
           ' VVVV - Values before replacement
           ' RRRR - Replace All
           ' R    - Replacement
           ' BBBB - Values after replacement
           '                       BBBBBBB
           '                       AA AA A
           '                       VVVQVVV
           '    RRRRRRRRRRRRRRRRR     R    R   R       R
           '    AAAAAAAAAAAAAAAAAAAAAAA AAAA A A   A   A                     
           '    VVVVVVVVVVVVVVVVVVVVVVVVVVVVVVBVBVBVB
           '     LocalIdx                          pushIdx                 
           '       
           Dim thePushIdx = pushIdx
           Dim thePushValue = value
           ' Shifts entries one place later from localIdx, carrying the new pair in. At the array
           ' end the last entry is lost.
           For i As Integer = localIdx To LastValidIndex + 1
               If i >= Indexes.Length Then
                   ' Is past the maximum array size for the pseudo PQueue
                   Return
               Else
                   Dim curIdx = Indexes(i)
                   Dim curVal = Values(i)
                   Indexes(i) = thePushIdx
                   Values(i) = thePushValue
                   thePushIdx = curIdx
                   thePushValue = curVal
               End If
           Next i
           LastValidIndex += 1
       End Sub

   End Class

End Class
