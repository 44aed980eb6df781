''' <summary>
''' Shows a modal prompt with a label and text box, returning the typed text when OK is clicked and
''' an empty string otherwise. Closing the form any other way forces the result to Cancel. A Nothing
''' default leaves the text box unchanged. On load the form centres on its parent and sets the
''' label's width to the form width minus 50; the form's height becomes the label's height plus 80.
''' </summary>
Public Class ShowPrompt

    Public Shared Function GetUserInput(ByVal header As String, ByVal label As String, Optional ByVal defaultAnswer As String = "") As String
        Using p As New ShowPrompt
        p.Text = header
        p.lbPrompt.Text = label
        If defaultAnswer IsNot Nothing Then p.tbResponse.Text = defaultAnswer
        If p.ShowDialog = Windows.Forms.DialogResult.OK Then
            Return p.tbResponse.Text
        Else
            Return ""
        End If
        End Using
    End Function


    Private Sub Prompt_FormClosed(sender As System.Object, e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        If Me.DialogResult <> Windows.Forms.DialogResult.OK Then Me.DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub


    Private Sub Prompt_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.CenterToParent()
        Me.lbPrompt.Width = Me.Width - 50
        Me.Height = Me.lbPrompt.Height + 80
    End Sub
End Class
