''' <summary>
''' Dialog that lets the user choose a point feature layer and where its elevations come from:
''' terrain, point Z, or a numeric attribute column. SelectPointLayer fills the layer list, mirrors
''' the public fields into the controls and shows the dialog modally. The change handlers then write
''' each choice back into those fields, so the caller reads PointLayer, ElevationSource and
''' ElevationColumnName after the dialog closes. _pointLayers is filled in the same order as
''' cboLayer, so a combo index picks the matching layer.
''' </summary>
Public Class RasResultsMapParametersPointLayer

    Public PointLayer As String
    Public ElevationSource As RASResultsMap.ElevationSources
    Public ElevationColumnName As String
    Private _pointLayers As New List(Of FeatureLayer)

    Public Sub SelectPointLayer()
        Dim rMapper = SharedData.RasMapper

        For Each fLayer In rMapper.MapLayersGroup.FindAllFeatureLayers

            Dim featureTypes = fLayer.ActualFeatureTypes
            If featureTypes IsNot Nothing Then

                ' Only layers with exactly one feature type, and that type Point, are offered.
                If featureTypes.Count = 1 Then

                    If featureTypes(0) Is GetType(Point) Then
                        _pointLayers.Add(fLayer)
                        cboLayer.Items.Add(fLayer.Name)
                    End If
                End If
            End If
        Next

        If cboLayer.Items.Count = 0 Then
            cboLayer.Items.Add("(No point layers loaded)")
            cboLayer.Enabled = False
        End If


        ' When the stored name matches an item, this raises cboLayer_SelectedIndexChanged, which
        ' fills the attribute list before the radio buttons are set.
        cboLayer.SelectedItem = PointLayer

        If ElevationSource = RASResultsMap.ElevationSources.Terrain Then
            rbTerrain.Checked = True
        ElseIf ElevationSource = RASResultsMap.ElevationSources.Point Then
            rbPointZ.Checked = True
        ElseIf ElevationSource = RASResultsMap.ElevationSources.AttributeColumn Then
            rbAttributeColumn.Checked = True
        End If

        Me.ShowDialog()
    End Sub

    Private Sub cboLayer_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboLayer.SelectedIndexChanged

        PointLayer = cboLayer.SelectedItem
        cboAttributeName.Items.Clear()

        ' The index is valid for _pointLayers because both were filled together in
        ' SelectPointLayer.
        If cboLayer.SelectedIndex <> -1 Then
            Dim fLayer = _pointLayers(cboLayer.SelectedIndex)

            fLayer.ColumnNames(GetType(Single), GetType(Double))

            Dim pointTable As DataTable = fLayer.FeatureTable()

            For Each col As DataColumn In pointTable.Columns
                If col.DataType Is GetType(Single) OrElse col.DataType Is GetType(Double) Then
                    cboAttributeName.Items.Add(col.ColumnName)
                End If
            Next
        End If

        ' A stored column name is kept if the new layer has it. For example, with numeric columns
        ' Elev and Z and a stored "Z", index 1 is selected.
        If ElevationColumnName <> "" Then
            Dim index As Integer = cboAttributeName.Items.IndexOf(ElevationColumnName)
            If index <> -1 Then
                cboAttributeName.SelectedIndex = index
            End If
        End If


        ' Otherwise the first numeric column is chosen, and its handler updates
        ' ElevationColumnName.
        If cboAttributeName.SelectedIndex = -1 AndAlso cboAttributeName.Items.Count > 0 Then
            cboAttributeName.SelectedIndex = 0
        End If

    End Sub

    Private Sub rbTerrain_CheckedChanged(sender As Object, e As EventArgs) Handles rbTerrain.CheckedChanged
        ElevationSource = RASResultsMap.ElevationSources.Terrain
    End Sub

    Private Sub rbPointZ_CheckedChanged(sender As Object, e As EventArgs) Handles rbPointZ.CheckedChanged
        ElevationSource = RASResultsMap.ElevationSources.Point
    End Sub

    Private Sub rbAttributeColumn_CheckedChanged(sender As Object, e As EventArgs) Handles rbAttributeColumn.CheckedChanged
        ElevationSource = RASResultsMap.ElevationSources.AttributeColumn
    End Sub

    Private Sub cboAttributeName_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboAttributeName.SelectedIndexChanged
        ElevationColumnName = cboAttributeName.Text
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' Hide ends the modal ShowDialog, and the caller can still read the fields.
        Me.DialogResult = DialogResult.OK
        Me.Hide()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Hide()
    End Sub
End Class
