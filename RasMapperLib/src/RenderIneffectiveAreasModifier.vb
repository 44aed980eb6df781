''' <summary>
''' Draws ineffective flow areas on cross sections. Each ineffective block's left and right stations
''' are located along the section polyline, and the stretch of line between them is cut out. That
''' stretch is turned into an offset polygon and filled with the ineffective-area symbology. Blocks
''' whose extent falls outside the visible raster are skipped.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Public Class RenderIneffectiveAreasModifier(Of T As RASXS)
    Inherits RenderModifier(Of T)

    Public Sub New(lyr As T)
        MyBase.New(lyr)
    End Sub

    ''' <summary>
    ''' Stations are distances from the first vertex of the section line. The result follows the
    ''' line through any vertices between the two stations, rather than drawing a straight chord.
    ''' </summary>
    Public Shared Function GetIneffectiveBlockPolyline(xsLine As Polyline, ineffectiveBlock As RASXS.IneffectiveBlock) As Polyline
        Dim startPt As PointOnPolyline = xsLine.PointAtDistance(ineffectiveBlock.LeftStation)
        Dim endPt As PointOnPolyline = xsLine.PointAtDistance(ineffectiveBlock.RightStation)
        Return xsLine.PolylineSubsection(startPt, endPt)
    End Function

    Public Overrides Sub PlotLayer(plot As Plot, g As IGraphics)
        Dim rast As RasterM = plot.Raster
        Dim fontSize As Single = 100.0F 'label size in unprojected georeferenced feet
        If SharedData.UnitsSystem() = SharedData.sSIUnits Then
            ' Converts the 100-foot cap to metres, giving 30.48, when the project uses SI units.
            fontSize *= 0.3048
        End If
        Dim pts As New PointMs
        For i As Integer = 0 To Me.Layer.FeatureCount - 1
            Dim ineffectiveBlocks As List(Of RASXS.IneffectiveBlock) = Me.Layer.GetIneffectives(i)
            ' A feature with no ineffective blocks returns Nothing and is passed over.
            If Not ineffectiveBlocks Is Nothing Then
                For j As Integer = 0 To ineffectiveBlocks.Count - 1

                    Dim ptStartDistance As Single = ineffectiveBlocks(j).LeftStation
                    Dim ptEndDistance As Single = ineffectiveBlocks(j).RightStation
                    Dim ptStart As PointOnPolyline = Me.Layer.GetPolyline(i).PointAtDistance(ptStartDistance)
                    Dim ptEnd As PointOnPolyline = Me.Layer.GetPolyline(i).PointAtDistance(ptEndDistance)
                    Dim ineffectivepolyline As Polyline = GetIneffectiveBlockPolyline(Me.Layer.GetPolyline(i), ineffectiveBlocks(j))
                    ' The bounding-rectangle test avoids building polygons for blocks that cannot
                    ' appear in this plot.
                    If ineffectivepolyline.MBROverlaps(rast) Then
                        ' Width is the smaller of ten raster cells and the label size. For
                        ' example, cell size 5 gives 50 against 100, so 50 is used, and polygon
                        ' thickness stays tied to zoom until the cap is reached.
                        ineffectivepolyline.GetOffsetPolygon(Math.Min(10 * plot.Raster.CellSize, fontSize)).PlotFeature(plot.Raster, g, SharedData.LayerSymbology.IneffectFlowAreas)
                    End If
                Next
            End If
        Next

    End Sub

End Class
