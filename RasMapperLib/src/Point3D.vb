Public Structure Point3D

    Public X As Single
    Public Y As Single
    Public Z As Single

    Public Sub New(ByVal x As Single, ByVal y As Single, ByVal z As Single)
        Me.X = x
        Me.Y = y
        Me.Z = z
    End Sub
    ''' <summary>
    ''' Generates a Point from a comma delimited string
    ''' </summary>
    ''' <param name="commaDelimitedString">String containing Point coordinates to be parsed with format "X, Y, Z"</param>
    Public Sub New(ByVal commaDelimitedString As String)
        Me.New(commaDelimitedString, ",")
    End Sub

    ''' <summary>
    ''' Generates a Point from a delimited string
    ''' </summary>
    ''' <param name="delimitedString">String containing Point coordinates to be parsed with format "X, Y, Z"</param>
    ''' <param name="delimeter">Char to use as Delimiter</param>
    Public Sub New(ByVal delimitedString As String, ByVal delimeter As Char)
        Dim values() As String = delimitedString.Split(delimeter)
        ' A failed TryParse leaves 0, so NaN is assigned after it. A missing or unreadable part
        ' marks the point undefined.
        If values.Count < 1 OrElse Single.TryParse(values(0), X) = False Then X = Single.NaN
        If values.Count < 2 OrElse Single.TryParse(values(1), Y) = False Then Y = Single.NaN
        If values.Count < 3 OrElse Single.TryParse(values(2), Z) = False Then Z = Single.NaN
    End Sub

    Public Sub SetToUndefined()
        X = Single.NaN
        Y = Single.NaN
        Z = Single.NaN
    End Sub
    Public Function IsUndefined() As Boolean
        If Single.IsNaN(X) OrElse Single.IsNaN(Y) OrElse Single.IsNaN(Z) Then Return True
        Return False
    End Function
    Public Function ConvertToCSV(Optional ByVal xFormat As String = "", Optional ByVal yFormat As String = "", Optional ByVal zFormat As String = "") As String
        Return X.ToString(xFormat) & "," & Y.ToString(yFormat) & "," & Z.ToString(zFormat)
    End Function

    Public Function Equal(ByVal pt As Point3D) As Boolean
        If X = pt.X AndAlso Y = pt.Y AndAlso Z = pt.Z Then Return True
        Return False
    End Function

    ''' <summary>
    ''' The Distance in the XY plane between this point and a second point
    ''' </summary>
    Public Function DistanceToXY(ByVal point As Point3D) As Single
        ' Z is ignored, and the Double from Math.Sqrt is narrowed to Single on return.
        Return Math.Sqrt((point.X - X) ^ 2 + (point.Y - Y) ^ 2)
    End Function

    Public Function Mid(ByVal point As Point3D) As Point3D
        Dim MX As Single = (X + point.X) * 0.5!
        Dim MY As Single = (Y + point.Y) * 0.5!
        Dim MZ As Single = (Z + point.Z) * 0.5!
        Return New Point3D(MX, MY, MZ)
    End Function

    Public Function PointAtY(ByVal point As Point3D, ByVal y As Single) As Point3D
        ' slope is the weight given to Me: 1 when y equals Me.Y, 0 when y equals point.Y. For Me
        ' (0,0,10) and point (10,10,20) at y 5, the weight is 0.5, giving (5, 5, 15). Equal Y on
        ' both points makes the result infinite or NaN, and a y outside the two points
        ' extrapolates.
        Dim slope As Single = (point.Y - y) / (point.Y - Me.Y)
        Dim px As Single = X * slope + point.X * (1.0! - slope)
        ' Y is set directly rather than interpolated, so it matches the request without rounding.
        Dim py As Single = y
        Dim pz As Single = Z * slope + point.Z * (1.0! - slope)
        Return New Point3D(px, py, pz)
    End Function

    ''' <summary>
    ''' NaN fails both tests, so it compares greater than any value, including another NaN.
    ''' </summary>
    Public Shared Function CompareX(ByVal a As Point3D, ByVal b As Point3D) As Integer
        If a.X < b.X Then Return -1
        If a.X = b.X Then Return 0
        Return 1
    End Function
    Public Shared Function CompareY(ByVal a As Point3D, ByVal b As Point3D) As Integer
        If a.Y < b.Y Then Return -1
        If a.Y = b.Y Then Return 0
        Return 1
    End Function
    Public Shared Function CompareZ(ByVal a As Point3D, ByVal b As Point3D) As Integer
        If a.Z < b.Z Then Return -1
        If a.Z = b.Z Then Return 0
        Return 1
    End Function

    Public Overrides Function ToString() As String
        Return ConvertToCSV()
    End Function

End Structure
