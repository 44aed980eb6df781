' Maps computational coordinates in the square from -1 to 1 onto a quadrilateral by bilinear
' weighting of its four corners, with pt0 at (-1,-1), pt1 at (1,-1), pt2 at (1,1) and pt3 at
' (-1,1). ComputationCoordinates inverts the map with Newton steps built from WeightedValue and
' Jacobian. InterpolationWeights then turns the inverted coordinates into per-corner weights.
Option Strict On
Public Structure QuadrilateralShape
    Public pt0 As PointM
    Public pt1 As PointM
    Public pt2 As PointM
    Public pt3 As PointM

    Public Sub New(ByVal apt0 As PointM, ByVal apt1 As PointM, ByVal apt2 As PointM, ByVal apt3 As PointM)
        pt0 = apt0
        pt1 = apt1
        pt2 = apt2
        pt3 = apt3
    End Sub

    Public Sub Assign(ByVal apt0 As PointM, ByVal apt1 As PointM, ByVal apt2 As PointM, ByVal apt3 As PointM)
        pt0 = apt0
        pt1 = apt1
        pt2 = apt2
        pt3 = apt3
    End Sub

    Public Sub InterpolationWeights(ByVal p As PointM, ByRef lambda0 As Double, ByRef lambda1 As Double, ByRef lambda2 As Double, ByRef lambda3 As Double)
        Dim cx As Double
        Dim cy As Double
        ' Weights come from the inverted coordinates, so they are only as accurate as the Newton
        ' result.
        ComputationCoordinates(p, cx, cy)
        ' Passing a unit value for one corner isolates that corner's bilinear weight.
        lambda0 = WeightedValue(cx, cy, 1, 0, 0, 0)
        lambda1 = WeightedValue(cx, cy, 0, 1, 0, 0)
        lambda2 = WeightedValue(cx, cy, 0, 0, 1, 0)
        ' The four weights always sum to 4 times 0.25, which is 1, so the last follows by
        ' subtraction.
        lambda3 = 1 - lambda0 - lambda1 - lambda2
    End Sub

    Public Sub ComputationCoordinates(ByVal p As PointM, ByRef cx As Double, ByRef cy As Double)
        Dim eps As Double = 0.000001
        ' Newton starts at the centre; the loop runs at least once and at most 1001 times,
        ' stopping early once both steps fall below eps.
        cx = 0
        cy = 0
        Dim dcx As Double
        Dim dcy As Double
        Dim iter As Integer = 0
        Do
            Dim x As Double = WeightedValue(cx, cy, pt0.X, pt1.X, pt2.X, pt3.X)
            Dim y As Double = WeightedValue(cx, cy, pt0.Y, pt1.Y, pt2.Y, pt3.Y)
            Dim JXsee As Double
            Dim JYsee As Double
            Dim JXeta As Double
            Dim JYeta As Double
            Jacobian(cx, cy, JXsee, JYsee, JXeta, JYeta)
            ' The residual, p minus the currently mapped point, and the Jacobian entries go to
            ' Solve2x2, and the result is the coordinate step.
            Utility.Math.Solve2x2(JXsee, JXeta, JYsee, JYeta, p.X - x, p.Y - y, dcx, dcy)
            cx += dcx
            cy += dcy
            iter += 1
        Loop While iter <= 1000 AndAlso (Not (Math.Abs(dcx) < eps) OrElse Not (Math.Abs(dcy) < eps))
    End Sub

    Public Function GlobalCoordinates(ByVal cx As Double, ByVal cy As Double) As PointM
        Dim pt As PointM
        pt.X = WeightedValue(cx, cy, pt0.X, pt1.X, pt2.X, pt3.X)
        pt.Y = WeightedValue(cx, cy, pt0.Y, pt1.Y, pt2.Y, pt3.Y)
        Return pt
    End Function

    Public Function WeightedValue(ByVal cx As Double, ByVal cy As Double, ByVal v0 As Double, ByVal v1 As Double, ByVal v2 As Double, ByVal v3 As Double) As Double
        ' Example: for the unit square with corners (0,0), (1,0), (1,1), (0,1), cx = cy = 0 gives
        ' x = 0.25*(0+1+1+0) = 0.5.
        Dim cxcy = cx * cy
        Dim w0 = 1 - cx - cy + cxcy
        Dim w1 = 1 + cx - cy - cxcy
        Dim w2 = 1 + cx + cy + cxcy
        Dim w3 = 1 - cx + cy - cxcy
        Return 0.25 * (w0 * v0 + w1 * v1 + w2 * v2 + w3 * v3)
    End Function

    Public Sub Jacobian(ByVal cx As Double, ByVal cy As Double, ByRef JXsee As Double, ByRef JYsee As Double, ByRef JXeta As Double, ByRef JYeta As Double)
        ' aa through dd are the partial derivatives of the corner weights from WeightedValue.
        Dim aa = ((1.0 - cy) * 0.25)
        Dim bb = ((1.0 + cy) * 0.25)
        Dim cc = ((1.0 - cx) * 0.25)
        Dim dd = ((1.0 + cx) * 0.25)
        JXsee = ((aa * (-pt0.X + pt1.X)) + (bb * (pt2.X - pt3.X)))
        JYsee = ((aa * (-pt0.Y + pt1.Y)) + (bb * (pt2.Y - pt3.Y)))
        JXeta = ((cc * (-pt0.X + pt3.X)) + (dd * (-pt1.X + pt2.X)))
        JYeta = ((cc * (-pt0.Y + pt3.Y)) + (dd * (-pt1.Y + pt2.Y)))
    End Sub

    Public Overrides Function ToString() As String
        Return "p0:" & pt0.ToString & " p1:" & pt1.ToString & " p2:" & pt2.ToString & " p3:" & pt3.ToString
    End Function

End Structure
