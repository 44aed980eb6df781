''' <summary>
''' A straight segment from A to B between two PointMs (X, Y, Z, M). A value type like Segment:
''' assignments copy it, and the methods that move A or B change only the copy they run on.
''' Fractions run from 0 at A to 1 at B; Z and M are interpolated along with X and Y.
''' </summary>
Public Structure SegmentM
    Implements IExtent, IGraphic

    Public A As PointM
    Public B As PointM
    ''' <summary>Index of the segment in its line, when the line set it.</summary>
    Public Index As Integer

    ''' <summary>Where a point projects onto the segment's line.</summary>
    Public Enum RelativePosition
        Undefined
        BeforeA
        Between
        AfterB
    End Enum

    Public Sub New(ptA As PointM, ptB As PointM)
        A = ptA
        B = ptB
    End Sub

    Public Sub New(ptA As PointM, ptB As PointM, segIndex As Integer)
        A = ptA
        B = ptB
        Index = segIndex
    End Sub

    Public Sub Assign(ptA As PointM, ptB As PointM)
        A = ptA
        B = ptB
    End Sub

    ''' <summary>Both ends undefined (NaN); see IsNull.</summary>
    Public Shared Function NullSegment() As SegmentM
        Return New SegmentM(PointM.Undefined, PointM.Undefined)
    End Function

    Public Function IsNull() As Boolean
        Return A.IsUndefined AndAlso B.IsUndefined
    End Function

#Region "Measures"
    Public Function DeltaX() As Double
        Return B.X - A.X
    End Function

    Public Function DeltaY() As Double
        Return B.Y - A.Y
    End Function

    Public Function Length() As Double
        Return System.Math.Sqrt(DeltaX() * DeltaX() + DeltaY() * DeltaY())
    End Function

    ''' <summary>DeltaY / DeltaX (infinite for a vertical segment).</summary>
    Public Function Slope() As Double
        Return DeltaY() / DeltaX()
    End Function

    ''' <summary>Angle in radians from +X toward +Y, 0 to 2π.</summary>
    Public Function Bearing() As Double
        Dim angle As Double = System.Math.Atan2(DeltaY, DeltaX)
        If angle < 0 Then angle += 2 * System.Math.PI
        Return angle
    End Function

    Public ReadOnly Property MinX As Double Implements IExtent.MinX
        Get
            Return System.Math.Min(A.X, B.X)
        End Get
    End Property

    Public ReadOnly Property MaxX As Double Implements IExtent.MaxX
        Get
            Return System.Math.Max(A.X, B.X)
        End Get
    End Property

    Public ReadOnly Property MinY As Double Implements IExtent.MinY
        Get
            Return System.Math.Min(A.Y, B.Y)
        End Get
    End Property

    Public ReadOnly Property MaxY As Double Implements IExtent.MaxY
        Get
            Return System.Math.Max(A.Y, B.Y)
        End Get
    End Property

    Public ReadOnly Property MaxMinXYDefined As Boolean Implements IExtent.MaxMinXYDefined
        Get
            Return Not (A.IsUndefined OrElse B.IsUndefined)
        End Get
    End Property

    Public Function MinZ() As Double
        Return System.Math.Min(A.Z, B.Z)
    End Function

    Public Function MaxZ() As Double
        Return System.Math.Max(A.Z, B.Z)
    End Function

    Public Function MinM() As Double
        Return System.Math.Min(A.M, B.M)
    End Function

    Public Function MaxM() As Double
        Return System.Math.Max(A.M, B.M)
    End Function

    ''' <summary>The end with the lower Y.</summary>
    Public Function LowerPoint() As PointM
        If B.Y < A.Y Then Return B
        Return A
    End Function

    ''' <summary>The end with the larger X.</summary>
    Public Function RighterPoint() As PointM
        If B.X > A.X Then Return B
        Return A
    End Function

    ''' <summary>Direction A to B with length 1.</summary>
    Public Function UnitVector() As PointM
        Dim len As Double = Length()
        Return New PointM(DeltaX() / len, DeltaY() / len)
    End Function

    ''' <summary>Unit vector square to the segment, on its left (A to B turned 90° counter-clockwise).</summary>
    Public Function PerpendicularUnitVector() As PointM
        Dim len As Double = Length()
        Return New PointM(-DeltaY() / len, DeltaX() / len)
    End Function

    ''' <summary>
    ''' The mean of this segment's and the next one's perpendicular unit vectors, scaled back to
    ''' length 1: the direction square to the bend where the two meet.
    ''' </summary>
    Public Function AveragedUnitSegment(nextSegment As SegmentM) As PointM
        Dim p1 As PointM = PerpendicularUnitVector()
        Dim p2 As PointM = nextSegment.PerpendicularUnitVector()
        Dim x As Double = p1.X + p2.X
        Dim y As Double = p1.Y + p2.Y
        Dim len As Double = System.Math.Sqrt(x * x + y * y)
        If len = 0 Then Return p1
        Return New PointM(x / len, y / len)
    End Function

    ''' <summary>Y on the segment's line at x (NaN for a vertical segment).</summary>
    Public Function InterpolatedY(x As Double) As Double
        If B.X = A.X Then Return Double.NaN
        Return A.Y + (x - A.X) * (B.Y - A.Y) / (B.X - A.X)
    End Function

    ''' <summary>X on the segment's line at y (NaN for a horizontal segment).</summary>
    Public Function InterpolatedX(y As Double) As Double
        If B.Y = A.Y Then Return Double.NaN
        Return A.X + (y - A.Y) * (B.X - A.X) / (B.Y - A.Y)
    End Function

    Public Function MBROverlaps(ext As IExtent) As Boolean
        If MaxX() < ext.MinX Then Return False
        If MinX() > ext.MaxX Then Return False
        If MaxY() < ext.MinY Then Return False
        If MinY() > ext.MaxY Then Return False
        Return True
    End Function
#End Region

#Region "Points along"
    Public Function PointAtFraction(t As Double) As PointM
        Return New PointM(A.X + t * (B.X - A.X), A.Y + t * (B.Y - A.Y), A.Z + t * (B.Z - A.Z), A.M + t * (B.M - A.M))
    End Function

    Public Function PointAtDistance(distance As Double) As PointM
        Return PointAtFraction(distance / Length())
    End Function

    Public Function ZAtFraction(t As Double) As Double
        Return A.Z + t * (B.Z - A.Z)
    End Function

    Public Function MidPoint() As PointM
        Return PointAtFraction(0.5)
    End Function

    ''' <summary>The midpoint in X and Y only; Z and M are NaN.</summary>
    Public Function MidPointXY() As PointM
        Return New PointM((A.X + B.X) * 0.5, (A.Y + B.Y) * 0.5)
    End Function

    ''' <summary>Fraction of the point's projection onto the line (not clamped).</summary>
    Public Function FractionAlong(pt As PointM) As Double
        Dim dx As Double = DeltaX()
        Dim dy As Double = DeltaY()
        Return (dx * (pt.X - A.X) + dy * (pt.Y - A.Y)) / (dx * dx + dy * dy)
    End Function

    ''' <summary>
    ''' The points to put between A and B so that no piece is longer than maxLength (A and B not
    ''' included).
    ''' </summary>
    Public Function AddDensifyPoints(maxLength As Double) As PointMs
        Dim pts As New PointMs
        Dim len As Double = Length()
        If Not (maxLength > 0) OrElse len <= maxLength Then Return pts
        Dim n As Integer = CInt(System.Math.Ceiling(len / maxLength))
        For k As Integer = 1 To n - 1
            pts.Add(PointAtFraction(k / n))
        Next
        Return pts
    End Function
#End Region

#Region "Distances"
    Public Function DistanceToPoint(pt As PointM) As Double
        Dim pos As RelativePosition
        Return DistanceToPoint(pt, pos)
    End Function

    Public Function DistanceToPoint(pt As Point) As Double
        Return DistanceToPoint(pt.PointM)
    End Function

    ''' <summary>
    ''' Distance from the point to the segment; position tells whether the point projects before A,
    ''' between the ends or after B.
    ''' </summary>
    Public Function DistanceToPoint(pt As PointM, ByRef position As RelativePosition) As Double
        Dim len2 As Double = DeltaX() * DeltaX() + DeltaY() * DeltaY()
        If len2 = 0 Then
            position = RelativePosition.Between
            Return A.DistanceTo(pt.X, pt.Y)
        End If
        Dim t As Double = FractionAlong(pt)
        If t < 0 Then
            position = RelativePosition.BeforeA
            Return A.DistanceTo(pt.X, pt.Y)
        ElseIf t > 1 Then
            position = RelativePosition.AfterB
            Return B.DistanceTo(pt.X, pt.Y)
        End If
        position = RelativePosition.Between
        Return System.Math.Abs(PerpendicularSignedDistance(pt))
    End Function

    ''' <summary>Distance from the segment's line, positive on the left of A to B.</summary>
    Public Function PerpendicularSignedDistance(pt As PointM) As Double
        Return (DeltaX() * (pt.Y - A.Y) - DeltaY() * (pt.X - A.X)) / Length()
    End Function

    Public Function PointIsLeft(pt As PointM) As Boolean
        Return DeltaX() * (pt.Y - A.Y) - DeltaY() * (pt.X - A.X) > 0
    End Function

    ''' <summary>The point of the segment nearest pt; t is its fraction (0 to 1).</summary>
    Public Function NearestPoint(pt As PointM, Optional ByRef t As Double = 0.0) As PointM
        Dim len2 As Double = DeltaX() * DeltaX() + DeltaY() * DeltaY()
        If len2 = 0 Then
            t = 0.0
            Return A
        End If
        t = System.Math.Max(0.0, System.Math.Min(1.0, FractionAlong(pt)))
        Return PointAtFraction(t)
    End Function

    Public Function CloseTo(pt As PointM, tolerance As Double, Optional ByRef distance As Double = 0.0) As Boolean
        distance = DistanceToPoint(pt)
        Return distance <= tolerance
    End Function

    ''' <summary>Strict test, like Segment: a point exactly nearDistance away is not selected.</summary>
    Public Function SpatialSelect(pt As PointM, nearDistance As Double) As Boolean
        Return DistanceToPoint(pt) < nearDistance
    End Function

    Public Function SpatialSelect(pt As Point, nearDistance As Double) As Boolean
        Return SpatialSelect(pt.PointM, nearDistance)
    End Function

    ''' <summary>True when some part of the segment lies in the extent (this segment stays unchanged).</summary>
    Public Function SpatialSelect(ext As IExtent) As Boolean
        If Not MBROverlaps(ext) Then Return False
        Dim seg As SegmentM = Me
        Return seg.ClipToExtent(ext)
    End Function
#End Region

#Region "Intersections"
    ''' <summary>True when some part of the segment lies in the extent.</summary>
    Public Function Intersects(ext As IExtent) As Boolean
        Return SpatialSelect(ext)
    End Function

    Public Function Intersects(seg2 As SegmentM, Optional tolerance As Double = 0.0) As Boolean
        Dim x, y, t1, t2 As Double
        Return Intersects(seg2, x, y, t1, t2, tolerance)
    End Function

    Public Function Intersects(seg2 As SegmentM, ByRef x As Double, ByRef y As Double, Optional tolerance As Double = 0.0) As Boolean
        Dim t1, t2 As Double
        Return Intersects(seg2, x, y, t1, t2, tolerance)
    End Function

    ''' <summary>
    ''' On True, (x, y) is the crossing and t1, t2 its fractions along this segment and seg2. Ends
    ''' count, and tolerance (a distance) lets a crossing lie that far past either end. Parallel
    ''' segments never intersect.
    ''' </summary>
    Public Function Intersects(seg2 As SegmentM, ByRef x As Double, ByRef y As Double, ByRef t1 As Double, ByRef t2 As Double, Optional tolerance As Double = 0.0) As Boolean
        Dim px, py, s1, s2 As Double
        If Not LineIntersection(seg2, px, py, s1, s2) Then Return False
        Dim tol1 As Double = tolerance / Length()
        Dim tol2 As Double = tolerance / seg2.Length()
        If s1 < -tol1 OrElse s1 > 1 + tol1 OrElse s2 < -tol2 OrElse s2 > 1 + tol2 Then Return False
        x = px
        y = py
        t1 = s1
        t2 = s2
        Return True
    End Function

    ''' <summary>
    ''' The crossing of the two segments' lines, set whether or not it lies on the segments; returns
    ''' whether it lies on both (within tolerance, a distance). False for parallel lines.
    ''' </summary>
    Public Function IntersectPoint(seg2 As SegmentM, ByRef x As Double, ByRef y As Double, ByRef t1 As Double, ByRef t2 As Double, Optional tolerance As Double = 0.0) As Boolean
        If Not LineIntersection(seg2, x, y, t1, t2) Then Return False
        Dim tol1 As Double = tolerance / Length()
        Dim tol2 As Double = tolerance / seg2.Length()
        Return Not (t1 < -tol1 OrElse t1 > 1 + tol1 OrElse t2 < -tol2 OrElse t2 > 1 + tol2)
    End Function

    Private Function LineIntersection(seg2 As SegmentM, ByRef x As Double, ByRef y As Double, ByRef t1 As Double, ByRef t2 As Double) As Boolean
        Dim a1 As Double = DeltaX()
        Dim b1 As Double = DeltaY()
        Dim a2 As Double = seg2.DeltaX()
        Dim b2 As Double = seg2.DeltaY()
        Dim det As Double = b2 * a1 - a2 * b1
        If det = 0 Then Return False
        Dim c1 As Double = A.Y - seg2.A.Y
        Dim c2 As Double = A.X - seg2.A.X
        t1 = (a2 * c1 - b2 * c2) / det
        t2 = (a1 * c1 - b1 * c2) / det
        x = A.X + t1 * a1
        y = A.Y + t1 * b1
        Return True
    End Function

    ''' <summary>
    ''' Trims the segment to the extent (Liang–Barsky); False, and unchanged, when no part lies
    ''' inside.
    ''' </summary>
    Public Function ClipToExtent(ext As IExtent) As Boolean
        Dim t0 As Double = 0.0
        Dim t1 As Double = 1.0
        Dim dx As Double = DeltaX()
        Dim dy As Double = DeltaY()
        If Not ClipParametric(-dx, A.X - ext.MinX, t0, t1) Then Return False
        If Not ClipParametric(dx, ext.MaxX - A.X, t0, t1) Then Return False
        If Not ClipParametric(-dy, A.Y - ext.MinY, t0, t1) Then Return False
        If Not ClipParametric(dy, ext.MaxY - A.Y, t0, t1) Then Return False
        Dim newA As PointM = If(t0 > 0.0, PointAtFraction(t0), A)
        Dim newB As PointM = If(t1 < 1.0, PointAtFraction(t1), B)
        A = newA
        B = newB
        Return True
    End Function

    Private Shared Function ClipParametric(p As Double, q As Double, ByRef t0 As Double, ByRef t1 As Double) As Boolean
        If p < 0.0 Then
            Dim r As Double = q / p
            If r > t1 Then Return False
            If r > t0 Then t0 = r
        ElseIf p > 0.0 Then
            Dim r As Double = q / p
            If r < t0 Then Return False
            If r < t1 Then t1 = r
        ElseIf q < 0.0 Then
            Return False
        End If
        Return True
    End Function
#End Region

#Region "New segments and moves"
    Public Function Reverse() As SegmentM
        Return New SegmentM(B, A, Index)
    End Function

    ''' <summary>The piece from fraction t0 to fraction t1.</summary>
    Public Function Portion(t0 As Double, t1 As Double) As SegmentM
        Return New SegmentM(PointAtFraction(t0), PointAtFraction(t1), Index)
    End Function

    ''' <summary>Keeps only the piece from fraction t0 to fraction t1 (this segment changes).</summary>
    Public Sub Scale(t0 As Double, t1 As Double)
        Dim newA As PointM = PointAtFraction(t0)
        Dim newB As PointM = PointAtFraction(t1)
        A = newA
        B = newB
    End Sub

    ''' <summary>
    ''' The segment turned 90° counter-clockwise about its midpoint, with the given length (its own
    ''' length when none is given).
    ''' </summary>
    Public Function PerpendicularSegment(Optional length As Double = Double.NaN) As SegmentM
        If Double.IsNaN(length) Then length = Me.Length()
        Dim mid As PointM = MidPoint()
        Dim n As PointM = PerpendicularUnitVector()
        Dim h As Double = length / 2
        Return New SegmentM(New PointM(mid.X - n.X * h, mid.Y - n.Y * h, mid.Z, mid.M),
                            New PointM(mid.X + n.X * h, mid.Y + n.Y * h, mid.Z, mid.M))
    End Function

    ''' <summary>The same segment moved back by its own length (it ends at A).</summary>
    Public Function StepBack() As SegmentM
        Return Translate(New PointM(-DeltaX(), -DeltaY()))
    End Function

    ''' <summary>The same segment moved forward by its own length (it starts at B).</summary>
    Public Function StepForward() As SegmentM
        Return Translate(New PointM(DeltaX(), DeltaY()))
    End Function

    ''' <summary>A copy moved by the X and Y of delta.</summary>
    Public Function Translate(delta As PointM) As SegmentM
        Return New SegmentM(A.Translate(delta.X, delta.Y), B.Translate(delta.X, delta.Y), Index)
    End Function

    ''' <summary>Moves the segment so its midpoint lies on pt (this segment changes).</summary>
    Public Sub MoveMidpointTo(pt As PointM)
        Dim mid As PointM = MidPoint()
        Dim dx As Double = pt.X - mid.X
        Dim dy As Double = pt.Y - mid.Y
        A = A.Translate(dx, dy)
        B = B.Translate(dx, dy)
    End Sub

    ''' <summary>Moves A along the line, B fixed, so the segment has the new length.</summary>
    Public Sub ExtendA(newLength As Double)
        Dim u As PointM = UnitVector()
        A.X = B.X - u.X * newLength
        A.Y = B.Y - u.Y * newLength
    End Sub

    ''' <summary>Moves B along the line, A fixed, so the segment has the new length.</summary>
    Public Sub ExtendB(newLength As Double)
        Dim u As PointM = UnitVector()
        B.X = A.X + u.X * newLength
        B.Y = A.Y + u.Y * newLength
    End Sub

    ''' <summary>Moves both ends, the midpoint fixed, so the segment has the new length.</summary>
    Public Sub Extend(newLength As Double)
        Dim u As PointM = UnitVector()
        Dim mid As PointM = MidPointXY()
        Dim h As Double = newLength / 2
        A.X = mid.X - u.X * h
        A.Y = mid.Y - u.Y * h
        B.X = mid.X + u.X * h
        B.Y = mid.Y + u.Y * h
    End Sub
#End Region

#Region "Shapes"
    ''' <summary>
    ''' Arrow from A to B as one line: A, B, one barb, back to B, the other barb. The barbs are a
    ''' fifth of the length, 30° off the shaft.
    ''' </summary>
    Public Function CreateArrow() As PointMs
        Dim pts As New PointMs
        pts.Add(A)
        AddArrowHead(pts, B, Bearing(), Length() * 0.2)
        Return pts
    End Function

    ''' <summary>
    ''' Arrow from A to B along a circular arc bowed to the left by a fifth of the length, with the
    ''' head at B along the arc.
    ''' </summary>
    Public Function CreateArcArrow() As PointMs
        Const steps As Integer = 16
        Dim pts As New PointMs
        Dim len As Double = Length()
        Dim n As PointM = PerpendicularUnitVector()
        Dim bow As Double = len * 0.2
        Dim prev As PointM = A
        For i As Integer = 0 To steps
            Dim t As Double = i / steps
            ' A parabola through A and B is close to the arc for this shallow bow.
            Dim off As Double = 4 * bow * t * (1 - t)
            Dim p As PointM = PointAtFraction(t)
            p.X += n.X * off
            p.Y += n.Y * off
            If i < steps Then
                pts.Add(p)
                prev = p
            End If
        Next
        Dim headAngle As Double = System.Math.Atan2(B.Y - prev.Y, B.X - prev.X)
        AddArrowHead(pts, B, headAngle, len * 0.2)
        Return pts
    End Function

    Private Shared Sub AddArrowHead(pts As PointMs, tip As PointM, angle As Double, barb As Double)
        Dim spread As Double = System.Math.PI / 6
        pts.Add(tip)
        pts.Add(New PointM(tip.X - barb * System.Math.Cos(angle - spread), tip.Y - barb * System.Math.Sin(angle - spread)))
        pts.Add(tip)
        pts.Add(New PointM(tip.X - barb * System.Math.Cos(angle + spread), tip.Y - barb * System.Math.Sin(angle + spread)))
    End Sub

    ''' <summary>
    ''' The strips left and right of the segment, each a trapezoid: distLeft and distRight wide,
    ''' and at the far side widened along the line by the same distance past each end.
    ''' </summary>
    Public Sub GetOffsetPolygonsExtendedTrapezoidal(distLeft As Double, distRight As Double, ByRef leftPolygon As Polygon, ByRef rightPolygon As Polygon)
        Dim u As PointM = UnitVector()
        Dim n As PointM = PerpendicularUnitVector()
        Dim left As New PointMs
        left.Add(A)
        left.Add(B)
        left.Add(New PointM(B.X + (n.X + u.X) * distLeft, B.Y + (n.Y + u.Y) * distLeft))
        left.Add(New PointM(A.X + (n.X - u.X) * distLeft, A.Y + (n.Y - u.Y) * distLeft))
        left.Add(A)
        leftPolygon = New Polygon(left)
        Dim right As New PointMs
        right.Add(B)
        right.Add(A)
        right.Add(New PointM(A.X + (-n.X - u.X) * distRight, A.Y + (-n.Y - u.Y) * distRight))
        right.Add(New PointM(B.X + (-n.X + u.X) * distRight, B.Y + (-n.Y + u.Y) * distRight))
        right.Add(B)
        rightPolygon = New Polygon(right)
    End Sub
#End Region

#Region "Drawing"
    ''' <summary>Draws the part inside the raster with the symbology's pen.</summary>
    Public Function PlotGraphic(raster As RasterM, g As System.Drawing.Graphics, symbology As Symbology) As Boolean Implements IGraphic.PlotGraphic
        Return PlotGraphic(raster, g, symbology.Pen)
    End Function

    Public Function PlotGraphic(raster As RasterM, g As System.Drawing.Graphics, pen As System.Drawing.Pen) As Boolean
        Dim seg As SegmentM = Me
        If Not seg.ClipToExtent(raster) Then Return False
        g.DrawLine(pen, raster.CreatePixelPoint(seg.A), raster.CreatePixelPoint(seg.B))
        Return True
    End Function

    ''' <summary>The older Segment type holds the same two PointM ends.</summary>
    Public Shared Widening Operator CType(seg As SegmentM) As Segment
        Dim s As New Segment(seg.A, seg.B)
        s.Index = seg.Index
        Return s
    End Operator

    Public Shared Widening Operator CType(seg As Segment) As SegmentM
        Return New SegmentM(seg.A, seg.B, seg.Index)
    End Operator

    Public Sub ToImmediateWindow()
        Debug.WriteLine(ToString())
    End Sub

    Public Overrides Function ToString() As String
        Return "SegmentM (" & A.ToString() & ") - (" & B.ToString() & ")"
    End Function
#End Region
End Structure
