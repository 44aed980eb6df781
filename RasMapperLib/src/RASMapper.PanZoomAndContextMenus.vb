' Handles the map picture box's resizing, painting, hotkeys, mouse-wheel zoom, panning, Ctrl-click
' coordinate copying and right-click context menus. A wheel zoom sets the Wheel action-mode flag,
' pauses particle tracing and animation, gives the onscreen frame source and destination
' rectangles for an interim repaint, and restarts tmrDelayedPlot. When the timer ticks it replots
' the layers, resumes tracing and animation, and clears the Wheel flag. While that flag is set,
' key handling, clicks and context menus return early. Context menus are rebuilt on each request
' from the checked nodes of the layer tree, which the tree helpers at the end flatten so results
' maps, terrains and results can be filtered by type and check state.
Imports RasMapperLib.Mapping
Imports System.Windows.Forms
Imports System.Drawing
Imports RasMapperLib.Utilities

Partial Public Class RASMapper
    Inherits System.Windows.Forms.Form

#Region "Graphics"

#End Region

#Region "Measure Coords"

#End Region

#Region "Pan Coords"

#End Region

#Region "Mouse"


#End Region


#Region "Plot mouse clicks"

#End Region

    ''' <summary>
    ''' The Graphics made from the control at its old size is disposed before a new one is created,
    ''' so one cached Graphics is held at a time.
    ''' </summary>
    Private Sub pic_SizeChanged(sender As System.Object, e As System.EventArgs) Handles pic.SizeChanged
        If (Me._gfx IsNot Nothing) Then
            Me._gfx.Dispose()
        End If
        Me._gfx = Me.pic.CreateGraphics()

        TryPauseParticleTracing()
        TryPauseAnimation()

        ' Stopping and then starting resets the countdown, so a burst of size changes leads to one
        ' replot, RedrawDelayMS after the last change. The step is skipped when the timer doesn't
        ' exist.
        If (Me.tmrDelayedPlot IsNot Nothing) Then
            Me.tmrDelayedPlot.Stop()
            Me.tmrDelayedPlot.Interval = RedrawDelayMS
            Me.tmrDelayedPlot.Start()
        End If

    End Sub


    Private Sub _tmrDelayedPlot_Tick(sender As System.Object, e As System.EventArgs) Handles tmrDelayedPlot.Tick
        ' Returning here leaves the timer running, so the replot is retried on a later tick once
        ' loading ends.
        If SharedData.RasMapperIsLoading Then Exit Sub

        ' Stopping first makes the timer one-shot: it fires once per wheel or resize burst.
        Me.tmrDelayedPlot.Stop()

        ' The zoom gathered over the wheel notches is now part of ExtentDesired, so the next wheel
        ' gesture starts again from a ratio of 1.
        _mousewheelStretchRatio = 1

        PlotLayers(Nothing)

        TryResumeParticleTracing()

        TryResumeAnimation()

        ' Cleared last, after the replot and resumes, so the handlers that return early while
        ' Wheel is set stay blocked until the new image is in place.
        ActionModeUnset(ActionMode.Wheel)


    End Sub


    ''' <summary>
    ''' True only if the node and every ancestor up to the root are checked. A checked layer under
    ''' an unchecked group returns False.
    ''' </summary>
    Public Function NodeIsPlotted(node As TreeNode) As Boolean
        If Not node.Checked Then Return False

        Dim curNode As TreeNode = node
        Do Until IsNothing(curNode.Parent)
            curNode = curNode.Parent
            If Not curNode.Checked Then Return False
        Loop

        Return True

    End Function


    ''' <summary>
    ''' Adding doesn't invalidate the picture box; the new element shows on the next repaint.
    ''' </summary>
    Public Sub AddGraphicElement(ByVal graphic As IGraphic)
        Me._graphicElements.Add(graphic)
    End Sub

    Public Sub ClearGraphicElements()
        Me._graphicElements.Clear()
    End Sub

    ''' <summary>
    ''' Nothing is ignored. IndexOf finds the first match, so only one occurrence is removed, and
    ''' the picture box is repainted only when something was actually removed.
    ''' </summary>
    Public Sub RemoveGraphicElement(ByVal graphic As IGraphic)

        If IsNothing(graphic) Then Exit Sub

        Dim index As Integer = Me._graphicElements.IndexOf(graphic)

        If index <> -1 Then

            Me._graphicElements.RemoveAt(index)

            Me.pic.Invalidate()

        End If

    End Sub

    Private Sub pic_Paint(sender As System.Object, e As System.Windows.Forms.PaintEventArgs) Handles pic.Paint

        ' The paint surface's visible size is recorded on every paint, before PaintPlot runs.
        Me._dpiAwareX = e.Graphics.VisibleClipBounds.Width
        Me._dpiAwareY = e.Graphics.VisibleClipBounds.Height
        Me.PaintPlot(e.Graphics)

    End Sub

#Region "Pan and Zoom"


    Private Sub pic_PreviewKeyDown(sender As System.Object, e As System.Windows.Forms.PreviewKeyDownEventArgs) Handles pic.PreviewKeyDown
        ' Keys are ignored while a wheel zoom is waiting for its delayed replot.
        If ActionModeHas(ActionMode.Wheel) Then Exit Sub

        If Me.IsEditing Then

            'get rid of any edit mouse state fragments
            Dim ctrlCurrentlyDown As Boolean = GetControlKeyState()
            Dim shiftCurrentlyDown As Boolean = GetShiftKeyState
            ' Holding Ctrl or Shift makes the active editor drop any partial mouse state. The box
            ' repaints only if the editor reports that something changed.
            If ctrlCurrentlyDown OrElse shiftCurrentlyDown Then
                If _activeEditor.ClearMouseState Then
                    Me.pic.Invalidate()
                End If
            End If

            ' The editor gets every key while editing; True from it means its drawing changed and
            ' needs a repaint.
            If _activeEditor.PreviewKeyDown(Me.Raster, sender, e) Then
                Me.pic.Invalidate()
            End If

        End If


    End Sub

    Private Sub RM_PreviewKeyDown(sender As System.Object, e As System.Windows.Forms.PreviewKeyDownEventArgs)

    End Sub

    ''' <summary>
    ''' Not bound through Handles in this file. The cursor is refreshed before hotkeys run, and the
    ''' result of ProcessHotkeys is discarded.
    ''' </summary>
    Private Sub RM_KeyDown(sender As System.Object, e As System.Windows.Forms.KeyEventArgs)

        If ActionModeHas(ActionMode.Wheel) Then Return

        UpdateActiveCursor()

        ProcessHotkeys(e)

    End Sub


    Private Sub RM_KeyUp(sender As System.Object, e As System.Windows.Forms.KeyEventArgs)

        ' Refreshing on release lets the cursor change back when a key that changed it is let go.
        UpdateActiveCursor()

    End Sub

    ''' <summary>
    ''' Both event-argument overloads forward only the key code and modifiers to the shared handler
    ''' below.
    ''' </summary>
    Private Function ProcessHotkeys(e As System.Windows.Forms.KeyEventArgs) As Boolean
        Return ProcessHotkeys(e.KeyCode, e.Modifiers)
    End Function
    Private Function ProcessHotkeys(e As System.Windows.Forms.PreviewKeyDownEventArgs) As Boolean
        Return ProcessHotkeys(e.KeyCode, e.Modifiers)
    End Function


    ''' <summary>
    ''' Returns True when the key was consumed. _hotkeyLastPress is updated on every call, whatever
    ''' the key.
    ''' </summary>
    Private Function ProcessHotkeys(keycode As Keys, modifiers As Keys) As Boolean

        Dim nowTime As DateTime = DateTime.Now
        Dim deltaTime As Long = nowTime.Subtract(_hotkeyLastPress).TotalMilliseconds
        _hotkeyLastPress = nowTime


        If keycode = Keys.F1 Then
            SharedData.GetHelp()
            Return True

        ElseIf keycode = Keys.F5 Then
            'Turn on/off particle tracing

            If Me.pnlVelocity.Enabled = False Then
                Return False
            End If

            If Not Me.ckbParticleTracer.Enabled Then
                Return False
            End If

            ' Changing Checked raises the check box's CheckedChanged event, so tracing starts or
            ' stops through that check box's own handler.
            Me.ckbParticleTracer.Checked = Not ckbParticleTracer.Checked


            Return True

        ElseIf keycode = Keys.Add OrElse
               keycode = Keys.Oemplus Then

            'increase velocity particle density
            'or timestep

            If Not _vel.IsAnimating Then
                Return False
            End If

            ' With Ctrl, density doubles; otherwise the timestep is multiplied by 1.5. Example:
            ' timestep 2 goes to 3, and the minus key turns 3 back into 2 (3 × 2 / 3). Density 100
            ' goes to 200, and the minus key turns it back into 100.
            If (modifiers And Keys.Control) <> 0 Then
                _vel.SetParticleDensity(_vel.GetParticleDensity * 2)
            Else
                _vel.SetParticleTimestep(_vel.GetParticleTimestep * 3 / 2)
            End If

            Return True

        ElseIf keycode = Keys.Subtract OrElse
               keycode = Keys.OemMinus Then


            'decrease velocity particle density
            'or timestep

            If Not _vel.IsAnimating Then
                Return False
            End If

            If (modifiers And Keys.Control) <> 0 Then
                _vel.SetParticleDensity(_vel.GetParticleDensity * 1 / 2)
            Else
                _vel.SetParticleTimestep(_vel.GetParticleTimestep * 2 / 3)
            End If


            Return True

        ElseIf keycode = Keys.Escape Then

            'cancel measure
            If _toolMode = ToolMode.Measure AndAlso _measurePoints.Count > 0 Then
                _measurePoints.RemoveAt(_measurePoints.Count - 1)
                pic.Invalidate()

                Return True
            End If

        ElseIf keycode = Keys.R AndAlso
               (modifiers And Keys.Control) <> 0 Then

            If _editToolbar Is Nothing Then
                Return False
            End If

            ' Ctrl+R computes meshes through the edit toolbar and is consumed only when that
            ' toolbar exists.
            _editToolbar.ComputeMeshesFromInputs(Nothing, True)

            Return True

        ElseIf keycode = Keys.G AndAlso
               (modifiers And Keys.Control) <> 0 Then

            'zoom to selected

            Dim curnode As TreeNode = Me.tvw.SelectedNode
            ' The key counts as consumed even when the selected node isn't a Layer and nothing is
            ' zoomed.
            Dim layer As Layer = TryCast(curnode, Layer)
            If Not IsNothing(layer) Then
                layer.ZoomToLayer()
            End If

            Return True

        ElseIf keycode = Keys.C AndAlso
               (modifiers And Keys.Control) <> 0 Then

            'Copy selected

            Dim curnode As TreeNode = Me.tvw.SelectedNode
            Dim layer As FeatureLayer = TryCast(curnode, FeatureLayer)

            ' Features are copied only when the layer has a selection. This branch reaches the
            ' final Return False either way.
            If Not IsNothing(layer) Then
                If layer.SelectedFeatures.FIDs.Count > 0 Then
                    layer.CopySelectedFeaturesToSharedDataClipboard()
                End If
            End If


        End If

        Return False

    End Function

    ''' <summary>
    ''' ActionMode is treated as bit flags. Example: with _actionMode = Pan Or Wheel, asking for
    ''' Wheel gives True, and so does asking for Pan Or Selection.
    ''' </summary>
    Private Function ActionModeHas(ByVal action As ActionMode) As Boolean
        If (_actionMode And action) <> 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Sub ActionModeSet(ByVal action As ActionMode)
        ' Or adds the bits without touching the others, so setting a flag twice has no further
        ' effect.
        _actionMode = _actionMode Or action
    End Sub

    Private Sub ActionModeUnset(ByVal action As ActionMode)
        ' And Not clears only the given bits and leaves any other active modes set.
        _actionMode = _actionMode And Not action
    End Sub

    Private Sub ActionModeClear()
        _actionMode = ActionMode.None
    End Sub


    ''' <summary>
    ''' Wheel input is ignored while a pan or selection drag is active.
    ''' </summary>
    Private Sub pic_MouseWheel(sender As System.Object, e As System.Windows.Forms.MouseEventArgs) Handles pic.MouseWheel

        If ActionModeHas(ActionMode.Pan) Then Exit Sub
        If ActionModeHas(ActionMode.Selection) Then Exit Sub


        Dim wasWheeling As Boolean = ActionModeHas(ActionMode.Wheel)
        ' Setting Wheel blocks keys, clicks and context menus until the timer tick clears it.
        ActionModeSet(ActionMode.Wheel)

        'Turn off Particle Tracing
        TryPauseParticleTracing()

        'Turn off Vector animation
        TryPauseAnimation()

        Dim frame As Frame = Me.OnscreenFrame()
        Dim frameRaster As RasterM = frame.Raster

        'reset timer
        Me.tmrDelayedPlot.Stop()
        Me.tmrDelayedPlot.Interval = RedrawDelayMS

        ' CellCenter takes row, then column, so the mouse Y comes first. This is the map point the
        ' zoom is centred on.
        Dim centerCell As PointM = Me.Raster.CellCenter(e.Y, e.X)

        If e.Delta Then
            ' One forward notch (Delta 120) multiplies the ratio by 0.9; two notches give 0.81;
            ' one backward notch (−120) gives about 1.111. The ratio is applied to the extent of
            ' the frame as last plotted, which stays the same until the timer replots, so it has
            ' to build up over all notches.
            _mousewheelStretchRatio *= (0.9 ^ (e.Delta / 120))

            Dim currentVisibleExtent As Extent = frameRaster.ComputeExtent
            Me.ExtentDesired = currentVisibleExtent.RatioAboutPoint(Me._mousewheelStretchRatio, centerCell)

            ' A raster with the frame's pixel size but the desired extent, used only to turn map
            ' coordinates into pixel positions in the zoomed view. The constructor takes MaxX,
            ' MinX, MaxY, MinY in that order.
            Dim testRaster As New RasterM(frameRaster.Rows,
                                          frameRaster.Cols,
                                          Me.ExtentDesired.MaxX,
                                          Me.ExtentDesired.MinX,
                                          Me.ExtentDesired.MaxY,
                                          Me.ExtentDesired.MinY)


            ' The block of frame cells covering the visible extent becomes the source rectangle in
            ' the frame image.
            Dim visibleSourceRCRange As RowColRangeM = frameRaster.RowColRange(currentVisibleExtent, True)

            Dim sourceRectangle As Rectangle = visibleSourceRCRange.ComputeRectangle

            ' These are the map-coordinate edges of that block: the left of the first column, the
            ' top of the first row, the right of the last column and the bottom of the last row.
            Dim destMinX As Double = frameRaster.CellMinX(visibleSourceRCRange.MinCol)
            Dim destMaxY As Double = frameRaster.CellMaxY(visibleSourceRCRange.MinRow)
            Dim destMaxX As Double = frameRaster.CellMaxX(visibleSourceRCRange.MaxCol)
            Dim destMinY As Double = frameRaster.CellMinY(visibleSourceRCRange.MaxRow)

            Dim destTopLeft As System.Drawing.Point = testRaster.PixelPoint(New PointM(destMinX, destMaxY))
            Dim destBottomRight As System.Drawing.Point = testRaster.PixelPoint(New PointM(destMaxX, destMinY))

            ' The +1 counts both end pixels. Example: corners (10,20) and (109,219) give a 100 ×
            ' 200 rectangle.
            Dim destRectangle As New Rectangle(destTopLeft.X, destTopLeft.Y, destBottomRight.X - destTopLeft.X + 1, destBottomRight.Y - destTopLeft.Y + 1)


            ' The frame uses these rectangles on the next repaint; the full replot waits for the
            ' restarted timer.
            frame.SourceRectangle = sourceRectangle
            frame.DestRectangle = destRectangle
            Me.pic.Invalidate()

            Me.tmrDelayedPlot.Start()

        End If

    End Sub


    Public Sub Pan(x As Integer, y As Integer)

        ' A pan needs a start point recorded in _toolStart; without one, nothing happens.
        If _toolStart = _undefinedPoint Then Exit Sub

        Dim panRaster As RasterM = Me.OnscreenFrame().Raster
        Dim startCell As PointM = panRaster.CellCenter(_toolStart)
        Dim endCell As PointM = panRaster.CellCenter(y, x)

        ' The start point is used up before the equality test, so even a zero-length drag clears
        ' it and a repeated call does nothing.
        _toolStart = _undefinedPoint

        If startCell.EqualXY(endCell) Then Exit Sub

        ' The offset runs from the end cell back to the start cell, so the extent moves against
        ' the drag and the map follows the cursor.
        Dim offset As New SegmentM(endCell, startCell)
        PlotLayers(Me.ExtentDesired.Translate(offset.DeltaX, offset.DeltaY))

    End Sub


    Public Function PositiveRectangle(maintainDeviceAspect As Boolean,
                                      left As Integer,
                                      top As Integer,
                                      width As Integer,
                                      height As Integer) As Rectangle

        'Given two coordinate pairs, which may represent the dimenstions of a rectangle in which
        'the top left coordinate having the lower x-y values than the bottom right coordinate pair,
        'compute the positive rectangle required to properly contain the desired rectangle.


        If width < 0 Then
            width = -width
            left -= width
        End If

        If height < 0 Then
            height = -height
            top -= height
        End If

        ' The rectangle only grows to match the device aspect (height over width), keeping the
        ' top-left corner fixed. Example: aspect 0.5 and 100 × 80 give a ratio of 0.8, so width
        ' becomes 160. A zero width skips this step, which avoids dividing by it.
        If maintainDeviceAspect Then

            Dim deviceAspect As Double = Me.OnscreenFrame.DeviceAspectRatio

            If width > 0 Then
                Dim ratio As Double = height / width

                If deviceAspect < ratio Then
                    width = height / deviceAspect
                Else
                    height = width * deviceAspect
                End If
            End If

        End If

        Return New Rectangle(left, top, width, height)

    End Function

    Public Function PositiveRectangle(maintainDeviceAspect As Boolean,
                                      point1 As System.Drawing.Point,
                                      point2 As System.Drawing.Point) As Rectangle


        ' Taking the minimum and maximum of the corners handles either drag direction, so the
        ' sizes passed on are never negative.
        Dim left As Integer = Math.Min(point1.X, point2.X)
        Dim top As Integer = Math.Min(point1.Y, point2.Y)

        Dim width As Integer = Math.Max(point1.X, point2.X) - left
        Dim height As Integer = Math.Max(point1.Y, point2.Y) - top

        Return PositiveRectangle(maintainDeviceAspect, left, top, width, height)

    End Function

#End Region

#Region "Plot Mouse Clicks"

    Private Sub pic_MouseClick(sender As System.Object, e As System.Windows.Forms.MouseEventArgs) Handles pic.MouseClick

        Dim clickFrame As Frame = Nothing
        ' Clicks are ignored when there is no valid onscreen frame or while a wheel zoom is
        ' pending.
        If Not IsOnscreenFrameValid(clickFrame) Then Exit Sub
        If ActionModeHas(ActionMode.Wheel) Then Exit Sub

        ' With Ctrl held, the clipboard gets an "X", "Y" header line and a tab-separated line with
        ' the clicked cell-centre coordinates, ready to paste into a spreadsheet.
        If KeyboardState.IsKeyDown(Keys.Control) OrElse KeyboardState.IsKeyDown(Keys.ControlKey) Then
            Clipboard.SetText("X" & vbTab & "Y" & vbCrLf &
                              clickFrame.Raster.CellCenterX(e.X).ToString() & vbTab &
                              clickFrame.Raster.CellCenterY(e.Y).ToString())
        End If

    End Sub

    Private Sub SetContextMenu(pos As System.Drawing.Point)

        ' The pixel position becomes a map point, and the search starts at the tree's root nodes
        ' using HitTestTolerance as the nearness distance.
        Dim point As PointM = Me.Raster.CellCenter(pos.Y, pos.X)
        SetContextMenu(Me.tvw.Nodes, point, Me.HitTestTolerance, pos)

    End Sub

    Private Sub SetContextMenu(ByVal nodes As TreeNodeCollection, ByVal point As PointM, ByVal nearDist As Double, ByVal position As System.Drawing.Point)

        Dim row As Integer = position.Y
        Dim col As Integer = position.X

        If Me.ActionModeHas(ActionMode.Wheel) Then Exit Sub

        ' Each request builds a fresh menu and disposes the previous one.
        If _cmsPlot IsNot Nothing Then
            _cmsPlot.Dispose()
        End If
        _cmsPlot = New ContextMenuStrip

        ' Sections are added in this order: grouped results time series, then profile lines (only
        ' when the options tab at index 2 is selected), then each checked layer's own items.
        AddGroupedResultsContextMenu(point, _cmsPlot)

        If tbOptions.SelectedIndex = 2 Then
            AddPolylineContextMenu(point, nearDist, _cmsPlot)
        End If

        AddLayerContextMenuItems(nodes, row, col, point, nearDist, _cmsPlot)

        ' The menu is shown only if some section added items.
        If _cmsPlot.Items.Count <> 0 Then
            _cmsPlot.Items.Add("").Visible = False
            _cmsPlot.Show(Me.pic, position)
        End If


    End Sub

    Private Sub AddLayerContextMenuItems(nodes As TreeNodeCollection, ByVal row As Integer, ByVal col As Integer,
                            ByVal point As PointM, ByVal nearDist As Double, cms As ContextMenuStrip)

        ' A depth-first walk. An unchecked node's whole subtree is skipped, because the recursion
        ' happens only inside the Checked test.
        For Each node As TreeNode In nodes

            If node.Checked Then

                Dim layer As Layer = TryCast(node, Layer)
                If layer IsNot Nothing Then
                    ' While editing, only the layer being edited adds its items.
                    If (Not IsEditing) OrElse Object.ReferenceEquals(Editor.ActiveLayer, layer) Then
                        layer.RightClickContextMenuStripItems(row, col, point, nearDist, cms)
                    End If
                End If

                AddLayerContextMenuItems(node.Nodes, row, col, point, nearDist, cms)

            End If

        Next

        ' This runs at the end of every call, nested ones included, so once per checked node with
        ' a recursive call plus once for the top call.
        Me.RefreshPlot(True)

    End Sub

    Public Function GetAllCheckedDynamicMaps() As List(Of RASResultsMap)
        ' Dynamic-surface maps whose node and all ancestors are checked, in the tree's pre-order.
        Return GetAllNodes.OfType(Of RASResultsMap).Where(Function(n) n.OutputMode = OutputModes.DynamicSurface AndAlso n.CheckedAllTheWayUp).ToList

    End Function
    Public Function GetAllDynamicMaps() As List(Of RASResultsMap)
        Return GetAllNodes.OfType(Of RASResultsMap).Where(Function(n) n.OutputMode = OutputModes.DynamicSurface).ToList

    End Function

    Public Function GetAllCheckedTerrains() As List(Of TerrainLayer)
        Return GetAllNodes.OfType(Of TerrainLayer).Where(Function(n) n.CheckedAllTheWayUp).ToList

    End Function

    Public Function GetAllCheckedResults() As List(Of RASResults)
        Return GetAllNodes.OfType(Of RASResults).Where(Function(n) n.CheckedAllTheWayUp).ToList

    End Function

    Private Sub AddPolylineContextMenu(point As PointM, nearDistance As Double, cms As ContextMenuStrip)

        ' Checked maps are gathered once and shared by every nearby line.
        Dim checkedMAps As List(Of RASResultsMap) = GetAllCheckedDynamicMaps()

        For i As Integer = 0 To _profileLines.FeatureCount - 1

            Dim pline As PolyLine = _profileLines(i)

            ' Every profile line within nearDistance adds its own titled section, so overlapping
            ' lines each get a full set of plot entries.
            If pline.DistanceToPoint(point) <= nearDistance Then

                Dim lineName As String = _profileLines.GetFeatureName(i)
                cms.AddTitle("Profile Line: '" & lineName & "'")
                AddPolylineContextMenu(pline, lineName, cms, checkedMAps)

            End If

        Next

    End Sub

    ''' <summary>
    ''' checkedMaps is computed here when the caller doesn't pass it. The lists captured by the menu
    ''' handlers are taken when the menu is built, so a later click plots what was checked at that
    ''' moment.
    ''' </summary>
    Public Sub AddPolylineContextMenu(pline As PolyLine, lineName As String, cms As ContextMenuStrip, Optional checkedMaps As List(Of RASResultsMap) = Nothing)

        If checkedMaps Is Nothing Then
            checkedMaps = GetAllCheckedDynamicMaps()
        End If

        Dim mnuPlot As New ToolStripMenuItem("  Plot Profile", My.Resources.ProfilePlot16)
        cms.Items.Add(mnuPlot)

        Dim mnuPlotTS As New ToolStripMenuItem("  Plot Time Series", My.Resources.PlotHydrograph_16)
        cms.Items.Add(mnuPlotTS)


        Dim checkedTerrains As List(Of TerrainLayer) = GetAllCheckedTerrains()
        If checkedTerrains.Count > 0 Then
            'Profile vs. Terrain
            mnuPlot.DropDownItems.Add("Terrain", Nothing, Sub()

                                                              Dim terrains As IEnumerable(Of TerrainLayer) = checkedTerrains

                                                              plotProfile(terrains, Me.Raster, pline, MapTypes.Elevation, lineName)

                                                          End Sub)

        End If

        For Each maptype As MapTypes In MapTypes.UnsteadyTypes

            ' Each iteration copies its map type into mt and builds its own filtered list, so each
            ' handler plots only the maps of its own type.
            Dim mt As MapTypes = maptype
            Dim checkedMapsThisType As List(Of RASResultsMap) = checkedMaps.Where(Function(m) m.MapType Is mt).ToList
            If checkedMapsThisType.Count = 0 Then Continue For

            mnuPlot.DropDownItems.Add(mt.DefaultLayerName, Nothing, Sub()

                                                                        Dim rasmaps As IEnumerable(Of RASResultsMap) = checkedMapsThisType
                                                                        plotProfile(rasmaps, Me.Raster, pline, mt, lineName)

                                                                    End Sub)

        Next


        ' The first checked Elevation or Velocity map is used. The entry appears even when no
        ' terrain is checked.
        Dim vAgainstTerrainMap As RASResultsMap = checkedMaps.FirstOrDefault(Function(m) m.MapType Is MapTypes.Elevation OrElse m.MapType Is MapTypes.Velocity)

        If vAgainstTerrainMap IsNot Nothing Then
            mnuPlot.DropDownItems.Add("Velocity against Terrain", Nothing, Sub()

                                                                               Dim terr As List(Of TerrainLayer) = checkedTerrains
                                                                               Dim velocityMap As RASResultsMap = vAgainstTerrainMap
                                                                               plotVelocityVersusTerrain(terr, velocityMap, Me.Raster, pline, lineName)
                                                                           End Sub)
        End If

        ' Only results whose geometry has at least one 2D flow area can give flow, volume or
        ' rating time series; otherwise a disabled placeholder explains why.
        Dim activeResults As List(Of RASResults) = GetAllCheckedResults.Where(Function(res) res.Geometry.D2FlowArea.FeatureCount > 0).ToList

        If activeResults.Count > 0 Then
            mnuPlotTS.DropDownItems.Add("Flow", Nothing, Sub()

                                                             Dim results As List(Of RASResults) = activeResults
                                                             plotProfileBoundaryFluxes(results, pline, lineName, True)

                                                         End Sub)

            mnuPlotTS.DropDownItems.Add("Volume Accumulation", Nothing, Sub()

                                                                            Dim results As List(Of RASResults) = activeResults
                                                                            plotProfileBoundaryFluxes(results, pline, lineName, False)

                                                                        End Sub)
            mnuPlotTS.DropDownItems.Add("Rating Curve (Beta, 2D only))", Nothing, Sub()

                                                                                      Dim results As List(Of RASResults) = activeResults
                                                                                      plotRatingCurve(results, pline, lineName, False)

                                                                                  End Sub)

        Else
            mnuPlotTS.DropDownItems.Add("[No Enabled Results with 2D Flow Areas]").Enabled = False
        End If

        If SharedData.DebugMode Then

            ' In debug mode the Arbitrary2D entry is always added, disabled when no such map is
            ' checked.
            Dim a2dMaps As List(Of RASResultsMap) = checkedMaps.Where(Function(m) m.MapType Is MapTypes.Arbitrary2D).ToList
            Dim mt As MapTypes = MapTypes.Arbitrary2D
            Dim layerName As String = mt.DefaultLayerName
            If a2dMaps.Count = 0 Then
                mnuPlot.DropDownItems.Add(layerName, Nothing, Nothing).Enabled = False
            Else
                mnuPlot.DropDownItems.Add(layerName, Nothing, Sub()

                                                                  Dim rasmaps As IEnumerable(Of RASResultsMap) = a2dMaps
                                                                  plotProfile(rasmaps, Me.Raster, pline, mt, lineName)

                                                              End Sub)
            End If

        End If

        ' Because of that always-added entry, this placeholder appears only outside debug mode.
        If mnuPlot.DropDownItems.Count = 0 Then
            mnuPlot.DropDownItems.Add("[No Enabled Maps with Profiles]").Enabled = False
        End If

    End Sub

    ''' <summary>The profile plots offered on a polyline's context menu, drawn by the line plotter.</summary>
    Private Sub plotProfile(terrains As IEnumerable(Of TerrainLayer), raster As RasterM, pline As Polyline, mapType As MapTypes, lineName As String)
        Oxy.LinePlotter.PlotTerrain(pline, terrains.ToList, lineName)
    End Sub

    ''' <summary>
    ''' Chosen by overload resolution when the sequence holds results maps rather than terrains.
    ''' </summary>
    Private Sub plotProfile(maps As IEnumerable(Of RASResultsMap), raster As RasterM, pline As Polyline, mapType As MapTypes, lineName As String)
        Oxy.LinePlotter.PlotGeneric(pline, maps.ToList, lineName)
    End Sub

    ''' <summary>The water surface along the line, coloured beneath by velocity, over the terrain profiles.</summary>
    Private Sub plotVelocityVersusTerrain(terrains As List(Of TerrainLayer), map As RASResultsMap, raster As RasterM, pline As Polyline, lineName As String)
        Oxy.LinePlotter.LaunchWSELAgainstOther(pline, map, MapTypes.Velocity, lineName)
    End Sub

    ''' <summary>Flow across the line when isFlow is True, else the volume accumulated across it.</summary>
    Private Sub plotProfileBoundaryFluxes(results As List(Of RASResults), pline As Polyline, lineName As String, isFlow As Boolean)
        If isFlow Then
            Oxy.LinePlotter.PlotFlowTimeSeries(pline, results, lineName)
        Else
            Oxy.LinePlotter.PlotVolumeAccumulationTimeSeries(pline, results, lineName)
        End If
    End Sub

    Private Sub plotRatingCurve(results As List(Of RASResults), pline As Polyline, lineName As String, isFlow As Boolean)
        Oxy.LinePlotter.PlotRatingCurveTimeSeries(pline, results, lineName)
    End Sub

    Private Sub plotMapTimeSeries(maps As List(Of RASResultsMap), mapType As MapTypes, raster As RasterM, point As PointM)
        ' Plots the time series at the clicked point from all the given maps together.
        RASResultsMap.ParseMultipleUnsteadyResults(maps, point)
    End Sub

    ''' <summary>
    ''' Plots the results time series of one feature of a reference line, reference point,
    ''' initial condition point or pump station layer, one window for each unit (stage, flow...).
    ''' </summary>
    Public Sub PlotHydrograph(results As RASResults, layer As FeatureLayer, fid As Integer)
        Dim tsvs As List(Of TimeSeriesVariable) = Nothing
        If TypeOf layer Is RasReferenceLines Then
            tsvs = DirectCast(layer, RasReferenceLines).ReadRL(fid)
        ElseIf TypeOf layer Is RASReferencePoints Then
            tsvs = DirectCast(layer, RASReferencePoints).ReadRP(fid)
        ElseIf TypeOf layer Is RASInitialConditionsPoints Then
            tsvs = DirectCast(layer, RASInitialConditionsPoints).ReadICP(fid)
        ElseIf TypeOf layer Is PumpStationLayer Then
            tsvs = DirectCast(layer, PumpStationLayer).ReadPS(fid)
        End If

        Dim featureName As String = layer.GetFeatureName(fid)
        ' An unrecognised layer type leaves tsvs as Nothing, which counts as an empty list; series
        ' that are null or empty are dropped before deciding whether anything can be plotted.
        Dim plotted = If(tsvs, New List(Of TimeSeriesVariable)).Where(Function(tsv) Not tsv.TimeSeries.IsNullOrEmpty).ToList
        If plotted.Count = 0 Then
            MessageBox.Show("No time series results were found for " & featureName.InSingleQuotes & ".", "Hydrographs")
            Return
        End If

        ' One window per unit. Example: stage, flow and flow variables give two windows, one with
        ' one line and one with two. Every variable uses the results' profile date times as its x
        ' values.
        For Each unitGroup In plotted.GroupBy(Function(tsv) tsv.Units)
            Dim vars = unitGroup.ToList
            Dim dates As New List(Of IList(Of DateTime))
            For Each tsv In vars
                dates.Add(results.ProfileDateTimes)
            Next
            Dim plotter As New PlotTimeSeries(featureName & " (" & results.Name & ")", Me)
            Oxy.OxyPlotExtensionMethods.SetMultiTimeSeries(plotter, vars.Select(Function(tsv) tsv.VariableName).ToList, String.Join(", ", vars.Select(Function(tsv) tsv.VariableName)), unitGroup.Key, dates, vars.Select(Function(tsv) tsv.TimeSeries).ToList)
            plotter.Show()
        Next
    End Sub

    Private Sub AddGroupedResultsContextMenu(point As PointM, cms As ContextMenuStrip)
        ' The section is left out when no checked dynamic map is of a time-series type.
        If Me.ActiveMapTimeSeriesPlotsCount = 0 Then Exit Sub

        cms.AddTitle("All Enabled Results")

        AddActiveMapTimeSeriesPlots(point, cms)

    End Sub


    Public Sub AddActiveMapTimeSeriesPlots(point As PointM, cms As ContextMenuStrip)

        Dim checkedMAps As List(Of RASResultsMap) = GetAllCheckedDynamicMaps()

        Dim rootPlotTS As ToolStripMenuItem = cms.Items.Add("  Plot Time Series", My.Resources.PlotHydrograph_16)

        For Each maptype In MapTypes.TimeSeriesPlotTypes

            Dim mt As MapTypes = maptype
            Dim checkedMapsThisType As List(Of RASResultsMap) = checkedMaps.Where(Function(m) m.MapType Is mt).ToList
            Dim layerName As String = mt.DefaultLayerName
            ' Types with no checked map are still listed, disabled and with a suffix, so the user
            ' can see what could be plotted.
            If checkedMapsThisType.Count = 0 Then
                layerName &= " [No Enabled Maps with Profiles]"
                rootPlotTS.DropDownItems.Add(layerName, Nothing, Nothing).Enabled = False
            Else
                rootPlotTS.DropDownItems.Add(layerName, Nothing, Sub()

                                                                     Dim maps As List(Of RASResultsMap) = checkedMapsThisType
                                                                     plotMapTimeSeries(maps, maptype, Me.Raster, point)

                                                                 End Sub)
            End If


        Next

    End Sub

    ''' <summary>
    ''' Counts maps, not types. Example: two checked depth maps and one velocity map give 3; zero
    ''' means nothing to offer.
    ''' </summary>
    Public Function ActiveMapTimeSeriesPlotsCount() As Integer

        Dim checkedMAps As List(Of RASResultsMap) = GetAllCheckedDynamicMaps()
        Dim ttlCount As Integer = 0

        For Each maptype In MapTypes.TimeSeriesPlotTypes

            Dim mt As MapTypes = maptype
            Dim checkedMapsThisType As List(Of RASResultsMap) = checkedMaps.Where(Function(m) m.MapType Is mt).ToList
            ttlCount += checkedMapsThisType.Count

        Next

        Return ttlCount

    End Function

    ''' <summary>
    ''' Flattens the whole tree in pre-order: each parent comes before its children, and siblings
    ''' keep their tree order.
    ''' </summary>
    Private Function GetAllNodes() As List(Of TreeNode)
        Dim nodes As New List(Of TreeNode)

        For Each node As TreeNode In Me.tvw.Nodes
            nodes.AddRange(GetSubNodes(node))
        Next

        Return nodes

    End Function

    ''' <summary>
    ''' Only descendants are returned, not the node itself; a leaf gives an empty list.
    ''' </summary>
    Private Function GetStrictSubNodes(node As TreeNode) As List(Of TreeNode)
        Dim nodes As New List(Of TreeNode)
        If node.Nodes.Count = 0 Then Return nodes

        For Each subnode As TreeNode In node.Nodes
            nodes.AddRange(GetSubNodes(subnode))
        Next
        Return nodes
    End Function

    ''' <summary>
    ''' The node itself comes first, followed by all its descendants in pre-order.
    ''' </summary>
    Private Function GetSubNodes(node As TreeNode) As List(Of TreeNode)
        Dim nodes As New List(Of TreeNode)

        nodes.Add(node)

        If node.Nodes.Count = 0 Then Return nodes

        For Each subnode As TreeNode In node.Nodes
            nodes.AddRange(GetSubNodes(subnode))
        Next

        Return nodes

    End Function

    Private Function GetCheckedSubNodes(ByVal node As TreeNode) As List(Of TreeNode)

        Dim nodes As New List(Of TreeNode)

        ' The check covers the node's own ancestor chain, so the first node that fails it prunes
        ' its whole subtree.
        If Not node.CheckedAllTheWayUp Then Return nodes

        nodes.Add(node)

        If node.Nodes.Count = 0 Then Return nodes

        For Each subnode As TreeNode In node.Nodes
            nodes.AddRange(GetCheckedSubNodes(subnode))
        Next

        Return nodes

    End Function

#End Region

#Region "Edit Layers"

#End Region

End Class
