Imports System.Runtime.InteropServices

<ComVisible(False)> _
Public Structure LineM
    Private _a As Double
    Private _b As Double
    Private _c As Double
    Private _distanceDenominator As Double

    ''' <summary>
    ''' Initialize line by two end coordinates
    ''' </summary>
    Sub New(ByVal x0 As Double, ByVal y0 As Double, ByVal x1 As Double, ByVal y1 As Double)
        Me.Assign(x0, y0, x1, y1)
        ' A and B are chosen so both end points satisfy Ax+By+C=0, e.g. (0,0)-(2,0) gives A=0,
        ' B=2, C=0.
        _a = y0 - y1
        _b = x1 - x0
        _c = -_a * x0 - _b * y0
        _distanceDenominator = Math.Sqrt(Math.Pow(_a, 2) + math.Pow(_b, 2))
    End Sub

    Public Sub Assign(ByVal A As PointM, ByVal B As PointM)
        Me.Assign(A.X, A.Y, B.X, B.Y)
    End Sub
    Public Sub Assign(ByVal x0 As Double, ByVal y0 As Double, ByVal x1 As Double, ByVal y1 As Double)
        _a = y0 - y1
        _b = x1 - x0
        _c = -_a * x0 - _b * y0
        ' Equals the length between the two points; it is zero when they coincide, so distances
        ' become NaN or Infinity.
        _distanceDenominator = Math.Sqrt(Math.Pow(_a, 2) + math.Pow(_b, 2))
    End Sub

    ''' <summary>
    ''' Define line by the equation Ax+By+C=0
    ''' </summary>
    Public ReadOnly Property A() As Double
        Get
            Return Me._a
        End Get
    End Property

    ''' <summary>
    ''' Define line by the equation Ax+By+C=0
    ''' </summary>
    Public ReadOnly Property B() As Double
        Get
            Return Me._b
        End Get
    End Property

    ''' <summary>
    ''' Define line by the equation Ax+By+C=0
    ''' </summary>
    Public ReadOnly Property C() As Double
        Get
            Return Me._c
        End Get
    End Property

    ''' <summary>
    ''' Is the line horizontal?
    ''' </summary>
    Public ReadOnly Property IsHorizontal() As Boolean
        Get
            ' Exact test; a nearly horizontal line reports False.
            Return Me._a = 0
        End Get
    End Property

    ''' <summary>
    ''' Is the line vertical?
    ''' </summary>
    Public ReadOnly Property IsVertical() As Boolean
        Get
            Return Me._b = 0
        End Get
    End Property


    ''' <summary>
    ''' Shortest distance from a point to the line
    ''' </summary>
    Public Function DistanceToPoint(ByVal point As Point) As Double
        Return DistanceToPoint(point.X, point.Y)
    End Function

    ''' <summary>
    ''' Shortest distance from a point to the line
    ''' </summary>
    Public Function DistanceToPoint(ByVal pt As PointM) As Double
        Return Me.DistanceToPoint(pt.X, pt.Y)
    End Function

    ''' <summary>
    ''' Shortest distance from a point to the line
    ''' </summary>
    Public Function DistanceToPoint(ByVal x As Double, ByVal y As Double) As Double
        ' Perpendicular distance, e.g. line (0,0)-(2,0) and point (1,3) give |6|/2 = 3.
        Return (Math.Abs(Me._a * x + Me._b * y + Me._c) / Me._distanceDenominator)
    End Function

    ''' <summary>
    ''' Defines a line as X = a + b*Y
    ''' </summary>
    Public Function X(ByVal y As Double) As Double
        ' A horizontal line has no single X for a given Y.
        If Me._a = 0 Then Return Double.NaN
        Return -(Me._b * y + Me.C) / Me._a
    End Function

    ''' <summary>
    ''' Defines a line as Y = a + b*X
    ''' </summary>
    Public Function Y(ByVal x As Double) As Double
        ' A vertical line has no single Y for a given X.
        If Me._b = 0 Then Return Double.NaN
        Return -(Me._a * x + Me.C) / Me._b
    End Function

    ''' <summary>
    ''' intersection of 2 lines
    ''' </summary>
    Public Shared Function LineLineIntersection(ByVal segA As SegmentM, ByVal segB As SegmentM) As PointM
        Dim result As New PointM()
        Dim A1 As Double = segA.DeltaX
        Dim B1 As Double = segA.DeltaY
        Dim A2 As Double = segB.DeltaX
        Dim B2 As Double = segB.DeltaY
        Dim detL1L2 As Double = A1 * B2 - B1 * A2
        Dim detL1 As Double = (segA.B.X * segA.A.Y - segA.B.Y * segA.A.X)
        Dim detL2 As Double = (segB.B.X * segB.A.Y - segB.B.Y * segB.A.X)
        ' When detL1L2 is zero the Double division yields Infinity or NaN rather than an
        ' exception.
        result.X = (detL1 * A2 - A1 * detL2) / detL1L2
        result.Y = (detL1 * B2 - B1 * detL2) / detL1L2
        Return result
    End Function

End Structure
