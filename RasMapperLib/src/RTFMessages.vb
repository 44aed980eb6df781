Public Class RTFMessages
    ''' <summary>
    ''' Kept index-aligned with lstFiles.Items, so entry N holds the full path shown in list row N.
    ''' </summary>
    Private _files As New List(Of String)
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
    End Sub
    Public Sub AddFile(ByVal hdfFilename As String)
        _files.Add(hdfFilename)
        Dim sID As String = RASResults.PlanShortID(hdfFilename)
        Dim name As String = IO.Path.GetFileNameWithoutExtension(hdfFilename)
        lstFiles.Items.Add(name & "   " & sID)
    End Sub

    Private Sub lstFiles_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstFiles.SelectedIndexChanged
        Try
            ' SelectedIndex is -1 when nothing is selected; this lookup then throws, and the Catch
            ' clears the text box.
            Dim hdfLine As String = _files(lstFiles.SelectedIndex)
            Dim rtf As String = ""
            Dim txt As String = ""
            RASResults.ComputeMessagesRTF(hdfLine, rtf, txt)
            If rtf <> "" Then
                rtb.Rtf = rtf
            Else
                rtb.Text = txt
            End If
        Catch ex As Exception
            rtb.Clear()
            If lstFiles.SelectedIndex >= 0 Then rtb.Text = ex.Message
        End Try
    End Sub

End Class
