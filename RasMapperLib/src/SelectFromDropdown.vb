''' <summary>
''' A dialog with a drop-down list of items and OK / Cancel. After OK, Success is True and
''' SelectedItem / SelectedIndex hold the choice.
''' </summary>
Public Class SelectFromDropdown(Of T)
    Inherits System.Windows.Forms.Form

    Public WithEvents cbSelection As System.Windows.Forms.ComboBox
    Public WithEvents btnOK As System.Windows.Forms.Button
    Public WithEvents btnCancel As System.Windows.Forms.Button
    ''' <summary>
    ''' Holds the items in the same order they were added to the combo box, so the box's
    ''' SelectedIndex indexes straight into this list; SelectedItem depends on that match.
    ''' </summary>
    Private ReadOnly _items As List(Of T)
    ''' <summary>
    ''' Set only by the two button handlers; closing the form any other way, such as from the title
    ''' bar, leaves it False.
    ''' </summary>
    Private _success As Boolean = False

    ''' <param name="selectedIndex">Item shown first; out of range shows none.</param>
    Public Sub New(items As IEnumerable(Of T), selectedIndex As Integer)
        ' A null sequence becomes an empty list, so the box stays empty and OK can never succeed.
        _items = If(items Is Nothing, New List(Of T), items.ToList)
        cbSelection = New System.Windows.Forms.ComboBox With {.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList,
                                                               .Location = New System.Drawing.Point(12, 12), .Size = New System.Drawing.Size(300, 21)}
        For Each item As T In _items
            cbSelection.Items.Add(item)
        Next
        ' For example, with three items an index of 3 or -1 leaves the box at -1, so nothing is
        ' chosen until the user picks an item.
        If selectedIndex >= 0 AndAlso selectedIndex < _items.Count Then cbSelection.SelectedIndex = selectedIndex
        btnOK = New System.Windows.Forms.Button With {.Text = "OK", .Location = New System.Drawing.Point(156, 45), .Size = New System.Drawing.Size(75, 23)}
        btnCancel = New System.Windows.Forms.Button With {.Text = "Cancel", .Location = New System.Drawing.Point(237, 45), .Size = New System.Drawing.Size(75, 23)}
        Controls.AddRange({cbSelection, btnOK, btnCancel})
        ' Enter clicks OK and Escape clicks Cancel, so both keys go through the handlers below and
        ' set Success the same way the buttons do.
        AcceptButton = btnOK
        CancelButton = btnCancel
        ClientSize = New System.Drawing.Size(324, 78)
        FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
    End Sub

    Public Sub SetTitle(title As String)
        Text = title
    End Sub

    Public ReadOnly Property Success As Boolean
        Get
            Return _success
        End Get
    End Property

    ''' <summary>-1 when nothing is chosen.</summary>
    Public ReadOnly Property SelectedIndex As Integer
        Get
            Return cbSelection.SelectedIndex
        End Get
    End Property

    ''' <summary>The chosen item, or the default of T when nothing is chosen.</summary>
    Public ReadOnly Property SelectedItem As T
        Get
            If cbSelection.SelectedIndex < 0 Then Return Nothing
            Return _items(cbSelection.SelectedIndex)
        End Get
    End Property

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' With nothing chosen, OK neither sets Success nor closes, and the dialog stays open.
        If cbSelection.SelectedIndex < 0 Then Return
        _success = True
        ' Under ShowDialog, setting DialogResult already ends the modal loop; Close also ends a
        ' form shown without ShowDialog.
        DialogResult = System.Windows.Forms.DialogResult.OK
        Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        _success = False
        DialogResult = System.Windows.Forms.DialogResult.Cancel
        Close()
    End Sub
End Class
