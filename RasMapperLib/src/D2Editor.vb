''' <summary>
''' Edits the properties of a geometry's 2D flow areas, one row per area: the computation point
''' spacing (DX, DY), the base Manning's n and the property-table filter tolerances. OK writes
''' them back; "Generate Points" also regenerates the computation points of the selected areas at
''' their spacing. Values can only change while the geometry is being edited.
''' </summary>
Public Class D2Editor
    Inherits System.Windows.Forms.Form

    Private dgv As DataGridView
    Private WithEvents btnGenerate As Button
    Private WithEvents btnOK As Button
    Private btnCancel As Button

    Private ReadOnly _geometry As RASGeometry
    ''' <summary>
    ''' Captured once at construction, this flag makes the grid read-only and disables both buttons
    ''' when the geometry is not being edited.
    ''' </summary>
    Private ReadOnly _editable As Boolean

    ''' <summary>
    ''' The column order fixes the value indices used in ApplyRows: 0 is the name, 1 and 2 the
    ''' spacing, 3 Manning's n and 4 to 9 the filter tolerances. The grid column names are these
    ''' texts with spaces and apostrophes removed.
    ''' </summary>
    Private Shared ReadOnly ColumnNames As String() = {
        "Name", "Spacing DX", "Spacing DY", RASD2FlowArea.sManningsN, RASD2FlowArea.sCellVolumeTol, RASD2FlowArea.sCellMinAreaFraction,
        RASD2FlowArea.sFaceProfileTol, RASD2FlowArea.sFaceElevAreaTol, RASD2FlowArea.sFaceAreaConveyanceRatioTol, RASD2FlowArea.sFaceLaminarDepth}

    Public Sub New(geometry As RASGeometry, areaName As String)
        _geometry = geometry
        _editable = geometry.IsEditingData
        InitializeComponent()
        Text = "2D Flow Areas - " & geometry.Name
        LoadRows()
        For Each row As DataGridViewRow In dgv.Rows
            ' When several rows carry the requested name, the last one ends up as the selected and
            ' current row. An empty areaName leaves the grid's default selection.
            If Not String.IsNullOrEmpty(areaName) AndAlso CStr(row.Cells(0).Value) = areaName Then
                dgv.ClearSelection()
                row.Selected = True
                dgv.CurrentCell = row.Cells(0)
            End If
        Next
        btnGenerate.Enabled = _editable
        btnOK.Enabled = _editable
    End Sub

    Private Sub InitializeComponent()
        dgv = New DataGridView With {.Location = New System.Drawing.Point(12, 12), .Size = New Size(860, 260),
                                     .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right,
                                     .AllowUserToAddRows = False, .AllowUserToDeleteRows = False,
                                     .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .RowHeadersWidth = 24,
                                     .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells}
        For Each c In ColumnNames
            dgv.Columns.Add(c.Replace(" ", "").Replace("'", ""), c)
        Next
        dgv.Columns(0).ReadOnly = True
        btnGenerate = New Button With {.Text = "Generate Points", .Location = New System.Drawing.Point(12, 280), .Size = New Size(110, 23), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
        btnOK = New Button With {.Text = "OK", .Location = New System.Drawing.Point(716, 280), .Size = New Size(75, 23), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}
        btnCancel = New Button With {.Text = "Cancel", .Location = New System.Drawing.Point(797, 280), .Size = New Size(75, 23), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right, .DialogResult = DialogResult.Cancel}
        Controls.AddRange({dgv, btnGenerate, btnOK, btnCancel})
        CancelButton = btnCancel
        ClientSize = New Size(884, 315)
        MinimumSize = New Size(500, 250)
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
    End Sub

    Private Sub LoadRows()
        Dim perims = _geometry.MeshPerimeters
        Dim d2 = _geometry.D2FlowArea
        dgv.Rows.Clear()
        ' Rows are added in feature id order, and ApplyRows and btnGenerate_Click take each row's
        ' position as its feature id.
        For fid = 0 To perims.FeatureCount - 1
            Dim cs = perims.GetCellSize2D(fid)
            dgv.Rows.Add(perims.GetFeatureName(fid), cs.X, cs.Y, d2.GetManningsN(fid), d2.GetFilterTolCellVol(fid), d2.GetFilterCellMinAreaFrac(fid),
                         d2.GetFilterTolFaceProfile(fid), d2.GetFilterTolFaceElevArea(fid), d2.GetFaceAreaConveyanceRatioTol(fid), d2.GetFaceLaminarDepth(fid))
        Next
        dgv.ReadOnly = Not _editable
    End Sub

    ''' <summary>Row values as numbers; False (with the cell selected) when one is not a number.</summary>
    Private Function ReadRow(row As DataGridViewRow, ByRef values() As Single) As Boolean
        ' Slot 0 is left at zero because the name column is never parsed.
        ReDim values(ColumnNames.Length - 1)
        For c = 1 To ColumnNames.Length - 1
            Dim v As Single
            ' An empty cell converts to an empty string, which fails the parse and is reported
            ' like any other non-number.
            If Not Single.TryParse(System.Convert.ToString(row.Cells(c).Value), v) Then
                dgv.CurrentCell = row.Cells(c)
                MessageBox.Show(Me, ColumnNames(c) & " of " & CStr(row.Cells(0).Value) & " must be a number.", Text)
                Return False
            End If
            values(c) = v
        Next
        Return True
    End Function

    ''' <summary>Writes every row back to the geometry; False when a value is not a number.</summary>
    Private Function ApplyRows() As Boolean
        ' Commits the cell currently being typed in, so its new text is the value that gets read.
        dgv.EndEdit()
        ' Every row is parsed before anything is written, so one bad value anywhere leaves the
        ' geometry unchanged.
        Dim all As New List(Of Single())
        For Each row As DataGridViewRow In dgv.Rows
            Dim v() As Single = Nothing
            If Not ReadRow(row, v) Then Return False
            all.Add(v)
        Next
        Dim perims = _geometry.MeshPerimeters
        Dim d2 = _geometry.D2FlowArea
        For fid = 0 To all.Count - 1
            Dim v = all(fid)
            perims.SetCellSize2D(fid, v(1), v(2))
            d2.SetManningsN(fid, v(3))
            d2.SetFilterTolCellVol(fid, v(4))
            d2.SetFilterCellMinAreaFrac(fid, v(5))
            d2.SetFilterTolFaceProfile(fid, v(6))
            d2.SetFilterTolFaceElevArea(fid, v(7))
            d2.SetFaceAreaConveyanceRatioTol(fid, v(8))
            d2.SetFaceLaminarDepth(fid, v(9))
        Next
        Return True
    End Function

    Private Sub btnGenerate_Click(sender As Object, e As EventArgs) Handles btnGenerate.Click
        ' The selected row positions, sorted ascending, serve as the feature ids of the areas to
        ' regenerate.
        Dim fids = dgv.SelectedRows.Cast(Of DataGridViewRow)().Select(Function(r) r.Index).OrderBy(Function(i) i).ToList()
        If fids.Count = 0 Then
            MessageBox.Show(Me, "Select the 2D flow areas to generate points for.", Text)
            Return
        End If
        ' Applying first writes all rows, so regeneration uses the spacing shown in the grid.
        If Not ApplyRows() Then Return
        For Each fid In fids
            Dim cs = _geometry.MeshPerimeters.GetCellSize2D(fid)
            ' The spacing is read back after it was applied. Zero, negative and NaN spacing all
            ' stop the run before any points are regenerated.
            If Not (cs.X > 0 AndAlso cs.Y > 0) Then
                MessageBox.Show(Me, "The spacing of " & _geometry.MeshPerimeters.GetFeatureName(fid) & " must be greater than zero.", Text)
                Return
            End If
        Next
        Using New WaitCursor(Me)
            ' Only the selected feature ids are passed on for regeneration.
            EditLayers.PointGenerator.RegenerateMeshPoints(_geometry, Nothing, Nothing, Nothing, fids)
        End Using
        SharedData.RASMapperReplot(Nothing)
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' When a value fails to parse, the dialog stays open with that cell selected.
        If Not ApplyRows() Then Return
        SharedData.RASMapperReplot(Nothing)
        DialogResult = DialogResult.OK
        Close()
    End Sub

End Class
