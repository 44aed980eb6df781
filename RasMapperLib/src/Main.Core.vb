Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Data
Imports System.Drawing
Imports System.Windows.Forms
Imports System.IO
Imports System.Xml
Imports System.Diagnostics

Partial Public Class RASMapper

    Inherits Form

    ''' <summary>
    ''' Returns the first result map in the selected node when the node is a RASResults parent or RASResultsMap
    ''' that can provide velocity (has velocity results). Returns Nothing if a layer can not provide velocity.
    ''' </summary>
    ''' <returns></returns>
    Private Function TryGetVelocityLayer() As RASResultsMap
        'We're going to look for the velocity layer associated with currently selected node.  It must be ticked and only if the node resolves to a 2D area,
        ' unsteady terrain, or unsteady wse map with velocities will we use the velocity layer.

        Dim m As TreeNode = Me.tvw.SelectedNode
        ' Returns Nothing if no node is selected, or if it or any ancestor is unticked.
        If m Is Nothing Then Return Nothing
        If Not m.CheckedAllTheWayUp() Then Return Nothing

        If TypeOf m Is RASResults Then
            'We have a results parent node, pick the first animatable map that can provide velocity
            Dim maps As List(Of RASResultsMap) = DirectCast(m, RASResults).AnimatableMaps(False)
            Dim velMaps As List(Of RASResultsMap) = maps.Where(Function(x) x.CanProvideVelocity).ToList
            If velMaps Is Nothing OrElse velMaps.Count = 0 Then Return Nothing
            Return velMaps.First
        ElseIf TypeOf m Is RASResultsMap Then
            Dim vm As RASResultsMap = DirectCast(m, RASResultsMap)
            If vm.CanProvideVelocity Then 'this not dynamic min/max, that is checked separately below in RefreshAnimationAndOverlays
                Return vm
            Else
                Return Nothing
            End If
        Else
            'There will only ever be one velocity layer associated with the currently selected node
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Index 0 is assigned only when the results have at least one profile name, so it always
    ''' refers to an existing profile.
    ''' </summary>
    Private Sub ResetAnyNodesOnNullProfiles()
        'Some profiles are simply noop
        For Each rr As RASResults In Me.ResultsGroup.Nodes
            If rr.ProfileNames IsNot Nothing Then
                If rr.ProfileNames.Count > 0 Then
                    For Each rrm As RASResultsMap In rr.AnimatableMaps(True)
                        If rrm.IsNullProfile Then
                            rrm.ProfileIndex = 0
                            rrm.DrawNode()
                        End If
                    Next
                End If
            End If
        Next
    End Sub

    Private Sub ResetFeatureNamesList()
        'clear it out
        If Not tbFeatureNames.Visible Then Return
        Dim sw As Stopwatch = Stopwatch.StartNew
        Me.lbFeatureNames.Items.Clear()
        Dim featLyr As FeatureLayer = TryCast(Me.tvw.SelectedNode, FeatureLayer)
        If featLyr IsNot Nothing Then
            For i As Integer = 0 To featLyr.FeatureCount - 1
                Me.lbFeatureNames.Items.Add(featLyr.GetFeatureDisplayLabel(i))
            Next
            sw.Stop()
        End If
    End Sub

    ''' <summary>
    ''' Clears cached result bitmaps whenever a layer is unchecked
    ''' </summary>
    Private Sub ClearCacheForUncheckedMaps()
        'check un-checked maps and remove their bitmaps from cache:
        For Each rr As RASResults In Me.ResultsGroup.Nodes
            For Each rrm As RASResultsMap In rr.FindAllMaps()
                ' CheckedAllTheWayUp means a ticked map under an unticked parent is cleared too.
                If Not rrm.CheckedAllTheWayUp() Then
                    SharedData.ClearMapCache(rrm)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Clears/Removes MPS for Mesh-Point-Scalar data associated with unchecked results layers
    ''' </summary>
    Private Sub ClearMPSForUncheckedResults()
        For Each rr As RASResults In Me.ResultsGroup.Nodes
            ' Results without a geometry are skipped.
            If Not rr.CheckedAllTheWayUp Then
                Dim geom As RASGeometry = rr.Geometry
                If geom IsNot Nothing Then
                    geom.ClearMapPixels()
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Clears out the bitmap cache for any unchecked terrains
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ClearCacheForUncheckedTerrains()
        'check un-checked terrains and remove their bitmaps from cache:
        For Each trn As TerrainLayer In TerrainsGroup.Nodes
            If trn IsNot Nothing AndAlso Not trn.CheckedAllTheWayUp Then
                trn.ClearTileCache()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Enables or Disables the controls that operate the aniamtion of maps
    ''' </summary>
    ''' <returns>True if any animation re-draws need to occur (that's the layer tick check)</returns>
    Public Function RefreshAnimationAndOverlays() As Boolean
        'We get caled when some layers are drawn and on treeview node selections
        ' and also when maps are drawn - via the re-load of _animatingMaps
        Dim tvn As TreeNode = Me.tvw.SelectedNode
        Dim labelText As String = ""
        Dim newState As Boolean = False
        ' TryLoadAnimatableMaps reloads _animatingMaps, so it must run before the FirstOrDefault
        ' below.
        Dim doRefreshAnimationState As Boolean = Me.TryLoadAnimatableMaps()
        Dim unsteadyResults As Boolean = False
        Dim firstAnimatingMap As RASResultsMap = _animatingMaps.FirstOrDefault
        ' Only the first animating map decides whether max/min buttons are enabled.
        unsteadyResults = (firstAnimatingMap IsNot Nothing AndAlso firstAnimatingMap.MapType.SupportsDynamicMinMaxProfile AndAlso firstAnimatingMap.Results.UnsteadyHydraulics)
        Dim velMap As RASResultsMap = Me.TryGetVelocityLayer
        Dim enableVelControls As Boolean = velMap IsNot Nothing
        Dim velMapIsDynMinMax As Boolean = (velMap IsNot Nothing AndAlso (velMap.IsMaxProfile OrElse velMap.IsMinProfile))
        Dim doRefreshAnimationAndDrawOnScreen As Boolean = False
        ' Max or min profile maps never drive the velocity layer. Selecting one unticks both
        ' arrows and particles.
        If enableVelControls AndAlso Not velMapIsDynMinMax Then
            Dim origVeloMap As RASResultsMap = _vel.ActiveLayer
            _vel.SetVelocityLayer(velMap)
            ' A redraw is requested only when the velocity source actually changed while arrows or
            ' particles are showing.
            If Not _vel.ActiveLayer.Equals(origVeloMap) AndAlso (Me.ckbParticleTracer.Checked OrElse Me.ckbStaticArrow.Checked) Then
                doRefreshAnimationAndDrawOnScreen = True
            End If

        Else
            ' Also reached when no velocity layer exists, so arrows and particles can never stay
            ' on without a source.
            Me.ckbStaticArrow.Checked = False
            Me.ckbParticleTracer.Checked = False
        End If

        If TypeOf tvn Is Layer Then
            newState = True

            If TypeOf tvn Is RASResultsMap Then
                labelText = "Selected Layer: " & DirectCast(tvn, RASResultsMap).MapType.Description
            Else
                labelText = "Selected Layer: " & tvn.Text
            End If

            If DirectCast(tvn, Layer).RefreshOnNodeSelection Then doRefreshAnimationAndDrawOnScreen = True
        ElseIf TypeOf tvn Is ResultsGroup Then
            newState = False
        End If

        'Now use the set the new animation state
        If Me.lblSelectedNode.Text <> labelText Then Me.lblSelectedNode.Text = labelText
        If cmdSelect.Enabled <> newState Then cmdSelect.Enabled = newState
        If pnlVelocity.Enabled <> enableVelControls Then pnlVelocity.Enabled = enableVelControls

        'If no raster maps support dynamic min max profiles, disable the min max buttons
        If doRefreshAnimationState = False AndAlso unsteadyResults = False Then
            ' The panel stays enabled if either source applies. Max/min buttons follow
            ' unsteadyResults, while the slider, delay and play buttons follow the animatable-map
            ' state.
            pnlAnimate.Enabled = False
        Else
            pnlAnimate.Enabled = True
            If btnMax.Enabled <> unsteadyResults Then btnMax.Enabled = unsteadyResults
            If btnMin.Enabled <> unsteadyResults Then btnMin.Enabled = unsteadyResults
            'These are the actual controls that need to be adjusted
            If hsbAnimation.Enabled <> doRefreshAnimationState Then hsbAnimation.Enabled = doRefreshAnimationState
            If btnTimerDelay.Enabled <> doRefreshAnimationState Then btnTimerDelay.Enabled = doRefreshAnimationState
            If btnPlay.Enabled <> doRefreshAnimationState Then btnPlay.Enabled = doRefreshAnimationState
        End If


        ' When True is returned the caller replots, so the overlay is rebuilt here only when no
        ' replot is coming. tvw_AfterSelect honours the return; tvw_AfterCheck replots regardless.
        If Not doRefreshAnimationAndDrawOnScreen Then
            Dim curFrame As Frame = Nothing
            If IsOnscreenFrameValid(curFrame) Then
                ComputeOverlayBitmap(curFrame)
            End If
            Me.pic.Invalidate()
        End If

        Return doRefreshAnimationAndDrawOnScreen
    End Function

    Private Sub CheckAllNodesAbove(ByVal node As TreeNode)

        'When turning a layer on, all parent groups must be turned on also
        Dim parentNode As TreeNode = node.Parent
        Do Until parentNode Is Nothing
            If Not parentNode.Checked Then
                ' Setting Checked below raises AfterCheck synchronously. The flag makes that
                ' nested call return at once instead of rerunning the whole refresh and plot for
                ' each parent.
                _ignoreNextTvwCheck = True
                parentNode.Checked = True
            End If

            parentNode = parentNode.Parent
        Loop

        node.DrawParentNodes()

    End Sub

    Private Sub tvw_AfterCheck(ByVal sender As Object, ByVal e As TreeViewEventArgs) Handles tvw.AfterCheck
        ' The flag is consumed by exactly one event.
        If _ignoreNextTvwCheck Then
            _ignoreNextTvwCheck = False
            Return
        End If

        ' Programmatic check changes are ignored here; only user clicks and key presses trigger
        ' refresh.
        If e.Action = TreeViewAction.ByKeyboard OrElse e.Action = TreeViewAction.ByMouse Then
            ' An uncheck under an already unchecked parent changes nothing on screen, so it is
            ' ignored. Parents are ticked first, so the CheckedAllTheWayUp tests in the cache
            ' clears and redraw below see the final state.
            If e.Node.AllParentsChecked OrElse e.Node.Checked Then
                'when plotting layers, this event is fired a second time as the list is re-ordered based on the draw order
                'when that happens the e.Node is in its original, non-check state

                If e.Node.Checked Then Me.CheckAllNodesAbove(e.Node)

                If TypeOf e.Node Is Layer Then
                    CType(e.Node, Layer).NotifyLayerCheckChanged()
                End If

                'Clear any cache for unchecked maps or terrains
                Me.ResetAnyNodesOnNullProfiles()
                ' Cached bitmaps, mesh pixels and terrain tiles are released for everything not
                ' visible all the way up the tree.
                Me.ClearCacheForUncheckedMaps()
                Me.ClearMPSForUncheckedResults()
                Me.ClearCacheForUncheckedTerrains()

                'When the layer is checked or unchecked
                Me.RefreshAnimationAndOverlays()
                Me.PlotLayers()
                e.Node.DrawChildrenNodes()
            End If
        End If

    End Sub

    Private Sub tvw_AfterSelect(ByVal sender As Object, ByVal e As TreeViewEventArgs) Handles tvw.AfterSelect

        Me.ResetAnyNodesOnNullProfiles()
        Me.ResetFeatureNamesList()

        RefreshActiveEditor()

        If Me.RefreshAnimationAndOverlays() Then
            Me.PlotLayers()
        End If

    End Sub

    Private Sub tvw_AfterLabelEdit(ByVal sender As Object, ByVal e As NodeLabelEditEventArgs) Handles tvw.AfterLabelEdit

        ' e.Label is Nothing when the edit is cancelled. VB compares Nothing as equal to "", so a
        ' cancelled or blanked edit leaves the node unchanged. Name is kept equal to Text, so
        ' lookups by key follow the new label.
        If e.Label <> "" AndAlso e.Node.Text <> e.Label Then
            If TypeOf e.Node Is Layer Then
                e.Node.Text = e.Label
                e.Node.Name = e.Label
            End If
        End If

    End Sub

    Private Sub tvw_BeforeLabelEdit(ByVal sender As Object, ByVal e As NodeLabelEditEventArgs) Handles tvw.BeforeLabelEdit

        ' Top-level group nodes can never be renamed.
        If e.Node.Level = 0 Then
            e.CancelEdit = True
        Else
            Dim lyr As Layer = TryCast(e.Node, Layer)
            e.CancelEdit = Not lyr.AllowNameToChange
        End If

    End Sub

    Private Sub tvw_DoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tvw.DoubleClick

        Dim tvn As TreeNode = Me.tvw.SelectedNode

        If TypeOf tvn Is Layer Then
            Dim selLayer As Layer = DirectCast(tvn, Layer)
            Dim symRect As Rectangle = selLayer.GetNodeSymbologyRectangle()
            ' For a non-feature layer the null-conditional gives Nothing, and OrElse treats
            ' Nothing as False. So those layers open the feature tab when double-clicked left of
            ' the symbology rectangle. A feature layer with zero features always opens symbology.
            If e.X > symRect.Left OrElse ((TryCast(selLayer, FeatureLayer))?.FeatureCount = 0) Then
                selLayer.ShowPropertiesWindow(LayerProperties.LayerPropertyTab.SymbologyTab)
            Else
                selLayer.ShowPropertiesWindow(LayerProperties.LayerPropertyTab.FeatureTab)
            End If
        End If

    End Sub

    Private Sub tvw_DrawNode(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawTreeNodeEventArgs) Handles tvw.DrawNode

        ' While DisablePlotLayers is set, no node is drawn at all.
        If Not DisablePlotLayers Then
            If TypeOf e.Node Is BaseGroup Then
                CType(e.Node, BaseGroup).DrawNode(e.Graphics)
            ElseIf TypeOf e.Node Is Layer Then
                CType(e.Node, Layer).DrawNode(e.Graphics)
            Else
                e.DrawDefault = True
            End If
        End If

    End Sub

    Private Sub tvw_GiveFeedback(ByVal sender As Object, ByVal e As System.Windows.Forms.GiveFeedbackEventArgs) Handles tvw.GiveFeedback

        If e.Effect = DragDropEffects.Move Then
            e.UseDefaultCursors = False
            ' The custom cursor is the one MakeCursor builds from the node text in DragEnter.
            Me.tvw.Cursor = _dragCursor
        Else
            e.UseDefaultCursors = True
        End If

    End Sub

    Private Sub tvw_ItemDrag(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemDragEventArgs) Handles tvw.ItemDrag

        Me.tvw.DoDragDrop(e.Item, DragDropEffects.Move)

    End Sub

    Private Sub tvw_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles tvw.KeyDown

        'Delete the layer node
        If e.KeyCode = Keys.Delete AndAlso Me.tvw.SelectedNode IsNot Nothing AndAlso Me.tvw.SelectedNode.Level > 0 Then
            Dim selLayer As Layer = TryCast(Me.tvw.SelectedNode, Layer)
            If selLayer IsNot Nothing AndAlso selLayer.AllowRemove Then
                selLayer.RemoveLayer()
            End If
        End If

    End Sub

    Private Sub tvw_MouseDown(sender As Object, e As MouseEventArgs) Handles tvw.MouseDown

        'determine the node you mouse down on
        Dim tn As TreeNode = Me.tvw.GetNodeAt(e.X, e.Y)
        If tn IsNot Nothing Then
            ' Selection changes only when the click lands within the node's label bounds
            ' horizontally. Clicks on the checkbox or expand glyph to the left leave the selection
            ' alone.
            If e.X > tn.Bounds.Left Then
                If e.X < tn.Bounds.Right Then
                    Me.tvw.SelectedNode = tn
                End If
            End If
        End If

    End Sub

    Private Sub tvw_DragEnter(ByVal sender As Object, ByVal e As DragEventArgs) Handles tvw.DragEnter

        'Handle new layers being dragged and dropped from RAS Mapper Application
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            ' File drops copy in new layers, while dragging a tree node reorders it.
            e.Effect = DragDropEffects.Copy
        ElseIf e.Data.GetDataPresent("System.Windows.Forms.TreeNode", False) Then
            e.Effect = DragDropEffects.Move
            Dim dragged As TreeNode = CType(e.Data.GetData("System.Windows.Forms.TreeNode"), TreeNode)
            Dim str As String = dragged.Text
            Dim nodeFont As System.Drawing.Font = tvw.Font
            MakeCursor(str, nodeFont, dragged.TreeView.ClientRectangle.Width)
        Else
            e.Effect = DragDropEffects.None
        End If

    End Sub

    Private Sub tvw_DragOver(ByVal sender As Object, ByVal e As DragEventArgs) Handles tvw.DragOver

        'Handle new layers being dragged and dropped from RAS Mapper Application
        If e.Data.GetDataPresent("System.Windows.Forms.TreeNode") Then
            'determine if you are over another node
            Dim dragged As TreeNode = CType(e.Data.GetData("System.Windows.Forms.TreeNode"), TreeNode)
            Dim target As System.Drawing.Point = Me.tvw.PointToClient(New System.Drawing.Point(e.X, e.Y))
            Dim over As TreeNode = Me.tvw.GetNodeAt(target)

            If over IsNot Nothing Then
                If over Is dragged Then
                    ' Hovering back over the dragged node clears any drawn marker and the pending
                    ' side.
                    If _insertHere <> "" Then
                        Me.ReplotLegend()
                    End If
                    _insertHere = ""
                Else
                    'Determine where user dragged and dropped the layer into tree view legend
                    If _insertHere = "" Then
                        ' No marker is drawn until the pointer first enters a node adjacent to the
                        ' dragged one. The node just above sets "Bottom" and the node just below
                        ' sets "Top".
                        If over.Index = dragged.Index - 1 Then
                            _insertHere = "Bottom"
                        End If
                        If over.Index = dragged.Index + 1 Then
                            _insertHere = "Top"
                        End If
                    Else
                        Dim xOffset As Single = 25
                        Dim halfHeight As Single = over.Bounds.Height / 2
                        Dim xLoc As Single = over.Bounds.Left - xOffset
                        Dim yLoc As Single = over.Bounds.Bottom
                        Dim dropHere As String = ""
                        ' Upper half of the node means drop above it; e.g. with a height of 16,
                        ' the top 8 pixels give "Top".
                        If target.Y - over.Bounds.Top < halfHeight Then
                            yLoc = over.Bounds.Top
                            dropHere = "Top"
                        Else
                            dropHere = "Bottom"
                        End If

                        ' The legend is replotted only when the drop side changes, which erases
                        ' the previous marker.
                        If _insertHere <> dropHere Then
                            _insertHere = dropHere

                            'Clear out any previous drawing and draw drop point mark on the legend
                            Me.ReplotLegend()

                            ' This draws straight onto the tree window, so any later repaint of
                            ' the legend removes the marker.
                            Dim g As Graphics = Graphics.FromHwnd(Me.tvw.Handle)
                            Dim p1 As New Pen(Color.Black, 3)
                            Dim p2 As New Pen(Color.Black, 2)
                            Dim pt1 As New System.Drawing.Point(CInt(xLoc), CInt(yLoc))
                            Dim pt2 As New System.Drawing.Point(CInt(xLoc - 2), CInt(yLoc + 2))
                            Dim pt3 As New System.Drawing.Point(CInt(xLoc - 2), CInt(yLoc - 2))
                            Dim pt4 As New System.Drawing.Point(CInt(xLoc), CInt(yLoc))
                            Dim pt5 As New System.Drawing.Point(CInt(xLoc + xOffset * 2), CInt(yLoc))
                            g.DrawLines(p2, New System.Drawing.Point() {pt1, pt2, pt3, pt4})
                            g.DrawLines(p1, New System.Drawing.Point() {pt4, pt5})
                            g.Dispose()
                        End If
                    End If
                End If
            End If
        End If

    End Sub

    Private Sub tvw_SizeChanged(ByVal sender As Object, ByVal e As EventArgs) Handles tvw.SizeChanged

        Me.tvw.Refresh()

    End Sub


    Private Sub SetButtonToolProperties(ByVal targetControl As Control, ByVal toolTipText As String)

        Dim ctrl As Control = targetControl

        If TypeOf targetControl Is Button Then AddHandler ctrl.MouseEnter, AddressOf Button_MouseEnter_Popup

        If TypeOf targetControl Is Button Then AddHandler ctrl.MouseLeave, AddressOf Button_MouseLeave_Flat

        ctrl = Nothing

        Me.toolTip.SetToolTip(targetControl, toolTipText)

    End Sub

    Private Sub Button_MouseEnter_Popup(ByVal sender As Object, ByVal e As EventArgs)
        CType(sender, Button).FlatStyle = FlatStyle.Popup
    End Sub

    Private Sub Button_MouseLeave_Flat(ByVal sender As Object, ByVal e As EventArgs)
        CType(sender, Button).FlatStyle = FlatStyle.Flat
    End Sub

    Private Sub Toolbar_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)

        ' The tool start point is reset on every change, including the uncheck.
        Me._toolStart = _undefinedPoint

        'For some reason, a radio button is unchecked before the click event is received
        ' that's why we have to capture raising the checked event.  Otherwise, unchecking the button
        ' causes an infinite loop on the unchecking event.

        Dim rb As RadioButton = CType(sender, RadioButton)
        ' CheckedChanged fires for both the button being unchecked and the one being checked. Only
        ' the checked one does work, so mode is set once per switch.
        If rb.Checked Then
            ActionModeClear()
            ' The second-level bitmap is recomputed only when measure points actually existed.
            If _measurePoints.Count <> 0 Then
                _measurePoints.Clear()
                Me.Compute2ndLevelBitmap(OnscreenFrame)
                Me.pic.Invalidate()
            End If

            If sender Is Me.cmdSelect Then
                _toolMode = ToolMode.Selection
            ElseIf sender Is Me.cmdPan Then
                _toolMode = ToolMode.Pan
            ElseIf sender Is Me.cmdZoomIn Then
                _toolMode = ToolMode.Zoom
            ElseIf sender Is Me.cmdMeasure Then
                _toolMode = ToolMode.Measure
            Else
                ' Any radio button wired here must be one of the four tools.
                Throw New NotImplementedException()

            End If

            'Adjusts the edit toolstrip depending on the current toolbar mode
            If _toolMode = ToolMode.Selection Then
                ' Editing is available only in selection mode.
                Me._editToolbar.toolStripEdit.Enabled = True
            Else
                Me._editToolbar.toolStripEdit.Enabled = False
            End If
            UpdateActiveCursor()

            ' Leaving measure mode always clears _measureCheat.
            If _toolMode <> ToolMode.Measure Then
                _measureCheat = False
            End If
        End If
    End Sub

    Public Sub SetToSelectModeForEditorStart()

        ' Setting Checked to its current value raises no CheckedChanged. ActionModeClear is
        ' therefore called directly so it runs even when select mode is already on.
        Me.cmdSelect.Checked = True
        Me.ActionModeClear()
        Me.PlotLayers()

    End Sub

    Private Sub cmdZoomFull_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdZoomFull.Click
        ' Clearing the desired extent is how full zoom is requested.
        ExtentDesired = Nothing
        Me.PlotLayers()
    End Sub

    Private Sub cmdZoomHalve_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdZoomHalve.Click
        ' Based on the extent actually drawn, not the desired one.
        ExtentDesired = ExtentUsed.Ratio(0.5)
        Me.PlotLayers()
    End Sub

    Private Sub cmdZoomDouble_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdZoomDouble.Click
        ExtentDesired = ExtentUsed.Ratio(2)
        Me.PlotLayers()
    End Sub

    Private Sub cmdZoomPrevious_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdZoomPrevious.Click
        TryZoomPrevious()
    End Sub

    Private Sub TryZoomPrevious()
        'We've got 2 stacks.  We'll move the current zoom factor to the next
        'stack.  Then we'll take the prior factor and we'll draw it...then
        're-size and position it.

        'Check to make sure there's at least one prior zoom available

        If _zoomPreviousStack.Count <> 0 Then
            ' The current extent becomes the first "next" entry.
            _zoomNextStack.Push(ExtentDesired)

            'Need to save the previous zoom factor to next stack
            'Before calculating new one.
            Me.cmdZoomNext.Enabled = True

            'Pop off the next zoom factor and do the drawing
            ExtentDesired = _zoomPreviousStack.Pop
            ' Order matters here: the first Pop supplies the extent to draw, and PlotLayers runs
            ' before the second Pop. Moving that Pop ahead of PlotLayers changes which entry is
            ' discarded.
            PlotLayers()

            'Just do another pop to get the previous to be available
            _zoomPreviousStack.Pop()

            'If there isn't a previous to be had, turn off the arrow
            If _zoomPreviousStack.Count = 0 Then
                Me.cmdZoomPrevious.Enabled = False
            End If
        End If
    End Sub


    Private Sub cmdZoomNext_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdZoomNext.Click
        TryZoomNext()
    End Sub

    Private Sub TryZoomNext()

        'We've got 2 stacks.  Pull from the 'next' one if it exists
        If _zoomNextStack.Count <> 0 Then

            'set the current zoom map extent
            ExtentDesired = _zoomNextStack.Pop

            'Need to watch and make sure @cmdNext can't be clicked if no more
            'next exists!
            If _zoomNextStack.Count = 0 Then
                ' Next is disabled before plotting once its stack is empty.
                cmdZoomNext.Enabled = False
            End If
            PlotLayers()
        End If
    End Sub

    Private Sub OnDrawItem(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawItemEventArgs) Handles tbOptions.DrawItem

        Dim g As Graphics = e.Graphics

        Dim tFont As Font = Me.tbOptions.Font
        Dim boldFont As New Font(tFont, FontStyle.Bold)
        Dim bgBrush As New SolidBrush(DefaultBackColor)
        For i As Integer = 0 To Me.tbOptions.TabCount - 1
            Dim r As Rectangle = Me.tbOptions.GetTabRect(i)

            g.FillRectangle(bgBrush, r.Left + 1, r.Top, r.Width - 3, r.Height - 3)
            Dim s As String = Me.tbOptions.TabPages(i).Text

            ' The selected tab label is drawn bold.
            If i = Me.tbOptions.SelectedIndex Then
                Dim sf As SizeF = g.MeasureString(s, boldFont)
                ' Centres the text; e.g. a tab 80 wide with text 40 wide starts 20 from the left
                ' edge.
                Dim xOff As Integer = CInt(r.Left + (r.Width - sf.Width) * 0.5)
                g.DrawString(s, boldFont, Brushes.Black, xOff, r.Top + 2)
            Else
                Dim sf As SizeF = g.MeasureString(s, tFont)
                Dim xOff As Integer = CInt(r.Left + (r.Width - sf.Width) * 0.5)
                g.DrawString(s, tFont, Brushes.Black, xOff, r.Top + 2)
            End If
        Next

    End Sub

    Private Sub btnRenderMode_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnRenderMode.Click
        Dim frmMapperOptions As MapperOptions = New MapperOptions(Me, MapperOptions.OptionCategory.RenderMode)
        frmMapperOptions.Show()
    End Sub

    Sub LoadRASMapFile()
        ' Loads only when the file exists and its document is already parsed.
        If File.Exists(SharedData.RasMapFilename) AndAlso SharedData.RasMapDoc IsNot Nothing Then
            LoadRASMapFile(SharedData.RasMapDoc, SharedData.RasMapFilename)
        End If
    End Sub

    Public ReadOnly Property RasmapFilenameLoaded As String
        Get
            Return _rasmapFilenameLoaded
        End Get
    End Property

    Sub LoadRASMapFile(ByVal doc As XmlDocument, ByVal rasmapFilename As String)
        If doc IsNot Nothing Then
            _rasmapFilenameLoaded = rasmapFilename
            ' The loaded filename is recorded and the plot is reset even when the document has no
            ' RASMapper root.
            ResetPlot()

            Dim documentRoot As XmlNode = doc.SelectSingleNode("RASMapper")
            If documentRoot IsNot Nothing Then
                Try
                    'projection
                    Dim prj As XmlNode = documentRoot.SelectSingleNode("RASProjectionFilename")
                    If prj IsNot Nothing Then
                        ' Relative paths resolve against SharedData.RasMapFilename, not the
                        ' rasmapFilename argument.
                        SharedData.SRSFilename = Utilities.Path.MakeAbsolute(Utilities.XML.StringAttribute(prj, "Filename", ""), SharedData.RasMapFilename)
                    End If

                    'Grab versioning info and set as required
                    Dim major As Integer = 0
                    Dim minor As Integer = 0
                    Dim verString As String = Utilities.XML.GetTextElementText(documentRoot, "Version")
                    If verString <> "" Then
                        Dim verStrings As String() = verString.Split(New Char() {"."c})
                        ' Only a three-part "a.b.c" string is parsed, matching the "2.0.0" written
                        ' by GetRasMapFileDoc. A non-numeric part throws, and the Catch below then
                        ' skips all remaining loading.
                        If verStrings.Count = 3 Then
                            major = CInt(verStrings(0))
                            minor = CInt(verStrings(1))
                            Dim build As Integer = CInt(verStrings(2)) 'No action needed for build number changes
                        End If
                    End If

                    XMLLoad(documentRoot)

                    Dim sedFavs As XmlNode = documentRoot.SelectSingleNode("SedimentPlotFavorites")
                    ' A file without this element leaves the favorites unchanged.
                    If sedFavs IsNot Nothing Then
                        Dim sedFav As XmlNodeList = sedFavs.SelectNodes("SedimentPlotFavorite")
                        For Each fav As XmlNode In sedFav
                            Dim favSett As FavoriteSedSettings = New FavoriteSedSettings(fav)
                            ' Favorites are appended to SedimentPlot.Favorites without clearing it
                            ' first.
                            SedimentPlot.Favorites.Add(favSett)
                        Next
                    End If
                Catch ex As Exception
                    ' Any failure leaves whatever was loaded before it in place and only reports a
                    ' status message.
                    StatusMessageAdd("Error reading RASMap file: " & SharedData.RasMapFilename)
                End Try
            End If
        End If
    End Sub

    Sub SaveRASMapFile()
        Dim doc As XmlDocument = Me.GetRasMapFileDoc

        'Prior to sending info to file, write out the settings for the 
        ' current project prior to wiping out the current values.
        Dim oldFile As String = SharedData.BackupRasMapFilename

        'Delete the oldieGoldie file if there is one
        If File.Exists(SharedData.RasMapFilename) Then

            'if backup already exists, overwrite it.  Otherwise
            ' simply rename in place.
            If Not File.Exists(oldFile) Then
                ' The document was already built above, so moving the live file away cannot lose
                ' what is being saved.
                File.Move(SharedData.RasMapFilename, oldFile)
            Else
                Dim finf As FileInfo = New FileInfo(SharedData.RasMapFilename)
                Dim finfOld As FileInfo = New FileInfo(oldFile)

                ' File.Move throws when the destination exists, so the old backup is deleted
                ' first. If doc.Save then fails, the previous contents survive only in the backup
                ' file.
                File.Delete(oldFile)
                File.Move(SharedData.RasMapFilename, oldFile)
            End If
        End If
        doc.Save(SharedData.RasMapFilename)

    End Sub

    Function GetRasMapFileDoc() As XmlDocument
        'Do the settings...then encode the WVAs
        Dim doc As New XmlDocument()
        Dim mapNode As XmlNode = doc.CreateElement("RASMapper")
        doc.AppendChild(mapNode)

        'Add a version identifier in case we want to handle later versioning differences
        Dim versionText As String = "2.0.0"
        ' This three-part string is what LoadRASMapFile expects to parse.
        Utilities.XML.AddTextElement(doc, mapNode, "Version", versionText)

        'If a projection file is defined, save the path and file information to the project
        ' file in a path that is relative to the project file
        If SharedData.SRSFilename <> "" Then
            Dim prjElem As XmlElement = doc.CreateElement("RASProjectionFilename")
            ' Stored relative to the project file; LoadRASMapFile turns it back into an absolute
            ' path.
            Dim prjRelPath As String = Utilities.Path.MakeRelative(SharedData.SRSFilename, SharedData.RasMapFilename)
            prjElem.SetAttribute("Filename", prjRelPath)
            mapNode.AppendChild(prjElem)
        End If

        'Save data to the XML doc
        XMLSave(doc, mapNode)

        If SedimentPlot.Favorites.Count > 0 Then
            Dim favorites As XmlElement = doc.CreateElement("SedimentPlotFavorites")
            mapNode.AppendChild(favorites)
            For Each fav As FavoriteSedSettings In SedimentPlot.Favorites
                fav.XMLSave(doc, favorites)
            Next
        End If
        Return doc
    End Function

    Private Sub XMLSave(ByVal doc As XmlDocument, ByVal node As XmlNode)

        SharedData.SaveGlobalSettings()

        'Save data to the XML doc - but don't write it out
        'Only save the group if there is data to be saved
        SaveGroup(_featuresGroup, doc, node)
        SaveGroup(_geometriesGroup, doc, node)
        SaveGroup(_resultsGroup, doc, node)
        SaveGroup(_mapLayersGroup, doc, node)
        SaveGroup(_terrainsGroup, doc, node)

        'Save Zoom Level from Old File
        If _extentDesired IsNot Nothing Then
            ' Nothing is written when no desired extent is set, i.e. at full zoom.
            Dim curView As XmlNode = doc.CreateElement("CurrentView")
            node.AppendChild(curView)
            _extentDesired.XMLSave(doc, curView)
        End If

        ' Each named view is written as its name plus MinX, MaxX, MinY and MaxY attributes.
        If _views.Count > 0 Then
            Dim namedViews As XmlNode = doc.CreateElement("NamedViews")
            node.AppendChild(namedViews)
            For Each kvp As KeyValuePair(Of String, Extent) In _views
                Dim nvs As XmlElement = doc.CreateElement("NamedView")
                namedViews.AppendChild(nvs)
                nvs.SetAttribute("Name", kvp.Key)
                nvs.SetAttribute("MinX", kvp.Value.MinX)
                nvs.SetAttribute("MaxX", kvp.Value.MaxX)
                nvs.SetAttribute("MinY", kvp.Value.MinY)
                nvs.SetAttribute("MaxY", kvp.Value.MaxY)
            Next
        End If

        If _profileLines.FeatureCount > 0 Then
            Dim pms As New PointMs
            Dim pmf As XmlNode = doc.CreateElement("ProfileLines")
            node.AppendChild(pmf)
            For fi As Integer = 0 To _profileLines.FeatureCount - 1
                Dim nm As String = _profileLines.GetFeatureName(fi)
                Dim pll As Polyline = _profileLines.GetPolyline(fi)
                Dim pmE As XmlElement = doc.CreateElement("ProfileLine")
                pmf.AppendChild(pmE)
                pmE.SetAttribute("Name", nm)
                ' The point buffer is reused, so it is cleared for every line.
                pms.Clear()
                pll.CopyTo(pms, 0)
                Utilities.XML.AddTextElement(doc, pmE, "posList", pms.ToSSString)
            Next
        End If


        'Saving the contents of the velocity layers - velocity, width, lifetime, timestep, method, color?

        Dim velSettings As XmlNode = doc.CreateElement("VelocitySettings")
        node.AppendChild(velSettings)

        Utilities.XML.AddTextElement(doc, velSettings, "Density", _vel.GetParticleDensity().ToString)
        Utilities.XML.AddTextElement(doc, velSettings, "Lifetime", _vel.GetParticleLifetime().ToString)
        Utilities.XML.AddTextElement(doc, velSettings, "Radius", _vel.GetParticleWidth().ToString)
        Utilities.XML.AddTextElement(doc, velSettings, "Method", _vel.GetParticleMethodology().ToString)
        Utilities.XML.AddTextElement(doc, velSettings, "Timestep", _vel.GetParticleTimestep().ToString)

        'Save color for static vel arrows
        Dim arrowclr As Color = DirectCast(_vel.GetArrowBrush, System.Drawing.SolidBrush).Color
        ' The arrow colour is saved only when it matches a named colour; otherwise the element is
        ' omitted.
        Dim index As Integer = Utility.Drawing.NameColors.IndexOf(Function(x) x.Color.Equals(arrowclr))
        If index <> -1 Then
            Utilities.XML.AddTextElement(doc, velSettings, "StaticColor", Utility.Drawing.NameColors(index).Name)
        End If

        'Saving the animation settings
        Dim animationSettings As XmlNode = doc.CreateElement("AnimationSettings")
        node.AppendChild(animationSettings)
        Utilities.XML.AddTextElement(doc, animationSettings, "DelayTimer", AnimationDelayMS.ToString)

        'Saving the units and rendering mode saved in the rasmap file
        Utilities.XML.AddTextElement(doc, node, "Units", SharedData.UnitsSystem)

        Dim renderModeString As String = ""
        ' Horizontal takes precedence over sloping; anything else is saved as hybrid.
        If SharedData.IsHorizontalRenderingMode Then
            renderModeString = "horizontal"
        ElseIf SharedData.IsSlopingRenderingMode Then
            renderModeString = "sloping"
        Else
            renderModeString = "hybrid"
        End If
        Utilities.XML.AddTextElement(doc, node, "RenderMode", renderModeString)

        'Record if the Newest Warp Method is being used
        Utilities.XML.AddTextElement(doc, node, "MarksWarpMethod", SharedData.UseMarksNewWarpMethod.ToString)

        'Record the current settings parameters
        SharedData.SaveCurrentSettingsToXML(doc, node)

    End Sub

End Class
