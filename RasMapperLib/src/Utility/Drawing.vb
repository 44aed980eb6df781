' Provides shared GDI+ drawing helpers for map rendering: a named-colour list and combo-box
' painter, colour text and XML round-trips, bitmap pixel copying, arrows, rounded boxes and label
' placement. The arrow overloads all funnel into the RasterM version, which clips by bounding box,
' maps the ends to pixels and sizes the head from the shaft length. The label routines share a
' caller-owned byte mask, one entry per raster cell, so each label is drawn only where no earlier
' label has marked cells. Pens and brushes are written as elements with per-channel colour
' attributes and read back by the matching loaders.
Imports System.Drawing.Drawing2D
Imports System.Xml

Namespace Utility
Public Class Drawing
    ''' <summary>
    ''' Element and attribute names shared by the pen and brush writers and readers; a renamed tag
    ''' stops the loaders from finding elements written under the old one.
    ''' </summary>
    Const PenTag As String = "Pen"
    Const BrushTag As String = "Brush"
    Const TypeTag As String = "Type"
    Const WidthTag As String = "Width"
    Const DashTag As String = "Dash"
    ''' <summary>
    ''' Nine placements of a label around an anchor point, read by DrawStringPosition and the
    ''' label-table overload as a left/centre/right column crossed with an above/middle/below row.
    ''' </summary>
    Public Enum StringPosition As Integer
        AboveLeft
        Above
        AboveRight
        Left
        Centered
        Right
        BelowLeft
        Below
        BelowRight
    End Enum

    Public Structure NameColor
        Dim Name As String
        Dim Color As Color
    End Structure
    ''' <summary>
    ''' Built once when the class is first used; DrawComboColorItem indexes it directly by combo
    ''' item index, so a combo's items must be added in this list's order.
    ''' </summary>
    Public Shared NameColors As List(Of NameColor) = SetNameColors()
    Public Shared Function SetNameColors() As List(Of NameColor)
        Dim nc As List(Of NameColor) = New List(Of NameColor)
        Dim c As Color = Color.AliceBlue '/// have to access a color to use reflection
        ' Public static properties declared on Color are its named colours, so each one read with
        ' a null target gives one entry.
        Dim cProps() As Reflection.PropertyInfo = c.GetType.GetProperties(Reflection.BindingFlags.DeclaredOnly Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static)
        For i As Integer = 0 To cProps.Count - 1
            Dim entry As New NameColor
            entry.Name = cProps(i).Name
            entry.Color = cProps(i).GetValue(Nothing, Nothing)
            ' Entries with zero alpha, such as Transparent, are dropped because their swatch would
            ' be invisible.
            If entry.Color.A > 0 Then nc.Add(entry)
        Next
        Return nc
    End Function

    ''' <summary>
    ''' Keeps R, G and B and replaces only alpha; for example alpha 128 with Red gives (128, 255, 0,
    ''' 0).
    ''' </summary>
    Public Shared Function ChangeAlpha(alpha As Byte, color As Color) As Color
        Return Color.FromArgb(alpha, color.R, color.G, color.B)
    End Function
    ''' <summary>
    ''' Owner-draw handler for a colour combo: the item name on the left and a filled swatch on the
    ''' right, using NameColors for both.
    ''' </summary>
    Public Shared Sub DrawComboColorItem(cboColor As ComboBox, e As DrawItemEventArgs)
        Dim g As Graphics = e.Graphics
        Dim rect As Rectangle = e.Bounds

        Dim brsh As Brush
        ' Selected items get a light-blue background with white text; all others get white with
        ' black text.
        If (e.State And DrawItemState.Selected) = DrawItemState.Selected Then
            brsh = Brushes.White
            g.FillRectangle(Brushes.LightBlue, rect)
        Else
            brsh = Brushes.Black
            g.FillRectangle(Brushes.White, rect)
        End If

        ' Shrinks the area by one pixel at the top and bottom so adjacent swatches do not touch.
        rect = New Rectangle(rect.X, rect.Y + 1, rect.Width, rect.Height - 2)

        ' A negative index, which means no item, still gets its background painted above but no
        ' text or swatch.
        If e.Index < 0 Then Exit Sub
        Dim name As String = NameColors(e.Index).Name
        Dim itemColor As Color = NameColors(e.Index).Color
        g.DrawString(name, cboColor.Font, brsh, rect.Left, rect.Top)

        ' The swatch is right-aligned and four times the inner height wide; a 16-pixel item gives
        ' a 14-pixel-high, 56-pixel-wide swatch.
        Dim colorRect As Rectangle = New Rectangle(rect.Right - rect.Height * 4, rect.Top, rect.Height * 4, rect.Height)
        Using swatchBrush As New SolidBrush(itemColor)
            g.FillRectangle(swatchBrush, colorRect)
        End Using

    End Sub

    ''' <summary>
    ''' Writes alpha first, so opaque orange becomes "255,255,165,0"; ColorFromCommaSeperated reads
    ''' the same order.
    ''' </summary>
    Public Shared Function ColorToCommaSeperated(color As Color) As String
        Return color.A.ToString + "," + color.R.ToString + "," + color.G.ToString + "," + color.B.ToString
    End Function
    ''' <summary>
    ''' Needs at least four comma-separated integers; fewer parts cause an index error, and values
    ''' outside 0 to 255 are rejected by Color.FromArgb.
    ''' </summary>
    Public Shared Function ColorFromCommaSeperated(rgba As String) As Color
        Dim arr() As String = rgba.Split(","c)
        Return Color.FromArgb(CInt(arr(0)), CInt(arr(1)), CInt(arr(2)), CInt(arr(3)))
    End Function

    ''' <summary>
    ''' Cycles through seven colours, so index 9 gives Red (9 Mod 7 = 2); a negative index gives a
    ''' negative remainder, matches no case and returns the default Color value.
    ''' </summary>
    Public Shared Function ColorDefaultByLayer(index As Integer) As Color
        Dim layerColor As Color
        Select Case index Mod 7
            Case 0 : layerColor = Color.Blue
            Case 1 : layerColor = Color.Green
            Case 2 : layerColor = Color.Red
            Case 3 : layerColor = Color.Orange
            Case 4 : layerColor = Color.LightBlue
            Case 5 : layerColor = Color.Magenta
            Case 6 : layerColor = Color.Gray
        End Select
        Return layerColor
    End Function

    ''' <summary>
    ''' Writes one Integer per pixel, as packed ARGB, into the bitmap through a 32bpp ARGB lock, so
    ''' imgData should be laid out row by row, width times height long.
    ''' </summary>
    Public Shared Sub CopyARGBsToBitmap(imgData() As Integer, bmp As Bitmap)
        Dim n As Integer = bmp.Height * bmp.Width
        ' Returns without writing when imgData holds fewer bytes than the bitmap's own pixel
        ' format needs; a 100 by 50 32bpp bitmap needs 20000 bytes, that is 5000 integers.
        If imgData.Count * 4 < n * (System.Drawing.Image.GetPixelFormatSize(bmp.PixelFormat) \ 8) Then Exit Sub
        Dim bmpData As Imaging.BitmapData = bmp.LockBits(New Rectangle(0, 0, bmp.Width, bmp.Height), Imaging.ImageLockMode.WriteOnly, Imaging.PixelFormat.Format32bppArgb)
        ' Copies n integers in one contiguous block, which fits because a 32bpp row is exactly
        ' width times four bytes.
        System.Runtime.InteropServices.Marshal.Copy(imgData, 0, bmpData.Scan0, n)
        bmp.UnlockBits(bmpData)
    End Sub

    ''' <summary>
    ''' Returns a ReadWrite 32bpp ARGB lock on the whole bitmap; the caller must pass it to
    ''' bmp.UnlockBits when done, or later use of the bitmap fails.
    ''' </summary>
    Public Shared Function GetBitmapData(bmp As Bitmap) As Imaging.BitmapData
        Dim rect As New Rectangle(0, 0, bmp.Width, bmp.Height)
        Dim bmpData As Imaging.BitmapData =
                bmp.LockBits(rect,
                             Imaging.ImageLockMode.ReadWrite,
                             Imaging.PixelFormat.Format32bppArgb)
        Return bmpData
    End Function
    ''' <summary>
    ''' Copies every locked row, padding included, in memory order; for Format32bppArgb each pixel's
    ''' four bytes come out as blue, green, red, alpha.
    ''' </summary>
    Public Shared Function GetBitmapBytes(bmpData As Imaging.BitmapData) As Byte()
        Dim rgbaBytes(bmpData.Stride * bmpData.Height - 1) As Byte
        System.Runtime.InteropServices.Marshal.Copy(bmpData.Scan0, rgbaBytes, 0, rgbaBytes.Length)
        Return rgbaBytes
    End Function

    ''' <summary>
    ''' Point, PointM and SegmentM forms all pass through the Plot overload to plot.Raster; for a
    ''' SegmentM, A is the tail and B the head.
    ''' </summary>
    Public Shared Sub DrawArrow(plot As Plot, g As Graphics, pen As Pen, tailPoint As Point, headPoint As Point)
        DrawArrow(plot, g, pen, tailPoint.X, tailPoint.Y, headPoint.X, headPoint.Y)
    End Sub
    Public Shared Sub DrawArrow(plot As Plot, g As Graphics, pen As Pen, tailPt As PointM, headPt As PointM)
        DrawArrow(plot, g, pen, tailPt.X, tailPt.Y, headPt.X, headPt.Y)
    End Sub
    Public Shared Sub DrawArrow(plot As Plot, g As Graphics, pen As Pen, segment As SegmentM)
        DrawArrow(plot, g, pen, segment.A.X, segment.A.Y, segment.B.X, segment.B.Y)
    End Sub
    Public Shared Sub DrawArrow(raster As RasterM, g As Graphics, pen As Pen, segment As SegmentM, Optional skipTailLine As Boolean = False)
        DrawArrow(raster, g, pen, segment.A.X, segment.A.Y, segment.B.X, segment.B.Y, skipTailLine)
    End Sub
    Public Shared Sub DrawArrow(plot As Plot, g As Graphics, pen As Pen, tailPointX As Double, tailPointY As Double, headPointX As Double, headPointY As Double)
        DrawArrow(plot.Raster, g, pen, tailPointX, tailPointY, headPointX, headPointY)
    End Sub
    ''' <summary>
    ''' Coordinates are map values: the two ends are mapped to pixels with the raster, the shaft is
    ''' drawn unless skipTailLine is set, and the head is drawn at the pixel head point.
    ''' </summary>
    Public Shared Sub DrawArrow(raster As RasterM, g As Graphics, pen As Pen, tailPointX As Double, tailPointY As Double, headPointX As Double, headPointY As Double, Optional skipTailLine As Boolean = False)
        ' Skips drawing when the box spanned by the two ends does not overlap the raster.
        If Not raster.Overlaps(System.Math.Min(tailPointX, headPointX), System.Math.Max(tailPointX, headPointX), System.Math.Min(tailPointY, headPointY), System.Math.Max(tailPointY, headPointY)) Then Exit Sub
        Dim tailPt As System.Drawing.Point = raster.CreatePixelPoint(tailPointX, tailPointY)
        Dim headPt As System.Drawing.Point = raster.CreatePixelPoint(headPointX, headPointY)

        If Not skipTailLine Then g.DrawLine(pen, tailPt, headPt)
        ' Head size is a tenth of the pixel shaft length, capped at 35: a 200-pixel horizontal
        ' shaft gives 20, a 1000-pixel one gives 35, and a shaft under 10 pixels on both axes
        ' gives 0, which collapses the head.
        Dim dx As Integer = (headPt.X - tailPt.X) \ 10
        Dim dy As Integer = (headPt.Y - tailPt.Y) \ 10
        Dim size As Integer = CInt(System.Math.Min(System.Math.Sqrt(dx * dx + dy * dy), 35)) '//personally i think 35 pixels is as big as an arrow ever needs to be (reguardless of how far zoomed out it is). 
        DrawArrowHead(g, pen, headPt.X, headPt.Y, tailPt.X, tailPt.Y, size)
    End Sub

    ''' <summary>
    ''' Draws and fills a triangle whose tip is the head, whose base lies 2 × normalizeLengthToPx
    ''' back along the tail direction, and whose half-width is normalizeLengthToPx.
    ''' </summary>
    Public Shared Sub DrawArrowHead(g As Graphics, pen As Pen, headX As Integer, headY As Integer, tailX As Integer, tailY As Integer, normalizeLengthToPx As Integer)
        Dim dx As Integer = headX - tailX
        Dim dy As Integer = headY - tailY
        Dim asq As Double = CDbl(dx) * CDbl(dx)
        Dim bsq As Double = CDbl(dy) * CDbl(dy)
        Dim c As Double = System.Math.Sqrt(asq + bsq)
        Dim nby As Integer = 0
        Dim nbx As Integer = 0
        If dy = 0 Then
            nbx = normalizeLengthToPx
            nby = 0
        Else
            ' Computes the step (nbx, nby) along the shaft with length normalizeLengthToPx: r
            ' equals L × |dy| / shaft length. For head (100,50), tail (60,20) and L 10: dx 40, dy
            ' 30, r 6, so nby 6 and nbx 8.
            Dim r As Double = System.Math.Sqrt((normalizeLengthToPx * normalizeLengthToPx) / (asq / bsq + 1))
            nby = CInt(r)
            nbx = CInt(r * dx / dy)
        End If
        ' The square root loses direction, so each part takes the sign of the shaft, making the
        ' step point from tail to head.
        If System.Math.Sign(nbx) <> System.Math.Sign(dx) Then nbx *= -1
        If System.Math.Sign(nby) <> System.Math.Sign(dy) Then nby *= -1

        ' Base centre two steps back from the head; the wings sit at a perpendicular offset of
        ' (±nby, ∓nbx). In the example: base (84,38), wings (78,46) and (90,30).
        Dim p0 As Integer = headX - nbx * 2
        Dim p1 As Integer = headY - nby * 2
        g.DrawLine(pen, headX, headY, p0 - nby, p1 + nbx)
        g.DrawLine(pen, headX, headY, p0 + nby, p1 - nbx)
        Dim pts(2) As System.Drawing.Point
        pts(0) = New System.Drawing.Point(headX, headY)
        pts(1).X = p0 + nby
        pts(1).Y = p1 - nbx
        pts(2).X = p0 - nby
        pts(2).Y = p1 + nbx
        ' Filling with the pen's brush makes a solid head in the pen colour on top of the two
        ' outline strokes.
        g.FillPolygon(pen.Brush, pts)
    End Sub
    ''' <summary>
    ''' Same wing geometry with the step (dx, dy) given directly; it strokes the two wings and fills
    ''' nothing.
    ''' </summary>
    Private Shared Sub DrawArrowHead(g As Graphics, pen As Pen, headX As Integer, headY As Integer, dx As Integer, dy As Integer)
        Dim cx As Integer = headX - dx * 2
        Dim cy As Integer = headY - dy * 2
        g.DrawLine(pen, headX, headY, cx - dy, cy + dx)
        g.DrawLine(pen, headX, headY, cx + dy, cy - dx)
    End Sub
    ''' <summary>
    ''' Draws only a head: skipTailLine suppresses the shaft, and the head size follows the pixel
    ''' length of finalSeg as it stands after the ExtendA call.
    ''' </summary>
    Public Shared Sub DrawArrowHead(raster As RasterM, g As Graphics, pen As Pen, finalSeg As SegmentM, overallLength As Double)
        finalSeg.ExtendA(overallLength)
        DrawArrow(raster, g, pen, finalSeg, True)
    End Sub
    ''' <summary>
    ''' Works in pixels with no raster clipping; the head is a third of the shaft long and its
    ''' half-width is a ninth of the shaft.
    ''' </summary>
    Public Shared Sub DrawArrowPixel(g As Graphics, pen As Pen, tail As System.Drawing.Point, head As System.Drawing.Point)
        g.DrawLine(pen, tail, head)

        ' For tail (0,0) and head (90,0): dx 30 puts the base at (60,0); after dividing by 3
        ' again, the wings are (60,-10) and (60,10).
        Dim dx As Single = (head.X - tail.X) / 3
        Dim dy As Single = (head.Y - tail.Y) / 3
        Dim p0 As Single = head.X - dx
        Dim p1 As Single = head.Y - dy
        dx /= 3
        dy /= 3
        Dim pts(2) As System.Drawing.Point
        pts(0) = head
        pts(1).X = CInt(p0 + dy)
        pts(1).Y = CInt(p1 - dx)
        pts(2).X = CInt(p0 - dy)
        pts(2).Y = CInt(p1 + dx)

        g.FillPolygon(pen.Brush, pts)
    End Sub

    ''' <summary>
    ''' Outlines a white-filled, black-edged box by joining quarter arcs clockwise from the top-left
    ''' corner; each corner arc sits in a square with side 2 × radius at that corner.
    ''' </summary>
    Public Shared Sub DrawRoundedRectangle(g As Graphics, radius As Integer, pos As System.Drawing.Point, width As Integer, height As Integer)
        Using path As GraphicsPath = New GraphicsPath()
            Dim diameter As Integer = radius * 2
            path.AddArc(pos.X, pos.Y, diameter, diameter, 180, 90)
            path.AddArc(pos.X + width - diameter, pos.Y, diameter, diameter, 270, 90)
            path.AddArc(pos.X + width - diameter, pos.Y + height - diameter, diameter, diameter, 0, 90)
            path.AddArc(pos.X, pos.Y + height - diameter, diameter, diameter, 90, 90)
            path.CloseFigure()
            g.FillPath(Brushes.White, path)
            g.DrawPath(Pens.Black, path)
        End Using
    End Sub

    ''' <summary>
    ''' Three-quarter-opaque white painted behind label text so it stays readable over map imagery.
    ''' </summary>
    Public Shared OverlayTextBrush As New SolidBrush(Color.FromArgb(191, 255, 255, 255))
    ''' <summary>
    ''' Chooses where to label a segment from its slope and returns the anchor pixel through
    ''' renderToPt. Steep segments go below the lower end, flat ones to the right of the righter
    ''' end, and others below-right.
    ''' </summary>
    Public Shared Function BestSegmentLabelStringPosition(labelSeg As SegmentM, raster As RasterM, ByRef renderToPt As System.Drawing.Point) As StringPosition
        Dim slope As Double = labelSeg.Slope
        ' A NaN slope is treated as very steep, so it takes the Below branch.
        If Double.IsNaN(slope) Then slope = 99999
        Dim dfabs As Double = System.Math.Abs(slope)
        Dim sa As StringPosition
        If dfabs > 3 Then
            '//draw below
            renderToPt = raster.PixelPoint(labelSeg.LowerPoint)
            sa = StringPosition.Below
        ElseIf dfabs < 1.0F / 3 Then
            '//draw right
            renderToPt = raster.PixelPoint(labelSeg.RighterPoint)
            sa = StringPosition.Right
        Else
            ' Inside the diagonal band, a segment that is more vertical than horizontal, such as
            ' slope 2, anchors at its lower end; otherwise it anchors at its righter end.
            Dim dx As Double = labelSeg.DeltaX
            If System.Math.Abs(labelSeg.DeltaY) > System.Math.Abs(dx) Then
                'below right drawn lower
                renderToPt = raster.PixelPoint(labelSeg.LowerPoint)
            Else
                'below right draw right
                renderToPt = raster.PixelPoint(labelSeg.RighterPoint)
            End If
            sa = StringPosition.BelowRight
        End If
        Return sa
    End Function
    ''' <summary>
    ''' Returns the top-left corner of a width × height box placed around (x, y) with a gap of
    ''' spacing. For example, Below with x 100, y 50, w 40, h 16 and spacing 4 gives (80, 54).
    ''' </summary>
    Public Shared Function DrawStringPosition(sa As StringPosition, x As Integer, y As Integer, width As Integer, height As Integer, spacing As Integer) As System.Drawing.Point
        Dim newPt As System.Drawing.Point
        Select Case sa
            ' The left group ends the box spacing left of x, the centre group centres it, and the
            ' Right group (AboveRight, Right, BelowRight) starts it spacing right of x.
            Case StringPosition.AboveLeft, StringPosition.Left, StringPosition.BelowLeft : newPt.X = x - width - spacing
            Case StringPosition.Above, StringPosition.Centered, StringPosition.Below : newPt.X = CInt(x - width * 0.5)
            Case Else : newPt.X = x + spacing
        End Select
        Select Case sa
            Case StringPosition.AboveLeft, StringPosition.Above, StringPosition.AboveRight : newPt.Y = y - height - spacing
            Case StringPosition.Left, StringPosition.Centered, StringPosition.Right : newPt.Y = CInt(y - height * 0.5)
            Case Else : newPt.Y = y + spacing
        End Select
        Return newPt
    End Function
    ''' <summary>
    ''' Draws a label only if its box lies in range of the raster and the mask shows no earlier
    ''' label there; it then marks the box, so the first label drawn wins any overlap.
    ''' </summary>
    Public Shared Sub DrawStringCheckOverlap(raster As RasterM, mask() As Byte,
                    g As Graphics, font As Font, brush As Brush,
                    sa As StringPosition, x As Integer, y As Integer, label As String)
        Dim sz As SizeF = g.MeasureString(label, font)
        Dim w As Integer = CInt(sz.Width)
        Dim h As Integer = CInt(sz.Height)
        ' The gap from the anchor is a quarter of the text height.
        Dim sp As Integer = h \ 4

        Dim pt As System.Drawing.Point = DrawStringPosition(sa, x, y, w, h, sp)
        Dim r As Rectangle
        ' RectangleInRange supplies r, the area tested, painted and marked; a False result drops
        ' the label.
        If Not raster.RectangleInRange(pt.X, pt.Y, w, h, r) Then Exit Sub
        If mask IsNot Nothing Then
            If Not MaskRangeIsClear(raster, mask, r) Then Exit Sub
        End If
        g.FillRectangle(OverlayTextBrush, r)
        g.DrawString(label, font, brush, pt)
        ' Marks the cells only after drawing, so later calls with the same mask avoid this label.
        If mask IsNot Nothing Then MaskRange(raster, mask, r)
    End Sub
    ''' <summary>
    ''' Same as the overload above, but the occupancy test and marking use a box grown by margin on
    ''' every side, while only the text box gets the backing. A margin of 3 keeps labels at least 3
    ''' pixels apart.
    ''' </summary>
    Public Shared Sub DrawStringCheckOverlap(raster As RasterM, mask() As Byte,
                g As Graphics, font As Font, brush As Brush,
                sa As StringPosition, x As Integer, y As Integer, label As String, margin As Integer)
        Dim sz As SizeF = g.MeasureString(label, font)
        Dim w As Integer = CInt(sz.Width)
        Dim h As Integer = CInt(sz.Height)
        Dim sp As Integer = h \ 4

        Dim pt As System.Drawing.Point = DrawStringPosition(sa, x, y, w, h, sp)
        Dim r As Rectangle
        Dim r2 As Rectangle
        If Not raster.RectangleInRange(pt.X, pt.Y, w, h, r) Then Exit Sub
        ' The label is dropped when the grown box fails the range check, even if the text box
        ' itself passes.
        If Not raster.RectangleInRange(pt.X - margin, pt.Y - margin, w + 2 * margin, h + 2 * margin, r2) Then Exit Sub
        If mask IsNot Nothing Then
            If Not MaskRangeIsClear(raster, mask, r2) Then Exit Sub
        End If
        g.FillRectangle(OverlayTextBrush, r)
        g.DrawString(label, font, brush, pt)
        If mask IsNot Nothing Then MaskRange(raster, mask, r2)
    End Sub

    ''' <summary>
    ''' Draws a table of labels as one block: the first index of labels is stacked downward and the
    ''' second runs across. The whole table is dropped if any cell under its clamped box is already
    ''' marked.
    ''' </summary>
    Public Shared Sub DrawStringCheckOverlap(raster As RasterM, mask() As Byte,
                g As Graphics, font As Font, brush As Brush,
                sa As StringPosition, x As Integer, y As Integer, labels(,) As String)
        ' Empty cells are never measured, so their SizeF stays zero and they add nothing to column
        ' widths.
        Dim mxC As Integer = labels.GetUpperBound(0)
        Dim mxR As Integer = labels.GetUpperBound(1)
        Dim sz(mxC, mxR) As SizeF
        Dim ht As Single = 0
        For c As Integer = 0 To mxC
            For r As Integer = 0 To mxR
                If labels(c, r) <> "" Then
                    sz(c, r) = g.MeasureString(labels(c, r), font)
                    ht = System.Math.Max(ht, sz(c, r).Height)
                End If
            Next
        Next
        ' Gaps between cells are a tenth of the tallest label's height; every stacked line uses
        ' that tallest height.
        Dim columnSpace As Integer = CInt(ht * 0.1)
        Dim rowSpace As Integer = CInt(ht * 0.1)
        Dim width(mxR) As Single
        Dim totalWidth As Single = 0
        ' Each across position is as wide as its widest entry, and each is followed by a
        ' columnSpace gap, so totalWidth includes one trailing gap.
        For r As Integer = 0 To mxR
            width(r) = sz(0, r).Width
            For c As Integer = 1 To mxC
                width(r) = System.Math.Max(width(r), sz(c, r).Width)
            Next
            totalWidth += width(r) + columnSpace
        Next
        ' Gaps fall only between stacked lines: two lines with a height of 20 give 2 × 20 + 2 =
        ' 42.
        Dim totalHeight As Single = (mxC + 1) * ht + rowSpace * mxC '//row space
        Dim left As Integer
        Dim top As Integer
        Select Case sa
            ' Placement follows DrawStringPosition, except that left-side tables end exactly at x
            ' because totalWidth already ends in a gap.
            Case StringPosition.AboveLeft, StringPosition.Left, StringPosition.BelowLeft : left = CInt(x - totalWidth)
            Case StringPosition.Above, StringPosition.Centered, StringPosition.Below : left = CInt(x - totalWidth * 0.5)
            Case Else : left = x + columnSpace
        End Select
        Select Case sa
            Case StringPosition.AboveLeft, StringPosition.Above, StringPosition.AboveRight : top = CInt(y - totalHeight - rowSpace)
            Case StringPosition.Left, StringPosition.Centered, StringPosition.Right : top = CInt(y - totalHeight * 0.5)
            Case Else : top = y + rowSpace
        End Select
        Dim right As Integer = CInt(left + totalWidth)
        Dim bottom As Integer = CInt(top + totalHeight)
        ' Returns when the table box lies wholly outside the raster; otherwise the box is clamped
        ' to the grid for the mask test and marking.
        If left > raster.Cols - 1 OrElse right < 0 OrElse top > raster.Rows - 1 OrElse bottom < 0 Then Exit Sub

        Dim t As Integer = System.Math.Max(top, 0)
        Dim b As Integer = System.Math.Min(bottom, raster.Rows - 1)
        Dim l As Integer = System.Math.Max(left, 0)
        Dim rEnd As Integer = System.Math.Min(right, raster.Cols - 1)
        ' A single marked cell anywhere under the clamped box cancels the whole table before
        ' anything is drawn.
        For j As Integer = t To b
            For i As Integer = l To rEnd
                If mask(raster.CellIndex(j, i)) > 0 Then Exit Sub
            Next
        Next

        Dim yy As Integer = top
        For c As Integer = 0 To mxC
            Dim xx As Integer = left
            Dim t1 As Integer = System.Math.Max(yy, 0)
            ' Each backing rectangle is clipped to the raster, while the text is drawn at its
            ' unclipped position and GDI+ trims what falls outside.
            Dim t2 As Integer = CInt(System.Math.Min(yy + ht, raster.Rows - 1))
            If t1 < raster.Rows AndAlso t2 > 0 Then
                For r As Integer = 0 To mxR
                    If labels(c, r) <> "" Then
                        Dim l1 As Integer = System.Math.Max(xx, 0)
                        Dim l2 As Integer = CInt(System.Math.Min(xx + width(r), raster.Cols - 1))
                        If l1 < raster.Cols AndAlso l2 > 0 Then
                            g.FillRectangle(OverlayTextBrush, l1, t1, l2 - l1, t2 - t1)
                            g.DrawString(labels(c, r), font, brush, xx, yy)
                        End If
                    End If
                    xx += CInt(width(r) + columnSpace)
                Next
            End If
            yy += CInt(ht + rowSpace)
        Next
        ' Marks the full clamped block, gaps included, so later labels keep off the whole table.
        For j As Integer = t To b
            For i As Integer = l To rEnd
                mask(raster.CellIndex(j, i)) = 1
            Next
        Next
    End Sub
    ''' <summary>
    ''' Checks a rectangle row by row, using row-major indexes (row × Cols + column), and stops at
    ''' the first nonzero cell. An empty rectangle counts as clear.
    ''' </summary>
    Private Shared Function MaskRangeIsClear(raster As RasterM, mask() As Byte, rectangle As Rectangle) As Boolean
        Dim t As Integer = rectangle.Y
        Dim b As Integer = rectangle.Y + rectangle.Height - 1
        Dim l As Integer = rectangle.X
        Dim r As Integer = rectangle.X + rectangle.Width - 1
        For j As Integer = t To b
            Dim kk As Integer = j * raster.Cols + l
            For i As Integer = l To r
                If mask(kk) > 0 Then Return False
                kk += 1
            Next
        Next
        Return True
    End Function
    ''' <summary>
    ''' Sets the first row of the rectangle to 1 cell by cell, then copies that row into each row
    ''' below. The destination starts at CellIndex(t + 1, l) and moves down one raster row (Cols)
    ''' each time.
    ''' </summary>
    Private Shared Sub MaskRange(raster As RasterM, mask() As Byte, rectangle As Rectangle)
        Dim t As Integer = rectangle.Y
        Dim b As Integer = rectangle.Y + rectangle.Height - 1
        Dim l As Integer = rectangle.X
        Dim r As Integer = rectangle.X + rectangle.Width - 1

        Dim j As Integer = t * raster.Cols + l
        Dim k As Integer = j
        For i As Integer = l To r
            mask(k) = 1
            k += 1
        Next
        k = raster.CellIndex(t + 1, l)
        For i As Integer = t + 1 To b
            ' Every copy reads from the first row at j, which already holds all ones.
            Array.Copy(mask, j, mask, k, rectangle.Width)
            k += raster.Cols
        Next
    End Sub

    ''' <summary>
    ''' Writes colour as A, R, G and B attributes, the dash style as its enum integer, and the
    ''' width, on a new element that the caller must append.
    ''' </summary>
    Public Shared Function PenSaveXML(pen As Pen, doc As XmlDocument, Optional elementName As String = PenTag) As XmlNode
        Dim el As XmlElement = doc.CreateElement(elementName)
        SetColorAttributes(el, pen.Color)
        el.SetAttribute(DashTag, CInt(pen.DashStyle))
        el.SetAttribute(WidthTag, pen.Width)
        Return el
    End Function
    ''' <summary>
    ''' Returns Nothing when penSave matches penCompare, letting a caller leave out pens that equal
    ''' a default.
    ''' </summary>
    Public Shared Function PenSaveXMLIfDifferent(penSave As Pen, penCompare As Pen, doc As XmlDocument, Optional elementName As String = PenTag) As XmlNode
        If PenMatches(penSave, penCompare) Then
            Return Nothing
        Else
            Dim el As XmlElement = doc.CreateElement(elementName)
            SetColorAttributes(el, penSave.Color)
            el.SetAttribute(DashTag, CInt(penSave.DashStyle))
            el.SetAttribute(WidthTag, penSave.Width)
            Return el
        End If
    End Function
    ''' <summary>
    ''' Reads the first child named elementName; when none is found, defaultPen is returned as
    ''' given, which may be Nothing.
    ''' </summary>
    Public Shared Function PenLoadXML(parentNode As XmlNode, Optional defaultPen As Pen = Nothing, Optional elementName As String = PenTag) As Pen
        Dim penNode As XmlNode = parentNode.SelectSingleNode(elementName)
        If penNode Is Nothing Then Return defaultPen

        Return PenLoadXMLInternal(penNode)
    End Function
    ''' <summary>
    ''' Collects every child named Pen, whatever elementName other calls used, keyed by its node.
    ''' </summary>
    Public Shared Function PenLoadXMLMany(parentNode As XmlNode) As Dictionary(Of XmlElement, Pen)
        Dim dict As New Dictionary(Of XmlElement, Pen)
        For Each penNode As XmlNode In parentNode.SelectNodes(PenTag)
            dict.Add(penNode, PenLoadXMLInternal(penNode))
        Next
        Return dict
    End Function
    ''' <summary>
    ''' Matches the local name Pen with no namespace; ToDictionary keys each element to its parsed
    ''' pen.
    ''' </summary>
    Public Shared Function PenLoadXMLMany(parentEl As XElement) As Dictionary(Of XElement, Pen)
        Return (From el As XElement In parentEl.Elements Where el.Name = PenTag).ToDictionary(Function(el) el, Function(el) PenLoadXMLInternal(el))
    End Function
    ''' <summary>
    ''' Width and dash are read through the Utilities.XML helpers with 1 and -1 as their last
    ''' arguments; a dash of -1 keeps the pen's default dash style.
    ''' </summary>
    Private Shared Function PenLoadXMLInternal(penNode As XmlNode) As Pen
        Dim w As Single = Utilities.XML.SingleAttribute(penNode, WidthTag, 1)
        Dim dash As Integer = Utilities.XML.IntegerAttribute(penNode, DashTag, -1)
        Dim pen As New Pen(GetColorFromXML(penNode), w)
        If dash <> -1 Then pen.DashStyle = CType(dash, DashStyle)
        Return pen
    End Function
    ''' <summary>
    ''' Width, colour and dash style are read here; a missing dash leaves the pen's own dash style.
    ''' </summary>
    Private Shared Function PenLoadXMLInternal(penEl As XElement) As Pen
        Dim widthA As XAttribute = penEl.Attribute(WidthTag)
        Dim w As Single = 1
        ' A failed parse sets w to 0; the next line turns zero or negative widths
        ' into 1.
        If widthA IsNot Nothing Then Single.TryParse(widthA.Value, w)
        If w <= 0 Then w = 1
        Dim pen As New Pen(GetColorFromXML(penEl), w)
        Dim dashA As XAttribute = penEl.Attribute(DashTag)
        Dim dash As Integer = -1
        If dashA IsNot Nothing AndAlso Integer.TryParse(dashA.Value, dash) AndAlso dash <> -1 Then pen.DashStyle = CType(dash, DashStyle)
        Return pen
    End Function

    ''' <summary>
    ''' Writes a Type attribute of SolidBrush and the colour; the brush loaders read only the
    ''' colour.
    ''' </summary>
    Public Shared Function BrushSaveXML(brush As SolidBrush, doc As XmlDocument, Optional elementName As String = BrushTag) As XmlNode
        Dim el As XmlElement = doc.CreateElement(elementName)
        el.SetAttribute(TypeTag, "SolidBrush")
        SetColorAttributes(el, brush.Color)
        Return el
    End Function
    Public Shared Function BrushSaveXMLIfDifferent(brushSave As SolidBrush, brushCompare As SolidBrush, doc As XmlDocument, Optional elementName As String = BrushTag) As XmlNode
        If BrushMatches(brushSave, brushCompare) Then
            Return Nothing
        Else
            Dim el As XmlElement = doc.CreateElement(elementName)
            el.SetAttribute(TypeTag, "SolidBrush")
            SetColorAttributes(el, brushSave.Color)
            Return el
        End If
    End Function

    ''' <summary>
    ''' Same lookup as PenLoadXML: the first matching child, or defaultBrush when there is none.
    ''' </summary>
    Public Shared Function BrushLoadXML(parentNode As XmlNode, Optional defaultBrush As SolidBrush = Nothing, Optional elementName As String = BrushTag) As SolidBrush
        Dim brushNode As XmlNode = parentNode.SelectSingleNode(elementName)
        If brushNode Is Nothing Then Return defaultBrush

        Return BrushLoadXMLInternal(brushNode)
    End Function
    Public Shared Function BrushLoadXMLMany(parentNode As XmlNode) As Dictionary(Of XmlElement, SolidBrush)
        Dim dict As New Dictionary(Of XmlElement, SolidBrush)
        For Each brushNode As XmlNode In parentNode.SelectNodes(BrushTag)
            dict.Add(brushNode, BrushLoadXMLInternal(brushNode))
        Next
        Return dict
    End Function
    Private Shared Function BrushLoadXMLInternal(brushNode As XmlNode) As SolidBrush
        Return New SolidBrush(GetColorFromXML(brushNode))
    End Function

    ''' <summary>
    ''' Writes each channel as a decimal attribute; readers look them up by name, so attribute order
    ''' does not matter.
    ''' </summary>
    Public Shared Sub SetColorAttributes(el As XmlElement, Color As Color)
        el.SetAttribute("B", Color.B)
        el.SetAttribute("G", Color.G)
        el.SetAttribute("R", Color.R)
        el.SetAttribute("A", Color.A)
    End Sub
    ''' <summary>
    ''' A missing attribute reads as an empty string and any value that is not a byte parses to 0,
    ''' so an element with no A attribute loads fully transparent. For example, only R="255" gives
    ''' (0, 255, 0, 0).
    ''' </summary>
    Public Shared Function GetColorFromXML(el As XmlElement) As Color
        Dim aStr As String = el.GetAttribute("A")
        Dim rStr As String = el.GetAttribute("R")
        Dim gStr As String = el.GetAttribute("G")
        Dim bStr As String = el.GetAttribute("B")
        Dim a, r, g, b As Byte
        Byte.TryParse(aStr, a)
        Byte.TryParse(rStr, r)
        Byte.TryParse(gStr, g)
        Byte.TryParse(bStr, b)
        Return Color.FromArgb(a, r, g, b)
    End Function
    ''' <summary>
    ''' Same rules for LINQ to XML: missing or unparsable channels become 0.
    ''' </summary>
    Public Shared Function GetColorFromXML(el As XElement) As Color
        Dim aStr As String = ""
        Dim rStr As String = ""
        Dim gStr As String = ""
        Dim bStr As String = ""

        Dim aAttrib As XAttribute = el.Attribute("A")
        Dim rAttrib As XAttribute = el.Attribute("R")
        Dim gAttrib As XAttribute = el.Attribute("G")
        Dim bAttrib As XAttribute = el.Attribute("B")

        If aAttrib IsNot Nothing Then aStr = aAttrib.Value
        If rAttrib IsNot Nothing Then rStr = rAttrib.Value
        If gAttrib IsNot Nothing Then gStr = gAttrib.Value
        If bAttrib IsNot Nothing Then bStr = bAttrib.Value

        Dim a, r, g, b As Byte
        Byte.TryParse(aStr, a)
        Byte.TryParse(rStr, r)
        Byte.TryParse(gStr, g)
        Byte.TryParse(bStr, b)
        Return Color.FromArgb(a, r, g, b)
    End Function

    ''' <summary>
    ''' Compares ARGB values rather than Color equality, because Color.Equals also compares the
    ''' colour's name: Color.Red differs from FromArgb(255, 255, 0, 0) even though they look the
    ''' same.
    ''' </summary>
    Public Shared Function PenMatches(pen1 As Pen, pen2 As Pen) As Boolean
        If pen1.Equals(pen2) Then Return True
        If Not ColorMatchesARGB(pen1.Color, pen2.Color) Then Return False
        If pen1.Width <> pen2.Width Then Return False
        If pen1.DashStyle <> pen2.DashStyle Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Only colour is compared, by ARGB value, after the same Equals check as PenMatches.
    ''' </summary>
    Public Shared Function BrushMatches(brush1 As SolidBrush, brush2 As SolidBrush) As Boolean
        If brush1.Equals(brush2) Then Return True
        If Not ColorMatchesARGB(brush1.Color, brush2.Color) Then Return False
        Return True
    End Function
    Public Shared Function ColorMatchesARGB(color1 As Color, color2 As Color) As Boolean
        If color1.A <> color2.A Then Return False
        If color1.R <> color2.R Then Return False
        If color1.G <> color2.G Then Return False
        If color1.B <> color2.B Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Ignores alpha, so a half-transparent red matches an opaque red.
    ''' </summary>
    Public Shared Function ColorMatchesRGB(color1 As Color, color2 As Color) As Boolean
        If color1.R <> color2.R Then Return False
        If color1.G <> color2.G Then Return False
        If color1.B <> color2.B Then Return False
        Return True
    End Function

End Class
End Namespace
