''' <summary>
''' A message with OK / Cancel buttons whose captions callers may change (Yes / No); _result is
''' True after OK.
''' </summary>
Public Class ShowMessage
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' These controls are Public so callers can change captions, for example to Yes / No, before
    ''' showing the form.
    ''' </summary>
    Public WithEvents lblMessage As System.Windows.Forms.Label
    Public WithEvents btnOK As System.Windows.Forms.Button
    Public WithEvents btnCancel As System.Windows.Forms.Button
    ''' <summary>
    ''' This stays False when the window is closed any way other than the OK button, such as the
    ''' title-bar close box.
    ''' </summary>
    Public _result As Boolean = False

    Public Sub New(message As String)
        lblMessage = New System.Windows.Forms.Label With {.AutoSize = False, .Location = New System.Drawing.Point(12, 9), .Size = New System.Drawing.Size(360, 60), .Text = message}
        btnOK = New System.Windows.Forms.Button With {.Text = "OK", .Location = New System.Drawing.Point(216, 78), .Size = New System.Drawing.Size(75, 23)}
        btnCancel = New System.Windows.Forms.Button With {.Text = "Cancel", .Location = New System.Drawing.Point(297, 78), .Size = New System.Drawing.Size(75, 23)}
        Controls.AddRange({lblMessage, btnOK, btnCancel})
        ' Enter and Escape run the same click handlers, so _result is set the same way as with the
        ' mouse.
        AcceptButton = btnOK
        CancelButton = btnCancel
        ClientSize = New System.Drawing.Size(384, 111)
        FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        _result = True
        ' Setting DialogResult ends ShowDialog. Close also ends a form shown without ShowDialog.
        DialogResult = System.Windows.Forms.DialogResult.OK
        Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        _result = False
        DialogResult = System.Windows.Forms.DialogResult.Cancel
        Close()
    End Sub
End Class
