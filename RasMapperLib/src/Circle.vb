''' <summary>
''' Holds a circle as centre x, y and radius r. The circle can be set directly, or computed as the
''' circle passing through three points. It can also test whether a point lies within it.
''' </summary>
Public Structure circle
    Public x As Double
    Public y As Double
    Public r As Double   ' radius

    Public Sub Assign(ByVal ax As Double, ByVal ay As Double, ByVal ar As Double)
        x = ax
        y = ay
        r = ar
    End Sub

    Public Sub Compute(ByVal A As PointM, ByVal B As PointM, ByVal C As PointM)
        Dim temp, bx, by, cx, cy, d As Double

        bx = B.X - A.X
        by = B.Y - A.Y
        temp = bx * bx + by * by

        cx = C.X - A.X
        cy = C.Y - A.Y
        d = cx * cx + cy * cy

        ' This is twice the cross product of AB and AC. Collinear points make it zero, and x, y
        ' and r then come out infinite or NaN.
        Dim denominator As Double = 2.0 * (bx * cy - by * cx)

        Me.x = A.X + ((cy * temp) - (by * d)) / denominator
        Me.y = A.Y + ((bx * d) - (cx * temp)) / denominator

        Me.r = A.DistanceTo(Me.x, Me.y)

    End Sub

    Public Function ContainsPoint(ByVal pt As PointM) As Boolean
        Return PointInside(pt.X, pt.Y)
    End Function

    ' Determines whether the specified point is inside the circle
    Public Function PointInside(ByVal px As Double, ByVal py As Double) As Boolean
        ' shortcut to exclude points outside a square containing the circle
        If px < x - r Then Return False
        ' The box checks reject far points cheaply before the square root is taken.
        If px > x + r Then Return False
        If py < y - r Then Return False
        If py > y + r Then Return False

        Dim dist As Double = Math.Pow(Math.Pow((px - x), 2) + Math.Pow((py - y), 2), 0.5)

        ' A point exactly on the circle counts as inside.
        Return dist <= r
    End Function

End Structure
