Option Strict On
Option Explicit On

Imports Geospatial.GDALAssist
Imports Geospatial.GDALAssist.Render
Imports RasMapperLib.Mapping
Imports RasMapperLib.SelectMapTypes
Imports RASMapperLib.RASGeneral
Imports System.ComponentModel
Imports System.Threading.Thread
Imports RasMapperLib.Utility
Imports RasMapperLib.General
Imports System.Threading
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging

Partial Public Class RASMapper

    Inherits System.Windows.Forms.Form

    'Measurement tool 
    'Measurement tool 
    'End Measurement tool 


    'Animation

#Region "Base 2nd level Plotting"

    ''' <summary>
    ''' Draws the generic graphic elements, the profile lines and the measurement segments to the frame's 2nd level bitmap.
    ''' </summary>
    ''' <param name="frame">The frame out of the internal framebuffer to plot to the graphics.</param>
    Private Sub Compute2ndLevelBitmap(frame As Frame)
        ' When plotting is disabled the previous 2nd-level bitmap is left as it was and the
        ' snapshot is not invalidated.
        If DisablePlotLayers Then
            Return
        End If
        Dim r = frame.Raster
        Dim g = frame.plot

        Using g2 As Graphics = Graphics.FromImage(frame.Bitmap2ndLevel)
            ' Clearing first keeps graphics from the previous draw from showing through, since
            ' this bitmap is redrawn in full every time.
            g2.Clear(_clearColor)

            'Now plot any dynamic graphics that should always appear above the generic graphics, like PointM measurment tool.
            For Each gi In _graphicElements
                gi.PlotGraphic(r, g2, SharedData.SelectedSymbology)
            Next

            ' Profile lines are drawn only while the lines tab is the selected tab; on any other
            ' tab none of them appear.
            If tbOptions.SelectedTab Is tbPageLines Then
                For i = 0 To _profileLines.FeatureCount - 1
                    Dim pl = _profileLines(i)
                    If r.Overlaps(pl) = False Then Continue For
                    ' The selected line is found by name, so every feature whose name equals the
                    ' list selection is drawn as selected. It gets the selected pen, its vertices
                    ' and optional ticks; the rest get the highlight pen.
                    If CStr(lstProfileLines.SelectedItem) = _profileLines.GetFeatureName(i) Then
                        pl.PlotGraphic(r, g2, SharedData.SelectedPen, Nothing)
                        For p = 0 To pl.PointMCount - 1
                            Dim ppt = pl.PointM(p)
                            ' Only vertices inside the raster are drawn, even when part of the
                            ' line lies outside it.
                            If r.Contains(ppt) Then
                                ppt.PlotGraphic(r, g2, SharedData.SelectedSymbology)
                            End If
                        Next
                        If ToggleProfileLineTicksToolStripMenuItem.Checked Then RenderTicks(frame, pl, g2)
                    Else
                        pl.PlotGraphic(r, g2, SharedData.HighlightPen, Nothing)
                    End If
                Next
            End If

            If _measurePoints.Count > 0 Then
                RenderMeasurementSegments(r, g2)
            End If

        End Using

        ' The frame's snapshot is invalidated after drawing so the next composite picks up this
        ' new layer.
        frame.InvalidateSnapshot()
    End Sub
#End Region

#Region "Box Filter Overlay Plotting"

    ''' <summary>
    ''' Composes a passed-in frame's overlay bitmap.
    ''' </summary>
    ''' <param name="frame">The frame whose overlay bitmap is being composed.</param>
    ''' <remarks>Overlays are drawn here:
    ''' <list type="number">
    ''' 	<item>Standard Profile Overlay</item>
    ''' 	<item>Standard Legend Overlay</item>
    ''' 	<item>Standard Selection Overlay</item>
    ''' </list>
    ''' <para>This function utilizes the frame's BitmapBase.</para>
    ''' </remarks>
    Private Sub ComputeOverlayBitmap(frame As Frame)
        If DisablePlotLayers Then
            Return
        End If
        Using g As Graphics = Graphics.FromImage(frame.BitmapOverlay)
            g.Clear(_clearColor)
            ' All three overlays sample the same BitmapBase for their blurred backdrop. Each one
            ' draws onto the overlay bitmap, so a later overlay covers an earlier one where they
            ' overlap.
            DrawStandardProfileOverlay(g, frame.BitmapBase, RenderPosition.TopRight)
            DrawStandardLegendOverlay(g, frame.BitmapBase)
            DrawStandardSelectionOverlay(g, frame.BitmapBase, RenderPosition.TopDeadCenter)

        End Using
    End Sub

    ''' <summary>
    ''' Render tick marks on each line in the supplied bitmap graphic window.
    ''' </summary>
    ''' <param name="g">The graphics window to draw the ticks to.</param>
    Private Sub RenderTicks(frame As Frame, pline As PolyLine, g As Graphics)
        Dim r = frame.Raster
        Dim lineLength = pline.Length

        ' Major tick spacing is asked for as 100 cells of ground distance, e.g. CellSize 2
        ' requests 200 units. SplitLineEvenly returns the spacing it really used in actualRes so
        ' the ticks fit the line length evenly.
        Dim cellsPerTick = 100 * r.CellSize
        Dim actualRes As Double
        Dim majorTicksList = pline.SplitLineEvenly(cellsPerTick, actualRes)

        ' Minor ticks fall at one fifth of the real major spacing, e.g. actualRes 200 gives a
        ' minor tick every 40 units.
        Dim lenBetweenTics As Double = actualRes / 5
        Dim minorTicksList = pline.SplitLineExactly(lenBetweenTics, False)

        ' Static pens are created on the first call and shared by every later call on this form.
        Static pen As New Pen(Brushes.Black, 2), minorPen As New Pen(Brushes.Black, 1)
        Dim majorTicLen, minorTicLen As Single
        ' Tick lengths are given in map units as 20 and 15 cells, so they scale with the raster's
        ' cell size.
        majorTicLen = CSng(20 * r.CellSize)
        minorTicLen = CSng(15 * r.CellSize)

        Dim fontIndex As Integer
        If cellsPerTick > 1000 Then
            fontIndex = 0
        ElseIf cellsPerTick > 100 Then
            fontIndex = 1
        ElseIf cellsPerTick > 10 Then
            fontIndex = 2
        ElseIf cellsPerTick > 1 Then
            fontIndex = 3
        ElseIf cellsPerTick > 0.1 Then
            fontIndex = 4
        ElseIf cellsPerTick > 0.01 Then
            fontIndex = 5
        Else
            fontIndex = 6
        End If

        ' A tick is drawn across the line at its point, and the label that follows it shows that
        ' tick's station, rounded to fontIndex decimal places.
        Dim station As Double
        Dim DrawTicMark = Sub(poipo As PointOnPolyline, ticPen As Pen, ticLen As Single)
                              station = pline.DistanceAlong(poipo)
                              Dim tickSeg As SegmentM = pline.Segment(System.Math.Min(poipo.SegmentIndex, pline.SegmentCount - 1)).PerpendicularSegment(ticLen)
                              tickSeg.MoveMidpointTo(poipo.PointM)
                              tickSeg.PlotGraphic(r, g, ticPen)
                          End Sub
        Dim DrawLabel = Sub(pt As PointF)
                            Dim px As System.Drawing.Point = r.CreatePixelPoint(pt.X, pt.Y)
                            Utility.Drawing.DrawStringCheckOverlap(r, Nothing, g, SharedData.RegularFont, Brushes.Black, Utility.Drawing.StringPosition.Left, px.X, px.Y, System.Math.Round(station, fontIndex).ToString())
                        End Sub

        Dim baseBitmap = frame.BitmapBase

        ' Labels are drawn only for the major ticks; each tick's label is placed at that tick's
        ' point.
        Dim drawTicks = Sub(ticsList As List(Of PointOnPolyline), ticDist As Double, ticPen As Pen, withLabels As Boolean)
                            Dim pt As PointF
                            For Each poipo In ticsList
                                pt = poipo.CartesianCoordinates()
                                DrawTicMark(poipo, ticPen, CSng(ticDist))
                                If withLabels Then DrawLabel(pt)
                            Next
                        End Sub

        ' Major ticks are drawn before minor ones, so a minor tick at the same spot is drawn over
        ' the major tick with the thinner pen.
        drawTicks(majorTicksList, majorTicLen, pen, True)
        drawTicks(minorTicksList, minorTicLen, minorPen, False)

    End Sub

    Private Sub RenderMeasurementSegments(rast As RasterM, g As Graphics)
        For i = 0 To _measurePoints.SegmentCount - 1
            _measurePoints.Segment(i).PlotGraphic(rast, g, SharedData.DrawLinePen)
        Next
    End Sub

    ''' <summary>
    ''' Draws a <see cref="RASMapper.RenderPosition">RenderPosition</see>-positioned text overlay of the currently selected node. (Uses the RenderPosition.TopDeadCenter setting by default.)
    ''' </summary>
    ''' <param name="renderToGraphics">The graphic to render the overlay to.</param>
    ''' <param name="srcBmp">The snapshot of the map that will be used to convolve the overlay onto.</param>
    Private Sub DrawStandardSelectionOverlay(renderToGraphics As Graphics, srcBmp As Bitmap, Optional renderTo As RenderPosition = RenderPosition.TopDeadCenter, Optional renderToX As Integer = -2, Optional renderToY As Integer = 0, Optional pullFromDX As Integer = 0, Optional pullFromDY As Integer = 0)
        'Get selected tree node
        Dim theSelectedNodeCaption As String = Nothing
        Dim selectedTreeNode = tvw.SelectedNode
        ' With no node selected nothing is drawn, not even an empty backdrop.
        If selectedTreeNode IsNot Nothing Then
            'We're actually going to use the Name of the layer as opposed to the actual caption so we can distingush layers that have been given temporary names to reflect their editing state.
            theSelectedNodeCaption = selectedTreeNode.Name

            ' Only layers get the "Editing:" or "Selected:" prefix; any other node shows its bare
            ' name.
            If TypeOf selectedTreeNode Is Layer Then
                'Check for layer editing, which actually gives the layer a non-unique name so we can't be sure what the user's selected feature was.
                Dim theSelectedLayer = DirectCast(selectedTreeNode, Layer)
                If theSelectedLayer.IsEditingData Then
                    theSelectedNodeCaption = "Editing: '" + theSelectedNodeCaption + "'"
                Else
                    theSelectedNodeCaption = "Selected: '" + theSelectedNodeCaption + "'"
                End If

                'Now check for selected features
                If TypeOf theSelectedLayer Is FeatureLayer Then
                    Dim sfs As SelectedFeatureCollection = DirectCast(theSelectedLayer, FeatureLayer).SelectedFeatures
                    ' More than one selected feature shows a feature count, e.g. "Selected:
                    ' 'Roads' (3 selected)". With one or none, the selected-vertex count of the
                    ' first open feature is shown, if there is one.
                    If sfs.Count > 1 Then
                        theSelectedNodeCaption += " (" + sfs.Count.ToString + " selected)"
                    Else
                        Dim sf = sfs.GetFirstOpenFeature
                        If sf IsNot Nothing Then
                            If sf.SelectedPoints.Count > 0 Then
                                theSelectedNodeCaption += " (" + sf.SelectedPoints.Count.ToString + " pts selected)"
                            End If
                        End If
                    End If
                End If

            End If

            'Now draw the actual selected node's name over the map
            DrawStandardTextOverlay(renderToGraphics, srcBmp, theSelectedNodeCaption, renderTo, renderToX, renderToY, pullFromDX, pullFromDY, 7, 7, OverlayBoldFont)

        End If

    End Sub
    ''' <summary>
    ''' Draws a <see cref="RASMapper.RenderPosition">RenderPosition</see>-positioned text overlay of the current animating map's profile name. (Uses the RenderPosition.TopRight setting by default.)
    ''' </summary>
    ''' <param name="renderToGraphics">The graphic to render the overlay to.</param>
    ''' <param name="srcBmp">The snapshot of the map that will be used to convolve the overlay onto.</param>
    Private Sub DrawStandardProfileOverlay(renderToGraphics As Graphics, srcBmp As Bitmap, Optional renderTo As RenderPosition = RenderPosition.TopRight, Optional renderToX As Integer = -2, Optional renderToY As Integer = 0, Optional pullFromDX As Integer = 0, Optional pullFromDY As Integer = 0)

        Dim sw = Stopwatch.StartNew
        ' Without animating maps there is no time step to show, so nothing is drawn.
        If Not AnimationContextSet() Then Return
        'get current animating layer

        If tvw.SelectedNode Is Nothing Then Return
        ' The first animating map is the control map; its profile name stands for all the maps
        ' animating with it.
        Dim theActiveProfileNameString As String = _animatingMaps.First.ProfileName
        DrawStandardTextOverlay(renderToGraphics, srcBmp, theActiveProfileNameString, renderTo, renderToX, renderToY, pullFromDX, pullFromDY, 7, 7, OverlayBoldFont)
        sw.Stop()
    End Sub

    ''' <summary>
    ''' This function draws the legend informatino from the currently selected layer to a graphics window.
    ''' </summary>
    ''' <remarks>Nothing is drawn when the legend is toggled off or the selected layer does not use a surface fill.</remarks>
    Private Sub DrawStandardLegendOverlay(renderToGraphics As Graphics, srcBmp As Bitmap, Optional renderTo As RenderPosition = RenderPosition.BottomRight, Optional renderToX As Integer = -2, Optional renderToY As Integer = -2, Optional pullFromDX As Integer = 0, Optional pullFromDY As Integer = 0)
        ' Nothing is drawn when the legend is toggled off, the node is unchecked, or the node is
        ' not a layer.
        If ToggleLegendToolStripMenuItem.Checked = False Then Return

        Dim selLay As TreeNode = tvw.SelectedNode
        If selLay Is Nothing Then Return
        If selLay.Checked = False Then Return
        If Not TypeOf selLay Is Layer Then Return
        Dim theSelectedLayer = DirectCast(selLay, Layer)

        If theSelectedLayer.UsesSurfaceFill AndAlso TypeOf theSelectedLayer.SurfaceFill Is SurfaceFill Then

            Dim sf = DirectCast(theSelectedLayer.SurfaceFill, SurfaceFill)
            Dim fnt As Font = Me.Font
            Dim printMaxText, printMinText As String
            'Lots of branching logic in the generation of the maxVal and minVal
            'values required to generate the strings necessary for drawing to
            'legend
            If sf.MaxValue <= 1 Then
                printMaxText = System.Math.Round(sf.MaxValue, 3).ToString("0.000") + "0"
                printMinText = System.Math.Round(sf.MinValue, 3).ToString("0.000") + "0"
            ElseIf sf.MaxValue < 10 Then
                printMaxText = System.Math.Round(sf.MaxValue, 2).ToString("0.00") + "0"
                printMinText = System.Math.Round(sf.MinValue, 2).ToString("0.00") + "0"
            Else
                printMaxText = System.Math.Round(sf.MaxValue, 1).ToString("0.0") + "0"
                printMinText = System.Math.Round(sf.MinValue, 1).ToString("0.0") + "0"
            End If
            Dim formatter As Func(Of Double, String) = Nothing
            If TypeOf selLay Is RASResultsMap Then
                Dim rsm = DirectCast(selLay, RASResultsMap)
                ' Only arrival-time maps with the date option set get date text and a formatter;
                ' every other layer passes Nothing as the formatter.
                If rsm.MapType = MapTypes.ArrivalTime OrElse rsm.MapType = MapTypes.ArrivalTimeMax Then
                    If rsm.SelectedPlotOptions("Display Arrival Times as Dates") = True Then
                        printMaxText = rsm.GetArrivalTimeProfile(CSng(sf.MaxValue))
                        printMinText = rsm.GetArrivalTimeProfile(CSng(sf.MinValue))
                        If rsm.UseHours Then
                            formatter = Function(val As Double) rsm.GetArrivalTimeFromValueHours(val)

                        Else
                            formatter = Function(val As Double) rsm.GetArrivalTimeFromValueDays(val)
                        End If
                    End If
                End If
            End If

            'The longer of the two printed texts sets the text size.
            Dim TextSize = If(printMaxText.Length >= printMinText.Length, renderToGraphics.MeasureString(printMaxText, fnt), renderToGraphics.MeasureString(printMinText, fnt))


            'Constants
            Dim CBar_dWidth As Integer = 40
            ' Worked sizes for text of 60 x 15: the bitmap is 100 wide and 135 tall, and the bar
            ' sits at x 60 and y 8 (CInt rounds 7.5 to even). The bar is 40 wide and 120 tall.
            Dim CBar_x3 As Integer = CInt(CBar_dWidth + TextSize.Width)
            Dim CBar_MaxHeight As Integer = CInt(120.0F + TextSize.Height)
            Dim CBar_PartialY As Integer = CInt(TextSize.Width)
            Dim CBar_y As Integer = CInt(0.5 * TextSize.Height)
            Dim CBar_PartialHeight As Integer = CInt(CBar_MaxHeight - TextSize.Height)
            Dim ScrollWheelHeight As Integer = 7
            ' The edge buffer equals ScrollWheelHeight, and both are passed as the x and y
            ' buffers. The legend bitmap therefore sits 7 pixels inside its blurred backdrop on
            ' every side.
            Dim ScrollWheelEdgeBuffer As Integer = ScrollWheelHeight

            Dim nRenderX = 0I, nRenderY = 0I

            'The image overlay routine takes the bitmap and returns the x and y
            'position where it was rendered, which the legend text uses.

            Using legendOverlay As New Bitmap(CBar_x3, CBar_MaxHeight)
                Using g As Graphics = Graphics.FromImage(legendOverlay)
                    'Just a colorbar needs legend plotter
                    sf.PlotLegendColorsVertical(g, CBar_PartialY, CBar_y, CBar_dWidth, CBar_PartialHeight)
                End Using

                ' nRenderX and nRenderY come back by reference as the top-left of the blurred
                ' backdrop, and the legend text is positioned from them.
                DrawStandardImageOverlay(renderToGraphics, srcBmp, legendOverlay, renderTo, renderToX, renderToY, pullFromDX, pullFromDY, ScrollWheelHeight, ScrollWheelEdgeBuffer, nRenderX, nRenderY)
            End Using

            'Finally, we can render the legend text. However, we need to know where the top left of the colorbar is. At the minimum, the text should just go right inside of the height of the colorbar.
            Dim txtBox As New Rectangle(nRenderX + CBar_PartialY + ScrollWheelHeight, nRenderY + CBar_y + ScrollWheelEdgeBuffer, CBar_dWidth, CBar_PartialHeight)
            ' Values are drawn straight onto the target after the backdrop, so they are not
            ' blurred.
            sf.PlotLegendValuesVertical(renderToGraphics, txtBox, fnt, formatter)

        End If

    End Sub

    Public Shared Sub DrawStandardTextOverlay(renderToGraphics As Graphics, srcBmp As Bitmap, printText As String, renderToPosition As RenderPosition, Optional renderToDX As Integer = 0, Optional renderToDY As Integer = 0, Optional pullFromDX As Integer = 0, Optional pullFromDY As Integer = 0, Optional xBuffer As Integer = 7, Optional yBuffer As Integer = 7, Optional useFont As Font = Nothing, Optional brush As Brush = Nothing)
        ' Missing font and brush fall back to the main form's font and black.
        If useFont Is Nothing Then useFont = SharedData.RasMapper.Font
        If brush Is Nothing Then brush = Brushes.Black

        Dim xBufferx2 As Integer = xBuffer * 2
        Dim yBufferx2 As Integer = yBuffer * 2

        'measure overlay string size
        'Construct empty overlay image
        Dim textSise As SizeF = renderToGraphics.MeasureString(printText, useFont)
        ' The backdrop is the text size plus the buffer on each side, e.g. text 80 x 14 with
        ' buffer 7 gives 94 x 28.
        Dim OverlayBmpWidth As Integer = CInt(textSise.Width + xBufferx2)
        Dim OverlayBmpHeight As Integer = CInt(textSise.Height + yBufferx2)
        ' If the backdrop would not fit inside the source bitmap, nothing is drawn.
        If OverlayBmpWidth > srcBmp.Width OrElse OverlayBmpHeight > srcBmp.Height Then
            Return
        End If
        'Draw original Image to convolution bed image.

        Dim renderToX As Integer = 0I, renderToY As Integer = 0I

        ' renderToX and renderToY start at 0 and come back as the backdrop's top-left; an axis the
        ' position does not set stays 0 plus its offset.
        DrawConvolvedOverlayInternal(renderToGraphics, srcBmp, OverlayBmpWidth, OverlayBmpHeight, renderToPosition, renderToDX, renderToDY, pullFromDX, pullFromDY, renderToX, renderToY)

        'Draw text after blurring.
        Dim textX As Integer = renderToX + xBuffer
        Dim textY As Integer = renderToY + yBuffer

        ' Text is drawn after the blurred backdrop so it stays sharp on top of it.
        renderToGraphics.DrawString(printText, useFont, brush, textX, textY)
    End Sub

    Private Sub DrawStandardImageOverlay(renderToGraphics As Graphics, srcBmp As Bitmap, overlayBmp As Bitmap, renderToPosition As RenderPosition, Optional renderToDX As Integer = 0I, Optional renderToDY As Integer = 0I, Optional pullFromDX As Integer = 0I, Optional pullFromDY As Integer = 0I, Optional xBuffer As Integer = 7, Optional yBuffer As Integer = 7, Optional ByRef xRenderPos As Integer = 0I, Optional ByRef yRenderPos As Integer = 0I)
        Dim xBufferx2 As Integer = xBuffer * 2
        Dim yBufferx2 As Integer = yBuffer * 2

        'measure overlay image size
        Dim OverlayBmpWidth As Integer = overlayBmp.Width
        Dim OverlayBmpHeight As Integer = overlayBmp.Height
        Dim WithBufOverlayWidth As Integer = OverlayBmpWidth + xBufferx2
        Dim WithBufOverlayHeight As Integer = OverlayBmpHeight + yBufferx2
        ' An overlay whose buffered size exceeds the source bitmap is skipped entirely, and the
        ' render position stays as the caller passed it.
        If WithBufOverlayWidth > srcBmp.Width OrElse WithBufOverlayHeight > srcBmp.Height Then
            Return
        End If
        'Draw original Image to convolution bed image.

        DrawConvolvedOverlayInternal(renderToGraphics, srcBmp, WithBufOverlayWidth, WithBufOverlayHeight, renderToPosition, renderToDX, renderToDY, pullFromDX, pullFromDY, xRenderPos, yRenderPos)

        'Draw image after blurring.
        Dim imgPosX As Integer = xRenderPos + xBuffer
        Dim imgPosY As Integer = yRenderPos + yBuffer

        ' The image goes in at the buffer offset inside the backdrop, unscaled and unblurred.
        renderToGraphics.DrawImageUnscaled(overlayBmp, imgPosX, imgPosY)
    End Sub

    ''' <summary>
    ''' Convolves an overlay onto a section of an image. This is enabled with the ConvolveBoxSAT (Summed-Area Table) function, which is extremely fast.
    ''' </summary>
    ''' <param name="overlayWidth">The final image is this wide.</param>
    ''' <param name="overlayHeight">The final image is this tall. Analog of overlayWidth.</param>
    ''' <param name="renderToPosition">Used to calculate the xRenderActual and yRenderActual parameters based on the overlayWidth and overlayHeight, as well as the width and height if srcBmp.</param>
    ''' <param name="renderToDX">"Dynamic Offset" in X direction</param>
    ''' <param name="renderToDY">"Dynamic Offset" in Y direction</param>
    ''' <param name="pullFromDX">Offset in the X direction of the section taken from srcBmp.</param>
    ''' <param name="pullFromDY">Offset in the Y direction of the section taken from srcBmp.</param>
    ''' <param name="xRenderActual">The x position of the upper left-most point of the rendered image, before buffering.</param>
    ''' <param name="yRenderActual">The y position of the upper left-most point of the rendered image, before buffering.</param>
    Private Shared Sub DrawConvolvedOverlayInternal(renderToGraphics As Graphics, srcBmp As Bitmap, overlayWidth As Integer, overlayHeight As Integer, renderToPosition As RenderPosition, renderToDX As Integer, renderToDY As Integer, pullFromDX As Integer, pullFromDY As Integer, ByRef xRenderActual As Integer, ByRef yRenderActual As Integer)

        Dim srcBmpWidth As Integer = srcBmp.Width
        Dim srcBmpHeight As Integer = srcBmp.Height

        'define the xRender_actual, which is the top left point of the unbuffered final image
        Select Case renderToPosition
            Case RenderPosition.TopRight
                ' Corner positions subtract the overlay size and one more pixel, e.g. source 800
                ' and overlay 94 give 705, or 703 with renderToDX -2.
                xRenderActual = srcBmpWidth - overlayWidth - 1
            Case RenderPosition.TopDeadCenter
                ' Centred position, e.g. (800 - 94) / 2 - 1 = 352; CInt rounds halves to even.
                xRenderActual = CInt((srcBmpWidth - overlayWidth) / 2 - 1R)
            Case RenderPosition.BottomLeft
                yRenderActual = srcBmpHeight - overlayHeight - 1I
            Case RenderPosition.BottomRight
                xRenderActual = srcBmpWidth - overlayWidth - 1I 'Relative position when positioned to a corner accounts for the size of the overlay
                yRenderActual = srcBmpHeight - overlayHeight - 1I 'Relative position when positioned to a corner accounts for the size of the overlay
        End Select

        xRenderActual = xRenderActual + renderToDX
        yRenderActual = yRenderActual + renderToDY

        Dim absoluteX As Integer = xRenderActual
        Dim absoluteY As Integer = yRenderActual

        ' The pull offsets shift only the region sampled from srcBmp, not where the result is
        ' drawn.
        absoluteX = absoluteX + pullFromDX
        absoluteY = absoluteY + pullFromDY
        'Draw original Image to convolution bed image.
        Using cleanImageSnap As New Bitmap(overlayWidth, overlayHeight)
            Using g As Graphics = Graphics.FromImage(cleanImageSnap)
                g.Clear(Color.White) 'important to clear when plotting to a temporary bitmap that may have had previous layers on it.

                ' srcBmp is drawn shifted by the negative sample position, so the pixels under the
                ' overlay land at the snapshot's origin. Any part outside srcBmp stays white.
                g.DrawImageUnscaled(srcBmp, (New Rectangle(0 - absoluteX, 0 - absoluteY, overlayWidth, overlayHeight)))

            End Using
            ' In the order DrawBoxFilterOverlay uses, these arguments are radius 5, scale 0.3 and
            ' offset 160.
            Using convoledImage = Convolution.ConvolveBoxSAT(cleanImageSnap, ConvolveRadius, 0.3F, 160, 5)

                ' The blurred snapshot is drawn at the render position, without the pull offsets.
                renderToGraphics.DrawImageUnscaled(convoledImage, xRenderActual, yRenderActual)

            End Using
        End Using

    End Sub

    Private Sub AnimateBoxFilterOverlay(renderToGraphics As Graphics, srcBmp As Bitmap)
        Dim startScale = 1.0F
        Dim endScale = 1.0F
        Dim startOffset = 0.0F
        Dim endOffset = 0
        Dim startBox = 1
        Dim endBox = 15

        ' The guard keeps t from dividing by zero if the start and end box are ever equal.
        Dim divisor = endBox - startBox
        If divisor = 0 Then divisor = 1

        ' Each pass blurs the whole source again with a radius growing from 1 to 15 and draws it
        ' over the previous pass. The scale and offset stay the same because their start and end
        ' values match.
        For box = startBox To endBox
            Dim t = CSng(box - startBox) / divisor
            Dim scale = startScale + (endScale - startScale) * t
            Dim xoffset = CInt(startOffset + CInt((endOffset - startOffset) * t))
            DrawBoxFilterOverlay(renderToGraphics, srcBmp, box, scale, xoffset)
        Next
    End Sub

    Private Sub DrawBoxFilterOverlay(renderToGraphics As Graphics, srcBmp As Bitmap, radius As Integer, scale As Single, offset As Integer)
        Dim srcWidth = srcBmp.Width
        Dim srcHeight = srcBmp.Height
        Dim dst = New Bitmap(srcWidth, srcHeight)
        Using g = Graphics.FromImage(dst)
            ' Transparent source pixels become white before the blur.
            g.Clear(Color.White)
            g.DrawImageUnscaled(srcBmp, 0, 0)
        End Using

        Dim img = Convolution.ConvolveBoxSAT(dst, radius, scale, offset, 0)
        renderToGraphics.DrawImageUnscaled(img, 0, 0)
        dst.Dispose()
        img.Dispose()
    End Sub
#End Region


    ''' <summary>
    ''' Removes all cached data, but does not re-plot.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ClearLayerCaches()
        'Rememeber--polymorph where possible
        For Each nd In tvw.AllChildrenNodes
            ' Only RASGeometry nodes have their map pixels cleared; nothing is re-plotted here.
            If TypeOf nd Is RASGeometry Then
                TryCast(nd, RASGeometry).ClearMapPixels()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Removes all cached data, clears overlays and plots.
    ''' </summary>
    ''' <remarks>Use this function to remove all extents, remove all displayed datasets, and remove all sclae on the map.</remarks>
    Public Sub ResetPlot()
        ' The stacks are emptied and their buttons disabled together, so neither button can step
        ' to an extent from before the reset.
        _zoomPreviousStack.Clear()
        _cmdZoomPrevious.Enabled = False
        _zoomNextStack.Clear()
        _cmdZoomNext.Enabled = False
        ClearViews()
        ClearProfileLines()
    End Sub

    ''' <summary>
    ''' Re-renders the current PictureBox buffer. No re-buffering of layers.
    ''' </summary>
    ''' <param name="forceRefresh">If True, the picture box is refreshed immediately.</param>
    Public Sub RefreshPlot(Optional forceRefresh As Boolean = False)
        ' Only the 2nd-level layer is recomputed; the base layers are reused as they are.
        Compute2ndLevelBitmap(OnscreenFrame)

        pic.Invalidate()
        If forceRefresh Then pic.Refresh()
    End Sub

#Region "Data Display Functions"

    ''' <summary>
    ''' Plots map data
    ''' </summary>
    ''' <param name="desiredExtent">If specified, sets <see cref="ExtentDesired">ExtentDesired</see> to the specified <see cref="Extent">Extent</see> before plotting.</param>
    ''' <remarks>Does not refresh the screen--permits you to call on the stack.
    ''' This function refers to <see cref="ExtentDesired">ExtentDesired</see>
    ''' which will either use the previously set extent or the one explicitly specified.</remarks>
    Public Sub PlotLayers(Optional desiredExtent As Extent = Nothing)

        If desiredExtent IsNot Nothing Then ExtentDesired = desiredExtent
        Using New WaitCursor(Me)
            PlotLayersInternal()
        End Using

        'Mouse events are removed while pending messages are processed, then restored.
        Dim l As List(Of Action) = WinformEvents.RemoveMouseEvents(pic)
        ' Input queued during the plot is processed here while no mouse handler is attached, so it
        ' has no effect on the map.
        Application.DoEvents()
        WinformEvents.AddMouseEvents(l)


    End Sub

#End Region


    Public Sub ClearVelocityController()
        _vel = New VelocityController
    End Sub

#Region "Animation"


    ''' <summary>
    ''' _wasAnimating is set only when playback was running. TryResumeAnimation then restarts only
    ''' what this pause stopped.
    ''' </summary>
    Public Sub TryPauseAnimation()
        If _animationIsPlaying Then
            _wasAnimating = True
            AnimationPause()
        End If
    End Sub
    Public Sub TryResumeAnimation()
        If _wasAnimating = True Then
            AnimationPlay()
        End If
        ' The flag is cleared either way, so a second resume without a new pause does nothing.
        _wasAnimating = False
    End Sub

    Private Sub SetPlayButtonImage(setToPlayMode As Boolean)
        If setToPlayMode Then
            btnPlay.Image = My.Resources.play
            Return
        End If
        btnPlay.Image = My.Resources.pause
    End Sub

    Private Function TryLoadAnimatableMaps() As Boolean

        ' State is reset before any check, so every False return leaves an empty list and
        ' AnimationContextSet returns False.
        _wasAnimating = False
        _animatingMaps = New List(Of RASResultsMap)
        _maxAnimationProfile = 0

        Dim selectedTreeNode = tvw.SelectedNode
        If selectedTreeNode Is Nothing Then Return False

        'As a rule, Null is false for everything, even "equal to Null"
        If TreenodeExtensionMethods.CheckedAllTheWayUp(selectedTreeNode) = False Then Return False

        If TypeOf selectedTreeNode Is Layer AndAlso TypeOf selectedTreeNode Is RASResults Then
            ' "All" selected

            'identify all unsteady layers that are animateable
            Dim theSelectedRASResult = DirectCast(selectedTreeNode, RASResults)
            _animatingMaps.AddRange(theSelectedRASResult.AnimatableMaps(False))

        ElseIf TypeOf selectedTreeNode Is Layer AndAlso TypeOf selectedTreeNode Is RASResultsMap AndAlso DirectCast(selectedTreeNode, RASResultsMap).OutputModeAnimateable Then
            'only one layer selected
            _animatingMaps.Add(DirectCast(selectedTreeNode, RASResultsMap))

        ElseIf TypeOf selectedTreeNode Is ResultsGroup Then
            ' "group" selected
            _animatingMaps.AddRange(DirectCast(selectedTreeNode, ResultsGroup).GetAnimatableMaps(False))
        Else
            Return False
        End If

        If _animatingMaps.Count = 0 Then Return False 'no valid results node selected to animate

        'Accessing first element of _animatingMaps
        Dim al = _animatingMaps.First
        'if the first acceptable layer has 0 profiles, then it isn't acceptable since there's nothing to animate
        If al.Results.ProfileNames.IsNullOrEmpty Then Return False

        'Populate the hsb.Max slot and set the step size to +/- 1 and the large/mousewheel step size to +/- 1/50th of the frame.

        Dim profileCount As Integer = al.Results.ProfileCount - 1
        Dim stepamount As Integer = profileCount \ 50
        If stepamount < 1 Then stepamount = 1

        hsbAnimation.Minimum = 0
        ' A scroll bar only reaches Maximum - LargeChange + 1 by user input, so Maximum is padded
        ' by LargeChange - 1. The last index is then reachable, e.g. 100 + 2 - 1 = 101 gives 100.
        hsbAnimation.Maximum = profileCount + stepamount - 1
        hsbAnimation.SmallChange = 1
        hsbAnimation.LargeChange = stepamount

        _maxAnimationProfile = profileCount

        If al.IsProfile Then
            ' The value is set without the change event so loading maps does not trigger a replot.
            SetAnimationScrollEventless(al.ProfileIndex)
        End If
        Return True
    End Function

    Private Function AnimationContextSet() As Boolean
        If _animatingMaps Is Nothing OrElse _animatingMaps.Count = 0 Then Return False
        Return True
    End Function

    Private Sub SetAnimationScrollEventless(hsbAnimationValue As Integer)
        ' The handler is detached while the value is set so AnimationSetProfile does not run.
        RemoveHandler hsbAnimation.ValueChanged, AddressOf hsbAnimation_ValueChanged
        hsbAnimation.Value = hsbAnimationValue
        AddHandler hsbAnimation.ValueChanged, AddressOf hsbAnimation_ValueChanged
    End Sub

    Public Function GetCurrentProfileName() As String
        If AnimationContextSet() = False Then Return ""
        Dim nm = _animatingMaps.First.ProfileName
        ' The "None" profile is reported as an empty name.
        If nm = "None" Then
            Return ""
        Else
            Return nm
        End If
    End Function

    Public Function GetCurrentAnimatingControlMap() As RASResultsMap
        Return _animatingMaps.FirstOrDefault
    End Function

    Private Sub AnimationSetProfile()
        If AnimationContextSet() = False Then Return
        Try
            ' Particle tracing is switched off whenever the time step changes.
            If ckbParticleTracer.Checked = True Then ckbParticleTracer.Checked = False

            Dim controlLayer = _animatingMaps.First
            ' The first map takes the scroll value directly. The others are matched by profile
            ' name, and a map with no such profile keeps its current one.
            controlLayer.ProfileIndex = hsbAnimation.Value

            Dim activeProfileNameString = controlLayer.ProfileName
            For L = 1 To _animatingMaps.Count - 1 'this safe. if no profile can be matched, set the one you want.
                _animatingMaps(L).TrySetProfile(activeProfileNameString)
            Next

            ' PlotLayersInternal is used directly, skipping the wait cursor and the message pump
            ' in PlotLayers.
            AnimationPlotWithNewParameters(False)

        Catch

        End Try
    End Sub

    Private Sub AnimationPlay()
        _animationIsPlaying = True
        SetPlayButtonImage(False)
        toolTip.SetToolTip(btnPlay, "Pause the Animation")


        'Create a background worker that manage incrementing the animation counter, so that notjing else lags or is altered. If there's anything that needs to go on, change the event.
        If _bwAnimation.IsBusy = False Then _bwAnimation.RunWorkerAsync()

    End Sub
    Private Sub AnimationPause()
        _animationIsPlaying = False
        SetPlayButtonImage(True)
        toolTip.SetToolTip(btnPlay, "Play the Animation")
    End Sub

    Private Sub AnimationPlotWithNewParameters(Optional eventless As Boolean = True)
        If eventless = True Then
            PlotLayers()
        Else
            PlotLayersInternal()
        End If

        For Each m In _animatingMaps
            m.DrawNode(Nothing)
        Next

        RaiseEvent AnimationTimestepChanged(Nothing, Nothing)
        pic.Refresh()


    End Sub

    Private Sub _bwAnimation_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
        ' The worker only waits, never less than 10 ms. The step itself happens in the completed
        ' handler.
        System.Threading.Thread.Sleep(System.Math.Max(10, AnimationDelayMS))

    End Sub
    Private Sub _bwAnimation_Completed(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs)
        If _animationIsPlaying = True Then

            'increase animation scroll value. If the animation is over, set the animation to stopped. Otherwise, restart the background worker.
            If hsbAnimation.Value >= _maxAnimationProfile Then
                SetPlayButtonImage(True)
                _animationIsPlaying = False
            Else
                hsbAnimation.Value += 1
                _bwAnimation.RunWorkerAsync()
            End If
        End If
    End Sub

    Private Sub hsbAnimation_ValueChanged(sender As System.Object, e As System.EventArgs) Handles hsbAnimation.ValueChanged
        AnimationSetProfile()
    End Sub

    ''' <summary>
    ''' Max and Min pause both animation and particle tracing and do not resume them.
    ''' </summary>
    Private Sub btnMax_Click(sender As System.Object, e As System.EventArgs) Handles btnMax.Click
        If AnimationContextSet() = False Then Return
        'this button will always pause the animation
        TryPauseAnimation()
        TryPauseParticleTracing()

        'Call the below function to set the max slot, etc, etc
        For Each m In _animatingMaps
            m.SetToMaxProfile()
        Next

        AnimationPlotWithNewParameters()
    End Sub
    Private Sub btnMin_Click(sender As System.Object, e As System.EventArgs) Handles btnMin.Click
        If AnimationContextSet() = False Then Return
        TryPauseAnimation()
        TryPauseParticleTracing()

        'Call the below function to set the min slot, etc, etc
        For Each m In _animatingMaps
            m.SetToMinProfile()
        Next

        AnimationPlotWithNewParameters()
    End Sub
    ''' <summary>
    ''' Entering the scroll bar replots the current time step.
    ''' </summary>
    Private Sub hsbAnimation_Enter(sender As System.Object, e As System.EventArgs) Handles hsbAnimation.Enter
        If AnimationContextSet() = False Then Return
        AnimationPlotWithNewParameters()
    End Sub
    Private Sub btnPlay_Click(sender As System.Object, e As System.EventArgs) Handles btnPlay.Click
        If AnimationContextSet() = False Then Return
        If _animationIsPlaying = True Then
            AnimationPause()
        Else
            AnimationPlay()
        End If
    End Sub
    Private Sub btnTimerDelay_Click(sender As System.Object, e As System.EventArgs) Handles btnTimerDelay.Click
        TimerDelay.Launch(Me)
    End Sub
#End Region 'Animation

#Region "Particle Tracing"
    'Particle Tracing In Animation, begin. Stop the particles when there is aynthing going on

    Public Sub TryPauseParticleTracing()
        ' _wasParticleTracing is set only when tracing was running, so resume restarts only what
        ' this pause stopped.
        If _vel IsNot Nothing Then
            If _vel.IsAnimating Then
                _wasParticleTracing = True
                _vel.StopParticleTracing()
            End If
        End If
    End Sub

    Public Sub TryResumeParticleTracing()
        If _vel IsNot Nothing Then
            If _wasParticleTracing Then
                ' Parameters are refreshed before restarting so tracing follows any change made
                ' while it was paused.
                _vel.RefreshParams()
                _vel.StartParticleTracing()
            End If
            _wasParticleTracing = False
        End If
    End Sub

    Private Sub StartParticleTracing()


        Dim rsm = TryGetVelocityLayer()

        If rsm IsNot Nothing Then
            ' A ProfileIndex of Integer.MaxValue or Integer.MinValue refuses tracing. The checkbox
            ' is cleared so it does not show tracing as on.
            If rsm.ProfileIndex = Integer.MaxValue OrElse rsm.ProfileIndex = Integer.MinValue Then
                ErrorMaxVelocityAnimationRequest() ' to pervent user from filling only ProfileConstant.None
                ckbParticleTracer.Checked = False   'prevent rs calling start
                Return
            End If
            _vel.SetVelocityLayer(rsm)
            _vel.StartParticleTracing()
        Else
            ckbParticleTracer.Checked = False
        End If
    End Sub
    Private Sub StopParticleTracing()
        ' The resume flag is cleared so a later TryResumeParticleTracing does not restart tracing
        ' that was stopped here.
        _wasParticleTracing = False

        If _vel.IsAnimating Then _vel.StopParticleTracing()
        pic.Invalidate()
    End Sub
    'Particle Tracing In Animation, end
#End Region 'Particle Tracing

    ''' <summary>
    ''' Returns whether or not <see cref="RASMapper">RASMapper's</see> bitmap matches the passed raster. Will return False under any environmental changes until this function runs
    ''' </summary>
    ''' <param name="raster">New raster object to check against, generated at run time with current input state.</param>
    ''' <returns>True if the old and new raster, as well as the animation bitmap, match.</returns>
    ''' <remarks>This defears re-buffering/pre-pan generation.</remarks>
    Public Function AnimationBitmapIsValid(raster As RasterM) As Boolean
        ' While a wheel or pan action is active the bitmap is always reported invalid.
        If ActionModeHas(ActionMode.Wheel) Then Return False
        If ActionModeHas(ActionMode.Pan) Then Return False
        If raster.EqualRasterM(OnscreenFrame.Raster) = False Then Return False

        Return True
    End Function

End Class
