''' <summary>
''' Represents a triangle by three PointM vertices and uses barycentric weights to test whether an
''' XY location lies inside it and to interpolate vertex Z and M values there. InterpolationWeights
''' derives the three weights from the vertices' X and Y only. Contains accepts the location when
''' every weight lies within tolerance of the range 0 to 1. The Compute methods call Contains and,
''' only when it succeeds, blend the vertex Z and/or M values with those weights. Assign replaces
''' the vertices but keeps the tolerance.
''' </summary>
Public Structure TriangleShape

    Public pt0 As PointM
    Public pt1 As PointM
    Public pt2 As PointM

    ''' <summary>
    ''' Slack applied to each weight so points on an edge, or past it by rounding error, still count
    ''' as inside; the constructor defaults it to 0.000001, while a structure created without the
    ''' constructor has 0.
    ''' </summary>
    Public tolerance As Double

    Public Sub New(apt0 As PointM, apt1 As PointM, apt2 As PointM, Optional tol As Double = 0.000001)
        pt0 = apt0
        pt1 = apt1
        pt2 = apt2
        tolerance = tol
    End Sub

    Public Sub Assign(apt0 As PointM, apt1 As PointM, apt2 As PointM)
        pt0 = apt0
        pt1 = apt1
        pt2 = apt2
    End Sub
    Public Function Contains(pt As PointM, Optional ByRef lambda0 As Double = 0, Optional ByRef lambda1 As Double = 0, Optional ByRef lambda2 As Double = 0) As Boolean
        Return Contains(pt.X, pt.Y, lambda0, lambda1, lambda2)
    End Function

    Public Function Contains(ptx As Double, pty As Double, Optional ByRef lambda0 As Double = 0, Optional ByRef lambda1 As Double = 0, Optional ByRef lambda2 As Double = 0) As Boolean
        InterpolationWeights(ptx, pty, lambda0, lambda1, lambda2)
        ' A weight of exactly 0 puts the point on the edge opposite that vertex, and a weight of 1
        ' puts it on the vertex.
        Return lambda0 >= -tolerance AndAlso lambda1 >= -tolerance AndAlso lambda2 >= -tolerance _
            AndAlso lambda0 <= (1 + tolerance) AndAlso lambda1 <= (1 + tolerance) AndAlso lambda2 <= (1 + tolerance)
    End Function

    Public Sub InterpolationWeights(px As Double, py As Double, ByRef lambda0 As Double, ByRef lambda1 As Double, ByRef lambda2 As Double)
        Dim dy12 As Double = pt1.Y - pt2.Y
        Dim dx02 As Double = pt0.X - pt2.X
        Dim dx21 As Double = pt2.X - pt1.X
        Dim dy02 As Double = pt0.Y - pt2.Y
        ' detT is twice the signed triangle area; for collinear vertices it is zero, so the
        ' weights become infinite or NaN, both of which fail every bound in Contains.
        Dim detT As Double = dy12 * dx02 + dx21 * dy02

        Dim deltaX As Double = (px - pt2.X)
        Dim deltaY As Double = (py - pt2.Y)
        lambda0 = (dy12 * deltaX + dx21 * deltaY) / detT
        lambda1 = (dx02 * deltaY - dy02 * deltaX) / detT

        ' The three weights always sum to 1, so the third is taken from the other two. Example:
        ' vertices (0,0), (1,0), (0,1) and point (0.25,0.25) give detT = 1, lambda0 = 0.5, lambda1
        ' = 0.25, lambda2 = 0.25.
        lambda2 = 1 - lambda0 - lambda1
    End Sub


    Public Function ComputeZ(pt As PointM, ByRef z As Double) As Boolean
        Return ComputeZ(pt.X, pt.Y, z)
    End Function
    Public Function ComputeZ(ptx As Double, pty As Double, ByRef Z As Double) As Boolean
        Dim lambda0 As Double
        Dim lambda1 As Double
        Dim lambda2 As Double
        If Contains(ptx, pty, lambda0, lambda1, lambda2) Then
            ' At a vertex its weight is 1 and the others 0, so the vertex's own Z comes back; on a
            ' False return Z is left untouched.
            Z = pt0.Z * lambda0 + pt1.Z * lambda1 + pt2.Z * lambda2
            Return True
        End If
        Return False
    End Function
    Public Function ComputeM(pt As PointM, ByRef m As Double) As Boolean
        Return ComputeM(pt.X, pt.Y, m)
    End Function
    Public Function ComputeM(ptx As Double, pty As Double, ByRef M As Double) As Boolean
        Dim lambda0 As Double
        Dim lambda1 As Double
        Dim lambda2 As Double
        If Contains(ptx, pty, lambda0, lambda1, lambda2) Then
            M = pt0.M * lambda0 + pt1.M * lambda1 + pt2.M * lambda2
            Return True
        End If
        Return False
    End Function

    Public Function ComputeZM(pt As PointM, ByRef z As Double, ByRef m As Double) As Boolean
        Return ComputeZM(pt.X, pt.Y, z, m)
    End Function
    Public Function ComputeZM(ptx As Double, pty As Double, ByRef Z As Double, ByRef M As Double) As Boolean
        Dim lambda0 As Double
        Dim lambda1 As Double
        Dim lambda2 As Double
        ' The weights are computed once and reused for both Z and M.
        If Contains(ptx, pty, lambda0, lambda1, lambda2) Then
            Z = pt0.Z * lambda0 + pt1.Z * lambda1 + pt2.Z * lambda2
            M = pt0.M * lambda0 + pt1.M * lambda1 + pt2.M * lambda2
            Return True
        End If
        Return False
    End Function


End Structure
