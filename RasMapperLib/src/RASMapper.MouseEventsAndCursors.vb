' Handles mouse input on the map picture box `pic`. `pic_MouseDown` picks an `ActionMode` flag
' from `_toolMode`, the button and the modifier keys, and records the press point in `_toolStart`.
' `pic_MouseMove` reads those flags to drag the pan offset, grow a selection or zoom box, update
' the measured length, drive the active editor, or do hover highlighting. `pic_MouseUp` completes
' the flagged actions and resets `_toolStart` to `_undefinedPoint`, while a double click ends a
' measurement or zooms in. The cursor is chosen from the action flags first and from the tool mode
' second. Helpers at the end compute the combined extent of layer tree nodes and move a layer
' within the tree.
Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports RasMapperLib.Utilities

Partial Public Class RASMapper
    Inherits System.Windows.Forms.Form

#Region "Variables Declarations"

#End Region

#Region "mouse events"

    ''' <summary>
    ''' Starts a mouse action and stores the press point in _toolStart, which MouseMove and MouseUp
    ''' read until MouseUp resets it. Side buttons step through the zoom history and return before
    ''' _toolStart is set, so their release finishes nothing.
    ''' </summary>
    Private Sub pic_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pic.MouseDown

        Dim sw As Stopwatch = Stopwatch.StartNew()
        Dim aFrame As Frame = Nothing

        ' aFrame is filled in by IsOnscreenFrameValid, and the branches below use its raster to
        ' turn pixels into map points, so no action starts without a valid frame.
        If Not IsOnscreenFrameValid(aFrame) Then Exit Sub
        ' A press that arrives while a pan or wheel action is still in progress is ignored, so the
        ' running action keeps its flags.
        If ActionModeHas(ActionMode.Pan Or ActionMode.Wheel) Then Exit Sub

        If e.Button = System.Windows.Forms.MouseButtons.XButton1 Then
            TryZoomPrevious()
            Return
        End If
        If e.Button = System.Windows.Forms.MouseButtons.XButton2 Then
            TryZoomNext()
            Return
        End If

        ' Animation and particle tracing stay paused for the whole press, and MouseUp resumes them
        ' after the action finishes.
        TryPauseParticleTracing()
        TryPauseAnimation()

        _toolStart = e.Location

        ' Either the modifier flag or the physical key code counts as held.
        Dim isControlKeyPressed As Boolean = KeyboardState.IsKeyDown(System.Windows.Forms.Keys.Control) OrElse KeyboardState.IsKeyDown(System.Windows.Forms.Keys.ControlKey)
        Dim isShiftKeyPressed As Boolean = KeyboardState.IsKeyDown(System.Windows.Forms.Keys.Shift) OrElse KeyboardState.IsKeyDown(System.Windows.Forms.Keys.ShiftKey)

        Select Case _toolMode

            Case ToolMode.Pan
                ' Pan tool: Shift+left drags a zoom box, left or middle drags the map, and right
                ' opens the context menu at the click.
                If e.Button = System.Windows.Forms.MouseButtons.Left AndAlso isShiftKeyPressed Then
                    ActionModeSet(ActionMode.Zoom)
                ElseIf e.Button = System.Windows.Forms.MouseButtons.Left OrElse e.Button = System.Windows.Forms.MouseButtons.Middle Then
                    StartPanOperation()
                ElseIf e.Button = System.Windows.Forms.MouseButtons.Right Then
                    SetContextMenu(e.Location)
                End If

            Case ToolMode.Selection
                ' AndAlso binds tighter than OrElse, so a middle press always pans, while a left
                ' press pans only with Shift held and Ctrl released.
                If isShiftKeyPressed AndAlso Not isControlKeyPressed AndAlso e.Button = System.Windows.Forms.MouseButtons.Left OrElse e.Button = MouseButtons.Middle Then
                    StartPanOperation()

                ElseIf e.Button = System.Windows.Forms.MouseButtons.Left Then

                    'With Space held, first flag any open feature in the active feature layer for select.
                    If KeyboardState.IsKeyDown(System.Windows.Forms.Keys.Space) Then
                        ' The Space+click shortcut runs only when the selected tree node is not a
                        ' feature layer that is being edited with an opened feature.
                        Dim fl = TryCast(tvw.SelectedNode, FeatureLayer)
                        If fl Is Nothing OrElse Not fl.IsEditingData OrElse Not fl.SelectedFeatures.HasOpenedFeature() Then
                            'Find the first editable feature layer, then select the closest feature in it.
                            For Each geom In Me.GeometriesGroup.FindAllGeometries()
                                If geom.River.IsEditing Then
                                    For Each featLayer As FeatureLayer In geom.Layers.Where(Function(l) TypeOf l Is FeatureLayer AndAlso l.CheckedAllTheWayUp)
                                        ' SpatialQueryFID returns a negative index when no feature
                                        ' lies within HitTestTolerance of the clicked map point.
                                        Dim index As Integer = featLayer.SpatialQueryFID(aFrame.Raster.CellCenter(e.Location), Me.HitTestTolerance)
                                        If index >= 0 Then
                                            ' The old selected layer loses its selection, the hit
                                            ' layer becomes the selected node, and only the hit
                                            ' feature is selected in it.
                                            Dim selLayer = TryCast(tvw.SelectedNode, FeatureLayer)
                                            If selLayer IsNot Nothing Then selLayer.ClearSelection()
                                            tvw.SelectedNode = featLayer
                                            featLayer.ClearSelection()
                                            featLayer.SelectedFeatures.Add(index)
                                            Exit Sub
                                        End If
                                    Next
                                    Exit Sub
                                End If
                            Next
                        End If
                    End If
                    ' Ctrl or Shift with a left click bypasses the editor and falls back to a
                    ' selection box. The editor's HasControl after its MouseDown decides whether
                    ' the drag belongs to the editor or to a box.
                    If IsEditing AndAlso Not isShiftKeyPressed AndAlso Not isControlKeyPressed Then
                        _activeEditor.MouseDown(aFrame.Raster, sender, e)
                        If _activeEditor.HasControl Then
                            ActionModeSet(ActionMode.EditorControlsEdit)
                        Else
                            ActionModeSet(ActionMode.Selection)
                        End If
                    Else
                        ActionModeSet(ActionMode.Selection)
                    End If

                ElseIf e.Button = System.Windows.Forms.MouseButtons.Right Then
                    If IsEditing Then _activeEditor.MouseDown(aFrame.Raster, sender, e)
                    ' The context menu is suppressed only while adding a new feature that is open
                    ' in the active layer; MouseUp's right-button branch recenters the view in
                    ' that case instead.
                    If Not IsEditing OrElse _actionMode <> ActionMode.EditorControlsAddNew OrElse Not _activeEditor.ActiveLayer.SelectedFeatures.HasOpenedFeature() Then
                        SetContextMenu(e.Location)
                    End If
                End If

            Case ToolMode.Measure
                ' Measure tool: Shift+left or middle pans, each left click appends a vertex in map
                ' coordinates, and right click recenters the view on the point.
                If isShiftKeyPressed AndAlso e.Button = System.Windows.Forms.MouseButtons.Left OrElse e.Button = System.Windows.Forms.MouseButtons.Middle Then
                    StartPanOperation()
                ElseIf e.Button = System.Windows.Forms.MouseButtons.Left Then
                    ActionModeSet(ActionMode.Measure)
                    ' This CellCenter overload takes the row (Y) before the column (X).
                    _measurePoints.Add(aFrame.Raster.CellCenter(e.Y, e.X))
                    Compute2ndLevelBitmap(aFrame)
                    pic.Invalidate()
                ElseIf e.Button = System.Windows.Forms.MouseButtons.Right Then
                    RecenterAndRedraw(e.Location)
                End If

            ' Zoom tool: every press that is not a pan starts a zoom box, including a right press.
            Case ToolMode.Zoom
                If isShiftKeyPressed AndAlso e.Button = System.Windows.Forms.MouseButtons.Left OrElse e.Button = System.Windows.Forms.MouseButtons.Middle Then
                    StartPanOperation()
                Else
                    ActionModeSet(ActionMode.Zoom)
                End If

        End Select
        sw.Stop()
    End Sub

    ''' <summary>
    ''' Finishes whichever flags MouseDown set, in the order pan, zoom, selection and editor. It
    ''' then clears _toolStart and resumes the paused playback. The early exits skip that resume.
    ''' </summary>
    Private Sub pic_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pic.MouseUp
        Dim sw As Stopwatch = Stopwatch.StartNew()
        'the mouse pointer needs to be in bounds for these mouseup actions to execute
        Dim aFrame As Frame = Nothing

        If Not IsOnscreenFrameValid(aFrame) Then Exit Sub
        If ActionModeHas(ActionMode.Wheel) Then Exit Sub

        ' The rubber-band box is cleared on every release, so it is not drawn after the action
        ' ends.
        _selectionBox = EmptyBox
        ' With no press point recorded by MouseDown, there is no drag to finish.
        If _toolStart = _undefinedPoint Then Exit Sub
        ' Side buttons were handled completely on press.
        If e.Button = MouseButtons.XButton1 OrElse e.Button = MouseButtons.XButton2 Then Exit Sub

        If ActionModeHas(ActionMode.Pan) Then
            FinishPanOperation(e.Location)
        End If

        If ActionModeHas(ActionMode.Measure) Then
        End If

        If ActionModeHas(ActionMode.Zoom) Then
            ActionModeUnset(ActionMode.Zoom)
            ' ZoomToBoxIso receives the raw pixel corners and orders them itself.
            ZoomToBoxIso(_toolStart, e.Location)
        End If

        If ActionModeHas(ActionMode.Selection) Then
            ' A box selection is applied only when the selected tree node is a layer, but the
            ' Selection flag is cleared either way.
            If TypeOf tvw.SelectedNode Is Layer Then
                SelectionBoxFinish(_toolStart, e.Location)
            End If
            ActionModeUnset(ActionMode.Selection)
            If RefreshAnimationAndOverlays() Then pic.Invalidate()
        End If

        If ActionModeHas(ActionMode.EditorControlsEdit) Or ActionModeHas(ActionMode.EditorControlsAddNew) Then
            ' The editor reports whether it changed anything. Only EditorControlsEdit is cleared
            ' here, so EditorControlsAddNew survives across clicks while a feature is being added.
            Dim wasChanged = _activeEditor.MouseUp(aFrame.Raster, sender, e)
            ActionModeUnset(ActionMode.EditorControlsEdit)
            If wasChanged Then
                pic.Invalidate()
            End If

            'Recenter and redraw if we are in edit mode, not currently editing any geometry and we right clicked
            If ActionModeHas(ActionMode.EditorControlsAddNew) AndAlso IsEditing AndAlso _activeEditor.ActiveLayer.SelectedFeatures.HasOpenedFeature() AndAlso e.Button = MouseButtons.Right Then
                RecenterAndRedraw(e.Location)
            End If

        End If

        ' _undefinedPoint marks that no drag is in progress; MouseMove and the next MouseUp test
        ' for it.
        _toolStart = _undefinedPoint

        TryResumeAnimation()
        TryResumeParticleTracing()
        sw.Stop()
    End Sub

    ''' <summary>
    ''' Keeps the cursor's map point and status bar current, feeds the action in progress, and only
    ''' when no action is active does hover highlighting of layers and the editor.
    ''' </summary>
    Private Sub pic_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pic.MouseMove
        Dim aFrame As Frame = Nothing

        If Not IsOnscreenFrameValid(aFrame) Then Exit Sub

        Dim aRaster = aFrame.Raster

        If ActionModeHas(ActionMode.Wheel) Then Exit Sub

        'In some rare cases we get 'fake' mouse-moved events when the mouse is still. Get rid of those.
        If _prevMouseMoveLoc = e.Location Then Exit Sub

        _prevMouseMoveLoc = e.Location

        If Not IsEditing Then UpdateActiveCursor()
        ' _cursorPoint holds map coordinates and is reused below by the measurement and hover
        ' highlighting.
        _cursorPoint = aRaster.CellCenter(e.Y, e.X)
        SetCursorPositionStatusBar(Single.NaN)  'NaN -> clear it

        ' Focus moves to the picture box only when this form is the active window, so hovering
        ' does not pull focus away from other windows.
        If Me Is System.Windows.Forms.Form.ActiveForm AndAlso Not pic.Focused Then
            pic.Focus()
        End If

        If ActionModeHas(ActionMode.Pan) Then
            If Not _toolStart = _undefinedPoint Then
                ' While dragging, the frame is only offset by the pixel distance from the press
                ' point and repainted; the real pan happens in FinishPanOperation. A press at
                ' (100,50) and move to (130,40) give RenderDX=30, RenderDY=-10.
                aFrame.RenderDX = e.X - _toolStart.X
                aFrame.RenderDY = e.Y - _toolStart.Y
                pic.Invalidate()
            End If
            ' Panning exits here, so no measure, selection, editor or hover logic runs during the
            ' drag.
            Exit Sub
        End If

        If ActionModeHas(ActionMode.Measure) AndAlso _measurePoints.Count > 0 Then
            ' The length is the fixed polyline plus a rubber segment from the last vertex to the
            ' cursor. Vertices (0,0),(3,4) and cursor (3,10) give 5 + 6 = 11 map units.
            Dim len As Double = 0
            For i As Integer = 1 To _measurePoints.Count - 1
                len += _measurePoints(i).DistanceTo(_measurePoints(i - 1))
            Next
            len += _measurePoints.Last.DistanceTo(_cursorPoint.X, _cursorPoint.Y)
            SetCursorPositionStatusBar(len)
            pic.Invalidate()
        End If

        If ActionModeHas(ActionMode.Selection) OrElse ActionModeHas(ActionMode.Zoom) Then

            ' The box is drawn only while a press point is recorded.
            If _toolStart = _undefinedPoint Then
                Exit Sub
            End If
            ' The box spans from the press point to the current position and is repainted on every
            ' move.
            _selectionBox = GetSelectionRectangle(_toolStart, e.Location)
            pic.Invalidate()

        End If

        If IsEditing Then
            If ActionModeHas(ActionMode.EditorControlsEdit) Then
                _activeEditor.MouseMove(aFrame.Raster, sender, e)
                pic.Invalidate()
            End If

            ' While adding a new feature, holding Shift stops the editor from following the mouse.
            If ActionModeHas(ActionMode.EditorControlsAddNew) AndAlso Not GetShiftKeyState() Then
                _activeEditor.MouseMove(aFrame.Raster, sender, e)
                pic.Invalidate()
            End If
        End If

        ' Hover highlighting runs only when no action flag is set and neither the velocity
        ' animation nor playback is running.
        If _actionMode <> ActionMode.None Then Exit Sub
        If _vel.IsAnimating Then Exit Sub
        If _animationIsPlaying Then Exit Sub

        '3/1/17, switching this over to use check status, not selected node
        'When simply hovering the mouse over layers in the treeview, we will
        'use selection methodology. If there is an editor open, the
        'editor needs to get the first crack at hightlighting features.
        Dim shouldDraw As Boolean = False
        ' Each checked layer under the selected tree node may highlight features near the cursor,
        ' and a layer that reports a change forces a repaint.
        For Each node In GetCheckedSubNodes(tvw.SelectedNode)
            If TypeOf node Is Layer Then
                Dim lyr As Layer = CType(node, Layer)
                If lyr IsNot Nothing Then
                    Dim w As Stopwatch = Stopwatch.StartNew()
                    If lyr.HighlightMouseMove(e.Y, e.X, _cursorPoint, HitTestTolerance) Then
                        shouldDraw = True
                    End If
                    w.Stop()
                End If
            End If
        Next

        'If there are editable feature layers, we need to process the mousemove logic for it.
        If IsEditing Then
            Dim shiftKeyDown As Boolean = GetShiftKeyState()
            Dim ctrlKeyDown As Boolean = GetControlKeyState()
            'If the editor does not have control, check if we should cleanup highlighted nodes and exit.
            If Not _activeEditor.HasControl AndAlso (shiftKeyDown OrElse ctrlKeyDown) Then
                ' This assignment replaces the layers' result, so the repaint depends only on
                ' whether clearing the editor's hover state changed anything.
                shouldDraw = _activeEditor.ClearMouseState()
            ElseIf _toolMode = ToolMode.Selection Then
                'Otherwise call mousemove
                _activeEditor.MouseMove(aFrame.Raster, sender, e)
                shouldDraw = True
            End If
        End If

        ' _hightlightDrawn keeps the repaint going so that a previously drawn highlight gets
        ' cleared.
        If shouldDraw OrElse _hightlightDrawn Then pic.Invalidate()

    End Sub

    ''' <summary>
    ''' Clears the position label unless a zoom-tool press is in progress, and repaints to drop a
    ''' drawn highlight or the editor's hover state. Any exception raised here is swallowed.
    ''' </summary>
    Private Sub pic_MouseLeave(sender As Object, e As EventArgs) Handles pic.MouseLeave
        Try
            If _closingProject Then Exit Sub
            If Not (_toolMode = ToolMode.Zoom And Not _toolStart = _undefinedPoint) Then
                lblMousePosition.Text = ""
            End If
            If _hightlightDrawn AndAlso Not _vel Is Nothing AndAlso Not _vel.IsAnimating Then
                pic.Invalidate()
            ElseIf Me.IsEditing Then
                _activeEditor.ClearMouseState()
                pic.Invalidate()
            End If
        Catch ex As Exception

        End Try
    End Sub
    Private Sub StartPanOperation()
        ActionModeSet(ActionMode.Pan)
        UpdateActiveCursor()
    End Sub

    ''' <summary>
    ''' Restores the cursor and, in the Pan tool, clears the selections of checked feature layers.
    ''' Refresh repaints immediately, before Pan receives the release position.
    ''' </summary>
    Private Sub FinishPanOperation(pos As System.Drawing.Point)
        ActionModeUnset(ActionMode.Pan)
        UpdateActiveCursor()

        If _toolMode = ToolMode.Pan Then
            Dim nodes = GetCheckedSubNodes(tvw.SelectedNode)
            For Each node In nodes
                If node IsNot Nothing AndAlso TypeOf node Is FeatureLayer Then
                    CType(node, FeatureLayer).ClearSelection()
                End If
            Next
        End If

        pic.Refresh()
        Pan(pos.X, pos.Y)
    End Sub
    ''' <summary>
    ''' Converts the dragged box to map coordinates. A box whose corners fall within
    ''' HitTestTolerance becomes a point pick, where Ctrl toggles. Otherwise Ctrl+Shift deselects,
    ''' Ctrl appends, and Shift alone or no modifier selects anew. A release 1 pixel from the press
    ''' gives a point pick.
    ''' </summary>
    Private Sub SelectionBoxFinish(startPos As System.Drawing.Point, endPos As System.Drawing.Point)

        ' Builds the rectangle from the signed drag width and height, then converts its Left/Top
        ' and Right/Bottom corners to map points.
        Dim selectBox As Rectangle = PositiveRectangle(False, startPos.X, startPos.Y, endPos.X - startPos.X, endPos.Y - startPos.Y)

        'Convert from pixels to map coordinates.
        Dim mapRaster = Me.Raster
        Dim ul = mapRaster.CellCenter(New System.Drawing.Point(selectBox.Left, selectBox.Top))
        Dim lr = mapRaster.CellCenter(New System.Drawing.Point(selectBox.Right, selectBox.Bottom))

        Dim ctrlpushed As Boolean = GetControlKeyState()
        Dim shiftPushed As Boolean = GetShiftKeyState()

        Dim mode As SelectionMode = SelectionMode.SelectNew

        'If we selected one point, use a point-based selection.
        If ul.CloseTo(lr, Me.HitTestTolerance) Then
            If ctrlpushed Then mode = SelectionMode.Toggle
            SpatialSelectOnSubnodes(tvw.SelectedNode, ul, mode)
        Else
            'If we selected a large enough box, use an extent-based selection.
            If ctrlpushed AndAlso shiftPushed Then
                mode = SelectionMode.Deselect
            ElseIf ctrlpushed Then
                mode = SelectionMode.Append
            End If
            Dim ext As New Extent(ul, lr)
            SpatialSelectOnSubnodes(tvw.SelectedNode, ext, mode, SelectionRange.SelectMultiple)
        End If
    End Sub

    ''' <summary>
    ''' Applies an extent selection with the given mode and range to each checked layer node below
    ''' rootNode.
    ''' </summary>
    Private Sub SpatialSelectOnSubnodes(rootNode As TreeNode, ext As Extent, selectMode As SelectionMode, selectRange As SelectionRange)
        Dim canSelect As Boolean
        For Each nd As Layer In GetCheckedSubNodes(rootNode)
            If nd IsNot Nothing Then
                nd.SetSelection(ext, selectMode, selectRange, canSelect)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Skips checked nodes that are not layers and uses HitTestTolerance as the pick radius around
    ''' the point.
    ''' </summary>
    Private Sub SpatialSelectOnSubnodes(rootNode As TreeNode, point As PointM, selectMode As SelectionMode)
        Dim canSelect As Boolean
        For Each subNode As TreeNode In GetCheckedSubNodes(rootNode)
            Dim nd As Layer = TryCast(subNode, Layer)
            If nd IsNot Nothing Then
                nd.SetSelection(point, Me.HitTestTolerance, selectMode, canSelect)
            End If
        Next
    End Sub

    Private Function GetSelectionRectangle(startPos As System.Drawing.Point, curPos As System.Drawing.Point) As Rectangle
        Return PositiveRectangle(False, startPos, curPos)
    End Function
    ''' <summary>
    ''' Keeps the current extent size, centers it on the clicked map point, and hands it to
    ''' TransitionViewExtent.
    ''' </summary>
    Private Sub RecenterAndRedraw(pos As System.Drawing.Point)
        Dim mapRaster = Me.Raster
        Dim ex = mapRaster.ComputeExtent.CenterAtPoint(mapRaster.CellCenter(pos.Y, pos.X))
        TransitionViewExtent(ex, 16)
    End Sub
    ''' <summary>
    ''' Both width and height under 3 pixels count as a click. The desired extent is then rescaled
    ''' by 0.75 about a point a quarter of the way from the view center toward the click: a center
    ''' (0,0) and click (100,0) use (25,0). A larger box becomes the desired extent directly, and
    ''' PlotLayers redraws.
    ''' </summary>
    Private Sub ZoomToBoxIso(corner1 As System.Drawing.Point, corner2 As System.Drawing.Point)
        Dim r As Rectangle = PositiveRectangle(False, corner1.X, corner1.Y, corner2.X - corner1.X, corner2.Y - corner1.Y)
        corner1 = New System.Drawing.Point(r.Left, r.Top)
        corner2 = New System.Drawing.Point(r.Right, r.Bottom)
        Dim mapRaster = Me.Raster
        Dim c1 As PointM = mapRaster.CellCenter(corner1)
        Dim c2 As PointM = mapRaster.CellCenter(corner2)
        ' Both sides must be under 3 pixels, so a thin 2×50 drag still zooms to the box.
        If r.Width < 3 And r.Height < 3 Then 'Zoom in
            Dim seg As New SegmentM(mapRaster.ComputeExtent.CenterPointM(), c1)
            Dim cPnt As PointM = seg.PointAtFraction(0.25)
            ExtentDesired = _extentDesired.RatioAboutPoint(0.75, cPnt)
        Else
            ExtentDesired = New Extent(c1, c2)
        End If

        PlotLayers(Nothing)

    End Sub

    ''' <summary>
    ''' Ends a measurement with a popup menu, zooms in about the click with the Pan tool, or passes
    ''' the click to the editor with the Selection tool.
    ''' </summary>
    Private Sub pic_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pic.MouseDoubleClick

        Dim aFrame As Frame = Nothing

        If Not IsOnscreenFrameValid(aFrame) Then Exit Sub
        If ActionModeHas(ActionMode.Wheel) Then Exit Sub

        If ActionModeHas(ActionMode.Measure) AndAlso _measurePoints.Count > 0 Then

            ' Both presses of the double click have already passed through MouseDown, which
            ' appends a vertex for each.
            _measurePolyline = New Polyline(_measurePoints)
            Dim cms As New ContextMenuStrip
            Dim msg As String = "Line Length = " & Format(_measurePolyline.Length, "0.00").ToString

            'Compute Slope
            Dim slopeText As String = ""
            ' The slope comes from the first checked terrain whose source files exist and whose
            ' profile is non-empty. It is the elevation change from the first to the last profile
            ' point divided by the line length: 100 to 95 over 500 gives -0.01, shown as
            ' -0.010000.
            For Each t In Me.TerrainsGroup.FindAllTerrains
                If t.Checked AndAlso t.AllSourceFilesExist() Then
                    Dim prof As Profile = t.ComputeProfile(_measurePolyline, 0.001)
                    ' A nonzero Count converts to True.
                    If prof.Count Then
                        Dim x As Single() = Nothing
                        Dim y As Single() = Nothing
                        prof.GetXYVals(x, y)
                        Dim startElev As Single = y(0)
                        Dim slope As Single = (y(y.Count - 1) - startElev) / _measurePolyline.Length
                        slopeText = ", Slope = " & Format(slope, "0.000000").ToString
                        Exit For
                    End If
                End If
            Next

            cms.Items.Add(New ToolStripStatusLabel(msg & " " & slopeText))
            cms.Items.Add(New ToolStripSeparator)
            'Below line is a secret feature
            If _measureCheat Then
                cms.Items.Add(New ToolStripButton("Save", Nothing, New EventHandler(AddressOf AddMeasurePolylineToProfileLines)))
                cms.Items.Add(New ToolStripButton("Cancel", Nothing, Sub(ob, ev)
                                                                     End Sub))
            Else
                cms.Items.Add(New ToolStripButton("Save as Profile Line", Nothing, New EventHandler(Sub(ob, ev)

                                                                                                        AddProfileLinePromptNewWorld(_measurePolyline, "Profile Line")
                                                                                                    End Sub)))
                cms.Items.Add(New ToolStripButton("Copy Coordinates to Clipboard", Nothing, AddressOf CoordinatesToClipboard))
                ' Terrain profile plotting is offered only when at least one terrain is plotted.
                If Me.TerrainsGroup.PlottedTerrainsCount > 0 Then
                    cms.Items.Add(New ToolStripButton("Plot Terrain Profile(s)",
                                          My.Resources.ProfilePlot16, New EventHandler(AddressOf PlotSurfaceProfile)))
                End If
            End If

            ' Show returns at once, so the points are cleared while the menu is still open; the
            ' Save as Profile Line handler works from _measurePolyline.
            cms.Show(pic, e.Location)

            'Finished with the points now.
            _measurePoints.Clear()

            ActionModeUnset(ActionMode.Measure)
            cmdPan.Checked = True
            pic.Invalidate()

        ElseIf _toolMode = ToolMode.Pan Then

            'Pan and zoom in when double clicking.
            If e.Button = System.Windows.Forms.MouseButtons.Left Then
                ' Double-clicking with the Pan tool scales the used extent by 0.5 about the
                ' clicked map point and redraws.
                Dim factor As Double = 0.5
                Dim pnt As PointM = aFrame.Raster.CellCenter(e.Location)
                ExtentDesired = ExtentUsed.RatioAboutPoint(factor, pnt)
                PlotLayers(Nothing)
            End If
        ElseIf _toolMode = ToolMode.Selection Then
            'No action mode - Either finish current editing feature or start editing the selected feature
            If e.Button = System.Windows.Forms.MouseButtons.Left Then
                ' The editor's return value decides whether to repaint.
                If IsEditing AndAlso _activeEditor.MouseDoubleClick(aFrame.Raster, sender, e) Then
                    pic.Invalidate()
                End If
            End If

        End If

    End Sub

#End Region

#Region "Cursor Management"

    ''' <summary>
    ''' The cursor is assigned only when it changes, since this runs on mouse moves.
    ''' </summary>
    Private Sub UpdateActiveCursor()
        Dim newCursor As Cursor = GetActiveCursor()
        If pic.Cursor <> newCursor Then pic.Cursor = newCursor
    End Sub

    ''' <summary>
    ''' Either the modifier flag or the key code counts as held, matching the checks in MouseDown.
    ''' </summary>
    Private Function GetControlKeyState() As Boolean
        Return KeyboardState.IsKeyDown(System.Windows.Forms.Keys.Control) OrElse KeyboardState.IsKeyDown(System.Windows.Forms.Keys.ControlKey)
    End Function

    Private Function GetShiftKeyState() As Boolean
        Return KeyboardState.IsKeyDown(System.Windows.Forms.Keys.Shift) OrElse KeyboardState.IsKeyDown(System.Windows.Forms.Keys.ShiftKey)
    End Function

    ''' <summary>
    ''' Action flags are tested in priority order: pan, editor edit, editor add-new, measure,
    ''' selection, zoom. The tool-mode cursor is used only when none is set. Shift turns the edit,
    ''' add-new and measure cursors into the pan cursor.
    ''' </summary>
    Private Function GetActiveCursor() As Cursor
        Dim isControlKeyPressed As Boolean = GetControlKeyState()
        Dim isShiftKeyPressed As Boolean = GetShiftKeyState()

        If ActionModeHas(ActionMode.Pan) Then
            Return ActionCursors.PanMove
        End If
        If ActionModeHas(ActionMode.EditorControlsEdit) Then
            If isShiftKeyPressed Then
                Return ActionCursors.Pan
            Else
                Return ActionCursors.Selection
            End If
        End If
        If ActionModeHas(ActionMode.EditorControlsAddNew) Then
            If isShiftKeyPressed Then
                Return ActionCursors.Pan
            Else
                Return ActionCursors.AddNew
            End If
        End If
        If ActionModeHas(ActionMode.Measure) Then
            If isShiftKeyPressed Then
                Return ActionCursors.Pan
            Else
                Return ActionCursors.Measure
            End If
        End If
        If ActionModeHas(ActionMode.Selection) Then
            Return ActionCursors.Arrow
        End If
        If ActionModeHas(ActionMode.Zoom) Then
            Return ActionCursors.Zoom
        End If

        Return GetToolModeCursorWithModifiers()
    End Function

    ''' <summary>
    ''' Selection tool with Shift alone shows the pan cursor, matching MouseDown's Shift+left pan,
    ''' and Shift+Ctrl shows the arrow. Pan tool with Shift shows the zoom cursor, matching its
    ''' Shift+left zoom box.
    ''' </summary>
    Private Function GetToolModeCursorWithModifiers() As Cursor
        Dim isControlKeyPressed As Boolean = KeyboardState.IsKeyDown(System.Windows.Forms.Keys.Control) OrElse KeyboardState.IsKeyDown(System.Windows.Forms.Keys.ControlKey)
        Dim isShiftKeyPressed As Boolean = KeyboardState.IsKeyDown(System.Windows.Forms.Keys.Shift) OrElse KeyboardState.IsKeyDown(System.Windows.Forms.Keys.ShiftKey)

        Select Case _toolMode
            Case ToolMode.Selection
                If isShiftKeyPressed And isControlKeyPressed Then
                    Return ActionCursors.Arrow
                ElseIf isShiftKeyPressed Then
                    Return ActionCursors.Pan
                Else
                    Return ActionCursors.Arrow
                End If
            Case ToolMode.Zoom
                Return ActionCursors.Zoom
            Case ToolMode.Pan
                If isShiftKeyPressed Then
                    Return ActionCursors.Zoom
                Else
                    Return ActionCursors.Pan
                End If
            Case ToolMode.Measure
                Return ActionCursors.Measure
            Case Else
                Return Cursors.No
        End Select
    End Function

    ''' <summary>
    ''' Maps each tool mode to a stock Windows Forms cursor, with Cursors.No for any other mode.
    ''' </summary>
    Private Function GetDefaultToolModeCursor() As Cursor
        Select Case _toolMode
            Case ToolMode.Selection
                Return Cursors.Default
            Case ToolMode.Zoom
                Return Cursors.Cross
            Case ToolMode.Pan
                Return Cursors.Hand
            Case ToolMode.Measure
                Return Cursors.Cross
            Case Else
                Return Cursors.No
        End Select
    End Function

#End Region

    ''' <summary>
    ''' Called from another thread, it marshals the refresh onto the tree view's UI thread through
    ''' Invoke, which waits for it to finish.
    ''' </summary>
    Public Sub ReplotLegend()
        If tvw.InvokeRequired Then
            tvw.Invoke(Sub() tvw.Refresh())
            Exit Sub
        End If
        tvw.Refresh()
    End Sub

    Private Function FullTreeNodesExtent() As Extent
        Return FullTreeNodesExtent(tvw.Nodes)
    End Function

    ''' <summary>
    ''' Unions every layer's extent, recursing through all nodes. The result stays Nothing when no
    ''' layer contributes a finite extent.
    ''' </summary>
    Private Function FullTreeNodesExtent(nodes As TreeNodeCollection) As Extent
        Dim ext As Extent = Nothing
        TreeNodesExtent(nodes, Function(lyr As Layer) True, Function(tn As TreeNode) True, ext)
        Return ext
    End Function

    ''' <summary>
    ''' Only checked layers contribute, and recursion enters only checked nodes, so a checked layer
    ''' under an unchecked group is left out.
    ''' </summary>
    Private Function CheckedTreeNodesExtent(nodes As TreeNodeCollection) As Extent
        Dim ext As Extent = Nothing
        TreeNodesExtent(nodes, Function(lyr As Layer) lyr.Checked, Function(tn As TreeNode) tn.Checked, ext)
        Return ext
    End Function

    ''' <summary>
    ''' WMS layers are excluded, and extents that are Nothing or not finite are ignored. curExtent
    ''' is ByRef, so the union accumulates across the recursion.
    ''' </summary>
    Private Sub TreeNodesExtent(searchNodes As TreeNodeCollection, includeInExtent As Func(Of Layer, Boolean), shouldRecurse As Func(Of TreeNode, Boolean), ByRef curExtent As Extent)
        For Each nd As TreeNode In searchNodes
            If TypeOf nd Is Layer AndAlso Not TypeOf nd Is WMSLayer AndAlso includeInExtent(TryCast(nd, Layer)) Then
                Dim ex As Extent = CType(nd, Layer).Extent
                If ex IsNot Nothing AndAlso ex.IsFinite Then curExtent = Extent.Union(curExtent, ex)
            End If
            If shouldRecurse(nd) Then TreeNodesExtent(nd.Nodes, includeInExtent, shouldRecurse, curExtent)
        Next
    End Sub
    ''' <summary>
    ''' Removes the layer from its sibling collection and reinserts it according to action, then
    ''' selects it. Up from 3 inserts at 2, while Up from 0 stays at 0. LevelDown from 2 appends it
    ''' to the children of the sibling at 1, and from 0 it stays in place.
    ''' </summary>
    Public Sub LayerMove(layer As Layer, action As MoveAction)
        If layer Is Nothing Then Exit Sub
        Dim parent As TreeNode = layer.Parent
        Dim nodes As TreeNodeCollection
        If parent Is Nothing Then
            nodes = tvw.Nodes
        Else
            nodes = layer.Parent.Nodes
        End If
        ' The index is taken before Remove, and each case works from that old position.
        Dim index As Integer = nodes.IndexOf(layer)
        nodes.Remove(layer)
        Select Case action
            Case MoveAction.Top
                nodes.Insert(0, layer)
            Case MoveAction.Up
                If index > 0 Then index -= 1
                nodes.Insert(index, layer)
            Case MoveAction.Down
                ' After the Remove, the next sibling has moved into the old index. Inserting at
                ' index + 1 puts the layer after it. For example, a layer at 3 lands at 4, and the
                ' node that was at 4 is now at 3. The last node stays last.
                index = Math.Min(index + 1, nodes.Count)
                nodes.Insert(index, layer)
            Case MoveAction.Bottom
                nodes.Add(layer)
            Case MoveAction.LevelUp
                If parent Is Nothing Then
                    nodes.Insert(index, layer)
                Else
                    ' The grandparent's children, or the tree roots when the parent is top level,
                    ' receive the layer directly after its old parent.
                    Dim upperNodes As TreeNodeCollection = If(parent.Parent Is Nothing, tvw.Nodes, parent.Parent.Nodes)
                    upperNodes.Insert(upperNodes.IndexOf(parent) + 1, layer)
                End If
            Case MoveAction.LevelDown
                If index = 0 Then
                    nodes.Insert(index, layer)
                Else
                    index = index - 1
                    ' Removal shifts only later nodes, so nodes(index) is still the previous
                    ' sibling.
                    nodes(index).Nodes.Add(layer)
                End If
        End Select
        tvw.SelectedNode = layer
    End Sub

End Class
