' Lets the user turn chosen polyline features into named profile lines through a grid bound to a
' DataTable with an add checkbox, a hidden FID, the feature name and a proposed name. ValidateRow
' keeps one flag per row in _okArr. A name is valid only if it is non-empty and matches neither an
' existing profile line nor another row already flagged valid. These flags drive the red borders
' drawn in CellPainting and Paint, and they decide which checked rows OK adds through RasMapper.
' Closing without OK is routed through the cancel handler.
Imports System.ComponentModel
Public Class CreateMultipleProfileLines


#Region "Variables"
    Private Const _sAddProfileLine As String = "Add As Profile Line"
    Private Const _sFID As String = "FID"
    Private Const _sFeatureName As String = "Feature Name"
    Private Const _sProfileLineName As String = "Profile Line Name"
    Dim _cellClick As Boolean
    Dim _currentCol As Integer = 1 'default to column of the profile line name
    Dim _currentFID As Integer
    Dim _resetRow As Boolean = False
    Dim _fids As List(Of Integer)
    ''' <summary>
    ''' _okArr is indexed in step with dgv.Rows and is rebuilt by ResetOKArray. A False entry marks
    ''' a blank or duplicate profile line name.
    ''' </summary>
    Dim _okArr() As Boolean
    Dim _dtFeatures As DataTable
    Dim _layer As PolylineFeatureLayer
    Dim _addAll As Boolean
    ''' <summary>
    ''' _clickedOK and _clickedCancel let FormClosing tell a button close from any other close.
    ''' </summary>
    Dim _clickedOK As Boolean = False
    Dim _clickedCancel As Boolean = False
#End Region


    Public Sub New(ByVal layer As PolylineFeatureLayer, ByVal fids As List(Of Integer), Optional ByVal markAllAsAdd As Boolean = True)

        ' This call is required by the designer
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me._fids = fids
        Me._layer = layer
        Me._addAll = markAllAsAdd
    End Sub

    Private Sub CreateMultipleProfileLines_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Me.CenterToParent()
        _dtFeatures = New DataTable()
        ' The table is bound before its columns are added, so the grid generates a matching column
        ' for each Add. That is why dgv.Columns can be indexed by name right after each one.
        Me.dgv.DataSource = _dtFeatures
        'Add check box column
        _dtFeatures.Columns.Add(New DataColumn(_sAddProfileLine, GetType(Boolean)))
        'Add FID
        _dtFeatures.Columns.Add(New DataColumn(_sFID, GetType(Integer)))
        Me.dgv.Columns(_sFID).ReadOnly = True
        'Add feature name
        _dtFeatures.Columns.Add(New DataColumn(_sFeatureName, GetType(String)))
        Me.dgv.Columns(_sFeatureName).DefaultCellStyle.BackColor = SystemColors.Control
        Me.dgv.Columns(_sFeatureName).ReadOnly = True
        'Add profile line name
        _dtFeatures.Columns.Add(New DataColumn(_sProfileLineName, GetType(String)))

        'Hide FID
        Me.dgv.Columns(_sFID).Visible = False

        Utilities.Form.DataGridViewSetupForEditing(Me.dgv, False, True, True, False, Nothing)
        Me.dgv.SelectionMode = DataGridViewSelectionMode.CellSelect
        Me.dgv.AllowUserToDeleteRows = False
        Me.dgv.RowHeadersWidth = 40
        Me.dgv.Columns(_sAddProfileLine).Width = 50
        'Add rows, pre-populating for the selected features
        For i = 0 To _fids.Count - 1
            Dim row As DataRow
            row = _dtFeatures.NewRow
            row(_sFeatureName) = _layer.GetFeatureName(_fids(i))
            ' The proposed profile line name starts as the feature's own name, so the user only
            ' edits the names that need changing.
            row(_sProfileLineName) = _layer.GetFeatureName(_fids(i))
            row(_sFID) = _fids(i)
            row(_sAddProfileLine) = _addAll
            _dtFeatures.Rows.Add(row)
        Next

        Me.dgv.AutoResizeColumns()
        ' Validation runs only after every row exists, because the duplicate check scans the whole
        ' grid.
        ResetOKArray()
    End Sub
    Private Sub ResetOKArray()
        ' ReDim gives a fresh all-False array, and rows are validated from the top down, so each
        ' row is compared only with earlier rows already flagged valid. For example, if two rows
        ' are both named A, row 0 finds no valid clash and is OK, and row 1 then finds row 0 and
        ' is flagged as a duplicate.
        ReDim _okArr(dgv.Rows.Count - 1)
        For i As Integer = 0 To dgv.Rows.Count - 1
            ValidateRow(i, refresh:=False)
        Next
    End Sub
    Private Sub ValidateRow(ByVal rowIdx As Integer, Optional ByVal refresh As Boolean = True)
        ' Row index -1 has no entry in _okArr, so it is ignored.
        If rowIdx = -1 Then Exit Sub
        Dim oldok As Boolean = _okArr(rowIdx)
        Dim newok As Boolean = True
        'check name
        dgv.Rows(rowIdx).Cells(_sProfileLineName).ToolTipText = ""
        If dgv.Rows(rowIdx).Cells(_sProfileLineName).Value Is Nothing Then
            newok = False
            dgv.Rows(rowIdx).Cells(_sProfileLineName).ToolTipText = "Must have a name"
        ElseIf String.IsNullOrEmpty(dgv.Rows(rowIdx).Cells(_sProfileLineName).Value.ToString) Then
            newok = False
            dgv.Rows(rowIdx).Cells(_sProfileLineName).ToolTipText = "Must have a name"
        End If

        _okArr(rowIdx) = newok
        ' The duplicate check runs only for a non-empty name, and it skips this row so the name
        ' does not match itself.
        If newok Then
            Dim duplicate As Boolean = DuplicateNamesExists(dgv.Rows(rowIdx).Cells(_sProfileLineName).Value.ToString, rowIdx)
            If duplicate Then dgv.Rows(rowIdx).Cells(_sProfileLineName).ToolTipText = "Already a profile line named this"
            _okArr(rowIdx) = Not duplicate
        End If

        ' Repainting happens only when the flag flips and the caller asked for it. ResetOKArray
        ' passes False for its bulk pass.
        If refresh AndAlso _okArr(rowIdx) <> oldok Then
            Call dgv.Refresh()
            dgv.InvalidateCell(dgv.Rows(rowIdx).Cells(_sProfileLineName))
        End If
    End Sub

    ''' <summary>
    ''' Returns True when name matches a named feature of the current profile line layer, or a
    ''' different grid row whose _okArr flag is True. Because only valid rows count, the first row
    ''' to hold a name keeps it and later copies are flagged.
    ''' </summary>
    Private Function DuplicateNamesExists(ByVal name As String, Optional ByVal skipRowIdx As Integer = -1) As Boolean
        Dim val As Boolean = False
        Dim prolineLayer As PolylineFeatureLayer = SharedData.RasMapper.FeaturesGroup.ProfileLineLayer
        For i As Integer = 0 To prolineLayer.FeatureCount - 1
            If Not prolineLayer.GetFeatureName(i) Is Nothing AndAlso Not String.IsNullOrEmpty(prolineLayer.GetFeatureName(i)) Then
                If prolineLayer.GetFeatureName(i) = name Then
                    val = True
                    Exit For
                End If
            End If
        Next
        'Check Datatable for same name still adding
        If Not val Then
            For i As Integer = 0 To dgv.Rows.Count - 1
                If i <> skipRowIdx Then
                    If Not dgv.Rows(i).Cells(_sProfileLineName).Value Is Nothing AndAlso Not String.IsNullOrEmpty(dgv.Rows(i).Cells(_sProfileLineName).Value.ToString) Then
                        If dgv.Rows(i).Cells(_sProfileLineName).Value.ToString = name AndAlso _okArr(i) Then
                            val = True
                            Exit For
                        End If
                    End If
                End If
            Next
        End If
        Return val
    End Function
    ''' <summary>
    ''' Remembers the FID of the first selected cell's row, so other handlers find that row by FID
    ''' through FindRowIndexWithFID instead of by a stored row index.
    ''' </summary>
    Private Sub dgv_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dgv.SelectionChanged
        If _resetRow Then
            _resetRow = False
            dgv.CurrentCell = dgv.Rows(FindRowIndexWithFID(_currentFID)).Cells(_currentCol)
        End If
        If Me.dgv.SelectedCells.Count > 0 Then
            Dim row As Integer = Me.dgv.SelectedCells(0).RowIndex
            Dim oRow As DataGridViewRow = Me.dgv.Rows(row)
            _currentFID = CInt(oRow.Cells(_sFID).Value)
        End If
    End Sub
    Private Sub dgv_CellClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgv.CellClick
        Dim rasColIdx As Integer = Me.dgv.Columns(_sAddProfileLine).Index
        ' Clicks in the checkbox column toggle the value here, on the row found from _currentFID,
        ' because CellBeginEdit cancels normal editing of that column.
        If e.ColumnIndex = rasColIdx AndAlso e.RowIndex >= 0 Then
            'Need to special handle click action for check box
            Dim val As Boolean = CBool(Me.dgv.Rows(FindRowIndexWithFID(_currentFID)).Cells(e.ColumnIndex).Value)
            Me.dgv.Rows(FindRowIndexWithFID(_currentFID)).Cells(e.ColumnIndex).Value = Not val
        End If
        _cellClick = True
        _currentCol = e.ColumnIndex
    End Sub
    Private Sub dgv_CellBeginEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellCancelEventArgs) Handles dgv.CellBeginEdit
        Dim rasColIdx As Integer = Me.dgv.Columns(_sAddProfileLine).Index
        ' Blocking the edit leaves CellClick as the only way the checkbox value changes, so one
        ' click toggles it exactly once.
        If e.ColumnIndex = rasColIdx Then
            e.Cancel = True
        End If
        _cellClick = True
    End Sub
    Private Sub dgv_CellEndEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgv.CellEndEdit
        _cellClick = False
    End Sub
    Private Function FindRowIndexWithFID(ByVal fid As Integer) As Integer
        Dim val As Integer = -1
        For Each oRow As DataGridViewRow In dgv.Rows
            If CInt(oRow.Cells(_sFID).Value) = fid Then
                val = oRow.Index
                Exit For
            End If
        Next
        Return val
    End Function
    Private Sub dgv_ColumnHeaderMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles dgv.ColumnHeaderMouseClick
        'Set full column selection
        Me.dgv.ClearSelection()
        ' A column header click switches the grid to column-header selection so the whole column
        ' can be selected. A row header click switches it to row-header selection.
        Me.dgv.SelectionMode = DataGridViewSelectionMode.ColumnHeaderSelect
        Me.dgv.Columns(e.ColumnIndex).Selected = True
    End Sub
    Private Sub dgv_RowHeaderMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles dgv.RowHeaderMouseClick
        Me.dgv.SelectionMode = DataGridViewSelectionMode.RowHeaderSelect
        Me.dgv.Rows(e.RowIndex).Selected = True
    End Sub
    Private Sub dgv_CellValidated(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgv.CellValidated
        ValidateRow(e.RowIndex, True)
    End Sub
    Private Sub dgv_CellPainting(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellPaintingEventArgs) Handles dgv.CellPainting
        If e.RowIndex <> -1 AndAlso e.ColumnIndex <> -1 AndAlso Not Me.dgv.Rows(e.RowIndex).IsNewRow Then
            Dim colIdx As Integer = -1
            ' Only the profile line name column gets the validity border, drawn from the row's
            ' _okArr flag and the cell bounds.
            If e.ColumnIndex = dgv.Columns(_sProfileLineName).Index Then colIdx = e.ColumnIndex
            If colIdx <> -1 Then
                Utilities.Form.DrawControlBorderRedIfBad(IGraphics.ConvertGraphics(e.Graphics), _okArr(e.RowIndex), e.CellBounds, 2)
            End If
        End If
    End Sub
    Private Sub dgv_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles dgv.Paint
        'Profile line right-click checkbox is being checked and cannot be unchecked
        'The root issue relates to SelectionMode = DataGridViewSelectionMode.ColumnHeaderSelect 
        'The above line was painting the rectangle over the checkbox (even though nothing is selected) 
        For i As Integer = 0 To dgv.Rows.Count - 1
            ' Passing True returns only the visible part of the cell, so rows scrolled out of view
            ' get an empty rectangle.
            Dim r As Rectangle = dgv.GetCellDisplayRectangle(dgv.Columns(_sProfileLineName).Index, i, True)
            Utilities.Form.DrawControlBorderRedIfBad(IGraphics.ConvertGraphics(e.Graphics), _okArr(i), r, 2)
        Next
    End Sub
    Private Sub dgv_CellValueChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgv.CellValueChanged
        'Revalidate only when the profile line name changes
        If e.RowIndex <> -1 AndAlso e.ColumnIndex <> -1 AndAlso e.ColumnIndex = dgv.Columns(_sProfileLineName).Index Then
            ValidateRow(e.RowIndex, True)
            'Other flagged rows may no longer clash with the edited row
            For i As Integer = 0 To _okArr.Length - 1
                ' For example, if rows 2 and 5 are both named A and row 2 is renamed B, row 5 no
                ' longer finds a valid clash and becomes OK.
                If i <> e.RowIndex AndAlso Not _okArr(i) Then ValidateRow(i, True)
            Next
        End If
    End Sub
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        'Validate; fields not blank, names unique
        Dim hasDup As Boolean = False
        ' Any False flag, from a blank name or a duplicate, triggers the warning. Answering No
        ' leaves the dialog open for edits.
        For i As Integer = 0 To _okArr.Length - 1
            If Not _okArr(i) Then hasDup = True
        Next
        If hasDup Then
            Dim r As DialogResult = MessageBox.Show("Profile Lines with specified names already exist (shown in red box).  These will not be added. Do you wish to Continue?", "Duplicate Names Found", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
            If r = DialogResult.No Then
                Exit Sub
            End If
        End If

        ' All additions happen inside one PlotLayerConsolidator scope, which is disposed once the
        ' loop ends.
        Using consolidator As New PlotLayerConsolidator(SharedData.RasMapper)
            For i As Integer = 0 To dgv.Rows.Count - 1
                ' A row is added only when it is both valid and checked. Invalid rows are skipped
                ' even if checked, as the warning says.
                If _okArr(i) Then
                    Dim row As DataGridViewRow = dgv.Rows(i)
                    If row.Cells(_sAddProfileLine).Value = True Then
                        SharedData.RasMapper.AddProfileLineNewWorld(CStr(row.Cells(_sProfileLineName).Value), _layer.GetPolyline(CInt(row.Cells(_sFID).Value)))
                    End If
                End If
            Next
        End Using
        ' Setting _clickedOK before Close stops FormClosing from routing this close through the
        ' cancel handler.
        _clickedOK = True
        Me.Close()
    End Sub
    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        _clickedCancel = True
        Me.Close()
    End Sub
    Private Sub Me_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' If neither flag is set, the form is closing by another route, such as the close box, and
        ' the close is treated as a cancel. Both flags are then cleared, so a later close is
        ' judged afresh.
        If Not _clickedCancel AndAlso Not _clickedOK Then
            'X clicked
            Call btnCancel_Click(Nothing, Nothing)
        End If
        _clickedOK = False
        _clickedCancel = False
    End Sub
End Class
