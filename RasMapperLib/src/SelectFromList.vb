''' <summary>
''' A dialog that lists items and lets the user pick one (double-click or OK).
''' </summary>
Public Class SelectFromList
    Inherits System.Windows.Forms.Form

    Public WithEvents lblMessage As System.Windows.Forms.Label
    Public WithEvents lstItems As System.Windows.Forms.ListBox
    Public WithEvents btnOK As System.Windows.Forms.Button
    Public WithEvents btnCancel As System.Windows.Forms.Button

    Public Sub New()
        ' The form builds its controls in code. The positions fit the 324 x 233 client size that
        ' is set below.
        lblMessage = New System.Windows.Forms.Label With {.AutoSize = False, .Location = New System.Drawing.Point(12, 9), .Size = New System.Drawing.Size(300, 20)}
        lstItems = New System.Windows.Forms.ListBox With {.Location = New System.Drawing.Point(12, 32), .Size = New System.Drawing.Size(300, 160)}
        btnOK = New System.Windows.Forms.Button With {.Text = "OK", .Location = New System.Drawing.Point(156, 200), .Size = New System.Drawing.Size(75, 23)}
        ' Only Cancel carries a DialogResult, so it closes the form by itself. OK has none and
        ' goes through btnOK_Click, which refuses to close while nothing is selected.
        btnCancel = New System.Windows.Forms.Button With {.Text = "Cancel", .Location = New System.Drawing.Point(237, 200), .Size = New System.Drawing.Size(75, 23), .DialogResult = System.Windows.Forms.DialogResult.Cancel}
        Controls.AddRange({lblMessage, lstItems, btnOK, btnCancel})
        ' Enter presses OK, so it passes the same selection check; Escape closes with Cancel.
        AcceptButton = btnOK
        CancelButton = btnCancel
        ClientSize = New System.Drawing.Size(324, 233)
        FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
    End Sub

    ''' <summary>Shows the items and returns the one picked, or "" when cancelled.</summary>
    Public Function SelectSingleItem(title As String, message As String, items As IEnumerable(Of String)) As String
        Text = title
        lblMessage.Text = message
        ' The list is cleared first, so calling this again on the same form shows only the new
        ' items.
        lstItems.Items.Clear()
        If items IsNot Nothing Then
            For Each item In items
                lstItems.Items.Add(item)
            Next
        End If
        ' Selecting the first item lets OK or Enter accept at once. With no items the index stays
        ' -1 and OK does nothing.
        If lstItems.Items.Count > 0 Then lstItems.SelectedIndex = 0
        ' Any other way of closing, such as Escape or the title-bar close, gives "".
        If ShowDialog() <> System.Windows.Forms.DialogResult.OK OrElse lstItems.SelectedItem Is Nothing Then Return ""
        Return lstItems.SelectedItem.ToString
    End Function

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' With no selection the click is ignored and the dialog stays open.
        If lstItems.SelectedIndex < 0 Then Return
        DialogResult = System.Windows.Forms.DialogResult.OK
        Close()
    End Sub

    Private Sub lstItems_DoubleClick(sender As Object, e As EventArgs) Handles lstItems.DoubleClick
        ' A double-click takes the OK path, so it accepts whatever item is selected at that
        ' moment.
        btnOK_Click(sender, e)
    End Sub
End Class
