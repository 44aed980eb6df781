Imports System.Windows.Forms

Imports Utility
Imports Utility.Geometry

Imports RasMapperLib.EditLayers.EditOperations
Imports RasMapperLib.Extensions

Namespace EditLayers

    Public MustInherit Class FeatureEditor

        Private _CanAddNewFeatures As Boolean = True
        Private _CanEditExistingFeatures As Boolean = True

        Private ReadOnly _ftLayer As FeatureLayer
        Protected ReadOnly _editorToolBar As FeatureEditorToolbar

        ''' <summary>
        ''' Undo and redo stacks are changed only by PushUndo, TryUndo, TryRedo and
        ''' ClearUndoRedoStack.
        ''' </summary>
        Private ReadOnly _undoOperations As New Stack(Of EditOperation)
        Private ReadOnly _redoOperations As New Stack(Of EditOperation)

        ''' <summary>
        ''' Set only between MouseDown and MouseUp while a left-button action has control.
        ''' </summary>
        Private _transformer As Transform = Nothing
        Private _didDoubleClick As Boolean = False

        ''' <summary>
        ''' Stays Nothing until the first mouse move or press.
        ''' </summary>
        Protected _mouseAction As MouseHoverAction

        '' We can supress redrawing from the feature changed event
        '' if we know for example that the underlying feature layer is going
        '' to be deleted. In these cases all the redrawing is wasted. The
        '' trick here is to call SupressFeatureChangedRedraw(true/false) when
        '' you want to start and stop supressing redraws.
        '' If SupressRedraw is 0 then we aren't supressing.
        Private _supressRedrawCount As Integer = 0

        '' In some cases (unfortunately) we may click a layer to trigger
        '' a redraw, but the click action should not cause an edit crosshair
        '' to be drawn, so the FeatureChanged event sometimes needs
        '' to be ignored/supressed. By incrementing this count as needed
        '' we can temporarily ignore the event.
        Private _supressFtChangedEventCount As Integer = 0

        '' Global Shared count for disabling the flicker that occurs
        '' when a feature is being drawn and we temporarily hit a shared
        '' redraw statement inside this class.
        Private Shared _globalSupressRedrawCount As Integer = 0

        Public MustOverride ReadOnly Property [Type]() As System.Type

#Region " Methods to override "

        ' Editors are written against a Graphics or an IGraphics; each form hands on to the other,
        ' so every concrete editor overrides one form of each overlay.
        Protected Overridable Overloads Sub RenderInsertionOverlay(raster As RasterM, g As System.Drawing.Graphics)
            RenderInsertionOverlay(raster, CType(g, Geospatial.Rendering.IGraphics))
        End Sub
        Protected Overridable Overloads Sub RenderInsertionOverlay(raster As RasterM, g As Geospatial.Rendering.IGraphics)
            RenderInsertionOverlay(raster, CType(g, System.Drawing.Graphics))
        End Sub
        Protected Overridable Overloads Sub RenderMovementOverlay(raster As RasterM, g As System.Drawing.Graphics)
            RenderMovementOverlay(raster, CType(g, Geospatial.Rendering.IGraphics))
        End Sub
        Protected Overridable Overloads Sub RenderMovementOverlay(raster As RasterM, g As Geospatial.Rendering.IGraphics)
            RenderMovementOverlay(raster, CType(g, System.Drawing.Graphics))
        End Sub
        Protected Overridable Overloads Sub RenderAddNewOverlay(raster As RasterM, g As System.Drawing.Graphics)
            RenderAddNewOverlay(raster, CType(g, Geospatial.Rendering.IGraphics))
        End Sub
        Protected Overridable Overloads Sub RenderAddNewOverlay(raster As RasterM, g As Geospatial.Rendering.IGraphics)
            RenderAddNewOverlay(raster, CType(g, System.Drawing.Graphics))
        End Sub

#End Region

        ''' <summary>
        ''' True if we are allowed to add new features to the layer
        ''' </summary>
        Public Overridable ReadOnly Property CanAddNewFeatures As Boolean
            Get
                Return _CanAddNewFeatures
            End Get
        End Property

        ''' <summary>
        ''' True if we are allowed to edit existing features
        ''' </summary>
        Public Overridable ReadOnly Property CanEditExistingFeatures As Boolean
            Get
                Return _CanEditExistingFeatures
            End Get
        End Property

        Protected ReadOnly Property Transformer() As Transform
            Get
                Return _transformer
            End Get
        End Property

        ''' <summary>
        ''' Handles all of the mouse hoving. This is used
        ''' to track if we are moving a feature, adding a new
        ''' feature, etc.
        ''' </summary>
        Protected ReadOnly Property MouseAction() As MouseHoverAction
            Get
                Return _mouseAction
            End Get
        End Property

        ''' <summary>
        ''' True if the feature editor has control of the mouse. I.e.
        ''' it is in the midst of adding a new point, vertex, translating
        ''' a point, etc.
        ''' </summary>
        Public ReadOnly Property HasControl() As Boolean
            Get
                Return _mouseAction IsNot Nothing AndAlso _mouseAction.HasControl
            End Get
        End Property

        ''' <summary>
        ''' Returns the layer this editor was created for.
        ''' </summary>
        Public ReadOnly Property OriginalLayer() As Layer
            Get
                Return _ftLayer
            End Get
        End Property

        ''' <summary>
        ''' Layer that we are currently editing
        ''' </summary>
        Public ReadOnly Property ActiveLayer() As FeatureLayer
            Get
                Return _ftLayer
            End Get
        End Property

        Protected Sub New(fLayer As FeatureLayer)
            Me._ftLayer = fLayer
            ' The toolbar is captured once, so the mode checks always use the toolbar that was
            ' active when the editor was built.
            Me._editorToolBar = SharedData.RasMapper.GetActiveEditorToolbar()
            ' This handler stays attached until CloseWithoutSaving or SaveAndClose removes it.
            AddHandler Me._ftLayer.FeatureChanged, AddressOf FeatureChangedHandler
        End Sub

        ''' <summary>
        ''' Notify me when we've just been activated as being the current open editor
        ''' </summary>
        Public Overridable Sub NotifyActivated()

        End Sub

        ''' <summary>
        ''' Notify me when we've just been deactivated as being the current open editor
        ''' </summary>
        Public Overridable Sub NotifyDeactivated()
            ' The open feature is closed directly here, without the closing hooks and undo
            ' handling in FeatureClosedInternal.
            Dim curFt = Me._ftLayer.SelectedFeatures.GetFirstOpenFeature()
            If curFt IsNot Nothing Then
                '' Open feature was closed because user closed the editor
                curFt.CloseFeature()
            End If
        End Sub

        ''' <summary>
        ''' Call this to close the editor without saving.
        ''' </summary>
        Public Sub CloseWithoutSaving()
            '' Stop listening to the layer and invoke any other cleanup.
            RemoveHandler Me._ftLayer.FeatureChanged, AddressOf FeatureChangedHandler
            Me.OnFeatureEditorClosing()
        End Sub

        ''' <summary>
        ''' Call this to save and then close the editor.
        ''' </summary>
        Public Sub SaveAndClose()
            RemoveHandler Me._ftLayer.FeatureChanged, AddressOf FeatureChangedHandler

            Me.OnFeatureEditorSaving()
            Me._ftLayer.EnsureAllFeaturesImmutable()
            Me._ftLayer.Save()

            '' Clean up remaining items
            Me.CloseWithoutSaving()
        End Sub

        Protected Overridable Sub OnFeatureEditorClosing()
        End Sub

        Protected Overridable Sub OnFeatureEditorSaving()
        End Sub

        Public Class CustomEditAction
            Public Image As System.Drawing.Image
            Public ToolTipText As String
            Public Callback As System.Action

            Public Sub New(img As System.Drawing.Image, tooltip As String, callback As System.Action)
                Me.Image = img
                Me.ToolTipText = tooltip
                Me.Callback = callback
            End Sub
        End Class

        ''' <summary>
        ''' Returns a list of RibbonItems that will be inserted into the editing toolbar
        ''' </summary>
        Public Overridable Function GetCustomActions() As List(Of CustomEditAction)
            '' Our return item. It's simply an image, tooltip text, and callback
            '' Override body can add anything they want here to the internal items list.
            Dim items As New List(Of CustomEditAction)
            Return items
        End Function

        Protected Function UniqueName(ParamArray args() As String) As String
            ' For example, UniqueName("a", "b") returns "a|b".
            Return String.Join("|", args)
        End Function


        ''' <summary>
        ''' A message is shown and False returned at the first missing piece. The output argument is
        ''' assigned only once the lookup reaches the editor cast.
        ''' </summary>
        Protected Function TryGetMeshPerimEditorPopup(ByRef meshPerimEditor As MeshPerimeterEditor) As Boolean
            Dim igeomLayer As IGeometryLayer = TryCast(Me._ftLayer, IGeometryLayer)
            If igeomLayer Is Nothing Then
                MessageBox.Show("Current editor isn't of type IGeometryLayer")
                Return False
            End If
            Dim meshPerimLayer As MeshPerimeterLayer = igeomLayer.Geometry.MeshPerimeters
            If meshPerimLayer Is Nothing Then
                MessageBox.Show("Error - no MeshPerimeterLayer found.")
                Return False
            End If
            meshPerimEditor = TryCast(meshPerimLayer.FeatureEditor, MeshPerimeterEditor)
            If meshPerimEditor Is Nothing Then
                MessageBox.Show("Error generating points - no MeshPerimeterEditor found.")
                Return False
            End If
            Return True
        End Function

        Protected Function TryGetMeshRegionEditorPopup(ByRef meshRegionEditor As MeshRegionEditor) As Boolean
            Dim igeomLayer As IGeometryLayer = TryCast(Me._ftLayer, IGeometryLayer)
            If igeomLayer Is Nothing Then
                MessageBox.Show("Current editor isn't of type IGeometryLayer")
                Return False
            End If
            Dim meshRegionLayer As MeshRegionLayer = igeomLayer.Geometry.MeshRegions
            If meshRegionLayer Is Nothing Then
                MessageBox.Show("Error - no MeshRegionLayer found.")
                Return False
            End If
            meshRegionEditor = TryCast(meshRegionLayer.FeatureEditor, MeshRegionEditor)
            If meshRegionEditor Is Nothing Then
                MessageBox.Show("Error generating points - no MeshRegionEditor found.")
                Return False
            End If
            Return True
        End Function

        Protected Function TryGetMeshBreaklineEditorPopup(ByRef meshBlineEditor As BreaklineEditor) As Boolean
            Dim igeomLayer As IGeometryLayer = TryCast(Me._ftLayer, IGeometryLayer)
            If igeomLayer Is Nothing Then
                MessageBox.Show("Current editor isn't of type IGeometryLayer")
                Return False
            End If
            Dim meshBlineLayer As RASBreakLines = igeomLayer.Geometry.BreakLines
            If meshBlineLayer Is Nothing Then
                MessageBox.Show("Error - no RASBreakLines found.")
                Return False
            End If
            meshBlineEditor = TryCast(meshBlineLayer.FeatureEditor, BreaklineEditor)
            If meshBlineEditor Is Nothing Then
                MessageBox.Show("Error generating points - no BreaklineEditor found.")
                Return False
            End If
            Return True
        End Function

        Protected Function TryGetMeshPointsEditorPopup(ByRef meshPointEditor As MeshPointEditor) As Boolean
            Dim igeomLayer As IGeometryLayer = TryCast(Me._ftLayer, IGeometryLayer)
            If igeomLayer Is Nothing Then
                MessageBox.Show("Current editor isn't of type IGeometryLayer")
                Return False
            End If
            Dim meshPointLayer As MeshPointLayer = igeomLayer.Geometry.MeshPoints
            If meshPointLayer Is Nothing Then
                MessageBox.Show("Error - no MeshPointLayer found.")
                Return False
            End If
            meshPointEditor = TryCast(meshPointLayer.FeatureEditor, MeshPointEditor)
            If meshPointEditor Is Nothing Then
                MessageBox.Show("Error generating points - no MeshPointEditor found.")
                Return False
            End If
            Return True
        End Function

        '' Generic rendering method
        ''' <summary>
        ''' Returns the hover state whose overlay was drawn, or None when nothing was drawn.
        ''' </summary>
        Public Overridable Function RenderOverlay(plot As Plot, g As Geospatial.Rendering.IGraphics) As MouseHoverState
            ' Nothing is drawn until a hover state other than None exists.
            If Me._mouseAction Is Nothing OrElse Me._mouseAction.State = MouseHoverState.None Then
                Return MouseHoverState.None
            End If
            Dim raster As RasterM = plot.Raster

            If Me._mouseAction.State = MouseHoverState.Insert Then
                RenderInsertionOverlay(raster, g)
            ElseIf Me._mouseAction.State = MouseHoverState.Move Then
                RenderMovementOverlay(raster, g)
            ElseIf Me._mouseAction.State = MouseHoverState.AddNew Then
                RenderAddNewOverlay(raster, g)
            Else
                Return MouseHoverState.None
            End If
            Return Me._mouseAction.State
        End Function

        ''' <summary>
        ''' The cursor GetMouseAction shows for a hover state: AddNew and Insert have their own
        ''' cursors, a move shows the hand.
        ''' </summary>
        Protected Function GetDesiredCursorBasedOnMouseHoverAction(action As MouseHoverAction) As Cursor
            Select Case action.State
                Case MouseHoverState.AddNew
                    Return RASMapper.ActionCursors.AddNew
                Case MouseHoverState.Insert
                    Return RASMapper.ActionCursors.Insert
                Case MouseHoverState.Move
                    Return Cursors.Hand
            End Select
            Return Cursors.Default
        End Function

        ''' <summary>
        ''' While a drag has control, MouseMove shows the hand cursor unless an editor (one with
        ''' its own drag cursors) returns False.
        ''' </summary>
        Protected Overridable Function ThisEditorShouldForceHandCursorWhenNotHand() As Boolean
            Return True
        End Function

        Public Overridable Sub RenderSelectedFeatureOptions(raster As RasterM, g As System.Drawing.Graphics)
            '' Generic function not needed for most
        End Sub

        Protected Sub RenderMouseSegmentInsertion(raster As RasterM, g As System.Drawing.Graphics)
            Dim seg = Me._mouseAction.InsertSegment
            Dim pt = Me._mouseAction.InitialPoint
            If Me._transformer IsNot Nothing Then
                ' The pending drag translation is applied so the insertion preview follows the
                ' cursor.
                Me._transformer.TransformPointM(pt)
            End If

            Dim actionSymb As Symbology = Me._ftLayer.Symbology.GetActionSymbology()

            '' Draw two new segments
            Dim newSeg1 = New SegmentM(seg.A, pt)
            Dim newSeg2 = New SegmentM(seg.B, pt)
            newSeg1.PlotGraphic(raster, g, actionSymb)
            newSeg2.PlotGraphic(raster, g, actionSymb)
            pt.PlotGraphic(raster, g, actionSymb)
        End Sub

        Public Overridable Property ForceRedrawWhenFeatureOpen As Boolean = False

        Private Sub InvalidateBitmaps(Optional forceRedraw As Boolean = False)
            ' Unless forced, the redraw is skipped while any selected feature is open.
            If Not Me.ForceRedrawWhenFeatureOpen AndAlso Not forceRedraw Then
                '' We normally want to invalidate only if a features isn't open
                If Me._ftLayer.SelectedFeatures.HasOpenedFeature() Then
                    Return
                End If
            End If

            Dim mapper = SharedData.RasMapper
            mapper.PlotLayers(Nothing)
        End Sub

        Protected ReadOnly Property ActionSymbology() As Symbology
            Get
                Return Me.ActiveLayer.Symbology.GetActionSymbology()
            End Get
        End Property

        Protected ReadOnly Property SelectionSymbology() As Symbology
            Get
                Return Me.ActiveLayer.Symbology.GetSelectedSymbology()
            End Get
        End Property

        Public Function MouseMove(raster As RasterM, sender As Object, e As MouseEventArgs) As Boolean
            Dim loc = e.Location
            Dim pt = raster.CellCenter(loc)

            ' While the left button drags with control held, the hover state stays as it was set
            ' on MouseDown and only the preview translation is updated. Moving without the left
            ' button recomputes the hover and so drops control.
            If Me._mouseAction IsNot Nothing AndAlso Me._mouseAction.HasControl AndAlso e.Button = MouseButtons.Left Then
                '' Moving already selected point(s)
                Dim delta = pt.Subtract(Me._mouseAction.InitialPoint)

                ' The translation is the offset from the press point, for example a press at (100,
                ' 200) and a cursor at (103, 198) gives Translate(3, -2). The overlay renderers
                ' read it through Transformer.
                Me._transformer = New Translate(delta.X, delta.Y)
                Dim pic = CType(sender, PictureBox)
                If ThisEditorShouldForceHandCursorWhenNotHand() AndAlso pic.Cursor <> Cursors.Hand Then
                    pic.Cursor = Cursors.Hand
                End If
            Else
                '' Updating the cursor acts and the potentially hovered object or state
                Me._mouseAction = GetMouseAction(pt, raster, sender)
            End If

            ' Returns True for any hover state whose numeric value is nonzero.
            Return CUInt(Me._mouseAction.State) > 0
        End Function

        Public Sub MouseDown(raster As RasterM, sender As Object, e As MouseEventArgs)
            '' NOTE: ActiveLayer should have a valid layer selected at this point

            '' We can do one of 4 options:
            '' 1. we hit a point on an open feature and we start translating a point
            '' 2. We hit a segment on an open feature so we start inserting a vertex
            '' 3. We hand and we hit nothing so we start drawing a feature (Adding a new feature).
            '' 4. We don't have an open feature and we hit an unselected feature and
            ''    we start to translate an entire feature (all points) in the feature.

            Dim pt = raster.CellCenter(e.Location)

            If Me._mouseAction Is Nothing Then
                '' Recalculate it in this case.
                Me._mouseAction = GetMouseAction(pt, raster, sender)
            End If

            If e.Button = MouseButtons.Left Then
                If Me._mouseAction.State = MouseHoverState.None Then
                    '' No Interactivity here....
                    Me._mouseAction.HasControl = False
                    Return
                End If

                '' Enter here for: Move (points/lines/polygons), Insert Vertex, Add New feature
                Me._mouseAction.HasControl = True
                ' The drag delta in MouseUp is measured from this point, so it must be reset on
                ' every left press.
                Me._mouseAction.InitialPoint = pt

                If Me._mouseAction.State = MouseHoverState.Move Then
                    '' 1. Translate Entire Feature
                    '' or 2. Translate Polygon/Polyline vertex

                    '' Select the feature
                    Dim hoveredFt = Me._mouseAction.HoveredFeature
                    If hoveredFt Is Nothing Then
                        Throw New Exception("Mouse-Down has encountered a bad state")
                    End If

                    If hoveredFt.IsOpen Then
                        '' We've opened an active feature for editing, it's vertices on the mouse should now be selected

                        Dim curFt = Me._ftLayer.SelectedFeatures.GetFirstOpenFeature()
                        If curFt Is Nothing OrElse curFt.FID <> hoveredFt.FID Then
                            Throw New Exception("Mouse-Down has encountered a bad state")
                        End If

                        ' The hover built by GetMouseAction for an open feature always has exactly
                        ' one selected vertex. These checks confirm that it refers to the layer's
                        ' open feature.
                        If hoveredFt.Count <> 1 Then
                            Throw New Exception("Mouse-Down has encountered a bad state")
                        End If

                        Dim selectedVertIndex = hoveredFt.SelectedPoints.First()

                        ' Pressing on a vertex that is already selected keeps a multi-vertex
                        ' selection, so the drag moves all selected vertices. Pressing on an
                        ' unselected vertex replaces the selection with that vertex.
                        If Not curFt.Contains(selectedVertIndex) Then
                            '' Cur feature doesn't have this vertex so it's different.
                            curFt.ClearSelection()
                            curFt.SelectPoint(selectedVertIndex)
                        End If
                    Else
                        '' Select the unselected feature
                        Dim fid = hoveredFt.FID
                        ' Likewise, pressing a feature that is already selected keeps the whole
                        ' multi-feature selection for the drag.
                        If Not Me._ftLayer.SelectedFeatures.Contains(fid) Then
                            '' Not contained in the list of selected features is a new Feature to
                            '' be selected.
                            Me._ftLayer.SelectedFeatures.ClearSelection()
                            Me._ftLayer.SelectedFeatures.Add(fid)
                        End If
                    End If
                ElseIf Me._mouseAction.State = MouseHoverState.AddNew Then
                    Dim curFt = Me._ftLayer.SelectedFeatures.GetFirstOpenFeature()
                    If curFt Is Nothing Then
                        '' I'm not sure there is a major difference here if we have
                        '' multiple selected features in this SelectedFeature object
                        '' I think to be safe we should clear the selection.
                        Me._ftLayer.SelectedFeatures.ClearSelection()
                    Else
                        curFt.ClearSelection()
                    End If
                ElseIf Me._mouseAction.State = MouseHoverState.Insert Then
                    '' Add vertex to polyline of polygon (3).

                    '' Reset the mouse-action, inserting a new vertex
                    '' Simply tell the current feature to insert a vertex where the
                    '' mouse location is, and to deselect and other vertices that
                    '' may be currently selected (typically is just one point if we're inserting).
                    Dim curFt = Me._ftLayer.SelectedFeatures.GetFirstOpenFeature()
                    If curFt Is Nothing Then
                        '' This is presence of open feature is required for insertion
                        Throw New Exception("We shouldn't be in insert mode if we don't have an open feature")
                    End If
                    curFt.ClearSelection()
                End If

                ' A zero translation makes the overlays draw at the press position until the first
                ' mouse move.
                Me._transformer = New Translate(0.0, 0.0)
            End If
        End Sub

        '' Returns True if a change was made, false if not.
        Public Function MouseUp(raster As RasterM, sender As Object, e As MouseEventArgs) As Boolean
            Dim sw As New Stopwatch
            sw.Start()

            Dim debugEdit As Boolean = SharedData.DebugEditingTools

            ' In Windows Forms the second click of a double-click raises MouseDoubleClick before
            ' its MouseUp. This flag makes that one MouseUp do nothing, so it does not add or move
            ' a point a second time.
            If Me._didDoubleClick Then
                '' Ignore just this one message as the mouse up from the
                '' double-click
                Me._didDoubleClick = False
                Return False
            End If

            If Me._mouseAction Is Nothing OrElse Not Me._mouseAction.HasControl Then
                Return False
            End If

            Dim pt = raster.CellCenter(e.Location)
            ' The snap hook runs before Z and M are cleared, so any Z or M a subclass sets there
            ' is discarded.
            pt = Me.ModifyMouseUpPosition(pt, raster)
            '' We don't support linear-referencing or measurement of any kind for polygons and polylines
            '' and we've decided that we aren't going to track Z?
            pt.Z = Double.NaN
            pt.M = Double.NaN

            Dim success As Boolean = True

            '' We're finishing an Add or translate here
            '' so we're expected to at least have a valid InitialPoint
            If Me._mouseAction.State = MouseHoverState.AddNew Then
                Dim hoF = Me._ftLayer.SelectedFeatures.GetFirstOpenFeature()
                If hoF Is Nothing Then
                    '' No open feature yet, we have a new one.
                    success = Me.AddNewFeature(raster, pt, True)
                Else
                    success = Me.AddPointToFeature(raster, hoF, pt, True)

                    ' AddPointToFeature returns False when the new point lands within the
                    ' near-point tolerance of the last vertex. Clicking twice in nearly the same
                    ' spot therefore ends the feature instead of adding a duplicate vertex.
                    If Not success Then
                        '' Tolerance check failed, close the current feature
                        Me.FinishActiveFeature()
                    End If
                End If
            ElseIf Me._mouseAction.State = MouseHoverState.Insert Then
                '' Inserting new point on existing feature

                Dim hoF = Me._ftLayer.SelectedFeatures.GetFirstOpenFeature()
                If hoF Is Nothing Then
                    '' We shouldn't get this
                    Throw New Exception("We shouldn't be in insert mode")
                End If

                If Me._mouseAction.HoveredFeature Is Nothing OrElse Me._mouseAction.HoveredFeature.SelectedPoints.Count <> 1 Then
                    '' We expect that only one vertex was selected for insertion
                    ''For MouseHoverState.Insert
                    Throw New Exception("Bad Mouse-action state for insertion")
                End If
                '' We are inserting a new point on an existing feature

                '' Only one point is selected for insert. It's currently keep state
                '' on how to proceed with the next step. In other words, it tells
                '' us where to insert the next point.
                Dim selIndex = Me._mouseAction.HoveredFeature.SelectedPoints(0)

                '' Add new vertex to the feature
                Dim edit = New InsertPointOnFeature(Me, hoF, pt, selIndex)

                Me.ExecutePushUndo(edit)

                '' Clear the selection and reselect the inserted point.
                hoF.ClearSelection()
                hoF.SelectPoint(selIndex)

                success = True

            ElseIf Me._mouseAction.State = MouseHoverState.Move Then
                '' Move by amount translation x,y, 
                '' transform to be linear affine transform with rotate, translate, scale
                Dim del = pt.Subtract(Me._mouseAction.InitialPoint)
                Dim hoF = Me._ftLayer.SelectedFeatures.GetFirstOpenFeature()
                ' With an open feature only its selected vertices move. Otherwise every feature in
                ' the layer selection moves by the same delta.
                If hoF IsNot Nothing Then
                    '' Move a single point
                    success = Me.MovePointsOnFeature(raster, del, hoF, True)
                Else
                    '' Move Entire feature
                    success = Me.MoveEntireFeatures(raster, del, Me._ftLayer.SelectedFeatures, True)
                End If
            End If

            ' The hover state is recomputed from scratch here, which drops HasControl and ends the
            ' drag. The transformer is cleared so the overlays stop showing a pending move.
            Me._mouseAction = GetMouseAction(e.Location, raster, sender)
            Me._transformer = Nothing

            sw.Stop()

            Return success
        End Function

        Public Function MouseDoubleClick(raster As RasterM, sender As Object, e As MouseEventArgs) As Boolean
            Me._didDoubleClick = True

            '' e.Clicks is always 2
            If Me._editorToolBar.IsAddNewFeatureMode Then
                '' Closes feature for editing.
                '' All points were added, Close the feature, Push undo for adding feature
                '' Last point of double-click was added on mouse not on mouse-up
                Me.FinishActiveFeature()
            ElseIf Me._editorToolBar.IsEditFeatureMode Then
                Dim hoA = Me._ftLayer.SelectedFeatures.GetFirstOpenFeature()
                If hoA IsNot Nothing Then
                    Me.CloseActiveFeature()
                ElseIf Me._ftLayer.SelectedFeatures.Count = 1 Then
                    '' Open the selected feature and plot it
                    Dim toOpenFt = Me._ftLayer.SelectedFeatures.First()
                    ' A refused feature such as a Point is not opened, but the redraw is still
                    ' forced.
                    If CanOpenFeature(toOpenFt) Then
                        toOpenFt.OpenFeature()
                        Me.OnFeatureOpened(toOpenFt.FID)
                    End If
                    Me.InvalidateBitmaps(True)
                End If
            End If

            Me._mouseAction = GetMouseAction(e.Location, raster, sender)
            Return True
        End Function

        ''' <summary>
        ''' Returns false if we aren't allowed to open the given feature
        ''' </summary>
        ''' <param name="selFt">An instance of SelectedFeature representing the candidate to open</param>
        ''' <returns></returns>
        Protected Overridable Function CanOpenFeature(selFt As SelectedFeature) As Boolean
            '' We don't open this editor in the usual sense for point
            '' so don't open point features.

            If TypeOf Me._ftLayer.Feature(selFt.FID) Is Point Then
                Return False
            End If
            Return True
        End Function

        Public Overridable Function ModifyMouseUpPosition(mousePt As PointM, raster As RasterM) As PointM
            Return mousePt
        End Function

        ''' <summary>
        ''' Determine if we are close enough to hover on segments or points
        ''' or something to activate them.
        ''' </summary>
        ''' <returns></returns>
        Private Function GetMouseAction(loc As System.Drawing.Point, raster As RasterM, sender As Object) As MouseHoverAction
            Return Me.GetMouseAction(raster.CellCenter(loc), raster, sender)
        End Function

        Protected Overridable Function GetMouseAction(pt As PointM, raster As RasterM, sender As Object) As MouseHoverAction
            Dim canAddNew As Boolean = Me.CanAddNewFeatures
            Dim sw As Stopwatch = Stopwatch.StartNew

            Dim ma As New MouseHoverAction()

            '' NOTE: We need to either handle polygons/polylines/and segments here
            '' or do it in a subclass
            Dim tol As Double = SharedData.NearPointTolerance * raster.CellSize
            ma.InitialPoint = pt

            Dim pic = CType(sender, PictureBox)
            Dim curCursor As Cursor = Cursors.Default

            If Me._editorToolBar.IsAddNewFeatureMode Then
                If Me.CanAddNewFeatures Then
                    ma.State = MouseHoverState.AddNew
                    curCursor = RASMapper.ActionCursors.AddNew
                Else
                    ma.State = MouseHoverState.None
                End If
            ElseIf Me._editorToolBar.IsEditFeatureMode Then
                If Me.CanEditExistingFeatures Then
                    Dim curFt As SelectedFeature = Me._ftLayer.SelectedFeatures.GetFirstOpenFeature()
                    If curFt IsNot Nothing Then
                        '' We have an active feature.
                        '' Are we close to a point? a vertice?
                        '' If we are then set the info to "Move a Point"

                        Dim fid As Integer = curFt.FID
                        ' Vertices are tested before segments, so near a vertex the cursor offers
                        ' a move rather than an insertion.
                        Dim pIndex As Integer = Me._ftLayer.SpatialQuerySubfeature(fid, pt, tol)
                        ' This SelectedFeature only describes the hover and is separate from the
                        ' layer's selection. MouseDown uses it to decide which vertex to select.
                        Dim sf As New SelectedFeature(fid)
                        sf.OpenFeature()

                        If pIndex <> -1 Then
                            '' Move point
                            sf.SelectPoint(pIndex)
                            ma.HoveredFeature = sf
                            ma.State = MouseHoverState.Move

                            curCursor = Cursors.Hand
                        Else
                            '' Insert Vertex

                            '' We are going to get a list of all segments that are too close
                            '' to the current point on the feature.
                            '' Allow vertexes to be inserted by hovering on a segment if
                            '' it's the nearest click as compared to the others.
                            Dim ft As Feature = Me._ftLayer.Feature(fid)
                            Dim insSegIndex As Integer
                            If Me.SegmentInsertionCheck(ft, pt, SharedData.NearSegmentTolerance * raster.CellSize, insSegIndex) Then
                                ma.State = MouseHoverState.Insert

                                '' Polyline and polygons, typically.
                                '' We'll let the draw function move transform this by translating it
                                ma.InsertSegment = CType(ft, Polyline).Segment(insSegIndex)

                                '' Now we need the class to render a diff color and we need the
                                '' FeatureEditor to handle this point translation.
                                sf.SelectPoint(insSegIndex + 1)
                                ma.HoveredFeature = sf

                                curCursor = RASMapper.ActionCursors.Insert
                            Else
                                ma.State = MouseHoverState.None
                            End If
                        End If
                    Else
                        '' No active feature, is it on a live feature? If not
                        '' the user pressed down the mouse so he's trying to
                        '' add a new feature at this current point.

                        Dim fid As Integer = Me._ftLayer.SpatialQueryFID(pt, tol)
                        If fid = -1 Then
                            ma.State = MouseHoverState.None
                        Else
                            ma.State = MouseHoverState.Move
                            ma.HoveredFeature = New SelectedFeature(fid)

                            '' Change the mouse to a hand
                            curCursor = Cursors.Hand
                        End If
                    End If
                Else
                    '' Take no action. Cannot edit existing features or modify them.
                    ma.State = MouseHoverState.None
                End If
            End If

            ' The cursor is assigned only when it differs, so hovering does not reset it on every
            ' mouse move.
            If pic.Cursor <> curCursor Then
                pic.Cursor = curCursor
            End If

            sw.Stop()
            Debug.Print("GetMouseAction took " & CStr(sw.ElapsedMilliseconds / 1000) & " seconds to run." & " " & sw.ElapsedMilliseconds & " --- " & pt.ToString)
            Return ma
        End Function


        Public Function PreviewKeyDown(raster As RasterM, sender As Object, e As PreviewKeyDownEventArgs) As Boolean
            If Me._mouseAction Is Nothing Then
                Return False
            End If

            '' important to not do if we are already in an action such as actiong on the mouse.
            If Me._mouseAction.HasControl Then
                Return False
            End If

            '' Editing control stuff
            If e.KeyCode = Keys.Z AndAlso e.Modifiers = Keys.Control Then
                '' Undo
                Return Me.TryUndo()
            ElseIf e.KeyCode = Keys.Y AndAlso e.Modifiers = Keys.Control Then
                '' Redo
                Return Me.TryRedo()
            ElseIf e.KeyCode = Keys.A AndAlso e.Modifiers = Keys.Control Then
                '' Select All
                Me.SelectAll()
                Return True
            ElseIf e.KeyCode = Keys.C AndAlso e.Modifiers = Keys.Control Then
                '' Copy
                Me._ftLayer.CopySelectedFeaturesToSharedDataClipboard()
                ' Copying does not change the layer, so it reports False.
                Return False
            ElseIf e.KeyCode = Keys.V AndAlso e.Modifiers = Keys.Control Then
                '' Paste
                Me.PasteFeaturesFromSharedData()
                Return True
            ElseIf e.KeyCode = Keys.Delete Or e.KeyCode = Keys.D Then
                '' Delete
                Return Me.UserTryDelete()
            ElseIf e.KeyCode = Keys.Tab Then
                '' Toggle addMode / EditMode
                If Me._editorToolBar.IsAddNewFeatureMode Then
                    Me._editorToolBar.SetToEditMode()
                    SharedData.RasMapper.pic.Focus()
                ElseIf Me._editorToolBar.IsEditFeatureMode Then
                    Me._editorToolBar.SetToAddMode()
                    SharedData.RasMapper.pic.Focus()
                End If
            ElseIf e.KeyCode = Keys.Escape Then
                '' Without an open feature, clear the selection. Otherwise close the
                '' open feature or clear its selected points.
                Dim hoA = Me._ftLayer.SelectedFeatures.GetFirstOpenFeature()
                ' Escape acts in this order: it clears a plain selection, closes an open feature
                ' that has no selected points or is in add mode, and otherwise deselects only the
                ' points.
                If hoA Is Nothing Then
                    Me._ftLayer.SelectedFeatures.ClearSelection()
                ElseIf hoA.Count = 0 OrElse Me._editorToolBar.IsAddNewFeatureMode Then
                    '' Escape closes open features
                    Me.FinishActiveFeature()
                Else
                    '' Clear selected points on feature
                    hoA.ClearSelection()
                End If

                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Calls the OnFeatureClosing methods of the derived classes and
        ''' Lazy-pushes the undo record for being closed. Also sets hover
        ''' state back to None.
        ''' </summary>
        ''' <param name="fid"></param>
        Protected Sub FeatureClosedInternal(fid As Integer)

            If TypeOf Me._ftLayer.Feature(fid) Is IEditableFeature Then

                ' When OnFeatureClosing returns False, the feature is removed through an undoable
                ' DeleteFeatures instead of being kept closed. Geometry validation runs only when
                ' the close is accepted.
                If OnFeatureClosing(fid) Then
                    Me.OnFeatureClosed(fid)
                    Me.TryValidateGeometry()
                Else
                    '' Don't allow this feature to be closed
                    Dim ft As New SelectedFeature(fid)
                    ft.OpenFeature()

                    Me.ExecutePushUndo(New DeleteFeatures(Me, ft))
                End If
            End If

            ' The layers are replotted here directly, whatever the redraw suppression counters
            ' hold.
            SharedData.RasMapper.PlotLayers(Nothing)
        End Sub

        ''' <summary>
        ''' Unlike the single-fid overload, this one passes an unopened SelectedFeature to
        ''' DeleteFeatures and validates the geometry once after the loop, whether or not any close
        ''' was refused.
        ''' </summary>
        Protected Sub FeatureClosedInternal(fids As IEnumerable(Of Integer))
            For Each fid In fids
                '' Only allow unclosing of IEditableFeature subclass of feature in a feature editor
                If TypeOf Me._ftLayer.Feature(fid) Is IEditableFeature Then
                    If OnFeatureClosing(fid) Then
                        Me.OnFeatureClosed(fid)
                    Else
                        Me.ExecutePushUndo(New DeleteFeatures(Me, New SelectedFeature(fid)))
                    End If
                End If
            Next

            Me.TryValidateGeometry()

            SharedData.RasMapper.PlotLayers(Nothing)
        End Sub

        Private Sub TryValidateGeometry()
            Dim igeomLayer As IGeometryLayer = TryCast(Me.ActiveLayer, IGeometryLayer)
            If igeomLayer IsNot Nothing Then
                Dim geom As RASGeometry = igeomLayer.Geometry
                ' Validation runs only when geometry error checking is switched on.
                If geom.Errors.Checked Then
                    geom.ValidateGeometry(False)
                End If
            End If
        End Sub

        Protected Overridable Function OnFeatureClosing(fid As Integer) As Boolean
            Return True
        End Function

        Protected Overridable Sub OnFeatureClosed(fid As Integer)
        End Sub

        Public Overridable Sub OnTreeviewLayerRightClicked(cms As System.Windows.Forms.ContextMenuStrip)
            '' First count if there are any features in the clipboard of the correct type
            '' for this layer. If so we create an item to paste those features
            '' onto this layer.
            Dim ftCnt = SharedData.CopiedFeatures.Count
            If ftCnt > 0 Then
                Dim pasteFeaturesValidCount As Integer = 0
                ' Only features whose runtime type equals this editor's Type are counted, so
                ' subclasses of that type do not make the menu item appear. The paste itself adds
                ' every clipboard feature.
                pasteFeaturesValidCount = (From ft As Feature In SharedData.CopiedFeatures
                                           Where ft.GetType() Is Me.Type).Count()
                If pasteFeaturesValidCount > 0 Then
                    Dim pasteItem As New System.Windows.Forms.ToolStripMenuItem("Paste Features from Clipboard",
                                                                                My.Resources.Paste_16,
                                                                                Sub(ob As Object, ev As EventArgs)
                                                                                    '' Call method to paste these features
                                                                                    Me.PasteFeaturesFromSharedData()
                                                                                End Sub)

                    pasteItem.ShortcutKeyDisplayString = "Ctrl+V"
                    cms.Items.Add(pasteItem)
                End If

            End If
        End Sub

        Public Overridable Sub OnLayerRightClicked(pt As PointM, flyr As FeatureLayer, cms As System.Windows.Forms.ContextMenuStrip)
            '' First count if there are any features in the clipboard of the correct type
            '' for this layer. If so we create an item to paste those features
            '' onto this layer.
            Dim ftCnt = SharedData.CopiedFeatures.Count
            If ftCnt > 0 Then
                Dim pasteFeaturesValidCount As Integer = 0
                ' The same exact-type test as the tree-view menu decides whether the map context
                ' menu gets the paste item.
                pasteFeaturesValidCount = (From ft As Feature In SharedData.CopiedFeatures
                                           Where ft.GetType() Is Me.Type).Count()
                If pasteFeaturesValidCount > 0 Then
                    Dim pasteItem As New System.Windows.Forms.ToolStripMenuItem("  Paste Features from Clipboard",
                                                                                My.Resources.Paste_16,
                                                                                Sub(ob As Object, ev As EventArgs)
                                                                                    '' Call method to paste these features
                                                                                    Me.PasteFeaturesFromSharedData()
                                                                                End Sub)

                    pasteItem.ShortcutKeyDisplayString = "Ctrl+V"
                    cms.Items.Add(pasteItem)
                End If

            End If
        End Sub

        Public Overridable Sub PasteFeaturesFromSharedData()
            '' This function iterates through the list of clipboard features
            '' and adds them to the current layer and notifies the layer
            '' to plot

            AddFeaturesFromSharedData(Nothing, True)
        End Sub

        ''' <summary>
        ''' Adds the clipboard features to the end of the layer as one undoable operation and returns their new FIDs.
        ''' pastedFeatures receives the added features, in the order of the returned FIDs.
        ''' </summary>
        ''' <param name="include">Which clipboard features to take (Nothing: all)</param>
        ''' <param name="convert">Turns a clipboard feature into the feature to add (Nothing: as is)</param>
        ''' <param name="afterAdd">Called with the new FIDs after they are added</param>
        Protected Function AddFeaturesFromSharedData(ByRef pastedFeatures As List(Of Feature), clearClipboard As Boolean,
                                                     Optional include As Predicate(Of Feature) = Nothing,
                                                     Optional convert As Func(Of Feature, Feature) = Nothing,
                                                     Optional afterAdd As Action(Of List(Of Integer)) = Nothing) As List(Of Integer)
            Dim ftList = SharedData.CopiedFeatures.Where(Function(ft) include Is Nothing OrElse include(ft)).ToList()
            If convert IsNot Nothing Then ftList = ftList.Select(convert).ToList()
            pastedFeatures = ftList
            Dim fids As New List(Of Integer)
            If ftList.Count = 0 Then
                Return fids
            End If

            Dim firstFid As Integer = Me.ActiveLayer.FeatureCount
            Dim addFeaturesOp = New EditOperations.AddFeatureRange(Me, ftList)
            Me.ExecutePushUndo(addFeaturesOp, True)
            fids.AddRange(Enumerable.Range(firstFid, ftList.Count))
            afterAdd?.Invoke(fids)

            '' Finally clear the selected/copied features from the shared clipboard
            If clearClipboard Then SharedData.CopiedFeatures.Clear()
            Return fids
        End Function

        Public Overridable Sub OnFeatureRightClicked(fid As Integer, hitPt As PointM, cms As System.Windows.Forms.ContextMenuStrip)
            Dim delText As String = ""

            Dim ftSel As SelectedFeatureCollection = Me._ftLayer.SelectedFeatures
            If ftSel.HasOpenedFeature() Then
                Dim ft = ftSel.GetFirstOpenFeature()
                If ft.SelectedPoints.Count > 1 Then
                    delText = "  Delete Selected Points " + ft.SelectedPoints.Count.ToString().InParentheses()
                ElseIf ft.SelectedPoints.Count = 1 Then
                    delText = "  Delete Selected Point"
                End If
            ElseIf ftSel.Count > 1 Then
                delText = "  Delete Selected Features " + ftSel.Count.ToString().InParentheses()
            ElseIf ftSel.Count = 1 Then
                delText = "  Delete Selected Feature"
            End If

            If Not String.IsNullOrEmpty(delText) Then
                Dim item2 As New ToolStripMenuItem(delText, My.Resources.Delete, Sub(ob As Object, ev As EventArgs)
                                                                                      Me.UserTryDelete()
                                                                                  End Sub)
                item2.ShortcutKeyDisplayString = "Del, D"
                cms.Items.Add(item2)
            End If
        End Sub

        ''' <summary>
        ''' This counter nests: two suppress calls need two release calls. Only when both this count
        ''' and the global count reach zero is InvalidateBitmaps called, which still skips the
        ''' redraw while a feature is open. A release with nothing suppressed also triggers it.
        ''' </summary>
        Public Sub SupressFeatureChangedRedraw(suppress As Boolean)
            If suppress Then
                Me._supressRedrawCount += 1
            Else
                Me._supressRedrawCount -= 1
            End If

            If Me._supressRedrawCount < 0 Then
                Me._supressRedrawCount = 0  '' Shouldn't happen but sometimes does (through sloppy coding)
            End If

            If (_globalSupressRedrawCount + Me._supressRedrawCount) = 0 Then
                Me.InvalidateBitmaps()
            End If
        End Sub

        ''' <summary>
        ''' The global count is shared by every editor. Releasing it replots when it alone reaches
        ''' zero, whatever the per-editor counts are, and the null-conditional call tolerates
        ''' RasMapper being Nothing.
        ''' </summary>
        Public Shared Sub SupressFeatureChangedRedrawGlobal(suppress As Boolean)
            If suppress Then
                _globalSupressRedrawCount += 1
            Else
                _globalSupressRedrawCount -= 1
            End If

            If _globalSupressRedrawCount < 0 Then
                _globalSupressRedrawCount = 0  '' Shouldn't happen but sometimes does (through sloppy coding)
            End If

            If _globalSupressRedrawCount = 0 Then
                SharedData.RasMapper?.PlotLayers(Nothing)
            End If
        End Sub


        ''' <summary>
        ''' Unlike redraw suppression, releasing this counter never redraws, and events dropped in
        ''' the meantime are not replayed.
        ''' </summary>
        Public Sub SupressFeatureChangedEvent(suppress As Boolean)
            If suppress Then
                Me._supressFtChangedEventCount += 1
            Else
                Me._supressFtChangedEventCount -= 1
            End If

            If Me._supressFtChangedEventCount < 0 Then
                Me._supressFtChangedEventCount = 0  '' Shouldn't happen but sometimes does (through sloppy coding)
            End If
        End Sub

        Protected Sub FeatureChangedHandler(sender As Object, ev As FeatureChangedEventArgs)
            ' Event suppression also skips OnFeatureChanged. Redraw suppression below still runs
            ' OnFeatureChanged and skips only the redraw.
            If Me._supressFtChangedEventCount <> 0 Then
                Return
            End If

            Me.OnFeatureChanged(ev)
            If (Me._supressRedrawCount + _globalSupressRedrawCount) > 0 Then
                Return
            End If

            Me.InvalidateBitmaps()
        End Sub

        Protected Overridable Sub OnFeatureChanged(ev As FeatureChangedEventArgs)
        End Sub

        Public Function ClearMouseState() As Boolean
            ' Returns True only when there was a hover state to reset. The new action also drops
            ' HasControl.
            If Me._mouseAction Is Nothing OrElse Me._mouseAction.State = MouseHoverState.None Then
                Return False
            End If

            Me._mouseAction = New MouseHoverAction
            Me._mouseAction.State = MouseHoverState.None
            Return True
        End Function

        ''' <summary>
        ''' Checks whether the point lies near a segment of a polygon or polyline
        ''' and returns the index of the nearest such segment.
        ''' </summary>
        Private Function SegmentInsertionCheck(feature As Feature, pt As PointM, tolerance As Double, ByRef segHitIndex As Integer) As Boolean
            ' Among the segments within tolerance, the nearest wins, and on a tie the earlier
            ' segment is kept. segHitIndex is left untouched when the method returns False.
            If TypeOf feature Is Polygon Or TypeOf feature Is Polyline Then
                Dim bestDist = Double.MaxValue
                Dim line As Polyline = CType(feature, Polyline)
                For j As Integer = 0 To line.SegmentCount() - 1
                    Dim seg = line.Segment(j)

                    Dim dist As Double
                    If seg.CloseTo(pt, tolerance, dist) AndAlso dist < bestDist Then
                        '' We have to scan through all of the segments and find the one
                        '' with the smallest distance
                        segHitIndex = j
                        bestDist = dist
                    End If

                Next
                If bestDist <> Double.MaxValue Then
                    Return True
                End If
            End If
            Return False
        End Function

        ''' <summary>
        ''' Records and pushes the undo records on a Merge operation.
        ''' </summary>
        Protected Sub MergeHelperInternal(fidsReplaced As IEnumerable(Of Integer), newPoints As PointMs)
            Dim operations As New List(Of EditOperation)

            Dim sFids As New SelectedFeatureCollection()
            sFids.AddRange(fidsReplaced)

            ' The merged feature's fid is taken before anything is deleted. It expects that after
            ' n features are deleted the next appended feature gets index FeatureCount - n. For
            ' example, 10 features with 3 merged gives fid 7.
            Dim nextFid = Me._ftLayer.FeatureCount() - fidsReplaced.Count()

            operations.Add(New DeleteFeatures(Me, sFids))
            operations.Add(New AddFeature(Me, nextFid, newPoints))

            ' The selection is cleared before the delete and add run, so no fid about to be
            ' removed stays selected.
            Me._ftLayer.SelectedFeatures.ClearSelection()

            Me.ExecutePushUndo(New MultiEditOperation(Me, operations), True)

            '' Lastly we need to select the newly added feature
            Me._ftLayer.SelectedFeatures.Add(nextFid)

            ' Running the close path on the merged feature lets subclass closing hooks accept it,
            ' or remove it with an undoable delete, and revalidates the geometry.
            Me.FeatureClosedInternal(nextFid)
        End Sub

        '* * Mouse Functions * * * * * * * * * * * * * * * * * * * * * * * * * * * * 
        '' These navigational functions allow us to operate on the layers by modifying
        '' features. 
        Protected Overridable Function AddPointToFeature(raster As RasterM, selFt As SelectedFeature, mousePt As PointM, Optional allowToleranceRejections As Boolean = True) As Boolean
            Dim pts = TryCast(Me._ftLayer.Feature(selFt.FID), Points)
            If pts Is Nothing Then
                Throw New Exception("Feature not recognized for appending points")
            End If

            If allowToleranceRejections Then
                ' Tolerance is checked only against the last vertex, not against the other
                ' vertices.
                If pts.Count > 0 AndAlso Me.PixelsTooClose(pts.LastPointM, mousePt, raster) Then
                    Return False
                End If
            End If

            ' Redraws triggered by the insert are held back for the Using scope.
            Using (New FeatureChangedRedrawSuppressor(Me))
                Dim edit = New InsertPointOnFeature(Me, selFt, mousePt, pts.Count)
                Me.ExecutePushUndo(edit)
            End Using

            '' Also set this temporary object as the selected feature
            selFt.ClearSelection()
            ' The index is read after the insert, so it counts the vertex just appended.
            selFt.SelectPoint(pts.Count - 1)

            Return True
        End Function

        Protected Overridable Function AddNewFeature(raster As RasterM, mousePt As PointM, Optional allowToleranceRejections As Boolean = True) As Boolean
            '' Define a new Feature offset
            Dim fid As Integer = Me._ftLayer.FeatureCount()

            '' Also set the temporary object as the selected feature
            Dim selFt As New SelectedFeature(fid)

            '' Do not open the feature if this is a point layer
            If Me.Type <> GetType(Point) Then
                selFt.OpenFeature()
            End If

            '' Push the undo information for adding the feature.
            Dim edit = New AddFeature(Me, selFt, mousePt)
            Me.ExecutePushUndo(edit)

            ' The new feature becomes the only selection, so the next AddNew MouseUp finds it open
            ' and appends to it.
            Me._ftLayer.SelectedFeatures.ClearSelection()
            Me._ftLayer.SelectedFeatures.Add(selFt)

            If Not (Me.Type = GetType(Point)) Then
                '' When we start to add a new feature, the default should be
                '' that we are in state to add a point
                selFt.OpenFeature()

                '' Select the very first point
                selFt.SelectPoint(0)
            End If
            Return True
        End Function

        Protected Overridable Function MovePointsOnFeature(raster As RasterM, delta As PointM, selFt As SelectedFeature, Optional acknowledgeFeatureNotOpen As Boolean = False, Optional allowToleranceRejections As Boolean = True) As Boolean
            ' Points move only on an open feature, unless the caller accepts that it is not open.
            If Not selFt.IsOpen AndAlso Not acknowledgeFeatureNotOpen Then Return False
            If allowToleranceRejections AndAlso Me.LengthTooShort(delta, raster) Then
                '' Ignore this move as the distance was < cell size
                Return False
            End If

            '' Translate the selected points on the feature
            Dim trans = New Translate(delta.X, delta.Y)
            Me.ExecutePushUndo(New TransformPointsOnFeature(Me, selFt, trans))

            '' Item translated and pushed onto the undo stack.
            Return True
        End Function

        Protected Overridable Function MoveEntireFeatures(raster As RasterM, delta As PointM, selFts As SelectedFeatureCollection, Optional allowToleranceRejections As Boolean = True) As Boolean
            If allowToleranceRejections AndAlso Me.LengthTooShort(delta, raster) Then
                '' Ignore this move as the distance was < cell size
                Return False
            End If

            '' Translate the selected points on the feature
            Dim trans As New Translate(delta.X, delta.Y)

            Dim edit As EditOperation = New TransformFeatures(Me, selFts, trans)
            Me.ExecutePushUndo(edit)

            '' Item translated and pushed onto the undo stack.
            Return True
        End Function

        Private Function PixelsTooClose(pt1 As PointM, pt2 As PointM, raster As RasterM) As Boolean
            Dim rc1 = raster.RowCol(pt1)
            Dim rc2 = raster.RowCol(pt2)
            Dim dC = rc1.Col - rc2.Col
            Dim dR = rc1.Row - rc2.Row

            ' In practice a point counts as too close when |dC| + |dR| is at most
            ' NearPointTolerance cells. With a tolerance of 5, an offset of 3 columns and 4 rows
            ' sums to 7, so the point is accepted.
            If System.Math.Abs(dC) + System.Math.Abs(dR) > SharedData.NearPointTolerance Then
                Return False
            End If

            Dim actualDist As Single = CSng(System.Math.Sqrt(dC * dC + dR * dR))

            '' It's possible that the distance is greater away in x/y direction
            '' but the actual distance is less than the nearpointtolerance. So double check here
            If actualDist > SharedData.NearPointTolerance Then
                Return False
            End If

            Return True
        End Function

        Protected Function LengthTooShort(dist As PointM, raster As RasterM) As Boolean
            '' Distance is too short to add point, no update, ignore
            Dim cellDist As Integer = CInt(dist.VectorLength() / raster.CellSize)
            If cellDist <= SharedData.NearPointTolerance / 2 Then
                Return True
            End If
            Return False
        End Function

        Private _canCloseActiveFeature As Boolean = True
        Private _isUndoingOrRedoing As Boolean = False

        ''' <summary>
        ''' In lockdown, CloseActiveFeature only replots, and ClearSelection clears selected points
        ''' but keeps the features selected.
        ''' </summary>
        Protected Sub SetLockdownMode(lockdown As Boolean)
            Me._canCloseActiveFeature = Not lockdown
        End Sub

        Public Sub ClearSelection()
            If _canCloseActiveFeature Then
                Me.ActiveLayer.ClearSelection()
            Else
                '' Don't actually clear the selection, we want all of the original
                '' selections to remain culled.
                For Each selFt In Me.ActiveLayer.SelectedFeatures
                    selFt.ClearSelection()
                Next
            End If
        End Sub

        Friend Sub CloseActiveFeature()
            '' NOTE: ActiveLayer should have a valid layer selected at this point

            If Not Me._canCloseActiveFeature Then
                Dim mapper = SharedData.RasMapper
                mapper.PlotLayers(Nothing)
                Return
            End If

            ' The fid is read before the feature is closed and then handed to the closing hooks.
            Dim hoF = Me._ftLayer.SelectedFeatures.GetFirstOpenFeature()
            If hoF IsNot Nothing Then
                Dim fid = hoF.FID
                hoF.CloseFeature()
                Me.FeatureClosedInternal(fid)
            End If
        End Sub

        ''' <summary>
        ''' Closes the open feature. In add mode that feature is the one just drawn, so
        ''' FinishAddingPoints runs first while it is still open. The feature stays open when
        ''' FinishAddingPoints returns False, and is not closed when it was removed there
        ''' (CancelLastFeatureAdded).
        ''' </summary>
        Private Sub FinishActiveFeature()
            If Me._canCloseActiveFeature AndAlso Me._editorToolBar.IsAddNewFeatureMode AndAlso
                    Me._ftLayer.SelectedFeatures.GetFirstOpenFeature() IsNot Nothing Then
                Dim countBefore As Integer = Me._ftLayer.FeatureCount()
                If Not Me.FinishAddingPoints() OrElse Me._ftLayer.FeatureCount() < countBefore Then Return
            End If
            Me.CloseActiveFeature()
        End Sub

        ''' <summary>
        ''' Runs when the user finishes drawing a new feature, while it is still open and selected
        ''' as the layer's last feature. Returns False when there is no open feature to finish.
        ''' </summary>
        Protected Overridable Function FinishAddingPoints() As Boolean
            Return Me._ftLayer.SelectedFeatures.GetFirstOpenFeature() IsNot Nothing
        End Function

        ''' <summary>
        ''' Removes the feature added last (the layer's last feature, unless fid names it) as an
        ''' undoable delete.
        ''' </summary>
        Public Sub CancelLastFeatureAdded(Optional fid As Integer = -1)
            If fid = -1 Then fid = Me._ftLayer.FeatureCount() - 1
            If fid < 0 Then Return
            Dim ft As New SelectedFeature(fid)
            ft.OpenFeature()
            Me._ftLayer.SelectedFeatures.ClearSelection()
            Me.ExecutePushUndo(New DeleteFeatures(Me, ft))
        End Sub

        ''' <summary>
        ''' Runs after a double click opens a feature for editing.
        ''' </summary>
        Protected Overridable Sub OnFeatureOpened(fid As Integer)
        End Sub

        ''' <summary>
        ''' Runs after features were imported from a shapefile into the layer, with their indices.
        ''' </summary>
        Protected Overridable Sub AfterImportingFeaturesFromShape(newFids As List(Of Integer))
        End Sub

        ''' <summary>
        ''' The map's mouse wheel while this editor is active.
        ''' </summary>
        Public Overridable Sub MouseWheel(sender As Object, e As MouseEventArgs)
        End Sub

        ''' <summary>
        ''' Menu items an editor adds to its tools; the base editor adds none.
        ''' </summary>
        Public Overridable Function GetExtraToolItems() As List(Of ToolStripMenuItem)
            Return New List(Of ToolStripMenuItem)
        End Function

        ''' <summary>
        ''' Raises a modification of feature fid (every feature when fid is -1) on the active layer,
        ''' and replots the map when replot is True.
        ''' </summary>
        Public Sub ForceFeatureChangeOnLayer(replot As Boolean, fid As Integer)
            Dim fids As IEnumerable(Of Integer) = If(fid = -1, Enumerable.Range(0, Me._ftLayer.FeatureCount()), {fid})
            Me._ftLayer.ForceFeatureChange(New FeatureChangedEventArgs(fids, FeatureChangedType.FeatureModified), replot)
        End Sub

        Public Function PromptSetFeatureName(fid As Integer, Optional newName As String = "") As Boolean
            Return Me._ftLayer.PromptSetFeatureName(fid, newName)
        End Function

        Private Sub SelectAll()
            Dim curFt = Me._ftLayer.SelectedFeatures.GetFirstOpenFeature()
            ' With no open feature, Ctrl+A selects every feature. With an open feature, it selects
            ' every vertex of that feature.
            If curFt Is Nothing Then
                Me._ftLayer.SelectedFeatures.ClearSelection()
                Me._ftLayer.SelectedFeatures.AddRange(0, Me._ftLayer.FeatureCount())
            Else
                curFt.SelectAllPoints(Me._ftLayer.Feature(curFt.FID).Count)
            End If

            Me.InvalidateBitmaps()
        End Sub

        Private Sub DebugPrintStackState()
            For i = 0 To Me._undoOperations.Count - 1
            Next

            For i = 0 To Me._redoOperations.Count - 1
            Next

        End Sub
        Private Function UserTryDelete() As Boolean
            '' If we don't have a selected feature, but the user
            '' is delete-hovering, then select hover object
            If Me._ftLayer.SelectedFeatures.Count = 0 AndAlso Me._mouseAction.State = MouseHoverState.Move Then
                Me._ftLayer.SelectedFeatures.Add(Me._mouseAction.HoveredFeature)
            End If

            If Me._ftLayer.SelectedFeatures.Count = 0 Then
                Return False
            End If

            Dim sw As Stopwatch = Stopwatch.StartNew

            '' We can delete points from a feature, or delete an entire feature from the layer
            '' If we have a selectedFeature open, then we delete points off of the active feature.
            '' Otherwise, lets just try to remove the selected feature(s) from the layer
            Dim curFt = Me._ftLayer.SelectedFeatures.GetFirstOpenFeature()

            Dim operation As EditOperation = Nothing
            If curFt Is Nothing Then
                '' We have no active feature (the feature isn't active for being edited)
                '' So we should be able to tell the Layer to delete the entire feature (or features)
                '' that are currently selected.
                Dim delOp = New DeleteFeatures(Me, Me._ftLayer.SelectedFeatures)
                If Not ConfirmDeletion(delOp) Then Return False
                operation = delOp
                Me._ftLayer.SelectedFeatures.ClearSelection()

                OnUserTryDelete(operation)
            Else
                '' We've got an active feature as this stage and we should now either delete the active 
                '' feature if nothing is selected on the active object, or remove all points from
                '' the selection
                If Me._ftLayer.SelectedFeatures.Count <> 1 Then
                    Throw New Exception("It's expected that only one fid is selected at this time")
                End If

                Dim pts = TryCast(Me._ftLayer.Feature(curFt.FID), Points)
                If pts Is Nothing Then
                    Throw New Exception("Bad selected feature")
                End If
                If curFt.Count = 0 Then
                    ''well... it was selected for deletion 
                    Return False
                End If

                '' Otherwise, we have points selected. So either delete all features, or
                '' if only a portion of the points were selected, just delete those points.
                If curFt.Count = pts.Count AndAlso Not (TypeOf Me Is MultiPointFeatureEditor) Then
                    '' All points selected from feature
                    Me.CloseActiveFeature()
                    Dim delOp = New DeleteFeatures(Me, Me._ftLayer.SelectedFeatures)
                    If Not ConfirmDeletion(delOp) Then Return False
                    operation = delOp
                    Me._ftLayer.SelectedFeatures.ClearSelection()
                    OnUserTryDelete(operation)
                Else
                    '' Vertice was selected
                    '' This is likely a Linear string, so remove those points and leave the
                    '' feature itself intact.
                    operation = New DeletePointsOnFeature(Me, curFt)
                    curFt.ClearSelection()
                    If Me._mouseAction.State = MouseHoverState.AddNew Then
                        '' NOTE: Only select poprevvert if we are in add new mode and don't have the mouse down command for Movepoint state
                        curFt.SelectPoint(pts.Count - 2)
                    End If
                End If
            End If
            Me.ExecutePushUndo(operation)


            sw.Stop()
            Debug.Print("Delete Time: " + (CStr(sw.ElapsedMilliseconds / 1000)) + " seconds to run.")

            Me.TryValidateGeometry()

            Return True
        End Function

        Public Sub DeleteFeature(fID As Integer)
            Dim operation As EditOperation
            Dim delOp = New DeleteFeatures(Me, fID)
            If Not ConfirmDeletion(delOp) Then Return
            operation = delOp

            Me._ftLayer.SelectedFeatures.ClearSelection()      '' Deselect current selection
            ' The hook runs before the operation is applied.
            OnUserTryDelete(operation)
            Me.ExecutePushUndo(operation)

        End Sub

        Protected Overridable Sub OnUserTryDelete(operation As DeleteFeatures)

        End Sub

        ''' <summary>
        ''' Asked before features are deleted. Return False to cancel; a derived editor may narrow the operation.
        ''' </summary>
        Protected Overridable Function ConfirmDeletion(ByRef operation As DeleteFeatures) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Undoes the last operation and drops it, so that it cannot be redone.
        ''' </summary>
        Public Function TryUndoWithoutRedo() As Boolean
            Dim redoCount As Integer = Me._redoOperations.Count
            If Not TryUndo() Then Return False
            While Me._redoOperations.Count > redoCount
                Me._redoOperations.Pop()
            End While
            Me._editorToolBar.CanRedo = Me._redoOperations.Count > 0
            Return True
        End Function

        Public Sub ClearUndoRedoStack()
            Me._undoOperations.Clear()
            Me._redoOperations.Clear()

            '' Disable the undo and redo buttons
            Me._editorToolBar.CanUndo = False
            Me._editorToolBar.CanRedo = False
        End Sub

        Public Function TryUndo() As Boolean
            Try
                If Me._undoOperations.Count = 0 Then
                    Return False
                End If
                ' One flag guards both undo and redo, so a nested TryUndo or TryRedo started while
                ' either is running returns False instead of changing the stacks again.
                If Me._isUndoingOrRedoing Then
                    Return False
                End If
                Me._isUndoingOrRedoing = True

                '' Suppress redrawing until after all redo operations
                '' have been performed

                Dim curoperation As EditOperation = Nothing
                Using (New FeatureChangedEventFireSuppressor(Me))
                    ' Undo keeps popping while the operation just undone is silent, so silent
                    ' operations are undone together with the next non-silent one beneath them.
                    ' The Do...Loop While form always undoes at least one, and every popped
                    ' operation moves to the redo stack.
                    Do
                        If Me._undoOperations.Count = 0 Then
                            Exit Do
                        End If

                        curoperation = Me._undoOperations.Pop()
                        curoperation.Undo()
                        Me._redoOperations.Push(curoperation)

                    Loop While curoperation.IsSilentOperation()
                End Using

                Me._editorToolBar.CanRedo = True

                If Me._undoOperations.Count = 0 Then
                    Me._editorToolBar.CanUndo = False
                End If

                '' Last have any state changes on the selected features
                Dim undoType = curoperation.[GetType]()
                If undoType = GetType(DeletePointsOnFeature) Then
                    '' This the inverse of the delete vertices from feature action.
                    '' Therefore, copy the selection object which has the fid as well as
                    '' the selected point indexes
                    Me._ftLayer.SelectedFeatures = curoperation.CopySelectedFeatures()
                ElseIf undoType = GetType(InsertPointsOnFeature) OrElse undoType = GetType(InsertPointOnFeature) Then
                    '' This is the inverse of delete feature or delete feature vertice.
                    '' Therefore, blast away all other selected attributes and only select
                    '' the fid carried in the inverted operation
                    Dim fid = curoperation.GetFirstFID()
                    Dim selFt As New SelectedFeature(fid)
                    selFt.OpenFeature()
                    Me.ClearSelection()
                    Me._ftLayer.SelectedFeatures.Add(selFt)
                ElseIf undoType = GetType(AddFeature) Then
                    '' This is the inverse of deleting the feature.
                    Me._ftLayer.SelectedFeatures.ClearSelection()
                ElseIf undoType = GetType(DeleteFeatures) Then
                    '' This is the inverse of adding the feature. Therefore,
                    '' copy the selection object which has the fid as well as
                    '' the selected point indexes
                    Me._ftLayer.SelectedFeatures = curoperation.CopySelectedFeatures()
                ElseIf undoType = GetType(TransformPointsOnFeature) OrElse undoType = GetType(TransformFeatures) Then
                Else
                    '' Undo not recognized, reset selection
                    Me.ClearSelection()
                End If

                Me._ftLayer.ValidateSelectedFeatures()
                ' The redraw is forced, so it happens even while a feature is open and would
                ' otherwise be skipped by InvalidateBitmaps.
                Me.InvalidateBitmaps(True)

                Me._isUndoingOrRedoing = False
                Return True
            Catch ex As Exception
                Me._isUndoingOrRedoing = False
            End Try
            Return False
        End Function

        Public Function CanRedo() As Boolean
            Return Me._redoOperations.Count > 0
        End Function

        Public Function CanUndo() As Boolean
            Return Me._undoOperations.Count > 0
        End Function

        Public Function TryRedo() As Boolean
            Try
                If Me._redoOperations.Count = 0 Then
                    Return False
                End If
                If Me._isUndoingOrRedoing Then
                    Return False
                End If
                Me._isUndoingOrRedoing = True

                ' Redo takes exactly one operation per call, even when silent operations were
                ' undone along with it.
                Dim curOperation = Me._redoOperations.Pop()
                Me._undoOperations.Push(curOperation)
                Me._editorToolBar.CanUndo = True

                If Me._redoOperations.Count = 0 Then
                    Me._editorToolBar.CanRedo = False
                End If

                '' Lastly have any state changes on the selected features
                Dim operationType = curOperation.[GetType]()
                ' The selection is rebuilt before the operation is reapplied at
                ' curOperation.Apply() below.
                If operationType = GetType(DeletePointsOnFeature) Then
                    '' This the inverse of the delete vertices from feature action.
                    '' Therefore, open the feature carried in the operation
                    Dim fid = curOperation.GetFirstFID()
                    Dim selFt As New SelectedFeature(fid)
                    selFt.OpenFeature()
                    Me._ftLayer.SelectedFeatures.ClearSelection()
                    Me._ftLayer.SelectedFeatures.Add(selFt)
                ElseIf operationType = GetType(InsertPointsOnFeature) OrElse operationType = GetType(InsertPointOnFeature) Then
                    '' Copy the selection object which has the fid as well as
                    '' the selected point indexes
                    Me._ftLayer.SelectedFeatures = curOperation.CopySelectedFeatures()
                ElseIf operationType = GetType(AddFeature) Then
                    Me._ftLayer.SelectedFeatures = curOperation.CopySelectedFeatures()
                ElseIf operationType = GetType(DeleteFeatures) Then
                    Me._ftLayer.SelectedFeatures.ClearSelection()
                ElseIf operationType = GetType(TransformPointsOnFeature) OrElse operationType = GetType(TransformFeatures) Then
                Else
                    '' Redo not recognized, reset selection
                    Me.ClearSelection()
                End If

                curOperation.Apply()
                Me._ftLayer.ValidateSelectedFeatures()
                Me.InvalidateBitmaps(True)

                Me._isUndoingOrRedoing = False
                Return True
            Catch ex As Exception
                Me._isUndoingOrRedoing = False
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Apply runs before the push, so an operation whose Apply throws never reaches the undo
        ''' stack. When supressRedrawUntilEnd is True, the suppressor's Using scope covers both the
        ''' apply and the push.
        ''' </summary>
        Public Sub ExecutePushUndo(editop As EditOperation, Optional supressRedrawUntilEnd As Boolean = False)
            If supressRedrawUntilEnd Then
                Using (New FeatureChangedRedrawSuppressor(Me))
                    editop.Apply()
                    Me.PushUndo(editop)
                End Using
            Else
                editop.Apply()
                Me.PushUndo(editop)
            End If
        End Sub

        ''' <summary>
        ''' Any new edit empties the redo stack, so after an undo followed by a fresh edit the
        ''' undone operations can no longer be redone.
        ''' </summary>
        Protected Sub PushUndo(editOp As EditOperation)
            Me._undoOperations.Push(editOp)
            Me._redoOperations.Clear()

            '' Pushing a new operation clears out any redo operations
            Me._editorToolBar.CanUndo = True
            Me._editorToolBar.CanRedo = False
        End Sub

    End Class

End Namespace
