''' <summary>
''' Describes a plane that can produce Z values (terrain heights) and M values (depths for RAS).
''' </summary>
Public Structure PlaneM

    ''' <summary>
    ''' Coefficients for pl
    ''' </summary>
    Public A As Double
    ''' <summary>
    ''' Z satisfies A x + B y + C z + D = 0, and M satisfies E x + F y + G m + H = 0.
    ''' </summary>
    Public B As Double
    Public C As Double
    Public D As Double
    Public E As Double
    Public F As Double
    Public G As Double
    Public H As Double


    ''' <summary>
    ''' Define the plane by a counter-clockwise sequence of points.
    ''' </summary>
    Public Sub SetCoeffientsPtPtPt(pt0 As PointM, pt1 As PointM, pt2 As PointM)
        Dim delta01 = pt0.Delta(pt1)
        Dim delta02 = pt0.Delta(pt2)
        SetCoeffientsPtDeltaDelta(pt0, delta01, delta02)
    End Sub

    ''' <summary>
    ''' Define the plane by a point and the vector between it and two other points.
    ''' </summary>
    Public Sub SetCoeffientsPtDeltaDelta(pt0 As PointM, delta01 As PointM, delta02 As PointM)
        'Z values
        A = delta01.Y * delta02.Z - delta01.Z * delta02.Y
        B = delta01.Z * delta02.X - delta01.X * delta02.Z
        C = delta01.X * delta02.Y - delta01.Y * delta02.X
        ' A, B, C form the cross product delta01 × delta02, which is the plane normal. D makes pt0
        ' lie on the plane.
        D = -A * pt0.X - B * pt0.Y - C * pt0.Z

        'M values
        If Not Double.IsNaN(pt0.M) Then
            ' E to H are only set when pt0.M is a number. Otherwise they keep their previous
            ' values.
            E = delta01.Y * delta02.M - delta01.M * delta02.Y
            F = delta01.M * delta02.X - delta01.X * delta02.M
            ' G equals C because the M plane uses the same XY cross product as the Z plane.
            G = C
            H = -E * pt0.X - F * pt0.Y - G * pt0.M
        End If
    End Sub

    Public Sub SetForFlatBottom(z As Double, m As Double)
        A = 0.0
        B = 0.0
        ' C = -1 makes Z return D and M return H everywhere, which gives a flat surface.
        C = -1.0
        D = z
        E = 0.0
        F = 0.0
        G = -1.0
        H = m
    End Sub

    ''' <summary>
    ''' Compute a Z value for the specified X and Y.
    ''' </summary>
    Public Function Z(X As Double, y As Double) As Double
        ' A plane with C = 0 (for example, from collinear points) yields 0 instead of dividing.
        If C = 0.0 Then Return 0.0
        Return (-D - A * X - B * y) / C
    End Function

    ''' <summary>
    ''' Compute an M value for the specified X and Y.
    ''' </summary>
    Public Function M(X As Double, y As Double) As Double
        If G = 0.0 Then Return 0.0
        Return (-H - E * X - F * y) / G
    End Function

    ''' <summary>
    ''' Returns the derivative of Z with respect to X (dZ/dX) of this PlaneM.
    ''' </summary>
    ''' <returns></returns>
    Public Function dZ_dX() As Double
        Return -A / C
    End Function

    ''' <summary>
    ''' Returns the derivative of M with respect to X (dM/dX) of this PlaneM.
    ''' </summary>
    ''' <returns></returns>
    Public Function dM_dX() As Double
        Return -E / G
    End Function

    ''' <summary>
    ''' Exact comparison of all eight coefficients, with no tolerance.
    ''' </summary>
    Public Function Equal(plane As PlaneM) As Boolean
        If A <> plane.A OrElse
           B <> plane.B OrElse
           C <> plane.C OrElse
           D <> plane.D Then
            Return False
        ElseIf E <> plane.E OrElse
               F <> plane.F OrElse
               G <> plane.G OrElse
               H <> plane.H Then
            Return False
        End If
        Return True
    End Function

End Structure
