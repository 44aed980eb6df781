''' <summary>
''' Holds a planar point as Decimal X and Y, built from Decimal or Double values or from the other
''' point types. Distances stay in Decimal throughout: DistanceTo takes the differences,
''' DecimalLength squares and sums them, and DecimalSQRT roots the sum with Newton steps.
''' </summary>
<System.Diagnostics.DebuggerDisplay("({X}, {Y}, {Z}, {M})")> _
Public Structure BigPointM
    Public X, Y As Decimal
    Public Sub New( _
            ByVal ax As Decimal, _
            ByVal ay As Decimal)
        Me.X = ax
        Me.Y = ay
    End Sub
    Public Sub New( _
         ByVal ax As Double, _
         ByVal ay As Double)
        Me.X = CDec(ax)
        Me.Y = CDec(ay)
    End Sub
	Public Sub New(ByVal pt2D As Point2Double) 
		Me.New(pt2D.X, pt2D.Y)
	End Sub
    Public Sub New(ByVal ptm As PointM)
        Me.New(ptm.X, ptm.Y)
    End Sub
    Public Function DistanceTo(ByVal ptB As BigPointM) As Decimal
        Return DistanceTo( _
            ptB.X, ptB.Y)
    End Function
    Public Function DistanceTo( _
            ByVal ax As Decimal, _
            ByVal ay As Decimal) As Decimal
        Dim dX As Decimal = (Me.X - ax)
        Dim dY As Decimal = (Me.Y - ay)
        Return DecimalLength(dX, dY)
    End Function
    Public Function CloseTo( _
            ByVal point As BigPointM, _
            ByVal distance As Decimal) As Boolean
        Return CloseTo( _
            point.X, point.Y, distance)
    End Function
    Public Function CloseTo( _
            ByVal px As Decimal, _
            ByVal py As Decimal, _
            ByVal distance As Decimal) As Boolean
        ' A point is rejected as soon as one axis difference alone exceeds distance, so the square
        ' root is only taken for points inside the square.
        Dim distx As Decimal = Math.Abs(Me.X - px)
        If distx > distance Then Return False
        Dim disty As Decimal = Math.Abs(Me.Y - py)
        If disty > distance Then Return False
        If DecimalLength(distx, disty) > distance Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Starts from the Double square root, then refines it with Newton steps. With epsilon 0, the
    ''' loop runs until two guesses are identical or alternate. A negative X makes the seed NaN, and CDec then
    ''' throws.
    ''' </summary>
    Public Shared Function DecimalSQRT( _
            ByVal X As Decimal, _
            Optional ByVal epsilon As Decimal = 0.0D) As Decimal
        ' For X = 9 the seed is 3 and the next guess is (3 + 9/3)/2 = 3, so the loop stops after
        ' one pass.
        Dim guess As Decimal = CDec(Math.Sqrt(CDbl(X)))
        Dim lastGuess As Decimal = 0.0D
        Dim olderGuess As Decimal = 0.0D
        Do
            olderGuess = lastGuess
            lastGuess = guess
            ' X = 0 gives a zero seed, and returning here keeps X / lastGuess from dividing by
            ' zero.
            If lastGuess = 0.0D Then Return 0D
            guess = (lastGuess + (X / lastGuess)) / 2
        Loop While (Math.Abs(lastGuess - guess) > epsilon) AndAlso guess <> olderGuess
        Return guess
    End Function
    Public Shared Function DecimalLength( _
            ByVal dx As Decimal, ByVal dy As Decimal) As Decimal
        ' Squaring throws OverflowException once a difference passes about 2.8E14, because Decimal
        ' tops out near 7.9E28.
        Dim XX As Decimal = dx * dx
        Dim YY As Decimal = dy * dy
        Return DecimalSQRT(XX + YY, 0.0D)
    End Function
End Structure
