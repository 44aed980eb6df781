''' <summary>
''' Edits one structure's attributes: the user-editable columns of its feature row can be
''' changed, computed columns are shown read-only, hidden ones are left out. Built for a new
''' structure that copies another (copyFromFid), the constructor copies that structure's editable
''' values (all but the name) at once, so callers that only construct it still get the copy.
''' </summary>
Public Class StructureEditor
    Inherits System.Windows.Forms.Form

    Private dgv As DataGridView
    Private WithEvents btnOK As Button
    Private btnCancel As Button

    Private ReadOnly _editor As EditLayers.StructureLayerEditor
    Private ReadOnly _layer As StructureLayer
    Private ReadOnly _fid As Integer
    Private ReadOnly _columns As New List(Of DataColumn)

    Public Sub New(editor As EditLayers.StructureLayerEditor, layer As StructureLayer, fid As Integer, isNew As Boolean, Optional copyFromFid As Integer = -1)
        _editor = editor
        _layer = layer
        _fid = fid
        InitializeComponent()
        If isNew AndAlso copyFromFid >= 0 AndAlso copyFromFid <> fid AndAlso copyFromFid < layer.FeatureCount Then
            CopyEditableValues(copyFromFid)
        End If
        Text = If(isNew, "New ", "Edit ") & layer.SimpleFeatureTypeName & " - " & layer.GetFeatureName(fid)
        LoadRows()
    End Sub

    Private Shared Function ViewStateOf(col As DataColumn) As DataColumnViewState
        Dim cdc = TryCast(col, CustomDataColumn)
        If cdc Is Nothing Then Return DataColumnViewState.FreeRange
        Return cdc.ViewState
    End Function

    Private Shared Function IsSimpleType(t As Type) As Boolean
        Return t Is GetType(String) OrElse t Is GetType(Single) OrElse t Is GetType(Double) OrElse t Is GetType(Integer) OrElse
               t Is GetType(Boolean) OrElse t Is GetType(Short) OrElse t Is GetType(Long) OrElse t Is GetType(Date)
    End Function

    Private Sub CopyEditableValues(fromFid As Integer)
        Dim src = _layer.FeatureRow(fromFid)
        Dim dst = _layer.FeatureRow(_fid)
        For Each col As DataColumn In _layer.FeatureTable.Columns
            If ViewStateOf(col) <> DataColumnViewState.FreeRange Then Continue For
            If String.Equals(col.ColumnName, FeatureLayer.sName, StringComparison.OrdinalIgnoreCase) Then Continue For
            If Not IsSimpleType(col.DataType) Then Continue For
            dst(col) = src(col)
        Next
    End Sub

    Private Sub InitializeComponent()
        dgv = New DataGridView With {.Location = New System.Drawing.Point(12, 12), .Size = New Size(420, 380),
                                     .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right,
                                     .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .RowHeadersVisible = False,
                                     .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        dgv.Columns.Add("Attribute", "Attribute")
        dgv.Columns.Add("Value", "Value")
        dgv.Columns(0).ReadOnly = True
        btnOK = New Button With {.Text = "OK", .Location = New System.Drawing.Point(276, 400), .Size = New Size(75, 23), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}
        btnCancel = New Button With {.Text = "Cancel", .Location = New System.Drawing.Point(357, 400), .Size = New Size(75, 23), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right, .DialogResult = DialogResult.Cancel}
        Controls.AddRange({dgv, btnOK, btnCancel})
        AcceptButton = btnOK
        CancelButton = btnCancel
        ClientSize = New Size(444, 435)
        MinimumSize = New Size(300, 250)
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
    End Sub

    Private Sub LoadRows()
        Dim row = _layer.FeatureRow(_fid)
        dgv.Rows.Clear()
        _columns.Clear()
        For Each col As DataColumn In _layer.FeatureTable.Columns
            Dim vs = ViewStateOf(col)
            If vs = DataColumnViewState.Invisible OrElse Not IsSimpleType(col.DataType) Then Continue For
            Dim value = row(col)
            Dim idx = dgv.Rows.Add(col.ColumnName, If(IsDBNull(value), "", System.Convert.ToString(value)))
            Dim editable = vs = DataColumnViewState.FreeRange AndAlso Not col.ReadOnly
            dgv.Rows(idx).Cells(1).ReadOnly = Not editable
            If Not editable Then dgv.Rows(idx).Cells(1).Style.ForeColor = Color.Gray
            _columns.Add(col)
        Next
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        dgv.EndEdit()
        Dim newValues As New Dictionary(Of DataColumn, Object)
        For i = 0 To _columns.Count - 1
            Dim cell = dgv.Rows(i).Cells(1)
            If cell.ReadOnly Then Continue For
            Dim col = _columns(i)
            Dim text = System.Convert.ToString(cell.Value)
            If String.IsNullOrEmpty(text) AndAlso col.DataType IsNot GetType(String) Then
                newValues(col) = DBNull.Value
                Continue For
            End If
            Try
                newValues(col) = System.Convert.ChangeType(text, col.DataType)
            Catch ex As Exception
                dgv.CurrentCell = cell
                MessageBox.Show(Me, col.ColumnName & ": '" & text & "' is not a valid " & col.DataType.Name & ".", Text)
                Return
            End Try
        Next
        Dim row = _layer.FeatureRow(_fid)
        Dim changed = False
        For Each kvp In newValues
            If Not Object.Equals(row(kvp.Key), kvp.Value) Then
                row(kvp.Key) = kvp.Value
                changed = True
            End If
        Next
        If changed Then SharedData.RASMapperReplot(Nothing)
        DialogResult = DialogResult.OK
        Close()
    End Sub

End Class
