' Builds a SHA-256 digest over values fed through the Add overloads, each of which turns its input
' into raw bytes and appends them to _buffers. HashBytes concatenates the buffers in the order
' they were added and hashes the result, so the same values added in another order hash
' differently. Clear empties the list so an instance can be reused.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace Utility
    Public Class Hash
        Private _buffers As New List(Of Byte())
        Public Sub New()
            ' Creates empty buffer
        End Sub
        Public Shared Function HashEquals(hash1 As Byte(), hash2 As Byte()) As Boolean
            ' Unlike General.EqualStringArrays, two Nothing arguments count as unequal here.
            If ((hash1 Is Nothing) OrElse (hash2 Is Nothing)) Then
                Return (False)
            End If
            If (hash1.Length <> hash2.Length) Then
                Return (False)
            End If
            For i = 0 To (hash1.Length - 1)
                If (hash1(i) <> hash2(i)) Then
                    Return (False)
                End If
            Next i
            Return (True)
        End Function
        Public Sub Add(Of T As Structure)(buf As T())
            ' Element size is the marshalled size of a default T; for example, three Int32 values
            ' give 3 × 4 = 12 bytes.
            Dim sz As Int32 = Runtime.InteropServices.Marshal.SizeOf(Of T)(Activator.CreateInstance(Of T)())
            Dim a((buf.Length * sz) - 1) As Byte
            Buffer.BlockCopy(buf, 0, a, 0, a.Length)
            _buffers.Add(a)
        End Sub
        Public Sub Add(ByVal str As String)
            Dim a() As Byte = (New ASCIIEncoding()).GetBytes(str)
            _buffers.Add(a)
        End Sub
        Public Sub Add(buf As IList(Of PointM))
            ' Packs each point as interleaved X, Y, Z and M doubles, so two points become 8
            ' doubles and 64 bytes.
            Dim d((4 * buf.Count) - 1) As Double
            For i = 0 To (buf.Count - 1)
                Dim p As PointM = buf(i)
                d((4 * i)) = p.X
                d((4 * i) + 1) = p.Y
                d((4 * i) + 2) = p.Z
                d((4 * i) + 3) = p.M
            Next i
            Dim a((d.Length * 8) - 1) As Byte
            Buffer.BlockCopy(d, 0, a, 0, a.Length)
            _buffers.Add(a)
        End Sub
        Public Sub Clear()
            _buffers.Clear()
        End Sub
        Public Function HashBytes() As Byte()
            Using ms As New MemoryStream()
            For Each a In _buffers
                ms.Write(a, 0, a.Length)
            Next
            ' Major version 6 or higher selects the OS-backed provider; both branches produce a
            ' 32-byte SHA-256 digest.
            If (Environment.OSVersion.Version.Major >= 6) Then
                ' Windows Vista and later provide SHA256 through the OS
                Using sha As New SHA256CryptoServiceProvider()
                    Return (sha.ComputeHash(ms.GetBuffer()))
                End Using
            Else
                ' On earlier versions of Windows, leverage .Net for the SHA256
                Using sha As New SHA256Managed()
                    Return (sha.ComputeHash(ms.GetBuffer()))
                End Using
            End If
            End Using
        End Function
        Public Function HashString() As String
            ' The digest bytes are decoded directly as ASCII text rather than written out as hex.
            Dim a() As Byte = Me.HashBytes()
            Return ((New ASCIIEncoding).GetString(a))
        End Function
    End Class
End Namespace
