' Edits a layer of ellipse features: it places new ellipses at a click, draws previews while
' adding, moving, scaling or rotating, and changes the shape of one or many features. Every change
' is an edit operation passed to ExecutePushUndo. The batch setters wrap one ReplaceFeature per
' FID in a single MultiEditOperation, so a whole batch is one undo step. At construction the
' overlay radii and rotation are copied from the layer's last feature. The mouse wheel in add mode
' and the Set Default Radius item change them, and AddNewFeature and the add-new preview then read
' them.
Option Strict On

Imports System.ComponentModel
Imports System.Windows.Forms
Imports RasMapperLib.EditLayers.EditOperations

Namespace EditLayers

    Public Class EllipseFeatureEditor
        Inherits AffineFeatureEditor

#Region "Constructors"
        ''' <summary>
        ''' Fallback radius, used when the layer is empty or its last ellipse has a non-positive
        ''' radius.
        ''' </summary>
        Private Const DefaultRadius As Double = 10
        Private Const DefaultAngleRotation As Double = 0
        ''' <summary>
        ''' Shape of the next ellipse to be added and of its preview while adding.
        ''' </summary>
        Private _overlayRadiusX As Double = DefaultRadius
        Private _overlayRadiusY As Double = DefaultRadius
        Private _overlayAngleRotation As Double = DefaultAngleRotation
        Public Property OverlayRadiusX As Double
            Get
                Return _overlayRadiusX
            End Get
            Set(ByVal value As Double)
                ' Zero or negative values are silently ignored, so writes through the property
                ' keep the radius positive; writes to the field directly skip this check.
                If value > 0 Then
                    _overlayRadiusX = value
                End If
            End Set
        End Property
        Public Property OverlayRadiusY As Double
            Get
                Return _overlayRadiusY
            End Get
            Set(ByVal value As Double)
                If value > 0 Then
                    _overlayRadiusY = value
                End If
            End Set
        End Property
        Public Property OverlayAngleRotation As Double
            Get
                Return _overlayAngleRotation
            End Get
            Set(ByVal value As Double)
                ' Rotation has no range check and is stored as given.
                _overlayAngleRotation = value
            End Set
        End Property
        Private _ellipseLayer As EllipseFeatureLayer
        Public Sub New(ellipseLayer As EllipseFeatureLayer)
            MyBase.New(ellipseLayer)
            _ellipseLayer = ellipseLayer
            ' New ellipses start with the shape of the layer's last feature. Example: a last
            ' ellipse with radii 0 and 25 gives overlay radii 10 and 25. An empty layer keeps 10,
            ' 10 and 0.
            If ellipseLayer.FeatureCount > 0 Then
                _overlayRadiusX = ellipseLayer.Ellipse(ellipseLayer.FeatureCount - 1).RadiusX
                If _overlayRadiusX <= 0 Then
                    _overlayRadiusX = DefaultRadius
                End If
                _overlayRadiusY = ellipseLayer.Ellipse(ellipseLayer.FeatureCount - 1).RadiusY
                If _overlayRadiusY <= 0 Then
                    _overlayRadiusY = DefaultRadius
                End If
                _overlayAngleRotation = ellipseLayer.Ellipse(ellipseLayer.FeatureCount - 1).AngleRotation
            End If
        End Sub
        Public Overrides ReadOnly Property Type As Type
            Get
                Return GetType(Ellipse)
            End Get
        End Property

#End Region

#Region "Add Circle"
        ''' <summary>
        ''' The new FID equals the current count, so the ellipse is appended at the end. The shape
        ''' array is passed in the order radius X, radius Y, rotation. The method returns True in
        ''' every case.
        ''' </summary>
        Protected Overrides Function AddNewFeature(raster As RasterM, mousePt As PointM, Optional allowToleranceRejections As Boolean = True) As Boolean

            Dim newFID As Integer = _ellipseLayer.FeatureCount
            Dim newSf As New SelectedFeature(newFID)

            Dim add = New RasMapperLib.EditLayers.EditOperations.AddFeature(Me, newSf, mousePt, {_overlayRadiusX, _overlayRadiusY, _overlayAngleRotation})
            ExecutePushUndo(add, False)

            ' Clearing first leaves the new ellipse as the only selected feature.
            _ellipseLayer.SelectedFeatures().ClearSelection()
            _ellipseLayer.SelectedFeatures.Add(newSf)

            Return True

        End Function
#End Region

        Public Overrides Sub OnFeatureRightClicked(fid As Integer, hitPt As PointM, cms As System.Windows.Forms.ContextMenuStrip)
            MyBase.OnFeatureRightClicked(fid, hitPt, cms)

        End Sub

#Region " Multi Value Setter "

        ''' <summary>
        ''' For each FID a new Ellipse is built from the current center and the single radius, using
        ''' the one-radius constructor, so the old radii and rotation are not passed on. All
        ''' replacements are bundled into one MultiEditOperation, which is pushed even when the list
        ''' is empty.
        ''' </summary>
        Public Sub SetRadius(fids As IList(Of Integer), newRadius As Double)
            Dim eops As New List(Of EditOperation)
            For Each fid In fids
                Dim replaceCircleWSame As New ReplaceFeature(Me, fid, New Ellipse(_ellipseLayer.Ellipse(fid).Center, newRadius, EllipseSection.All))
                eops.Add(replaceCircleWSame)
            Next
            Dim allEops = New MultiEditOperation(Me, eops)
            ExecutePushUndo(allEops, False)
        End Sub
        ''' <summary>
        ''' The single-FID overloads wrap the FID in a one-item list and delegate to the list
        ''' version.
        ''' </summary>
        Public Sub SetRadius(fid As Integer, newRadius As Double)
            Dim l As List(Of Integer) = New List(Of Integer) From {fid}
            SetRadius(l, newRadius)
        End Sub

        ''' <summary>
        ''' Keeps each ellipse's center, RadiusY and rotation and swaps in only the new RadiusX, as
        ''' one undo step for the batch.
        ''' </summary>
        Public Sub SetRadiusX(fids As IList(Of Integer), newRadiusX As Double)
            Dim eops As New List(Of EditOperation)
            For Each fid In fids
                Dim replaceCircleWSame As New ReplaceFeature(Me, fid, New Ellipse(_ellipseLayer.Ellipse(fid).Center, newRadiusX, _ellipseLayer.Ellipse(fid).RadiusY, _ellipseLayer.Ellipse(fid).AngleRotation, EllipseSection.All))
                eops.Add(replaceCircleWSame)
            Next
            Dim allEops = New MultiEditOperation(Me, eops)
            ExecutePushUndo(allEops, False)
        End Sub
        Public Sub SetRadiusX(fid As Integer, newRadiusX As Double)
            Dim l As List(Of Integer) = New List(Of Integer) From {fid}
            SetRadiusX(l, newRadiusX)
        End Sub

        ''' <summary>
        ''' Keeps each ellipse's center, RadiusX and rotation and swaps in only the new RadiusY, as
        ''' one undo step for the batch.
        ''' </summary>
        Public Sub SetRadiusY(fids As IList(Of Integer), newRadiusY As Double)
            Dim eops As New List(Of EditOperation)
            For Each fid In fids
                Dim replaceCircleWSame As New ReplaceFeature(Me, fid, New Ellipse(_ellipseLayer.Ellipse(fid).Center, _ellipseLayer.Ellipse(fid).RadiusX, newRadiusY, _ellipseLayer.Ellipse(fid).AngleRotation, EllipseSection.All))
                eops.Add(replaceCircleWSame)
            Next
            Dim allEops = New MultiEditOperation(Me, eops)
            ExecutePushUndo(allEops, False)
        End Sub
        Public Sub SetRadiusY(fid As Integer, newRadiusY As Double)
            Dim l As List(Of Integer) = New List(Of Integer) From {fid}
            SetRadiusY(l, newRadiusY)
        End Sub

        ''' <summary>
        ''' Keeps each ellipse's center and radii and replaces only the rotation, as one undo step
        ''' for the batch.
        ''' </summary>
        Public Sub SetAngleRotation(fids As IList(Of Integer), newAngle As Double)
            Dim eops As New List(Of EditOperation)
            For Each fid In fids
                Dim replaceCircleWSame As New ReplaceFeature(Me, fid, New Ellipse(_ellipseLayer.Ellipse(fid).Center, _ellipseLayer.Ellipse(fid).RadiusX, _ellipseLayer.Ellipse(fid).RadiusY, newAngle, EllipseSection.All))
                eops.Add(replaceCircleWSame)
            Next
            Dim allEops = New MultiEditOperation(Me, eops)
            ExecutePushUndo(allEops, False)
        End Sub
        Public Sub SetAngleRotation(fid As Integer, newAngle As Double)
            Dim l As List(Of Integer) = New List(Of Integer) From {fid}
            SetAngleRotation(l, newAngle)
        End Sub

        Public Sub SetAll(fid As Integer, newRadiusX As Double, newRadiusY As Double, newAngle As Double)
            Dim l As List(Of Integer) = New List(Of Integer) From {fid}
            SetAll(l, newRadiusX, newRadiusY, newAngle)
        End Sub
        ''' <summary>
        ''' Keeps only each center and applies the same radii and rotation to every listed ellipse,
        ''' as one undo step.
        ''' </summary>
        Public Sub SetAll(fids As IList(Of Integer), newRadiusX As Double, newRadiusY As Double, newAngle As Double)
            Dim eops As New List(Of EditOperation)
            For Each fid In fids
                Dim replaceCircleWSame As New ReplaceFeature(Me, fid, New Ellipse(_ellipseLayer.Ellipse(fid).Center, newRadiusX, newRadiusY, newAngle, EllipseSection.All))
                eops.Add(replaceCircleWSame)
            Next
            Dim allEops = New MultiEditOperation(Me, eops)
            ExecutePushUndo(allEops, False)
        End Sub

        ''' <summary>
        ''' Snaps each center's X and Y to the align spacing on their own; radii and rotation stay
        ''' as they were.
        ''' </summary>
        Public Sub SetAlignment(fids As IList(Of Integer), align As Double)
            Dim eops As New List(Of EditOperation)
            For Each fid In fids
                Dim e = _ellipseLayer.Ellipse(fid)
                Dim pt = e.Center
                pt.X = SnapToGrid(pt.X, align)
                pt.Y = SnapToGrid(pt.Y, align)
                Dim newEllipse = New Ellipse(pt, e.RadiusX, e.RadiusY, e.AngleRotation, EllipseSection.All)
                Dim replaceCircleWSame As New ReplaceFeature(Me, fid, newEllipse)
                eops.Add(replaceCircleWSame)
            Next
            Dim allEops = New MultiEditOperation(Me, eops)
            ExecutePushUndo(allEops, False)
        End Sub


#End Region

        ''' <summary>
        ''' Unlike the batch setters this passes True to ExecutePushUndo, then calls
        ''' FeatureClosedInternal for the replaced feature.
        ''' </summary>
        Public Sub ReplaceCircle(fID As Integer, newCircle As Ellipse)
            Dim replace = New ReplaceFeature(Me, fID, newCircle)
            ExecutePushUndo(replace, True)
            FeatureClosedInternal(fID)
        End Sub

        Protected Overrides Sub RenderInsertionOverlay(raster As RasterM, g As IGraphics)


        End Sub

        ''' <summary>
        ''' Draws every selected ellipse through the current Transformer, but only while the mouse
        ''' action has control.
        ''' </summary>
        Protected Overrides Sub RenderMovementOverlay(raster As RasterM, g As IGraphics)

            Dim symbology = ActionSymbology()

            If MouseAction.HasControl Then
                For Each fid In _ellipseLayer.SelectedFeatures.FIDs()
                    Dim ellipse As Ellipse = _ellipseLayer.Ellipse(fid)
                    If ellipse IsNot Nothing Then
                        ellipse.PlotFeatureWithTransform(raster, g, symbology, Transformer)
                    End If
                Next
            End If

        End Sub

        ''' <summary>
        ''' index counts only the non-Nothing ellipses and is used to read SelectedFeatures in the
        ''' same order as FIDs(). If the action has lost control, the first such ellipse may draw
        ''' its bounding box again and the method stops. The Transformer must be a Translate here,
        ''' or the cast fails.
        ''' </summary>
        Protected Overrides Sub RenderScaleOverlay(raster As RasterM, g As IGraphics)

            Dim symbology = ActionSymbology()

            Dim index As Integer = 0
            For Each fid In _ellipseLayer.SelectedFeatures.FIDs()
                Dim ellipse As Ellipse = _ellipseLayer.Ellipse(fid)
                If ellipse IsNot Nothing Then
                    If Not MouseAction.HasControl Then
                        _ellipseLayer.Ellipse(fid).CanDrawModificationBoundingBox = True
                        Exit Sub
                    End If
                    ' Any drag offset hides the stored ellipse's bounding box while the scaled
                    ' preview is drawn.
                    If (CType(Transformer, Translate).DeltaX <> 0) OrElse (CType(Transformer, Translate).DeltaY <> 0) Then
                        _ellipseLayer.Ellipse(fid).CanDrawModificationBoundingBox = False
                    End If

                    If _ellipseLayer.SelectedFeatures(index).SelectedPoints.Count > 0 Then
                        ' Scaling a copy leaves the stored ellipse unchanged; the first selected
                        ' point names the bounding-box handle being dragged.
                        Dim scaledEllipse As New Ellipse(ellipse.Center, ellipse.RadiusX, ellipse.RadiusY, ellipse.AngleRotation, EllipseSection.All)
                        scaledEllipse.ScaleFeature(Transformer, CType(_ellipseLayer.SelectedFeatures(index).SelectedPoints(0), ModificationBoundingBoxIndices))
                        scaledEllipse.PlotFeature(raster, g, symbology, Nothing)
                        scaledEllipse.PlotModificationBoundingBox(raster, g)
                    End If
                    index += 1
                End If
            Next

        End Sub

        ''' <summary>
        ''' Same flow as the scale preview, but the Transformer must be an Affine. Any nonzero
        ''' rotation angle hides the stored bounding box, and a rotated copy is drawn.
        ''' </summary>
        Protected Overrides Sub RenderRotationOverlay(raster As RasterM, g As IGraphics)

            Dim symbology = ActionSymbology()

            Dim index As Integer = 0
            For Each fid In _ellipseLayer.SelectedFeatures.FIDs()
                Dim circle As Ellipse = _ellipseLayer.Ellipse(fid)
                If circle IsNot Nothing Then
                    If Not MouseAction.HasControl Then
                        _ellipseLayer.Ellipse(fid).CanDrawModificationBoundingBox = True
                        Exit Sub
                    End If
                    If (CType(Transformer, Affine).AngleRotationDegrees <> 0) Then
                        _ellipseLayer.Ellipse(fid).CanDrawModificationBoundingBox = False
                    End If

                    If _ellipseLayer.SelectedFeatures(index).SelectedPoints.Count() > 0 Then
                        Dim rotatedEllipse As New Ellipse(circle.Center, circle.RadiusX, circle.RadiusY, circle.AngleRotation, EllipseSection.All)
                        rotatedEllipse.RotateFeature(Transformer)
                        rotatedEllipse.PlotFeature(raster, g, symbology, Nothing)
                        rotatedEllipse.PlotModificationBoundingBox(raster, g)
                    End If
                    index += 1
                End If
            Next

        End Sub

        Protected Overrides Sub RenderAddNewOverlay(raster As RasterM, g As IGraphics)

            Dim symbology = ActionSymbology()
            ' The preview sits at the initial mouse point, moved by the Transformer when there is
            ' one.
            Dim p As PointM = MouseAction.InitialPoint
            If Transformer IsNot Nothing Then
                Transformer.TransformPointM(p)
            End If

            ' No preview is drawn while a selected feature is still open.
            If Not _ellipseLayer.SelectedFeatures.GetFirstOpenFeature Is Nothing Then Exit Sub

            Dim ellipse = New Ellipse(p, OverlayRadiusX, OverlayRadiusY, OverlayAngleRotation, EllipseSection.All)
            ellipse.PlotFeature(raster, g, symbology, Nothing)

        End Sub

        ''' <summary>
        ''' Only in add mode. Each 120-unit wheel notch changes the X radius by 1, rounded to 3
        ''' decimals. Y is then set equal to X, so the wheel always yields a circle. Example: Delta
        ''' -240 takes radius 10 to 8. Delta 60 gives CInt(0.5) = 0 steps. Steps up write the field
        ''' directly. Steps down go through the property, so radius 1 stays 1 because 0 is rejected.
        ''' </summary>
        Public Overrides Sub MouseWheel(sender As Object, e As System.Windows.Forms.MouseEventArgs)
            MyBase.MouseWheel(sender, e)
            If _editorToolBar.IsAddNewFeatureMode Then
                If e.Delta > 0 Then
                    For iteration As Integer = 1 To CInt(e.Delta / 120)
                        _overlayRadiusX += 1
                        _overlayRadiusX = Math.Round(_overlayRadiusX, 3)
                    Next
                Else
                    For iteration As Integer = 1 To CInt(Math.Abs(e.Delta / 120))
                        OverlayRadiusX -= 1
                        OverlayRadiusX = Math.Round(_overlayRadiusX, 3)
                    Next
                End If
                _overlayRadiusY = _overlayRadiusX
                ' The tooltip is shifted right by half the cursor width and shown for 1000 ms with
                ' the short length units.
                Dim adjustedToolTipLoc = New System.Drawing.Point(CInt(e.Location.X + (SharedData.RasMapper.Cursor.Size.Width / 2)), e.Location.Y)
                SharedData.RasMapper.DisplayToolTipAtLocation(adjustedToolTipLoc, _overlayRadiusX.ToString + SharedData.ShortLengthUnits, 1000)
                SharedData.RasMapper.RefreshPlot(False)
            End If
        End Sub

        ''' <summary>
        ''' Adds a Set Default Radius item. An empty reply, including a cancelled InputBox, changes
        ''' nothing. Only a positive number is kept, and only the X radius is updated.
        ''' </summary>
        Public Overrides Function GetExtraToolItems() As List(Of ToolStripMenuItem)
            Dim items As List(Of ToolStripMenuItem) = MyBase.GetExtraToolItems()
            items.Add(New ToolStripMenuItem("Set Default Radius", Nothing,
                                            Sub(ob, ev)
                                                Dim txt As String = InputBox("New Radius?", "Radius?", _overlayRadiusX.ToString)
                                                If Not String.IsNullOrEmpty(txt) Then
                                                    Dim newRadius As Double = 0
                                                    If Double.TryParse(txt, newRadius) AndAlso newRadius > 0 Then
                                                        _overlayRadiusX = newRadius
                                                    End If
                                                End If
                                            End Sub))
            Return items
        End Function

    End Class

End Namespace
