''' <summary>
''' This structure allows for 2 single data types (x,y) to be transferred and stored.
''' </summary>
Public Structure Point2D
#Region "members"
    Public X As Single
    Public Y As Single
#End Region

#Region "methods"
    ''' <summary>
    ''' Create a new Point2D structure from float (single) types.
    ''' </summary>
    ''' <param name="x"></param>
    ''' <param name="y"></param>
    Public Sub New(ByVal x As Single, ByVal y As Single)
        Me.X = x
        Me.Y = y
    End Sub

    ''' <summary>
    ''' Create a new Point2D structure from strings.
    ''' </summary>
    ''' <param name="commaDelimitedString"></param>
    Public Sub New(ByVal commaDelimitedString As String)
        Me.New(commaDelimitedString, ","c)
    End Sub

    ''' <summary>
    ''' Create a new Point2D structure from a delimited string.
    ''' </summary>
    ''' <param name="delimitedString"></param>
    ''' <param name="delimeter"></param>
    Public Sub New(ByVal delimitedString As String, ByVal delimeter As Char)
        ' Parts beyond the second are ignored, e.g. "1,2,3" gives (1,2).
        Dim sa As String() = delimitedString.Split(delimeter)
        ' A missing or unparsable part becomes NaN rather than 0, e.g. "3.5,abc" gives X=3.5,
        ' Y=NaN.
        If sa.Count < 1 OrElse Not Single.TryParse(sa(0), Me.X) Then Me.X = Single.NaN
        If sa.Count < 2 OrElse Not Single.TryParse(sa(1), Me.Y) Then Me.Y = Single.NaN
    End Sub

    ''' <summary>
    ''' Set the x,y of this 2D point to undefined
    ''' </summary>
    Public Sub SetToUndefined()
        Me.X = Single.NaN
        Me.Y = Single.NaN
    End Sub

    Public Function IsUndefined() As Boolean
        ' A single NaN coordinate is enough to count as undefined.
        If Single.IsNaN(Me.X) OrElse Single.IsNaN(Me.Y) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Returns a comma delimited string of x,y values of the 2D point.
    ''' </summary>
    ''' <param name="xFormat"></param>
    ''' <param name="yFormat"></param>
    ''' <returns></returns>
    Public Function ConvertToCSV(Optional ByVal xFormat As String = "", Optional ByVal yFormat As String = "") As String
        ' Empty formats fall back to the general numeric format.
        Return Me.X.ToString(xFormat) & "," & Me.Y.ToString(yFormat)
    End Function

    ''' <summary>
    ''' Checks the x,y values of self with the test point to see if they are equal.
    ''' </summary>
    ''' <param name="pt"></param>
    ''' <returns></returns>
    Public Function Equal(ByVal pt As Point2D) As Boolean
        ' Exact comparison with no tolerance; NaN never equals NaN, so an undefined point is never
        ' Equal to anything.
        If Me.X = pt.X AndAlso Me.Y = pt.Y Then Return True
        Return False
    End Function
    ''' <summary>
    ''' Checks the x,y values of self with the test x,y values to see if they are equal.
    ''' </summary>
    ''' <param name="ax"></param>
    ''' <param name="ay"></param>
    ''' <returns></returns>
    Public Function Equal(ByVal ax As Single, ByVal ay As Single) As Boolean
        If Me.X = ax AndAlso Me.Y = ay Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Compute the distance between points.
    ''' </summary>
    ''' <param name="point"></param>
    ''' <returns></returns>
    Public Function DistanceTo(ByVal point As Point2D) As Single
        ' Computed in Double and narrowed to Single on return, e.g. (0,0) to (3,4) gives 5.
        Return System.Math.Sqrt((point.X - Me.X) ^ 2 + (point.Y - Me.Y) ^ 2)
    End Function

    ''' <summary>
    ''' Compare the X values of 2 points
    ''' </summary>
    ''' <param name="a"></param>
    ''' <param name="b"></param>
    ''' <returns></returns>
    Public Shared Function CompareX(a As Point2D, b As Point2D) As Integer
        ' If either X is NaN both tests fail and 1 is returned.
        If a.X < b.X Then Return -1
        If a.X = b.X Then Return 0
        Return 1
    End Function

    ''' <summary>
    ''' Compare the Y values of 2 points
    ''' </summary>
    ''' <param name="a"></param>
    ''' <param name="b"></param>
    ''' <returns></returns>
    Public Shared Function CompareY(a As Point2D, b As Point2D) As Integer
        ' If either Y is NaN both tests fail and 1 is returned.
        If a.Y < b.Y Then Return -1
        If a.Y = b.Y Then Return 0
        Return 1
    End Function

    Public Overrides Function ToString() As String
        Return Me.ConvertToCSV()
    End Function
#End Region

End Structure
