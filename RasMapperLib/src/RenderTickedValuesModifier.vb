Imports System.Drawing


''' <summary>
''' This type of modifier places perpendicular ticks centered on the raster polyline color and values at intervals along the line
''' </summary>
Public MustInherit Class RenderTickedValuesModifier(Of T As RASXS)
    Inherits RenderModifier(Of T)

    Public Sub New(lyr As T)
        MyBase.New(lyr)
    End Sub
    ''' <summary>
    ''' Draws a perpendicular tick at the start of each segment and a label at its midpoint, plus a
    ''' closing tick at the polyline's end. Segments must come in order along the line.
    ''' </summary>
    Public Sub RenderLabelTicks(polyline As Polyline, plottedSegmentsAndLabelValues As System.Collections.Generic.Dictionary(Of SegmentM, String), plot As Plot, g As IGraphics, Optional mask As Byte() = Nothing)

        Static stringBrush As Brush = New SolidBrush(Color.Black)
        Dim stringFont As Font = SharedData.RegularFont

        Static tickPen As Pen = New Pen(Drawing.Brushes.Black, 1.0F)

        Dim rast As RasterM = plot.Raster
        'sligtly hacky for manning's and reach lengths:
        If plottedSegmentsAndLabelValues.Count = 0 Then
            Exit Sub
        End If

        Dim firstPt As PointM = polyline(0)
        Dim lastPt As PointM = polyline(polyline.Count - 1)
        ' Tick length is ten cells, which keeps its screen size fixed: a cell size of 2 gives a
        ' tick 20 units long.
        Dim tickSize As Single = 10 * rast.CellSize
        'Render a tick at the start of the n-value line
        Dim isFirstTick As Boolean = True
        Dim lastTickSeg As SegmentM

        For Each kvp As System.Collections.Generic.KeyValuePair(Of SegmentM, String) In plottedSegmentsAndLabelValues

            Dim tickSeg As SegmentM = kvp.Key
            lastTickSeg = tickSeg
            'these will always be provided in downstream to upstream order
            If isFirstTick Then
                isFirstTick = False
                ' Only the first segment is checked. It is skipped when it doesn't start within
                ' 0.0001 of the line's first point, for example after clipping.
                If Not firstPt.DistanceTo(tickSeg.A) < 0.0001 Then
                    Continue For
                End If
            End If
            Polyline.ComputeBestRoundingDisplay(tickSeg.Length)
            'if this segment beings at the first point, render the first tick
            Dim pt As System.Drawing.Point
            ' The label position is chosen from the tick just drawn at the segment start.
            Dim strPos As Utilities.Drawing.StringPosition = Utilities.Drawing.BestSegmentLabelStringPosition(RenderTick(rast, g, tickPen, tickSize, tickSeg, tickSeg.A), rast, pt)
            pt = rast.CreatePixelPoint(tickSeg.MidPoint)
            Utilities.Drawing.DrawStringCheckOverlap(rast, mask, g, stringFont, stringBrush, strPos, pt.X, pt.Y, kvp.Value)


        Next

        ' The closing tick is drawn only when the last segment ends within 0.0001 of the line's
        ' last point.
        If lastPt.DistanceTo(lastTickSeg.B) < 0.0001 Then
            RenderTick(rast, g, tickPen, tickSize, lastTickSeg, lastTickSeg.B)
        End If
    End Sub

    ''' <summary>
    ''' Builds a segment of length tickSize perpendicular to seg, centres it on segPt, draws it and
    ''' returns it.
    ''' </summary>
    Private Shared Function RenderTick(raster As RasterM, g As IGraphics, tickPen As Pen, tickSize As Single, ByRef seg As SegmentM, segPt As PointM) As SegmentM
        Dim tickSeg As SegmentM = seg.PerpendicularSegment(tickSize)
        tickSeg.MoveMidpointTo(segPt)
        tickSeg.PlotGraphic(raster, g, tickPen)

        Return tickSeg
    End Function

End Class
