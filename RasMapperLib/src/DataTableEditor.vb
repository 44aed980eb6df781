''' <summary>
''' Edits a copy of a DataTable in a grid dialog and hands the edited table back through ResultTable
''' when OK is clicked. Init builds a working table in which non-Boolean columns become String
''' columns. Load binds a copy of that table to the grid, adds units to the headers and records each
''' new header against its bare name in _columnNameWithUnitsToColumnName, which every later hide,
''' filter and validation step depends on. Each cell's validity is kept in _dgvCellOK, which
''' CellPainting reads to draw red borders, and ResetOKArray must run again whenever rows or columns
''' change. The bulk-edit buttons act on the selection rectangle from DataGridViewSelectedRange. The
''' parameter and region combo boxes and the override checkbox all lead into
''' cbParameter_SelectedIndexChanged, which decides which columns are visible.
''' </summary>
Public Class DataTableEditor
    ''' <summary>
    ''' Set only by OK_Button_Click to the table bound to the grid, so non-Boolean values come back
    ''' as text and the field stays Nothing after Cancel.
    ''' </summary>
    Public ResultTable As DataTable
    ''' <summary>
    ''' Working table built by Init. The grid binds to a Copy of it, so edits never reach this
    ''' instance.
    ''' </summary>
    Private _initialDT As DataTable
    ''' <summary>
    ''' Read only in the Load handler, so it must be set before the dialog is shown.
    ''' </summary>
    Public CanAddRows As Boolean = False
    Public CanAddColumns As Boolean = False
    ''' <summary>
    ''' When Nothing, btnAddColumn_Click gives a new column the type of the table's last column.
    ''' </summary>
    Public NewColumnType As Type
    'Data Grid Editing Variables
    Private _stRow As Integer
    ''' <summary>
    ''' Together with the fields around it, holds the bounding rectangle of the current selection,
    ''' filled in by DataGridViewSelectedRange before each bulk edit.
    ''' </summary>
    Private _enRow As Integer
    Private _stCol As Integer
    Private _enCol As Integer
    ''' <summary>
    ''' Jagged validity flags indexed as [row][column], with True meaning the cell is valid. They
    ''' are sized by ResetOKArray to the grid's row and column counts at that moment.
    ''' </summary>
    Private _dgvCellOK()() As Boolean = Nothing

    ''' <summary>
    ''' Allowed column names. Can be unit adjusted, so just the name without units must match.
    ''' </summary>
    ''' <remarks>If left empty, no restrictions will be enforced</remarks>
    Public AllowedNewColumnNames As New List(Of String)
    ''' <summary>
    ''' Columns which are forbidden to be shown (without units)
    ''' </summary>
    Public HideColumnNames As New HashSet(Of String)

    ''' <summary>
    ''' Simple form: the columns stay editable, and because _associatedColumnNamesPerParameter stays
    ''' Nothing, column filtering uses the "Base Override - " prefix rule.
    ''' </summary>
    Public Sub New(dt As DataTable)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Init(dt, False)

    End Sub

    ''' <summary>
    ''' The selector lists are modified in place: "All Parameters" and "All Regions" are inserted at
    ''' index 0 of the caller's lists whenever they hold more than one entry.
    ''' </summary>
    Public Sub New(dt As DataTable,
                   parametersForSelector As List(Of String),
                   associatedColumnNamesPerParameter As List(Of List(Of String)),
                   regionNames As List(Of String),
                   Optional showOverride As Boolean = False,
                   Optional onlyRead As Boolean = False,
                   Optional extraParameter As Tuple(Of String, Single) = Nothing)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        chbBaseOverride.Visible = showOverride
        ' The override checkbox starts checked only when it is shown and the table is editable.
        If showOverride And Not onlyRead Then chbBaseOverride.Checked = True
        ' Init hides both selectors, so it has to run before the visibility settings below, which
        ' then decide the final state.
        Init(dt, onlyRead)
        ' Position chk in cbParameter.Items must address the same entry in the column-name lists,
        ' so both lists need equal length before the paired inserts below.
        If associatedColumnNamesPerParameter.Count <> parametersForSelector.Count Then Throw New ArgumentException("parametersForSelector must have the same number of items as associatedColumnNamesPerParameter")
        ' For example, ["A","B"] becomes ["All Parameters","A","B"], and an empty column list is
        ' inserted at index 0, so the "All" entry adds no columns of its own. A single parameter
        ' gets no "All" entry and its selector stays hidden.
        If parametersForSelector.Count > 1 Then
            parametersForSelector.Insert(0, "All Parameters")
            associatedColumnNamesPerParameter.Insert(0, New List(Of String))
            cbParameter.Visible = True
            lblParameter.Visible = True
        Else
            cbParameter.Visible = False
            lblParameter.Visible = False
        End If
        ' Regions follow the same rule. With one region or none, nothing is inserted and the
        ' selector stays hidden.
        If regionNames.Count > 1 Then
            regionNames.Insert(0, "All Regions")
            cbRegions.Visible = True
            lblRegions.Visible = True
        Else
            cbRegions.Visible = False
            lblRegions.Visible = False
        End If
        If Not extraParameter Is Nothing Then
            ' A NaN value leaves the box empty, which matches OK_Button_Click turning an empty box
            ' back into NaN text.
            If Not Single.IsNaN(extraParameter.Item2) Then tbSCSResetTime.Text = extraParameter.Item2.ToString()
            ' The box is disabled only when the table is editable and the override checkbox is
            ' shown.
            tbSCSResetTime.Enabled = onlyRead Or Not showOverride
        Else
            ' Once the box is hidden, AllowApplyIfAllGood treats the time as valid.
            tbSCSResetTime.Visible = False
            lblscs.Visible = False
        End If
        cbParameter.DataSource = parametersForSelector
        cbRegions.DataSource = regionNames

        ' Stored after the inserts above, so index 0 of this list matches the "All Parameters"
        ' item.
        _associatedColumnNamesPerParameter = associatedColumnNamesPerParameter

    End Sub
    ''' <summary>
    ''' Every non-Boolean column is copied as a String column that keeps its ReadOnly flag, so
    ''' numeric values are edited as text and checked by parsing in ValidateCell. Boolean columns
    ''' keep their type so they still show as checkboxes.
    ''' </summary>
    Private Sub Init(dt As DataTable, onlyRead As Boolean)
        Dim dt1 As New DataTable
        For i = 0 To dt.Columns.Count - 1
            Dim dc As DataColumn
            If dt.Columns(i).DataType IsNot GetType(Boolean) Then
                dc = New DataColumn(dt.Columns(i).ColumnName)
                dc.DataType = GetType(String)
                dc.ReadOnly = dt.Columns(i).ReadOnly
                dt1.Columns.Add(dc)
            Else
                dc = New DataColumn(dt.Columns(i).ColumnName, dt.Columns(i).DataType)
                dt1.Columns.Add(dc)
            End If
            ' Read-only mode locks every column, Boolean ones included.
            If onlyRead Then dc.ReadOnly = True
        Next
        ' Values are copied by column position. The working table has the same column order as the
        ' source, so values land in matching columns and numbers are stored as text.
        For i = 0 To dt.Rows.Count - 1
            Dim dr = dt1.NewRow
            For j = 0 To dt.Columns.Count - 1
                dr(j) = dt.Rows(i).Item(j)
            Next
            dt1.Rows.Add(dr)
        Next
        ' Only the editing buttons are disabled. Copy stays available in read-only mode.
        If onlyRead Then
            btnAdd.Enabled = False
            btnMultiply.Enabled = False
            btnReplace.Enabled = False
            btnSetValue.Enabled = False
            btnRound.Enabled = False
            btnPaste.Enabled = False
        End If
        _initialDT = dt1
        ResetOKArray()
        ' Both selectors start hidden here. The selector constructor shows them again only when
        ' there is more than one choice.
        cbParameter.Visible = False
        lblParameter.Visible = False
        cbRegions.Visible = False
        lblRegions.Visible = False
    End Sub

    Private Sub DataTableEditor_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Me.btnAddRow.Enabled = Me.CanAddRows
        Me.btnAddColumn.Enabled = Me.CanAddColumns

        'Format the Data tables
        dgv.AllowUserToOrderColumns = False
        ' With no new-row placeholder, rows can only be added through btnAddRow_Click.
        dgv.AllowUserToResizeRows = False
        dgv.AllowUserToDeleteRows = False
        dgv.AllowUserToAddRows = False


        Utilities.Form.DataGridViewSetupForEditing(dgv, False, False, True, True, New Utilities.Form.DGVKeydownRules(True, AddressOf dgv_CellValueChanged, False))

        ' Validation is detached while the grid is bound and its headers are rewritten, because
        ' _dgvCellOK is not yet sized for the new rows. It is attached again once setup is done.
        RemoveHandler dgv.CellValidated, AddressOf dgv_CellValidated
        dgv.DataSource = _initialDT.Copy()
        ' For example, "Maximum Deficit" with units u becomes "Maximum Deficit (u)", and the map
        ' records that header against "Maximum Deficit". Columns with no units keep their header
        ' and map to themselves.
        For i = 0 To dgv.Columns.Count - 1
            Dim unitsForParameter = GetUnitsForParameter(dgv.Columns(i).HeaderText)
            Dim unitsText = ""
            If Not String.IsNullOrEmpty(unitsForParameter) Then unitsText = " (" & unitsForParameter & ")"
            Dim newHead = dgv.Columns(i).HeaderText & unitsText
            _columnNameWithUnitsToColumnName(newHead) = dgv.Columns(i).HeaderText
            dgv.Columns(i).HeaderText = newHead
        Next
        For i = 0 To dgv.Columns.Count - 1
            ' Read-only columns that sort automatically become Programmatic and are sorted by the
            ' header-click handler. All other columns become NotSortable. This also leaves no
            ' Automatic column, which DataGridView requires before SelectionMode can be switched
            ' to ColumnHeaderSelect.
            If dgv.Columns(i).SortMode = DataGridViewColumnSortMode.Automatic AndAlso dgv.Columns(i).ReadOnly Then
                dgv.Columns(i).SortMode = DataGridViewColumnSortMode.Programmatic
            Else
                dgv.Columns(i).SortMode = DataGridViewColumnSortMode.NotSortable
            End If
            ' HideColumnNames is matched on the bare name, so entries must not include units.
            If HideColumnNames.Contains(_columnNameWithUnitsToColumnName(dgv.Columns(i).HeaderText)) Then dgv.Columns(i).Visible = False
            ' When the override checkbox is shown, a column whose bare name equals a parameter
            ' item, "All Parameters" included, is locked.
            If chbBaseOverride.Visible AndAlso cbParameter.DataSource IsNot Nothing Then
                For Each Item In cbParameter.Items
                    If _columnNameWithUnitsToColumnName(dgv.Columns(i).HeaderText) = Item.ToString Then dgv.Columns(i).ReadOnly = True
                Next
            End If

            ' Fixed widths apply to the first two columns by position, whatever they contain.
            If i = 0 Then dgv.Columns(i).Width = 40
            If i = 1 Then dgv.Columns(i).Width = 160
        Next
        dgv.RowHeadersWidth = 20
        ' Runs the column filter once, plus the region sort when a specific region is selected or
        ' the region selector is hidden.
        cbRegions_SelectedIndexChanged(Nothing, Nothing)
        AddHandler dgv.CellValidated, AddressOf dgv_CellValidated
        ' Runs after the locking above, so the newly read-only columns are shaded too.
        SetReadOnlyColsStyle()
        ' Rebuilt here because the grid now has its rows and columns.
        ResetOKArray()

    End Sub


    Private _scsTimeOK As Boolean = True
    Private _canApply As Boolean = True
    ''' <summary>
    ''' Only the SCS time gates OK. A hidden time box always counts as valid.
    ''' </summary>
    Private Sub AllowApplyIfAllGood()
        If Not tbSCSResetTime.Visible Then _scsTimeOK = True
        _canApply = _scsTimeOK
    End Sub

    ''' <summary>
    ''' Matches the bare column name exactly. Any other name gets an empty string, so its header
    ''' stays unchanged.
    ''' </summary>
    Private Function GetUnitsForParameter(paramName As String) As String
        If paramName = "Maximum Deficit" Then
            Return Geospatial.Rasters.Classifications.ParameterNames.InfiltrationVariables.DeficitConstantLoss.MaximumDeficitUnits
        ElseIf paramName = "Initial Deficit" Then
            Return Geospatial.Rasters.Classifications.ParameterNames.InfiltrationVariables.DeficitConstantLoss.InitialDeficitUnits
        ElseIf paramName = "Potential Percolation Rate" Then
            Return Geospatial.Rasters.Classifications.ParameterNames.InfiltrationVariables.DeficitConstantLoss.PotentialPercolationRateUnits
        ElseIf paramName = "Minimum Infiltration Rate" Then
            Return Geospatial.Rasters.Classifications.ParameterNames.InfiltrationVariables.SCSCurveNumber.MinInfilRateUnits
        ElseIf paramName = "Wetting Front Suction" Then
            Return Geospatial.Rasters.Classifications.ParameterNames.InfiltrationVariables.GreenAmpt.WettingFrontSuctionUnits
        ElseIf paramName = "Saturated Hydraulic Conductivity" Then
            Return Geospatial.Rasters.Classifications.ParameterNames.InfiltrationVariables.GreenAmpt.SaturatedHydraulicConductivityUnits
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Only shades read-only columns and never clears the shading, so a column made editable later
    ''' keeps the grey background.
    ''' </summary>
    Private Sub SetReadOnlyColsStyle()
        For i = 0 To dgv.Columns.Count - 1
            Dim col = dgv.Columns(i)
            If dgv.Columns(i).ReadOnly Then
                col.DefaultCellStyle.BackColor = System.Drawing.SystemColors.Control
            End If
        Next
    End Sub

    ''' <summary>
    ''' Cell validity flags are not consulted here. Red cells do not block OK.
    ''' </summary>
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        AllowApplyIfAllGood()
        If _canApply Then
            ' This is the bound table itself, holding every grid edit, not a further copy.
            ResultTable = TryCast(dgv.DataSource, DataTable)
            ' An empty box becomes NaN text, matching the constructor, where NaN leaves the box
            ' empty.
            If String.IsNullOrEmpty(tbSCSResetTime.Text) Then tbSCSResetTime.Text = Single.NaN.ToString()
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            Me.Close()
        Else
            MessageBox.Show("The SCS time has to be valid before you can click OK", "Cannot Apply", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' The new row starts as DBNull in every column. ResetOKArray then grows _dgvCellOK, and the
    ''' blank ID cell is flagged red because an empty string does not parse as an Integer.
    ''' </summary>
    Private Sub btnAddRow_Click(sender As System.Object, e As System.EventArgs) Handles btnAddRow.Click
        Dim resultingDT = TryCast(dgv.DataSource, DataTable)
        resultingDT.Rows.Add(resultingDT.NewRow)
        ResetOKArray()
        dgv.Refresh()
    End Sub

    ''' <summary>
    ''' With AllowedNewColumnNames set, the user can pick only names not already in the table, using
    ''' a case-sensitive match. Otherwise any name can be typed, with "column" offered as the
    ''' default.
    ''' </summary>
    Private Sub btnAddColumn_Click(sender As System.Object, e As System.EventArgs) Handles btnAddColumn.Click
        Dim resultingDT = TryCast(dgv.DataSource, DataTable)
        Dim colName = ""
        If AllowedNewColumnNames.Count > 0 Then
            Dim existingNames = resultingDT.Columns.Cast(Of DataColumn).Select(Function(dc) dc.ColumnName).ToList
            Dim availableNames = (From nc In AllowedNewColumnNames Where Not existingNames.Contains(nc)).ToArray
            Dim slc As New SelectFromList
            colName = slc.SelectSingleItem("New Column?", "Select the column to add", availableNames.ToArray)
        Else
            colName = InputBox("Name?", "Column Name", "column")
        End If
        If String.IsNullOrEmpty(colName) Then Exit Sub
        For Each dc As DataColumn In resultingDT.Columns
            ' A name that differs from an existing column only by case is rejected silently.
            If dc.ColumnName.Equals(colName, StringComparison.OrdinalIgnoreCase) Then

                Exit Sub
            End If
        Next
        Dim dctype As Type = NewColumnType
        ' Because Init makes non-Boolean columns String, a new column after a text column is also
        ' String.
        If dctype Is Nothing Then dctype = resultingDT.Columns(resultingDT.Columns.Count - 1).DataType
        resultingDT.Columns.Add(New DataColumn(colName, dctype))
        ' The grid creates a column for the new DataColumn with the bare name as its header, so
        ' the map entry links the name to itself. Making the column NotSortable keeps the
        ' ColumnHeaderSelect switch allowed.
        For Each col As DataGridViewColumn In dgv.Columns
            If col.DataPropertyName <> colName Then Continue For
            _columnNameWithUnitsToColumnName(col.HeaderText) = colName
            col.SortMode = DataGridViewColumnSortMode.NotSortable
        Next
        ' Resizes the validity flags to the new column count.
        ResetOKArray()
        dgv.Refresh()
    End Sub

    ''' <summary>
    ''' Copy and paste reuse the shared grid key handler by simulating Ctrl+C and Ctrl+V.
    ''' </summary>
    Private Sub btnCopy_Click(sender As System.Object, e As System.EventArgs) Handles btnCopy.Click
        Dim ke = New System.Windows.Forms.KeyEventArgs(Keys.Control Or Keys.C)
        Utilities.Form.dgv_KeyDown(dgv, ke)
    End Sub

    Private Sub btnPaste_Click(sender As System.Object, e As System.EventArgs) Handles btnPaste.Click
        Dim ke = New System.Windows.Forms.KeyEventArgs(Keys.Control Or Keys.V)
        Utilities.Form.dgv_KeyDown(dgv, ke)
    End Sub

    ''' <summary>
    ''' Works on the whole selection rectangle, so unselected cells inside it change too. Read-only
    ''' cells and non-numeric text are skipped. For example, 2.5 plus 1 gives 3.5.
    ''' </summary>
    Private Sub btnAdd_Click(sender As Object, e As EventArgs) Handles btnAdd.Click
        If dgv.SelectedCells.Count <= 0 Then Exit Sub
        Dim str As String = InputBox("Enter the Value to Add to the Selected Cells.", "Add Value", "0.0")
        If Trim(str) = "" Then Exit Sub
        Dim addValue As Double
        If Not Double.TryParse(str, addValue) Then MsgBox("Error reading user entered Value") : Exit Sub
        Using New WaitCursor(Me)
            Dim rowVPtr As DataGridViewRow
            Dim tgtValue As Double
            DataGridViewSelectedRange()
            For r As Integer = _stRow To _enRow
                ' Guard for rectangles that reach past the last row.
                If r >= dgv.Rows.Count Then Exit For
                rowVPtr = dgv.Rows(r)
                For c As Integer = _stCol To _enCol
                    If rowVPtr.Cells(c).ReadOnly Then Continue For
                    If Double.TryParse(rowVPtr.Cells(c).Value.ToString, tgtValue) Then
                        ' Set this value
                        tgtValue += addValue
                        rowVPtr.Cells(c).Value = tgtValue
                    End If
                Next
            Next
        End Using

    End Sub
    ''' <summary>
    ''' Same rectangle walk as btnAdd_Click, multiplying instead. For example, 4 times 0.5 gives 2.
    ''' </summary>
    Private Sub btnMultiply_Click(sender As Object, e As EventArgs) Handles btnMultiply.Click
        If dgv.SelectedCells.Count <= 0 Then Exit Sub
        Dim str As String = InputBox("Enter the Value to Multiply to the Selected Cells.", "Multiple Value", "1.0")
        If Trim(str) = "" Then Exit Sub
        Dim mulValue As Double
        If Not Double.TryParse(str, mulValue) Then MsgBox("Error reading user entered Value") : Exit Sub
        Using New WaitCursor(Me)
            Dim rowVPtr As DataGridViewRow
            Dim tgtValue As Double
            DataGridViewSelectedRange()
            For r As Integer = _stRow To _enRow
                If r >= dgv.Rows.Count Then Exit For
                rowVPtr = dgv.Rows(r)
                For c As Integer = _stCol To _enCol
                    If rowVPtr.Cells(c).ReadOnly Then Continue For
                    If Double.TryParse(rowVPtr.Cells(c).Value.ToString, tgtValue) Then
                        ' Set this value
                        tgtValue *= mulValue
                        rowVPtr.Cells(c).Value = tgtValue
                    End If
                Next
            Next
        End Using

    End Sub
    ''' <summary>
    ''' Every editable cell in the rectangle is overwritten, including text, ID and Name cells. The
    ''' default " " trims to empty, so accepting it unchanged cancels.
    ''' </summary>
    Private Sub btnSetValue_Click(sender As Object, e As EventArgs) Handles btnSetValue.Click
        If dgv.SelectedCells.Count <= 0 Then Exit Sub
        Dim str As String = InputBox("Enter the Value to Set for the Selected Cells.", "Set Value", " ")
        If Trim(str) = "" Then Exit Sub
        Dim setValue As Double
        If Not Double.TryParse(str, setValue) Then MsgBox("Error reading user entered Value") : Exit Sub
        Using New WaitCursor(Me)
            Dim rowVPtr As DataGridViewRow
            DataGridViewSelectedRange()
            For r As Integer = _stRow To _enRow
                If r >= dgv.Rows.Count Then Exit For
                rowVPtr = dgv.Rows(r)
                For c As Integer = _stCol To _enCol
                    If rowVPtr.Cells(c).ReadOnly Then Continue For
                    rowVPtr.Cells(c).Value = setValue
                Next
            Next
        End Using
    End Sub
    ''' <summary>
    ''' The prompt starts with the first selected cell's text as the find value. Both entries must
    ''' be real numbers, but the replacement is a plain substring swap. For example, find "1" and
    ''' replace with "2" turns "10.1" into "20.2".
    ''' </summary>
    Private Sub btnReplace_Click(sender As Object, e As EventArgs) Handles btnReplace.Click
        If dgv.SelectedCells.Count <= 0 Then Exit Sub

        Dim findReplaceStr As New ShowGetInput2("Replace Values", "Find Value", "Replace Value", dgv.SelectedCells.Item(0).Value.ToString, "",
                                                ShowGetInput.TextOrNumber.RealNumber,
                                                ShowGetInput.TextOrNumber.RealNumber,
                                                Nothing, Nothing, 0, 0)
        findReplaceStr.ShowDialog()

        If Not findReplaceStr.Success Then Exit Sub

        Dim findStr As String
        Dim replaceStr As String
        findStr = Trim(findReplaceStr.TextValue1)
        replaceStr = Trim(findReplaceStr.TextValue2)
        If findStr = "" Then Exit Sub
        ' An empty replacement exits, so this cannot delete text from cells.
        If replaceStr = "" Then Exit Sub

        Using New WaitCursor(Me)
            Dim rowVPtr As DataGridViewRow
            Dim tgtStr As String
            DataGridViewSelectedRange()
            For r As Integer = _stRow To _enRow
                If r >= dgv.Rows.Count Then Exit For
                rowVPtr = dgv.Rows(r)
                For c As Integer = _stCol To _enCol
                    If rowVPtr.Cells(c).ReadOnly Then Continue For

                    tgtStr = rowVPtr.Cells(c).Value.ToString
                    tgtStr = Replace(tgtStr, findStr, replaceStr)
                    rowVPtr.Cells(c).Value = tgtStr
                Next
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Math.Round accepts at most 15 digits, hence the range check. Math.Round rounds halves to
    ''' even, so 2.5 rounded to 0 places gives 2, while 3.14159 rounded to 2 places gives 3.14.
    ''' </summary>
    Private Sub btnRound_Click(sender As Object, e As EventArgs) Handles btnRound.Click
        If dgv.SelectedCells.Count <= 0 Then Exit Sub
        Dim str As String = InputBox("Enter the number of decimal places to round to.", "Set Value", "2")
        If Trim(str) = "" Then Exit Sub
        Dim Value As Integer
        If Not Integer.TryParse(str, Value) Then MsgBox("Error reading user entered Value") : Exit Sub
        If Value < 0 OrElse Value > 15 Then MsgBox("The number of decimal places must be between 0 and 15") : Exit Sub
        Using New WaitCursor(Me)
            Dim rowVPtr As DataGridViewRow
            Dim dblValue As Double
            DataGridViewSelectedRange()
            For r As Integer = _stRow To _enRow
                If r >= dgv.Rows.Count Then Exit For
                rowVPtr = dgv.Rows(r)
                For c As Integer = _stCol To _enCol
                    If rowVPtr.Cells(c).ReadOnly Then Continue For
                    If Double.TryParse(rowVPtr.Cells(c).Value.ToString, dblValue) Then
                        ' Set this value
                        dblValue = Math.Round(dblValue, Value)
                        rowVPtr.Cells(c).Value = dblValue
                    End If
                Next
            Next
        End Using
    End Sub

    ''' <summary>
    ''' The min and max over all selected cells give the rectangle. For example, cells (1,2) and
    ''' (3,4) give rows 1 to 3 and columns 2 to 4. With nothing selected, the start stays above the
    ''' end, so the callers' loops do not run.
    ''' </summary>
    Private Sub DataGridViewSelectedRange()
        'Determine the start n end Rows n Cols for the selected area 
        _stRow = Int32.MaxValue
        _enRow = Int32.MinValue
        _stCol = Int32.MaxValue
        _enCol = Int32.MinValue
        For Each cell As DataGridViewCell In dgv.SelectedCells
            _stRow = Math.Min(_stRow, cell.RowIndex)
            _enRow = Math.Max(_enRow, cell.RowIndex)
            _stCol = Math.Min(_stCol, cell.ColumnIndex)
            _enCol = Math.Max(_enCol, cell.ColumnIndex)
        Next

    End Sub

    Private Sub dgv_CellPainting(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellPaintingEventArgs) Handles dgv.CellPainting
        'Add a red border to bad data cells
        If e.RowIndex = -1 OrElse e.ColumnIndex = -1 OrElse dgv.Rows(e.RowIndex).IsNewRow Then Exit Sub
        ' Rows or columns added since the last ResetOKArray have no flags, so they are painted
        ' without a border instead of indexing past the array.
        If e.RowIndex >= _dgvCellOK.Length Then Exit Sub
        If e.ColumnIndex >= _dgvCellOK(e.RowIndex).Length Then Exit Sub
        Utilities.Form.DrawControlBorderRedIfBad(IGraphics.ConvertGraphics(e.Graphics), _dgvCellOK(e.RowIndex)(e.ColumnIndex), e.CellBounds, 2)
    End Sub

    Private Sub dgv_CellValidated(sender As System.Object, e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgv.CellValidated
        ValidateCell(e.RowIndex, e.ColumnIndex)
    End Sub
    Private Sub dgv_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles dgv.CellValueChanged
        ' Header cells and the new-row placeholder are never validated.
        If e.RowIndex = -1 OrElse e.ColumnIndex = -1 OrElse dgv.Rows(e.RowIndex).IsNewRow Then Exit Sub
        ValidateCell(e.RowIndex, e.ColumnIndex)
    End Sub

    ''' <summary>
    ''' Every row array is sized to the current column count, so it must be rerun after rows or
    ''' columns are added. Placeholder rows count as valid, and other cells are validated without
    ''' repainting.
    ''' </summary>
    Private Sub ResetOKArray()
        'Reset Validation Array
        ReDim _dgvCellOK(dgv.Rows.Count - 1)
        For r As Integer = 0 To (dgv.Rows.Count - 1)
            ReDim _dgvCellOK(r)(dgv.Columns.Count - 1)
        Next
        For r As Integer = 0 To (dgv.Rows.Count - 1)
            For c As Integer = 0 To _dgvCellOK(r).Length - 1
                If dgv.Rows(r).IsNewRow Then
                    _dgvCellOK(r)(c) = True
                Else
                    ValidateCell(r, c, False)
                End If
            Next
        Next

    End Sub
    ''' <summary>
    ''' Columns named ID and Name are looked up by name on every call. An ID cell must parse as an
    ''' Integer. If it does, the whole ID column is rescanned in pairs: any value equal to another
    ''' row's marks both rows invalid, and unique rows are checked again for Integer parsing. If the
    ''' edited ID fails to parse, only that cell's flag changes.
    ''' </summary>
    Private Sub ValidateCell(rowIdx As Integer, colIdx As Integer, Optional ByVal refresh As Boolean = True)
        If rowIdx = -1 OrElse colIdx = -1 OrElse dgv.Rows(rowIdx).IsNewRow Then Exit Sub
        Dim oldValue As Boolean = _dgvCellOK(rowIdx)(colIdx)
        Dim changedDgvCols = New List(Of DataGridViewCell)
        If colIdx = dgv.Columns("ID").Index Then
            'Check for duplicate ID's
            Dim r As Integer
            Dim cellValue As String = dgv.Rows(rowIdx).Cells(colIdx).Value.ToString()
            _dgvCellOK(rowIdx)(colIdx) = Integer.TryParse(cellValue, r)

            If _dgvCellOK(rowIdx)(colIdx) Then
                'Cell Is an Integer
                For i = 0 To dgv.Rows.Count - 1
                    Dim foundDupe As Boolean = False
                    For ii = 0 To dgv.Rows.Count - 1
                        ' Equality uses the stored values, which are usually text, so "01" and "1"
                        ' are not treated as duplicates.
                        If i <> ii AndAlso dgv.Rows(i).Cells(colIdx).Value.Equals(dgv.Rows(ii).Cells(colIdx).Value) Then
                            foundDupe = True
                            If _dgvCellOK(ii)(colIdx) Then
                                _dgvCellOK(ii)(colIdx) = False
                                changedDgvCols.Add(dgv.Rows(ii).Cells(colIdx))
                            End If
                        End If
                    Next
                    _dgvCellOK(i)(colIdx) = Not foundDupe
                    If foundDupe Then
                        _dgvCellOK(i)(colIdx) = False
                        changedDgvCols.Add(dgv.Rows(i).Cells(colIdx))
                    Else
                        _dgvCellOK(i)(colIdx) = Integer.TryParse(dgv.Rows(i).Cells(colIdx).Value.ToString(), r)
                    End If
                Next
            End If
        ElseIf colIdx = dgv.Columns("Name").Index Then
            'Check for duplicate names
            For i = 0 To dgv.Rows.Count - 1
                Dim foundDupe As Boolean = False
                For ii = 0 To dgv.Rows.Count - 1
                    ' Name values are compared without parsing. Two blank names are both DBNull
                    ' and count as duplicates of each other.
                    If i <> ii AndAlso dgv.Rows(i).Cells(colIdx).Value.Equals(dgv.Rows(ii).Cells(colIdx).Value) Then
                        foundDupe = True
                        If _dgvCellOK(ii)(colIdx) Then
                            _dgvCellOK(ii)(colIdx) = False
                            changedDgvCols.Add(dgv.Rows(ii).Cells(colIdx))
                        End If
                    End If
                Next
                _dgvCellOK(i)(colIdx) = Not foundDupe
                If foundDupe Then
                    _dgvCellOK(i)(colIdx) = False
                    changedDgvCols.Add(dgv.Rows(i).Cells(colIdx))
                Else
                    _dgvCellOK(i)(colIdx) = True
                End If
            Next
        Else

            ' Blank cells in these columns are valid, so clearing a number never turns a cell red.
            Dim cellValue As String = dgv.Rows(rowIdx).Cells(colIdx).Value.ToString()
            Dim r As Single
            ' Any other column is valid when it is Boolean, when blank or when it parses as a Single.
            _dgvCellOK(rowIdx)(colIdx) = dgv.Columns(colIdx).ValueType Is GetType(Boolean) OrElse String.IsNullOrEmpty(cellValue) OrElse Single.TryParse(cellValue, r)
        End If
        ' Repaints when this cell's flag changed or the duplicate scan found duplicates. Cells
        ' changed by the duplicate scan are invalidated as well.
        If refresh AndAlso (_dgvCellOK(rowIdx)(colIdx) <> oldValue OrElse changedDgvCols.Count > 0) Then
            ' Only cells whose flag changed, or that the duplicate scan marked, are invalidated
            ' below.
            dgv.Refresh()
            dgv.InvalidateCell(dgv.Rows(rowIdx).Cells(colIdx))
            For i = 0 To changedDgvCols.Count - 1
                dgv.InvalidateCell(changedDgvCols(i))
            Next
        End If

    End Sub

    Private _currentlySortedColumn As DataGridViewColumn = Nothing
    ''' <summary>
    ''' Ascending is 0 and Descending is 1, so the Mod 2 step in the click handler toggles between
    ''' them.
    ''' </summary>
    Private _currentlySortedDirection As System.ComponentModel.ListSortDirection

    ''' <summary>
    ''' A NotSortable column's header selects the whole column, which is the rectangle the bulk
    ''' buttons use. A sortable header switches back to cell selection and sorts. Clicking the same
    ''' column again reverses the order, and a new column starts ascending.
    ''' </summary>
    Private Sub dgv_ColumnHeaderMouseClick(ByVal sender As Object, ByVal e As DataGridViewCellMouseEventArgs) Handles dgv.ColumnHeaderMouseClick
        If dgv.Columns(e.ColumnIndex).SortMode = DataGridViewColumnSortMode.NotSortable Then
            ' The selection and current cell are cleared before SelectionMode is changed.
            dgv.ClearSelection()
            dgv.CurrentCell = Nothing
            dgv.SelectionMode = DataGridViewSelectionMode.ColumnHeaderSelect
            dgv.Columns(e.ColumnIndex).Selected = True
        Else
            dgv.ClearSelection()
            dgv.CurrentCell = Nothing
            dgv.SelectionMode = DataGridViewSelectionMode.CellSelect
            If dgv.Columns(e.ColumnIndex).Equals(_currentlySortedColumn) Then
                _currentlySortedDirection = (_currentlySortedDirection + 1) Mod 2
            Else
                ' Sort a new column and remember which one it is.
                _currentlySortedColumn = dgv.Columns(e.ColumnIndex)
                _currentlySortedDirection = System.ComponentModel.ListSortDirection.Ascending
            End If

            'Sort DataGridView by selected column.
            dgv.Sort(_currentlySortedColumn, _currentlySortedDirection)
        End If


    End Sub

    ''' <summary>
    ''' The first phase builds parameter sets and the second builds region sets. A column is shown
    ''' only if it is in both visible sets and hidden if it is in either hidden set. Columns in
    ''' neither keep their current visibility.
    ''' </summary>
    Private Sub cbParameter_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbParameter.SelectedIndexChanged
        Dim toNotVisibleColumns As New HashSet(Of String)
        Dim toVisibleColumns As New HashSet(Of String)

        ' Without parameter lists, only names of at least 16 characters, the prefix length, enter
        ' the parameter sets. Override columns join the hidden set while the checkbox is clear.
        If _associatedColumnNamesPerParameter Is Nothing Then
            For i = 0 To dgv.Columns.Count - 1
                If HideColumnNames.Contains(_columnNameWithUnitsToColumnName(dgv.Columns(i).HeaderText)) Then Continue For
                ' Column names shorter than the override prefix are left out of the parameter sets
                ' entirely.
                If _columnNameWithUnitsToColumnName(dgv.Columns(i).HeaderText).Length < "Base Override - ".Length Then Continue For
                If _columnNameWithUnitsToColumnName(dgv.Columns(i).HeaderText).Substring(0, "Base Override - ".Length) = "Base Override - " AndAlso Not chbBaseOverride.Checked Then
                    toNotVisibleColumns.Add(_columnNameWithUnitsToColumnName(dgv.Columns(i).HeaderText))
                Else
                    toVisibleColumns.Add(_columnNameWithUnitsToColumnName(dgv.Columns(i).HeaderText))
                End If
            Next
        Else
            For chk = 0 To cbParameter.Items.Count - 1
                Dim iscbOrAllCb = False
                ' Index 0, "All Parameters", makes every parameter's columns candidates. Otherwise
                ' only the selected parameter's list can become visible.
                If chk = cbParameter.SelectedIndex OrElse cbParameter.SelectedIndex = 0 Then iscbOrAllCb = True
                For i = 0 To _associatedColumnNamesPerParameter(chk).Count - 1
                    Dim addToVisible = iscbOrAllCb
                    ' A column listed under two parameters can land in both sets. Hiding wins,
                    ' because the hidden check below runs last.
                    If HideColumnNames.Contains(_associatedColumnNamesPerParameter(chk)(i)) Then addToVisible = False
                    If _associatedColumnNamesPerParameter(chk)(i).StartsWith("Base Override - ") AndAlso Not chbBaseOverride.Checked Then addToVisible = False
                    If addToVisible Then
                        toVisibleColumns.Add(_associatedColumnNamesPerParameter(chk)(i))
                    Else
                        toNotVisibleColumns.Add(_associatedColumnNamesPerParameter(chk)(i))
                    End If
                Next
            Next
        End If

        Dim toNotVisibleCols As New HashSet(Of String)
        Dim toVisibleCols As New HashSet(Of String)


        For i = 0 To dgv.Columns.Count - 1
            Dim colName = _columnNameWithUnitsToColumnName(dgv.Columns(i).HeaderText)
            Dim AddToVisible = toVisibleColumns.Contains(colName)
            ' ID, Name, parameter-named columns, the "All Regions" choice and an empty region
            ' selection always pass the region filter. This check comes before the override rule.
            If cbRegions.SelectedIndex <= 0 OrElse colName = "ID" OrElse colName = "Name" OrElse cbParameter.Items.Contains(colName) Then
                AddToVisible = True
            ElseIf colName.StartsWith("Base Override - ") Then
                AddToVisible = chbBaseOverride.Checked
            ElseIf cbRegions.SelectedItem IsNot Nothing AndAlso colName.StartsWith(cbRegions.SelectedItem.ToString & " - ") Then
                AddToVisible = True
            Else
                AddToVisible = False
            End If
            If AddToVisible Then
                toVisibleCols.Add(colName)
            Else
                toNotVisibleCols.Add(colName)
            End If
        Next

        For i = 0 To dgv.Columns.Count - 1
            Dim headerName = _columnNameWithUnitsToColumnName(dgv.Columns(i).HeaderText)
            If toVisibleColumns.Contains(headerName) AndAlso toVisibleCols.Contains(headerName) Then
                dgv.Columns(i).Visible = True
            End If
            If toNotVisibleColumns.Contains(headerName) OrElse toNotVisibleCols.Contains(headerName) Then
                dgv.Columns(i).Visible = False
            End If
        Next

    End Sub

    ''' <summary>
    ''' Nothing selects the prefix rule in cbParameter_SelectedIndexChanged. Otherwise entry i lists
    ''' the bare column names for cbParameter item i.
    ''' </summary>
    Private _associatedColumnNamesPerParameter As List(Of List(Of String)) = Nothing
    ''' <summary>
    ''' Maps each grid header, with units, to its bare column name. A header missing from the map
    ''' makes the lookups throw KeyNotFoundException.
    ''' </summary>
    Private _columnNameWithUnitsToColumnName As New Dictionary(Of String, String)

    ''' <summary>
    ''' Toggling the override checkbox only reruns the column filter.
    ''' </summary>
    Private Sub chbBaseOverride_CheckedChanged(sender As Object, e As EventArgs) Handles chbBaseOverride.CheckedChanged
        cbParameter_SelectedIndexChanged(Nothing, Nothing)
    End Sub

    Private Sub cbRegions_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbRegions.SelectedIndexChanged
        cbParameter_SelectedIndexChanged(Nothing, Nothing)
        ' When a specific region is picked, or the region selector is hidden, the first column of
        ' that region is "clicked". It is sorted if its column is Programmatic and selected
        ' otherwise. A null SelectedItem, as when there is no region data, does nothing.
        If cbRegions.SelectedIndex > 0 OrElse Not cbRegions.Visible Then
            For i = 0 To dgv.Columns.Count - 1
                If cbRegions.SelectedItem Is Nothing Then Continue For
                If _columnNameWithUnitsToColumnName(dgv.Columns(i).HeaderText).StartsWith(cbRegions.SelectedItem.ToString & " - ") Then dgv_ColumnHeaderMouseClick(Nothing, New DataGridViewCellMouseEventArgs(i, -1, 0, 0, New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))) : Exit For
            Next
        End If
    End Sub

    ''' <summary>
    ''' An empty box counts as valid because OK turns it into NaN. Any other text must parse as a
    ''' Single.
    ''' </summary>
    Private Sub tbSCSResetTime_TextChanged(sender As Object, e As EventArgs) Handles tbSCSResetTime.TextChanged
        If String.IsNullOrEmpty(tbSCSResetTime.Text) Then
            _scsTimeOK = True
        Else
            Dim dummy As Single
            _scsTimeOK = Single.TryParse(tbSCSResetTime.Text, dummy)
        End If
    End Sub

    ''' <summary>
    ''' The red border is drawn from _scsTimeOK whenever the form paints.
    ''' </summary>
    Private Sub DataTableEditor_Paint(sender As Object, e As PaintEventArgs) Handles MyBase.Paint
        Utilities.Form.DrawControlBorderRedIfBad(IGraphics.ConvertGraphics(e.Graphics), _scsTimeOK, tbSCSResetTime)
    End Sub
End Class
