Public Structure CircleM
    Dim X As Double
    Dim Y As Double
    Dim R As Double

    Public Sub Assign(ax As Double, ay As Double, ar As Double)
        X = ax
        Y = ay
        R = ar
    End Sub
    ''' <summary>
    ''' Compute this circle being 3 points
    ''' </summary>
    ''' <param name="A"></param>
    ''' <param name="B"></param>
    ''' <param name="C"></param>
    ''' <remarks></remarks>
    Public Sub Compute(ByVal A As PointM, ByVal B As PointM, ByVal C As PointM)
        ' The centre must be found first because the radius is measured from it.
        ComputeCenter(A, B, C, X, Y)
        R = A.DistanceTo(X, Y)
    End Sub

    ''' <summary>
    ''' Compute the center of a circance defined by 3 points
    ''' </summary>
    ''' <param name="A"></param>
    ''' <param name="B"></param>
    ''' <param name="C"></param>
    ''' <param name="X1"></param>
    ''' <param name="Y1"></param>
    ''' <remarks></remarks>
    Public Shared Sub ComputeCenter(ByVal A As PointM, ByVal B As PointM, ByVal C As PointM, ByRef X1 As Double, ByRef Y1 As Double)
        Dim ax As Double = B.X - A.X
        Dim ay As Double = B.Y - A.Y
        Dim acclam As Double = ax * ax + ay * ay
        Dim bx As Double = C.X - A.X
        Dim by As Double = C.Y - A.Y
        Dim bbclam As Double = bx * bx + by * by
        ' Twice the signed area of triangle ABC; it is zero for colinear or repeated points, where
        ' no circle exists.
        Dim area2 As Double = 2 * (ax * by - ay * bx)
        ' Throws before X1 and Y1 are written, so the caller's values stay unchanged.
        If (area2 = 0) Then Throw New System.Exception("Colinear points")
        ' Circumcentre with A moved to the origin, e.g. A(0,0), B(2,0), C(0,2): area2 8, centre
        ' (1,1), radius sqrt 2.
        X1 = A.X + (by * acclam - ay * bbclam) / area2
        Y1 = A.Y + (ax * bbclam - bx * acclam) / area2
    End Sub

    Public Function ContainsPoint(ByVal point As PointM) As Boolean
        Return point.CloseTo(X, Y, R)
    End Function
End Structure

    ''' <summary>
    ''' Defines a circle using decimals for large values.
    ''' </summary>
    Public Structure BigCircleM
        Dim X As Decimal
        Dim Y As Decimal
        Dim R As Decimal

        Public Sub Assign(ax As Decimal, ay As Decimal, ar As Decimal)
            X = ax
            Y = ay
            R = ar
        End Sub

        ''' <summary>
        ''' Compute this circle being 3 points
        ''' </summary>
        ''' <param name="A"></param>
        ''' <param name="B"></param>
        ''' <param name="C"></param>
        ''' <remarks></remarks>
        Public Sub Compute(ByVal A As BigPointM, ByVal B As BigPointM, ByVal C As BigPointM)
            ComputeCenterExact(A, B, C, X, Y)
            R = A.DistanceTo(X, Y)
        End Sub

        ''' <summary>
        ''' Compute the center of a circance defined by 3 points
        ''' </summary>
        ''' <param name="A"></param>
        ''' <param name="B"></param>
        ''' <param name="C"></param>
        ''' <param name="X1"></param>
        ''' <param name="Y1"></param>
        ''' <remarks></remarks>
        Public Shared Sub ComputeCenter(ByVal A As BigPointM, ByVal B As BigPointM, ByVal C As BigPointM, ByRef X1 As Double, ByRef Y1 As Double)
            Dim cx As Decimal
            Dim cy As Decimal
            ComputeCenterExact(A, B, C, cx, cy)
            X1 = cx
            Y1 = cy
        End Sub

        Private Shared Sub ComputeCenterExact(ByVal A As BigPointM, ByVal B As BigPointM, ByVal C As BigPointM, ByRef X1 As Decimal, ByRef Y1 As Decimal)
            ' Decimal keeps 28 to 29 significant digits, but squaring large coordinates can throw
            ' OverflowException.
            Dim ax As Decimal = B.X - A.X
            Dim ay As Decimal = B.Y - A.Y
            Dim acclam As Decimal = ax * ax + ay * ay
            Dim bx As Decimal = C.X - A.X
            Dim by As Decimal = C.Y - A.Y
            Dim bbclam As Decimal = bx * bx + by * by
            Dim area2 As Decimal = 2 * (ax * by - ay * bx)
            ' Checked before dividing, since Decimal division by zero throws.
            If (area2 = 0.0) Then Throw New System.Exception("Colinear points")
            X1 = A.X + (by * acclam - ay * bbclam) / area2
            Y1 = A.Y + (ax * bbclam - bx * acclam) / area2
        End Sub

        Public Function ContainsPoint(ByVal point As BigPointM) As Boolean
            Return point.CloseTo(X, Y, R)
        End Function
    End Structure
