' Typed read helpers for DataTable cells, addressed by row position and by column name or index,
' plus a writer that can set read-only columns. Most getters turn a null or DBNull cell into a
' fallback and otherwise convert the stored object with the matching VB conversion. Empty cells
' therefore never throw, while a value of the wrong kind raises a conversion exception. GetString
' and GetObject instead return Nothing for a value of another type.
Imports System.Runtime.CompilerServices

Friend Module DataTableExtensions

    ''' <summary>
    ''' A read-only column is made writable just long enough to store the value, then locked again.
    ''' </summary>
    <Extension>
    Public Sub Write(ByVal dt As DataTable, ByVal rowIdx As Integer, ByVal colIdx As Integer, ByVal value As Object)
        If dt.Columns(colIdx).ReadOnly Then
            dt.Columns(colIdx).ReadOnly = False
            dt.Rows(rowIdx).Item(colIdx) = value
            dt.Columns(colIdx).ReadOnly = True
        Else
            dt.Rows(rowIdx).Item(colIdx) = value
        End If
    End Sub


    ''' <summary>
    ''' A column name missing from the table gives IndexOf -1, which the index overload maps to
    ''' fallback.
    ''' </summary>
    <Extension>
    Public Function GetString(ByVal dt As DataTable, ByVal fid As Integer, ByVal colName As String, Optional ByVal fallback As String = "") As String
        Return dt.GetString(fid, dt.Columns.IndexOf(colName), fallback)
    End Function

    <Extension>
    Public Function GetString(ByVal dt As DataTable, ByVal fid As Integer, ByVal colIndex As Integer, Optional ByVal fallback As String = "") As String
        If colIndex = -1 Then Return fallback
        Dim value As Object = dt.Rows(fid).Item(colIndex)
        If value Is Nothing OrElse IsDBNull(value) Then
            Return fallback
        Else
            ' A non-string value yields Nothing, not its text and not fallback.
            Return TryCast(value, String)
        End If
    End Function

    ''' <summary>
    ''' The object in the cell as T; Nothing for an empty (DBNull) cell or another type.
    ''' </summary>
    <Extension>
    Public Function GetObject(Of T As Class)(ByVal dt As DataTable, ByVal fid As Integer, ByVal colName As String) As T
        Dim value As Object = dt.Rows(fid).Item(colName)
        If IsDBNull(value) Then Return Nothing
        Return TryCast(value, T)
    End Function

    ''' <summary>
    ''' Empty cells read as False. Otherwise CBool applies, so a number 0 is False and any other
    ''' number is True.
    ''' </summary>
    <Extension>
    Public Function GetBoolean(ByVal dt As DataTable, ByVal fid As Integer, ByVal colName As String) As Boolean
        Dim boolObject As Object = dt.Rows(fid).Item(colName)
        If IsDBNull(boolObject) OrElse boolObject Is Nothing Then
            Return False
        Else
            Return CBool(boolObject)
        End If
    End Function

    ''' <summary>
    ''' fallback defaults to NaN, so an empty cell stays distinguishable from a stored zero.
    ''' </summary>
    <Extension>
    Public Function GetSingle(ByVal dt As DataTable, ByVal fid As Integer, ByVal colName As String, Optional ByVal fallback As Single = Single.NaN) As Single
        Dim flo As Object = dt.Rows(fid).Item(colName)
        If (flo Is Nothing OrElse IsDBNull(flo)) Then
            Return fallback
        Else
            Return CSng(flo)
        End If
    End Function

    <Extension>
    Public Function GetSingle(ByVal dt As DataTable, ByVal fid As Integer, ByVal colIdx As Integer, Optional ByVal fallback As Single = Single.NaN) As Single
        Dim flo As Object = dt.Rows(fid).Item(colIdx)
        If (flo Is Nothing OrElse IsDBNull(flo)) Then
            Return fallback
        Else
            Return CSng(flo)
        End If
    End Function

    ''' <summary>
    ''' An empty cell gives a point with both coordinates NaN rather than the origin.
    ''' </summary>
    <Extension>
    Public Function GetPoint2D(ByVal dt As DataTable, ByVal fid As Integer, ByVal colName As String) As Point2D
        Dim dblPoint2D As Object = dt.Rows(fid).Item(colName)
        If (dblPoint2D Is Nothing OrElse IsDBNull(dblPoint2D)) Then
            Return New Point2D(Single.NaN, Single.NaN)
        Else
            Return CType(dblPoint2D, Point2D)
        End If
    End Function

    ''' <summary>
    ''' CInt rounds fractional values to the nearest integer with halves going to even, so 2.5
    ''' becomes 2 and 3.5 becomes 4.
    ''' </summary>
    <Extension>
    Public Function GetInteger(ByVal dt As DataTable, ByVal fid As Integer, ByVal colName As String, Optional ByVal fallback As Integer = 0) As Integer
        Dim iObj As Object = dt.Rows(fid).Item(colName)
        If (iObj Is Nothing OrElse IsDBNull(iObj)) Then
            Return fallback
        Else
            Return CInt(iObj)
        End If
    End Function

    ''' <summary>
    ''' fallback defaults to NaN, so an empty cell stays distinguishable from a stored zero.
    ''' </summary>
    <Extension>
    Public Function GetDouble(ByVal dt As DataTable, ByVal fid As Integer, ByVal colName As String, Optional ByVal fallback As Double = Double.NaN) As Double
        Dim obj As Object = dt.Rows(fid).Item(colName)
        If (obj Is Nothing OrElse IsDBNull(obj)) Then
            Return fallback
        Else
            Return CDbl(obj)
        End If
    End Function

End Module
