''' <summary>
''' Fits a least-squares plane z = a·x + b·y + c to points given in world coordinates and reports c,
''' the plane's height at a chosen base point. Add shifts each point by the base point and folds it
''' into running sums, with or without a weight. No points are stored, and Clear restarts the fit
''' about the same base. SolveZ or SolveZWithWeights then solves the 3×3 normal equations by
''' Cramer's rule, falling back to a mean when too few points or collinear points leave the plane
''' undetermined.
''' </summary>
Public Class PlanarRegressionZ
  ''' <summary>
  ''' Coordinates are stored relative to this point, so the intercept solved for is the height here
  ''' and the sums stay small for large world coordinates.
  ''' </summary>
  Dim _baseX As Double
  Dim _baseY As Double

  Dim _sumX2 As Double = 0.0
  Dim _sumX As Double = 0.0
  Dim _sumY2 As Double = 0.0
  Dim _sumY As Double = 0.0
  Dim _sumZ2 As Double = 0.0
  Dim _sumZ As Double = 0.0
  Dim _sumXY As Double = 0.0
  Dim _sumYZ As Double = 0.0
  Dim _sumXZ As Double = 0.0
  ''' <summary>
  ''' Counts the points accumulated; weighted points with zero weight are not counted.
  ''' </summary>
  Dim _n As Integer = 0
  Dim _sumWeight As Double = 0.0
  ReadOnly Property SumWeights As Double
    Get
      Return _sumWeight
    End Get
  End Property

  Sub New(baseX As Double, baseY As Double)
    _baseX = baseX
    _baseY = baseY
  End Sub
  Sub New(basePt As Point2Double )
    _baseX = basePt.X
    _baseY = basePt.Y
  End Sub

  ''' <summary>
  ''' Resets every sum but keeps the base point.
  ''' </summary>
  Sub Clear()
    _sumX2 = 0.0
    _sumX = 0.0
    _sumY2 = 0.0
    _sumY = 0.0
    _sumZ2 = 0.0
    _sumZ = 0.0
    _sumXY = 0.0
    _sumYZ = 0.0
    _sumXZ = 0.0
    _sumWeight = 0.0
    _n = 0
  End Sub

  Sub Add(pt As Point2Double, z As Double)
    Add(pt.X, pt.Y, z)
  End Sub
  Sub Add(pt As Point2Double, z As Double, weight As Double)
    Add(pt.X, pt.Y, z, weight)
  End Sub
  Sub Add(wx As Double, wy As Double, z As Double)
    Dim x As Double = wx - _baseX
    Dim y As Double = wy - _baseY

    _sumX2 += x * x
    _sumX += x
    _sumY2 += y * y
    _sumY += y
    _sumZ2 += z * z
    _sumZ += z
    _sumXY += x * y
    _sumYZ += y * z
    _sumXZ += x * z
    _n += 1
  End Sub
  ''' <summary>
  ''' A zero weight skips the point entirely. Otherwise every sum is scaled by the weight, and
  ''' _sumWeight takes the place of _n in the weighted solve, which only this overload updates.
  ''' </summary>
  Sub Add(wx As Double, wy As Double, z As Double, weight As Double)
    '' Added a _sumWeight requirement for the Computational Point Nearest Neighbor Regression HEC-RAS.
    If weight <> 0 Then
      Dim x As Double = wx - _baseX
      Dim y As Double = wy - _baseY

      _sumX2 += x * x * weight
      _sumX += x * weight
      _sumY2 += y * y * weight
      _sumY += y * weight
      _sumZ2 += z * z * weight
      _sumZ += z * weight
      _sumXY += x * y * weight
      _sumYZ += y * z * weight
      _sumXZ += x * z * weight
      _n += 1
      _sumWeight += weight
    End If
  End Sub

  Function Count() As Integer
    Return _n
  End Function

  ''' <summary>
  ''' Determinant of the normal-equation matrix [[Σx²,Σxy,Σx],[Σxy,Σy²,Σy],[Σx,Σy,n]]; it is zero
  ''' when all points lie on one line.
  ''' </summary>
  Function Determinant() As Double
    Return _sumX2 * (_sumY2 * _n - _sumY * _sumY) - _sumXY * (_sumXY * _n - _sumY * _sumX) + _sumX * (_sumXY * _sumY - _sumY2 * _sumX)
  End Function
  Function DeterminantWithWeights() As Double
    Return _sumX2 * (_sumY2 * _sumWeight - _sumY * _sumY) - _sumXY * (_sumXY * _sumWeight - _sumY * _sumX) + _sumX * (_sumXY * _sumY - _sumY2 * _sumX)
  End Function

  ''' <summary>
  ''' Applies Cramer's rule for c, with the z sums replacing the last column. With base (0,0) and
  ''' points (1,0,3), (0,1,4), (0,0,2), det = 1, the numerator = 2, and the result is 2. With no
  ''' points, the zero-determinant branch divides 0 by 0 and gives NaN.
  ''' </summary>
  Function SolveZ() As Double
    If _n = 1 Then
      Return _sumZ
    ElseIf _n = 2 Then
      ' Two points cannot fix a plane, so their mean z is returned.
      Return _sumZ * 0.5
    Else
      Dim det As Double = Determinant()
      If det = 0 Then
        Return _sumZ / _n
      Else
        Return (_sumX2 * (_sumY2 * _sumZ - _sumYZ * _sumY) - _sumXY * (_sumXY * _sumZ - _sumYZ * _sumX) + _sumXZ * (_sumXY * _sumY - _sumY2 * _sumX)) / det
      End If
    End If
  End Function
  Function SolveZWithWeights() As Double
    If _n = 0 Then
      Return Double.NaN
    ElseIf _n = 1 Then
      Return _sumZ / _sumWeight
    ElseIf _n = 2 Then
      Return _sumZ / _sumWeight
    Else
      Dim det As Double = DeterminantWithWeights()
      ' Uses a tolerance instead of exact zero, so nearly collinear points also fall back to the
      ' weighted mean.
      If Math.Abs(det) < 0.00000001 Then
        Return _sumZ / _sumWeight
      Else
        Return (_sumX2 * (_sumY2 * _sumZ - _sumYZ * _sumY) - _sumXY * (_sumXY * _sumZ - _sumYZ * _sumX) + _sumXZ * (_sumXY * _sumY - _sumY2 * _sumX)) / det
      End If
    End If
  End Function

  ''' <summary>
  ''' Fits the three-point set exactly and the ten-point set by least squares, both about base
  ''' (5,5).
  ''' </summary>
  Shared Sub TestPlanarRegression()
    Dim P As New PlanarRegressionZ(5.0, 5.0)
    P.Add(6.008150222, 4.586558102, 4.195316606)
    P.Add(1.442180026, 8.467361133, 4.994225573)
    P.Add(0.050255198, 0.897003848, 0.861065723)
    Dim z As Double = P.SolveZ

    Dim P2 As New PlanarRegressionZ(5.0, 5.0)
    P2.Add(9.97938180403745, 7.05178554646226, 4.50333680431107)
    P2.Add(2.78871106847265, 3.30474755041277, 4.21891800860762)
    P2.Add(6.66318929956475, 5.11193116419044, 4.31045398141075)
    P2.Add(6.12428159481191, 4.66096402607044, 4.34559393291479)
    P2.Add(3.54357993830027, 5.56205347297975, 4.30408356021628)
    P2.Add(0.361998413834748, 0.223982752287641, 4.10257367275548)
    P2.Add(6.10669190590231, 2.97382772680076, 4.23044518783453)
    P2.Add(8.33214633615365, 6.59999136232042, 4.44001531968612)
    P2.Add(8.75212390811609, 9.06043677705433, 4.52034004014624)
    P2.Add(8.47159711000224, 3.43409260052968, 4.2864700646942)
    Dim z2 As Double = P2.SolveZ
  End Sub

End Class
