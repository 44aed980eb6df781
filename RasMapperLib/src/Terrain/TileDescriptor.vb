' Identifies a tile by file name, level and tile index, with value equality so that equal
' descriptors match as dictionary or set keys.
Namespace Terrain
    Public Class TileDescriptor
        Private _filename As String
        Private _level As Int32
        Private _tileidx As Int32
        Public Sub New(filename As String, level As Int32, tileidx As Int32)
            _filename = filename
            _level = level
            _tileidx = tileidx
        End Sub
#Region "Generated equality code"
        Public Overrides Function GetHashCode() As Int32
            ' Combined in Int64 so the 17/23 scheme cannot overflow, then masked to 31 bits so
            ' that CInt always gets a non-negative Int32 value.
            Dim hash As Int64 = 17
            hash = hash * 23 + _filename.GetHashCode
            hash = hash * 23 + _level.GetHashCode
            hash = hash * 23 + _tileidx.GetHashCode
            Return CInt(hash And &H7FFFFFFFL)
        End Function

        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            ' The runtime types must match exactly, so a subclass instance never equals a base
            ' instance.
            If obj Is Nothing OrElse Not Me.GetType() Is obj.GetType() Then
                Return False
            End If
            Dim other As TileDescriptor = DirectCast(obj, TileDescriptor)
            Return other._filename = _filename AndAlso other._level = _level AndAlso other._tileidx = _tileidx
        End Function
#End Region
    End Class
End Namespace
