''' <summary>
''' Computes linear interpolation weights for a point relative to a segment's two ends, based on
''' distances.
''' </summary>
Public Structure LinearShape
    Public pt0 As PointM
    Public pt1 As PointM

    Public Sub New(ByVal apt0 As PointM, ByVal apt1 As PointM)
        pt0 = apt0
        pt1 = apt1
    End Sub

    Public Sub Assign(ByVal apt0 As PointM, ByVal apt1 As PointM)
        pt0 = apt0
        pt1 = apt1
    End Sub

    Public Sub InterpolationWeights(ByVal p As PointM, ByRef lambda0 As Double, ByRef lambda1 As Double)
        Dim d0 As Double = pt0.DistanceTo(p)
        Dim d1 As Double = pt1.DistanceTo(p)
        ' The sum of the distances from p to each end.
        Dim dSum As Double = d0 + d1
        ' The sum is zero only when p coincides with both ends, so the weight is split evenly
        ' instead of dividing by zero.
        If (dSum = 0) Then
            lambda0 = 0.5
            lambda1 = 0.5
            Return
        End If
        ' Each end's weight is the other end's distance over the sum, so the nearer end weighs
        ' more. For d0 = 1 and d1 = 3, the weights are 0.75 and 0.25.
        lambda0 = d1 / dSum
        lambda1 = 1 - lambda0
    End Sub
End Structure
