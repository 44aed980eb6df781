' Presents a mesh point layer as exactly one multi-point feature, FID 0, so that every point edit
' targets a single feature. The constructor reshapes the layer before the base editor sees it,
' then selects and opens that feature. NotifyActivated reopens it each time the editor is
' activated. Deletions and insertions are wrapped in edit operations and pushed through
' ExecutePushUndo, so each call can be undone as one step. Regeneration goes to PointGenerator,
' and the tree view menu opens the generation dialog or a table of all points.
Option Strict Off

Imports RasMapperLib.EditLayers.EditOperations

Namespace EditLayers
    Public Class MeshPointEditor
        Inherits MultiPointFeatureEditor

        Private ReadOnly _meshPoints As MeshPointLayer

        Public Overrides Property ForceRedrawWhenFeatureOpen As Boolean = True

        Public Sub New(meshPts As MeshPointLayer)
            ' Modify is evaluated as the argument to MyBase.New, so the base editor is built over
            ' a layer that already holds one feature. _meshPoints is not assigned yet at this
            ' point, which is why Modify is Shared and takes the layer as a parameter.
            MyBase.New(Modify(meshPts))

            _meshPoints = meshPts

            ' Any earlier selection is dropped, and FID 0, the only feature left after Modify, is
            ' selected and opened for vertex editing.
            _meshPoints.SelectedFeatures.ClearSelection()
            Dim sf = _meshPoints.SelectedFeatures.Add(0)
            sf.OpenFeature()

            SetLockdownMode(True)
        End Sub

        Public Overrides Sub NotifyActivated()
            MyBase.NotifyActivated()

            ' Keep the mesh points open by default.
            _meshPoints.SelectedFeatures.ClearSelection()
            ' The layer's selection can change while another editor is active, so the single
            ' feature is reselected and reopened on every activation.
            Dim sf = _meshPoints.SelectedFeatures.Add(0)
            sf.OpenFeature()
        End Sub

        ''' <summary>
        ''' Returns a reference to the input <paramref name="mp"/> with the necessary modifications.
        ''' </summary>
        Private Shared Function Modify(mp As MeshPointLayer) As MeshPointLayer
            ' Has three outcomes. One feature: the layer is returned unchanged. Zero features: an
            ' empty Points feature is added so that FID 0 exists. More than one: all points are
            ' merged into one feature.
            If mp.FeatureCount() = 1 Then
                Return mp
            ElseIf mp.FeatureCount() = 0 Then
                ' The zero-feature case adds the empty feature but leaves the selection as it is.
                mp.AddFeature(New Points(New PointM() {}))
            Else
                ' The merge buffer is sized from the summed point counts; features with 3 and 5
                ' points give 8. Each feature's points are then copied into it.
                Dim allPoints = New PointMs(mp.Points().Sum(Function(p) p.Count))
                For Each pts In mp.Points()
                    pts.CopyTo(allPoints)
                Next

                Dim pointsEditable = New PointsEditable(allPoints)

                ' The old features are replaced by one PointsEditable. The selection is cleared
                ' because it referred to FIDs that no longer exist.
                mp.DeleteAllFeatures()
                mp.AddFeature(pointsEditable)

                mp.SelectedFeatures.ClearSelection()
            End If

            Return mp
        End Function

        Protected Overrides Sub OnFeatureChanged(ev As FeatureChangedEventArgs)
            MyBase.OnFeatureChanged(ev)

            Select Case ev.ChangeType
            End Select
        End Sub

        ''' <summary>
        ''' Each optional list is passed to PointGenerator as given, and as Nothing when omitted.
        ''' The Using blocks dispose the wait cursor and the redraw suppressor on exit, including
        ''' when regeneration throws.
        ''' </summary>
        Public Sub RegenerateMeshPointsSuppressEvents(Optional activeBlines As IList(Of Int32) = Nothing, Optional activeRegions As IList(Of Int32) = Nothing, Optional activePerims As IList(Of Int32) = Nothing, Optional regeneratePerims As IList(Of Int32) = Nothing)
            Using New WaitCursor(SharedData.RasMapper)
                Using New FeatureChangedRedrawSuppressor(Nothing)
                    PointGenerator.RegenerateMeshPoints(_meshPoints.Geometry, activeBlines, activeRegions, activePerims, regeneratePerims)
                End Using
            End Using
        End Sub

        Public Sub DeleteAllPointsWithUndo()
            ' A fresh SelectedFeature for FID 0 is built, so the layer's own selection is ignored.
            ' Its point count comes from GetMeshEditingPoints, so every current point is marked
            ' for deletion in one undoable step.
            Dim sf = New SelectedFeature(0)
            sf.OpenFeature()
            sf.SelectAllPoints(_meshPoints.GetMeshEditingPoints().Count)
            Dim deleteOp = New DeletePointsOnFeature(Me, sf)

            ExecutePushUndo(deleteOp)
        End Sub

        ''' <summary>
        ''' newIndexes carries the points to add. The delete step comes first and the insert step
        ''' second. Both go into one MultiEditOperation, so a single undo reverts both. A null or
        ''' empty list skips that step; if both are skipped, nothing is pushed.
        ''' </summary>
        Public Sub ModifyPointsWithUndo(deleteIndexes As List(Of Int32), newIndexes As List(Of PointM))
            Dim editOps = New List(Of EditOperation)()

            If Not deleteIndexes.IsNullOrEmpty() Then
                Dim sf = New SelectedFeature(0)
                sf.OpenFeature()
                sf.SelectPoints(deleteIndexes)
                Dim deleteOp = New DeletePointsOnFeature(Me, sf)
                editOps.Add(deleteOp)
            End If

            If Not newIndexes.IsNullOrEmpty() Then
                ' The insert operation targets feature 0. Its last argument is the point count
                ' read when the operation is built, before either operation has run.
                Dim insertOp = New InsertPointsOnFeature(Me, 0, newIndexes, _meshPoints.GetMeshEditingPoints().Count)
                editOps.Add(insertOp)
            End If

            If editOps.Count > 0 Then
                Dim multiOp = New MultiEditOperation(Me, editOps)
                ExecutePushUndo(multiOp)
            End If
        End Sub

        Public Overrides Sub OnTreeviewLayerRightClicked(cms As ContextMenuStrip)
            MyBase.OnTreeviewLayerRightClicked(cms)

            ' The custom items go in after the first four entries of the base menu: generation at
            ' position 4 and editing at position 5.
            Dim insertIndex = 4

            Dim genPts = New ToolStripMenuItem("Generate Computation Points", My.Resources.MeshPoints_16,
                Sub(ob, ev)
                    ' The dialog is given the name of the first perimeter, or an empty string when
                    ' there are none. The item is disabled in that case anyway.
                    Dim perimName = ""
                    If _meshPoints.Geometry.MeshPerimeters.FeatureCount() > 0 Then
                        perimName = _meshPoints.Geometry.MeshPerimeters.GetFeatureName(0)
                    End If
                    Dim editor = New D2Editor(_meshPoints.Geometry, perimName)
                    editor.ShowDialog()
                End Sub)

            cms.Items.Insert(insertIndex, genPts)
            ' Point generation needs at least one mesh perimeter.
            If _meshPoints.Geometry.MeshPerimeters.FeatureCount() = 0 Then
                genPts.Enabled = False
            End If

            insertIndex += 1

            Dim editPoints = New ToolStripMenuItem("Edit/View Computation Points", My.Resources.edit_xy,
                Sub(ob, ev)
                    Me.EditPoints()
                End Sub)

            cms.Items.Insert(insertIndex, editPoints)
            If _meshPoints.Geometry.MeshPoints.FeatureCount() = 0 Then
                editPoints.Enabled = False
            End If
        End Sub

        Public Overrides Function GetCustomActions() As List(Of CustomEditAction)
            Dim actions = MyBase.GetCustomActions()

            ' Mesh-wide actions from MeshEditor are added after the base editor's own actions.
            actions.AddRange(MeshEditor.GetAllMeshActions(_meshPoints.Geometry))

            Return actions
        End Function

        Private Sub EditPoints()
            Dim pts = New PointMs()

            Dim fid As Int32 = 0

            ' Only FID 0 is read. This matches the one-feature layout that Modify sets up.
            Dim meshPoints = _meshPoints.Points(fid)

            meshPoints.CopyTo(pts)

            Dim editor = New EditPoints(Nothing, False)
            editor.lblName.Text = "ALL 2D Mesh Points " & (meshPoints.Count.ToString() & " Points").InParentheses()

            ' If the dialog is cancelled, the method returns and the layer is left untouched.
            If Not editor.Edit(pts) Then
                Return
            End If

            ' WARNING: ALL attributes will be removed because there is only one feature (a Points instance) in this case!
            _meshPoints.ResetFeatureTable()

            ' The edited list becomes the layer's only feature again, and the map is replotted.
            Dim pts2 = New Points(pts)

            _meshPoints.AddFeature(pts2)

            SharedData.RasMapper.PlotLayers(Nothing)
        End Sub
    End Class
End Namespace
