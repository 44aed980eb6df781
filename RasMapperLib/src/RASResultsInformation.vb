Public Class RASResultsInformation
    Public Sub SetText(ByVal message As String)
        Me.txt.Text = message
        ' Put the caret at the start with nothing selected.
        Me.txt.Select(0, 0)
    End Sub

    Public Sub SetError(ByVal err As String)
        If String.IsNullOrEmpty(err) Then
            lblError.Text = "Error: (None)"
        Else
            lblError.Text = "Error: " & err
        End If
    End Sub


    ''' <summary>
    ''' When the user closes it, hide rather than close, so the same instance can be shown again.
    ''' </summary>
    Private Sub RASResultsInformation_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If e.CloseReason <> System.Windows.Forms.CloseReason.UserClosing Then Return
        Me.Hide()
        e.Cancel = True
    End Sub
End Class
