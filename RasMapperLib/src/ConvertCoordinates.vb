''' <summary>
''' Lets the user enter or paste X/Y points in a From grid, pick a source and a target .prj
''' projection file, and reproject the points into a To grid. Both grids are bound to two-column
''' Double DataTables, and all editing keys (Delete, Ctrl+C, Ctrl+X, Ctrl+V) go through one shared
''' handler that works on the bound table directly, unbinding the grid while rows change and
''' rebinding it after. Grid row indexes are used as table row indexes, so sorting is turned off
''' whenever a grid is set up. On Convert, complete rows are pulled into arrays, passed through
''' GDALAssist.Projector.TransformPoints, and written back as the To table's whole content.
''' </summary>
Public Class ConvertCoordinates

    ''' <summary>
    ''' Backing table of the From grid; it holds the source points read by the Convert button.
    ''' </summary>
    Dim _dtFrom As New DataTable
    ''' <summary>
    ''' Backing table of the To grid; its content is replaced with the converted points on each
    ''' Convert.
    ''' </summary>
    Dim _dtTo As New DataTable
    Private Sub ConvertCoordinates_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' Both tables get the same X and Y Double columns; GetPrimitives and SetPrimitives rely on
        ' X being column 0 and Y being column 1.
        _dtFrom.Columns.Add(New DataColumn("X", GetType(Double)))
        _dtFrom.Columns.Add(New DataColumn("Y", GetType(Double)))
        _dtTo.Columns.Add(New DataColumn("X", GetType(Double)))
        _dtTo.Columns.Add(New DataColumn("Y", GetType(Double)))
        dgvFrom.DataSource = _dtFrom
        dgvTo.DataSource = _dtTo

        DataGridViewSetupForEditing(dgvFrom)
        DataGridViewSetupForEditing(dgvTo)

        ' Keys are hooked here rather than with Handles so each grid reaches the shared handler
        ' together with its own table.
        AddHandler dgvFrom.KeyDown, AddressOf dgvFrom_KeyDown
        AddHandler dgvTo.KeyDown, AddressOf dgvTo_KeyDown


    End Sub

    ''' <summary>
    ''' Reapplied after every rebind, since resetting DataSource regenerates the columns and their
    ''' SortMode. Columns stay unsortable so a grid row index always names the same DataTable row,
    ''' which the key handler uses to index dt.Rows directly.
    ''' </summary>
    Private Sub DataGridViewSetupForEditing(dgv As DataGridView)

        dgv.AllowUserToAddRows = True
        dgv.AllowUserToDeleteRows = True
        dgv.AllowUserToOrderColumns = False
        dgv.AllowUserToResizeRows = False
        dgv.SelectionMode = DataGridViewSelectionMode.RowHeaderSelect
        dgv.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        dgv.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
        For Each col As DataGridViewColumn In dgv.Columns
            col.SortMode = DataGridViewColumnSortMode.NotSortable
        Next
    End Sub
    Private Sub dgvFrom_KeyDown(sender As Object, e As KeyEventArgs)
        dgv_KeyDown(sender, e, dgvFrom, _dtFrom)
    End Sub
    Private Sub dgvTo_KeyDown(sender As Object, e As KeyEventArgs)
        dgv_KeyDown(sender, e, dgvTo, _dtTo)
    End Sub
    ''' <summary>
    ''' Edits the bound table rather than the grid. Delete removes selected rows or clears the
    ''' selected cell block; Ctrl+C and Ctrl+X write the block's bounding rectangle as tab-separated
    ''' text with carriage-return row ends; Ctrl+V reads that same format back, starting at the
    ''' top-left selected cell.
    ''' </summary>
    Private Sub dgv_KeyDown(sender As Object, e As KeyEventArgs, dgv As DataGridView, dt As DataTable)

        If e.KeyCode = Keys.Delete Then
            dgv.SuspendLayout()

            'If user selected rows, delete those rows, otherwise, delete whatever cells are selected.

            If dgv.SelectedRows.Count > 0 Then
                Dim selectedRows As New List(Of Integer)
                For Each dgr As DataGridViewRow In dgv.SelectedRows
                    selectedRows.Add(dgr.Index)
                Next

                ' Don't assume that SelectedRows is going to come to us in a sorted order
                If selectedRows.Contains(dt.Rows.Count) Then selectedRows.Remove(dt.Rows.Count)
                ' The index equal to dt.Rows.Count is the grid's blank new-row placeholder, which
                ' has no table row, and is dropped above. Removing in descending order keeps lower
                ' indexes valid: with 4 rows and rows 0, 2 and 4 selected, 4 is dropped, then row
                ' 2 and row 0 are removed.
                selectedRows = (From i In selectedRows Order By i Descending).ToList

                ' break databinding to prevent funky pop-up dialogs when indexes get wonky
                dgv.DataSource = Nothing
                For Each r As Integer In selectedRows
                    dt.Rows.RemoveAt(r)
                Next
                dgv.DataSource = dt
                DataGridViewSetupForEditing(dgv)
            Else
                ' Without whole rows selected, the cells' bounding rectangle goes to DeleteRange,
                ' which clears cells, or removes rows when the rectangle spans every column.
                Dim stRow As Integer, enRow As Integer, stCol As Integer, enCol As Integer
                ' figure out range of cells selected
                DataGridViewSelectedRange(dgv, stRow, enRow, stCol, enCol)

                ' break databinding to prevent funky pop-up dialogs when indexes get wonky
                dgv.DataSource = Nothing
                DeleteRange(dt, stRow, enRow, stCol, enCol)
                dgv.DataSource = dt
                DataGridViewSetupForEditing(dgv)
            End If

            dgv.ResumeLayout()
            e.Handled = True

        ElseIf e.Control AndAlso (e.KeyCode = Keys.C Or e.KeyCode = Keys.X) Then
            ' Copy to Clipboard
            Dim resultText As New Text.StringBuilder

            Dim stRow As Integer, enRow As Integer, stCol As Integer, enCol As Integer
            ' figure out range of cells selected
            DataGridViewSelectedRange(dgv, stRow, enRow, stCol, enCol)

            ' Rows inside the rectangle that lie past the table's end (the placeholder row) are
            ' skipped. A DBNull cell writes as an empty string, so empty fields keep their tab
            ' positions.
            For r As Integer = stRow To enRow
                If r < dt.Rows.Count Then ' don't it the table wasn't bigger before.
                    Dim dr As DataRow = dt.Rows(r)
                    Dim rowText As String = ""

                    For c As Integer = stCol To enCol

                        rowText &= dr(c).ToString
                        If c < enCol Then
                            rowText &= vbTab
                        Else
                            rowText &= vbCr
                        End If

                        ' Cut clears each copied cell as it goes; rows left fully empty are
                        ' removed after the clipboard is set.
                        If e.KeyCode = Keys.X Then
                            dr(c) = DBNull.Value
                        End If

                    Next
                    resultText.Append(rowText)
                End If
            Next
            Clipboard.SetText(resultText.ToString)
            e.Handled = True

            If e.KeyCode = Keys.X Then
                dgv.DataSource = Nothing
                RemoveEmptyRows(dt)
                dgv.DataSource = dt
                DataGridViewSetupForEditing(dgv)
            End If
        ElseIf e.Control AndAlso e.KeyCode = Keys.V Then
            ' Splits only on carriage returns, matching the copy format. Blank and whitespace-only
            ' lines are dropped, so they don't take up a target row.
            Dim list As List(Of String) = Clipboard.GetText.Split(New Char() {ControlChars.Cr}, StringSplitOptions.RemoveEmptyEntries).ToList
            Dim rows As String() = list.Where(Function(s) Not String.IsNullOrWhiteSpace(s)).ToArray

            Dim stRow As Integer, enRow As Integer, stCol As Integer, enCol As Integer

            ' figure out range of cells selected
            DataGridViewSelectedRange(dgv, stRow, enRow, stCol, enCol)

            ' With no selected cell the range keeps its Integer.MaxValue and MinValue starting
            ' points, so stRow > enRow and nothing is pasted.
            If stRow > enRow Then Exit Sub

            ' add new rows as needed if we're going to run out of space during the paste
            dgv.DataSource = Nothing

            If (stRow + rows.Length >= dt.Rows.Count) Then
                If dgv.AllowUserToAddRows Then
                    ' Grows the table so the pasted rows fit: pasting 3 rows at stRow 2 into a
                    ' 3-row table gives rowsNeeded 2 + 3 - 3 = 2, so rows 3 and 4 are added.
                    Dim rowsNeeded As Integer = stRow + rows.Count - dt.Rows.Count
                    If rowsNeeded > 0 Then
                        For i As Integer = 1 To rowsNeeded
                            dt.Rows.Add(dt.NewRow)
                        Next
                    End If
                End If
            End If

            Dim curRowIdx As Integer = stRow
            For Each row As String In rows
                Dim cols() As String = row.Split(ControlChars.Tab)
                ' Only reached if the table could not grow; the extra clipboard rows are then
                ' ignored.
                If curRowIdx >= dt.Rows.Count Then Exit For

                Dim dr As DataRow = dt.Rows(curRowIdx)
                Dim curColIdx As Integer = stCol

                ' Fields map to columns left to right from stCol, and fields beyond the last
                ' column are discarded. A read-only column still uses up its field, so that
                ' field's text is dropped.
                For i As Integer = 0 To cols.Length - 1
                    If curColIdx >= dt.Columns.Count Then Exit For
                    If dt.Columns(curColIdx).ReadOnly Then
                        curColIdx += 1
                    Else

                        If curColIdx >= dt.Columns.Count Then Exit For
                        ' Each value is parsed to the column's type; text that fails to parse
                        ' clears the cell to DBNull rather than raising an error.
                        If dt.Columns(curColIdx).DataType = GetType(Double) Then
                            Dim result As Double
                            If Double.TryParse(cols(i), result) Then
                                dr(curColIdx) = result
                            Else
                                dr(curColIdx) = DBNull.Value
                            End If
                        ElseIf dt.Columns(curColIdx).DataType = GetType(Single) Then
                            Dim result As Single
                            If Single.TryParse(cols(i), result) Then
                                dr(curColIdx) = result
                            Else
                                dr(curColIdx) = DBNull.Value
                            End If
                        ElseIf dt.Columns(curColIdx).DataType = GetType(Integer) Then
                            Dim result As Integer
                            If Integer.TryParse(cols(i), result) Then
                                dr(curColIdx) = result
                            Else
                                dr(curColIdx) = DBNull.Value
                            End If
                        ElseIf dt.Columns(curColIdx).DataType = GetType(String) Then
                            dr(curColIdx) = cols(i)
                        End If
                        curColIdx += 1
                    End If
                Next
                curRowIdx += 1
            Next
            e.Handled = True
            dgv.DataSource = dt
            DataGridViewSetupForEditing(dgv)
        End If

    End Sub


    ''' <summary>
    ''' Computes the bounding rectangle of all selected cells, even for a scattered selection: cells
    ''' (row 1, col 0) and (row 3, col 1) give rows 1 to 3 and columns 0 to 1. With nothing
    ''' selected, each start stays above its end.
    ''' </summary>
    Private Sub DataGridViewSelectedRange(dgv As DataGridView, ByRef stRow As Integer, ByRef enRow As Integer, ByRef stCol As Integer, ByRef enCol As Integer)

        stRow = Integer.MaxValue : enRow = Integer.MinValue
        stCol = Integer.MaxValue : enCol = Integer.MinValue
        For Each dgc As DataGridViewCell In dgv.SelectedCells
            stRow = Math.Min(stRow, dgc.RowIndex)
            enRow = Math.Max(enRow, dgc.RowIndex)
            stCol = Math.Min(stCol, dgc.ColumnIndex)
            enCol = Math.Max(enCol, dgc.ColumnIndex)
        Next
    End Sub

    Private Sub DeleteRange(dt As DataTable, stRow As Integer, enRow As Integer, stCol As Integer, enCol As Integer)
        ' set cells to DBNull.Value or DELETE ROWS if entire lines are selected

        If stCol = 0 AndAlso enCol = dt.Columns.Count - 1 Then
            ' remove entire rows
            For r As Integer = enRow To stRow Step -1
                ' Walks bottom-up so removals don't shift rows still to visit; indexes past the
                ' end, such as the placeholder row, are skipped.
                If r < dt.Rows.Count Then dt.Rows.RemoveAt(r)
            Next
        Else
            For r As Integer = stRow To enRow
                If r < dt.Rows.Count Then
                    Dim dr As DataRow = dt.Rows(r)
                    For c As Integer = stCol To enCol
                        dr(c) = DBNull.Value
                    Next
                End If
            Next
            ' Clearing may leave rows with no value at all, and those are removed.
            RemoveEmptyRows(dt)
        End If

    End Sub

    ' Remove _all_ rows that have no values in any cells at all
    Private Sub RemoveEmptyRows(dt As DataTable)
        ' Walks from the last row down so RemoveAt doesn't shift rows not yet checked.
        For r As Integer = dt.Rows.Count - 1 To 0 Step -1
            Dim dr As DataRow = dt.Rows(r)
            Dim removeRow As Boolean = True

            For c As Integer = 0 To dt.Columns.Count - 1
                If Not IsDBNull(dr(c)) Then removeRow = False
            Next

            If removeRow Then dt.Rows.RemoveAt(r)
        Next
    End Sub

    Private Sub txtFromBrowse_Click(sender As Object, e As EventArgs) Handles txtFromBrowse.Click
        Dim file As New OpenFileDialog
        file.Title = "Browse for the spatial reference projection file for this project"

        With file
            ' Starts in the folder of the file already named, else in the folder of
            ' SharedData.RasMapFilename when it is set and that folder exists, else in My
            ' Documents.
            .InitialDirectory = If(IO.File.Exists(txtFromFilename.Text), IO.Path.GetDirectoryName(txtFromFilename.Text), If((SharedData.RasMapFilename <> "" AndAlso IO.Directory.Exists(IO.Path.GetDirectoryName(SharedData.RasMapFilename))), IO.Path.GetDirectoryName(SharedData.RasMapFilename), My.Computer.FileSystem.SpecialDirectories.MyDocuments))
            .Filter = "Spatial Projection Files (*.prj)|*.prj"
            .Multiselect = False
            .FilterIndex = 1
            .RestoreDirectory = False
        End With

        If file.ShowDialog = Windows.Forms.DialogResult.OK Then
            txtFromFilename.Text = file.FileName
        End If
    End Sub

    ''' <summary>
    ''' Same dialog as the From browse, writing its result to the To path box.
    ''' </summary>
    Private Sub txtToBrowse_Click(sender As Object, e As EventArgs) Handles txtToBrowse.Click
        Dim file As New OpenFileDialog
        file.Title = "Browse for the spatial reference projection file for this project"

        With file
            .InitialDirectory = If(IO.File.Exists(txtToFilename.Text), IO.Path.GetDirectoryName(txtToFilename.Text), If((SharedData.RasMapFilename <> "" AndAlso IO.Directory.Exists(IO.Path.GetDirectoryName(SharedData.RasMapFilename))), IO.Path.GetDirectoryName(SharedData.RasMapFilename), My.Computer.FileSystem.SpecialDirectories.MyDocuments))
            .Filter = "Spatial Projection Files (*.prj)|*.prj"
            .Multiselect = False
            .FilterIndex = 1
            .RestoreDirectory = False
        End With

        If file.ShowDialog = Windows.Forms.DialogResult.OK Then
            txtToFilename.Text = file.FileName
        End If
    End Sub

    Private Sub txtFromFilename_TextChanged(sender As Object, e As EventArgs) Handles txtFromFilename.TextChanged
        ' Every change to the path, typed or browsed, passes the path and the contents box to
        ' ProjectionFile.DisplaySRSFileText.
        ProjectionFile.DisplaySRSFileText(txtFromFilename.Text, txtFromContents)

    End Sub

    Private Sub txtToFilename_TextChanged(sender As Object, e As EventArgs) Handles txtToFilename.TextChanged
        ProjectionFile.DisplaySRSFileText(txtToFilename.Text, txtToContents)
    End Sub

    Private Sub btnConvert_Click(sender As Object, e As EventArgs) Handles btnConvert.Click

        ' Both projections are built from whatever is in the path boxes at click time.
        Dim fromSRF As New GDALAssist.ESRIProjection(txtFromFilename.Text)
        Dim toSRF As New GDALAssist.ESRIProjection(txtToFilename.Text)

        Dim pointcount As Integer = Nothing
        Dim srcX As Double() = Nothing
        Dim srcY As Double() = Nothing

        GetPrimitives(_dtFrom, pointcount, srcX, srcY)
        ' pointcount is zero when no row has both X and Y, and the To table is then left
        ' unchanged.
        If pointcount Then

            Dim distances() As Double = New Double(pointcount - 1) {}

            ' Convert all of the from points to the to spatial reference system.
            GDALAssist.Projector.TransformPoints(fromSRF, toSRF, srcX, srcY, distances)

            ' The To table is rebuilt from srcX and srcY after the transform, so the converted
            ' coordinates are taken from those same arrays.
            SetPrimitives(pointcount, srcX, srcY, _dtTo)
        End If
    End Sub

    ''' <summary>
    ''' Collects only rows with both X and Y set, packed to the front, then trims the arrays to
    ''' count. With 3 rows where the middle one lacks Y, count is 2 and x and y hold rows 0 and 2.
    ''' </summary>
    Private Sub GetPrimitives(dt As DataTable, ByRef count As Integer, ByRef x As Double(), ByRef y As Double())
        count = 0
        If dt.Rows.Count = 0 Then Exit Sub

        count = dt.Rows.Count
        If count = 0 Then Exit Sub

        x = New Double(dt.Rows.Count - 1) {}
        y = New Double(dt.Rows.Count - 1) {}
        count = 0
        For i As Integer = 0 To dt.Rows.Count - 1
            Dim dr As DataRow = dt.Rows(i)
            If Not IsDBNull(dr(0)) AndAlso Not IsDBNull(dr(1)) Then
                x(count) = CDbl(dr(0))
                y(count) = CDbl(dr(1))
                count += 1
            End If
        Next
        ' With count 0 this shrinks both arrays to empty.
        ReDim Preserve x(count - 1)
        ReDim Preserve y(count - 1)
    End Sub

    Private Sub SetPrimitives(count As Integer, x As Double(), y As Double(), dt As DataTable)
        ' Existing rows are cleared first, so each conversion replaces the previous result instead
        ' of appending to it.
        dt.Rows.Clear()
        For i As Integer = 0 To count - 1
            Dim dr As DataRow = dt.NewRow()
            dr.Item(0) = x(i)
            dr.Item(1) = y(i)
            dt.Rows.Add(dr)
        Next
    End Sub


End Class
