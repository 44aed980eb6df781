Imports System.Drawing
Imports System.Math
''' <summary>
''' Represents a two dimensional ellipse shape (not an oval). Which is just an ellipse that is a circle.
''' In this implementation ellipse can be rotated so that the Sections are confusing.
''' </summary>
Public Class Ellipse
    Inherits AffineFeature
    'Center stored in _center
    'Radius stored in _radiusX & _radiusY.  However, if this is a circle both radiusX and radiusY will be equal.  Easy way to tell if this is a circle.
    'Max and min x and y points in _maxX, _maxY, _minX, _minY.  These bound the rotated ellipse.  The mbrUnrotated is made from the center and radii.
    'mbrRotated is stored in _modificationBoundingBox
    'EllpiseSection is stored in _ellipseSection
    Private _radiusX As Double
    Private _radiusY As Double
    Private _maxX As Double
    Private _minX As Double
    Private _maxY As Double
    Private _minY As Double
    Private _ellipseSection As EllipseSection

    Public ReadOnly Property IsCircle As Boolean
        Get
            ' Exact equality. After ScaleFeature the radii may differ by rounding, and the shape
            ' then takes the slower ellipse paths.
            Return _radiusX = _radiusY
        End Get
    End Property

    Public ReadOnly Property RadiusX As Double
        Get
            Return _radiusX
        End Get
    End Property

    Public ReadOnly Property RadiusY As Double
        Get
            Return _radiusY
        End Get
    End Property

    Public ReadOnly Property Section As EllipseSection
        Get
            Return _ellipseSection
        End Get
    End Property

    Public Shared Function IsValid(ellip As Ellipse) As Boolean
        If ellip Is Nothing Then
            Return False
        End If
        ' Only NaN is rejected. Infinite values and negative or zero radii pass.
        If Double.IsNaN(ellip.Center.X) OrElse Double.IsNaN(ellip.Center.Y) OrElse Double.IsNaN(ellip.RadiusX) OrElse Double.IsNaN(ellip.RadiusY) Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Get a string to display as a short summary of this feature.
    ''' </summary>
    Public Overrides ReadOnly Property SummaryText As String
        Get
            Return "Center: " & Center.ToString & " RadiusX: " & RadiusX.ToString & " RadiusY: " & RadiusY.ToString
        End Get
    End Property

    Public Overrides ReadOnly Property MaxX As Double
        Get
            Return _maxX
        End Get
    End Property

    Public Overrides ReadOnly Property MinX As Double
        Get
            Return _minX
        End Get
    End Property

    Public Overrides ReadOnly Property MaxY As Double
        Get
            Return _maxY
        End Get
    End Property

    Public Overrides ReadOnly Property MinY As Double
        Get
            Return _minY
        End Get
    End Property

    Public Overrides ReadOnly Property HasZ As Boolean = False

    Public Overrides ReadOnly Property HasM As Boolean = False

    Public Overrides ReadOnly Property MaxZ As Double = Double.NaN

    Public Overrides ReadOnly Property MinZ As Double = Double.NaN

    Public Overrides ReadOnly Property MaxM As Double = Double.NaN

    Public Overrides ReadOnly Property MinM As Double = Double.NaN

    Public Overrides ReadOnly Property Count As Integer = 1

    Public Overrides ReadOnly Property MaxMinXYDefined As Boolean = True

    Public Overrides ReadOnly Property UsesPointSymbol As Boolean = False

    Public Overrides ReadOnly Property UsesPen As Boolean = True

    Public Overrides ReadOnly Property UsesBrush As Boolean = True

    Public Overrides ReadOnly Property UsesSurfaceFill As Boolean = False

    ''' <summary>
    ''' Constructs a circle with the specified <see cref="EllipseSection"/> at the point defined by <paramref name="x"/> and <paramref name="y"/>, and 
    ''' with the radius defined by <paramref name="rad"/>.
    ''' </summary>
    ''' <param name="x">The <c>x</c>-coordinate of the circle.</param>
    ''' <param name="y">The <c>y</c>-coordinate of the circle.</param>
    ''' <param name="rad">The radius of the circle.</param>
    ''' <param name="section">The <see cref="EllipseSection"/> of the circle.</param>
    Public Sub New(x As Double, y As Double, rad As Double, Optional section As EllipseSection = EllipseSection.All)
        Me.Initialize(New PointM(x, y), rad, section)
    End Sub

    ''' <summary>
    ''' Constructs an ellipse with the specified <see cref="EllipseSection"/> at the point defined by <paramref name="x"/> and <paramref name="y"/>, 
    ''' with the x radius defined by <paramref name="radX"/> and the y radius defined by <paramref name="radY"/> rotated by <paramref name="angleRot"/>.
    ''' </summary>
    ''' <param name="x">The <c>x</c>-coordinate of the ellipse.</param>
    ''' <param name="y">The <c>y</c>-coordinate of the ellipse.</param>
    ''' <param name="radX">The x radius of the ellipse.</param>
    ''' <param name="radY">The y radius of the ellipse.</param>
    ''' <param name="angleRot">The counter-clockwise rotation angle in degrees of the ellipse.</param>
    ''' <param name="section">The <see cref="EllipseSection"/> of the ellipse.</param>
    Public Sub New(x As Double, y As Double, radX As Double, radY As Double, angleRot As Double, Optional section As EllipseSection = EllipseSection.All)
        Me.Initialize(New PointM(x, y), radX, radY, angleRot, section)
    End Sub

    ''' <summary>
    ''' Constructs a circle with the specified <see cref="EllipseSection"/> at the point defined by <paramref name="c"/> and 
    ''' with the radius defined by <paramref name="rad"/>.
    ''' </summary>
    ''' <param name="c">The point defining the center of the circle.</param>
    ''' <param name="rad">The radius of the circle.</param>
    ''' <param name="section">The <see cref="EllipseSection"/> of the circle.</param>
    Public Sub New(c As PointM, rad As Double, Optional section As EllipseSection = EllipseSection.All)
        Me.Initialize(c, rad, section)
    End Sub

    ''' <summary>
    ''' Constructs an ellipse with the specified <see cref="EllipseSection"/> at the point defined by <paramref name="C"/>, 
    ''' with the x radius defined by <paramref name="radX"/> and the y radius defined by <paramref name="radY"/> rotated by <paramref name="angleRot"/>.
    ''' </summary>
    ''' <param name="c">The point defining the center of the ellipse.</param>
    ''' <param name="radX">The x radius of the ellipse.</param>
    ''' <param name="radY">The y radius of the ellipse.</param>
    ''' <param name="angleRot">The counter-clockwise rotation angle in degrees of the ellipse.</param>
    ''' <param name="section">The <see cref="EllipseSection"/> of the ellipse.</param>
    Public Sub New(C As PointM, radX As Double, radY As Double, angleRot As Double, Optional section As EllipseSection = EllipseSection.All)
        Me.Initialize(C, radX, radY, angleRot, section)
    End Sub

    Protected Sub Initialize(c As PointM, rad As Double, Optional section As EllipseSection = EllipseSection.All)
        Me._center = c
        Me._radiusX = rad
        Me._radiusY = rad
        ' These bounds ignore Section, so a half circle reports the bounds of the full circle.
        Me._maxX = c.X + rad
        Me._minX = c.X - rad
        Me._maxY = c.Y + rad
        Me._minY = c.Y - rad
        Me._angleRotation = 0
        Me._ellipseSection = section

        ' Called last, once center, radii, rotation and section hold their new values.
        MakeModificationBoundingBox(Me.Center)
        CanDrawModificationBoundingBox = True
    End Sub

    Protected Sub Initialize(c As PointM, radX As Double, radY As Double, angleRot As Double, Optional section As EllipseSection = EllipseSection.All)
        Me._center = c
        Me._radiusX = radX
        Me._radiusY = radY
        Dim halfWidth As Double = Sqrt((radX * Cos(angleRot * PI / 180)) ^ 2 + (radY * Sin(angleRot * PI / 180)) ^ 2)
        Dim halfHeight As Double = Sqrt((radX * Sin(angleRot * PI / 180)) ^ 2 + (radY * Cos(angleRot * PI / 180)) ^ 2)
        Me._maxX = c.X + halfWidth
        Me._minX = c.X - halfWidth
        Me._maxY = c.Y + halfHeight
        Me._minY = c.Y - halfHeight
        Me._angleRotation = angleRot
        Me._ellipseSection = section
        MakeModificationBoundingBox(Me.Center)
        CanDrawModificationBoundingBox = True
    End Sub

    Public Overrides Sub MD5HashAppend(hash As Utility.Hash)
        ' Section, Z and M are not hashed, so two halves of the same ellipse hash alike.
        hash.Add(New Double() {Me.Center.X, Me.Center.Y, Me.RadiusX, Me.RadiusY, Me.AngleRotation})
    End Sub

    Public Overrides Function ToString() As String
        Return Me.SummaryText
    End Function


    Public Overrides Function LabelPoint(layer As FeatureLayer) As PointM
        Return Me._center
    End Function

    ''' <summary>
    ''' Section is not compared.
    ''' </summary>
    Public Overrides Function EqualXY(feature As Feature) As Boolean
        If feature Is Nothing Then Return False
        If TypeOf feature Is Ellipse = False Then Return False
        Dim ellip As Ellipse = CType(feature, Ellipse)
        If ellip.RadiusX <> Me.RadiusX Then Return False
        If ellip.RadiusY <> Me.RadiusY Then Return False
        If ellip.Center.EqualXY(Me.Center) = False Then Return False
        If ellip.AngleRotation <> Me.AngleRotation Then Return False
        Return True
    End Function

    Public Overrides Function RoughlyEqualXY(feature As Feature, tolerance As Double) As Boolean
        Dim newX As Double, newY As Double
        If feature Is Nothing Then Return False
        If TypeOf feature Is Ellipse = False Then Return False
        Dim ellip As Ellipse = CType(feature, Ellipse)
        ' The same tolerance is applied to radii in map units and to the angle in degrees.
        If Not (Abs(ellip.RadiusX - Me.RadiusX) < tolerance) Then Return False
        If Not (Abs(ellip.RadiusY - Me.RadiusY) < tolerance) Then Return False
        If Not ellip.Center.RoughlyEqualXY(Me.Center, tolerance, newX, newY) Then Return False
        If Not (Abs(ellip.AngleRotation - Me.AngleRotation) < tolerance) Then Return False
        Return True


    End Function

    ''' <summary>
    ''' Returns the extent for a bounding box of this ellipse when it is unrotated.  Can be used to make the MBR.
    ''' </summary>
    Public Overrides Function GetUnrotatedBoundingBox() As Extent
        ' Extent arguments are (maxX, minX, maxY, minY). Halves keep the unrotated side of the
        ' center line.
        If Me._ellipseSection = EllipseSection.Top Then
            Return New Extent(Me.Center.X + Me.RadiusX, Me.Center.X - Me.RadiusX, Me.Center.Y + Me.RadiusY, Me.Center.Y)
        ElseIf Me._ellipseSection = EllipseSection.Bottom Then
            Return New Extent(Me.Center.X + Me.RadiusX, Me.Center.X - Me.RadiusX, Me.Center.Y, Me.Center.Y - Me.RadiusY)
        End If
        Return New Extent(Me.Center.X + Me.RadiusX, Me.Center.X - Me.RadiusX, Me.Center.Y + Me.RadiusY, Me.Center.Y - Me.RadiusY)

    End Function

    'this is a potential optimization for the Intersects functions.
    Public Function ContainsRotatedPt(originalPt As PointM, rotatedPt As PointM) As Boolean
        ' rotatedPt must be originalPt rotated by AngleRotation about the center, as
        ' Contains(pline) prepares it. The cut is tested on the rotated point and the ellipse on
        ' the original.
        If Me._ellipseSection = EllipseSection.Top OrElse Me._ellipseSection = EllipseSection.Bottom Then
            If Me._ellipseSection = EllipseSection.Top Then
                If rotatedPt.Y < Me._center.Y Then
                    Return False
                End If
            ElseIf Me._ellipseSection = EllipseSection.Bottom Then
                If rotatedPt.Y > Me._center.Y Then
                    Return False
                End If
            End If
        End If
        Return Me.AllSectionContains(originalPt)
    End Function

    'Overriding the generic "Contains" code.  This works better for ellipses.
    ''' <summary>
    ''' Tests if <paramref name="ptM"/> is contained within this ellipse.
    ''' </summary>
    ''' <param name="ptm">The 2D point to be tested.</param>
    ''' <returns><c>True</c> if <paramref name="ptM"/> is contained within this ellipse, <c>False</c> otherwise.</returns>
    Public Overrides Function Contains(ptm As PointM) As Boolean
        If Me._ellipseSection = EllipseSection.Top OrElse Me._ellipseSection = EllipseSection.Bottom Then
            Dim m As New System.Drawing.Drawing2D.Matrix()
            ' Coordinates pass through Single here. Near 1,000,000 the step between Singles is
            ' 0.0625, so the cut test resolves no finer than that.
            m.RotateAt(CSng(Me.AngleRotation), New PointF(CSng(Me.Center.X), CSng(Me.Center.Y)))
            Dim destPoints(0) As PointF
            destPoints(0) = New PointF(CSng(ptm.X), CSng(ptm.Y))
            m.TransformPoints(destPoints)
            ' Matrix wraps a GDI+ handle and is disposed as soon as the points are transformed.
            m.Dispose()
            Dim rotatedPtm As New PointM(destPoints(0).X, destPoints(0).Y)
            If Me._ellipseSection = EllipseSection.Top Then
                If rotatedPtm.Y < Me._center.Y Then
                    Return False
                End If
            ElseIf Me._ellipseSection = EllipseSection.Bottom Then
                If rotatedPtm.Y > Me._center.Y Then
                    Return False
                End If
            End If
        End If
        Return Me.AllSectionContains(ptm)

    End Function

    Private Function AllSectionContains(ptm As PointM) As Boolean
        ' Circles skip the rotation entirely and include the boundary.
        If Me.IsCircle Then
            If ptm.DistanceTo(Me.Center) <= Me.RadiusX Then
                Return True
            Else
                Return False
            End If
        End If
        ' Implicit test (x'/rx)^2 + (y'/ry)^2 <= 1 in the ellipse's own axes. Example: rx 4, ry 2,
        ' angle 0, offset (2, 1) gives 0.25 + 0.25 = 0.5, so the point is inside. A zero radius
        ' gives Infinity or NaN, so the test returns False.
        Dim cosAngle As Double = Cos(-AngleRotation * PI / 180.0)
        Dim sinAngle As Double = Sin(-AngleRotation * PI / 180.0)
        Dim xr = RadiusX * RadiusX
        Dim yr = RadiusY * RadiusY
        Dim xop As Double = Pow(cosAngle * (ptm.X - Me.Center.X) + sinAngle * (ptm.Y - Me.Center.Y), 2)
        Dim yop As Double = Pow(sinAngle * (ptm.X - Me.Center.X) - cosAngle * (ptm.Y - Me.Center.Y), 2)
        If xop / xr + yop / yr <= 1 Then
            Return True
        End If
        Return False
    End Function

    Public Overrides Function Intersects(PointM As PointM, nearDistance As Double) As Boolean
        'First check for an easy case
        If _ellipseSection = EllipseSection.Top OrElse Me._ellipseSection = EllipseSection.Bottom Then
            Dim m As New System.Drawing.Drawing2D.Matrix()
            m.RotateAt(CSng(Me.AngleRotation), New PointF(CSng(Me.Center.X), CSng(Me.Center.Y)))
            Dim destPoints(0) As PointF
            destPoints(0) = New PointF(CSng(PointM.X), CSng(PointM.Y))
            m.TransformPoints(destPoints)
            m.Dispose()
            Dim rotatedPtm As New PointM(destPoints(0).X, destPoints(0).Y)
            If Me._ellipseSection = EllipseSection.Top Then
                ' The half-plane cut is loosened by nearDistance, so points just across the cut
                ' line still count as near.
                If rotatedPtm.Y + nearDistance < Me.Center.Y Then
                    Return False
                End If
            ElseIf Me._ellipseSection = EllipseSection.Bottom Then
                If rotatedPtm.Y - nearDistance > Me.Center.Y Then
                    Return False
                End If
            End If
        End If
        'Overriding the generic "Contains" code.  This works better for ellipses.
        If Me.IsCircle Then
            ' Strict < here, so a point at exactly radius + nearDistance is excluded. Contains
            ' uses <= instead.
            If PointM.DistanceTo(Me.Center) < Me.RadiusX + nearDistance Then
                Return True
            Else
                Return False
            End If
        End If
        Dim m2 As New System.Drawing.Drawing2D.Matrix()
        m2.RotateAt(CSng(Me.AngleRotation), New PointF(CSng(Me.Center.X), CSng(Me.Center.Y)))
        Dim destPoints2(1) As PointF
        destPoints2(0) = New PointF(CSng(PointM.X), CSng(PointM.Y))
        m2.TransformPoints(destPoints2)
        Dim ptRot As New System.Windows.Point(destPoints2(0).X, destPoints2(0).Y)
        m2.Dispose()
        Dim ptmRot As New PointM(ptRot.X, ptRot.Y)
        ' A circle of radius nearDistance around the rotated point is intersected with this
        ' ellipse's axis-aligned formula. Both are taken relative to this ellipse's center, so the
        ' point must be rotated first.
        Dim nearCircle As New Ellipse(ptmRot, nearDistance, EllipseSection.All)
        Dim eq1 As EllipseFormulaVariables = Nothing 'Circle Approximating the nearRadius  
        Dim eq2 As EllipseFormulaVariables = Nothing 'Ellipse of this feature.  
        Dim pts As New List(Of System.Drawing.PointF)
        eq1 = nearCircle.GetEllipseFormulaVariables(New Point(Me.Center.X, Me.Center.Y))
        eq2 = Me.GetEllipseFormulaVariables(New Point(Me.Center.X, Me.Center.Y))
        ' The root search is limited to the x range where both shapes exist.
        Dim xmin As Single = Math.Max(eq1.DX - eq1.RX, eq2.DX - eq2.RX)
        Dim xmax As Single = Math.Min(eq1.DX + eq1.RX, eq2.DX + eq2.RX)
        FindPointsOfIntersection(eq1, eq2, pts, xmin, xmax)
        If pts.Count > 0 Then
            Return True
        End If
        ' If the near circle never crosses the outline, it lies wholly inside or wholly outside,
        ' so testing the point itself decides the result.
        Return ContainsRotatedPt(PointM, ptmRot)

    End Function


    ''' <summary>
    ''' Each ellipse is split into an upper (+) and a lower (-) branch y(x), and all four branch
    ''' pairings are searched for crossings. The y stored is taken from eq1's branch.
    ''' </summary>
    Private Sub FindPointsOfIntersection(ByVal eq1 As EllipseFormulaVariables, ByVal eq2 As EllipseFormulaVariables, ByVal pointsOfIntersection As List(Of Drawing.PointF), ByVal xmin As Single, ByVal xmax As Single)
        Dim pts As New List(Of Drawing.PointF)
        Dim ptsX1Signs As New List(Of Single)
        Dim ptsX2Signs As New List(Of Single)
        Dim sign() As Single = {1, -1}
        For Each sign1 As Single In sign
            For Each sign2 As Single In sign
                ' The tolerance 0.1 is absolute, in map units, both for accepting a root and for
                ' merging near-duplicate roots.
                Dim possibleInfinitePoints As List(Of PointF) = FindRootsUsingBinaryDivision(xmin, xmax, eq1, sign1, eq2, sign2, 0.1F)
                If possibleInfinitePoints.Count > 0 Then
                    pts.AddRange(possibleInfinitePoints)
                    For i As Integer = 0 To possibleInfinitePoints.Count - 1
                        ptsX1Signs.Add(sign1)
                        ptsX2Signs.Add(sign2)
                    Next
                End If
            Next
        Next
        For i As Integer = 0 To pts.Count - 1
            Dim x As Single = pts(i).X
            Dim y1 As Single = G1(x, eq1, ptsX1Signs(i))
            Dim y2 As Single = G1(x, eq2, ptsX2Signs(i))
            pointsOfIntersection.Add(New PointF(pts(i).X, y1))
        Next
    End Sub

    Private Function FindRootsUsingBinaryDivision(xmin As Single, xmax As Single, ByVal eq1 As EllipseFormulaVariables, ByVal sign1 As Single, ByVal eq2 As EllipseFormulaVariables, ByVal sign2 As Single, ByVal small As Single) As List(Of System.Drawing.PointF)
        Dim nx As Single
        Dim ny As Single
        Dim roots As New List(Of System.Drawing.PointF)
        ' Ten brackets of width (xmax - xmin) / 9. With xmin 0 and xmax 9 they run [0,1] through
        ' [9,10], so the last one reaches past xmax, where branches return NaN.
        Dim dx As Single = (xmax - xmin) / 9
        Dim x As Single = xmin
        For i As Integer = 0 To 9
            UseBinaryDivision(x, dx, nx, ny, eq1, sign1, eq2, sign2, small)
            If Global.Utility.Math.IsNumber(ny) = True Then
                Dim isUnique As Boolean = True
                For Each root As System.Drawing.PointF In roots
                    If Abs(root.X - nx) < small Then
                        isUnique = False
                        Exit For
                    End If
                Next
                If isUnique Then
                    roots.Add(New System.Drawing.PointF(nx, ny))
                    ' A pair of branches is taken to cross at most twice, so the scan stops at the
                    ' second distinct root. Roots closer than small in x count as one.
                    If roots.Count > 1 Then Return roots
                End If
            End If
            x = x + dx
        Next
        Return roots
    End Function



    ''' <summary>
    ''' Bisection over [x0, x0 + delta_x] on the difference of two branches. The output y is that
    ''' difference, not a coordinate. A real y within small of zero marks a root.
    ''' </summary>
    Private Sub UseBinaryDivision(x0 As Single, delta_x As Single, ByRef x As Single, ByRef y As Single, ByVal eq1 As EllipseFormulaVariables, ByVal sign1 As Single, ByVal eq2 As EllipseFormulaVariables, ByVal sign2 As Single, ByVal small As Single)
        Dim x_var As Single = x0
        Dim y_val As Single = G(x_var, eq1, sign1, eq2, sign2)
        If Math.Abs(y_val) < small Then
            x = x_var
            y = y_val
            Exit Sub
        End If
        Dim x_other As Single = x_var + delta_x
        Dim y_other As Single = G(x_other, eq1, sign1, eq2, sign2)
        If Math.Abs(y_other) < small Then
            x = x_other
            y = y_other
            Exit Sub
        End If
        Dim sign_val As Integer, sign_other As Integer
        ' NaN ends get the marker -2 so they never match a real sign. A bracket with one NaN end
        ' is then narrowed toward the edge of the branch's domain, where the square-root argument
        ' reaches zero.
        If Global.Utility.Math.IsNumber(y_val) = True Then sign_val = Math.Sign(y_val) Else sign_val = -2
        If Global.Utility.Math.IsNumber(y_other) = True Then sign_other = Math.Sign(y_other) Else sign_other = -2

        'Need check because if both are NaN then the while loop AND code breaks!
        'Better to have crap root location than endless loop.
        If sign_val = sign_other Then
            x = 1
            y = Single.NaN
            Exit Sub
        End If
        Dim x_mid As Single = 0
        Dim y_mid As Single = 0
        Dim sign_mid As Integer = 0
        Dim iterations As Integer = 0
        ' 200 halvings is more than Single resolution can use, so the loop ends on the count
        ' unless the midpoint hits an exact zero.
        While iterations < 200
            x_mid = (x_var + x_other) / 2
            y_mid = G(x_mid, eq1, sign1, eq2, sign2)
            If Global.Utility.Math.IsNumber(y_mid) Then sign_mid = Math.Sign(y_mid) Else sign_mid = -2
            If sign_mid = 0 Then Exit While
            If sign_mid = sign_val Then
                x_var = x_mid
                y_val = y_mid
            ElseIf sign_mid = sign_other Then
                x_other = x_mid
                y_other = y_mid
            ElseIf sign_val = -2 Then 'NaN
                x_var = x_mid
                y_val = y_mid
            ElseIf sign_other = -2 Then 'NaN
                x_other = x_mid
                y_other = y_mid
            Else
                ' Only reached when both ends are real numbers of opposite sign and the midpoint
                ' is NaN, meaning a gap in a branch's domain lies inside the bracket.
                Throw New System.InvalidOperationException("Unexpected difference curve. Cannot find a root between X = " & x_var & " and X = " & x_other)
            End If
            iterations += 1
        End While
        ' After bisecting, the midpoint, the low end and the high end are tried in that order. The
        ' first within small of zero is taken as the root.
        If Global.Utility.Math.IsNumber(y_mid) AndAlso Math.Abs(y_mid) < small Then
            x = x_mid
            y = y_mid
            Exit Sub
        End If
        If Global.Utility.Math.IsNumber(y_val) AndAlso Math.Abs(y_val) < small Then
            x = x_var
            y = y_val
            Exit Sub
        End If
        If Global.Utility.Math.IsNumber(y_other) AndAlso Math.Abs(y_other) < small Then
            x = x_other
            y = y_other
            Exit Sub
        End If
        x = x_mid
        y = Single.NaN
    End Sub


    ''' <summary>
    ''' Coefficients of A x^2 + B xy + C y^2 + D x + E y + F = 0 for the unrotated ellipse, so B is
    ''' always 0. Example: center offset (3, 0), rx 2, ry 1 gives A 0.25, C 1, D -1.5, E 0, F 1.25.
    ''' A zero radius makes A or C infinite.
    ''' </summary>
    Private Function GetEllipseFormulaVariables(Optional ByVal translation As Point = Nothing) As EllipseFormulaVariables
        Dim eq As New EllipseFormulaVariables
        If translation Is Nothing Then translation = New Point(0, 0)
        eq.DX = CSng(Me.Center.X - translation.X)
        eq.DY = CSng(Me.Center.Y - translation.Y)
        eq.RX = CSng(Me.RadiusX)
        eq.RY = CSng(Me.RadiusY)
        eq.A = 1 / eq.RX / eq.RX
        eq.B = 0
        eq.C = 1 / eq.RY / eq.RY
        eq.D = -2 * eq.DX / eq.RX / eq.RX
        eq.E = -2 * eq.DY / eq.RY / eq.RY
        eq.F = eq.DX * eq.DX / eq.RX / eq.RX + eq.DY * eq.DY / eq.RY / eq.RY - 1
        Return eq
    End Function


    Private Function G(x As Single, ByVal eq1 As EllipseFormulaVariables, ByVal sign1 As Single, ByVal eq2 As EllipseFormulaVariables, ByVal sign2 As Single) As Single
        Return G1(x, eq1, sign1) - G1(x, eq2, sign2)
    End Function

    ''' <summary>
    ''' Quadratic formula solved for y. It gives NaN when x is outside the ellipse's x span, because
    ''' the square-root argument is negative there.
    ''' </summary>
    Private Function G1(x As Single, ByVal eq As EllipseFormulaVariables, ByVal root_sign As Single) As Single
        Dim sum As Single = eq.B * x + eq.E
        sum = sum * sum
        sum -= 4 * eq.C * (eq.A * x * x + eq.D * x + eq.F)
        sum = root_sign * CSng(Math.Sqrt(sum))
        sum = -(eq.B * x + eq.E) + sum
        sum = sum / 2 / eq.C
        Return sum
    End Function

    Public Function PerimeterDistanceToPoint(ptm As PointM) As Double
        If Me._ellipseSection = EllipseSection.Top OrElse Me._ellipseSection = EllipseSection.Bottom Then
            Dim m As New System.Drawing.Drawing2D.Matrix()
            m.RotateAt(CSng(Me.AngleRotation), New PointF(CSng(Me.Center.X), CSng(Me.Center.Y)))
            Dim destPoints(0) As PointF
            destPoints(0) = New PointF(CSng(ptm.X), CSng(ptm.Y))
            m.TransformPoints(destPoints)
            m.Dispose()
            ' The rotated point is in the ellipse's own frame, where the cut lies on its x axis.
            Dim sgtCut As New SegmentM(New PointM(Me.Center.X - Me.RadiusX, Me.Center.Y), New PointM(Me.Center.X + Me.RadiusX, Me.Center.Y))
            Dim ptmRot As New PointM(destPoints(0).X, destPoints(0).Y)
            ' On the cut-off side, the straight cut through the center is taken as the nearest
            ' boundary.
            If Me._ellipseSection = EllipseSection.Top Then
                If ptmRot.Y < Me.Center.Y Then
                    Return sgtCut.DistanceToPoint(ptmRot)
                End If
            ElseIf Me._ellipseSection = EllipseSection.Bottom Then
                If ptmRot.Y > Me.Center.Y Then
                    Return sgtCut.DistanceToPoint(ptmRot)
                End If
            End If
        End If
        If Me.IsCircle Then
            Return Math.Abs(Me.Center.DistanceTo(ptm) - Me.RadiusX)
        End If
        'edited from http://stackoverflow.com/questions/4140428/find-closest-rotated-point-on-ellipse
        Dim p As New System.Windows.Point(ptm.X - Me.Center.X, ptm.Y - Me.Center.Y)

        ' un-rotate the point.
        Dim m2 As New System.Drawing.Drawing2D.Matrix()
        ' Rotation about the origin, because p is already relative to the center.
        m2.RotateAt(CSng(Me.AngleRotation), New PointF(0, 0))
        Dim destPoints2(1) As PointF
        destPoints2(0) = New PointF(CSng(ptm.X - Me.Center.X), CSng(ptm.Y - Me.Center.Y))
        m2.TransformPoints(destPoints2)
        p = New System.Windows.Point(destPoints2(0).X, destPoints2(0).Y)
        m2.Dispose()
        ' Work in the first quadrant.
        Dim px As Double = Math.Abs(p.X)
        Dim py As Double = Math.Abs(p.Y)

        ' Initialize the parameters.
        Dim rx As Double = Me.RadiusX
        Dim ry As Double = Me.RadiusY
        ' Equal starting values put the first guess on the 45-degree direction. Each pass
        ' normalizes them so tx^2 + ty^2 = 1, as cosine and sine.
        Dim tx As Double = 0.25 * Math.PI
        Dim ty As Double = 0.25 * Math.PI

        Dim a As Double = 0
        Dim b As Double = 0

        Dim ex As Double = 0
        Dim ey As Double = 0

        Dim rx_cos_t As Double = 0
        Dim ry_sin_t As Double = 0
        Dim qx As Double = 0
        Dim qy As Double = 0
        Dim d As Double = 0
        Dim r As Double = 0
        Dim t As Double = 0
        Dim cx As Double
        Dim cy As Double

        ' Find the parameters.
        Dim i As Integer
        ' Only three passes are made, so the result is an approximation of the closest point.
        For i = 0 To 2
            ' Calculate the ellipse point for these parameters.
            a = rx * tx
            b = ry * ty

            ' Calculate the curve point for these parameters.
            ex = (rx * rx - ry * ry) * (tx * tx * tx) / rx
            ey = (ry * ry - rx * rx) * (ty * ty * ty) / ry

            rx_cos_t = a - ex
            ry_sin_t = b - ey

            qx = px - ex
            qy = py - ey

            ' Distance from current point to (ex, ey).
            d = Math.Sqrt(rx_cos_t * rx_cos_t + ry_sin_t * ry_sin_t)

            ' Distance from current point to (px, py).
            r = Math.Sqrt(qy * qy + qx * qx)

            ' Clamping to [0, 1] keeps the guess in the first quadrant.
            tx = Math.Min(1, Math.Max(0, (qx * d / r + ex) / rx))
            ty = Math.Min(1, Math.Max(0, (qy * d / r + ey) / ry))

            ' Normalize the parameters.
            t = Math.Sqrt(tx * tx + ty * ty)
            tx /= t
            ty /= t
        Next

        ' Translate back to actual coordinates.
        If p.X < 0 Then
            cx = rx * -tx
        Else
            cx = rx * tx
        End If
        If p.Y < 0 Then
            cy = ry * -ty
        Else
            cy = ry * ty
        End If

        Dim closestRot As New Point(cx, cy)

        Return closestRot.DistanceTo(New Point(p.X, p.Y))

    End Function

    ''' <summary>
    ''' Tests This circle with the Specified Extents for any intersection.
    ''' </summary>
    Public Overloads Shared Function Intersects(ByVal centerCircle As PointM, radius As Double, ByVal extent As Extent) As Boolean
        Return New Ellipse(centerCircle, radius).Intersects(extent)
    End Function

    ''' <summary>
    ''' Tests this circle's rectangular envelope with the Specified Extents for any intersection.
    ''' </summary>
    Public Overrides Function Intersects(extent As Extent) As Boolean
        'end point check
        If _maxX <= extent.MinX Then Return False
        If _minX >= extent.MaxX Then Return False
        If _maxY <= extent.MinY Then Return False
        If _minY >= extent.MaxY Then Return False
        If extent.Contains(Me.Center) Then Return True

        'rectangle has been ruled out
        Dim xc = Me.Center.X
        Dim yc = Me.Center.Y
        ' When the center lies diagonally off the extent, only the nearest corner can be inside
        ' the ellipse.
        If xc <= extent.MinX Then
            If yc >= extent.MaxY Then
                Return Contains(extent.UpperLeft)
            ElseIf yc <= extent.MinY Then
                Return Contains(extent.LowerLeft)
            Else
                ' The first test already guarantees this, so this branch returns True. The same
                ' holds for the other side-band branches.
                Return _maxX > extent.MinX
            End If
        ElseIf xc >= extent.MaxX Then
            If yc >= extent.MaxY Then
                Return Contains(extent.UpperRight)
            ElseIf yc <= extent.MinY Then
                Return Contains(extent.LowerRight)
            Else
                Return _minX < extent.MaxX
            End If
        ElseIf yc >= extent.MaxY Then
            Return _minY < extent.MaxY
        ElseIf yc <= extent.MinY Then
            Return _maxY > extent.MinY
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Scales this ellipse given the transformer and some index to modificationBoundingBox
    ''' </summary>
    ''' <param name="transformer"></param>
    ''' <param name="index"></param>
    Public Overrides Sub ScaleFeature(transformer As Transform, index As ModificationBoundingBoxIndices)
        ' Handles on the cut-off side of a half section do nothing.
        If Me._ellipseSection = EllipseSection.Top AndAlso IsBottomIndex(index) Then
            Return
        ElseIf Me._ellipseSection = EllipseSection.Bottom AndAlso IsTopIndex(index) Then
            Return
        End If
        'Get the x and y changes as well as the transformation of the unrotated ellipse.
        Dim deltaX As Double = CType(transformer, Translate).DeltaX
        Dim deltaY As Double = CType(transformer, Translate).DeltaY
        Dim newRadiusX As Double = RadiusX
        Dim newRadiusY As Double = RadiusY
        Dim centerPt As PointM = Center
        Dim rot As Double = AngleRotation * PI / 180

        'rotate deltaX and Y using the AngleRotation
        Dim m As New System.Drawing.Drawing2D.Matrix()
        m.RotateAt(CSng(Me.AngleRotation), New PointF(0, 0))
        Dim destPoints(1) As PointF
        destPoints(0) = New PointF(CSng(deltaX), CSng(deltaY))
        m.TransformPoints(destPoints)
        m.Dispose()
        deltaX = destPoints(0).X
        deltaY = destPoints(0).Y
        Dim cosAngle As Double = Cos(rot)
        Dim sinAngle As Double = Sin(rot)
        ' Corner drags move the center by half the rotated delta and change each radius by half,
        ' so the opposite corner stays put. Example: angle 0, UpperRight dragged by (4, 2) moves
        ' the center by (2, 1) and adds 2 to radiusX and 1 to radiusY.
        If AffineFeature.IsCornerIndex(index) Then
            centerPt.X = Me.Center.X + (deltaX / 2 * cosAngle) + (deltaY / 2 * sinAngle)
            centerPt.Y = Me.Center.Y - (deltaX / 2 * sinAngle) + (deltaY / 2 * cosAngle)
            If index = ModificationBoundingBoxIndices.UpperLeftOne OrElse index = ModificationBoundingBoxIndices.UpperLeftTwo Then
                newRadiusX -= deltaX / 2
                newRadiusY += deltaY / 2
            ElseIf index = ModificationBoundingBoxIndices.UpperRight Then
                newRadiusX += deltaX / 2
                newRadiusY += deltaY / 2
            ElseIf index = ModificationBoundingBoxIndices.LowerRight Then
                newRadiusX += deltaX / 2
                newRadiusY -= deltaY / 2
            ElseIf index = ModificationBoundingBoxIndices.LowerLeft Then
                newRadiusX -= deltaX / 2
                newRadiusY -= deltaY / 2
            Else
                Throw New ArgumentException("Indexes(0) is not valid for this modification bounding box.  It must be one of the values in ModificationBoundingBoxIndices (Excluding rotation point)")
            End If
        ElseIf AffineFeature.IsSideIndex(index) Then
            If index = ModificationBoundingBoxIndices.LeftMidside OrElse index = ModificationBoundingBoxIndices.RightMidside Then
                centerPt.X = Me.Center.X + (deltaX / 2 * cosAngle)
                centerPt.Y = Me.Center.Y - (deltaX / 2 * sinAngle)
                If index = ModificationBoundingBoxIndices.LeftMidside Then
                    newRadiusX -= deltaX / 2
                Else
                    newRadiusX += deltaX / 2
                End If
            ElseIf index = ModificationBoundingBoxIndices.UpperMidside OrElse index = ModificationBoundingBoxIndices.LowerMidside Then
                centerPt.X = Me.Center.X + (deltaY / 2 * sinAngle)
                centerPt.Y = Me.Center.Y + (deltaY / 2 * cosAngle)
                If index = ModificationBoundingBoxIndices.LowerMidside Then
                    newRadiusY -= deltaY / 2
                Else
                    newRadiusY += deltaY / 2
                End If
            End If
        Else
            Throw New ArgumentException("Indexes(0) is not valid for this modification bounding box.  It must be one of the values in ModificationBoundingBoxIndices (Excluding rotation point)")
        End If

        ' A handle dragged past the opposite side clamps the radius to 0 and pulls the center
        ' back. Example: angle 0, radiusX 2, LeftMidside dragged by deltaX 6 gives newRadiusX -1
        ' and ratio -1/3. The center ends at +2, on the right edge, which stays fixed.
        If newRadiusX < 0 Then
            Dim lengthTranslated As Double = Math.Abs(newRadiusX - RadiusX)
            Dim ratio As Double = newRadiusX / lengthTranslated
            'Point translated so radius is 0, then scaled ratio of originally translated amount to new location.
            centerPt.X += (deltaX / 2 * ratio)
            newRadiusX = 0
        End If
        If newRadiusY < 0 Then
            Dim lengthTranslated As Double = Math.Abs(newRadiusY - RadiusY)
            Dim ratio As Double = newRadiusY / lengthTranslated
            centerPt.Y += (deltaY / 2 * ratio)
            newRadiusY = 0
        End If
        Me.Initialize(centerPt, newRadiusX, newRadiusY, AngleRotation, Me._ellipseSection)

    End Sub

    Public Overrides Sub RotateFeature(transformer As Transform)
        ' Full circles keep angle 0, since rotation cannot change them.
        If Me.IsCircle AndAlso Me._ellipseSection = EllipseSection.All Then Return
        ' Rotation is applied with the opposite sign to the Affine angle. VB Mod keeps the
        ' dividend's sign: 30 - 100 = -70, Mod 360 stays -70, then +360 gives 290.
        Dim newAngle = (Me._angleRotation - CType(transformer, Affine).AngleRotationDegrees) Mod 360
        If newAngle < 0 Then newAngle += 360
        Me.Initialize(Me.Center, Me.RadiusX, Me.RadiusY, newAngle, Me._ellipseSection)
    End Sub

    ''' <summary>
    ''' Both the circle and ellipse paths use the whole ellipse and ignore Section. t1 and t2 are
    ''' fractions along the segment as passed in, not along seg after Extend.
    ''' </summary>
    Public Function IntersectsSegment(seg As SegmentM, ByRef int1 As PointM, ByRef t1 As Double, ByRef int2 As PointM, ByRef t2 As Double) As Boolean
        ' SegmentM is a Structure, so this copy keeps the segment as passed in when seg is extended.
        Dim segAsPassed As SegmentM = seg
        ' [(x_2-x_1)^2 + (y_2-y_1)^2]t^2 
        '    + 2[(x_2-x_1)(x_1-h) + (y_2-y_1)(y_1-k)]t
        '    + (x_1-h)^2 + (y_1-k)^2 - r^2 = 0
        If Me.IsCircle Then
            With seg
                Dim dA As Double = Me.Center.DistanceTo(.A)
                Dim dB As Double = Me.Center.DistanceTo(.B)
                'need to extend the line if one point is contained
                If dA > dB Then
                    ' Extending by 2.1 times (farther end distance + radius) makes the line pass
                    ' fully through the circle, so both crossings exist even when an end lies
                    ' inside.
                    seg.Extend((dA + Me.RadiusX) * 2.1)
                Else
                    seg.Extend((dB + Me.RadiusX) * 2.1)
                End If
                Dim delta As Double = seg.Length
                Dim x1 As Double = seg.A.X
                Dim y1 As Double = seg.A.Y
                ' get the center of the circle
                Dim xc As Double = Me.Center.X
                Dim yc As Double = Me.Center.Y
                Dim r As Double = Me.RadiusX
                Dim Dx As Double = seg.DeltaX / delta
                Dim Dy As Double = seg.DeltaY / delta
                ' get the unit vector from start point to end point of line
                Dim Dp As Double = Dx * (xc - x1) + Dy * (yc - y1)
                ' get tne distance from the start point of the line 
                ' to the point perpandicular to the closest point on the
                ' circumference
                Dim nearestX As Double = (Dp * Dx) + x1
                Dim nearestY As Double = (Dp * Dy) + y1
                ' get the point on the line nearest the center
                Dim dx1 As Double = nearestX - xc
                Dim dy1 As Double = nearestY - yc
                Dim Dist As Double = Math.Sqrt(dx1 * dx1 + dy1 * dy1)
                ' get the distance from the center of the circle
                ' to the point found (nearestX,nearestY)
                'if (Dist == Radius) point touching
                If Dist < r Then
                    'get the half chord length
                    Dim ac As Double = Math.Sqrt((r * r) - (Dist * Dist))
                    Dim xint As Double, yint As Double

                    Dim lfp1 As Double = Dp - ac
                    xint = lfp1 * Dx + x1
                    yint = lfp1 * Dy + y1
                    int1 = New PointM(xint, yint)
                    t1 = segAsPassed.FractionAlong(int1)

                    Dim lfp2 As Double = Dp + ac
                    xint = lfp2 * Dx + x1
                    yint = lfp2 * Dy + y1
                    int2 = New PointM(xint, yint)
                    'determine the diection and distances of the intersections 
                    t2 = segAsPassed.FractionAlong(int2)
                    Return True
                End If 'than the circles radius there is no intersection
                Return False
            End With 'seg
        End If 'circular ellipse

        'Now for trickier case of Ellipses
        With seg
            Dim dA As Double = Me.Center.DistanceTo(.A)
            Dim dB As Double = Me.Center.DistanceTo(.B)
            'need to extend the line if one point is contained
            If dA > dB Then
                If Me.RadiusX > Me.RadiusY Then
                    seg.Extend((dA + Me.RadiusX) * 2.1)
                Else
                    seg.Extend((dA + Me.RadiusY) * 2.1)
                End If
            Else
                If Me.RadiusX > Me.RadiusY Then
                    seg.Extend((dB + Me.RadiusX) * 2.1)
                Else
                    seg.Extend((dB + Me.RadiusY) * 2.1)
                End If
            End If
            ' The ellipse path works in Single, after rotating the segment about the center and
            ' translating so the center is the origin.
            Dim v1 As New Drawing.PointF(CSng(seg.A.X), CSng(seg.A.Y))
            Dim v2 As New Drawing.PointF(CSng(seg.B.X), CSng(seg.B.Y))
            Dim rotV1 As New System.Windows.Point(seg.A.X, seg.A.Y) 'Rotated Ray
            Dim rotV2 As New System.Windows.Point(seg.B.X, seg.B.Y)
            Dim m As New System.Drawing.Drawing2D.Matrix()
            m.RotateAt(CSng(Me.AngleRotation), New PointF(CSng(Me.Center.X), CSng(Me.Center.Y)))
            Dim destPoints(2) As PointF
            destPoints(0) = New PointF(CSng(rotV1.X), CSng(rotV1.Y))
            destPoints(1) = New PointF(CSng(rotV2.X), CSng(rotV2.Y))
            m.TransformPoints(destPoints)
            rotV1 = New System.Windows.Point(destPoints(0).X, destPoints(0).Y)
            rotV2 = New System.Windows.Point(destPoints(1).X, destPoints(1).Y)
            m.Dispose()
            v1.X = CSng(rotV1.X)
            v1.Y = CSng(rotV1.Y)
            v2.X = CSng(rotV2.X)
            v2.Y = CSng(rotV2.Y)

            'Ellipse Equation       
            'Standard Ellipse Equations:
            '((x[i] - cx) ^ 2 / rx ^ 2) + ((y[i] - cy) ^ 2 / ry ^ 2) == 1
            '((x[i] ^ 2 - 2 * x[i] * cx + cx ^ 2) / rx ^ 2) + ((y[i] ^ 2 - 2 * y[I] * cy + cy ^ 2) / ry ^ 2) == 1
            '(x[i] ^ 2 / rx ^ 2) - (2 * x[i] * cx / rx ^ 2) + (cx ^ 2 / rx ^ 2) + (y[i] ^ 2 / ry ^ 2) - (2 * y[i] * cy / ry ^ 2) + (cy ^ 2 / ry ^ 2) == 1
            'Create the coefficents.
            'Center Must be at 0,0
            Dim cx As Single = CSng(Me.Center.X)
            Dim cy As Single = CSng(Me.Center.Y)
            v1.X = v1.X - cx        'Center 
            v1.Y = v1.Y - cy
            v2.X = v2.X - cx        'Center 
            v2.Y = v2.Y - cy
            Dim rx As Single = CSng(Me.RadiusX)
            Dim ry As Single = CSng(Me.RadiusY)

            ' Quadratic a t^2 + b t + c = 0 in the segment parameter t, from substituting v1 +
            ' t(v2 - v1) into (x/rx)^2 + (y/ry)^2 = 1.
            Dim a As Single = (v2.X - v1.X) * (v2.X - v1.X) / rx / rx + (v2.Y - v1.Y) * (v2.Y - v1.Y) / ry / ry
            Dim b As Single = 2 * v1.X * (v2.X - v1.X) / rx / rx + 2 * v1.Y * (v2.Y - v1.Y) / ry / ry
            Dim c As Single = v1.X * v1.X / rx / rx + v1.Y * v1.Y / ry / ry - 1
            'Solve the equation.
            Dim t As New List(Of Single)
            Dim discriminant As Single = b * b - 4 * a * c
            ' A zero discriminant, a tangent line, yields the touching point as both roots.
            If discriminant = 0 Then
                t.Add(-b / 2 / a)
                t.Add(-b / 2 / a)
            ElseIf discriminant > 0 Then
                t.Add(CSng((-b - Math.Sqrt(discriminant)) / 2 / a))
                t.Add(CSng((-b + Math.Sqrt(discriminant)) / 2 / a))
            End If

            'Plug the ts into the line's formulas to get the intersection points.
            Dim possibleInt As New List(Of Drawing.PointF)
            m = New System.Drawing.Drawing2D.Matrix()
            ' Found points are rotated back by the opposite angle into map coordinates.
            m.RotateAt(CSng(-Me.AngleRotation), New PointF(CSng(Me.Center.X), CSng(Me.Center.Y)))
            For Each val As Single In t
                Dim dx As Single = v1.X + (v2.X - v1.X) * val + cx
                Dim dy As Single = v1.Y + (v2.Y - v1.Y) * val + cy
                Dim rotatedPt As New System.Windows.Point(dx, dy)
                destPoints(0) = New PointF(dx, dy)
                Dim pt As New Drawing.PointF(CSng(rotatedPt.X), CSng(rotatedPt.Y))
                m.TransformPoints(destPoints)
                rotatedPt = New System.Windows.Point(destPoints(0).X, destPoints(0).Y)
                pt = New Drawing.PointF(CSng(rotatedPt.X), CSng(rotatedPt.Y))
                possibleInt.Add(pt)
            Next val
            m.Dispose()
            'Find the intesections between the extended ray and the edge of mbr
            'Create intersections        
            If possibleInt.Count > 0 Then
                If possibleInt.Count = 1 Then Throw New Exception("We extended the segment, so there should be 2 points if there are any.")
                int1 = New PointM(possibleInt(0).X, possibleInt(0).Y)
                t1 = segAsPassed.FractionAlong(int1)
                int2 = New PointM(possibleInt(1).X, possibleInt(1).Y)
                t2 = segAsPassed.FractionAlong(int2)
                Return True
            End If
            Return False
        End With 'seg

    End Function

    ''' <summary>
    ''' Only the vertices are tested. A full or half ellipse is convex, so every vertex inside means
    ''' every segment is inside. Polylines with more than one part throw.
    ''' </summary>
    Public Overrides Function Contains(pline As Polyline) As Boolean
        If pline.PartsCount <> 1 Then Throw New NotImplementedException()

        Dim intervals As New List(Of Tuple(Of Double, Double))
        If Polyline.IsValidPolyline(pline) = False Then Return False
        If Me.MBROverlaps(pline) = False Then Return False
        'Rotate all features
        Dim m As New System.Drawing.Drawing2D.Matrix()
        m.RotateAt(CSng(Me.AngleRotation), New PointF(CSng(Me.Center.X), CSng(Me.Center.Y)))
        Dim destPoints(pline.PointMCount - 1) As PointF
        For i As Integer = 0 To pline.PointMCount - 1
            Dim pt = pline.PointM(i)
            destPoints(i) = New PointF(CSng(pt.X), CSng(pt.Y))
        Next
        m.TransformPoints(destPoints)
        m.Dispose()
        For i As Integer = 0 To pline.PointMCount - 1
            Dim pt As PointM = pline.PointM(i)
            Dim ptRot As New PointM(destPoints(i).X, destPoints(i).Y)
            If ContainsRotatedPt(pt, ptRot) = False Then Return False
        Next i
        Return True

    End Function
    ''' <summary>
    ''' Returns (start, end) distances along the polyline for the pieces inside the ellipse.
    ''' cumulativeLength(i - 1) is the length before segment i.
    ''' </summary>
    Public Overrides Function GetContainedSubsegments(polyline As Polyline) As List(Of Tuple(Of Double, Double))
        If polyline.PartsCount <> 1 Then Throw New NotImplementedException()
        Dim intervals As New List(Of Tuple(Of Double, Double))
        If Polyline.IsValidPolyline(polyline) = False Then Return intervals
        Dim cumulativeLength() As Double = polyline.CumulativeSegmentLengths
        Dim runningLength As Double = 0
        Dim seg As SegmentM = polyline.Segment(0)
        Dim pt As PointM = seg.A
        Dim buffer As Double = 0.00001
        ' A start point within 1e-5 of the outline is nudged along the first segment, so the
        ' inside/outside starting state is not decided on the boundary.
        If Me.PerimeterDistanceToPoint(pt) < buffer Then
            pt = seg.PointAtDistance(buffer)
        End If
        Dim startNew As Boolean
        If Me.Contains(pt) Then
            startNew = True
            runningLength = 0
        Else
            startNew = False
        End If
        For i As Integer = 0 To polyline.SegmentCount - 1
            Dim seg2 As SegmentM = polyline.Segment(i)

            Dim fractionAlongIntersect1 As Double, fractionAlongIntersect2 As Double
            Dim intersect1 As PointM
            Dim intersect2 As PointM
            Dim success As Boolean = Me.IntersectsSegment(seg2, intersect1, fractionAlongIntersect1,
                                                          intersect2, fractionAlongIntersect2)
            If success Then
                If startNew Then
                    ' Fractions outside (0, 1) are crossings on the extended line beyond this
                    ' segment, so they are ignored.
                    If fractionAlongIntersect2 > 0 AndAlso fractionAlongIntersect2 < 1 Then
                        'close out last interval, starts and ends in the middle 
                        Dim close As Double = seg2.Length * fractionAlongIntersect2
                        If i <> 0 Then close += cumulativeLength(i - 1)
                        intervals.Add(New Tuple(Of Double, Double)(runningLength, close))
                        startNew = False
                    ElseIf fractionAlongIntersect1 > 0 AndAlso fractionAlongIntersect1 < 1 Then
                        'close out last interval.  For our data this should be redundant as still inside.
                        Dim close As Double = seg2.Length * fractionAlongIntersect1
                        If i <> 0 Then close += cumulativeLength(i - 1)
                        intervals.Add(New Tuple(Of Double, Double)(runningLength, close))
                        startNew = False
                    End If
                Else
                    'Okay we want to start a new interval now.
                    If fractionAlongIntersect1 > 0 AndAlso fractionAlongIntersect1 < 1 Then
                        'we make an open interval if end is in this segment
                        'as we are not inside right now.
                        Dim start As Double = seg2.Length * fractionAlongIntersect1
                        If i <> 0 Then start += cumulativeLength(i - 1)
                        runningLength = start
                        startNew = True
                    End If
                    If fractionAlongIntersect2 > 0 AndAlso fractionAlongIntersect2 < 1 Then
                        'We want to close an interval as fractionAlongIntersect1 is NaN
                        Dim close As Double = seg2.Length * fractionAlongIntersect2
                        If i <> 0 Then close += cumulativeLength(i - 1)
                        intervals.Add(New Tuple(Of Double, Double)(runningLength, close))
                        startNew = False
                    End If
                End If

            End If 'success
        Next
        ' An interval still open at the end runs to the end of the polyline.
        If startNew Then
            intervals.Add(New Tuple(Of Double, Double)(runningLength, polyline.Length))
        End If
        Return intervals
    End Function


    Public Overloads Function DiscretizeToPolygon(degree As Integer) As Polygon
        'Generate the radials

        Dim degreeStep As Single = CSng(2 * PI / degree)
        Dim currentDegree As Single = 0
        Dim ptms As New PointMs
        For i As Integer = 0 To degree - 1
            currentDegree += degreeStep
            ptms.Add(New PointM(Center.X + RadiusX * Cos(currentDegree), Center.Y + RadiusY * Sin(currentDegree)))
        Next
        Dim ply As Polygon = New Polygon(ptms).Rotate(AngleRotation, Me.Center)

        ' Halves are clipped against ModificationBoundingBox after rotation.
        If Me.Section = EllipseSection.Bottom OrElse Me.Section = EllipseSection.Top Then
            ply = GeoProcessing.IntersectPolygon(ply, ModificationBoundingBox, 1000)
        End If
        Return ply
    End Function 'DiscretizeToPolygon

    Public Overrides Function DiscretizeToPolygon() As Polygon
        ' Vertex count is the square root of 20 times the mean radius, with at least 8. Radii 10
        ' and 30 give 20 vertices; radius 1 gives 4, raised to 8.
        Dim degree As Integer = Math.Max(CInt(Math.Floor(Math.Sqrt((RadiusX + RadiusY) / 2 * 20))), 8)
        Return DiscretizeToPolygon(degree)
    End Function

    Public Sub ComputeProfiles(polylines As IList(Of Polyline), profiles() As Profile, zValue As Single, Optional tolerance As Double = 0)
    End Sub

    Public Function ComputeThetaFromChord(chord As SegmentM) As Double
        Dim ptM1 As PointM
        Dim percentAlong1 As Double
        Dim ptM2 As PointM
        Dim percentAlong2 As Double
        If IntersectsSegment(chord, ptM1, percentAlong1, ptM2, percentAlong2) = False Then
            Return Double.NaN 'No Intersection.
        End If
        ' Theta is the angle at the center between the two crossing points, in radians.
        Dim t As New Triangle(New Point(ptM1.X, ptM1.Y), New Point(ptM2.X, ptM2.Y), New Point(Me.Center.X, Me.Center.Y), 0)
        Return t.PtCThetaRadians
    End Function

    ''' <summary>
    ''' Assuming that this ellipse is a circle...
    ''' Finds the area of the portion of this circle cut off by the segment, called the minor segment.
    ''' </summary>
    Public Function ComputeAreaOfMinorSegmentFromChord(chord As SegmentM,
                                                       ByRef theta As Double) As Double
        If Me.RadiusX = RadiusY Then
            ' A NaN theta means compute it from the chord. Any other value is used as given and
            ' returned unchanged.
            If Double.IsNaN(theta) Then
                theta = ComputeThetaFromChord(chord)
            End If
            ' Circular segment area r^2 / 2 * (theta - sin theta). Example: r 2, theta pi/2 gives
            ' 2 * (1.5708 - 1) = 1.1416. A NaN theta from a missing chord crossing gives NaN.
            Return (0.5 * RadiusX ^ 2 * theta) - (0.5 * RadiusX ^ 2 * Sin(theta))
        Else
            Throw New NotImplementedException
        End If
    End Function

    Public Function ComputeArcPerimeterUsingChord(chord As SegmentM, ByRef theta As Double) As Double
        If Me.RadiusX = RadiusY Then
            If Double.IsNaN(theta) Then
                theta = ComputeThetaFromChord(chord)
            End If
            Return RadiusX * theta
        Else
            Throw New NotImplementedException
        End If
    End Function

    Public Overrides Function AvailablePlotOptions(debugMode As Boolean) As List(Of PlotOption)
        Return New List(Of PlotOption)
    End Function

    Public Overrides Function PlotFeature(raster As RasterM, g As IGraphics, symbology As Symbology, Optional plotOptions As PlotOptionCollection = Nothing) As Boolean
        'Only draw the points if at least part of it is in the visible extent.
        If Me.Intersects(raster.ComputeExtent) = False Then Return False
        ' Pixel rows grow downward, so (center X - radiusX, center Y + radiusY) is the upper-left
        ' corner of the unrotated box.
        Dim pt As Drawing.Point = raster.CreatePixelPoint(New PointM(Me.Center.X - Me.RadiusX, Me.Center.Y + Me.RadiusY))
        Dim centerPixel As Drawing.Point = raster.CreatePixelPoint(New Point(Me.Center.X, Me.Center.Y))
        ' Radii are rounded to whole cells, with at least 1, so tiny ellipses still draw 2 pixels
        ' across. CInt rounds halves to even: 3 / 2 = 1.5 becomes 2.
        Dim radX As Integer = CInt(Me.RadiusX / raster.CellSize)
        If radX = 0 Then radX = 1
        Dim width As Integer = radX * 2
        Dim radY As Integer = CInt(Me.RadiusY / raster.CellSize)
        If radY = 0 Then radY = 1
        Dim height As Integer = radY * 2
        ' Rotation is applied about the center pixel, by moving the origin there and back.
        g.TranslateTransform(centerPixel.X, centerPixel.Y) 'move coordinate system to center of ellipse
        'The angle of rotation is not in radians.
        g.RotateTransform(CSng(Me.AngleRotation))
        g.TranslateTransform(-centerPixel.X, -centerPixel.Y)
        If Me._ellipseSection = EllipseSection.All Then
            g.DrawEllipse(symbology.Pen, pt.X, pt.Y, width, height)
            g.FillEllipse(symbology.PolygonBrush, pt.X, pt.Y, width, height)
        ElseIf Me._ellipseSection = EllipseSection.Top Then
            ' GDI+ angles run clockwise from the x-axis in pixel space, so 180 to 360 is the upper
            ' half on screen.
            g.DrawArc(symbology.Pen, pt.X, pt.Y, width, height, 180, 180)
            g.FillPie(symbology.PolygonBrush, pt.X, pt.Y, width, height, 180, 180)
        ElseIf Me._ellipseSection = EllipseSection.Bottom Then
            g.DrawArc(symbology.Pen, pt.X, pt.Y, width, height, 0, 180)
            g.FillPie(symbology.PolygonBrush, pt.X, pt.Y, width, height, 0, 180)
        End If
        ' Resets every transform on g, not only the ones set here.
        g.ResetTransform()
        Return True
    End Function

    Public Overrides Function PlotFeatureWithTransform(raster As RasterM, g As IGraphics, symbology As Symbology, transform As Transform) As Boolean
        'Need to transform the ellipse before drawing it.
        Dim transformedCenter = Me.Center
        transform.TransformPointM(transformedCenter)
        Dim transformellipse As New Ellipse(transformedCenter, Me.RadiusX, Me.RadiusY, Me.AngleRotation, Me._ellipseSection)
        Return transformellipse.PlotFeature(raster, g, symbology, Nothing)
    End Function

    Public Overrides Function GetMutableView() As EditLayers.IEditableFeature
        Return New EllipseEditable(Me)
    End Function

    Public Overrides Function SetZAll(z As Double) As Feature
        ' Z and M live only on the center, which is the single vertex behind Count = 1.
        Return New Ellipse(New PointM(Me.Center.X, Me.Center.Y, z, Me.Center.M), Me.RadiusX, Me.RadiusY, Me.AngleRotation, Me.Section)
    End Function

    Public Overrides Function SetMAll(m As Double) As Feature
        Return New Ellipse(New PointM(Me.Center.X, Me.Center.Y, Me.Center.Z, m), Me.RadiusX, Me.RadiusY, Me.AngleRotation, Me.Section)
    End Function

    Public Overrides Function GetZPerVertex() As IList(Of Double)
        Return {Center.Z}
    End Function

    Public Overrides Function GetMPerVertex() As IList(Of Double)
        Return {Center.M}
    End Function

    Public Overrides Function SetZPerVertex(zs As IList(Of Double)) As Feature
        ' Only the first value is used.
        Return SetZAll(zs(0))
    End Function

    Public Overrides Function SetMPerVertex(ms As IList(Of Double)) As Feature
        Return SetMAll(ms(0))
    End Function
End Class
