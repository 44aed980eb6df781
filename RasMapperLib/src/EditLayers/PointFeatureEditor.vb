' Edits layers in which each feature is one point, so features are never opened for vertex
' editing. The insertion and movement overlays enforce this by throwing when an open feature is
' found. The tree view menu adds a table editor that rebuilds the whole layer from the edited
' coordinates, dropping all attributes.
Imports RasMapperLib.EditLayers.EditOperations

Namespace EditLayers
    Public Class PointFeatureEditor
        Inherits FeatureEditor

        Private Const PointFeatureOpenError As String = "PointFeature should not be open."

        ''' <summary>
        ''' Features handled by this editor are single Point objects.
        ''' </summary>
        Private _Type As Type = GetType(Point)
        Private _pointLayer As PointFeatureLayer

        Public Overrides ReadOnly Property Type() As Type
            Get
                Return _Type
            End Get
        End Property

        Public Sub New(pointLayer As PointFeatureLayer)
            MyBase.New(pointLayer)
            _pointLayer = pointLayer
        End Sub

        Protected Overrides Sub RenderInsertionOverlay(raster As RasterM, g As Graphics)
            'Does not require editing layer in order to render action overlay.
            If _pointLayer.SelectedFeatures.GetFirstOpenFeature() Is Nothing = False Then
                Throw New ArgumentException(PointFeatureOpenError)
            End If
        End Sub

        Protected Overrides Sub RenderMovementOverlay(raster As RasterM, g As Graphics)
            Dim symbology = ActionSymbology

            'Does not require editing layer in order to render action overlay.
            If _pointLayer.SelectedFeatures.GetFirstOpenFeature() Is Nothing = False Then
                Throw New ArgumentException(PointFeatureOpenError)
            End If

            ' A preview is drawn only while Control is held. It shows each selected feature's
            ' point after transformation.
            If MouseAction.HasControl Then
                'Draw ALL selected features, not just the moved vertex

                For Each fid In _pointLayer.SelectedFeatures.FIDs()
                    ' The point is looked up by indexing the layer's Points with the FID.
                    Dim pt = _pointLayer.Points()(fid).PointM()

                    Transformer.TransformPointM(pt)

                    pt.PlotGraphic(raster, g, symbology)
                Next
            End If
        End Sub

        Protected Overrides Sub RenderAddNewOverlay(raster As RasterM, g As Graphics)
            Dim screenPt = MouseAction.InitialPoint

            If Transformer IsNot Nothing Then
                Transformer.TransformPointM(screenPt)
            End If

            screenPt.PlotGraphic(raster, g, ActionSymbology)
        End Sub

        Public Overrides Sub OnTreeviewLayerRightClicked(cms As ContextMenuStrip)
            MyBase.OnTreeviewLayerRightClicked(cms)

            Dim editPoints = New ToolStripMenuItem("Edit/View Points", My.Resources.edit_xy,
                Sub(ob, ev)
                    Me.EditPoints()
                End Sub)

            ' The item goes in at position 4 of the base menu.
            cms.Items.Insert(4, editPoints)
        End Sub

        Private Sub EditPoints()
            If MessageBox.Show("You are about to EDIT X,Y point data - ALL Attribute information will be LOST!!" & vbCrLf &
             "Do you wish to continue, anyway?", "Edit Points", MessageBoxButtons.YesNo) = DialogResult.No Then
                Return
            End If

            Dim pts = New PointMs()
            ' One row is built per feature, in FID order, so 3 features give 3 rows.
            For m = 0 To _pointLayer.FeatureCount() - 1
                Dim pt As Point = _pointLayer.Feature(m)
                pts.Add(pt.PointM())
            Next

            Dim editor = New EditPoints(Nothing, False)
            editor.lblName.Text = _pointLayer.FeatureCount().ToString() + " Points"

            ' Cancelling the dialog leaves the layer unchanged.
            If Not editor.Edit(pts) Then
                Return
            End If

            ' The table is cleared, and one new feature is added per edited row in row order. The
            ' old attributes are not carried over.
            _pointLayer.ResetFeatureTable()

            For m = 0 To pts.Count - 1
                Dim pt = New Point(pts(m))

                _pointLayer.AddFeature(pt)
            Next

            ' The map is replotted so the new point set is shown.
            SharedData.RasMapper.PlotLayers(Nothing)
        End Sub
    End Class
End Namespace
