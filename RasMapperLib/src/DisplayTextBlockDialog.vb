''' <summary>
''' Shows a block of read-only text (such as a file report) in a resizable window with a
''' fixed-width font, with Copy and Close.
''' </summary>
Public Class DisplayTextBlockDialog
    Inherits System.Windows.Forms.Form

    Private tb As TextBox
    Private WithEvents btnCopy As Button
    Private WithEvents btnClose As Button

    Public Sub New(text As String, title As String)
        ' Anchored on all four sides, the box grows with the form while each button stays pinned
        ' to its bottom corner; with word wrap off, long report lines keep their fixed-width
        ' columns.
        tb = New TextBox With {.Location = New System.Drawing.Point(12, 12), .Size = New Size(600, 400), .Multiline = True, .ReadOnly = True,
                               .ScrollBars = ScrollBars.Both, .WordWrap = False, .BackColor = Color.White,
                               .Font = New Font(FontFamily.GenericMonospace, 9.0F),
                               .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
        btnCopy = New Button With {.Text = "Copy", .Location = New System.Drawing.Point(12, 420), .Size = New Size(75, 23), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
        btnClose = New Button With {.Text = "Close", .Location = New System.Drawing.Point(537, 420), .Size = New Size(75, 23), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}
        Controls.AddRange({tb, btnCopy, btnClose})
        ' Escape closes the form, just as the Close button does.
        CancelButton = btnClose
        ' Every edge keeps a 12-pixel margin: the text box spans 12 to 612 across, and the buttons
        ' end at 612 across and 443 down.
        ClientSize = New Size(624, 455)
        MinimumSize = New Size(300, 200)
        StartPosition = FormStartPosition.CenterParent
        ' Lone line feeds are shown as line breaks too.
        tb.Text = If(text, "").Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Replace(vbLf, vbCrLf)
        ' The caret goes to the start with nothing highlighted.
        tb.SelectionStart = 0
        tb.SelectionLength = 0
        Me.Text = title
    End Sub

    Private Sub btnCopy_Click(sender As Object, e As EventArgs) Handles btnCopy.Click
        ' Clipboard.SetText throws on an empty string, so empty text is not copied.
        If tb.TextLength > 0 Then Clipboard.SetText(tb.Text)
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Close()
    End Sub

End Class
