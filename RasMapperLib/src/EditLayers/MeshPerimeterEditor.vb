' Editor for 2D area perimeter polygons that re-evaluates reach connections after a perimeter
' closes and builds its context menus. The layer menu gets a properties editor, a debug
' regenerate-all-points item and a fix item over meshes whose IsComplete is False; the feature
' menu inserts properties, debug regenerate, fix and rename items just below the entry naming the
' feature type. Both fix paths take fixes from the mesh's TryAutoFix and apply them through a mesh
' points editor with undo.
Namespace EditLayers
    Partial Public Class MeshPerimeterEditor : Inherits MeshPolygonEditor

        Private ReadOnly _meshPerim As MeshPerimeterLayer

        Public Sub New(perimLayer As MeshPerimeterLayer)
            MyBase.New(perimLayer)

            _meshPerim = perimLayer

        End Sub

        Protected Overrides Sub OnFeatureClosed(fid As Integer)
            MyBase.OnFeatureClosed(fid)

            ' Runs after the base close handling, on the whole geometry rather than only the
            ' closed feature fid.
            _meshPerim.Geometry.EvaluateReachConnections(Nothing)
        End Sub

        Public Overrides Sub OnTreeviewLayerRightClicked(cms As ContextMenuStrip)
            MyBase.OnTreeviewLayerRightClicked(cms)

            ' Each insertion first increments insertAt, so the first new item lands at index 4,
            ' the next at 5, and so on, keeping the added items in one block after the first four
            ' items.
            Dim insertAt As Integer = 3
            Dim selFT As Integer = 0

            '' Add properties edit
            If _meshPerim.SelectedFeatures.FIDs.Count > 0 Then
                ' With several features selected only the first FID feeds the properties dialog;
                ' with none, selFT stays 0.
                selFT = _meshPerim.SelectedFeatures.FIDs.ElementAtOrDefault(0)
            End If

            Dim insertPropertiesMenuItem = New ToolStripMenuItem("Edit 2D Area Properties", My.Resources.Edit_table_16,
                Sub(ob As Object, ev As EventArgs)
                    ' selFT is captured when the menu is built, so the dialog opens on the feature
                    ' selected at right-click time.
                    Using ed = New D2Editor(_meshPerim.Geometry, _meshPerim.GetFeatureName(selFT))
                        ed.ShowDialog()
                    End Using
                End Sub)

            insertAt += 1
            cms.Items.Insert(insertAt, insertPropertiesMenuItem)

            If _meshPerim.FeatureCount = 0 Then
                insertPropertiesMenuItem.Enabled = False
            End If

            If SharedData.DebugMode Then
                '' Redefine Mesh Cell Points Without Breaklines
                Dim insertRegenMeshPoints As New ToolStripMenuItem("Regenerate ALL Points (Without Breaklines) (Debug)", My.Resources.MeshPoints_16,
                    Sub(ob As Object, ev As EventArgs)
                        '' Redivide the mesh
                        _meshPerim.Geometry.RegenerateMeshPointsSuppressEvents(New Integer() {}, New Integer() {}, New Integer() {}, Nothing)
                    End Sub)

                ' This insertion only happens in DebugMode, so outside it the fix item and
                ' separator sit one index higher.
                insertAt += 1
                cms.Items.Insert(insertAt, insertRegenMeshPoints)

                If _meshPerim.FeatureCount = 0 Then
                    insertRegenMeshPoints.Enabled = False
                End If

            End If

            Dim outOfDateMeshFids = New List(Of Integer)

            '' Build Out-of-Date list
            If _meshPerim.SelectedFeatures.FIDs.Count <= 0 Then

                '' For things that have been drawn but not edited (query if mesh is null, compute if needed)
                For mid As Integer = 0 To _meshPerim.FeatureCount - 1

                    ' With no selection, every index from 0 to FeatureCount - 1 is checked; a
                    ' feature whose Mesh is Nothing is skipped, and only meshes with IsComplete
                    ' False are listed.
                    Dim m = _meshPerim.Geometry.D2FlowArea.Mesh(mid)
                    If Not m Is Nothing Then
                        If m.IsComplete = False Then
                            outOfDateMeshFids.Add(mid)
                        End If
                    End If

                Next

            Else

                '' For things you just selected using the standard editor tool (has name)
                For Each mid As Integer In _meshPerim.SelectedFeatures.FIDs

                    ' With a selection, only the selected FIDs are checked, using the same Nothing
                    ' and IsComplete tests.
                    Dim m = _meshPerim.Geometry.D2FlowArea.Mesh(mid)
                    If Not m Is Nothing Then
                        If m.IsComplete = False Then
                            outOfDateMeshFids.Add(mid)
                        End If
                    End If

                Next

            End If

            Dim m2dStr = "Try To Fix Mesh (Debug)"

            If outOfDateMeshFids.Count > 1 Then
                ' Label example: 3 incomplete meshes give "Try to Fix Meshes (3)"; 0 or 1 keep the
                ' singular debug label.
                m2dStr = "Try to Fix Meshes (" & outOfDateMeshFids.Count.ToString & ")"
            End If

            '' Add Fix Mesh
            Dim insertFixMeshMenuItem = New ToolStripMenuItem(m2dStr, My.Resources.Fix_16,
                                                       Sub(ob As Object, ev As EventArgs)
                                                           Dim modStrList = New List(Of String)
                                                           ' The list is captured when the menu opens, so the
                                                           ' handler works on the meshes that were incomplete
                                                           ' then, even if they changed before the click.
                                                           For Each mid As Integer In outOfDateMeshFids
                                                               Dim m = _meshPerim.Geometry.D2FlowArea.Mesh(mid)
                                                               Dim addedC As List(Of PointM) = Nothing
                                                               Dim delC As List(Of Integer) = Nothing

                                                               ' TryAutoFix fills addedC with PointM values and
                                                               ' delC with integers, reported below as cells added
                                                               ' and deleted; both are read for Count right after
                                                               ' the call.
                                                               m.TryAutoFix(addedC, delC)

                                                               If addedC.Count = 0 AndAlso delC.Count = 0 Then
                                                                   Dim modStr As String = "Mesh: " & _meshPerim.Geometry.D2FlowArea.GetFeatureName(mid) & " No fixes could be found."
                                                                   modStrList.Add(modStr)
                                                                   ' A mesh with nothing to add or delete gets a "No
                                                                   ' fixes could be found." report line and never
                                                                   ' reaches the points editor.
                                                                   Continue For
                                                               Else

                                                                   Dim mpEditor As MeshPointEditor = Nothing

                                                                   If Not TryGetMeshPointsEditorPopup(mpEditor) Then
                                                                       ' If no mesh points editor can be obtained, the
                                                                       ' whole handler returns, so remaining meshes are not
                                                                       ' processed and no report is shown.
                                                                       Exit Sub
                                                                   End If

                                                                   Using New WaitCursor(SharedData.RasMapper)
                                                                       ' Deletions and additions go through the points
                                                                       ' editor's undo-aware method while a WaitCursor over
                                                                       ' SharedData.RasMapper is active.
                                                                       mpEditor.ModifyPointsWithUndo(delC, addedC)
                                                                   End Using

                                                               End If

                                                               Dim modeStr As String = "Mesh: " & _meshPerim.Geometry.D2FlowArea.GetFeatureName(mid)
                                                               ' Report line example: 2 points added and 1 deleted
                                                               ' gives "Mesh: <name>|> Cells Added = 2 |>  Cells
                                                               ' Deleted = 1".
                                                               modeStr &= "|> Cells Added = " & addedC.Count.ToString & " |>  Cells Deleted = " & delC.Count.ToString
                                                               modStrList.Add(modeStr)

                                                           Next

                                                           ' The report opens only when at least one mesh
                                                           ' produced a line.
                                                           If modStrList.Count > 0 Then
                                                               Dim sl = New ShowList
                                                               sl.ShowItems("Try to Fix Mesh Report", modStrList, True)
                                                           End If

                                                       End Sub)

            insertAt += 1
            cms.Items.Insert(insertAt, insertFixMeshMenuItem)

            If outOfDateMeshFids.Count < 1 Then
                ' With no incomplete meshes the fix item is still shown but disabled.
                insertFixMeshMenuItem.Enabled = False
            End If

            '' Add separator
            Dim sepMid1 = New ToolStripSeparator
            insertAt += 1
            cms.Items.Insert(insertAt, sepMid1)

        End Sub

        Public Overrides Sub OnFeatureRightClicked(fid As Integer, hitPt As PointM, cms As ContextMenuStrip)
            MyBase.OnFeatureRightClicked(fid, hitPt, cms)

            ' The perimeter items are only added when the geometry is not a result file.
            If _meshPerim.Geometry.IsResultFile = False Then
                Dim mPerimStr As String = _meshPerim.SimpleFeatureTypeName & ":"
                Dim insertAt As Integer = 0

                '' Find a location to insert menu item
                For ind = 0 To cms.Items.Count - 1
                    ' Looks for the first item whose text contains the feature type name followed
                    ' by a colon; if none matches, insertAt stays 0 and the new items start at
                    ' index 1.
                    If cms.Items(ind).Text.Contains(mPerimStr) Then
                        insertAt = ind
                        Exit For
                    End If
                Next

                insertAt += 1

                '' Add properties edit
                Dim insertPropertiesMenuItem = New ToolStripMenuItem("  Edit 2D Area Properties", My.Resources.Edit_table_16,
                    Sub(ob As Object, ev As EventArgs)
                        Using ed = New D2Editor(_meshPerim.Geometry, _meshPerim.GetFeatureName(fid))
                            ed.ShowDialog()
                        End Using
                    End Sub)

                ' No increment precedes this insert because insertAt was already moved one past
                ' the matched item.
                cms.Items.Insert(insertAt, insertPropertiesMenuItem)

                ' The mesh is looked up once here and captured by the fix handler below.
                Dim m = _meshPerim.Geometry.D2FlowArea.Mesh(fid)

                If Not m Is Nothing AndAlso SharedData.DebugMode Then

                    '' Add Regen Mesh Point
                    Dim insertRegenMeshPoints As New ToolStripMenuItem("  Regenerate Mesh Points (Without Breaklines) (Debug)", My.Resources.MeshPoints_16,
                        Sub(ob As Object, ev As EventArgs)

                            _meshPerim.Geometry.RegenerateMeshPointsSuppressEvents(New Integer() {}, New Integer() {}, New Integer() {}, {fid})

                        End Sub)

                    insertAt += 1
                    cms.Items.Insert(insertAt, insertRegenMeshPoints)

                    If _meshPerim.FeatureCount = 0 Then
                        insertRegenMeshPoints.Enabled = False
                    End If

                    '' Add Mesh fix
                    Dim fixMeshMenuItem = New ToolStripMenuItem("  Try to Fix Mesh (Debug)", My.Resources.Fix_16,
                        Sub(ob As Object, ev As EventArgs)

                            Dim addedC As List(Of PointM) = Nothing
                            Dim delC As List(Of Integer) = Nothing

                            m.TryAutoFix(addedC, delC)

                            ' Unlike the layer-level fix, an empty result shows a message box and
                            ' stops rather than adding a report line.
                            If addedC.Count = 0 AndAlso delC.Count = 0 Then
                                MessageBox.Show("No fixes could be found.")
                                Exit Sub
                            End If

                            Dim mpEditor As MeshPointEditor = Nothing

                            If Not TryGetMeshPointsEditorPopup(mpEditor) Then
                                Exit Sub
                            End If

                            Using New WaitCursor(SharedData.RasMapper)
                                mpEditor.ModifyPointsWithUndo(delC, addedC)
                            End Using

                        End Sub)

                    insertAt += 1
                    cms.Items.Insert(insertAt, fixMeshMenuItem)

                    ' The fix item is enabled only while the mesh reports IsComplete as False.
                    fixMeshMenuItem.Enabled = Not m.IsComplete

                End If

                ' Rename appears only when the layer holds exactly one feature; it calls
                ' PromptSetFeatureName for fid.
                If _meshPerim.FeatureCount = 1 Then
                    Dim RenameAreaMenuItem = New ToolStripMenuItem("  Rename 2D Area", My.Resources.Rename_16,
                                       Sub(ob As Object, ev As EventArgs)
                                           '' Force name edit for master area
                                           _meshPerim.PromptSetFeatureName(fid, "")
                                       End Sub)

                    insertAt += 1
                    cms.Items.Insert(insertAt, RenameAreaMenuItem)
                End If

                '' Add separator
                Dim sepMid1 = New ToolStripSeparator
                insertAt += 1
                cms.Items.Insert(insertAt, sepMid1)

            End If

        End Sub

        Public Overrides Function GetCustomActions() As List(Of CustomEditAction)
            Dim rList = MyBase.GetCustomActions

            ' The perimeter's own properties action comes before the shared recompute action from
            ' MeshEditor, both after the base actions.
            rList.Add(GetMeshEditorAction(_meshPerim.Geometry))
            rList.Add(MeshEditor.GetRecomputeEditAction(_meshPerim.Geometry))

            Return rList
        End Function

        Public Function GetMeshEditorAction(g As RASGeometry) As CustomEditAction
            Return New CustomEditAction(My.Resources.Edit_table_16,
                                        "Edit Mesh Properties",
                                        Sub()
                                            ' FirstOrDefault yields 0 when nothing is selected, so
                                            ' the dialog then suggests the name of feature 0.
                                            Dim meshFIDselection = _meshPerim.SelectedFeatures.FIDs.FirstOrDefault()
                                            Dim suggestedName = _meshPerim.GetFeatureName(meshFIDselection)
                                            Dim ed = New D2Editor(g, suggestedName)
                                            ed.ShowDialog()
                                        End Sub)
        End Function

    End Class
End Namespace
