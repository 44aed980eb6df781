' Extension methods for WinForms DataGridView: they move selected rows up or down, report
' selection, size columns to content with an optional fill column and width caps, paste clipboard
' text as a table, read cell values, grey out cells as read-only, and measure a column's left
' offset. When the grid is bound to a DataTable, row moves are applied to the table rather than to
' the grid rows. CellValue and DataRow require rows bound to DataRowView objects. DisableColumn
' and DisableRow build on the Enable overloads.
Imports System.Runtime.CompilerServices
Imports System.Windows.Forms
Imports RasMapperLib.Utilities

Friend Module DataGridViewExtensionMethods
    ''' <summary>
    ''' Shifts each selected row up one place and keeps a contiguous block together. Nothing moves
    ''' when no row is selected or row 0 is selected. With a DataTable source the table rows are
    ''' moved; otherwise the grid's own rows are moved.
    ''' </summary>
    <Extension>
    Public Sub MoveSelectedItemsUp(ByVal dgv As DataGridView)
        Dim dt As DataTable = TryCast(dgv.DataSource, DataTable)
        Dim firstSelectedRow As Integer = -1
        ' The selection is snapshotted first because removing and reinserting rows disturbs the
        ' grid's Selected flags.
        Dim selectCopy(dgv.Rows.Count - 1) As Boolean

        ' Make a copy of the selected status of each row
        For idx As Integer = 0 To dgv.Rows.Count - 1
            selectCopy(idx) = dgv.Rows(idx).Selected
            If firstSelectedRow = -1 AndAlso selectCopy(idx) Then
                firstSelectedRow = idx
            End If
        Next

        ' Can't move if the top item is selected
        If firstSelectedRow > 0 Then

            ' Move each selected row up one
            For row As Integer = 1 To dgv.Rows.Count - 1
                ' Rows are handled top-down so a block keeps its order. With rows 2 and 3 selected
                ' in 0..4, row 2 moves to 1, giving 0,2,1,3,4. Row 3 then moves to 2, giving
                ' 0,2,3,1,4.
                If selectCopy(row) Then
                    If dt Is Nothing Then
                        Dim selectedRow As DataGridViewRow = dgv.Rows(row)
                        dgv.Rows.RemoveAt(row)
                        dgv.Rows.Insert(row - 1, selectedRow)
                    Else
                        ' The row's values are copied into a fresh DataRow, which is then inserted
                        ' in place of the removed one.
                        Dim selectedRow As DataRow = dt.NewRow
                        selectedRow.ItemArray = dt.Rows(row).ItemArray
                        dt.Rows.RemoveAt(row)
                        dt.Rows.InsertAt(selectedRow, row - 1)
                    End If
                End If
            Next

            ' Set the current cell
            For Each cell As DataGridViewCell In dgv.Rows(firstSelectedRow - 1).Cells
                If cell.Visible Then
                    dgv.CurrentCell = cell
                    Exit For
                End If
            Next

            ' Redo the selection
            For row As Integer = 1 To dgv.Rows.Count - 1
                ' Each snapshot flag shifts up one index to match the moved rows. The bottom row
                ' has no source below it, so it is cleared explicitly.
                dgv.Rows(row - 1).Selected = selectCopy(row)
            Next
            dgv.Rows(dgv.Rows.Count - 1).Selected = False
        End If
    End Sub

    ''' <summary>
    ''' Mirror of MoveSelectedItemsUp. Selected rows shift down one place, handled bottom-up so a
    ''' block keeps its order.
    ''' </summary>
    <Extension>
    Public Sub MoveSelectedItemsDown(ByVal dgv As DataGridView)
        Dim dt As DataTable = TryCast(dgv.DataSource, DataTable)
        Dim firstSelectedRow As Integer = -1
        Dim lastSelectedRow As Integer = -1
        Dim selectCopy(dgv.Rows.Count - 1) As Boolean

        ' Make a copy of the selected status of each row
        For idx As Integer = 0 To dgv.Rows.Count - 1
            selectCopy(idx) = dgv.Rows(idx).Selected
            If firstSelectedRow = -1 AndAlso selectCopy(idx) Then
                firstSelectedRow = idx
            End If
            If selectCopy(idx) Then
                lastSelectedRow = idx
            End If
        Next

        ' Can't move if the last item is selected
        If lastSelectedRow <> -1 AndAlso lastSelectedRow <> dgv.Rows.Count - 1 AndAlso lastSelectedRow + 1 <> dgv.NewRowIndex Then

            ' Move each selected row down one
            For row As Integer = dgv.Rows.Count - 2 To 0 Step -1
                If selectCopy(row) Then
                    If dt Is Nothing Then
                        Dim selectedRow As DataGridViewRow = dgv.Rows(row)
                        dgv.Rows.RemoveAt(row)
                        dgv.Rows.Insert(row + 1, selectedRow)
                    Else
                        Dim selectedRow As DataRow = dt.NewRow
                        selectedRow.ItemArray = dt.Rows(row).ItemArray
                        dt.Rows.RemoveAt(row)
                        dt.Rows.InsertAt(selectedRow, row + 1)
                    End If
                End If
            Next

            ' Set the current cell
            For Each cell As DataGridViewCell In dgv.Rows(firstSelectedRow + 1).Cells
                If cell.Visible Then
                    dgv.CurrentCell = cell
                    Exit For
                End If
            Next

            ' Redo the selection
            For row As Integer = dgv.Rows.Count - 2 To 0 Step -1
                ' Snapshot flags shift down one index. Row 0 has no source above it, so it is
                ' cleared.
                dgv.Rows(row + 1).Selected = selectCopy(row)
            Next
            dgv.Rows(0).Selected = False
        End If
    End Sub

    ''' <summary>
    ''' Indexes come out in the order of the SelectedRows collection, unsorted. Each index is read
    ''' through the row's first cell.
    ''' </summary>
    <Extension>
    Public Function GetSelectedRowIndexes(ByVal dgv As DataGridView) As List(Of Integer)
        Dim output As New List(Of Integer)

        ' Get selected row indexes
        For Each row As DataGridViewRow In dgv.SelectedRows
            Dim index As Integer = row.Cells(0).RowIndex
            output.Add(index)
        Next

        Return output
    End Function

    ''' <summary>
    ''' Returns Nothing when no row is selected.
    ''' </summary>
    <Extension>
    Public Function FirstSelectedRow(ByVal dgv As DataGridView) As DataGridViewRow
        Dim idx As Integer = FirstSelectedRowIndex(dgv)
        If idx = -1 Then
            Return Nothing
        End If
        Return dgv.Rows(idx)
    End Function

    ''' <summary>
    ''' Scans Rows from the top, so the result is the lowest selected index whatever order rows were
    ''' selected in. Returns -1 when none is selected.
    ''' </summary>
    <Extension>
    Public Function FirstSelectedRowIndex(ByVal dgv As DataGridView) As Integer
        If dgv.SelectedRows.Count = 0 Then
            Return -1
        End If
        Dim lastSelectedIndex As Integer = dgv.SelectedRows(0).Index
        For i = 0 To dgv.Rows.Count - 1
            If dgv.Rows(i).Selected Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Returns the first entry of SelectedCells, or Nothing when no cell is selected.
    ''' </summary>
    <Extension>
    Public Function FirstSelectedCell(ByVal dgv As DataGridView) As DataGridViewCell
        If dgv.SelectedCells.Count = 0 Then
            Return Nothing
        Else
            Return dgv.SelectedCells(0)
        End If
    End Function

    ''' <summary>
    ''' Sizes each column to its content and then freezes that width, capped by maxColumnWidths
    ''' where an entry is positive. A fillColumn of -1 means no column fills. maxColumnWidths, when
    ''' given, must hold one entry per column.
    ''' </summary>
    <Extension>
    Public Sub AutoResizeColumnsWithFill(ByVal dgv As DataGridView, Optional ByVal fillColumn As Integer = -1, Optional ByVal maxColumnWidths() As Integer = Nothing)

        ' Check for problems
        If dgv Is Nothing OrElse dgv.Columns.Count = 0 Then
            Return
        ElseIf fillColumn >= dgv.Columns.Count Then
            Throw New ArgumentException("Bad fillColumn value.")
        ElseIf maxColumnWidths IsNot Nothing AndAlso maxColumnWidths.Length <> dgv.Columns.Count Then
            Throw New ArgumentException("MaxColumnWidths has the wrong length.")
        End If

        ' First, autosize all columns except for the filled column
        For idx As Integer = 0 To dgv.Columns.Count - 1
            If idx = fillColumn Then
                dgv.Columns(idx).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            Else
                dgv.Columns(idx).AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
            End If
        Next

        ' Next, set the width for each column to the minimum
        For idx As Integer = 0 To dgv.Columns.Count - 1
            Dim width As Integer = dgv.Columns(idx).Width
            dgv.Columns(idx).AutoSizeMode = DataGridViewAutoSizeColumnMode.None
            ' Example: a content width of 250 with a cap of 200 gives 200; a cap of 0 or less
            ' leaves 250.
            If maxColumnWidths IsNot Nothing AndAlso maxColumnWidths(idx) > 0 Then
                dgv.Columns(idx).Width = Math.Min(width, maxColumnWidths(idx))
            Else
                dgv.Columns(idx).Width = width
            End If
        Next

        ' Next, update the filled column
        If maxColumnWidths IsNot Nothing AndAlso fillColumn >= 0 Then
            dgv.Columns(fillColumn).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            Dim width As Integer = dgv.Columns(fillColumn).Width
            dgv.Columns(fillColumn).AutoSizeMode = DataGridViewAutoSizeColumnMode.None
            If maxColumnWidths(fillColumn) > 0 Then
                dgv.Columns(fillColumn).Width = Math.Min(width, maxColumnWidths(fillColumn))
            Else
                dgv.Columns(fillColumn).Width = width
            End If
        End If

    End Sub

    ''' <summary>
    ''' Handles Ctrl+V by pasting clipboard text as a table, with lines as rows and tabs as columns,
    ''' starting at the first selected cell. Returns True only when at least one cell received a
    ''' value. Returns False for any other key, leaving the caller to handle it.
    ''' </summary>
    <Extension>
    Public Function ProcessShortcuts(ByVal dgv As DataGridView, e As KeyEventArgs) As Boolean
        If dgv Is Nothing Then Return False
        If e.Control AndAlso e.KeyCode = Keys.V Then
            Dim lineChars() = {ChrW(Keys.Return), ChrW(Keys.LineFeed)}
            Dim tabChars() As Char = {ChrW(Keys.Tab)}
            Dim clipboardtext As String = TryCast(Clipboard.GetDataObject().GetData(DataFormats.Text), String)
            If String.IsNullOrEmpty(clipboardtext) Then
                Return False
            End If
            ' Splitting on both CR and LF with empty entries removed means CRLF endings and blank
            ' lines add no rows.
            Dim tableVals As String() = clipboardtext.Split(lineChars, StringSplitOptions.RemoveEmptyEntries)
            If tableVals.IsNullOrEmpty Then Return False
            If dgv.SelectedCells.Count = 0 Then Return False
            Dim currentRow As Integer = dgv.SelectedCells(0).RowIndex
            Dim currentCol As Integer = dgv.SelectedCells(0).ColumnIndex
            Dim totalRows As Integer = tableVals.Length
            If dgv.AllowUserToAddRows Then
                'Add rows as necessary.
                Dim dataRowCount As Integer = If(dgv.NewRowIndex = -1, dgv.Rows.Count, dgv.NewRowIndex)
                If dataRowCount < currentRow + totalRows Then
                    dgv.Rows.Add(currentRow + totalRows - dataRowCount)
                End If
            Else
                ' Without row adding, lines past the bottom of the grid are dropped.
                totalRows = Math.Min(totalRows, dgv.Rows.Count - currentRow)
            End If
            Dim somethingChanged As Boolean = False
            For i = 0 To totalRows - 1
                Dim row() = tableVals(i).Split(tabChars)
                If row.IsNullOrEmpty Then Continue For
                Dim currRow As Integer = currentRow + i
                If dgv.Rows(currRow).ReadOnly Then Continue For
                For j = 0 To row.Length - 1
                    Dim currCol As Integer = currentCol + j
                    ' Values past the last column, and values for read-only columns, rows or
                    ' cells, are skipped rather than failing the paste.
                    If currCol >= dgv.ColumnCount OrElse dgv.Columns(currCol).ReadOnly Then Continue For
                    Dim cell As DataGridViewCell = dgv.Rows(currRow).Cells(currCol)
                    If cell.ReadOnly Then Continue For
                    Try
                        ' A value the cell rejects is ignored and does not count as a change.
                        cell.Value = row(j)
                        somethingChanged = True
                    Catch ex As Exception
                        ' Do nothing
                    End Try
                Next
            Next
            Return somethingChanged
        End If
        Return False
    End Function

    ''' <summary>
    ''' col indexes the bound DataTable's columns, not the grid's, because the value is read through
    ''' the row's DataRow.
    ''' </summary>
    <Extension>
    Public Function CellValue(ByVal dgv As DataGridView, ByVal row As Integer, ByVal col As Integer) As Object
        Dim dr As DataRow = DataRow(dgv, row)
        Return dr(col)
    End Function

    ''' <summary>
    ''' The grid cell's value as a Double (row and col index the grid); defaultValue when the cell is
    ''' empty or holds no number.
    ''' </summary>
    <Extension>
    Public Function GetDouble(ByVal dgv As DataGridView, ByVal row As Integer, ByVal col As Integer, ByVal defaultValue As Double) As Double
        Dim v As Object = dgv.Rows(row).Cells(col).Value
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return defaultValue
        Dim d As Double
        ' Any value whose text parses is accepted, such as the string "3.5" or an Integer 4.
        ' Parsing uses the current culture.
        If Double.TryParse(v.ToString, d) Then Return d
        Return defaultValue
    End Function

    ''' <summary>
    ''' Returns one entry per row in Rows, including the new-row placeholder when it is shown. Each
    ''' Object value is converted to T as it is added.
    ''' </summary>
    <Extension>
    Public Function ColumnValues(Of T)(ByVal dgv As DataGridView, colIdx As Integer) As List(Of T)
        Dim output As New List(Of T)
        For Each r As DataGridViewRow In dgv.Rows
            output.Add(r.Cells(colIdx).Value)
        Next
        Return output
    End Function

    ''' <summary>
    ''' Cells are typed DataGridViewCell here, so the general Enable overload is chosen even for
    ''' combo box cells.
    ''' </summary>
    <Extension>
    Public Sub DisableColumn(ByVal dgv As DataGridView, ByVal colIdx As Integer)
        For Each row As DataGridViewRow In dgv.Rows
            row.Cells(colIdx).Enable(False)
        Next
    End Sub

    <Extension>
    Public Sub DisableRow(ByVal dgv As DataGridView, rowIdx As Integer)
        For Each cell As DataGridViewCell In dgv.Rows(rowIdx).Cells
            cell.Enable(False)
        Next
    End Sub

    ''' <summary>
    ''' Requires the grid row to be bound to a DataRowView, as it is when DataSource is a DataTable;
    ''' otherwise DirectCast throws.
    ''' </summary>
    <Extension>
    Public Function DataRow(ByVal dgv As DataGridView, ByVal index As Integer) As DataRow
        Return DirectCast(dgv.Rows(index).DataBoundItem, DataRowView).Row
    End Function

    <Extension>
    Public Sub Add(ByVal columnCollection As DataGridViewColumnCollection, ByVal ParamArray columns() As DataGridViewColumn)
        columnCollection.AddRange(columns)
    End Sub

    <Extension>
    Public Sub Add(ByVal columnCollection As DataColumnCollection, ByVal ParamArray columns() As DataColumn)
        columnCollection.AddRange(columns)
    End Sub

    ''' <summary>
    ''' Disabling makes the cell read-only and greys it. Enabling restores the owning column's
    ''' default colours, not any earlier per-cell style.
    ''' </summary>
    <Extension>
    Public Sub Enable(ByVal cell As DataGridViewCell, ByVal enableState As Boolean)
        cell.ReadOnly = Not enableState
        If enableState Then
            ' Enable
            cell.Style.BackColor = cell.OwningColumn.DefaultCellStyle.BackColor
            cell.Style.ForeColor = cell.OwningColumn.DefaultCellStyle.ForeColor
        Else
            ' Disable
            cell.Style.BackColor = System.Drawing.Color.FromArgb(234, 234, 234)
            cell.Style.ForeColor = System.Drawing.Color.Black
        End If
    End Sub

    ''' <summary>
    ''' The combo box variant also hides the drop-down button while the cell is disabled.
    ''' </summary>
    <Extension>
    Public Sub Enable(ByVal cell As DataGridViewComboBoxCell, ByVal enableState As Boolean)
        cell.ReadOnly = Not enableState
        If enableState Then
            ' Enable
            cell.Style.BackColor = cell.OwningColumn.DefaultCellStyle.BackColor
            cell.Style.ForeColor = cell.OwningColumn.DefaultCellStyle.ForeColor
            cell.DisplayStyle = DataGridViewComboBoxDisplayStyle.ComboBox
        Else
            ' Disable
            cell.Style.BackColor = System.Drawing.Color.LightGray
            cell.Style.ForeColor = System.Drawing.Color.White
            cell.DisplayStyle = DataGridViewComboBoxDisplayStyle.Nothing
        End If
    End Sub

    ''' <summary>
    ''' Gives the pixel offset of the column's left edge by summing the widths of the columns before
    ''' it in collection order. Returns 0 when the column belongs to no grid. Example: widths of 50,
    ''' 80 and 120 give 130 for the third column.
    ''' </summary>
    <Extension>
    Public Function DistanceLeftFromParent(ByVal col As DataGridViewColumn) As Integer
        Dim dgv As DataGridView = col.DataGridView
        If dgv Is Nothing Then Return 0
        ' Shifted column index
        Dim sidx As Integer = dgv.Columns.IndexOf(col)
        If sidx = -1 Then Return 0
        Dim output As Integer = 0
        For i = 0 To sidx - 1
            output += dgv.Columns(i).Width
        Next
        Return output
    End Function

End Module
