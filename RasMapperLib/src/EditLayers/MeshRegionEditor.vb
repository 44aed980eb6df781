' Edits refinement regions: polygons whose attributes control how mesh points are generated inside
' them. Menus and custom actions open a table of region properties or "enforce" regions. Enforcing
' calls PointGenerator.RegenerateMeshPoints inside a wait cursor and a redraw suppressor. Every
' enforce call passes empty arrays for the first and last lists and Nothing for perimeters. They
' differ only in the region list: Nothing, or the selected FIDs. Saving the editor also saves the
' regenerated points.
Namespace EditLayers
    Public Class MeshRegionEditor
        Inherits MeshPolygonEditor

        Private ReadOnly _meshRegion As MeshRegionLayer

        Public Sub New(rgnLayer As MeshRegionLayer)
            MyBase.New(rgnLayer)
            _meshRegion = rgnLayer
        End Sub

        Private Sub EditMeshRegionLayer(fid As Int32)
            ' These attribute names, in this order, are handed to PolylineEditorTable together
            ' with the feature to edit.
            Dim attNames = New List(Of String)()
            attNames.Add("Name")
            attNames.Add("Cell Size X")
            attNames.Add("Cell Size Y")
            attNames.Add("Perimeter Spacing")
            attNames.Add("Near Repeats")
            attNames.Add("Far Spacing")
            attNames.Add("Enforce 1 Cell Protection Radius")

            Dim editor = New PolylineEditorTable(Me, fid, attNames)
            editor.ShowDialog()
        End Sub

        Public Overrides Sub OnTreeviewLayerRightClicked(cms As ContextMenuStrip)
            MyBase.OnTreeviewLayerRightClicked(cms)

            ' The items go in after the first four base entries: properties at position 4 and
            ' enforce at position 5.
            Dim index = 4

            Dim properties = New ToolStripMenuItem("Edit Refinement Region Properties", My.Resources.Edit_table_16,
                Sub(ob, ev)
                    EditMeshRegionLayer(fid:=0)
                End Sub)

            cms.Items.Insert(index, properties)

            Dim recomputeAll = New ToolStripMenuItem("Enforce All Regions", My.Resources.MeshReghion_16,
                Sub()
                    Using New WaitCursor(SharedData.RasMapper)
                        Using New FeatureChangedRedrawSuppressor(Me)
                            ' This call passes Nothing for the regions list, while the
                            ' selected-region actions pass FIDs. The menu label calls this
                            ' enforcing all regions.
                            PointGenerator.RegenerateMeshPoints(_meshRegion.Geometry, New Int32() {}, Nothing, Nothing, New Int32() {})
                        End Using
                    End Using
                End Sub)

            cms.Items.Insert(index + 1, recomputeAll)

            ' With no regions in the layer, both items are disabled.
            If _meshRegion.FeatureCount() = 0 Then
                properties.Enabled = False
                recomputeAll.Enabled = False
            End If
        End Sub

        Public Overrides Sub OnFeatureRightClicked(fid As Integer, hitPt As PointM, cms As ContextMenuStrip)
            MyBase.OnFeatureRightClicked(fid, hitPt, cms)
            Dim stfn = _meshRegion.SimpleFeatureTypeName + ":"

            Dim index As Int32 = 0
            ' The menu is searched for the first item whose text contains the type name followed
            ' by a colon. If none matches, index stays 0 and the items start at position 1.
            For m = 0 To cms.Items.Count - 1
                If cms.Items(m).Text.Contains(stfn) Then
                    index = m
                    Exit For
                End If
            Next

            ' move past "Delete" option.
            index += 1

            ' How many features are selected?
            Dim sf As SelectedFeatureCollection = _meshRegion.SelectedFeatures

            Dim properties = New ToolStripMenuItem("  Edit Refinement Region Properties", My.Resources.Edit_table_16,
                Sub(ob, ev) EditMeshRegionLayer(fid))

            cms.Items.Insert(index, properties)

            Dim regenText As String = ""
            ' Three selected regions give "  Enforce Regions " followed by the count 3 passed
            ' through InParentheses.
            If sf.Count > 1 Then
                regenText = "  Enforce Regions " & sf.Count.ToString().InParentheses()
            Else
                regenText = "  Enforce Region"
            End If

            Dim recompute = New ToolStripMenuItem(regenText, My.Resources.MeshReghion_16,
                Sub()
                    Using New WaitCursor(SharedData.RasMapper)
                        Using New FeatureChangedRedrawSuppressor(Me)
                            ' sf is the layer's selection collection, captured by the lambda. Its
                            ' FIDs are read when the item is clicked, not when the menu is built.
                            PointGenerator.RegenerateMeshPoints(_meshRegion.Geometry, New Int32() {}, sf.FIDs().ToList(), Nothing, New Int32() {})
                        End Using
                    End Using
                End Sub)

            index += 1
            cms.Items.Insert(index, recompute)

            ' Rename appears only for a single selection, and it renames the clicked fid.
            If sf.Count = 1 Then
                Dim renamePoly = New ToolStripMenuItem("  Rename Refinement Region", My.Resources.Rename_16,
                    Sub()
                        _meshRegion.PromptSetFeatureName(fid, "")
                    End Sub)

                index += 1
                cms.Items.Insert(index, renamePoly)
            End If

            ' move past created "Enforce" menus.
            index += 1
            Dim ts0 = New ToolStripSeparator()
            cms.Items.Insert(index, ts0)
        End Sub

        Public Overrides Function GetCustomActions() As List(Of CustomEditAction)
            Dim actions = MyBase.GetCustomActions()

            ' Three actions follow the base ones: edit properties, enforce with no region list,
            ' and the mesh recompute action from MeshEditor.
            actions.Add(GetRefinementRegionsEditorAction())
            actions.Add(GetEnforceALLRefinementRegionAction())
            actions.Add(MeshEditor.GetRecomputeEditAction(_meshRegion.Geometry))

            Return actions
        End Function

        ''' <summary>
        ''' "Enforce" regenerates the computation points, which are saved with the regions.
        ''' </summary>
        Protected Overrides Sub OnFeatureEditorSaving()
            ' The base save runs before the regenerated points are written.
            MyBase.OnFeatureEditorSaving()
            PointGenerator.SaveRegeneratedPoints(_meshRegion.Geometry)
        End Sub

        Public Function GetRefinementRegionsEditorAction() As CustomEditAction
            Dim properties = New CustomEditAction(My.Resources.Edit_table_16, "Edit Refinement Region Properties",
                Sub()
                    ' In case of single-selection:
                    Dim fid As Int32 = 0
                    ' Only the first selected FID is edited. With no selection it falls back to
                    ' FID 0.
                    If _meshRegion.SelectedFeatures.Count > 0 Then
                        fid = _meshRegion.SelectedFeatures.FIDs().FirstOrDefault()
                    End If

                    EditMeshRegionLayer(fid)
                End Sub)

            Return properties
        End Function

        Public Function GetEnforceRefinementRegionAction() As CustomEditAction
            Return New CustomEditAction(My.Resources.MeshReghion_16, "Enforce Selected Refinement Regions",
                Sub()
                    Using New WaitCursor(SharedData.RasMapper)
                        Using New FeatureChangedRedrawSuppressor(Me)
                            ' The selection is read at click time. An empty selection passes an
                            ' empty region list rather than Nothing.
                            PointGenerator.RegenerateMeshPoints(_meshRegion.Geometry, New Int32() {}, _meshRegion.SelectedFeatures.FIDs().ToList(), Nothing, New Int32() {})
                        End Using
                    End Using
                End Sub)
        End Function

        Public Function GetEnforceALLRefinementRegionAction() As CustomEditAction
            Return New CustomEditAction(My.Resources.MeshReghion_16, "Enforce Refinement Regions",
                Sub()
                    Using New WaitCursor(SharedData.RasMapper)
                        Using New FeatureChangedRedrawSuppressor(Me)
                            PointGenerator.RegenerateMeshPoints(_meshRegion.Geometry, New Int32() {}, Nothing, Nothing, New Int32() {})
                        End Using
                    End Using
                End Sub)
        End Function

    End Class
End Namespace
