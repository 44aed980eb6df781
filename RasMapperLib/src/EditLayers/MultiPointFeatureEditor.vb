' Provides the base editor for layers whose features are collections of points, and draws the
' temporary graphics shown during mouse actions. Each overlay routine reads the point from
' MouseAction and maps it through Transformer when one is set. It then plots the result with
' ActionSymbology onto the given raster and Graphics.
Imports RasMapperLib.EditLayers.EditOperations

Namespace EditLayers
    Public Class MultiPointFeatureEditor
        Inherits FeatureEditor

        Private Const MaxPointsToRender As Int32 = 15000

        Private _ptsLayer As MultiPointFeatureLayer

        Public Overrides ReadOnly Property Type() As Type
            Get
                ' Features handled by this editor are Points collections.
                Return GetType(Points)
            End Get
        End Property

        Public Sub New(ptsLayer As MultiPointFeatureLayer)
            MyBase.New(ptsLayer)
            _ptsLayer = ptsLayer
        End Sub

        Protected Overrides Sub RenderInsertionOverlay(raster As RasterM, g As Graphics)

            'Only allow points to be inserted on the feature that is already being edited.
            If _ptsLayer.SelectedFeatures.GetFirstOpenFeature() Is Nothing Then
                Return
            End If

            Dim pt = MouseAction.InitialPoint

            Dim tpt As PointM = pt

            If Transformer IsNot Nothing Then
                Transformer.TransformPointM(tpt)
            End If

            tpt.PlotGraphic(raster, g, ActionSymbology)
        End Sub

        Protected Overrides Sub RenderMovementOverlay(raster As RasterM, g As Graphics)
            Dim symbology = ActionSymbology

            Dim sf = _ptsLayer.SelectedFeatures.GetFirstOpenFeature()

            'If an open feature is selected, render selected vertices
            If sf IsNot Nothing Then
                Dim pts = _ptsLayer.Points(sf.FID)

                If MouseAction.HasControl Then
                    'Draw ALL selected vertices, not just the moved vertex

                    For Each id In sf.SelectedPoints
                        Dim pt = pts.PointM(id)

                        Transformer.TransformPointM(pt)

                        pt.PlotGraphic(raster, g, symbology)
                    Next
                ElseIf MouseAction.HoveredFeature IsNot Nothing AndAlso MouseAction.HoveredFeature.IsOpen AndAlso MouseAction.HoveredFeature.SelectedPoints.Count = 1 Then
                    Dim id = MouseAction.HoveredFeature.SelectedPoints.First()
                    ' A selected index at or past the point count is ignored. For example, id 10
                    ' on a 10-point feature returns without drawing.
                    If id >= pts.Count Then Return
                    Dim pt = pts.PointM(id)
                    pt.PlotGraphic(raster, g, symbology)
                End If

            ElseIf MouseAction.HasControl Then
                ' Each whole selected feature is drawn through PlotGraphicTransform with the
                ' current Transformer.
                For Each fid In _ptsLayer.SelectedFeatures.FIDs()
                    Dim pts = _ptsLayer.Points(fid)
                    pts.PlotGraphicTransform(raster, g, Transformer, symbology)
                Next
            End If
        End Sub

        Protected Overrides Sub RenderAddNewOverlay(raster As RasterM, g As Graphics)
            'Draw point at initial position.
            Dim pt = MouseAction.InitialPoint
            Dim tpt As PointM = pt

            If Transformer IsNot Nothing Then
                Transformer.TransformPointM(tpt)
            End If

            tpt.PlotGraphic(raster, g, ActionSymbology)
        End Sub

    End Class
End Namespace
