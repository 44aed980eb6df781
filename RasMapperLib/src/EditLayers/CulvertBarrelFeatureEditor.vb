' Edits culvert barrels as structure elements whose group and opening properties are set in a
' GroupAndOpeningEditor dialog. After a barrel is drawn, the dialog opens for the newest feature,
' and the group index that barrel ends up in is remembered per structure type to seed the next
' barrel's dialog. A right-click menu item reopens the dialog for one existing barrel, using that
' barrel's own structure and group.
Namespace EditLayers
Public Class CulvertBarrelFeatureEditor
    Inherits StructureElementFeatureEditor(Of CulvertBarrelLayer)

    ''' <summary>
    ''' The virtual layer's source layer, checked in the constructor to be a CulvertBarrelLayer.
    ''' </summary>
    Private _culvBarrelLayer As CulvertBarrelLayer

    Sub New(virtualLayer As VirtualFeatureLayer)
        MyBase.New(virtualLayer)

        ' Rejects any other source layer before the assignment on the next line.
        If Not TypeOf virtualLayer.SourceLayer Is CulvertBarrelLayer Then Throw New ArgumentException("Source layer must be a CulvertBarrelLayer")
        _culvBarrelLayer = virtualLayer.SourceLayer

    End Sub

    Protected Overrides Function FinishAddingPoints() As Boolean
        If MyBase.FinishAddingPoints Then
            ' The barrel just added is taken to be the last feature, so only FeatureCount - 1 is
            ' passed, with the form shown.
            AssignProperties(New List(Of Integer) From {_culvBarrelLayer.FeatureCount - 1}, True)
            Return True
        Else
            ' On failure the base editor's _errorMessage is shown and False is returned.
            MessageBox.Show(_errorMessage, "Error Adding Barrel", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If
    End Function

    Protected Overrides Function AssignProperties(groupedFids As List(Of Integer), showForm As Boolean) As Boolean
        Dim bo As GroupAndOpeningEditor(Of CulvertBarrelLayer, CulvertGroupLayer) = New GroupAndOpeningEditor(Of CulvertBarrelLayer, CulvertGroupLayer)(_culvBarrelLayer.Geometry, _culvBarrelLayer,
                                           _culvBarrelLayer.Geometry.CulvertGroups, Me, groupedFids, _intersectionFID, _lastGroupIDPerStructureType(MyBase.StructureTypeWeAreEditing), True)
        If showForm Then bo.ShowDialog()
        ActiveLayer.ValidateSelectedFeatures()


        'Set the ID for the last barrel added
        If _culvBarrelLayer.FeatureCount > 0 Then
            ' Remembers the group of the last barrel for this structure type so the next dialog
            ' starts on that group; a result of -1 becomes 0 below.
            _lastGroupIDPerStructureType(MyBase.StructureTypeWeAreEditing) = _culvBarrelLayer.TryGetGroupIndex(_culvBarrelLayer.FeatureCount - 1)
        End If

        If _lastGroupIDPerStructureType(MyBase.StructureTypeWeAreEditing) = -1 Then _lastGroupIDPerStructureType(MyBase.StructureTypeWeAreEditing) = 0

        Return bo.Result
    End Function

    Public Overrides Sub OnFeatureRightClicked(fid As Integer, hitPt As PointM, cms As ContextMenuStrip)
        MyBase.OnFeatureRightClicked(fid, hitPt, cms)

        If Not ActiveLayer.SelectedFeatures.Count = 0 Then
            Dim pre As String = _culvBarrelLayer.SimpleFeatureTypeName & ":"
            'Group edit tools

            'Add a menu item for editing another structure
            Dim addItemIdx = 0
            For i = 0 To cms.Items.Count - 1
                ' The edit item goes just after the menu entry carrying this feature's title, or
                ' at index 1 if none matches, followed by a separator.
                If cms.Items(i).Text.Contains(ActiveLayer.GetCMSTitle(fid)) Then
                    addItemIdx = i
                    Exit For
                End If
            Next

            addItemIdx += 1
            Dim editBarrelItem = New ToolStripMenuItem("  Edit Barrel", My.Resources.Edit_table_16, Sub(ob, ev)
                                                                                                         Dim g As New GroupAndOpeningEditor(Of CulvertBarrelLayer, CulvertGroupLayer)(
                                                                                                             Me._culvBarrelLayer.Geometry, Me._culvBarrelLayer, Me._culvBarrelLayer.Geometry.CulvertGroups, Me, New List(Of Integer) From {fid}, Me._culvBarrelLayer.TryGetStructureIndex(fid), Me._culvBarrelLayer.TryGetGroupIndex(fid), False
                                                                  )
                                                                                                         ' Unlike AssignProperties, the dialog gets the
                                                                                                         ' clicked barrel's own structure and group index,
                                                                                                         ' and it is disposed once closed.
                                                                                                         g.ShowDialog()
                                                                                                         g.Dispose()
                                                                                                         ActiveLayer.ValidateSelectedFeatures()
                                                                                                     End Sub
                             )

            cms.Items.Insert(addItemIdx, editBarrelItem)


            'Insert a separator after these tools
            addItemIdx += 1
            Dim s = New ToolStripSeparator
            cms.Items.Insert(addItemIdx, s)
        End If

    End Sub

End Class
End Namespace
