' Edits rotatable rectangle features that are each stored as a center, width, height and angle.
' The overlay width, height and angle are the size a new rectangle is given; the constructor seeds
' them from the last rectangle in the layer and the mouse wheel changes them in add mode. Every
' setter wraps one ReplaceFeature per FID in a single MultiEditOperation, so a batch change is
' undone in one step. The render overrides draw transformed copies of the selected rectangles
' while a move, scale, rotate or add is in progress, leaving the stored features unchanged until
' the edit is committed.
Namespace EditLayers

    Public Class RectangleFeatureEditor
        Inherits AffineFeatureEditor

#Region "Fields"
        ''' <summary>
        ''' The default width of this feature
        ''' </summary>
        Private Const DefaultWidth As Double = 10

        ''' <summary>
        ''' The default angle of rotation of this feature
        ''' </summary>
        Private Const DefaultAngleRotation As Double = 0

        ''' <summary>
        ''' OverlayWidth property backer
        ''' </summary>
        Private _overlayWidth As Double = DefaultWidth

        ''' <summary>
        ''' OverlayHeight property backer
        ''' </summary>
        Private _overlayHeight As Double = DefaultWidth

        ''' <summary>
        ''' OverlayAngleRotation property backer
        ''' </summary>
        Private _overlayAngleRotation As Double = DefaultAngleRotation

        ''' <summary>
        ''' Same layer that is passed to the base constructor, kept with its rectangle type so
        ''' Rectangle(fid) and SelectedFeatures can be reached without a cast.
        ''' </summary>
        Private _rectangleLayer As RectangleFeatureLayer

#End Region 'Fields

#Region "Properties"
        ''' <summary>
        ''' Gets or sets the width of the rectangle
        ''' </summary>
        Public Property OverlayWidth As Double
            Get
                Return _overlayWidth
            End Get
            Set(value As Double)
                ' A zero or negative width is ignored and the old value is kept; for example,
                ' setting -2 on a width of 10 leaves 10. Wheel shrinking relies on this to stop at
                ' a positive size.
                If value > 0 Then
                    _overlayWidth = value
                End If
            End Set
        End Property
        ''' <summary>
        ''' Gets or sets the height of the rectangle
        ''' </summary>
        Public Property OverlayHeight As Double
            Get
                Return _overlayHeight
            End Get
            Set(value As Double)
                If value > 0 Then
                    _overlayHeight = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the angle of the rectangle
        ''' </summary>
        Public Property OverlayAngleRotation As Double
            Get
                Return _overlayAngleRotation
            End Get
            Set(value As Double)
                ' Unlike width and height, any angle is accepted, including negative ones.
                _overlayAngleRotation = value
            End Set
        End Property

        ''' <summary>
        ''' Reports RectangleFeature as the feature type this editor handles.
        ''' </summary>
        Private _Type As Type = GetType(RectangleFeature)
        Public Overrides ReadOnly Property Type As Type
            Get
                Return _Type
            End Get
        End Property

#End Region 'Properties

#Region "Methods"

        Sub New(rectangleLayer As RectangleFeatureLayer)
            MyBase.New(rectangleLayer)
            _rectangleLayer = rectangleLayer

            ' Seeds the overlay from the most recent rectangle, so a new rectangle matches the
            ' last one drawn. A stored width or height of zero or less falls back to the default
            ' of 10, and the angle is copied as it is. An empty layer keeps the defaults.
            If rectangleLayer.FeatureCount > 0 Then
                _overlayWidth = rectangleLayer.Rectangle(rectangleLayer.FeatureCount - 1).Width
                If Me._overlayWidth <= 0.0 Then
                    Me._overlayWidth = RectangleFeatureEditor.DefaultWidth
                End If
                _overlayHeight = rectangleLayer.Rectangle(rectangleLayer.FeatureCount - 1).Height
                If Me._overlayHeight <= 0.0 Then
                    Me._overlayHeight = RectangleFeatureEditor.DefaultWidth
                End If
                _overlayAngleRotation = rectangleLayer.Rectangle(rectangleLayer.FeatureCount - 1).AngleRotation
            End If
        End Sub

        Protected Overrides Function AddNewFeature(raster As RasterM, mousePt As PointM, Optional allowToleranceRejections As Boolean = True) As Boolean
            ' The new rectangle takes the next free index, and the selection is then replaced with
            ' just that rectangle. The parameter array is ordered width, height and angle for the
            ' AddFeature operation.
            Dim index As Integer = _rectangleLayer.FeatureCount()
            Dim selVertex As SelectedFeature = New SelectedFeature(index)
            Dim cmd As EditOperations.AddFeature = New EditOperations.AddFeature(Me, selVertex, mousePt, {Me._overlayWidth, _overlayHeight, _overlayAngleRotation})
            ExecutePushUndo(cmd, False)
            _rectangleLayer.SelectedFeatures.ClearSelection()
            _rectangleLayer.SelectedFeatures.Add(selVertex)
            Return True
        End Function

        Public Overrides Sub OnFeatureRightClicked(fid As Integer, hitPt As PointM, cms As ContextMenuStrip)
            MyBase.OnFeatureRightClicked(fid, hitPt, cms)
        End Sub

#Region "Setters"
        ''' <summary>
        ''' Turns each listed rectangle into a square with the given side, keeping its center and
        ''' angle. All replacements are pushed as one undo step; an empty list still pushes a
        ''' MultiEditOperation with no steps.
        ''' </summary>
        Public Sub SetSideLength(fids As IList(Of Integer), newWidthHeight As Double)
            Dim editOpsList As List(Of EditOperations.EditOperation) = New List(Of EditOperations.EditOperation)
            For Each FID In fids
                editOpsList.Add(New EditOperations.ReplaceFeature(Me, FID, New RectangleFeature(_rectangleLayer.Rectangle(FID).Center, newWidthHeight, newWidthHeight, _rectangleLayer.Rectangle(FID).AngleRotation)))
            Next
            ExecutePushUndo(New EditOperations.MultiEditOperation(Me, editOpsList), False)
        End Sub
        ''' <summary>
        ''' Single-FID form; it wraps the FID in a list so the same batch path and undo behavior
        ''' apply. The other single-FID setters below work the same way.
        ''' </summary>
        Public Sub SetSideLength(fid As Integer, newWidthHeight As Double)
            Dim fids As List(Of Integer) = {fid}.ToList
            SetSideLength(fids, newWidthHeight)
        End Sub
        ''' <summary>
        ''' Changes only the width of each listed rectangle; center, height and angle are read from
        ''' the current feature.
        ''' </summary>
        Public Sub SetWidth(fids As IList(Of Integer), newWidth As Double)
            Dim editOpsList As List(Of EditOperations.EditOperation) = New List(Of EditOperations.EditOperation)
            For Each FID In fids
                editOpsList.Add(New EditOperations.ReplaceFeature(Me, FID, New RectangleFeature(_rectangleLayer.Rectangle(FID).Center, newWidth, _rectangleLayer.Rectangle(FID).Height, _rectangleLayer.Rectangle(FID).AngleRotation)))
            Next
            ExecutePushUndo(New EditOperations.MultiEditOperation(Me, editOpsList), False)
        End Sub
        Public Sub SetWidth(fid As Integer, newWith As Double)
            Dim fids As List(Of Integer) = {fid}.ToList
            SetWidth(fids, newWith)
        End Sub
        ''' <summary>
        ''' Changes only the height of each listed rectangle; center, width and angle are read from
        ''' the current feature.
        ''' </summary>
        Public Sub SetHeight(fids As IList(Of Integer), newHeight As Double)
            Dim editOpsList As List(Of EditOperations.EditOperation) = New List(Of EditOperations.EditOperation)
            For Each FID In fids
                editOpsList.Add(New EditOperations.ReplaceFeature(Me, FID, New RectangleFeature(_rectangleLayer.Rectangle(FID).Center, _rectangleLayer.Rectangle(FID).Width, newHeight, _rectangleLayer.Rectangle(FID).AngleRotation)))
            Next
            ExecutePushUndo(New EditOperations.MultiEditOperation(Me, editOpsList), False)
        End Sub
        Public Sub SetHeight(fid As Integer, newHeight As Double)
            Dim fids As List(Of Integer) = {fid}.ToList
            SetHeight(fids, newHeight)
        End Sub

        ''' <summary>
        ''' Sets an absolute angle instead of adding to the current one; center, width and height
        ''' are kept.
        ''' </summary>
        Public Sub SetAngleRotation(fids As IList(Of Integer), newAngle As Double)
            Dim editOpsList As List(Of EditOperations.EditOperation) = New List(Of EditOperations.EditOperation)
            For Each FID In fids
                editOpsList.Add(New EditOperations.ReplaceFeature(Me, FID, New RectangleFeature(_rectangleLayer.Rectangle(FID).Center, _rectangleLayer.Rectangle(FID).Width, _rectangleLayer.Rectangle(FID).Height, newAngle)))
            Next
            ExecutePushUndo(New EditOperations.MultiEditOperation(Me, editOpsList), False)
        End Sub
        Public Sub SetAngleRotation(fid As Integer, newAngle As Double)
            Dim fids As List(Of Integer) = {fid}.ToList
            SetAngleRotation(fids, newAngle)
        End Sub
        ''' <summary>
        ''' Replaces width, height and angle at once, keeping only each center.
        ''' </summary>
        Public Sub SetAll(fids As IList(Of Integer), newWidth As Double, newHeight As Double, newAngle As Double)
            Dim editOpsList As List(Of EditOperations.EditOperation) = New List(Of EditOperations.EditOperation)
            For Each FID In fids
                editOpsList.Add(New EditOperations.ReplaceFeature(Me, FID, New RectangleFeature(_rectangleLayer.Rectangle(FID).Center, newWidth, newHeight, newAngle)))
            Next
            ExecutePushUndo(New EditOperations.MultiEditOperation(Me, editOpsList), False)
        End Sub
        Public Sub SetAll(fid As Integer, newWidth As Double, newHeight As Double, newAngle As Double)
            Dim fids As List(Of Integer) = {fid}.ToList
            SetAll(fids, newWidth, newHeight, newAngle)
        End Sub
        ''' <summary>
        ''' Each center snaps to the nearest multiple of align on each axis. For example, with align
        ''' = 10, X = 23 leaves 3 and snaps down to 20, while X = 27 leaves 7 and snaps up
        ''' to 30. A remainder of exactly half rounds up. Size and angle are kept.
        ''' </summary>
        Public Sub SetAlignment(fids As IList(Of Integer), align As Double)
            Dim editOpsList As New List(Of EditOperations.EditOperation)
            For Each fid In fids
                Dim r As RectangleFeature = _rectangleLayer.Rectangle(fid)
                Dim c As PointM = r.Center
                c.X = SnapToGrid(c.X, align)
                c.Y = SnapToGrid(c.Y, align)
                ' The replacement is built from the snapped center and the original width, height
                ' and angle.
                editOpsList.Add(New EditOperations.ReplaceFeature(Me, fid, New RectangleFeature(c, r.Width, r.Height, r.AngleRotation)))
            Next
            ExecutePushUndo(New EditOperations.MultiEditOperation(Me, editOpsList), False)
        End Sub
#End Region

#Region "EditMode Overlays"

        Protected Overrides Sub RenderInsertionOverlay(raster As RasterM, g As IGraphics)
            'Nothing to do for insertion
        End Sub

        ''' <summary>
        ''' Draws only while the mouse action holds control. Each selected rectangle is plotted
        ''' through Transformer, which previews the dragged position without moving the stored
        ''' feature.
        ''' </summary>
        Protected Overrides Sub RenderMovementOverlay(raster As RasterM, g As IGraphics)
            Dim sym = ActionSymbology
            If MouseAction.HasControl Then
                For Each fid In _rectangleLayer.SelectedFeatures.FIDs
                    Dim r = _rectangleLayer.Rectangle(fid)
                    If r IsNot Nothing Then
                        r.PlotFeatureWithTransform(raster, g, sym, Transformer)
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' The counter i advances only for rectangles that exist, and SelectedFeatures(i) is read
        ''' alongside the FIDs in the same order. Once control is released, the first existing
        ''' rectangle is marked to draw its bounding box again and the method returns.
        ''' </summary>
        Protected Overrides Sub RenderScaleOverlay(raster As RasterM, g As IGraphics)
            Dim sym = ActionSymbology
            Dim i As Integer = 0
            For Each fid In _rectangleLayer.SelectedFeatures.FIDs()
                Dim r = _rectangleLayer.Rectangle(fid)
                If r IsNot Nothing Then
                    If Not MouseAction.HasControl Then
                        Me._rectangleLayer.Rectangle(fid).CanDrawModificationBoundingBox = True
                        Return
                    End If
                    ' CObj gives late-bound access to DeltaX and DeltaY. Any nonzero shift hides
                    ' the stored feature's own bounding box, so only the preview's box shows.
                    If CObj(Me.Transformer).DeltaX <> 0 OrElse CObj(Me.Transformer).DeltaY <> 0 Then
                        Me._rectangleLayer.Rectangle(fid).CanDrawModificationBoundingBox = False
                    End If
                    ' Scaling is anchored at the first selected point of that entry; it is applied
                    ' to a copy so the stored rectangle is not changed during the drag.
                    If _rectangleLayer.SelectedFeatures(i).SelectedPoints.Count > 0 Then
                        Dim scaledOverlay As New RectangleFeature(r.Center, r.Width, r.Height, r.AngleRotation)
                        scaledOverlay.ScaleFeature(Me.Transformer, _rectangleLayer.SelectedFeatures(i).SelectedPoints(0))
                        scaledOverlay.PlotFeature(raster, g, sym, Nothing)
                        scaledOverlay.PlotModificationBoundingBox(raster, g)
                    End If
                    i += 1
                End If
            Next
        End Sub

        ''' <summary>
        ''' Same flow as the scale overlay, but it checks AngleRotationDegrees and rotates a copy
        ''' instead of scaling it.
        ''' </summary>
        Protected Overrides Sub RenderRotationOverlay(raster As RasterM, g As IGraphics)
            Dim sym = ActionSymbology
            Dim i As Integer = 0
            For Each fid In _rectangleLayer.SelectedFeatures.FIDs
                Dim r = _rectangleLayer.Rectangle(fid)
                If r IsNot Nothing Then
                    If Not MouseAction.HasControl Then
                        Me._rectangleLayer.Rectangle(fid).CanDrawModificationBoundingBox = True
                        Return
                    End If
                    If CObj(Me.Transformer).AngleRotationDegrees <> 0 Then
                        Me._rectangleLayer.Rectangle(fid).CanDrawModificationBoundingBox = False
                    End If
                    If _rectangleLayer.SelectedFeatures(i).SelectedPoints.Count > 0 Then
                        Dim rotatedOverlay As New RectangleFeature(r.Center, r.Width, r.Height, r.AngleRotation)
                        rotatedOverlay.RotateFeature(Me.Transformer)
                        rotatedOverlay.PlotFeature(raster, g, sym, Nothing)
                        rotatedOverlay.PlotModificationBoundingBox(raster, g)
                    End If
                    i += 1
                End If
                'currently not drawing the selectedPt tick
            Next
        End Sub

        ''' <summary>
        ''' The ghost is centered on the point where the press started, shifted by Transformer when
        ''' there is one. It uses the current overlay size and angle, so wheel changes show up
        ''' immediately.
        ''' </summary>
        Protected Overrides Sub RenderAddNewOverlay(raster As RasterM, g As IGraphics)
            Dim sym = ActionSymbology
            Dim newCenter As PointM = MouseAction.InitialPoint
            If Not Me.Transformer Is Nothing Then
                Me.Transformer.TransformPointM(newCenter)
            End If

            'Draw a ghost image that will remain visible while the mouse button is depressed.
            If _rectangleLayer.SelectedFeatures.GetFirstOpenFeature() Is Nothing Then
                Dim ghostImage As New RectangleFeature(newCenter, Me.OverlayWidth, Me.OverlayHeight, Me.OverlayAngleRotation)
                ghostImage.PlotFeature(raster, g, sym, Nothing)
            End If
        End Sub

#End Region

        'NOTE: Wheel Events only work in 'Add Feature To Layer' mode
        Public Overrides Sub MouseWheel(sender As Object, e As System.Windows.Forms.MouseEventArgs)
            MyBase.MouseWheel(sender, e)
            ' Each wheel notch reports a delta of 120, so a delta of 240 gives two steps and grows
            ' a width of 10 to 12. CInt rounds to the nearest even number, so a delta of 60
            ' becomes 0 steps and nothing changes. Shrinking stops at the last positive width:
            ' from 1, one backward step would reach 0, which the setter rejects, so the width
            ' stays 1.
            If _editorToolBar.IsAddNewFeatureMode Then
                Dim incrementCount As Integer
                If (e.Delta > 0) Then
                    'Forward Motion
                    incrementCount = CInt(e.Delta / 120)
                    For i As Integer = 1 To incrementCount
                        Dim oldWidth = _overlayWidth
                        _overlayWidth += 1
                        ' Rounding to three decimals keeps repeated steps from building up
                        ' floating point error, so a width of 10.5 becomes exactly 11.5.
                        _overlayWidth = Math.Round(_overlayWidth, 3)
                    Next
                Else
                    'Backward Motion
                    incrementCount = CInt(Math.Abs(e.Delta / 120))
                    For i As Integer = 1 To incrementCount
                        ' The setter ignores a non-positive result, so the previous width is kept.
                        OverlayWidth = Math.Round(_overlayWidth - 1, 3)
                    Next
                End If
                ' Height is forced to equal width, so the wheel always leaves a square overlay,
                ' even if the height differed before.
                Me._overlayHeight = _overlayWidth
                ' The tooltip is placed half a cursor width to the right of the mouse so the
                ' cursor does not cover it; it shows the new width with the short length units.
                Dim tooltipLoc As New System.Drawing.Point(e.Location.X + (SharedData.RasMapper.Cursor.Size.Width / 2), e.Location.Y)
                SharedData.RasMapper.DisplayToolTipAtLocation(tooltipLoc, _overlayWidth.ToString() & SharedData.ShortLengthUnits, 1000)
                SharedData.RasMapper.RefreshPlot(False)
            End If
        End Sub
#End Region

    End Class
End Namespace
