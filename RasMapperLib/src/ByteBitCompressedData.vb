''' <summary>
''' Holds what ByteBitArray needs to rebuild itself: the count of set bits, the bit length and the
''' Deflate-compressed bytes.
''' </summary>
Public Class ByteBitCompressedData

#Region "members"

    Public CountOn As Integer
    Public Length As Integer
    Public CompressedBytes As Byte()


#End Region

#Region "properties"
#End Region

#Region "methods"

    Public Sub New(ByVal countOn As Integer, ByVal length As Integer, ByVal compressedBytes As Byte())
        Me.CountOn = countOn
        Me.Length = length
        Me.CompressedBytes = compressedBytes
    End Sub

#End Region

End Class
