' Packs a fixed-length bit set into bytes, with bit index mod 8 inside byte index \ 8. It keeps a
' running count of true bits and can round-trip through ByteBitCompressedData as
' Deflate-compressed bytes. The count is restored from the stored data rather than recounted.
Imports System.IO

Public Class ByteBitArray

#Region "members"
    ''' <summary>
    ''' After SetAll(True) the padding bits past _length are also set, but the count stays equal to
    ''' _length.
    ''' </summary>
    Private _countOn As Integer = 0
    Private _length As Integer
    Private _array As Byte()
#End Region

#Region "methods"
    Public Sub New(ByVal length As Integer)
        _length = length
        ' A length of 20 gives Ceiling(2.5) = 3 bytes, which is then raised to the minimum of 4.
        Dim arrayLength As Integer = System.Math.Ceiling(_length / 8)
        If (arrayLength < 4) Then ' always use at least 4 bytes, so deflator doesn't go crazy
            arrayLength = 4
        End If
        _array = New Byte(arrayLength - 1) {}
    End Sub

    Public Sub New(ByVal cd As ByteBitCompressedData)
        Me.New(cd.Length)
        ' The count is taken from the stored data; Item and SetAll keep it current afterwards.
        _countOn = cd.CountOn
        Using inputStream As New MemoryStream(cd.CompressedBytes)
            Using ds As New IO.Compression.DeflateStream(inputStream, IO.Compression.CompressionMode.Decompress)
                Dim offset As Integer = 0
                Dim bytesRead As Integer
                ' A Deflate read may return fewer bytes than requested, so reading continues until
                ' the buffer is full or the stream ends.
                Do
                    bytesRead = ds.Read(_array, offset, _array.Count - offset)
                    offset += bytesRead
                Loop While bytesRead > 0 AndAlso offset < _array.Count
            End Using
        End Using
    End Sub

    Public Function CompressedData() As ByteBitCompressedData
        Dim localArray As Byte()
        Using ms As New MemoryStream()
            ' Passing leaveOpen True keeps ms usable after disposing the DeflateStream, which
            ' flushes the final compressed block before ms.Length is read.
            Using ds As New IO.Compression.DeflateStream(ms, IO.Compression.CompressionMode.Compress, True)
                ds.Write(_array, 0, _array.Length)
            End Using
            ReDim localArray(ms.Length - 1)
            ' GetBuffer can be longer than the written data, so only ms.Length bytes are copied.
            System.Buffer.BlockCopy(ms.GetBuffer(), 0, localArray, 0, localArray.Count)
        End Using
        Return New ByteBitCompressedData(_countOn, _length, localArray)
    End Function

    Public ReadOnly Property CountOn() As Integer
        Get
            Return _countOn
        End Get
    End Property

    Default Public Property Item(ByVal index As Integer) As Boolean
        Get
            If index < 0 OrElse index >= _length Then Throw New ArgumentOutOfRangeException("index")
            ' For index 10, the bit is in byte 1 under mask 1 << 2 = 4.
            Return (_array(index \ 8) And (1 << (index Mod 8))) <> 0
        End Get
        Set(ByVal value As Boolean)
            If index < 0 OrElse index >= _length Then Throw New ArgumentOutOfRangeException("index")
            ' The count changes only when the bit actually flips, so setting the same value twice
            ' leaves it unchanged.
            If Me.Item(index) <> value Then _countOn += If(value, 1, -1)
            If value Then
                _array(index \ 8) = _array(index \ 8) Or (1 << (index Mod 8))
            Else
                _array(index \ 8) = _array(index \ 8) And Not (1 << (index Mod 8))
            End If
        End Set
    End Property

    Public Sub SetAll(ByVal value As Boolean)
        Dim b As Byte
        If value = True Then
            b = Byte.MaxValue
        Else
            b = Byte.MinValue
        End If
        For i As Integer = 0 To _array.Count() - 1
            _array(i) = b
        Next
        _countOn = If(value, _length, 0)
    End Sub

#End Region

End Class
