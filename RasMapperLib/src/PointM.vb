''' <summary>
''' Represents a point with Double X and Y plus optional Z (elevation) and M (measure), where NaN
''' marks a coordinate as absent. Constructors and Assign overloads leave any unsupplied Z or M as
''' NaN, and HasZ, HasM, IsDefined and the NaN-aware equality rely on that convention. Alongside
''' construction and parsing it offers planar and 3D distances, proximity tests, and vector
''' arithmetic on all four components. The ToSString family writes the point as delimited text that
''' TryParse and Assign can read back. PlotGraphic draws the point onto a raster through IGraphic.
''' </summary>
<System.Diagnostics.DebuggerDisplay("({X}, {Y}, {Z}, {M})")> _
Public Structure PointM
    Implements IGraphic

    Public X As Double
    Public Y As Double
    ''' <summary>
    ''' NaN in Z or M means "not present"; HasZ, HasM and ToSString check for it rather than for
    ''' zero.
    ''' </summary>
    Public Z As Double
    Public M As Double

    Public Sub New(ByVal ax As Double, ByVal ay As Double)
        X = ax
        Y = ay
        Z = Double.NaN
        M = Double.NaN
    End Sub

    Public Sub New(ByVal pt2D As Point2Double)
        X = pt2D.X
        Y = pt2D.Y
        Z = Double.NaN
        M = Double.NaN
    End Sub

    ''' <summary>
    ''' Being widening, this lets a Point2Double be passed wherever a PointM is expected, with Z and
    ''' M left NaN.
    ''' </summary>
    Public Shared Widening Operator CType(ByVal pt2D As Point2Double) As PointM
        Return New PointM(pt2D)
    End Operator

    Public Sub New(ByVal ax As Double, ByVal ay As Double, ByVal az As Double)
        X = ax
        Y = ay
        Z = az
        M = Double.NaN
    End Sub

    Public Sub New(ByVal px As Double, ByVal py As Double, ByVal pz As Double, ByVal pm As Double)
        X = px
        Y = py
        Z = pz
        M = pm
    End Sub

    Public Sub Assign(ByVal ax As Double, ByVal ay As Double)
        X = ax
        Y = ay
        Z = Double.NaN
        M = Double.NaN
    End Sub

    Public Sub Assign(ByVal ax As Double, ByVal ay As Double, ByVal az As Double)
        X = ax
        Y = ay
        Z = az
        M = Double.NaN
    End Sub

    Public Sub Assign(ByVal px As Double, ByVal py As Double, ByVal pz As Double, ByVal pm As Double)
        X = px
        Y = py
        Z = pz
        M = pm
    End Sub

    Public Sub Assign(ByVal pointFeature As Point)
        Assign(pointFeature.X, pointFeature.Y, pointFeature.Z, pointFeature.M)
    End Sub

    ''' <summary>The point as the geospatial library's point (X and Y).</summary>
    Public Function Convert() As Geospatial.Vectors.Point
        Return New Geospatial.Vectors.Point(X, Y)
    End Function

    ''' <summary>An undefined (NaN) point, as Undefined.</summary>
    Public Shared Function NullPoint() As PointM
        Return Undefined()
    End Function

    ''' <summary>
    ''' Planar only; Z and M play no part.
    ''' </summary>
    Public Shared Function DistanceXY(a As PointM, b As PointM) As Double
        Return a.DistanceTo(b.X, b.Y)
    End Function

    ''' <summary>
    ''' True when X and Y each differ from the other point's by no more than tolerance; dx and dy
    ''' receive the two differences.
    ''' </summary>
    Public Function RoughlyEqualXY(other As PointM, tolerance As Double, Optional ByRef dx As Double = 0, Optional ByRef dy As Double = 0) As Boolean
        dx = System.Math.Abs(X - other.X)
        dy = System.Math.Abs(Y - other.Y)
        Return dx <= tolerance AndAlso dy <= tolerance
    End Function

    ''' <summary>The point as a Point feature.</summary>
    Public Function Point() As Point
        Return New Point(Me)
    End Function

    ''' <summary>
    ''' Double.Parse throws on a non-numeric field, and fewer than two fields throws when vals(1) is
    ''' read. With ';' as the delimiter, "1;2;3" gives Z = 3 and M = NaN, and fields past the fourth
    ''' are ignored.
    ''' </summary>
    Sub Assign(ByVal delimitedString As String, ByVal delimeter As Char)
        Dim vals As String() = delimitedString.Split(delimeter)
        Me.X = Double.Parse(vals(0))
        Me.Y = Double.Parse(vals(1))
        If vals.Length > 2 Then
            Me.Z = Double.Parse(vals(2))
        Else
            Me.Z = Double.NaN
        End If
        If vals.Length > 3 Then
            Me.M = Double.Parse(vals(3))
        Else
            Me.M = Double.NaN
        End If
    End Sub

    ''' <summary>
    ''' God Bless the trycast pattern.
    ''' </summary>
    Public Shared Function TryParse(ByVal commaDelimitedStr As String, ByRef point As PointM) As Boolean

        ' Only X and Y can make parsing fail; point is left untouched whenever False is returned.
        If String.IsNullOrEmpty(commaDelimitedStr) Then Return False
        Dim parts As String() = commaDelimitedStr.Split(","c)
        If parts.Length < 2 Then Return False
        Dim px As Double
        If Not Double.TryParse(parts(0), px) Then Return False
        Dim py As Double
        If Not Double.TryParse(parts(1), py) Then Return False
        Dim pz As Double
        ' A missing or unparseable Z or M becomes NaN instead of failing, so "1,2,abc,4" yields Z
        ' = NaN and M = 4.
        If parts.Length <= 2 OrElse Not Double.TryParse(parts(2), pz) Then pz = Double.NaN
        Dim pm As Double
        If parts.Length <= 3 OrElse Not Double.TryParse(parts(3), pm) Then pm = Double.NaN

        point = New PointM(px, py, pz, pm)
        Return True
    End Function

    Public Sub SetToNaN()
        X = Double.NaN
        Y = Double.NaN
        Z = Double.NaN
        M = Double.NaN
    End Sub

    Public Sub RemoveZM()
        Z = Double.NaN
        M = Double.NaN
    End Sub

    ''' <summary>
    ''' Because X and Y are NaN, IsDefined reports False and IsUndefined reports True for this
    ''' point.
    ''' </summary>
    Public Shared Function Undefined() As PointM
        Return New PointM(Double.NaN, Double.NaN)
    End Function

    ''' <summary>
    ''' Only X and Y are checked, so a point with NaN Z or M still counts as defined.
    ''' </summary>
    Public Function IsDefined() As Boolean
        If Double.IsNaN(X) OrElse Double.IsNaN(Y) Then
            Return False
        Else
            Return True
        End If
    End Function

    Public Function IsUndefined() As Boolean
        If Double.IsNaN(X) OrElse Double.IsNaN(Y) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' With = comparison NaN never equals NaN, so two New PointM(1, 2) points compare unequal here;
    ''' EqualXYZMWithNaN treats them as equal.
    ''' </summary>
    Public Function Equal(ByVal PointM As PointM) As Boolean
        If PointM.X = X AndAlso PointM.Y = Y AndAlso PointM.Z = Z AndAlso _
           PointM.M = M Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function EqualXY(ByVal PointM As PointM) As Boolean
        If X = PointM.X AndAlso Y = PointM.Y Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function EqualXYZ(ByVal ptm As PointM) As Boolean
        If X = ptm.X AndAlso Y = ptm.Y AndAlso Z = ptm.Z Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function EqualXYZMWithNaN(ByVal ptm As PointM) As Boolean
        If X = ptm.X AndAlso Y = ptm.Y Then
            If Me.Z = ptm.Z OrElse (Double.IsNaN(Z) AndAlso Double.IsNaN(ptm.Z)) Then
                If Me.M = ptm.M OrElse (Double.IsNaN(Me.M) AndAlso Double.IsNaN(ptm.M)) Then
                    Return True
                End If
            End If
        End If
        Return False
    End Function

    Public Function EqualXY(ByVal x1 As Double, ByVal y1 As Double) As Boolean
        If X = x1 AndAlso Y = y1 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Planar distance that ignores Z; DistanceZTo includes it.
    ''' </summary>
    Public Function DistanceTo(ByVal ptM As PointM) As Double
        Return ((ptM.X - X) ^ 2.0R + (ptM.Y - Y) ^ 2.0R) ^ 0.5R
    End Function

    Public Function DistanceTo(ByVal point As Point2Double) As Double
        Return Math.Sqrt((point.X - X) ^ 2.0R + (point.Y - Y) ^ 2.0R)
    End Function

    Public Function DistanceTo(ByVal px As Double, ByVal py As Double) As Double
        Return Math.Sqrt((px - X) ^ 2.0R + (py - Y) ^ 2.0R)
    End Function

    Public Function DistanceZTo(ByVal ptM As PointM) As Double
        Return DistanceZTo(ptM.X, ptM.Y, ptM.Z)
    End Function

    ''' <summary>
    ''' A NaN Z on either point makes the result NaN.
    ''' </summary>
    Public Function DistanceZTo(ByVal px As Double, ByVal py As Double, ByVal pz As Double) As Double
        Return Math.Sqrt((px - X) ^ 2.0R + (py - Y) ^ 2.0R + (pz - Z) ^ 2.0R)
    End Function

    ''' <summary>
    ''' Linear interpolation: t = 0 gives this point, t = 1 gives ptB, and from (0,0) to (10,4) t =
    ''' 0.25 gives (2.5,1). Values outside 0..1 extrapolate, and Z and M come back NaN.
    ''' </summary>
    Public Function AtFractionBetween(ByVal ptB As PointM, ByVal t As Double) As PointM
        Return New PointM(X + (ptB.X - X) * t, Y + (ptB.Y - Y) * t)
    End Function

    Public Function CloseTo(ByVal point As PointM, ByVal distance As Double) As Boolean
        Return CloseTo(point.X, point.Y, distance)
    End Function

    ''' <summary>
    ''' The per-axis checks reject cheaply before the radial test. From (0,0) to (3,4) with distance
    ''' 4, both axis differences pass but the length 5 fails.
    ''' </summary>
    Public Function CloseTo(ByVal px As Double, ByVal py As Double, ByVal distance As Double) As Boolean
        Dim distx As Double = Math.Abs(X - px)
        If distx > distance Then
            Return False
        End If
        Dim disty As Double = Math.Abs(Y - py)
        If disty > distance Then
            Return False
        End If
        If Math.Sqrt((distx ^ 2) + (disty ^ 2)) > distance Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' A rectangular tolerance with a separate limit per axis and no radial check.
    ''' </summary>
    Public Function CloseTo(ByVal px As Double, ByVal py As Double, ByVal distanceX As Double, ByVal distanceY As Double) As Boolean
        Dim distx As Double = Math.Abs(X - px)
        If (distx > distanceX) Then
            Return False
        End If
        Dim disty As Double = Math.Abs(Y - py)
        If (disty > distanceY) Then
            Return False
        End If
        Return True
    End Function

    Public Function HasZ() As Boolean
        Return Not Double.IsNaN(Z)
    End Function

    Public Function HasM() As Boolean
        Return Not Double.IsNaN(M)
    End Function

#Region "Vector Math Routines"

    ''' <summary>
    ''' Scales all four components, and NaN Z or M stays NaN.
    ''' </summary>
    Public Function Ratio(ByVal factor As Double) As PointM
        Return New PointM(X * factor, Y * factor, Z * factor, M * factor)
    End Function

    Function SwapZM() As PointM
        Return New PointM(X, Y, M, Z)
    End Function

    Function SetZ(ByVal newZ As Double) As PointM
        Return New PointM(X, Y, newZ, M)
    End Function

    Function SetM(ByVal newM As Double) As PointM
        Return New PointM(X, Y, Z, newM)
    End Function

    Public Function SetZM(ByVal newZ As Double, newM As Double) As PointM
        Return New PointM(X, Y, newZ, newM)
    End Function

    ''' <summary>
    ''' Gives the vector from this point to ptM (ptM minus Me), the reverse of Subtract.
    ''' </summary>
    Public Function Delta(ByVal ptM As PointM) As PointM
        Return New PointM( _
            (ptM.X - Me.X), _
            (ptM.Y - Me.Y), _
            (ptM.Z - Me.Z), _
            (ptM.M - Me.M))
    End Function

    Public Function Translate(ByVal deltaX As Double, ByVal deltaY As Double) As PointM
        Return New PointM( _
            X + deltaX, _
            Y + deltaY, _
        Me.Z, Me.M)
    End Function

    ''' <summary>
    ''' A NaN Z or M on either point carries NaN into the result.
    ''' </summary>
    Public Function Translate(ByVal delta As PointM) As PointM
        Return New PointM( _
            Me.X + delta.X, _
            Me.Y + delta.Y, _
            Me.Z + delta.Z, _
            Me.M + delta.M)
    End Function

    Public Function MidPoint(ByVal ptm As PointM) As PointM
        Return New PointM( _
            0.5R * (Me.X + ptm.X), _
            0.5R * (Me.Y + ptm.Y), _
            0.5R * (Me.Z + ptm.Z), _
            0.5R * (Me.M + ptm.M))
    End Function

    ''' <summary>
    ''' Draws only when the raster contains the point, converting world X and Y to a column and row
    ''' first; the return value reports whether anything was drawn.
    ''' </summary>
    Public Function PlotGraphic(ByVal raster As RasterM, ByVal g As System.Drawing.Graphics, _
                  ByVal symbology As Symbology) As Boolean Implements IGraphic.PlotGraphic

        If raster.Contains(Me) = True Then
            Dim col As Integer = raster.Col(Me.X)
            Dim row As Integer = raster.Row(Me.Y)
            symbology.PointSymbol.Plot(g, col, row)
            Return True
        End If

        Return False 'didn't plot

    End Function

    Public Function NegateXY() As PointM
        Return New PointM(-X, -Y, Z, M)
    End Function

    Function VectorLength() As Double
        Return ((Me.X ^ 2.0R) + (Me.Y ^ 2.0R)) ^ 0.5R
    End Function

    ''' <summary>
    ''' (3,4) gives (0.6,0.8). A zero-length vector gives (0,0) instead of dividing by zero, and Z
    ''' and M are set to 0, not NaN.
    ''' </summary>
    Function UnitVector() As PointM
        Dim Length As Double = Me.VectorLength()
        Dim dX, dY As Double
        If (Length > 0.0R) Then
            dX = Me.X / Length
            dY = Me.Y / Length
        Else
            dX = 0.0R
            dY = 0.0R
        End If
        Return New PointM(dX, dY, 0.0R, 0.0R)
    End Function

    Public Function UnitVectorZ() As PointM
        ' A NaN Z makes Length NaN, and since NaN > 0 is False, the result is the zero vector.
        Dim Length As Double = ((Me.X ^ 2.0R) + (Me.Y ^ 2.0R) + (Me.Z ^ 2.0R)) ^ 0.5R
        Dim dX, dY, dZ As Double
        If (Length > 0.0R) Then
            dX = Me.X / Length
            dY = Me.Y / Length
            dZ = Me.Z / Length
        Else
            dX = 0.0R
            dY = 0.0R
            dZ = 0.0R
        End If
        Return New PointM(dX, dY, dZ, 0.0R)
    End Function

    Function Add(ByVal vector As PointM) As PointM
        Return New PointM(X + vector.X, _
            Y + vector.Y, Z + vector.Z, M + vector.M)
    End Function

    Function Subtract(ByVal vector As PointM) As PointM
        Return New PointM(X - vector.X, _
            Y - vector.Y, Z - vector.Z, M - vector.M)
    End Function

    ''' <summary>
    ''' Orders the three points by ascending Y with at most two swaps. For Y values a = 3, b = 1, c
    ''' = 2, the b &lt;= c &lt;= a branch swaps a and b and then b and c, giving 1, 2, 3.
    ''' </summary>
    Public Shared Sub Sort3PointsByY(ByRef a As PointM, ByRef b As PointM, ByRef c As PointM)
        If a.Y <= b.Y AndAlso b.Y <= c.Y Then
            Exit Sub
        ElseIf (a.Y <= c.Y) AndAlso (c.Y <= b.Y) Then
            PointM.Swap(b, c)
        ElseIf (b.Y <= a.Y) AndAlso (a.Y <= c.Y) Then
            PointM.Swap(a, b)
        ElseIf (b.Y <= c.Y) AndAlso (c.Y <= a.Y) Then
            PointM.Swap(a, b)
            PointM.Swap(b, c)
        ElseIf (c.Y <= a.Y) AndAlso (a.Y <= b.Y) Then
            PointM.Swap(a, b)
            PointM.Swap(a, c)
        Else
            PointM.Swap(a, c)
        End If
    End Sub

    Public Shared Sub Swap(ByRef a As PointM, ByRef b As PointM)
        Dim oldA As PointM = a
        a = b
        b = oldA
    End Sub

#End Region

    Public Overrides Function ToString() As String
        Return Me.ToCSString()
    End Function

    Public Function ToCSString() As String
        Return Me.ToSString(",", "", "")
    End Function

    Public Function ToCSString(ByVal xyFormat As String, ByVal zmFormat As String) As String
        Return Me.ToSString(",", xyFormat, zmFormat)
    End Function

    Public Function ToSSString() As String
        Return Me.ToSString(" ", "", "")
    End Function

    Public Function ToSSString(ByVal xyFormat As String, ByVal zmFormat As String) As String
        Return Me.ToSString(" ", xyFormat, zmFormat)
    End Function

    Public Function ToTabSString() As String
        Return Me.ToSString(vbTab, "", "")
    End Function

    ''' <summary>
    ''' Z and M are written only when present and requested. When M is written without Z, an empty
    ''' field keeps M in fourth place, so (1,2,NaN,5) with "," gives "1,2,,5", which TryParse reads
    ''' back as Z = NaN and M = 5.
    ''' </summary>
    Public Function ToSString(ByVal seperatorCharacter As String, ByVal xyFormat As String, ByVal zmFormat As String, Optional includeZ As Boolean = True, Optional includeM As Boolean = True) As String

        ' An empty format string gives Double's default formatting.
        Dim text As String = Me.X.ToString(xyFormat) & seperatorCharacter & Me.Y.ToString(xyFormat)
        Dim Zset As Boolean = False
        If Me.HasZ Then
            If includeZ Then 'print z or print nothing depending on if it contains Z or not
                text &= seperatorCharacter & Me.Z.ToString(zmFormat)
                Zset = True
            End If
        End If

        If Me.HasM Then
            If includeM Then 'print m or it's nothing depending on if it has M or not
                If Not Zset Then text &= seperatorCharacter 'if we didn't print out the Z value then we need to add an empty string before the M value
                text &= seperatorCharacter & Me.M.ToString(zmFormat)
            End If
        End If

        Return text

    End Function
    ''' <summary>
    ''' Usable as a sort comparison on M; when either M is NaN both tests are False, so the result
    ''' is 1.
    ''' </summary>
    Public Shared Function CompareM(a As PointM, b As PointM) As Integer
        If (a.M < b.M) Then Return -1
        If (a.M = b.M) Then Return 0
        Return 1
    End Function

    ''' <summary>
    ''' Same pattern as CompareM, applied to Z.
    ''' </summary>
    Public Shared Function CompareZ(a As PointM, b As PointM) As Integer
        If (a.Z < b.Z) Then Return -1
        If (a.Z = b.Z) Then Return 0
        Return 1
    End Function

End Structure
