''' <summary>
''' Draws blocked obstructions on cross sections. Each obstruction's left and right stations are
''' mapped to points along its section line, and the part of the line between them is cut out. That
''' piece is then widened into an offset polygon and filled with the blocked-obstruction symbology,
''' but only when it overlaps the visible raster.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Public Class RenderBlockedObstructionsModifier(Of T As RASXS)
    Inherits RenderModifier(Of T)
    Public Sub New(lyr As T)
        MyBase.New(lyr)

    End Sub
    ''' <summary>
    ''' The stations are treated as distances along the polyline from its first vertex.
    ''' PointAtDistance turns each into a point on the line, and PolylineSubsection returns the path
    ''' between the two points, bends included.
    ''' </summary>
    Public Shared Function GetObstructionPolyline(xsLine As Polyline, obstruction As RASXS.Obstruction) As Polyline

        Dim startPt As PointOnPolyline = xsLine.PointAtDistance(obstruction.LeftStation)
        Dim endPt As PointOnPolyline = xsLine.PointAtDistance(obstruction.RightStation)
        Return xsLine.PolylineSubsection(startPt, endPt)
    End Function
    Public Overrides Sub PlotLayer(plot As Plot, g As IGraphics)
        Dim rast As RasterM = plot.Raster
        Dim fontSize As Single = 100.0F 'label size in unprojected georeferenced feet
        ' Under SI units the 100-foot size becomes 30.48, the same length in metres.
        If SharedData.UnitsSystem() = SharedData.sSIUnits Then
            fontSize *= 0.3048
        End If
        Dim pts As New PointMs
        For i As Integer = 0 To Me.Layer.FeatureCount - 1
            Dim obstructions As List(Of RASXS.Obstruction) = Me.Layer.GetObstructions(i)
            If Not obstructions Is Nothing Then
                For j As Integer = 0 To obstructions.Count - 1

                    Dim ptStartDistance As Single = obstructions(j).LeftStation
                    Dim ptEndDistance As Single = obstructions(j).RightStation
                    Dim ptStart As PointOnPolyline = Me.Layer.GetPolyline(i).PointAtDistance(ptStartDistance)
                    Dim ptEnd As PointOnPolyline = Me.Layer.GetPolyline(i).PointAtDistance(ptEndDistance)
                    Dim obsPoly As Polyline = GetObstructionPolyline(Me.Layer.GetPolyline(i), obstructions(j))
                    ' Obstructions whose bounding rectangle misses the raster extent are skipped
                    ' before the polygon is built.
                    If obsPoly.MBROverlaps(rast) Then
                        ' The polygon's offset is the smaller of ten cells and the label size.
                        ' With a cell size of 2 this gives 20. With a cell size of 50 the 100-foot
                        ' cap gives 100, which stops the shapes growing without limit when zoomed
                        ' out.
                        obsPoly.GetOffsetPolygon(Math.Min(10 * plot.Raster.CellSize, fontSize)).PlotFeature(plot.Raster, g, SharedData.LayerSymbology.BlockedObstructs)
                    End If
                Next
            End If
        Next

    End Sub
End Class
