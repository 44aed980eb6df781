''' <summary>
''' Point4D object.
''' </summary>
''' <remarks></remarks>
Public Class Point4D

#Region " Class Data "

    ''' <summary>
    ''' X coordinate
    ''' </summary>
    ''' <remarks></remarks>
    Public X As Single
    ''' <summary>
    ''' Y coordinate
    ''' </summary>
    ''' <remarks></remarks>
    Public Y As Single
    ''' <summary>
    ''' Z cooredinate
    ''' </summary>
    ''' <remarks></remarks>
    Public Z As Single
    ''' <summary>
    ''' M coordinate
    ''' </summary>
    ''' <remarks></remarks>
    Public M As Single

#End Region

    ''' <summary>
    ''' Creates a new Point4D object,
    ''' </summary>
    ''' <param name="x">X coordinate</param>
    ''' <param name="y">Y coordinate</param>
    ''' <param name="z">Z coordinate</param>
    ''' <param name="m">M coordinate</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal x As Single, ByVal y As Single, ByVal z As Single, ByVal m As Single)
        Me.X = x
        Me.Y = y
        Me.Z = z
        Me.M = m
    End Sub

    ''' <summary>
    ''' Creates a new Point4D object from a comma delimited string.
    ''' </summary>
    ''' <param name="commaDelimitedString">Comma delimited string.  
    ''' Format:  "6.1, 42.4, 320.2, 5.0"</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal commaDelimitedString As String)
        Me.New(commaDelimitedString, ","c)
    End Sub

    ''' <summary>
    ''' Creates a new Point4D object from a delimited string.
    ''' </summary>
    ''' <param name="delimitedString">Comma delimited string.  Format:  "6.1, 42.4, 320.2, 5.0"</param>
    ''' <param name="delimeter">Delimeter to use when splitting the string.</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal delimitedString As String, ByVal delimeter As Char)
        ' A Nothing string throws here. Fields past the fourth are ignored.
        Dim s() As String = delimitedString.Split(delimeter)

        ' A missing or unparsable field becomes NaN rather than failing. For example, "1,2,3"
        ' gives X=1, Y=2, Z=3 and M=NaN, and IsUndefined then reports the point as undefined.
        ' TryParse uses the current culture and accepts spaces around each number, so "6.1,
        ' 42.4" still parses. A culture whose decimal separator is a comma conflicts with the
        ' comma delimiter.
        If s.Count() < 1 OrElse Not Single.TryParse(s(0), Me.X) Then Me.X = Single.NaN
        If s.Count() < 2 OrElse Not Single.TryParse(s(1), Me.Y) Then Me.Y = Single.NaN
        If s.Count() < 3 OrElse Not Single.TryParse(s(2), Me.Z) Then Me.Z = Single.NaN
        If s.Count() < 4 OrElse Not Single.TryParse(s(3), Me.M) Then Me.M = Single.NaN
    End Sub

#Region " Functions "

    ''' <summary>
    ''' Converts the point to NaN.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SetToUndefined()
        X = Single.NaN
        Y = Single.NaN
        Z = Single.NaN
        M = Single.NaN
    End Sub

    ''' <summary>
    ''' Determines wether the point is undefined.
    ''' </summary>
    ''' <returns>True if the point is undefined (NaN). False is the point is defined (has actual numbers).</returns>
    ''' <remarks></remarks>
    Public Function IsUndefined() As Boolean
        ' Any single NaN ordinate, M included, makes the whole point undefined.
        If Single.IsNaN(Me.X) OrElse Single.IsNaN(Me.Y) OrElse Single.IsNaN(Me.Z) OrElse Single.IsNaN(Me.M) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    '''  Converts the point to a comma separated value (CSV) string.
    ''' </summary>
    ''' <param name="xFormat">Format to use for the X ordinate.</param>
    ''' <param name="yFormat">Format to use for the Y ordinate.</param>
    ''' <param name="zFormat">Format to use for the Z ordinate.</param>
    ''' <param name="mFormat">Format to use for the M ordinate.</param>
    ''' <returns>String representation of the point.  Uses "R" to represent x and y ordinates
    ''' if no format provided.</returns>
    Public Function ConvertToCSV(Optional ByVal xFormat As String = "", Optional ByVal yFormat As String = "", Optional ByVal zFormat As String = "", Optional ByVal mFormat As String = "") As String
        ' Empty formats give the general format. Numbers use the current culture, and no
        ' spaces are written around the commas.
        Return Me.X.ToString(xFormat) & "," & Me.Y.ToString(yFormat) & "," & Me.Z.ToString(zFormat) & "," & Me.M.ToString(mFormat)
    End Function

    ''' <summary>
    '''  Tests if the passed in point is equal to this.
    ''' </summary>
    ''' <param name="pt">Point to compare.</param>
    ''' <returns>True if X, Y and Z are equal.  False otherwise.</returns>
    ''' <remarks></remarks>
    Public Function Equal(ByVal pt As Point4D) As Boolean
        ' M is not compared. NaN never equals anything, so an undefined point is not Equal
        ' even to itself. pt must not be Nothing.
        If Me.X = pt.X AndAlso Me.Y = pt.Y AndAlso Me.Z = pt.Z Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    '''  Returns the distance between this and point.
    ''' </summary>
    ''' <param name="point">Point to calculate distance to.</param>
    ''' <returns>Cartesian distance between this and point</returns>
    ''' <remarks></remarks>
    Public Function DistanceToXY(ByVal point As Point4D) As Single
        ' Z and M are ignored, and the Double result is narrowed to Single. Example: (0,0) to
        ' (3,4) gives 5.
        Return Math.Sqrt((point.X - X) ^ 2 + (point.Y - Y) ^ 2)
    End Function

    ''' <summary>
    '''  Compares the x ordinate of two points.
    ''' </summary>
    ''' <param name="a">First Point4D object.</param>
    ''' <param name="b">Second Point4D object.</param>
    ''' <returns>-1:  If (a @lt; b)
    ''' <para>0:  If (a = b)</para><para>1:  If (a @gt; b)</para></returns>
    Public Shared Function CompareX(ByVal a As Point4D, ByVal b As Point4D) As Integer
        ' A NaN in either X falls through both tests and returns 1 in both argument orders, so
        ' lists sorted with this should hold no NaN X. CompareY, CompareZ and CompareM behave
        ' the same way for their ordinate.
        If (a.X < b.X) Then
            Return -1
        ElseIf (a.X = b.X) Then
            Return 0
        Else
            Return 1
        End If
    End Function

    ''' <summary>
    '''  Compares the y ordinate of two points.
    ''' </summary>
    ''' <param name="a">First Point4D object.</param>
    ''' <param name="b">Second Point4D object.</param>
    ''' <returns>
    ''' -1:  If (a @lt; b)
    ''' <para>0:  If (a = b)</para>
    ''' <para>1:  If (a @gt; b)</para></returns>
    Public Shared Function CompareY(ByVal a As Point4D, ByVal b As Point4D) As Integer
        If (a.Y < b.Y) Then
            Return -1
        ElseIf (a.Y = b.Y) Then
            Return 0
        Else
            Return 1
        End If
    End Function

    ''' <summary>
    '''  Compares the z ordinate of two points.
    ''' </summary>
    ''' <param name="a">First Point4D object.</param>
    ''' <param name="b">Second Point4D object.</param>
    ''' <returns>
    ''' -1:  If (a @lt; b)
    ''' <para>0:  If (a = b)</para>
    ''' <para>1:  If (a @gt; b)</para></returns>
    Public Shared Function CompareZ(ByVal a As Point4D, ByVal b As Point4D) As Integer
        If (a.Z < b.Z) Then
            Return -1
        ElseIf (a.Z = b.Z) Then
            Return 0
        Else
            Return 1
        End If
    End Function

    ''' <summary>
    '''  Compares the m ordinate of two points.
    ''' </summary>
    ''' <param name="a">First Point4D object.</param>
    ''' <param name="b">Second Point4D object.</param>
    ''' <returns>
    ''' -1:  If (a @lt; b)
    ''' <para>0:  If (a = b)</para>
    ''' <para>1:  If (a @gt; b)</para></returns>
    Public Shared Function CompareM(ByVal a As Point4D, ByVal b As Point4D) As Integer
        If (a.M < b.M) Then
            Return -1
        ElseIf (a.M = b.M) Then
            Return 0
        Else
            Return 1
        End If
    End Function

#End Region

    Public Overrides Function ToString() As String
        ' This is the same text as ConvertToCSV with default formats. The string constructor
        ' reads it back in the same culture, within the precision of the general format.
        Return Me.ConvertToCSV()
    End Function

End Class
