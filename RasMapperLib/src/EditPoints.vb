''' <summary>
''' A Windows Forms dialog that loads a PointMs into a DataTable with X, Y and optional Z and M
''' columns, binds it to a grid for direct or tool-button editing, and reads the table back into
''' points. The long Edit overload stores a validator, a change callback and a layer to follow, then
''' shows the dialog modally through Edit(ByRef) or modelessly. Row events of the table pass through
''' RaiseChanged, which gives onChanged the points as they were before each change, or holds changes
''' while ChainDGVChanged has raised the chain depth. Layer changes reload the table through
''' refreshFromLayer, with table events suppressed so the reload is not reported back. PrepareTable
''' must run before any other table method, because it creates _dt and sets the Z and M column
''' indexes.
''' </summary>
Public Class EditPoints
    Private _dt As DataTable
    Private _hasZ As Boolean
    Private _hasM As Boolean
    ''' <summary>
    ''' Column index of Z, and below it of M; 0 means the column is absent, since column 0 is always
    ''' X. With both Z and M present, Z is 2 and M is 3; with only M present, M is 2.
    ''' </summary>
    Private _zCol As Integer = 0
    Private _mCol As Integer = 0
    Private _ownerForm As Form
    Private _showTools As Boolean
    ''' <summary>
    ''' Bounding rows and columns of the grid selection, set by DataGridViewSelectedRange and read
    ''' by the tool buttons right after.
    ''' </summary>
    Private stRow As Integer
    Private enRow As Integer
    Private stCol As Integer
    Private enCol As Integer

    ''' <summary>
    ''' With an owner, the dialog is centred on that owner; without one, it falls back to the
    ''' parent-centred start position.
    ''' </summary>
    Public Sub New(Optional ownerForm As Form = Nothing, Optional showTools As Boolean = False)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _ownerForm = ownerForm
        _showTools = showTools
        If _ownerForm IsNot Nothing Then
            Me.CenterOn(_ownerForm)
        Else
            StartPosition = FormStartPosition.CenterParent
        End If
    End Sub

    ''' <param name="topMost">Keeps the dialog above the other windows</param>
    Public Sub New(ownerForm As Form, showTools As Boolean, topMost As Boolean)
        ' Runs the optional-argument constructor first, so owner placement and tool visibility are
        ' set before TopMost.
        Me.New(ownerForm, showTools)
        Me.TopMost = topMost
    End Sub

#Region "Validated and live editing"
    Private _validator As Func(Of PointMs, DataGridView, ToolTip, Boolean)
    ''' <summary>
    ''' One tooltip is kept for the dialog's life, so any tip the validator sets on the grid stays
    ''' attached across repeated OK presses.
    ''' </summary>
    Private _validatorToolTip As New ToolTip
    Private _onChanged As Action(Of PointMs, DGVChangedEventArgs)
    Private _syncLayer As FeatureLayer
    Private _refreshFromLayer As Func(Of FeatureChangedEventArgs, PointMs)
    Private _lastPoints As PointMs
    ''' <summary>
    ''' True while onChanged runs or while the table is reloaded from the layer; row events and
    ''' layer events raised meanwhile are ignored, which stops a change from echoing back into the
    ''' table or the callback.
    ''' </summary>
    Private _suppressTableEvents As Boolean = False
    ''' <summary>
    ''' Nesting count of ChainDGVChanged(True) calls; changes are held while it is above 0.
    ''' </summary>
    Private _chainDepth As Integer = 0
    Private _chainedChanges As New List(Of DGVChangedEventArgs)

    ''' <summary>
    ''' Edits the points with optional checks and live updates.
    ''' </summary>
    ''' <param name="points">The points to show</param>
    ''' <param name="isLine">The points form a line (the tools may reverse or filter them)</param>
    ''' <param name="validator">Called on OK with the edited points; returning False keeps the dialog open (it may set a tip on the grid)</param>
    ''' <param name="allowRowChanges">Rows may be added and deleted</param>
    ''' <param name="syncLayer">While the dialog is open, changes of this layer reload the table through refreshFromLayer</param>
    ''' <param name="onChanged">Called after each edit of the table with the points before it and what changed</param>
    ''' <param name="refreshFromLayer">Gives the points to show after a change of syncLayer</param>
    ''' <param name="title">Window title; empty keeps the default</param>
    ''' <param name="modeless">Shows the dialog without waiting: edits reach the caller through onChanged only</param>
    ''' <returns>The edited points after OK; the given points after Cancel, or at once when modeless</returns>
    ''' <remarks>extra1..extra6 are options this dialog does not use (every caller passes False/Nothing).</remarks>
    Public Function Edit(points As PointMs, isLine As Boolean,
                         validator As Func(Of PointMs, DataGridView, ToolTip, Boolean),
                         allowRowChanges As Boolean, extra1 As Object, syncLayer As FeatureLayer,
                         onChanged As Action(Of PointMs, DGVChangedEventArgs),
                         refreshFromLayer As Func(Of FeatureChangedEventArgs, PointMs),
                         extra2 As Boolean, extra3 As Object, extra4 As Object, title As String,
                         modeless As Boolean, extra5 As Boolean) As PointMs
        _validator = validator
        _onChanged = onChanged
        _refreshFromLayer = refreshFromLayer
        _syncLayer = syncLayer
        dgv.AllowUserToAddRows = allowRowChanges
        dgv.AllowUserToDeleteRows = allowRowChanges
        btnReverse.Enabled = isLine
        btnFilter.Enabled = isLine
        If Not String.IsNullOrEmpty(title) Then Me.Text = title
        ' Builds a separate PointMs from the input as the baseline, which becomes the "before"
        ' points passed to the first onChanged call.
        _lastPoints = New PointMs(CType(points, IEnumerable(Of PointM)))

        ' The layer is followed only when there is also a way to turn its changes into points.
        If _syncLayer IsNot Nothing AndAlso _refreshFromLayer IsNot Nothing Then AddHandler _syncLayer.FeatureChanged, AddressOf SyncLayer_FeatureChanged
        If modeless Then
            ' In a modeless dialog, OK and Cancel hide the form, so hiding is the point at which
            ' layer following stops.
            AddHandler Me.VisibleChanged, Sub()
                                              If Not Me.Visible Then StopLiveEditing()
                                          End Sub
            PrepareTable(points)
            Show(_ownerForm)
            ' Modeless callers get their own points back at once; the edits reach them only
            ' through onChanged.
            Return points
        End If

        Dim edited As PointMs = points
        Try
            ' On OK, the ByRef call replaces edited with the table's points. On Cancel, the
            ' caller's points are returned.
            If Edit(edited) Then Return edited
            Return points
        Finally
            ' Runs on OK, Cancel or an exception, so the layer never keeps a handler on a closed
            ' modal dialog.
            StopLiveEditing()
        End Try
    End Function

    Private Sub StopLiveEditing()
        ' Removing a handler that was never added does nothing, so this is also harmless when
        ' refreshFromLayer was Nothing.
        If _syncLayer IsNot Nothing Then RemoveHandler _syncLayer.FeatureChanged, AddressOf SyncLayer_FeatureChanged
        _syncLayer = Nothing
    End Sub

    ''' <summary>
    ''' While chained (nested calls count), table changes are held and passed on together when the last chain ends.
    ''' </summary>
    Public Sub ChainDGVChanged(chain As Boolean)
        ' Example: True, True, False leaves the depth at 1 with changes still held; a second False
        ' brings it to 0 and replays them in order. A False at depth 0 is ignored.
        If chain Then
            _chainDepth += 1
        ElseIf _chainDepth > 0 Then
            _chainDepth -= 1
            If _chainDepth = 0 Then
                ' The held changes are copied and the list is cleared before replaying, so any
                ' changes that onChanged holds during the replay go into the emptied list rather
                ' than the one being walked.
                Dim held = _chainedChanges.ToList
                _chainedChanges.Clear()
                For Each args In held
                    RaiseChanged(args)
                Next
            End If
        End If
    End Sub

    Private Sub RaiseChanged(args As DGVChangedEventArgs)
        If _onChanged Is Nothing Then Return
        If _chainDepth > 0 Then
            _chainedChanges.Add(args)
            Return
        End If
        ' For each change, onChanged receives the points as they were after the previous reported
        ' change, then the table is read again to form the baseline for the next one.
        Dim before As PointMs = _lastPoints
        ' Changes that onChanged makes to the layer or the table while it runs are not reported
        ' again as new changes.
        _suppressTableEvents = True
        Try
            _onChanged(before, args)
        Finally
            _suppressTableEvents = False
        End Try
        _lastPoints = GetPointsFromDatatable()
    End Sub

    Private Function RowToPoint(r As DataRow) As PointM
        Dim X, Y As Double
        Dim Z As Double = Double.NaN
        Dim M As Double = Double.NaN
        ' An empty or unparsable X or Y becomes 0, because TryParse sets its output to 0 on
        ' failure; Z and M stay NaN when their column is absent or the cell is empty.
        Double.TryParse(CStr(If(IsDBNull(r(0)), "", r(0))), X)
        Double.TryParse(CStr(If(IsDBNull(r(1)), "", r(1))), Y)
        If Not _zCol = 0 AndAlso Not IsDBNull(r(_zCol)) Then Double.TryParse(CStr(r(_zCol)), Z)
        If Not _mCol = 0 AndAlso Not IsDBNull(r(_mCol)) Then Double.TryParse(CStr(r(_mCol)), M)
        Return New PointM(X, Y, Z, M)
    End Function

    Private Sub Table_RowChanged(sender As Object, e As DataRowChangeEventArgs)
        If _suppressTableEvents OrElse _onChanged Is Nothing Then Return
        ' The row index is the row's position in the table, which matches the grid row because
        ' sorting is disabled in PrepareTable.
        Dim idx As Integer = _dt.Rows.IndexOf(e.Row)
        ' Only Add and Change are reported; other row actions fall through without a callback.
        If e.Action = DataRowAction.Add Then
            RaiseChanged(New DGVChangedEventArgs(DGVChangedType.RowsAdded, {idx}, {RowToPoint(e.Row)}))
        ElseIf e.Action = DataRowAction.Change Then
            RaiseChanged(New DGVChangedEventArgs(DGVChangedType.CellsModified, {idx}, {RowToPoint(e.Row)}))
        End If
    End Sub

    ''' <summary>
    ''' Carries the row's index from RowDeleting to RowDeleted; -1 means no deletion is pending.
    ''' </summary>
    Private _deletingRowIdx As Integer = -1

    Private Sub Table_RowDeleting(sender As Object, e As DataRowChangeEventArgs)
        ' The index is read here, while the row is still in the table.
        _deletingRowIdx = _dt.Rows.IndexOf(e.Row)
    End Sub

    ''' <summary>
    ''' Raised once the row is gone, so the points passed on afterwards no longer hold it.
    ''' </summary>
    Private Sub Table_RowDeleted(sender As Object, e As DataRowChangeEventArgs)
        Dim idx As Integer = _deletingRowIdx
        _deletingRowIdx = -1
        If _suppressTableEvents OrElse _onChanged Is Nothing OrElse idx < 0 Then Return
        ' The deleted row's index is passed with a default PointM in place of its values.
        RaiseChanged(New DGVChangedEventArgs(DGVChangedType.RowsDeleted, {idx}, {New PointM}))
    End Sub

    Private Sub SyncLayer_FeatureChanged(sender As Object, args As FeatureChangedEventArgs)
        ' Changes made by onChanged itself are already in the table.
        If _suppressTableEvents OrElse _dt Is Nothing Then Return
        Dim pts = _refreshFromLayer(args)
        ' A Nothing result from refreshFromLayer leaves the table as it is.
        If pts Is Nothing Then Return
        _suppressTableEvents = True
        Try
            PointsToDataTable(pts)
        Finally
            _suppressTableEvents = False
        End Try
        ' The reloaded points become the new baseline, so the next reported edit is compared with
        ' the layer's state and not the older table.
        _lastPoints = New PointMs(CType(pts, IEnumerable(Of PointM)))
    End Sub
#End Region

    Private Sub EditPoints_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim TT = New ToolTip()
        TT.ShowAlways = True
        TT.SetToolTip(btnAdd, "Add a Value to Selected Cells")
        TT.SetToolTip(btnMultiply, "Multiply Selected Cells by a Value")
        TT.SetToolTip(btnReplace, "Replace Text in Selected Cells")
        TT.SetToolTip(btnSetValue, "Set Value in Selected Cells")
        TT.SetToolTip(btnRound, "Round Values in Selected Cells")
        TT.SetToolTip(btnFilter, "Filter points")
        TT.SetToolTip(btnReverse, "Reverse point order")

        ' The tool buttons are enabled only when the constructor asked for tools; Edit may still
        ' disable Reverse and Filter for non-lines.
        gbTools.Enabled = _showTools

    End Sub

    Public Function Edit(ByRef points As PointMs) As Boolean

        PrepareTable(points)

        ShowDialog() 'If I show the form after this call then the datagridview canot be edited
        ' Closing the modal window by its close box also gives Cancel, so only OK leads on to
        ' reading the table.
        If Me.DialogResult = Windows.Forms.DialogResult.Cancel Then
            Return False
        End If

        points = GetPointsFromDatatable()
        Return True

    End Function

    ''' <summary>
    ''' Fills the table and the grid with the points.
    ''' </summary>
    Private Sub PrepareTable(points As PointMs)
        _hasZ = points.HasZ
        _hasM = points.HasM
        ' Change handlers are attached only at the end of this method, so filling the rows here
        ' raises no onChanged calls.
        _dt = New DataTable
        _dt.Columns.Add(New DataColumn("X", GetType(Double)))
        _dt.Columns.Add(New DataColumn("Y", GetType(Double)))
        If _hasZ Then
            _dt.Columns.Add(New DataColumn("Z", GetType(Double)))
            _zCol = _dt.Columns.Count - 1
        End If
        If _hasM Then
            _dt.Columns.Add(New DataColumn("M", GetType(Double)))
            _mCol = _dt.Columns.Count - 1
        End If

        For i As Integer = 0 To points.Count - 1
            Dim p = points(i)
            Dim r = _dt.NewRow
            r.Item(0) = p.X
            r.Item(1) = p.Y
            If _hasZ Then
                r.Item(_zCol) = p.Z
            End If
            If _hasM Then
                r.Item(_mCol) = p.M
            End If
            _dt.Rows.Add(r)
        Next

        With dgv
            .SuspendLayout()
            .DataSource = _dt
            .RowHeadersWidth = 60
            ' Splits the remaining width evenly. Example: a 500-pixel grid with 60-pixel row
            ' headers, 3 columns and a 17-pixel scroll bar gives (500-60-3-17)/3 = 140 per column.
            Dim colWidth As Integer = (dgv.Width - dgv.RowHeadersWidth - dgv.Columns.Count - SystemInformation.VerticalScrollBarWidth)
            colWidth = CInt(colWidth / dgv.Columns.Count)
            .Columns(0).Width = colWidth
            .Columns(1).Width = colWidth
            If _hasZ Then
                .Columns(_zCol).Width = colWidth
            End If
            If _hasM Then
                .Columns(_mCol).Width = colWidth
            End If

            For Each c As DataGridViewColumn In dgv.Columns
                ' Unsortable columns keep grid order equal to table order, so row indexes and the
                ' painted row numbers match point positions.
                c.SortMode = DataGridViewColumnSortMode.NotSortable
            Next

            Utility.Form.DataGridViewSetupForEditing(dgv, True, False)
            .ResumeLayout()
        End With

        AddHandler _dt.RowChanged, AddressOf Table_RowChanged
        AddHandler _dt.RowDeleting, AddressOf Table_RowDeleting
        AddHandler _dt.RowDeleted, AddressOf Table_RowDeleted
    End Sub

    Private Sub dgv_RowPostPaint(sender As Object, e As DataGridViewRowPostPaintEventArgs) Handles dgv.RowPostPaint
        Dim dgv1 As DataGridView = TryCast(sender, DataGridView)
        Dim datTab As DataTable = DirectCast(dgv1.DataSource, DataTable)
        ' Draw number on each row header of the DataGridView control
        If (e.RowIndex < datTab.Rows.Count) Then
            Dim rowNumber As String = (e.RowIndex + 1).ToString()
            Using rowStrFormat As StringFormat = New StringFormat()
            rowStrFormat.Alignment = StringAlignment.Far
            rowStrFormat.LineAlignment = StringAlignment.Center
            ' Numbers are right-aligned within the header, 2 pixels from its right edge, and are
            ' 1-based.
            Dim dragBox As Rectangle = New Rectangle(e.RowBounds.Left, e.RowBounds.Top, dgv1.RowHeadersWidth - 2, e.RowBounds.Height)
            e.Graphics.DrawString(rowNumber, dgv1.Font, SystemBrushes.ControlText, dragBox, rowStrFormat)
            End Using
        End If
    End Sub

    Private Sub PointsToDataTable(ByVal Points As PointMs)
        Using New WaitCursor(Me)
            dgv.SuspendLayout()
            ' Outside SyncLayer_FeatureChanged, each row added here is reported to onChanged as a
            ' separate RowsAdded change.
            _dt.Rows.Clear()
            For i As Integer = 0 To Points.Count - 1
                Dim p = Points(i)
                Dim r = _dt.NewRow
                r.Item(0) = p.X
                r.Item(1) = p.Y
                If _hasZ Then
                    r.Item(_zCol) = p.Z
                End If
                If _hasM Then
                    r.Item(_mCol) = p.M
                End If
                _dt.Rows.Add(r)
            Next
            dgv.ResumeLayout()

        End Using
    End Sub
    ''' <summary>
    ''' Rows whose X or Y is empty are skipped, so the result can have fewer points than the table
    ''' has rows. Z and M stay NaN when those columns are absent or their cell is empty.
    ''' </summary>
    Private Function GetPointsFromDatatable() As PointMs
        Dim pnts As New PointMs
        Dim X As Double
        Dim Y As Double
        Dim Z As Double = Double.NaN
        Dim M As Double = Double.NaN
        For i As Integer = 0 To _dt.Rows.Count - 1
            Dim r = _dt.Rows(i)
            If r(0).GetType IsNot GetType(DBNull) AndAlso r(1).GetType IsNot GetType(DBNull) Then
                Double.TryParse(CStr(r(0)), X)
                Double.TryParse(CStr(r(1)), Y)
                If Not _zCol = 0 Then Z = If(IsDBNull(r(_zCol)), Double.NaN, CDbl(r(_zCol)))
                If Not _mCol = 0 Then M = If(IsDBNull(r(_mCol)), Double.NaN, CDbl(r(_mCol)))
                pnts.Add(New PointM(X, Y, Z, M))
            End If
        Next

        Return pnts
    End Function

    ''' <summary>
    ''' A validator returning False leaves the dialog open and the result unset. Hide, rather than
    ''' Close, ends ShowDialog while keeping the form and its table for Edit to read.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        If _validator IsNot Nothing AndAlso Not _validator(GetPointsFromDatatable(), dgv, _validatorToolTip) Then Return
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Hide()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Hide()
    End Sub

    Private Sub DataGridViewSelectedRange()
        ' Starting at the extreme values means the loops that follow run zero times if nothing is
        ' selected. The range is the bounding box of the selection: cells at (row 1, col 0) and
        ' (row 4, col 2) give rows 1–4 and columns 0–2, including unselected cells between them.
        stRow = Integer.MaxValue
        enRow = Integer.MinValue
        stCol = Integer.MaxValue
        enCol = Integer.MinValue

        For Each cell As DataGridViewCell In dgv.SelectedCells
            stRow = Math.Min(stRow, cell.RowIndex)
            enRow = Math.Max(enRow, cell.RowIndex)
            stCol = Math.Min(stCol, cell.ColumnIndex)
            enCol = Math.Max(enCol, cell.ColumnIndex)
        Next cell
    End Sub

    Private Sub btnAdd_Click(sender As Object, e As EventArgs) Handles btnAdd.Click
        If dgv.SelectedCells.Count <= 0 Then
            Return
        End If

        Dim s As String = InputBox("Enter the Value to Add to the Selected Cells.", "Add Value", "0.0")
        ' An empty or cancelled input box returns an empty string, which leaves the table
        ' untouched.
        If Trim(s) = "" Then
            Return
        End If
        Dim value As Double
        If Not Double.TryParse(s, value) Then
            MsgBox("Error reading user entered Value")
            Return
        End If
        Using New WaitCursor(Me)
            DataGridViewSelectedRange()
            For r As Integer = stRow To enRow
                ' Skips the grid's new-row line, which has no table row behind it.
                If r >= _dt.Rows.Count Then Continue For
                Dim row As DataRow = _dt.Rows(r)

                For c As Integer = stCol To enCol
                    ' Empty cells stay empty; each cell written raises its own CellsModified
                    ' change through Table_RowChanged.
                    If IsDBNull(row(c)) Then Continue For
                    Dim v As Double = CDbl(row(c))
                    v = v + value
                    row(c) = v
                Next
            Next
        End Using
    End Sub

    Private Sub btnMultiply_Click(sender As Object, e As EventArgs) Handles btnMultiply.Click
        If dgv.SelectedCells.Count <= 0 Then
            Return
        End If

        Dim s As String = InputBox("Enter the Value to Multiply to the Selected Cells.", "Multiple Value", "1.0")
        If Trim(s) = "" Then
            Return
        End If
        Dim value As Double
        If Not Double.TryParse(s, value) Then
            MsgBox("Error reading user entered Value")
            Return
        End If

        Using New WaitCursor(Me)
            DataGridViewSelectedRange()

            For r As Integer = stRow To enRow
                If r >= _dt.Rows.Count Then Continue For
                Dim row As DataRow = _dt.Rows(r)

                For c As Integer = stCol To enCol
                    ' As with Add, empty cells are left out and each changed cell is reported
                    ' separately.
                    If IsDBNull(row(c)) Then Continue For
                    Dim v As Double = CDbl(row(c))
                    v *= value
                    row(c) = v
                Next
            Next

        End Using
    End Sub

    Private Sub btnSetValue_Click(sender As Object, e As EventArgs) Handles btnSetValue.Click
        If dgv.SelectedCells.Count <= 0 Then
            Return
        End If

        Dim s As String = InputBox("Enter the Value to Set for the Selected Cells.", "Set Value", " ")
        If Trim(s) = "" Then
            Return
        End If
        Dim value As Double
        If Not Double.TryParse(s, value) Then
            MsgBox("Error reading user entered Value")
            Return
        End If
        Using New WaitCursor(Me)
            DataGridViewSelectedRange()
            For r As Integer = stRow To enRow
                If r >= _dt.Rows.Count Then Continue For
                Dim row As DataRow = _dt.Rows(r)

                For c As Integer = stCol To enCol
                    ' Unlike Add, Multiply and Round, this also fills empty cells in the range.
                    row(c) = value
                Next
            Next
        End Using
    End Sub


    Private Sub btnReplace_Click(sender As Object, e As EventArgs) Handles btnReplace.Click
        If dgv.SelectedCells.Count <= 0 Then
            Return
        End If

        Dim sf = New ShowGetInput2()
        sf.Text = "Replace Values"
        sf.lblValue1.Text = "Find Value:"
        sf.lblValue2.Text = "Replace Value:"
        sf.ShowDialog()
        If Not sf.Result Then
            Return
        End If
        Dim s1 As String = Trim(sf.txtInput1.Text)
        Dim s2 As String = Trim(sf.txtInput2.Text)
        If (s1 = "" OrElse s2 = "") Then
            Return
        End If

        ' The replacement is textual, on the number's string form: for 12.5 with Find "2" and
        ' Replace "7", the text becomes "17.5" and 17.5 is stored. If the new text is not a
        ' number, TryParse leaves v at 0 and 0 is written.
        Using New WaitCursor(Me)
            DataGridViewSelectedRange()
            For r As Integer = stRow To enRow
                If r >= _dt.Rows.Count Then Continue For
                Dim row As DataRow = _dt.Rows(r)

                For c As Integer = stCol To enCol
                    If IsDBNull(row(c)) Then Continue For
                    Dim v As Double = CDbl(row(c))
                    Dim t As String = CStr(v)
                    Double.TryParse(Replace(CStr(v), s1, s2), v)
                    row(c) = v
                Next
            Next
        End Using
    End Sub

    Private Sub btnRound_Click(sender As Object, e As EventArgs) Handles btnRound.Click
        If dgv.SelectedCells.Count <= 0 Then
            Return
        End If

        Dim s = InputBox("Enter the number of decimal places to round to.", "Set Value", "2")
        If Trim(s) = "" Then
            Return
        End If
        Dim num As Integer
        ' Math.Round accepts only 0 to 15 decimal places, so other counts are refused here.
        If Not Integer.TryParse(s, num) OrElse num < 0 OrElse num > 15 Then
            MsgBox("Error reading user entered Value")
            Return
        End If

        Using New WaitCursor(Me)
            DataGridViewSelectedRange()
            For r As Integer = stRow To enRow
                If r >= _dt.Rows.Count Then Continue For
                Dim row As DataRow = _dt.Rows(r)

                For c As Integer = stCol To enCol
                    If IsDBNull(row(c)) Then Continue For
                    Dim v As Double = CDbl(row(c))
                    v = Math.Round(v, num)
                    row(c) = v
                Next
            Next

        End Using
    End Sub

    Private Sub btnFilter_Click(sender As Object, e As EventArgs) Handles btnFilter.Click
        Dim points As PointMs = GetPointsFromDatatable()
        ' Filtering needs at least three points; rows with an empty X or Y are not counted,
        ' because GetPointsFromDatatable skips them.
        If points.Count <= 2 Then
            Return
        End If

        Dim s As String = InputBox("Enter filter tolerance.", "Points Filter", "0.01")
        If Trim(s) = "" Then
            Return
        End If

        Dim tol As Double
        If Not Double.TryParse(s, tol) Then
            MsgBox("Error reading user entered tolerance")
            Return
        End If

        Dim pl = New Polyline(points)
        Dim plf = pl.FilterXY(tol)

        ' The count shown to the user is how many points the filtered line has lost compared with
        ' the current one.
        Dim num As Integer = pl.Count - plf.Count
        Dim msg = num.ToString & " points were filtered." & vbCrLf & "Do you wish to keep the filtered result?"
        Dim frm = New ShowMessage(msg)
        frm.Text = "Filtered Points"
        frm.btnCancel.Text = "No"
        frm.btnOK.Text = "Yes"
        frm.ShowDialog()
        If frm._result Then
            ' The table is replaced only when the user answers Yes.
            PointsToDataTable(plf.CopyPoints)
        End If

    End Sub

    Private Sub btnReverse_Click(sender As Object, e As EventArgs) Handles btnReverse.Click
        ' Reversing rebuilds the table from the points, so rows with an empty X or Y are dropped
        ' in the process.
        Dim points As PointMs = GetPointsFromDatatable()
        If points.Count <= 1 Then
            Return
        End If
        points.Reverse()
        PointsToDataTable(points)
    End Sub

    Private Sub dgv_EditingControlShowing(ByVal sender As Object, ByVal e As DataGridViewEditingControlShowingEventArgs) Handles dgv.EditingControlShowing
        ' The grid reuses its editing control, so the handler is removed before it is added to
        ' avoid stacking duplicates on each edit.
        RemoveHandler e.Control.KeyPress, AddressOf CheckCellIsNumeric
        AddHandler e.Control.KeyPress, AddressOf CheckCellIsNumeric
    End Sub

    Private Sub CheckCellIsNumeric(ByVal sender As Object, ByVal e As KeyPressEventArgs)
        Return
    End Sub

    Private Function isKeyPressNumericOK(ByVal e As KeyPressEventArgs) As Boolean
        If (dgv.CurrentCell.RowIndex > (_dt.Rows.Count - 1)) Then
            _dt.Rows.Add(_dt.NewRow)
        End If

        Dim ret As Boolean = False

        Dim dr As DataRow = _dt.Rows(dgv.CurrentCell.RowIndex)
        Dim s As String = dr(dgv.CurrentCell.ColumnIndex).ToString()

        ' reject all none valid key entries
        If Not Char.IsNumber(e.KeyChar) AndAlso Not Char.IsDigit(e.KeyChar) AndAlso e.KeyChar <> "." AndAlso e.KeyChar <> ControlChars.Back Then
            If e.KeyChar = ControlChars.Cr Then
                ret = True
            Else
                ret = True
            End If
        End If
        Return ret

    End Function

    ''' <summary>
    ''' Handling this event with no action keeps the grid from showing its default error dialog when
    ''' a cell value cannot be converted to the column's Double type.
    ''' </summary>
    Private Sub dgv_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles dgv.DataError
        Return
    End Sub

End Class
