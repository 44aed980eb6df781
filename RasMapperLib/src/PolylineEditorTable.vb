''' <summary>
''' Table of the editing layer's features with the listed attribute columns, one row per feature,
''' the chosen feature's row selected. The name column (header nameColumn) edits the feature
''' names; the others edit the attribute columns of the same name (columns the layer lacks are
''' left out). OK writes the changed values back.
''' </summary>
Public Class PolylineEditorTable
    Inherits System.Windows.Forms.Form

    Private dgv As DataGridView
    ''' <summary>
    ''' Declared WithEvents so that btnOK_Click can be bound to its Click event through Handles.
    ''' </summary>
    Private WithEvents btnOK As Button
    Private btnCancel As Button

    Private ReadOnly _editor As EditLayers.FeatureEditor
    Private ReadOnly _layer As FeatureLayer
    Private ReadOnly _nameColumn As String
    ''' <summary>
    ''' Holds one entry per grid column after the index column, so grid column c+1 maps to entry c.
    ''' A Nothing entry marks the name column.
    ''' </summary>
    Private ReadOnly _columns As New List(Of DataColumn)

    Public Sub New(editor As EditLayers.FeatureEditor, fid As Integer, columns As List(Of String), Optional nameColumn As String = FeatureLayer.sName)
        _editor = editor
        _layer = editor.ActiveLayer
        _nameColumn = nameColumn
        InitializeComponent()
        Text = _layer.LayerName

        ' Column 0 holds the feature index and cannot be edited. Every attribute column is
        ' therefore shifted by one.
        dgv.Columns.Add("FID", "#")
        dgv.Columns(0).ReadOnly = True
        Dim table = _layer.FeatureTable()
        For Each header In columns
            ' The name column is matched before the table lookup, so names always go through
            ' GetFeatureName and SetFeatureName, even if the table has a column with the same
            ' header.
            If String.Equals(header, nameColumn, StringComparison.OrdinalIgnoreCase) Then
                dgv.Columns.Add("col" & dgv.Columns.Count, header)
                _columns.Add(Nothing)
                Continue For
            End If
            Dim idx = table.Columns.IndexOf(header)
            ' A header the table lacks gets no grid column and no entry, so the two lists stay
            ' aligned.
            If idx < 0 Then Continue For
            Dim col = table.Columns(idx)
            If col.DataType Is GetType(Boolean) Then
                dgv.Columns.Add(New DataGridViewCheckBoxColumn With {.Name = "col" & dgv.Columns.Count, .HeaderText = header})
            Else
                dgv.Columns.Add("col" & dgv.Columns.Count, header)
            End If
            _columns.Add(col)
        Next

        For f = 0 To _layer.FeatureCount - 1
            Dim values As New List(Of Object) From {f}
            Dim row = _layer.FeatureRow(f)
            For Each col In _columns
                If col Is Nothing Then
                    values.Add(_layer.GetFeatureName(f))
                Else
                    ' DBNull is shown as an empty cell.
                    values.Add(If(IsDBNull(row(col)), Nothing, row(col)))
                End If
            Next
            dgv.Rows.Add(values.ToArray())
        Next
        If fid >= 0 AndAlso fid < dgv.Rows.Count Then
            dgv.ClearSelection()
            dgv.Rows(fid).Selected = True
            ' If there are no attribute columns, Math.Min falls back to column 0, the index
            ' column.
            dgv.CurrentCell = dgv.Rows(fid).Cells(Math.Min(1, dgv.Columns.Count - 1))
        End If
    End Sub

    Private Sub InitializeComponent()
        dgv = New DataGridView With {.Location = New System.Drawing.Point(12, 12), .Size = New Size(600, 300),
                                     .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right,
                                     .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .RowHeadersVisible = False,
                                     .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells}
        btnOK = New Button With {.Text = "OK", .Location = New System.Drawing.Point(456, 320), .Size = New Size(75, 23), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}
        btnCancel = New Button With {.Text = "Cancel", .Location = New System.Drawing.Point(537, 320), .Size = New Size(75, 23), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right, .DialogResult = DialogResult.Cancel}
        Controls.AddRange({dgv, btnOK, btnCancel})
        CancelButton = btnCancel
        ClientSize = New Size(624, 355)
        MinimumSize = New Size(300, 200)
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' Commits the cell that is still being edited, so its typed value is read below.
        dgv.EndEdit()
        ' Convert everything first, so a bad value changes nothing.
        Dim newValues As New List(Of Object())
        For r = 0 To dgv.Rows.Count - 1
            Dim vals(_columns.Count - 1) As Object
            For c = 0 To _columns.Count - 1
                Dim cell = dgv.Rows(r).Cells(c + 1)
                Dim col = _columns(c)
                If col Is Nothing Then
                    vals(c) = System.Convert.ToString(cell.Value)
                    Continue For
                End If
                Dim text = System.Convert.ToString(cell.Value)
                ' An empty cell in a non-string column becomes DBNull. For example, clearing a
                ' Single cell stores DBNull instead of failing conversion. An empty string column
                ' keeps "".
                If cell.Value Is Nothing OrElse (String.IsNullOrEmpty(text) AndAlso col.DataType IsNot GetType(String)) Then
                    vals(c) = DBNull.Value
                    Continue For
                End If
                Try
                    vals(c) = System.Convert.ChangeType(cell.Value, col.DataType)
                Catch ex As Exception
                    ' Focuses the bad cell and returns before anything has been written. The
                    ' dialog stays open.
                    dgv.CurrentCell = cell
                    MessageBox.Show(Me, dgv.Columns(c + 1).HeaderText & ": '" & text & "' is not a valid " & col.DataType.Name & ".", Text)
                    Return
                End Try
            Next
            newValues.Add(vals)
        Next

        Dim changed As New List(Of Integer)
        For f = 0 To newValues.Count - 1
            Dim row = _layer.FeatureRow(f)
            Dim any = False
            For c = 0 To _columns.Count - 1
                Dim col = _columns(c)
                If col Is Nothing Then
                    If _layer.GetFeatureName(f) <> CStr(newValues(f)(c)) Then
                        _layer.SetFeatureName(f, CStr(newValues(f)(c)))
                        any = True
                    End If
                ElseIf Not Object.Equals(row(col), newValues(f)(c)) Then
                    row(col) = newValues(f)(c)
                    any = True
                End If
            Next
            If any Then changed.Add(f)
        Next
        ' Replots once, and only if at least one feature changed.
        If changed.Count > 0 Then SharedData.RASMapperReplot(Nothing)
        DialogResult = DialogResult.OK
        Close()
    End Sub

End Class
