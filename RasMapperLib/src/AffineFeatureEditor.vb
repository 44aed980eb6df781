' Provides the abstract base editor for affine features, adding scale and rotate handles on a
' modification bounding box around the selected feature. GetMouseAction hit-tests the first
' selected feature's handles when no selected feature is open, marks the hovered handle point and
' sets a direction-aware cursor. RenderOverlay then sends the Rotate or Scale hover states to the
' subclass overlay methods. A rotation builds an Affine from the feature's center-rotation segment
' and pushes an undoable TransformPointsOnFeature. After a rotation or a successful move, every
' selected feature is flagged to draw its bounding box. _affineLayer is the base layer, cast once
' so the affine-specific queries can be used.
Imports Utility.Geospatial
Imports RasMapperLib.EditLayers.EditOperations
Public MustInherit Class AffineFeatureEditor
    Inherits EditLayers.FeatureEditor

    Private _affineLayer As AffineFeatureLayer
    Public Sub New(fLayer As FeatureLayer)
        MyBase.new(fLayer)
        ' The cast fails at construction if the layer passed in is not an AffineFeatureLayer, so
        ' every later use of _affineLayer can rely on it.
        _affineLayer = DirectCast(CObj(fLayer), AffineFeatureLayer)
    End Sub
    Public Overrides ReadOnly Property Type As Type
        Get
            Return GetType(AffineFeature)
        End Get
    End Property
    ''' <summary>
    ''' This override and the next two draw nothing, so no insertion, movement or add-new overlay
    ''' appears for affine features.
    ''' </summary>
    Protected Overrides Sub RenderInsertionOverlay(raster As RasterM, g As IGraphics)
    End Sub
    Protected Overrides Sub RenderMovementOverlay(raster As RasterM, g As IGraphics)
    End Sub
    Protected Overrides Sub RenderAddNewOverlay(raster As RasterM, g As IGraphics)
    End Sub
    Friend Function RotatePointsOnFeature(raster As RasterM, delta As PointM, selFt As SelectedFeature,
                                          Optional allowToleranceRejections As Boolean = True) As Boolean
        ' With tolerance rejections on, a drag too short for LengthTooShort returns False before
        ' any undo entry is pushed, so tiny mouse jitters leave the feature and the undo stack
        ' untouched.
        If (allowToleranceRejections) Then
            If LengthTooShort(delta, raster) Then
                Return False
            End If
        End If
        Dim affineTransform As Affine = GetAffineTransform(delta, selFt)
        Me.ExecutePushUndo(New TransformPointsOnFeature(Me, selFt, affineTransform, True), False)
        ShowModificationBoundingBoxForSelectedFeatures()
        Return True
    End Function
    ''' <summary>
    ''' The target segment is the feature's center-rotation segment translated by the drag delta,
    ''' and Affine is built from the source and target pair, so the transform follows the mouse
    ''' offset.
    ''' </summary>
    Friend Function GetAffineTransform(delta As PointM, selFt As SelectedFeature) As Affine
        Dim sourceCR As SegmentM = _affineLayer.AffineFeature(selFt.FID).GetSegmentCenterRotation()
        Dim targetCR As SegmentM = _affineLayer.AffineFeature(selFt.FID).GetSegmentCenterRotationTranslated(delta)
        Return New Affine(sourceCR, targetCR)
    End Function
    Protected Overrides Function MovePointsOnFeature(raster As RasterM, delta As PointM, selFt As SelectedFeature,
                                                     Optional acknowledgeFeatureNotOpen As Boolean = False,
                                                     Optional allowToleranceRejections As Boolean = True) As Boolean
        ' The bounding-box flags are set only when the base move succeeds; a rejected move returns
        ' False and leaves them as they were.
        If Not MyBase.MovePointsOnFeature(raster, delta, selFt, acknowledgeFeatureNotOpen, allowToleranceRejections) Then
            Return False
        End If
        ShowModificationBoundingBoxForSelectedFeatures()
        Return True
    End Function

    ''' <summary>
    ''' Flags every selected feature, not just the one moved;
    ''' AffineFeatureLayer.PlotSelectedFeatures reads this flag when drawing features that are not
    ''' open.
    ''' </summary>
    Private Sub ShowModificationBoundingBoxForSelectedFeatures()
        For Each fid As Integer In _affineLayer.SelectedFeatures.FIDs()
            _affineLayer.AffineFeature(fid).CanDrawModificationBoundingBox = True
        Next
    End Sub

    Public Overrides Function RenderOverlay(plot As Plot, g As IGraphics) As MouseHoverState
        '... When a selected feature is the current feature, then the Mouse action variables are updated and rendered here.
        Dim state As MouseHoverState = MyBase.RenderOverlay(plot, g)
        ' A hover state reported by the base editor takes precedence; _mouseAction is checked for
        ' Rotate or Scale only when the base reports None.
        If (state = MouseHoverState.None) Then
            If (_mouseAction Is Nothing OrElse _mouseAction.State = MouseHoverState.None) Then
                Return MouseHoverState.None
            End If

            Dim raster As RasterM = plot.Raster
            If (_mouseAction.State = MouseHoverState.Rotate) Then
                RenderRotationOverlay(raster, g)
                Return MouseHoverState.Rotate
            End If

            If (_mouseAction.State = MouseHoverState.Scale) Then
                RenderScaleOverlay(raster, g)
                Return MouseHoverState.Scale
            End If
        End If
        Return state
    End Function
    ''' <summary>
    ''' The handle index turns into a cursor direction. Each index from 2 to 7 adds a further 45
    ''' degrees, and 0 and 8 add 315, on top of the feature rotation taken mod 360. The sum falls
    ''' into 45-degree sectors centred on 0, 45, 90 and so on, and opposite sectors share a cursor.
    ''' Example: rotation 30 and handle 3 give 120, which lies in 112.5 to 157.5 and yields
    ''' SizeNWSE. Index 1 adds nothing.
    ''' </summary>
    Protected Overloads Function GetDesiredCursorBasedOnMouseHoverAction(action As MouseHoverAction, featureAngleRotation As Double) As Cursor
        If action.State = MouseHoverState.Scale Then
            If action.HoveredFeature.SelectedPoints.Count > 0 Then
                Dim rotation As Double = featureAngleRotation Mod 360.0#
                Dim selPtIndex As Integer = action.HoveredFeature.SelectedPoints(0)
                Select Case selPtIndex
                    Case 2
                        rotation += 45.0#
                    Case 3
                        rotation += 90.0#
                    Case 4
                        rotation += 135.0#
                    Case 5
                        rotation += 180.0#
                    Case 6
                        rotation += 225.0#
                    Case 7
                        rotation += 270.0#
                    Case 0, 8
                        rotation += 315.0#
                End Select
                rotation = rotation Mod 360.0#

                If (rotation >= 337.5) OrElse (rotation < 22.5) Then
                    Return RASMapper.ActionCursors.SizeNS
                ElseIf (rotation >= 22.5 AndAlso rotation < 67.5) Then
                    Return RASMapper.ActionCursors.SizeNESW
                ElseIf (rotation >= 67.5 AndAlso rotation < 112.5) Then
                    Return RASMapper.ActionCursors.SizeWE
                ElseIf (rotation >= 112.5 AndAlso rotation < 157.5) Then
                    Return RASMapper.ActionCursors.SizeNWSE
                ElseIf (rotation >= 157.5 AndAlso rotation < 202.5) Then
                    Return RASMapper.ActionCursors.SizeNS
                ElseIf (rotation >= 202.5 AndAlso rotation < 247.5) Then
                    Return RASMapper.ActionCursors.SizeNESW
                ElseIf (rotation >= 247.5 AndAlso rotation < 292.5) Then
                    Return RASMapper.ActionCursors.SizeWE
                ElseIf (rotation >= 292.5 AndAlso rotation < 337.5) Then
                    Return RASMapper.ActionCursors.SizeNWSE
                End If
            Else
                ' A Scale state with no selected handle point falls back to the hand cursor.
                Return Cursors.Hand
            End If
        End If

        If (action.State = MouseHoverState.Rotate) Then
            Return RASMapper.ActionCursors.Rotation
        End If

        ' When neither Scale nor Rotate applies, the cursor comes from the base editor's
        ' one-argument overload.
        Return MyBase.GetDesiredCursorBasedOnMouseHoverAction(action)
    End Function

    Protected Overrides Function GetMouseAction(pt As PointM, raster As RasterM, sender As Object) As MouseHoverAction
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Dim result As New MouseHoverAction
        ' The tolerance is converted from a cell count to map units. Example: a NearPointTolerance
        ' of 5 with cell size 2 gives a hit radius of 10.
        Dim dist As Double = SharedData.NearPointTolerance * raster.CellSize
        result.InitialPoint = pt
        '... This 'sender' is the PictureBox control
        Dim pix As PictureBox = CType(sender, PictureBox)
        Dim currentCursor As Cursor = Cursors.Default

        '... Now look to see if certain points are hit for modifiable AffineFeatures.
        If (_editorToolBar.IsEditFeatureMode AndAlso Me.CanEditExistingFeatures) Then
            ' If any selected feature is open, handle hit-testing is skipped and the base editor
            ' handles the mouse.
            Dim selFt As SelectedFeature = _affineLayer.SelectedFeatures.GetFirstOpenFeature()
            '... We only allow moving of points if a single feature is selected We can change attributes of multiple affine features.
            If (selFt Is Nothing) Then
                selFt = _affineLayer.SelectedFeatures.FirstOrDefault()
                If (selFt IsNot Nothing) Then
                    Dim fid As Integer = selFt.FID
                    Dim pointHitIndex As Integer = _affineLayer.SpatialQueryModificationBoundingBox(fid, pt, dist)
                    If (pointHitIndex <> -1) Then
                        result.HoveredFeature = New SelectedFeature(fid)
                        ' Index 9 is what SpatialQueryModificationBoundingBox returns for the
                        ' rotation point; any other hit index is a bounding-box vertex and means
                        ' scaling.
                        If (pointHitIndex = 9) Then
                            '... Special use case
                            result.State = MouseHoverState.Rotate
                        Else
                            result.State = MouseHoverState.Scale
                        End If
                        ' The hit handle is recorded as the hovered feature's only selected point,
                        ' which is where GetDesiredCursorBasedOnMouseHoverAction reads it from.
                        result.HoveredFeature.SelectPoint(pointHitIndex, True)
                        Dim featureAngleRotation As Double = _affineLayer.AffineFeature(fid).AngleRotation
                        currentCursor = GetDesiredCursorBasedOnMouseHoverAction(result, featureAngleRotation)
                        ' The cursor is reassigned only when it differs, so repeated mouse moves
                        ' over the same handle don't keep setting it.
                        If (pix.Cursor <> currentCursor) Then
                            pix.Cursor = currentCursor
                        End If
                        sw.Stop()
                        Return result
                    End If
                End If
            End If
        End If

        ' Reached when not in edit-feature mode, when a feature is open, when nothing is selected,
        ' or when no handle is within the tolerance.
        Return MyBase.GetMouseAction(pt, raster, sender)
    End Function

    Protected Overrides Function ThisEditorShouldForceHandCursorWhenNotHand() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Snaps v to the nearest multiple of align; a remainder of exactly half rounds up. With
    ''' align 10, 23 becomes 20, while 27 and 25 become 30.
    ''' </summary>
    Protected Shared Function SnapToGrid(v As Double, align As Double) As Double
        ' Math.Floor keeps r within 0 up to align for negative v as well. Example: -23 with align
        ' 10 gives r = 7 and returns -20. An align of 0 makes r NaN, and the result is NaN.
        Dim r As Double = v - align * Math.Floor(v / align)
        If r < align / 2 Then
            Return v - r
        End If
        Return v + (align - r)
    End Function

    ''' <summary>
    ''' Subclasses draw the scale and rotation overlays; RenderOverlay calls these only while
    ''' _mouseAction is in the matching state.
    ''' </summary>
    Protected MustOverride Sub RenderScaleOverlay(raster As RasterM, g As IGraphics)
    Protected MustOverride Sub RenderRotationOverlay(raster As RasterM, g As IGraphics)
End Class
