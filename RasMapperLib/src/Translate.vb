''' <summary>
''' Shifts a PointM in place by a constant offset on each axis. The two- and three-argument
''' constructors set the unused deltas to NaN, and TransformPointM reads a NaN delta as "leave this
''' axis unchanged".
''' </summary>
Public Class Translate
    Inherits Transform

    Private _dx As Double 'delta x translation -- constant added to x
    Private _dy As Double 'delta y translation -- constant added to y
    Private _dz As Double 'delta z translation -- constant added to z
    Private _dm As Double 'delta m translation -- constant added to m

    Sub New(ByVal dx As Double, ByVal dy As Double)
        _dx = dx
        _dy = dy
        _dz = Double.NaN
        _dm = Double.NaN
    End Sub

    Sub New(ByVal dx As Double, ByVal dy As Double, ByVal dz As Double)
        _dx = dx
        _dy = dy
        _dz = dz
        _dm = Double.NaN
    End Sub

    Sub New(ByVal dx As Double, ByVal dy As Double, ByVal dz As Double, ByVal dm As Double)
        _dx = dx
        _dy = dy
        _dz = dz
        _dm = dm
    End Sub

    Public ReadOnly Property DeltaX() As Double
        Get
            Return _dx
        End Get
    End Property

    Public ReadOnly Property DeltaY() As Double
        Get
            Return _dy
        End Get
    End Property

    Public ReadOnly Property DeltaZ() As Double
        Get
            Return _dz
        End Get
    End Property

    Public ReadOnly Property DeltaM() As Double
        Get
            Return _dm
        End Get
    End Property

    Public Overrides Sub TransformPointM(ByRef PointM As PointM)
        ' An axis changes only when both its delta and the point's coordinate are numbers, so a 2D
        ' translation never touches Z or M, and a NaN coordinate stays NaN.
        If Not Double.IsNaN(_dx) Then
            If Not Double.IsNaN(PointM.X) Then
                PointM.X += _dx
            End If
        End If
        If Not Double.IsNaN(_dy) Then
            If Not Double.IsNaN(PointM.Y) Then
                PointM.Y += _dy
            End If
        End If
        If Not Double.IsNaN(_dz) Then
            If Not Double.IsNaN(PointM.Z) Then
                PointM.Z += _dz
            End If
        End If
        If Not Double.IsNaN(_dm) Then
            If Not Double.IsNaN(PointM.M) Then
                PointM.M += _dm
            End If
        End If
    End Sub

    Public Overrides Function InverseTransform() As Transform
        ' Negating NaN gives NaN, so any axis this transform skips is also skipped by its inverse.
        ' For example, Translate(5, -2) inverts to (-5, 2), with Z and M untouched.
        Return New Translate(-_dx, -_dy, -_dz, -_dm)
    End Function
End Class
