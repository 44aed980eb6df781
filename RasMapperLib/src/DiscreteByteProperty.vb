''' <summary>
''' Lets a user view and edit the color given to each byte value of a DiscreteByteLayer, plus the
''' layer's alpha, in a grid form. EditColors must be called first: it stores the layer, builds the
''' columns (name and Manning's n columns only for LandCover layers), adds one row per value-color
''' pair, sorts by value and shows the form. Clicking a color cell opens a ColorDialog and stores
''' the choice only in that cell's style. Nothing reaches the layer until OK, which copies each
''' row's color into the layer's ColorByteMap, sets ResetBitmap and asks for a replot; Cancel just
''' closes.
''' </summary>
Public Class DiscreteByteProperty
    Dim _dataChanged As Boolean = False
    Dim _loadOrSave As Boolean = True
    Dim _valueCol As DataGridViewTextBoxColumn = Nothing
    Dim _nameCol As DataGridViewTextBoxColumn = Nothing
    Dim _MannCol As DataGridViewTextBoxColumn = Nothing
    Dim _colorCol As DataGridViewButtonColumn = Nothing
    Dim _alpha As Byte
    Dim _layer As DiscreteByteLayer

    Public Sub EditColors(layer As DiscreteByteLayer)

        _layer = layer

        Me.Text = layer.Name

        dgv.AllowUserToDeleteRows = False
        dgv.AllowUserToAddRows = False
        dgv.AllowUserToOrderColumns = False
        dgv.RowHeadersWidth = 15
        dgv.ClipboardCopyMode = DataGridViewClipboardCopyMode.EnableWithoutHeaderText

        _colorCol = New DataGridViewButtonColumn()
        _colorCol.HeaderText = "Color"
        _colorCol.FlatStyle = FlatStyle.Popup
        _colorCol.Width = 80
        Me.dgv.Columns.Add(_colorCol)

        _valueCol = New DataGridViewTextBoxColumn()
        _valueCol.HeaderText = "Value"
        _valueCol.Width = 80
        Me.dgv.Columns.Add(_valueCol)

        Dim lc As LandCover = Nothing
        If TypeOf layer Is LandCover Then
            lc = CType(layer, LandCover)

            _nameCol = New DataGridViewTextBoxColumn()
            _nameCol.HeaderText = "Name"
            _nameCol.Width = 150
            Me.dgv.Columns.Add(_nameCol)

            _MannCol = New DataGridViewTextBoxColumn()
            _MannCol.HeaderText = "Default Manning's n"
            _MannCol.Width = 100
            Me.dgv.Columns.Add(_MannCol)
        End If


        ' Leftover width is the grid width minus the row headers, the fixed column widths and one
        ' pixel per column. For example, a 400-wide grid with two columns gives 400-15-80-80-2 =
        ' 223, which goes to the Value column; with the two LandCover columns it gives
        ' 400-15-80-80-4-250 = -29, so nothing is widened.
        Dim extraWidth As Integer = dgv.Width - dgv.RowHeadersWidth - _colorCol.Width - _valueCol.Width - dgv.Columns.Count
        If Not lc Is Nothing Then extraWidth -= (_nameCol.Width + _MannCol.Width)
        If extraWidth > 0 Then
            dgv.Columns.Item(dgv.Columns.Count - 1).Width += extraWidth
        End If

        layer.ForceQueryAllColors()

        Dim acm As ColorByteMap = layer.ColorByteMap
        For Each vc In acm.ValueColorPairs
            Dim dgvRow = dgv.Rows(dgv.Rows.Add)

            ' Alpha is forced to 255 so each swatch is opaque; transparency is kept separately as
            ' the layer-wide Alpha shown in tbAlpha.
            Dim c As Color = Color.FromArgb(255, vc.Value)

            dgvRow.Cells(_colorCol.Index).Style.BackColor = c
            dgvRow.Cells(_colorCol.Index).Style.SelectionBackColor = c
            dgvRow.Cells(_valueCol.Index).Value = vc.Key.ToString

            If Not lc Is Nothing Then
                dgvRow.Cells(_nameCol.Index).Value = lc.GetName(vc.Key)
                Dim ManningsValue As Single = lc.GetManningsN(vc.Key)
                ' The Manning's n cell stays empty when the layer reports the UndefinedMann marker
                ' for this value.
                If Not ManningsValue = LandCover.UndefinedMann Then dgvRow.Cells(_MannCol.Index).Value = ManningsValue
            End If

        Next

        tbAlpha.Value = layer.Alpha

        dgv.Sort(_valueCol, System.ComponentModel.ListSortDirection.Ascending)
        Me.Show()

    End Sub

    Private Sub dgv_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgv.CellClick

        ' Header clicks give RowIndex -1, so they are excluded and only data cells in the Color
        ' column open the dialog.
        If e.ColumnIndex = _colorCol.Index And e.RowIndex >= 0 Then
            Dim dgvRow As DataGridViewRow = dgv.Rows(e.RowIndex)
            Dim c As Color = dgvRow.Cells(_colorCol.Index).Style.BackColor

            Dim cd As New ColorDialog()
            cd.AllowFullOpen = True
            cd.ShowHelp = True
            cd.Color = c

            If cd.ShowDialog() = DialogResult.OK Then
                _loadOrSave = True

                c = cd.Color
                dgvRow.Cells(_colorCol.Index).Style.BackColor = c
                dgvRow.Cells(_colorCol.Index).Style.SelectionBackColor = c
                dgv.Refresh()

                _loadOrSave = False
            End If

        End If
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        _layer.Alpha = CByte(tbAlpha.Value)
        Dim acm As ColorByteMap = _layer.ColorByteMap
        ' There is one row per map pair, so the row count matches acm.Count. Rows may have been
        ' reordered by the sort, so the key is read from each row's Value cell instead of being
        ' taken from its position.
        For i = 0 To acm.Count - 1
            Dim dgvRow As DataGridViewRow = dgv.Rows(i)
            Dim key As Byte
            ' A row whose Value text does not parse as a Byte is skipped and its color is not
            ' written back.
            If Byte.TryParse(dgvRow.Cells(_valueCol.Index).Value.ToString, key) Then
                Dim clr As Color = dgvRow.Cells(_colorCol.Index).Style.BackColor
                acm.SetColor(key, clr)
            End If
        Next
        _layer.ResetBitmap = True
        SharedData.RASMapperReplot(Nothing)
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub
End Class
