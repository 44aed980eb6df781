Option Strict On
Option Explicit On

Imports System.Net
Imports System.IO
Imports System.Text
Imports Utility.Progress

Namespace Utilities
Public Class Network
    ''' <summary>
    ''' Base prefix of the forward-link service. MakeForwardLinkURL builds its own full string and
    ''' does not read this constant.
    ''' </summary>
    Public Const HECForwardLinkURL As String = "http://fwlink.example/?"

    '''<summary>Create a string with the forward link for a resource.</summary>
    'parameters:
    '  linkID      An integer key for the resource
    Private Shared Function MakeForwardLinkURL(ByVal linkId As Integer) As String
        Return "http://fwlink.example/?linkid=" & linkId.ToString & "&type=string"
    End Function

    ''' <summary>Follow and resolve a HEC forward link and return the server name.</summary>
    'parameters:
    '  forwardLinkID  Integer that is the key of the link
    'returns:
    '  String name of the external server, blank if not found
    Public Shared Function TryGetHecUrl(ByVal linkId As Integer, Optional ByVal prog As ProgressReporter = Nothing) As String
        Try
            If prog Is Nothing Then prog = ProgressReporter.None()

            ' Create request
            Dim request As WebRequest = WebRequest.Create(MakeForwardLinkURL(linkId))
            ' Timeout is in milliseconds, so the request gives up after five seconds. The timeout
            ' surfaces as an exception, which the Catch below turns into "".
            request.Timeout = 5000

            Dim response As HttpWebResponse = TryCast(request.GetResponse, HttpWebResponse)

            ' Get the response status
            Dim status As HttpStatusCode = response.StatusCode

            ' Get the stream associated with the response.
            If response.ContentLength > 0 AndAlso response.ContentLength <= 1024 Then
                ' The body is read only when a length is declared and is 1 to 1024 bytes. A
                ' missing length (-1), an empty body or a larger one reports an error and returns
                ' "". The buffer bound is length-1, so it holds exactly ContentLength bytes.
                Dim a(CInt(response.ContentLength) - 1) As Byte
                Using dataStream As Stream = response.GetResponseStream
                    Dim total As Integer = 0
                    Dim n As Integer
                    Do
                        n = dataStream.Read(a, total, a.Length - total)
                        total += n
                    Loop While n > 0 AndAlso total < a.Length
                    ' The bytes are decoded as ASCII and returned without trimming.
                    Dim serverName As String = New ASCIIEncoding().GetString(a, 0, total)
                    prog.ReportMessage("Server-name found:" & serverName, MessageType.Verbose)
                    Return serverName
                End Using
            Else
                prog.ReportError("Error reading server response.")
                response.Close()
                Return ""
            End If

        Catch e As Exception ' WebException
            ' ReSharper disable once PossibleIntendedRethrow
            prog.ReportError("Server not found: " & e.Message.ToString)
            ' Every failure returns "", so callers test for an empty result rather than catching.
            Return ""
        End Try

    End Function

End Class
End Namespace
