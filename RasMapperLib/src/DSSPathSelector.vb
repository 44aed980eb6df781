' Shows a modal dialog that lists the pathnames in one DSS file so the user can pick one, with an
' optional starting path highlighted. SelectPath loads the file's paths into a collection, builds
' a DataTable for the grid, wires the free-text and per-part filter boxes to AddRowsToDataTable,
' and then blocks in ShowDialog until the dialog closes. Each rebuild of the table stores every
' path's collection index in its Row column, and the grid's selection handler uses that index to
' update the selected path that SelectPath hands back. The filter combo boxes are moved over their
' columns whenever column or row-header widths change.
Imports RHir = Hec.Dss.RecordType
Public Class DSSPathSelector
    ''' <summary>
    ''' Set by the OK and Cancel handlers and read by SelectPath after ShowDialog returns.
    ''' </summary>
    Dim _exitMode As DialogResult
    Dim _dt As New DataTable
    Dim _PathCol As Hec.Dss.DssPathCollection = Nothing
    ''' <summary>
    ''' Starts as the initial path and is replaced by whichever single row the user selects; it is
    ''' also used to re-highlight that path after each filter rebuild.
    ''' </summary>
    Dim _selectedPath As Hec.Dss.DssPath
    Dim _initialFile As String
    Dim _initialPath As Hec.Dss.DssPath
    ''' <summary>
    ''' Stays False until the grid has been bound once, so the width-change handlers do not index
    ''' columns that do not exist yet.
    ''' </summary>
    Dim _dataLoaded As Boolean = False

    ''' <summary>
    ''' Let FormClosing tell a button close from a window close; both flags are reset after every
    ''' close.
    ''' </summary>
    Dim _clickedOK As Boolean = False
    Dim _clickedCancel As Boolean = False

    ''' <summary>
    ''' Form to display a file and pathnames within that file, maybe with an initial path selected
    ''' </summary>
    ''' <returns>true if the user clicked OK</returns>
    Public Function SelectPath(ByVal title As String, ByRef filename As String, ByRef pathname As String) As Boolean

        _dataLoaded = False
        _initialFile = filename
        ' An empty pathname gives an empty DssPath, so nothing matches it and no row is
        ' preselected.
        If pathname = "" Then
            _initialPath = New Hec.Dss.DssPath
        Else
            _initialPath = New Hec.Dss.DssPath(pathname)
        End If
        If Not String.IsNullOrEmpty(title) Then
            Me.Text = title
        End If

        Dim paths As System.Collections.Generic.IList(Of Hec.Dss.DssPath) = Nothing
        Dim apart As System.Collections.Generic.IList(Of String) = Nothing
        Dim bpart As System.Collections.Generic.IList(Of String) = Nothing
        Dim cpart As System.Collections.Generic.IList(Of String) = Nothing
        Dim dpart As System.Collections.Generic.IList(Of String) = Nothing
        Dim epart As System.Collections.Generic.IList(Of String) = Nothing
        Dim fpart As System.Collections.Generic.IList(Of String) = Nothing
        Dim rtype As System.Collections.Generic.IList(Of Hec.Dss.RecordType) = Nothing
        Dim dtype As System.Collections.Generic.IList(Of String) = Nothing
        Dim units As System.Collections.Generic.IList(Of String) = Nothing
        Dim lowQ As System.Collections.Generic.IList(Of Double) = Nothing
        Dim typicQ As System.Collections.Generic.IList(Of Double) = Nothing
        Dim highQ As System.Collections.Generic.IList(Of Double) = Nothing
        ' The part lists are passed to the collection constructor and then used to fill the A to F
        ' filter combo boxes below.
        _PathCol = New Hec.Dss.DssPathCollection(filename, paths, apart, bpart, cpart, dpart, epart, fpart, rtype, dtype, units, lowQ, typicQ, highQ)
        _selectedPath = _initialPath

        _dt.Columns.Add(New DataColumn("Row", GetType(Integer)))
        _dt.Columns.Add(New DataColumn("Path Type", GetType(String)))
        _dt.Columns.Add(New DataColumn("Part A", GetType(String)))
        _dt.Columns.Add(New DataColumn("Part B", GetType(String)))
        _dt.Columns.Add(New DataColumn("Part C", GetType(String)))
        _dt.Columns.Add(New DataColumn("Part D", GetType(String)))
        _dt.Columns.Add(New DataColumn("Part E", GetType(String)))
        _dt.Columns.Add(New DataColumn("Part F", GetType(String)))

        _dt.Columns.Add(New DataColumn("Data Type", GetType(String)))
        _dt.Columns.Add(New DataColumn("Data Units", GetType(String)))

        ' The text box and every part combo rebuild the table on each keystroke.
        AddHandler txtFilter.TextChanged, AddressOf AddRowsToDataTable
        SetupPartFilter(cboA, apart)
        SetupPartFilter(cboB, bpart)
        SetupPartFilter(cboC, cpart)
        SetupPartFilter(cboD, dpart)
        SetupPartFilter(cboE, epart)
        SetupPartFilter(cboF, fpart)

        dgv.ReadOnly = True
        dgv.EditMode = DataGridViewEditMode.EditProgrammatically
        dgv.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgv.AllowUserToAddRows = False
        dgv.AllowUserToResizeRows = False
        dgv.AllowUserToDeleteRows = False

        ' The first build binds the grid and creates its columns. Only after that can _dataLoaded
        ' allow the combo boxes to be positioned.
        AddRowsToDataTable()
        _dataLoaded = True
        SetFiltercboLocations()

        Me.ShowDialog()
        ' A window close without a button also ends up here as Cancel, via FormClosing.
        If _exitMode = DialogResult.OK Then
            If Not Hec.Dss.DssPath.EqualsDateLess(_initialPath, _selectedPath) Then
                filename = _initialFile
                pathname = _selectedPath.FullPath
                Return True
            End If
        End If
        Return False

    End Function

    ''' <summary>
    ''' Clearing SelectedIndex after binding leaves the box blank, which counts as no filter for
    ''' that part.
    ''' </summary>
    Private Sub SetupPartFilter(ByVal cbo As ComboBox, ByVal list() As String)
        cbo.DataSource = list 'available items
        cbo.SelectedIndex = -1 'to start, no default selection
        AddHandler cbo.TextChanged, AddressOf AddRowsToDataTable
    End Sub
    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        _clickedOK = True
        _exitMode = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub
    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        _clickedCancel = True
        _exitMode = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
    ''' <summary>
    ''' Closing from the title bar is handled as Cancel. After OK, _clickedOK is already True, so
    ''' the Cancel path is skipped.
    ''' </summary>
    Private Sub Me_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If Not _clickedCancel AndAlso Not _clickedOK Then
            btnCancel_Click(Nothing, Nothing)
        End If
        _clickedOK = False
        _clickedCancel = False
    End Sub

    ''' <summary>
    ''' Rebuilds the table from the whole collection using the current filters. The Row column keeps
    ''' each path's original index, so filtered rows still map back to the collection.
    ''' </summary>
    Private Sub AddRowsToDataTable()
        dgv.DataSource = Nothing
        ' Detached while the table is rebuilt, so that clearing and rebinding the grid cannot
        ' replace _selectedPath with whatever row happens to be first.
        RemoveHandler dgv.SelectionChanged, AddressOf dgv_SelectionChanged
        _dt.Rows.Clear()

        Dim desiredRow As Integer = -1

        Dim gf() As String = Nothing
        If Not txtFilter.Text.Trim = "" Then
            ' Free text is upper-cased and split on single spaces. Every word must appear
            ' somewhere in the full path. Empty words from repeated spaces pass, because
            ' RemoveItem ignores empty filters.
            gf = txtFilter.Text.Trim.ToUpper.Split(" ")
        End If

        Dim tA As String = cboA.Text.Trim.ToUpper
        Dim tB As String = cboB.Text.Trim.ToUpper
        Dim tC As String = cboC.Text.Trim.ToUpper
        Dim tD As String = cboD.Text.Trim.ToUpper
        Dim tE As String = cboE.Text.Trim.ToUpper
        Dim tF As String = cboF.Text.Trim.ToUpper

        If _PathCol IsNot Nothing AndAlso _PathCol.Paths IsNot Nothing Then
            ' When every filter is blank, each path is added without any tests.
            If gf Is Nothing AndAlso tA = "" AndAlso tB = "" AndAlso
                tC = "" AndAlso tD = "" AndAlso tE = "" AndAlso tF = "" AndAlso tA = "" Then

                'most efficient way, but no filters applied
                For i As Integer = 0 To _PathCol.Count - 1
                    With _PathCol.Paths(i) 'efficient since items are accessed relatively quickly.
                        _dt.Rows.Add(i, .RecordType, .Apart, .Bpart, .Cpart, .Dpart, .Epart, .Fpart)
                    End With
                    If Hec.Dss.DssPath.EqualsDateLess(_PathCol.Paths(i), _selectedPath) Then
                        ' desiredRow is a position in the filtered table, not a collection index.
                        desiredRow = _dt.Rows.Count - 1
                    End If
                Next

            Else

                For i As Integer = 0 To _PathCol.Count - 1
                    Dim add2 As Boolean = True

                    With _PathCol.Paths(i) 'efficient since items are accessed relatively quickly.
                        'less efficinet, but we need filters applied
                        Dim p As String = _PathCol.Paths(i).FullPath

                        ' Part filters are checked in A to F order, and the first one that fails
                        ' skips the path. The free-text words are tested only when all part
                        ' filters pass.
                        If RemoveItem(tA, .Apart) Then
                            add2 = False
                            GoTo nextRow

                        ElseIf RemoveItem(tB, .Bpart) Then
                            add2 = False
                            GoTo nextRow

                        ElseIf RemoveItem(tC, .Cpart) Then
                            add2 = False
                            GoTo nextRow

                        ElseIf RemoveItem(tD, .Dpart) Then
                            add2 = False
                            GoTo nextRow

                        ElseIf RemoveItem(tE, .Epart) Then
                            add2 = False
                            GoTo nextRow

                        ElseIf RemoveItem(tF, .Fpart) Then
                            add2 = False
                            GoTo nextRow

                        ElseIf gf IsNot Nothing Then
                            For Each f As String In gf
                                ' One missing word is enough to exclude the path.
                                If RemoveItem(f, p) Then
                                    add2 = False
                                    Exit For
                                End If
                            Next

                        Else
                            add2 = True
                        End If

nextRow:
                        If add2 Then
                            _dt.Rows.Add(i, .RecordType, .Apart, .Bpart, .Cpart, .Dpart, .Epart, .Fpart)
                            If Hec.Dss.DssPath.EqualsDateLess(_PathCol.Paths(i), _selectedPath) Then
                                desiredRow = _dt.Rows.Count - 1
                            End If
                        End If
                    End With


                Next

            End If
        End If

        If _PathCol Is Nothing OrElse _PathCol.Paths Is Nothing Then
            lblPathCount.Text = "(no paths to view)"
        ElseIf _dt.Rows.Count <> _PathCol.Count Then
            lblPathCount.Text = Format(_PathCol.Count) & " paths in file (filtered list contains " & Format(_dt.Rows.Count) & ")"
        Else
            lblPathCount.Text = Format(_PathCol.Count) & " paths in file"
        End If

        dgv.DataSource = _dt
        ' Set after binding, because the grid's columns are generated from the DataTable when it
        ' is bound.
        dgv.Columns(0).Width = 50 'row

        ' Scrolls the previously selected path to the top and makes it the current, selected row.
        ' If it was filtered out, nothing is selected.
        If desiredRow > -1 Then
            dgv.ClearSelection()
            dgv.FirstDisplayedScrollingRowIndex = desiredRow
            dgv.CurrentCell = dgv.Rows(desiredRow).Cells(0)
            dgv.Rows(desiredRow).Selected = True
        End If

        AddHandler dgv.SelectionChanged, AddressOf dgv_SelectionChanged ' with current cell don't get multiple selections

    End Sub
    ''' <summary>
    ''' Returns True when the item should be excluded: the filter is non-empty and is not a
    ''' substring of the item.
    ''' </summary>
    Private Function RemoveItem(ByVal f As String, ByVal item As String) As Boolean
        If f = "" Then
            Return False
        ElseIf item.Contains(f) Then
            Return False
        Else
            Return True
        End If
    End Function

    Private Sub dgv_SelectionChanged(sender As Object, e As EventArgs)
        If dgv.SelectedRows.Count = 1 Then
            ' Cells(0) is the Row column, so this is the collection index. For example, if the
            ' filter keeps paths 3 and 7, selecting the second grid row reads 7 and picks
            ' Paths(7).
            Dim row As Integer = CInt(dgv.SelectedRows(0).Cells(0).Value)
            Dim dgr As DataGridViewRow = dgv.SelectedRows(0)
            Dim p As String = ""
            For i As Integer = 0 To dgr.Cells.Count - 1
                p &= dgr.Cells(i).Value.ToString & " "
            Next
            _selectedPath = _PathCol.Paths(row)
        End If
    End Sub


    Private Sub dgv_RowHeadersWidthChanged(sender As Object, e As EventArgs) Handles dgv.RowHeadersWidthChanged
        SetFiltercboLocations()
    End Sub
    Private Sub dgv_ColumnWidthChanged(sender As Object, e As DataGridViewColumnEventArgs) Handles dgv.ColumnWidthChanged
        SetFiltercboLocations()
    End Sub
    ''' <summary>
    ''' The combo boxes are laid out from the right edge of the Row column onward. Each one takes
    ''' the next column's width, and the running position is passed along by reference.
    ''' </summary>
    Private Sub SetFiltercboLocations()
        If _dataLoaded Then
            Dim spos As Integer = dgv.RowHeadersWidth + dgv.Columns(0).Width 're-position next to column
            SetFiltercboLocation(dgv.Columns(1), cboPathType, spos)
            SetFiltercboLocation(dgv.Columns(2), cboA, spos)
            SetFiltercboLocation(dgv.Columns(3), cboB, spos)
            SetFiltercboLocation(dgv.Columns(4), cboC, spos)
            SetFiltercboLocation(dgv.Columns(5), cboD, spos)
            SetFiltercboLocation(dgv.Columns(6), cboE, spos)
            SetFiltercboLocation(dgv.Columns(7), cboF, spos)
            SetFiltercboLocation(dgv.Columns(8), cboDataType, spos)
            SetFiltercboLocation(dgv.Columns(9), cboDataUnits, spos)
        End If
    End Sub
    Private Sub SetFiltercboLocation(ByVal column As DataGridViewColumn, ByVal cbo As ComboBox, ByRef pos As Integer)
        ' For example, row headers 40 plus Row column 50 gives pos 90. A first column 100 wide
        ' puts its combo at dgv.Left + 90 with width 99, and pos becomes 190. Once a combo is
        ' hidden, pos stops advancing, so every later combo is hidden too.
        If pos + 10 > dgv.Width Then
            cbo.Enabled = False
            cbo.Visible = False
        Else
            If Not cbo.Enabled Then
                cbo.Enabled = True
            End If
            If Not cbo.Visible Then
                cbo.Visible = True
            End If
            cbo.Left = dgv.Left + pos
            Dim width As Integer = column.Width - 1
            If pos + width > dgv.Width Then
                ' Clips a combo that would run past the grid's right edge.
                width = dgv.Width - pos
            End If
            cbo.Width = width
            pos += column.Width
        End If
    End Sub

    Private Sub DSSPathSelector_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub
End Class
