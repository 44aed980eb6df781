''' <summary>
''' A dialog for editing the name and the start and end elevations of a set of ground line features
''' in a grid, then writing them back to the layer. On load, each feature id becomes one table row
''' in enumeration order, and a per-cell validity array drives the red borders drawn by both paint
''' handlers. Cell edits revalidate through ValidateCell. The bulk-edit buttons transform the
''' rectangle spanned by the selected cells. OK walks the ids again in the same order, so row index
''' and feature id stay paired, and it skips any row holding an invalid cell.
''' </summary>
Public Class GroundLineStartAndEndStationSetter

    Private _layer As GroundLineModificationLayer
    ''' <summary>
    ''' Enumerated once on load and again on OK; both passes rely on the same order so that the nth
    ''' id matches the nth table row.
    ''' </summary>
    Private _fids As IEnumerable(Of Integer)

    ''' <summary>
    ''' Jagged validity flags indexed as (row)(column), where True means the cell is acceptable; it
    ''' stays Nothing until ResetOKArray sizes it from the grid.
    ''' </summary>
    Private _dgvCellOK()() As Boolean = Nothing
    ''' <summary>
    ''' Backing table bound to the grid; OK reads the edited values from it rather than from the
    ''' grid cells.
    ''' </summary>
    Private _dt As DataTable

    ''' <summary>
    ''' Only stores the layer and ids; the table is not built until the form's Load event.
    ''' </summary>
    Sub New(groundLineLayer As GroundLineModificationLayer, fids As IEnumerable(Of Integer))

        ' This call is required by the designer.
        InitializeComponent()

        _layer = groundLineLayer
        _fids = fids

    End Sub

    ''' <summary>
    ''' Builds the three-column table with every column typed as String, so the elevations below are
    ''' stored as their text form and reparsed on OK.
    ''' </summary>
    Private Sub GroundLineStartAndEndStationSetter_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        _dt = New DataTable
        _dt.Columns.Add(New DataColumn("Name", GetType(String)))
        _dt.Columns.Add(New DataColumn("Start Elevation", GetType(String)))
        _dt.Columns.Add(New DataColumn("End Elevation", GetType(String)))

        For Each fid As Integer In _fids
            Dim p = _layer.GetProfile(fid)
            ' A missing profile, or one with fewer than two points, has no distinct first and last
            ' point, so the layer's default profile supplies the shown elevations instead.
            If p Is Nothing OrElse p.Count < 2 Then
                p = _layer.GetDefaultProfile(fid)
            End If

            Dim row = _dt.NewRow()
            row(0) = _layer.GetFeatureName(fid)
            row(1) = p.First().Y
            row(2) = p.Last().Y

            _dt.Rows.Add(row)
        Next
        ' Validity can only be computed once the grid is bound, because ResetOKArray sizes itself
        ' from the grid's row and column counts.
        dgv.DataSource = _dt

        ResetOKArray()

        Dim tt As New ToolTip()
        tt.ShowAlways = True
        tt.SetToolTip(btnCopy, "Copy Values to Clipboard")
        tt.SetToolTip(btnPaste, "Paste Values from Clipboard")
        tt.SetToolTip(btnAdd, "Add a Value to Selected Cells")
        tt.SetToolTip(btnMultiply, "Multiply Selected Cells by a Value")
        tt.SetToolTip(btnReplace, "Replace Text in Selected Cells")
        tt.SetToolTip(btnSetValue, "Set Value in Selected Cells")
        tt.SetToolTip(btnRound, "Round Values in Selected Cells")

        Utilities.Form.DataGridViewSetupForEditing(dgv, False, True, True, False, Nothing)

    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Dim dgvRow = 0
        Dim modifiedFeatures As New HashSet(Of Integer)
        Dim hadInvalidRows = False
        ' Nothing edits the grid while this runs, so each row's flag is worked out once here and
        ' used both for the warning and for skipping the row below.
        Dim rowHasInvalidCell(_dgvCellOK.Length - 1) As Boolean
        For r = 0 To _dgvCellOK.Length - 1
            ' A row counts as invalid as soon as any one of its cell flags is False.
            rowHasInvalidCell(r) = Array.IndexOf(_dgvCellOK(r), False) >= 0
            If rowHasInvalidCell(r) Then hadInvalidRows = True
        Next
        ' The warning is shown before anything is written. No or Cancel leaves the dialog open
        ' with no changes made.
        If hadInvalidRows Then
            Dim t As String = "Any row with an invalid cell will not be saved.  Do you wish to proceed?"
            Select Case MessageBox.Show(t, "Invalid Rows Will Not Save", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Warning)
                Case DialogResult.Cancel, DialogResult.No
                    Exit Sub
            End Select
        End If
        For Each fid As Integer In _fids
            Try
                ' Continue For inside Try still runs Finally, so dgvRow advances for skipped,
                ' failed and written rows alike and stays aligned with fid.
                If rowHasInvalidCell(dgvRow) Then Continue For

                ' The profile is fetched fresh with the same fallback as on load, so the points
                ' being edited match the ones whose elevations were shown.
                Dim p = _layer.GetProfile(fid)
                If p Is Nothing OrElse p.Count < 2 Then
                    p = _layer.GetDefaultProfile(fid)
                End If

                ' The name is written before the elevations are parsed, so a row whose two
                ' elevation cells are both blank still saves its name, even though its profile is
                ' not written and the id is not added to modifiedFeatures.
                _layer.SetFeatureName(fid, _dt.Rows(dgvRow).ItemArray(0).ToString())
                Dim v As Single
                Dim v2 As Single
                Dim isVSpecified = Single.TryParse(_dt.Rows(dgvRow).ItemArray(1).ToString(), v)
                Dim isV2Specified = Single.TryParse(_dt.Rows(dgvRow).ItemArray(2).ToString(), v2)
                ' Only the first and last points change, and each keeps its station while interior
                ' points stay untouched. If only one elevation is given, both ends take it: start
                ' "5" with end blank sets both ends to 5, while start "5" with end "7" sets 5 and
                ' 7.
                If isVSpecified AndAlso Not isV2Specified Then
                    p(0) = New Point2D(p.FirstStation(), v)
                    p(p.Count - 1) = New Point2D(p.LastStation(), v)
                ElseIf Not isVSpecified AndAlso isV2Specified Then
                    p(0) = New Point2D(p.FirstStation(), v2)
                    p(p.Count - 1) = New Point2D(p.LastStation(), v2)
                ElseIf isVSpecified AndAlso isV2Specified Then
                    p(0) = New Point2D(p.FirstStation(), v)
                    p(p.Count - 1) = New Point2D(p.LastStation(), v2)
                Else
                    Continue For
                End If

                _layer.SetProfile(fid, p)
                modifiedFeatures.Add(fid)
            Catch ex As Exception
                ' Any failure while writing one feature drops just that feature; the loop moves on
                ' to the next id.
                Continue For
            Finally
                dgvRow += 1
            End Try
        Next

        ' Reported in one call for all written features; the set may be empty if no row was saved.
        _layer.ForceFeatureChange(New FeatureChangedEventArgs(modifiedFeatures, FeatureChangedType.FeatureModified), True)

        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Draws a border for every grid cell from the flags captured at the last reset, so the flag
    ''' array must have at least as many rows and columns as the grid.
    ''' </summary>
    Private Sub dgv_Paint(sender As Object, e As PaintEventArgs) Handles dgv.Paint
        For r = 0 To dgv.Rows.Count - 1
            For c = 0 To dgv.Columns.Count - 1
                Dim rect = dgv.GetCellDisplayRectangle(c, r, True)
                Utilities.Form.DrawControlBorderRedIfBad(IGraphics.ConvertGraphics(e.Graphics), _dgvCellOK(r)(c), rect, 2)
            Next
        Next
    End Sub

    Private Sub dgv_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs) Handles dgv.CellPainting
        ' Header cells (index -1) and the new-row placeholder have no meaningful flags, so they
        ' are not outlined.
        If e.RowIndex <> -1 AndAlso e.ColumnIndex <> -1 AndAlso Not dgv.Rows(e.RowIndex).IsNewRow Then
            Utilities.Form.DrawControlBorderRedIfBad(IGraphics.ConvertGraphics(e.Graphics), _dgvCellOK(e.RowIndex)(e.ColumnIndex), e.CellBounds, 2)
        End If
    End Sub

    Private Sub ResetOKArray()
        ' One flag row per grid row, including any new-row placeholder; the placeholder's flags
        ' are forced True below.
        ReDim _dgvCellOK(dgv.Rows.Count - 1)
        For r = 0 To dgv.Rows.Count - 1
            ReDim _dgvCellOK(r)(dgv.Columns.Count - 1)
        Next
        For r = 0 To dgv.Rows.Count - 1
            For c = 0 To _dgvCellOK(r).Length - 1
                If dgv.Rows(r).IsNewRow Then
                    _dgvCellOK(r)(c) = True
                Else
                    ' The refresh is suppressed here because the whole grid is being initialised,
                    ' and repainting per cell would be wasted.
                    ValidateCell(r, c, False)
                End If
            Next
        Next
    End Sub

    Private Sub dgv_CellValidated(sender As Object, e As DataGridViewCellEventArgs) Handles dgv.CellValidated
        ValidateCell(e.RowIndex, e.ColumnIndex)
    End Sub

    Private Sub ValidateCell(rowIdx As Integer, colIdx As Integer, Optional refresh As Boolean = True)
        ' The guards cover header indices, the placeholder row and calls that arrive before the
        ' array exists.
        If rowIdx <> -1 AndAlso colIdx <> -1 AndAlso Not dgv.Rows(rowIdx).IsNewRow AndAlso Not _dgvCellOK Is Nothing Then
            Dim prev = _dgvCellOK(rowIdx)(colIdx)
            If colIdx = 1 Then
                ' An empty elevation is valid because OK treats a blank end as taking the other
                ' end's value; otherwise the text must parse as Single. Column 0 (name) is always
                ' valid.
                If String.IsNullOrEmpty(_dt.Rows(rowIdx).ItemArray(1).ToString()) Then
                    _dgvCellOK(rowIdx)(colIdx) = True
                Else
                    Dim v As Single
                    _dgvCellOK(rowIdx)(colIdx) = Single.TryParse(_dt.Rows(rowIdx).ItemArray(1).ToString(), v)
                End If
            ElseIf colIdx = 2 Then
                If String.IsNullOrEmpty(_dt.Rows(rowIdx).ItemArray(2).ToString()) Then
                    _dgvCellOK(rowIdx)(colIdx) = True
                Else
                    Dim v As Single
                    _dgvCellOK(rowIdx)(colIdx) = Single.TryParse(_dt.Rows(rowIdx).ItemArray(2).ToString(), v)
                End If
            Else
                _dgvCellOK(rowIdx)(colIdx) = True
            End If

            ' Repainting only when the flag flips avoids redrawing the grid on every edit that
            ' leaves validity unchanged.
            If refresh AndAlso Not _dgvCellOK(rowIdx)(colIdx) = prev Then
                dgv.Refresh()
                dgv.InvalidateCell(dgv.Rows(rowIdx).Cells(colIdx))
            End If
        End If
    End Sub

    Private Sub dgv_ColumnHeaderMouseClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles dgv.ColumnHeaderMouseClick
        dgv.ClearSelection()
        ' Clicking a column header switches to column selection and selects the whole column, so
        ' the bulk buttons can act on one field for all features.
        dgv.SelectionMode = DataGridViewSelectionMode.ColumnHeaderSelect
        dgv.Columns(e.ColumnIndex).Selected = True
    End Sub

    Private Sub dgv_RowHeaderMouseClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles dgv.RowHeaderMouseClick
        dgv.SelectionMode = DataGridViewSelectionMode.RowHeaderSelect
        dgv.Rows(e.RowIndex).Selected = True
    End Sub

    ''' <summary>
    ''' Shared bounds written by DataGridViewSelectedRange and read by each bulk-edit button
    ''' immediately after it runs.
    ''' </summary>
    Dim stRow As Integer
    Dim enRow As Integer
    Dim stCol As Integer
    Dim enCol As Integer
    ''' <summary>
    ''' Reduces the selection to its bounding rectangle. For example, selecting (row 1, col 2) and
    ''' (row 3, col 1) gives rows 1–3 and cols 1–2, so cells inside that rectangle that were not
    ''' selected are edited too. Callers check SelectedCells.Count &gt; 0 first, otherwise the
    ''' bounds would remain at MaxValue/MinValue.
    ''' </summary>
    Private Sub DataGridViewSelectedRange()
        stRow = Integer.MaxValue
        enRow = Integer.MinValue
        stCol = Integer.MaxValue
        enCol = Integer.MinValue
        For Each dgvCell As DataGridViewCell In dgv.SelectedCells
            stRow = Math.Min(stRow, dgvCell.RowIndex)
            enRow = Math.Max(enRow, dgvCell.RowIndex)
            stCol = Math.Min(stCol, dgvCell.ColumnIndex)
            enCol = Math.Max(enCol, dgvCell.ColumnIndex)
        Next
    End Sub

    Private Sub btnAdd_Click(sender As Object, e As EventArgs) Handles btnAdd.Click
        If dgv.SelectedCells.Count > 0 Then
            Dim s As String
            s = InputBox("Enter the Value to Add to the Selected Cells.", "Add Value", "0.0")

            ' A blank entry, including pressing Cancel on the input box, quietly aborts.
            If Trim(s) = "" Then
                Exit Sub
            End If

            Dim myV As Double
            If Double.TryParse(s, myV) = False Then
                MsgBox("Error reading user entered Value")
                Exit Sub
            End If

            Using New WaitCursor(Me)

                DataGridViewSelectedRange()

                For RowID = stRow To enRow
                    If RowID < dgv.Rows.Count Then
                        Dim row As DataGridViewRow = dgv.Rows(RowID)
                        For cIDX = stCol To enCol
                            Dim V As Single
                            ' Cells whose text does not parse as Single are left alone. Otherwise
                            ' the Double sum is narrowed back to Single, so "12.5" plus 0.25 gives
                            ' 12.75.
                            If Single.TryParse(System.Convert.ToString(row.Cells(cIDX).Value), V) = True Then
                                V = V + myV
                                row.Cells(cIDX).Value = V
                            End If
                        Next
                    End If
                Next
            End Using
        End If
    End Sub

    Private Sub btnMultiply_Click(sender As Object, e As EventArgs) Handles btnMultiply.Click
        If dgv.SelectedCells.Count > 0 Then
            Dim s As String
            s = InputBox("Enter the Value to Multiply to the Selected Cells.", "Multiple Value", "1.0")

            If Trim(s) = "" Then
                Exit Sub
            End If

            Dim myV As Double
            If Double.TryParse(s, myV) = False Then
                MsgBox("Error reading user entered Value")
                Exit Sub
            End If

            Using New WaitCursor(Me)

                DataGridViewSelectedRange()

                For RowID = stRow To enRow
                    If RowID < dgv.Rows.Count Then
                        Dim row As DataGridViewRow = dgv.Rows(RowID)
                        For cIDX = stCol To enCol
                            Dim V As Single

                            ' Same parse filter as Add; "4" times 2.5 becomes 10.
                            If Single.TryParse(System.Convert.ToString(row.Cells(cIDX).Value), V) = True Then
                                V = V * myV
                                row.Cells(cIDX).Value = V
                            End If
                        Next
                    End If
                Next
            End Using
        End If
    End Sub

    Private Sub btnSetValue_Click(sender As Object, e As EventArgs) Handles btnSetValue.Click
        If dgv.SelectedCells.Count > 0 Then
            Dim s As String
            s = InputBox("Enter the Value to Set for the Selected Cells.", "Set Value", " ")

            If Trim(s) = "" Then
                Exit Sub
            End If

            Dim myV As Double
            If Double.TryParse(s, myV) = False Then
                MsgBox("Error reading user entered Value")
                Exit Sub
            End If

            Using New WaitCursor(Me)

                DataGridViewSelectedRange()

                For RowID = stRow To enRow
                    If RowID < dgv.Rows.Count Then
                        Dim row As DataGridViewRow = dgv.Rows(RowID)
                        For cIDX = stCol To enCol
                            ' There is no parse filter here, so every cell in the rectangle gets
                            ' the number, including a name cell if that column lies within the
                            ' selection.
                            row.Cells(cIDX).Value = myV
                        Next
                    End If
                Next
            End Using
        End If
    End Sub

    Private Sub btnReplace_Click(sender As Object, e As EventArgs) Handles btnReplace.Click
        If dgv.SelectedCells.Count > 0 Then
            ' The dialog's find field is prefilled with the first selected cell's value.
            Dim gi As New ShowGetInput2("Replace Values", "Find Value", "Replace Value", dgv.SelectedCells(0).Value.ToString(), "", ShowGetInput.TextOrNumber.RealNumber, ShowGetInput.TextOrNumber.RealNumber, Nothing, Nothing, 0, 0)
            gi.ShowDialog()
            If gi.Success Then

                Dim findV As String = Trim(gi.TextValue1)
                Dim replV As String = Trim(gi.TextValue2)
                ' Both find and replace text must be non-blank, otherwise nothing is changed.
                If findV = "" Then Exit Sub
                If replV = "" Then Exit Sub

                Using New WaitCursor(Me)

                    DataGridViewSelectedRange()

                    For RowID = stRow To enRow
                        If RowID < dgv.Rows.Count Then
                            Dim row As DataGridViewRow = dgv.Rows(RowID)
                            For cIDX = stCol To enCol
                                Dim V As Single
                                If Single.TryParse(System.Convert.ToString(row.Cells(cIDX).Value), V) = True Then
                                    ' The replacement works on the number's text form and then
                                    ' parses it again. For example, 102.5 with find "2" and
                                    ' replace "7" becomes 107.5. If the new text does not parse,
                                    ' the cell is left as it is.
                                    Dim s As String = V
                                    If Single.TryParse(Replace(V, findV, replV), V) Then
                                        row.Cells(cIDX).Value = V
                                    End If
                                End If
                            Next
                        End If
                    Next

                End Using

            End If
        End If
    End Sub

    Private Sub btnRound_Click(sender As Object, e As EventArgs) Handles btnRound.Click
        If dgv.SelectedCells.Count > 0 Then
            Dim s As String
            s = InputBox("Enter the number of decimal places to round to.", "Set Value", "2")

            If Trim(s) = "" Then
                Exit Sub
            End If

            Dim numDec As Integer
            ' Math.Round on a Double accepts 0 to 15 decimal places, so anything outside that
            ' range is rejected before the loop.
            If Integer.TryParse(s, numDec) = False OrElse numDec < 0 OrElse numDec > 15 Then
                MsgBox("Error reading user entered Value")
                Exit Sub
            End If

            Using New WaitCursor(Me)

                DataGridViewSelectedRange()

                For RowID = stRow To enRow
                    If RowID < dgv.Rows.Count Then
                        Dim row As DataGridViewRow = dgv.Rows(RowID)
                        For cIDX = stCol To enCol
                            Dim V As Single

                            If Single.TryParse(System.Convert.ToString(row.Cells(cIDX).Value), V) = True Then
                                ' The Single is widened to Double for rounding and then stored
                                ' back as Single; 3.14159 with 2 places becomes 3.14.
                                V = System.Math.Round(V, numDec)
                                row.Cells(cIDX).Value = V
                            End If
                        Next
                    End If
                Next
            End Using
        End If

    End Sub
End Class
