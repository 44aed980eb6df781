''' <summary>
''' Lists the results map layers (of one results file, or of all results in the map) with their
''' mode and stored-file status, and lets the user add a map, edit a map's parameters, compute the
''' stored maps of the selected rows, or remove maps.
''' </summary>
Public Class ManageResultsMaps
    Inherits System.Windows.Forms.Form

    Private dgv As DataGridView
    Private WithEvents btnAdd As Button
    Private WithEvents btnEdit As Button
    Private WithEvents btnCompute As Button
    Private WithEvents btnRemove As Button
    Private WithEvents btnClose As Button

    Private _results As RASResults
    ''' <summary>
    ''' Holds the maps in grid row order, so a row index picks its map. RefreshGrid clears and
    ''' refills this list together with the rows, and both must stay in step for SelectedMaps to be
    ''' right.
    ''' </summary>
    Private _maps As New List(Of RASResultsMap)

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>Manages the maps of one results file.</summary>
    Public Shared Sub ShowWindow(results As RASResults)
        Dim frm As New ManageResultsMaps()
        ' Setting _results before ShowInternal limits AllResults to this one file, which also
        ' enables Add.
        frm._results = results
        frm.Text = "Manage Results Maps - " & results.Name
        frm.ShowInternal()
    End Sub

    ''' <summary>Manages the maps of every results file in the map.</summary>
    Public Sub ShowManageResults()
        ' With no results file set, AllResults gathers every results file from the mapper, so Add
        ' stays disabled unless exactly one exists.
        _results = Nothing
        Text = "Manage Results Maps"
        ShowInternal()
    End Sub

    Private Sub ShowInternal()
        RefreshGrid()
        If SharedData.RasMapper IsNot Nothing Then
            ' Showing with the mapper as owner keeps this window above it; without a mapper it
            ' opens unowned.
            Show(SharedData.RasMapper)
        Else
            Show()
        End If
    End Sub

    Private Function AllResults() As List(Of RASResults)
        If _results IsNot Nothing Then Return New List(Of RASResults) From {_results}
        ' With no file and no mapper, the list is empty, so the grid stays empty and Add is
        ' disabled.
        If SharedData.RasMapper Is Nothing Then Return New List(Of RASResults)
        Return SharedData.RasMapper.ResultsGroup.FindAllResults()
    End Function

    Private Sub RefreshGrid()
        _maps.Clear()
        dgv.Rows.Clear()
        For Each res In AllResults()
            For Each map In res.FindAllMaps()
                _maps.Add(map)
                Dim status = ""
                ' The stored status is computed only for stored output modes; other maps show an
                ' empty cell.
                If map.OutputModeIsStoredType Then status = map.CheckStoredMapStatus().Description
                dgv.Rows.Add(res.Name, map.LayerName, map.MapType.Description, map.ProfileName, map.OutputMode.Description, status)
            Next
        Next
        ' Add needs exactly one results file to add a map to, and btnAdd_Click checks this again.
        btnAdd.Enabled = AllResults().Count = 1
    End Sub

    Private Function SelectedMaps() As List(Of RASResultsMap)
        Dim sel As New List(Of RASResultsMap)
        For Each row As DataGridViewRow In dgv.SelectedRows
            ' The bounds check drops any row that has no entry in _maps.
            If row.Index >= 0 AndAlso row.Index < _maps.Count Then sel.Add(_maps(row.Index))
        Next
        ' Rows in SelectedRows need not come in row order. Sorting by position in _maps restores
        ' grid order, so selecting rows 3 then 1 gives the maps of rows 1 and 3, and Compute runs
        ' them in that order.
        sel.Sort(Function(a, b) _maps.IndexOf(a).CompareTo(_maps.IndexOf(b)))
        Return sel
    End Function

    Private Sub InitializeComponent()
        dgv = New DataGridView With {.Location = New System.Drawing.Point(12, 12), .Size = New Size(680, 300),
                                     .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right,
                                     .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .ReadOnly = True,
                                     .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = True,
                                     .RowHeadersVisible = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        For Each h In {"Results", "Layer", "Map Type", "Profile", "Output Mode", "Stored Status"}
            dgv.Columns.Add(h.Replace(" ", ""), h)
        Next
        btnAdd = New Button With {.Text = "Add Map...", .Location = New System.Drawing.Point(12, 320), .Size = New Size(90, 23), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
        btnEdit = New Button With {.Text = "Edit...", .Location = New System.Drawing.Point(108, 320), .Size = New Size(90, 23), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
        btnCompute = New Button With {.Text = "Compute Stored", .Location = New System.Drawing.Point(204, 320), .Size = New Size(100, 23), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
        btnRemove = New Button With {.Text = "Remove", .Location = New System.Drawing.Point(310, 320), .Size = New Size(90, 23), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
        btnClose = New Button With {.Text = "Close", .Location = New System.Drawing.Point(617, 320), .Size = New Size(75, 23), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}
        Controls.AddRange({dgv, btnAdd, btnEdit, btnCompute, btnRemove, btnClose})
        CancelButton = btnClose
        ClientSize = New Size(704, 355)
        MinimumSize = New Size(500, 250)
        StartPosition = FormStartPosition.CenterParent
    End Sub

    Private Sub btnAdd_Click(sender As Object, e As EventArgs) Handles btnAdd.Click
        Dim res = AllResults()
        If res.Count <> 1 Then Return
        ' The grid is refreshed and the map redrawn only when a map was actually added.
        If res(0).AddNewResultsMapLayer() Then
            RefreshGrid()
            SharedData.RASMapperReplot(Nothing)
        End If
    End Sub

    Private Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click
        Dim sel = SelectedMaps()
        If sel.Count <> 1 Then
            MessageBox.Show(Me, "Select one map to edit.", Text)
            Return
        End If
        ' Only the grid is refreshed after an edit; no redraw is asked for here.
        If sel(0).LaunchMapParametersEditor() Then RefreshGrid()
    End Sub

    ''' <summary>Stores every selected map that uses a stored output mode, one after another.</summary>
    Private Sub btnCompute_Click(sender As Object, e As EventArgs) Handles btnCompute.Click
        ' Selected maps that are not in a stored mode are left out without notice.
        Dim stored = SelectedMaps().Where(Function(m) m.OutputModeIsStoredType).ToList()
        If stored.Count = 0 Then
            MessageBox.Show(Me, "Select one or more maps with a stored output mode.", Text)
            Return
        End If
        SimpleComputeWindow.Compute(
            Sub(prog As Global.Utility.Progress.ProgressReporter)
                For i = 0 To stored.Count - 1
                    ' Cancel is checked only between maps; a map already running is not
                    ' interrupted here.
                    If prog.CancelRequested Then Exit For
                    prog.ReportMessage("Map " & (i + 1).ToString() & " of " & stored.Count.ToString() & ": " & stored(i).LayerName)
                    ' Each map gets an equal share of the bar, with offset 100·i/count and factor
                    ' 1/count. With 4 maps, the third (i = 2) gets offset 50 and factor 0.25.
                    stored(i).StoreMap(prog.WithProgressModifier(CInt(100.0 * i / stored.Count), CSng(1.0 / stored.Count)))
                Next
            End Sub, "Computing Stored Maps", Me, True)
        ' Refreshing afterwards updates the Stored Status column for the maps just processed.
        RefreshGrid()
        SharedData.RASMapperReplot(Nothing)
    End Sub

    Private Sub btnRemove_Click(sender As Object, e As EventArgs) Handles btnRemove.Click
        Dim sel = SelectedMaps()
        If sel.Count = 0 Then Return
        If MessageBox.Show(Me, "Remove " & sel.Count.ToString() & " map layer(s)? Stored files are left on disk.", Text, MessageBoxButtons.YesNo) <> DialogResult.Yes Then Return
        ' Maps are removed only after the user answers Yes.
        For Each m In sel
            m.Remove()
        Next
        RefreshGrid()
        SharedData.RASMapperReplot(Nothing)
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Close()
    End Sub

End Class
