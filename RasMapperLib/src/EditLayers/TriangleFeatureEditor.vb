' Edits triangle features placed by clicking on the map. Width, height and rotation for new
' triangles come from the overlay fields: the constructor seeds them from the last triangle on the
' layer, and the mouse wheel changes the size while in add mode. Every change goes through
' EditOperations pushed with ExecutePushUndo. The multi-feature setters wrap one ReplaceFeature
' per fid in a single MultiEditOperation, so a single undo reverts the whole batch. The Render
' overrides draw previews during add, move, scale and rotate, and toggle each triangle's
' bounding-box flag.
Imports System.ComponentModel
Imports Geospatial.Rendering
Imports RasMapperLib.EditLayers.EditOperations

Namespace EditLayers
    Public Class TriangleFeatureEditor
        Inherits AffineFeatureEditor

        ''' <summary>
        ''' DefaultWidth is used for both width and height, so a new editor on an empty layer
        ''' previews a 10 by 10 triangle with no rotation.
        ''' </summary>
        Private Const DefaultWidth As Double = 10
        Private Const DefaultAngleRotation As Double = 0

        Private _overlayWidth As Double = TriangleFeatureEditor.DefaultWidth
        ''' <summary>
        ''' Values of zero or less are ignored, so the old width stays. MouseWheel writes the field
        ''' directly and keeps it above 0.
        ''' </summary>
        Public Property OverlayWidth() As Double
            Set(value As Double)
                If value > 0 Then
                    _overlayWidth = value
                End If
            End Set
            Get
                Return _overlayWidth
            End Get
        End Property

        Private _overlayHeight As Double = TriangleFeatureEditor.DefaultWidth
        ''' <summary>
        ''' Follows the same rule as OverlayWidth: values of zero or less are ignored. MouseWheel
        ''' always sets the height equal to the width.
        ''' </summary>
        Public Property OverlayHeight() As Double
            Set(value As Double)
                If value > 0 Then
                    _overlayHeight = value
                End If
            End Set
            Get
                Return _overlayHeight
            End Get
        End Property

        Private _overlayAngleRotation As Double = TriangleFeatureEditor.DefaultAngleRotation
        ''' <summary>
        ''' Takes any value; no range check or normalisation is done here.
        ''' </summary>
        Public Property OverlayAngleRotation() As Double
            Set(value As Double)
                _overlayAngleRotation = value
            End Set
            Get
                Return _overlayAngleRotation
            End Get
        End Property

        Private _triangleLayer As TriangleFeatureLayer

        Public Overrides ReadOnly Property Type As Type = GetType(Triangle)

        Public Sub New(triangleLayer As TriangleFeatureLayer)
            MyBase.New(triangleLayer)
            _triangleLayer = triangleLayer
            ' Seeds the overlay from the triangle with the highest fid, so new triangles match the
            ' most recent one. A stored width or height of zero or less falls back to 10; the
            ' rotation is copied as it is.
            If triangleLayer.FeatureCount > 0 Then
                _overlayWidth = triangleLayer.Triangle(triangleLayer.FeatureCount - 1).Width

                If _overlayWidth <= 0 Then _overlayWidth = TriangleFeatureEditor.DefaultWidth

                _overlayHeight = triangleLayer.Triangle(triangleLayer.FeatureCount - 1).Height
                If _overlayHeight <= 0 Then _overlayHeight = TriangleFeatureEditor.DefaultWidth

                _overlayAngleRotation = triangleLayer.Triangle(triangleLayer.FeatureCount - 1).AngleRotation
            End If
        End Sub


        ''' <summary>
        ''' The new fid is the current FeatureCount, the index the added feature is expected to
        ''' take. raster and allowToleranceRejections are not used. After the add operation is
        ''' pushed onto the undo stack, the selection is replaced by the new feature, and True is
        ''' returned in every case.
        ''' </summary>
        Protected Overrides Function AddNewFeature(raster As RasterM, mousePt As PointM, Optional allowToleranceRejections As Boolean = True) As Boolean
            Dim newFid As Integer = _triangleLayer.FeatureCount
            Dim newFeature As New SelectedFeature(newFid)
            Dim addedOp As New EditOperations.AddFeature(Me, newFeature, mousePt, New Double() {_overlayWidth, _overlayHeight, _overlayAngleRotation})
            Me.ExecutePushUndo(addedOp, False)
            _triangleLayer.SelectedFeatures.ClearSelection()
            _triangleLayer.SelectedFeatures.Add(newFeature)
            Return True
        End Function


        Public Overrides Sub OnFeatureRightClicked(fid As Integer, hitPt As PointM, cms As ContextMenuStrip)
            MyBase.OnFeatureRightClicked(fid, hitPt, cms)
        End Sub

        'NOTE: Most set functions to still allow a mouse up on the map to reset the triangle to its original state. 
        'But only can commit the value through a right-click operation. 
        '-----------------------Set Side Length------------------------------
        Public Sub SetSideLength(fids As IList(Of Integer), newWidthHeight As Double)
            ' Keeps each triangle's centre and rotation and gives it equal width and height. All
            ' replacements go into one MultiEditOperation, so one undo restores every fid in the
            ' list.
            Dim opList As New List(Of EditOperations.EditOperation)
            For Each fid As Integer In fids
                opList.Add(New EditOperations.ReplaceFeature(Me, fid, New Triangle(_triangleLayer.Triangle(fid).Center, newWidthHeight, newWidthHeight, _triangleLayer.Triangle(fid).AngleRotation, False)))
            Next
            Me.Executepushundo(New EditOperations.MultiEditOperation(Me, opList), False)
        End Sub

        Public Sub SetSideLength(fid As Integer, newWidthHeight As Double)
            Dim fids As New List(Of Integer) From {fid}
            SetSideLength(fids, newWidthHeight)
        End Sub

        '-----------------------Set Width------------------------------
        Public Sub SetWidth(fids As IList(Of Integer), newWidth As Double)
            ' Only the width changes; each triangle keeps its own height, centre and rotation.
            Dim opList As New List(Of EditOperations.EditOperation)
            For Each fid As Integer In fids
                opList.Add(New EditOperations.ReplaceFeature(Me, fid, New Triangle(_triangleLayer.Triangle(fid).Center, newWidth, _triangleLayer.Triangle(fid).Height, _triangleLayer.Triangle(fid).AngleRotation, False)))
            Next
            Me.Executepushundo(New EditOperations.MultiEditOperation(Me, opList), False)
        End Sub

        Public Sub SetWidth(fid As Integer, newWith As Double)
            Dim fids As New List(Of Integer) From {fid}
            SetWidth(fids, newWith)
        End Sub

        '-----------------------Set Height------------------------------
        Public Sub SetHeight(fids As IList(Of Integer), newHeight As Double)
            ' Only the height changes; each triangle keeps its own width, centre and rotation.
            Dim opList As New List(Of EditOperations.EditOperation)
            For Each fid As Integer In fids
                opList.Add(New EditOperations.ReplaceFeature(Me, fid, New Triangle(_triangleLayer.Triangle(fid).Center, _triangleLayer.Triangle(fid).Width, newHeight, _triangleLayer.Triangle(fid).AngleRotation, False)))
            Next
            Me.Executepushundo(New MultiEditOperation(Me, opList), False)
        End Sub

        Public Sub SetHeight(fid As Integer, newHeight As Double)
            Dim fids As New List(Of Integer) From {fid}
            SetHeight(fids, newHeight)
        End Sub

        '-----------------------Set AngleRotation------------------------------
        Public Sub SetAngleRotation(fids As IList(Of Integer), newAngle As Double)
            Dim opList As New List(Of EditOperations.EditOperation)
            For Each fid As Integer In fids
                ' Uses the constructor that takes the centre and the three vertices, so the
                ' existing points are carried over and only the rotation angle is replaced.
                opList.Add(New EditOperations.ReplaceFeature(Me, fid, New Triangle(_triangleLayer.Triangle(fid).Center, _triangleLayer.Triangle(fid).PointA, _triangleLayer.Triangle(fid).PointB, _triangleLayer.Triangle(fid).PointC, newAngle)))
            Next
            Me.Executepushundo(New EditOperations.MultiEditOperation(Me, opList), False)
        End Sub

        Public Sub SetAngleRotation(fid As Integer, newAngle As Double)
            Dim fids As New List(Of Integer) From {fid}
            SetAngleRotation(fids, newAngle)
        End Sub

        '-----------------------Set All------------------------------
        Public Sub SetAll(fids As IList(Of Integer), newWidth As Double, newHeight As Double, newAngle As Double)
            Dim opList As New List(Of EditOperations.EditOperation)
            For Each fid As Integer In fids
                ' Every fid receives the same width, height and rotation, but each keeps its own
                ' centre.
                opList.Add(New EditOperations.ReplaceFeature(Me, fid, New Triangle(_triangleLayer.Triangle(fid).Center, newWidth, newHeight, newAngle, False)))
            Next
            Me.Executepushundo(New EditOperations.MultiEditOperation(Me, opList), False)
        End Sub

        Public Sub SetAll(fid As Integer, newWidth As Double, newHeight As Double, newAngle As Double)
            Dim fids As New List(Of Integer) From {fid}
            SetAll(fids, newWidth, newHeight, newAngle)
        End Sub

        '-----------------------Set Alignment------------------------------
        Public Sub SetAlignment(fids As IList(Of Integer), align As Double)
            ' Snaps each centre to the nearest multiple of align. Worked example with align 10: X
            ' 23 leaves 3, below 5, so X becomes 20; X 27 leaves 7, so X becomes 27 + 3 = 30.
            ' align must be non-zero.
            Dim opList As New List(Of EditOperations.EditOperation)
            For Each fid As Integer In fids
                Dim curTriangle As Triangle = _triangleLayer.Triangle(fid)
                Dim curCenter As PointM = curTriangle.Center
                curCenter.X = SnapToGrid(curCenter.X, align)
                curCenter.Y = SnapToGrid(curCenter.Y, align)
                ' The centre, width, height and rotation go into this constructor, like the other
                ' setters.
                opList.Add(New EditOperations.ReplaceFeature(Me, fid, New Triangle(curCenter, curTriangle.Width, curTriangle.Height, curTriangle.AngleRotation, False)))
            Next
            Me.Executepushundo(New EditOperations.MultiEditOperation(Me, opList), False)
        End Sub


        ''' <summary>
        ''' No preview is drawn while inserting.
        ''' </summary>
        Protected Overrides Sub RenderInsertionOverlay(raster As RasterM, g As IGraphics)
        End Sub

        Protected Overrides Sub RenderMovementOverlay(raster As RasterM, g As IGraphics)
            Dim symb As Symbology = ActionSymbology
            ' Draws only while the mouse action is in control. Each selected triangle is drawn
            ' through the current Transformer, and fids with no triangle are skipped.
            If MouseAction.HasControl = True Then
                For Each fid In _triangleLayer.SelectedFeatures.FIDs
                    Dim tTriangle As Triangle = _triangleLayer.Triangle(fid)
                    If tTriangle IsNot Nothing Then
                        tTriangle.PlotFeatureWithTransform(raster, g, symb, Me.Transformer)
                    End If
                Next
            End If

        End Sub

        ''' <summary>
        ''' If the mouse is not in control, the first selected triangle found gets its bounding box
        ''' enabled and the method returns. Otherwise the transformer is treated as a Translate, and
        ''' any nonzero shift hides the stored triangle's box. A copy is then scaled about the first
        ''' selected point and drawn with its box, which leaves the layer's triangle unchanged.
        ''' count advances only for fids that have a triangle.
        ''' </summary>
        Protected Overrides Sub RenderScaleOverlay(raster As RasterM, g As IGraphics)
            Dim symb As Symbology = ActionSymbology
            Dim count As Integer = 0
            For Each fid In _triangleLayer.SelectedFeatures.FIDs
                Dim tTriangle As Triangle = _triangleLayer.Triangle(fid)
                If tTriangle IsNot Nothing Then
                    If MouseAction.HasControl = False Then
                        _triangleLayer.Triangle(fid).CanDrawModificationBoundingBox = True
                        Exit Sub
                    Else
                        Dim tTrans As Translate = CType(Me.Transformer, Translate)
                        If tTrans.DeltaX <> 0 OrElse tTrans.DeltaY <> 0 Then
                            _triangleLayer.Triangle(fid).CanDrawModificationBoundingBox = False
                        End If
                        Dim testIfSelectedPoint As Integer = _triangleLayer.SelectedFeatures(count).SelectedPoints.Count
                        If testIfSelectedPoint > 0 Then
                            Dim tFT As New Triangle(tTriangle.Center, tTriangle.PointA, tTriangle.PointB, tTriangle.PointC, tTriangle.AngleRotation)
                            tFT.ScaleFeature(Me.Transformer, _triangleLayer.SelectedFeatures(count).SelectedPoints(0))
                            tFT.PlotFeature(raster, g, symb, Nothing)
                            tFT.PlotModificationBoundingBox(raster, g)
                        End If
                    End If
                    count += 1
                End If
            Next
        End Sub

        ''' <summary>
        ''' Follows the same pattern as RenderScaleOverlay, but the transformer is treated as an
        ''' Affine and any nonzero rotation hides the stored triangle's box. The preview is a
        ''' rotated copy, so the layer's triangle is not changed while dragging.
        ''' </summary>
        Protected Overrides Sub RenderRotationOverlay(raster As RasterM, g As IGraphics)
            Dim symb As Symbology = ActionSymbology
            Dim count As Integer = 0
            For Each fid In _triangleLayer.SelectedFeatures.FIDs
                Dim tTriangle As Triangle = _triangleLayer.Triangle(fid)
                If tTriangle IsNot Nothing Then
                    If MouseAction.HasControl = False Then
                        _triangleLayer.Triangle(fid).CanDrawModificationBoundingBox = True
                        Exit Sub
                    Else
                        Dim tAffine As Affine = CType(Me.Transformer, Affine)
                        If tAffine.AngleRotationDegrees <> 0 Then  'Test changes in position and stop the bounding box from being drawn. 
                            _triangleLayer.Triangle(fid).CanDrawModificationBoundingBox = False
                        End If
                        Dim testIfSelectedPoint As Integer = _triangleLayer.SelectedFeatures(count).SelectedPoints.Count
                        If testIfSelectedPoint > 0 Then
                            Dim tFT As New Triangle(tTriangle.Center, tTriangle.PointA, tTriangle.PointB, tTriangle.PointC, tTriangle.AngleRotation)
                            tFT.RotateFeature(Me.Transformer)
                            tFT.PlotFeature(raster, g, symb, Nothing)
                            tFT.PlotModificationBoundingBox(raster, g)
                        End If
                    End If
                    count += 1
                End If
            Next
        End Sub

        ''' <summary>
        ''' Previews a triangle at the initial mouse point, moved by the Transformer when there is
        ''' one, using the overlay width, height and rotation. Nothing is drawn while the selection
        ''' holds an open feature.
        ''' </summary>
        Protected Overrides Sub RenderAddNewOverlay(raster As RasterM, g As IGraphics)
            Dim symb As Symbology = ActionSymbology
            Dim pt As PointM = MouseAction.InitialPoint
            If Me.Transformer IsNot Nothing Then Me.Transformer.TransformPointM(pt)
            If _triangleLayer.SelectedFeatures.GetFirstOpenFeature Is Nothing Then
                Dim tTriangle As New Triangle(pt, OverlayWidth, OverlayHeight, OverlayAngleRotation, False)
                tTriangle.PlotFeature(raster, g, symb, Nothing)
            End If
        End Sub

        ''' <summary>
        ''' Only acts in add-new mode. Each 120 units of wheel delta count as one step of 1 length
        ''' unit, and the width is rounded to 3 decimals after each step. When shrinking, the loop
        ''' stops once the width is 1 or less: from 1.5, two steps down give 0.5, then stop, so the
        ''' width stays above 0. The height is then set to match the width. The new size is shown in
        ''' a tooltip offset by half the cursor width, and the plot is redrawn.
        ''' </summary>
        Public Overrides Sub MouseWheel(sender As Object, e As MouseEventArgs)
            MyBase.MouseWheel(sender, e)
            If _EditorToolbar.IsAddNewFeatureMode = True Then
                If e.Delta > 0 Then
                    For i As Integer = 1 To e.Delta / 120
                        _overlayWidth += 1
                        _overlayWidth = Math.Round(_overlayWidth, 3)
                    Next
                Else
                    For i As Integer = 1 To Math.Abs(e.Delta / 120)
                        If _overlayWidth <= 1 Then Exit For
                        _overlayWidth -= 1
                        _overlayWidth = Math.Round(_overlayWidth, 3)
                    Next
                End If
                _overlayHeight = _overlayWidth
                Dim lct As System.Drawing.Point = New System.Drawing.Point(e.Location.X + (SharedData.RasMapper.Cursor.Size.Width / 2), e.Location.Y)
                SharedData.RasMapper.DisplayToolTipAtLocation(lct, _overlayWidth.ToString & SharedData.ShortLengthUnits, 1000)
                SharedData.RasMapper.RefreshPlot(False)
            End If
        End Sub

    End Class
End Namespace
