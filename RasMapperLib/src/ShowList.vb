''' <summary>
''' Shows a titled list of text lines (a report) that can be copied to the clipboard. Modal
''' when asked, otherwise left open beside the map.
''' </summary>
Public Class ShowList
    Inherits System.Windows.Forms.Form

    Private lb As ListBox
    Private WithEvents btnCopy As Button
    Private WithEvents btnClose As Button

    Public Sub New()
        ' MultiExtended lets the user pick several lines for Copy. IntegralHeight False lets the
        ' list fill the anchored area exactly as the form is resized.
        lb = New ListBox With {.Location = New System.Drawing.Point(12, 12), .Size = New Size(460, 300), .IntegralHeight = False,
                               .HorizontalScrollbar = True, .SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended,
                               .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
        btnCopy = New Button With {.Text = "Copy", .Location = New System.Drawing.Point(12, 320), .Size = New Size(75, 23), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
        btnClose = New Button With {.Text = "Close", .Location = New System.Drawing.Point(397, 320), .Size = New Size(75, 23), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}
        Controls.AddRange({lb, btnCopy, btnClose})
        ' Escape acts as a click on btnClose, so it closes the window the same way.
        CancelButton = btnClose
        ClientSize = New Size(484, 355)
        MinimumSize = New Size(250, 200)
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
    End Sub

    Public Sub ShowItems(title As String, items As IEnumerable(Of String), modal As Boolean)
        Text = title
        lb.Items.Clear()
        ' AddRange takes an Object array, hence the Cast. Nothing for items leaves an empty list
        ' but still sets the title.
        If items IsNot Nothing Then lb.Items.AddRange(items.Cast(Of Object).ToArray())
        If modal Then
            ' With SharedData.RasMapper as owner, CenterParent places the window over it and keeps
            ' the window above it.
            If SharedData.RasMapper IsNot Nothing Then ShowDialog(SharedData.RasMapper) Else ShowDialog()
        Else
            If SharedData.RasMapper IsNot Nothing Then Show(SharedData.RasMapper) Else Show()
        End If
    End Sub

    ''' <summary>Copies the selected lines, or all lines when none is selected.</summary>
    Private Sub btnCopy_Click(sender As Object, e As EventArgs) Handles btnCopy.Click
        ' A selection takes precedence; with none selected, every line is copied.
        Dim lines = If(lb.SelectedItems.Count > 0, lb.SelectedItems.Cast(Of Object)(), lb.Items.Cast(Of Object)())
        Dim text = String.Join(Environment.NewLine, lines.Select(Function(o) System.Convert.ToString(o)))
        ' Clipboard.SetText rejects an empty string, so an empty list copies nothing.
        If text.Length > 0 Then Clipboard.SetText(text)
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Close()
    End Sub

End Class
