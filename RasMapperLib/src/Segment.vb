''' <summary>
''' Represents a line segment from A to B with an optional Index, and provides the 2D geometry used
''' on it: bounding-box tests, length, bearing, interpolation, distance, nearest point, intersection
''' and clipping to an extent. Positions along the segment are given as a fraction t, where 0 is A
''' and 1 is B. PointAtFraction, Z and NearestPoint all use that convention. Z and M are
''' interpolated only when both ends carry them. Because this is a structure, ClipToExtent and
''' SwapAB change only the variable they are called on, which is why SpatialSelect clips a copy.
''' </summary>
Public Structure Segment
    Public A As PointM      ' from point
    Public B As PointM      ' to point
    Public Index As Integer

    Public Sub New(ByVal PointA As Point, ByVal PointB As Point)
        A.Assign(PointA)
        B.Assign(PointB)
    End Sub

    Public Sub New(ByVal PtA As PointM, ByVal PtB As PointM)
        A = PtA
        B = PtB
    End Sub

    Public Sub Assign(ByVal PointA As Point, ByVal PointB As Point)
        A.Assign(PointA)
        B.Assign(PointB)
    End Sub

    Public Sub Assign(ByVal PtA As PointM, ByVal PtB As PointM)
        A = PtA
        B = PtB
    End Sub

    ''' <summary>
    ''' Copies only X and Y, so Z and M of A and B keep their earlier values.
    ''' </summary>
    Public Sub Assign(ByVal PtA As Points.PointXY, ByVal PtB As Points.PointXY)
        A.X = PtA.X
        A.Y = PtA.Y
        B.X = PtB.X
        B.Y = PtB.Y
    End Sub

    Public Sub Assign(ByVal PtA As PointM, ByVal PtB As PointM, ByVal aIndex As Integer)
        A = PtA
        B = PtB
        Index = aIndex
    End Sub

    Public Sub SwapAB()
        Dim temp As PointM = A
        A = B
        B = temp
    End Sub

    Public Overloads Function EqualXY(ByVal seg As Segment) As Boolean
        If A.EqualXY(seg.A) AndAlso _
          B.EqualXY(seg.B) Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Matches the same segment drawn in the opposite direction.
    ''' </summary>
    Public Overloads Function EqualXYReversed(ByVal seg As Segment) As Boolean
        If A.EqualXY(seg.B) AndAlso _
          B.EqualXY(seg.A) Then
            Return True
        End If

        Return False
    End Function
    Public Function MaxX() As Double
        Return Math.Max(A.X, B.X)
    End Function

    Public Function MinX() As Double
        Return Math.Min(A.X, B.X)
    End Function

    Public Function MaxY() As Double
        Return Math.Max(A.Y, B.Y)
    End Function

    Public Function MinY() As Double
        Return Math.Min(A.Y, B.Y)
    End Function

    Public Function DeltaX() As Double
        Return B.X - A.X
    End Function

    Public Function DeltaY() As Double
        Return B.Y - A.Y
    End Function

    Public Function DeltaZ() As Double
        Return B.Z - A.Z
    End Function

    Public Function DeltaM() As Double
        Return B.M - A.M
    End Function

    ''' <summary>
    ''' Compares the axis-aligned bounding boxes. Boxes that only touch still count as overlapping,
    ''' because only strict inequalities reject.
    ''' </summary>
    Public Function MBROverlaps(ByVal seg As Segment)
        If Me.MaxX < seg.MinX Then Return False
        If Me.MinX > seg.MaxX Then Return False
        If Me.MinY > seg.MaxY Then Return False
        If Me.MaxY < seg.MinY Then Return False

        Return True
    End Function

    Public Function MBROverlaps(ByVal feature As Feature)
        If Me.MaxX < feature.MinX Then Return False
        If Me.MinX > feature.MaxX Then Return False
        If Me.MinY > feature.MaxY Then Return False
        If Me.MaxY < feature.MinY Then Return False

        Return True
    End Function

    Public Function Length() As Double
        Return Math.Sqrt(Math.Pow(A.X - B.X, 2) + Math.Pow(A.Y - B.Y, 2))
    End Function

    ''' <summary>
    ''' Returns the direction from A to B in radians, counter-clockwise from the positive X axis, in
    ''' the range 0 up to 2π. For example, DeltaX 0 and DeltaY -1 gives -π/2, which becomes 3π/2.
    ''' </summary>
    Public Function Bearing() As Double
        Dim angle As Double = Math.Atan2(Me.DeltaY, Me.DeltaX)

        ' convert to 0 to 2PI
        If angle < 0 Then
            angle += 2 * Math.PI
        End If

        Return angle
    End Function

    Public Function HasZ() As Boolean
        Return A.HasZ() And B.HasZ()
    End Function

    Public Function HasM() As Boolean
        Return A.HasM() And B.HasM()
    End Function

    ''' <summary>
    ''' Values of t outside 0..1 extrapolate beyond the ends. For example, t = 0.25 on (0,0)-(8,4)
    ''' gives (2,1).
    ''' </summary>
    Public Function PointAtFraction(ByVal t As Double) As Point

        Dim px As Double
        Dim py As Double
        Dim pz As Double = Double.NaN
        Dim pm As Double = Double.NaN

        px = Me.A.X + t * Me.DeltaX
        py = Me.A.Y + t * Me.DeltaY

        If HasZ() Then
            pz = Me.A.Z + t * Me.DeltaZ
        End If

        If HasM() Then
            pm = Me.A.M + t * Me.DeltaM
        End If

        Return New Point(px, py, pz, pm)
    End Function

    Public Function PtAtFraction(ByVal t As Double) As PointM
        Dim point As PointM

        point.X = Me.A.X + t * Me.DeltaX
        point.Y = Me.A.Y + t * Me.DeltaY
        point.Z = Double.NaN
        point.M = Double.NaN

        If HasZ() Then
            point.Z = Me.A.Z + t * Me.DeltaZ
        End If

        If HasM() Then
            point.M = Me.A.M + t * Me.DeltaM
        End If

        Return point
    End Function

    ' Determine Z at a point on the segment
    Public Function Z(ByVal point As Point, ByVal constrainToStartEndValues As Boolean) As Double
        ' With constrainToStartEndValues set, t is clamped so the result stays between A.Z and
        ' B.Z; otherwise it extrapolates. For example, t = 0.5 with Z values 10 and 20 gives 15.
        Dim t As Double = Me.FractionAlong(point)

        If constrainToStartEndValues Then
            t = utilMath.GetInRange(t, 0.0, 1.0)
        End If

        Return Me.A.Z * (1.0 - t) + Me.B.Z * t
    End Function

    ' Determine Y at a point on the segment
    Public Function InterpolatedY(ByVal x As Double) As Double
        Dim dX As Double = Me.B.X - Me.A.X
        If dX <> 0 Then
            ' t1 is the weight given to A. For A (0,0), B (10,5) and x = 4, t1 = 0.6 and t2 = 0.4,
            ' which gives Y = 2. A vertical segment returns NaN.
            Dim t1 As Double = (Me.B.X - x) / dX
            Dim t2 As Double = 1.0 - t1
            Return Me.A.Y * t1 + Me.B.Y * t2
        End If

        Return Double.NaN
    End Function

    ' Determine X at a point on the segment
    Public Function InterpolatedX(ByVal y As Double) As Double
        ' Mirrors InterpolatedY with the axes swapped, so a horizontal segment returns NaN.
        Dim dY As Double = Me.B.Y - Me.A.Y
        If dY <> 0 Then
            Dim t1 As Double = (Me.B.Y - y) / dY
            Dim t2 As Double = 1.0 - t1
            Return Me.A.X * t1 + Me.B.X * t2
        End If

        Return Double.NaN
    End Function

    Public Function FractionAlong(ByVal point As Point) As Double
        Dim Hx As Double = point.X - Me.A.X
        Dim Hy As Double = point.Y - Me.A.Y
        Dim denom As Double = Me.Length
        ' Divides the dot product of AB and A-to-point by the squared length. The result is not
        ' clamped, so points beyond the ends give values below 0 or above 1.
        Return (Me.DeltaX * Hx + Me.DeltaY * Hy) / Math.Pow(denom, 2)
    End Function

    Public Overloads Function DistanceToPoint(ByVal point As Point) As Double
        Return DistanceToPoint(point.X, point.Y)
    End Function

    ''' <summary>
    ''' Here t is a projected length in map units rather than a fraction, so it is compared with
    ''' len. Before A or past B, the distance is measured to the nearer end point. Otherwise,
    ''' Pythagoras on the distance to A and the projected length gives the perpendicular distance.
    ''' </summary>
    Public Overloads Function DistanceToPoint(ByVal px As Double, ByVal py As Double) As Double
        Dim len As Double = Me.Length
        If len = 0.0 Then
            Return Me.A.DistanceTo(px, py)
        End If

        Dim Hx As Double = px - Me.A.X
        Dim Hy As Double = py - Me.A.Y

        Dim t As Double = (Me.DeltaX * Hx + Me.DeltaY * Hy) / len

        If t < 0.0 Then
            Return Me.A.DistanceTo(px, py)
        End If

        If t > len Then
            Return Me.B.DistanceTo(px, py)
        End If

        Dim d1 As Double = Me.A.DistanceTo(px, py)
        Dim d As Double = Math.Pow(d1, 2) - Math.Pow(t, 2)
        ' Rounding can make d slightly negative for points on the line, so any value that is not
        ' positive is treated as zero distance.
        If d > 0 Then
            Return Math.Sqrt(d)
        Else
            Return 0  ' must be on the centerline
        End If
    End Function

    ''' <summary>
    ''' Sets t to the fraction of the returned point along the segment, clamped to 0..1. A
    ''' zero-length segment returns A with t = 0.
    ''' </summary>
    Public Function NearestPoint(ByVal point As Point, Optional ByRef t As Double = 0.0) As Point
        Dim denom As Double = Me.Length
        If denom = 0.0 Then
            t = 0.0
            Return Me.A.Point
        End If

        Dim Hx As Double = point.X - Me.A.X
        Dim Hy As Double = point.Y - Me.A.Y

        Dim t1 As Double = (Me.DeltaX * Hx + Me.DeltaY * Hy) / denom

        If t1 < 0.0 Then
            t = 0.0
            Return Me.A.Point
        End If

        If t1 > denom Then
            t = 1.0
            Return Me.B.Point
        End If

        t = (t1 / Me.Length)
        Return PointAtFraction(t)
    End Function

    Public Overloads Function Intersects(ByVal seg2 As Segment) As Boolean
        Dim x, y, t1, t2 As Double
        Return Intersects(seg2, x, y, t1, t2)
    End Function

    ''' <summary>
    ''' After a bounding-box rejection, Cramer's rule solves A + t1·AB = seg2.A + t2·(seg2.B −
    ''' seg2.A). A hit needs both fractions to lie in 0..1, with the end points included. Parallel
    ''' or collinear segments have a zero determinant and never report a hit. On False, t1 and t2
    ''' may still hold values from the partial calculation.
    ''' </summary>
    Public Overloads Function Intersects(ByVal seg2 As Segment, ByRef x As Double, ByRef y As Double, ByRef t1 As Double, ByRef t2 As Double) As Boolean
        If MBROverlaps(seg2) Then

            Dim A1 As Double = Me.DeltaX ' B.X - A.X
            Dim B1 As Double = Me.DeltaY ' B.Y - A.Y

            Dim A2 As Double = seg2.DeltaX ' R.B.X - R.A.X
            Dim B2 As Double = seg2.DeltaY ' R.B.Y - R.A.Y

            Dim dDet As Double = B2 * A1 - A2 * B1

            If dDet <> 0 Then
                Dim c1 As Double = Me.A.Y - seg2.A.Y
                Dim c2 As Double = Me.A.X - seg2.A.X

                t1 = (A2 * c1 - B2 * c2) / dDet
                If 0 <= t1 And t1 <= 1 Then ' inside segment #1?
                    t2 = (A1 * c1 - B1 * c2) / dDet
                    If 0 <= t2 And t2 <= 1 Then ' inside segment #2?
                        x = Me.A.X + (t1 * A1)
                        y = Me.A.Y + (t1 * B1)
                        Return True
                    End If
                End If
            End If

            Return False
        End If

        Return False
    End Function

    ' Can handle points or extents
    Public Overloads Function SpatialSelect(ByVal point As Point, ByVal nearDistance As Double) As Boolean
        If DistanceToPoint(point) < nearDistance Then
            Return True
        End If

        Return False
    End Function

    Public Overloads Function SpatialSelect(ByVal extent As Extent) As Boolean
        If MBROverlaps(extent) Then
            ' The copy is clipped so this segment stays unchanged; only the yes/no result is used.
            Dim seg As Segment = Me
            Return seg.ClipToExtent(extent)
        End If

        Return False
    End Function

    ' If the end points are outside the extent, trim them to the extent and return true
    ' If both end points are outside the extent, check for an intersection and return it
    ' If no part of the line is within the extent, return false
    Public Overloads Function ClipToExtent(ByVal extent As Extent) As Boolean
        ' Uses Liang–Barsky clipping: t0 and t1 bound the part of the segment that is visible, and
        ' each of the four extent edges either narrows those bounds or rejects the segment.
        Dim t0 As Double = 0.0
        Dim t1 As Double = 1.0
        Dim dx As Double = Me.DeltaX
        Dim p As Double
        Dim q As Double

        ' Example: with MinX 0 and A.X -5 on a segment with dx 10, p = -10 and q = -5, so r = 0.5
        ' and t0 becomes 0.5.
        p = -dx
        q = Me.A.X - extent.MinX
        If Not Clip_Parametric(p, q, t0, t1) Then Return False

        p = dx
        q = extent.MaxX - Me.A.X
        If Not Clip_Parametric(p, q, t0, t1) Then Return False

        Dim dy As Double = Me.DeltaY

        p = -dy
        q = Me.A.Y - extent.MinY
        If Not Clip_Parametric(p, q, t0, t1) Then Return False

        p = dy
        q = extent.MaxY - Me.A.Y
        If Not Clip_Parametric(p, q, t0, t1) Then Return False

        ' B is moved before A because both new positions are computed from the original A. Only X
        ' and Y move; Z and M are left as they were.
        If t1 < 1.0 Then
            Me.B.X = Me.A.X + (t1 * dx)
            Me.B.Y = Me.A.Y + (t1 * dy)
        End If

        If t0 > 0.0 Then
            Me.A.X = Me.A.X + (t0 * dx)
            Me.A.Y = Me.A.Y + (t0 * dy)
        End If

        Return True
    End Function

    ''' <summary>
    ''' When p &lt; 0 the line enters across this edge, so r can raise t0. When p &gt; 0 it leaves,
    ''' so r can lower t1. If the bounds cross, nothing of the segment is inside. When p = 0 the
    ''' line runs parallel to the edge and is rejected only when q &lt; 0.
    ''' </summary>
    Private Function Clip_Parametric(ByVal p As Double, ByVal q As Double, ByRef t0 As Double, ByRef t1 As Double) As Boolean
        Dim r As Double

        If p < 0.0 Then
            r = q / p
            If r > t1 Then Return False
            If r > t0 Then t0 = r
        ElseIf p > 0.0 Then
            r = q / p
            If r < t0 Then Return False
            If r < t1 Then t1 = r
        ElseIf q < 0.0 Then
            Return False
        End If

        Return True
    End Function

    ' ToString method for watch window debugging
    Public Overrides Function ToString() As String
        Return "Segment"
    End Function
End Structure
