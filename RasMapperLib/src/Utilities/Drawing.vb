' Provides the GDI+ helpers for drawing maps: named-color and hatch-style lists, cached SolidBrush
' lookup, nearest-color search, raw bitmap pixel copying, arrow and label drawing, and XML
' persistence of pens and brushes. ColorToSolidBrush is built once at type initialisation, and
' CustomColorToSolidbrush grows on demand; both are reached through GetSolidBrushEquivalent, which
' the combo-box drawing, brush saving and brush comparison all use. Label drawers place text
' through DrawStringPosition and reserve space in a caller-owned byte mask, one byte per raster
' cell, so a later label that would overlap an earlier one is skipped. Each Save method writes the
' attributes that the matching Load and Get*FromXML methods read back, and missing or unparsable
' values fall to defaults.
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.Xml
Imports System.Xml.Linq

Namespace Utilities
    ''' <summary>
    ''' Every method and field is Shared, so the class works as a module and no instance of it is
    ''' ever needed.
    ''' </summary>
    Public Class Drawing
        ''' <summary>
        ''' Element and attribute names used by both the save and load paths; renaming one stops XML
        ''' written by the other side from being read back.
        ''' </summary>
        Private Const PenTag As String = "Pen"
        Private Const BrushTag As String = "Brush"
        Private Const TypeTag As String = "Type"
        Private Const WidthTag As String = "Width"
        Private Const DashTag As String = "Dash"

        ''' <summary>
        ''' ColorNum multiplies by these weights. At 1.0 each, ColorNum is just saturation plus
        ''' brightness, and each of those lies roughly between 0 and 1.
        ''' </summary>
        Private Const factorSat As Double = 1.0                  '[0.0-1.0] for balanced between hue and sat
        Private Const factorBri As Double = 1.0                  '[0.0-1.0] for balanced between hue and bri
        ''' <summary>
        ''' Filled at type initialisation. DrawComboColorItem indexes this list with the combo item
        ''' index, so the combo box items must be added in this same order.
        ''' </summary>
        Public Shared NameColors As List(Of NameColor) = SetNameColors()
        ''' <summary>
        ''' Entry 0 is Nothing, and the hatch styles begin at index 1; GetHatchStyleFromXML starts
        ''' its search at 1 to match.
        ''' </summary>
        Public Shared HatchStylesList As List(Of Nullable(Of Drawing2D.HatchStyle)) = SetHatchStyles()

        ''' <summary>
        ''' Maps each named Color to the framework's shared brush from Brushes, so lookups of named
        ''' colors never allocate a new brush.
        ''' </summary>
        Public Shared ColorToSolidBrush As Dictionary(Of Color, SolidBrush) = GenerateColorToSolidBrush()
        ''' <summary>
        ''' Holds brushes created for colors that have no entry in ColorToSolidBrush; an entry is
        ''' added for each new color and none is removed here.
        ''' </summary>
        Private Shared CustomColorToSolidbrush As New Dictionary(Of Color, SolidBrush)

        ''' <summary>
        ''' Backdrop painted behind each label by the DrawStringCheckOverlap overloads; alpha 191 of
        ''' 255 lets the map show through faintly.
        ''' </summary>
        Public Shared OverlayTextBrush As New SolidBrush(Color.FromArgb(191, 255, 255, 255)) ' semi-transparent semi-white

        ''' <summary>
        ''' Pairs a display name with its color for the color picker list.
        ''' </summary>
        Public Structure NameColor
            Public Name As String
            Public Color As Color
        End Structure

        ''' <summary>
        ''' Places a label relative to its anchor point. DrawStringPosition reads the Left, middle
        ''' or Right column of the name for X, and the Above, middle or Below row for Y.
        ''' </summary>
        Public Enum StringPosition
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

        ''' <summary>
        ''' Uses reflection over the public static properties declared on Color, so one entry is
        ''' made for each predefined color. Colors with alpha 0 are dropped.
        ''' </summary>
        Public Shared Function SetNameColors() As List(Of NameColor)
            Dim namedColorList As New List(Of NameColor)()
            ' The value of c is only used to reach the Color type for reflection.
            Dim c As Color = Color.AliceBlue  'there are 142 named colors so let's start with the first
            Dim colorNameList() As Reflection.PropertyInfo = c.GetType().GetProperties(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static Or Reflection.BindingFlags.DeclaredOnly)
            For index As Integer = 0 To colorNameList.Count - 1
                Dim thisNamedColor As New NameColor
                thisNamedColor.Name = colorNameList(index).Name
                thisNamedColor.Color = CType(colorNameList(index).GetValue(Nothing, Nothing), System.Drawing.Color)
                If thisNamedColor.Color.A > 0 Then namedColorList.Add(thisNamedColor) 'exclude transparent
            Next
            Return namedColorList
        End Function

        ''' <summary>
        ''' List position is the index callers use. Index 0 is Nothing, and every later slot holds a
        ''' real hatch style.
        ''' </summary>
        Public Shared Function SetHatchStyles() As List(Of Nullable(Of Drawing2D.HatchStyle))
            Dim hatchStyleList As New List(Of Nullable(Of Drawing2D.HatchStyle))
            ' Occupies index 0 so that hatch styles start at 1.
            hatchStyleList.Add(Nothing)
            hatchStyleList.Add(Drawing2D.HatchStyle.BackwardDiagonal)
            hatchStyleList.Add(Drawing2D.HatchStyle.Cross)
            hatchStyleList.Add(Drawing2D.HatchStyle.DarkDownwardDiagonal)
            hatchStyleList.Add(Drawing2D.HatchStyle.DarkHorizontal)
            hatchStyleList.Add(Drawing2D.HatchStyle.DarkUpwardDiagonal)
            hatchStyleList.Add(Drawing2D.HatchStyle.DarkVertical)
            hatchStyleList.Add(Drawing2D.HatchStyle.DashedDownwardDiagonal)
            hatchStyleList.Add(Drawing2D.HatchStyle.DashedHorizontal)
            hatchStyleList.Add(Drawing2D.HatchStyle.DashedUpwardDiagonal)
            hatchStyleList.Add(Drawing2D.HatchStyle.DashedVertical)
            hatchStyleList.Add(Drawing2D.HatchStyle.DiagonalBrick)
            hatchStyleList.Add(Drawing2D.HatchStyle.DiagonalCross)
            hatchStyleList.Add(Drawing2D.HatchStyle.Divot)
            hatchStyleList.Add(Drawing2D.HatchStyle.DottedDiamond)
            hatchStyleList.Add(Drawing2D.HatchStyle.DottedGrid)
            hatchStyleList.Add(Drawing2D.HatchStyle.ForwardDiagonal)
            hatchStyleList.Add(Drawing2D.HatchStyle.Horizontal)
            hatchStyleList.Add(Drawing2D.HatchStyle.HorizontalBrick)
            hatchStyleList.Add(Drawing2D.HatchStyle.LargeCheckerBoard)
            hatchStyleList.Add(Drawing2D.HatchStyle.LargeConfetti)
            hatchStyleList.Add(Drawing2D.HatchStyle.Cross)
            hatchStyleList.Add(Drawing2D.HatchStyle.LightDownwardDiagonal)
            hatchStyleList.Add(Drawing2D.HatchStyle.LightHorizontal)
            hatchStyleList.Add(Drawing2D.HatchStyle.LightUpwardDiagonal)
            hatchStyleList.Add(Drawing2D.HatchStyle.LightVertical)
            hatchStyleList.Add(Drawing2D.HatchStyle.Cross)
            hatchStyleList.Add(Drawing2D.HatchStyle.Horizontal)
            hatchStyleList.Add(Drawing2D.HatchStyle.NarrowHorizontal)
            hatchStyleList.Add(Drawing2D.HatchStyle.NarrowVertical)
            hatchStyleList.Add(Drawing2D.HatchStyle.OutlinedDiamond)
            hatchStyleList.Add(Drawing2D.HatchStyle.Percent05)
            hatchStyleList.Add(Drawing2D.HatchStyle.Percent10)
            hatchStyleList.Add(Drawing2D.HatchStyle.Percent20)
            hatchStyleList.Add(Drawing2D.HatchStyle.Percent25)
            hatchStyleList.Add(Drawing2D.HatchStyle.Percent30)
            hatchStyleList.Add(Drawing2D.HatchStyle.Percent40)
            hatchStyleList.Add(Drawing2D.HatchStyle.Percent50)
            hatchStyleList.Add(Drawing2D.HatchStyle.Percent60)
            hatchStyleList.Add(Drawing2D.HatchStyle.Percent70)
            hatchStyleList.Add(Drawing2D.HatchStyle.Percent75)
            hatchStyleList.Add(Drawing2D.HatchStyle.Percent80)
            hatchStyleList.Add(Drawing2D.HatchStyle.Percent90)
            hatchStyleList.Add(Drawing2D.HatchStyle.Plaid)
            hatchStyleList.Add(Drawing2D.HatchStyle.Shingle)
            hatchStyleList.Add(Drawing2D.HatchStyle.SmallCheckerBoard)
            hatchStyleList.Add(Drawing2D.HatchStyle.SmallConfetti)
            hatchStyleList.Add(Drawing2D.HatchStyle.SmallGrid)
            hatchStyleList.Add(Drawing2D.HatchStyle.SolidDiamond)
            hatchStyleList.Add(Drawing2D.HatchStyle.Sphere)
            hatchStyleList.Add(Drawing2D.HatchStyle.Trellis)
            hatchStyleList.Add(Drawing2D.HatchStyle.Vertical)
            hatchStyleList.Add(Drawing2D.HatchStyle.Wave)
            hatchStyleList.Add(Drawing2D.HatchStyle.Weave)
            hatchStyleList.Add(Drawing2D.HatchStyle.WideDownwardDiagonal)
            hatchStyleList.Add(Drawing2D.HatchStyle.WideUpwardDiagonal)
            hatchStyleList.Add(Drawing2D.HatchStyle.ZigZag)

            Return hatchStyleList
        End Function

        ''' <summary>
        ''' Pairs the i-th Color property with the i-th Brushes property by position. The mapping is
        ''' correct only while both reflection lists come back in the same name order, and the guard
        ''' below checks only that their counts agree.
        ''' </summary>
        Private Shared Function GenerateColorToSolidBrush()
            Dim retVal As New Dictionary(Of Color, SolidBrush)
            Dim c As Color = Color.AliceBlue  'there are 142 named colors so let's start with the first
            Dim colorNameList() As Reflection.PropertyInfo = c.GetType().GetProperties(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static Or Reflection.BindingFlags.DeclaredOnly)
            Dim brushList() As Reflection.PropertyInfo = GetType(Brushes).GetProperties()

            ' A count mismatch means the positional pairing below would misalign, so it fails at
            ' type initialisation instead.
            If colorNameList.Count <> brushList.Count Then
                Throw New Exception("We are assuming Color and Brushes are 1:1, if they have a different count then this is no longer the case.")
            End If

            For i = 0 To brushList.Length - 1
                Dim color1 As Color = CType(colorNameList(i).GetValue(Nothing, Nothing), Color)
                ' Add throws on a repeated key, so the build also depends on every Color property
                ' yielding a distinct Color value.
                retVal.Add(color1, CType(brushList(i).GetValue(Nothing, Nothing), SolidBrush))
            Next

            Return retVal
        End Function

        ''' <summary>
        ''' Checks the named-color table first, then the custom cache, and creates and stores a
        ''' brush on a miss. The returned brush is shared with every other caller, so callers must
        ''' not alter or dispose it. Color equality in .NET includes the known-color name: Color.Red
        ''' and Color.FromArgb(255, 255, 0, 0) are different keys here, and the second goes to the
        ''' custom cache.
        ''' </summary>
        Public Shared Function GetSolidBrushEquivalent(color As Color) As SolidBrush
            If (ColorToSolidBrush.ContainsKey(color)) Then Return ColorToSolidBrush(color)
            If Not CustomColorToSolidbrush.ContainsKey(color) Then CustomColorToSolidbrush(color) = New SolidBrush(color)

            Return CustomColorToSolidbrush(color)
        End Function

        ''' <summary>
        ''' A SolidBrush comes back unchanged. A HatchBrush maps to a cached solid brush of its
        ''' foreground color, and its background is ignored. Any other brush type throws
        ''' NotImplementedException, which BrushSaveXML and BrushMatches inherit.
        ''' </summary>
        Public Shared Function GetSolidBrushEquivalent(brush As Brush) As SolidBrush
            If TypeOf brush Is SolidBrush Then Return CType(brush, SolidBrush)

            If TypeOf brush Is Drawing2D.HatchBrush Then
                Dim b As Drawing2D.HatchBrush = CType(brush, Drawing2D.HatchBrush)
                If ColorToSolidBrush.ContainsKey(b.ForegroundColor) Then Return ColorToSolidBrush(b.ForegroundColor)
                If Not CustomColorToSolidbrush.ContainsKey(b.ForegroundColor) Then
                    CustomColorToSolidbrush(b.ForegroundColor) = New SolidBrush(b.ForegroundColor)
                End If
                Return CustomColorToSolidbrush(b.ForegroundColor)
            End If

            Throw New NotImplementedException
        End Function

        ''' <summary>
        ''' Works on a copy, so the caller's image is untouched. A pixel becomes Color.Transparent
        ''' when each of its R, G and B values is within 9 of one of the five listed colors. For
        ''' example, (250, 250, 250) against (255, 255, 255) differs by 5 per channel and is
        ''' cleared, while (245, 245, 245) differs by 10 and is kept.
        ''' </summary>
        Public Shared Function MakeTextImageTransparent(image As System.Drawing.Image) As Bitmap
            Dim newImage As New Bitmap(image)
            Dim inColor As Color = Color.Transparent
            Dim outColor As Color() = {Color.FromArgb(255, 255, 255), Color.FromArgb(116, 191, 255), Color.FromArgb(156, 224, 255), Color.FromArgb(255, 255, 191), Color.FromArgb(255, 191, 116)}
            Dim colorMinDistance As Integer = 10
            ' Find all the in pixels (pixels to turn transparent) and turn them transparent
            For col As Integer = newImage.Size.Width - 1 To 0 Step -1
                For row As Integer = newImage.Size.Height - 1 To 0 Step -1
                    Dim pixel As Color = newImage.GetPixel(col, row)
                    For i As Integer = 0 To outColor.Length - 1
                        ' The comparison is strict and per channel, so colorMinDistance 10 allows
                        ' differences of 0 to 9. Exit For stops at the first reference color that
                        ' matches.
                        If (Math.Abs(CInt(outColor(i).R) - pixel.R) < colorMinDistance AndAlso Math.Abs(CInt(outColor(i).G) - pixel.G) < colorMinDistance AndAlso Math.Abs(CInt(outColor(i).B) - pixel.B) < colorMinDistance) Then
                            newImage.SetPixel(col, row, inColor)
                            Exit For
                        End If
                    Next
                Next
            Next
            ' Called after the pixels are rewritten, just as CopyARGBsToBitmap does after its
            ' copy.
            IGraphics.BitmapChanged(newImage)
            Return newImage
        End Function

        ''' <summary>
        ''' Keeps R, G and B and replaces only alpha.
        ''' </summary>
        Public Shared Function ChangeAlpha(alpha As Byte, color As Color) As Color
            Return Color.FromArgb(CInt(alpha), color.R, color.G, color.B)
        End Function

        ''' <summary>
        ''' Owner-draw handler for a color combo box, whose item indexes must line up with
        ''' NameColors. A selected item gets white text on light blue; other items get black on
        ''' white. For an item 18 px tall, the inset makes the drawing area 16 px tall, and a 64×16
        ''' swatch is placed at its right edge.
        ''' </summary>
        Public Shared Sub DrawComboColorItem(cboColor As ComboBox, e As DrawItemEventArgs)
            'Draw custom combobox list rendering from http://www.codeproject.com/Tips/244583/A-simple-owner-drawn-combo-box-control-that-display
            ' Draw the background of the ListBox control for each item.
            If e.Index = -1 Then Return
            ' Wraps the event's Graphics so that the shared IGraphics drawing calls can be used.
            Dim g As IGraphics = IGraphics.ConvertGraphics(e.Graphics)
            Dim rect As Rectangle = e.Bounds
            Dim drawTextBrush As Brush
            If (e.State And DrawItemState.Selected) = DrawItemState.Selected Then
                drawTextBrush = Brushes.White
                g.FillRectangle(Brushes.LightBlue, rect)
            Else
                drawTextBrush = Brushes.Black
                g.FillRectangle(Brushes.White, rect)
            End If
            ' Shrinks the area by 1 px at top and bottom, so swatches in adjacent items do not
            ' touch.
            rect = New Rectangle(rect.X, rect.Y + 1, rect.Width, rect.Height - 2)
            Dim name As String = NameColors(e.Index).Name
            Dim color As Color = NameColors(e.Index).Color

            ' The name is drawn before the swatch, so a long name that reaches the right edge is
            ' covered by the swatch.
            g.DrawString(name, cboColor.Font, drawTextBrush, rect.Left, rect.Top)

            'Draw Color indicator rectangle
            Dim colorRect As New Rectangle(rect.Right - rect.Height * 4, rect.Top, rect.Height * 4, rect.Height)
            ' Goes through the brush cache, so repeated repaints do not allocate a brush for every
            ' item.
            Dim solidBrush As SolidBrush = GetSolidBrushEquivalent(color)
            g.FillRectangle(solidBrush, colorRect)
        End Sub

        ''' <summary>
        ''' Returns the index of the first color whose hue is nearest the target, using the circular
        ''' hue distance. An empty list makes Min throw InvalidOperationException. Color.GetHue
        ''' returns 0 for grays, so a gray target is matched as if it were red.
        ''' </summary>
        Public Shared Function ClosestColorHue(colors As List(Of Color), target As Color) As Integer
            Dim targetHue As Single = target.GetHue()
            Dim differences As IEnumerable(Of Single) = colors.Select(Function(n) GetHueDistance(n.GetHue(), targetHue))
            Dim leastDifference As Single = differences.Min(Function(n As Single) n)
            ' The lazy Select runs a second time here. FindIndex returns the first index holding
            ' the minimum, so ties go to the earliest color.
            Return differences.ToList().FindIndex(Function(n) n = leastDifference)
        End Function

        ''' <summary>
        ''' Returns the index of the color nearest in straight RGB distance, with ties going to the
        ''' earliest color. An empty list throws from Min. ColorDiff is computed again during
        ''' FindIndex, and it yields the same values.
        ''' </summary>
        Public Shared Function ClosestColorRGBDistance(colors As List(Of Color), target As Color) As Integer
            Dim differences As IEnumerable(Of Integer) = colors.Select(Function(n) ColorDiff(n, target))
            Dim leastDifference As Integer = differences.Min(Function(n As Integer) n)
            Return colors.FindIndex(Function(n) ColorDiff(n, target) = leastDifference)
        End Function

        ''' <summary>
        ''' The score is the absolute difference in saturation plus brightness, added to the hue
        ''' distance. Hue spans 0 to 180 degrees while the other term stays under about 2, so hue
        ''' dominates. Example: the target (255, 0, 0) has ColorNum 1 + 0.298; the candidate (200,
        ''' 0, 0) has hue 0 and ColorNum 1 + 0.234, so its score is about 0.064.
        ''' </summary>
        Public Shared Function ClosestColorHueSaturationBrightness(colors As List(Of Color), target As Color) As Integer
            Dim targetNum As Single = ColorNum(target)
            Dim targetHue As Single = target.GetHue()
            Dim differences As IEnumerable(Of Single) = colors.Select(
                Function(x)
                    Return Math.Abs(ColorNum(x) - targetNum) + GetHueDistance(x.GetHue(), targetHue)
                End Function)
            Dim min As Single = differences.Min(Function(n As Single) n)
            Return differences.ToList().FindIndex(Function(x) x = min)
        End Function

        ''' <summary>
        ''' Weights R, G and B at 0.299, 0.587 and 0.114. Dividing by 256 gives white about 0.996,
        ''' so the result stays in [0, 1).
        ''' </summary>
        Public Shared Function GetColorBrightness(c As Color) As Single
            Return (c.R * 0.299F + c.G * 0.587F + c.B * 0.114F) / 256F
        End Function

        ''' <summary>
        ''' Measures hue distance around the color circle. For hues 10 and 350, d is 340, so the
        ''' result is 20.
        ''' </summary>
        Private Shared Function GetHueDistance(hue1 As Single, hue2 As Single) As Single
            Dim d As Single = Math.Abs(hue1 - hue2)
            Return If(d > 180F, 360F - d, d)
        End Function

        ''' <summary>
        ''' Gives one number for a color's saturation and brightness together, so that
        ''' ClosestColorHueSaturationBrightness can compare colors with a single difference.
        ''' </summary>
        Private Shared Function ColorNum(c As Color) As Single
            Return c.GetSaturation() * factorSat + GetColorBrightness(c) * factorBri
        End Function

        ' Returns the distance between a pair of colors:
        ' Sqrt((R2-R1)^2 + (G2-G1)^2 + (B2-B1)^2), rounded to a whole number
        Private Shared Function ColorDiff(c1 As Color, c2 As Color) As Integer
            ' Each channel is converted to Integer before subtracting, so the difference keeps its
            ' sign. For example, (0, 0, 0) to (3, 4, 0) gives 5, and black to white gives 442,
            ' which is the largest possible result.
            Return CInt(Math.Sqrt(((CInt(c1.R) - c2.R) * (CInt(c1.R) - c2.R)) + ((CInt(c1.G) - c2.G) * (CInt(c1.G) - c2.G)) + ((CInt(c1.B) - c2.B) * (CInt(c1.B) - c2.B))))
        End Function

        ''' <summary>
        ''' Writes the channels in A, R, G, B order; semi-transparent red gives "128,255,0,0".
        ''' ColorFromCommaSeperated reads back the same order.
        ''' </summary>
        Public Shared Function ColorToCommaSeperated(color As Color) As String
            Return color.A.ToString() + "," + color.R.ToString + "," + color.G.ToString + "," + color.B.ToString
        End Function

        ''' <summary>
        ''' Expects A, R, G, B in that order, despite the parameter name. Fewer than four parts
        ''' throws IndexOutOfRangeException, text that is not a number fails in CInt, and a value
        ''' outside 0 to 255 makes FromArgb throw.
        ''' </summary>
        Public Shared Function ColorFromCommaSeperated(rgba As String) As Color
            Dim argbSplit() As String = rgba.Split(CChar(","))
            Return Color.FromArgb(CInt(argbSplit(0)), CInt(argbSplit(1)), CInt(argbSplit(2)), CInt(argbSplit(3)))
        End Function

        ''' <summary>
        ''' Cycles through seven colors, so index 9 gives 9 Mod 7 = 2, which is Red. A negative
        ''' index gives a negative remainder that matches no case, and the result is then the
        ''' default Color value.
        ''' </summary>
        Public Shared Function ColorDefaultByLayer(index As Integer) As Color
            Dim pColor As Color
            Select Case index Mod 7
                Case 0
                    pColor = Color.Blue
                Case 1
                    pColor = Color.Green
                Case 2
                    pColor = Color.Red
                Case 3
                    pColor = Color.Orange
                Case 4
                    pColor = Color.LightBlue
                Case 5
                    pColor = Color.Magenta
                Case 6
                    pColor = Color.Gray
            End Select
            Return pColor
        End Function

        ''' <summary>
        ''' Each Integer is one packed ARGB pixel, laid out row after row from the top-left. For a
        ''' 100×50 bitmap in 32 bpp, the check needs 5000 integers. If there are too few, nothing is
        ''' copied, but BitmapChanged is still called.
        ''' </summary>
        Public Shared Sub CopyARGBsToBitmap(imgData() As Integer, bmp As Bitmap)
            Dim size As Integer = (bmp.Height * bmp.Width)
            If (imgData.Count * 4 >= size * (Bitmap.GetPixelFormatSize(bmp.PixelFormat) \ 8)) Then
                ' The lock is taken as 32bppArgb, so every row is exactly Width×4 bytes, with no
                ' padding. That lets a single contiguous copy of size integers fill the whole
                ' image.
                Dim bmpData = bmp.LockBits(New Rectangle(0, 0, bmp.Width, bmp.Height), ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb)
                Marshal.Copy(imgData, 0, bmpData.Scan0, size)
                bmp.UnlockBits(bmpData)
            End If
            IGraphics.BitmapChanged(bmp)
        End Sub

        ''' <summary>
        ''' Locks the whole bitmap for reading and writing as 32bppArgb. The caller owns the lock
        ''' and must pass the result to bmp.UnlockBits when done.
        ''' </summary>
        Public Shared Function GetBitmapData(bmp As Bitmap) As BitmapData
            Dim bmpRect As New Rectangle(0, 0, bmp.Width, bmp.Height)
            Return bmp.LockBits(bmpRect, ImageLockMode.ReadWrite, PixelFormat.Format32bppArgb)
        End Function

        ''' <summary>
        ''' Copies Stride×Height bytes from a locked bitmap, which includes any row padding; with
        ''' the 32bppArgb lock from GetBitmapData, the stride is Width×4.
        ''' </summary>
        Public Shared Function GetBitmapBytes(bmpData As BitmapData) As Byte()
            Dim imgData(bmpData.Stride * bmpData.Height - 1) As Byte
            Marshal.Copy(bmpData.Scan0, imgData, 0, imgData.Length)
            Return imgData
        End Function

        ''' <summary>
        ''' Convenience overloads: each unpacks its points or segment and forwards to the coordinate
        ''' overload below.
        ''' </summary>
        Public Shared Sub DrawArrow(raster As RasterM, g As IGraphics, pen As Pen, tailPoint As PointM, headPoint As PointM)
            DrawArrow(raster, g, pen, tailPoint.X, tailPoint.Y, headPoint.X, headPoint.Y)
        End Sub
        Public Shared Sub DrawArrow(raster As RasterM, g As IGraphics, pen As Pen, segment As SegmentM, Optional skipTailLine As Boolean = False)
            DrawArrow(raster, g, pen, segment.A.X, segment.A.Y, segment.B.X, segment.B.Y, skipTailLine)
        End Sub
        Public Shared Sub DrawArrow(raster As RasterM, g As IGraphics, pen As Pen, tailPointX As Double, tailPointY As Double, headPointX As Double, headPointY As Double)
            DrawArrow(raster, g, pen, tailPointX, tailPointY, headPointX, headPointY, False)
        End Sub

        ''' <summary>
        ''' Coordinates are in world units. The arrow is skipped when its bounding box does not
        ''' overlap the raster, and otherwise it is converted to pixels. Head size is one tenth of
        ''' the pixel vector, capped at 35. A 200 px horizontal arrow gets a 20 px head, and a 1000
        ''' px arrow gets 35 px.
        ''' </summary>
        Public Shared Sub DrawArrow(raster As RasterM, g As IGraphics, pen As Pen, tailPointX As Double, tailPointY As Double, headPointX As Double, headPointY As Double, Optional skipTailLine As Boolean = False)
            If Not raster.Overlaps(Math.Min(tailPointX, headPointX), Math.Max(tailPointX, headPointX), Math.Min(tailPointY, headPointY), Math.Max(tailPointY, headPointY)) Then Return
            Dim tailPoint As System.Drawing.Point = raster.CreatePixelPoint(tailPointX, tailPointY)
            Dim headPoint As System.Drawing.Point = raster.CreatePixelPoint(headPointX, headPointY)

            If Not skipTailLine Then g.DrawLine(pen, tailPoint, headPoint)
            ' Integer division per component means an arrow shorter than about 10 px on both axes
            ' gets a head size of 0.
            Dim dx As Integer = (headPoint.X - tailPoint.X) \ 10
            Dim dy As Integer = (headPoint.Y - tailPoint.Y) \ 10
            Dim desiredLength As Integer = CInt(Math.Min(Math.Sqrt(dx * dx + dy * dy), 35.0))
            ' Head and tail are passed in the head-first order that DrawArrowHead expects.
            DrawArrowHead(g, pen, headPoint.X, headPoint.Y, tailPoint.X, tailPoint.Y, desiredLength)
        End Sub

        ''' <summary>
        ''' Builds an arrowhead triangle. Its base lies 2×normalizeLengthToPx back along the shaft
        ''' from the head, and it reaches normalizeLengthToPx to each side. Despite their names,
        ''' xOffset ends up as length×dy/|d| and yOffset as length×dx/|d|. Example: head (100, 100),
        ''' tail (0, 100), length 10 gives the triangle (100, 100), (80, 90), (80, 110).
        ''' </summary>
        Public Shared Sub DrawArrowHead(g As IGraphics, pen As Pen, headX As Integer, headY As Integer, tailX As Integer, tailY As Integer, normalizeLengthToPx As Integer)
            'get the x and y of the head first
            Dim dx As Integer = headX - tailX
            Dim dy As Integer = headY - tailY
            Dim dx2 As Double = CDbl(dx) * dx
            Dim dy2 As Double = CDbl(dy) * dy
            Dim length As Double = Math.Sqrt(dx2 + dy2)
            Dim xOffset As Integer = 0
            Dim yOffset As Integer = 0
            ' In a horizontal shaft, the entire offset lies along X, kept in yOffset by this
            ' method's naming. Its sign is fixed just below.
            If dy = 0 Then
                yOffset = normalizeLengthToPx
                xOffset = 0
            Else
                ' also note: if dy = 0 then
                '       length is abs(dx)
                '       -dy/length is 0 
                '       dx/length is dx/abs(dx)
                '       = sign(dx)
                '       = 0 or -1 or 1

                ' so..
                'It all works out. The line is at right angle to the original line 
                'and the length is what ever you want it to be. 
                Dim newLengthSqrd = (normalizeLengthToPx * normalizeLengthToPx)
                ' This is 1 + dx²/dy², so newY comes out as length×|dy|/|d|. For a vertical shaft
                ' with dx = 0, newY equals the full length.
                Dim denom As Double = (dx2 / dy2) + 1
                Dim newY = Math.Sqrt(newLengthSqrd / denom)
                xOffset = CInt(newY)
                yOffset = CInt(newY * dx / dy)
            End If
            ' The square root loses the direction, so the signs are restored to follow dx and dy.
            ' Without this step, heads on arrows pointing left or up would face backwards.
            If (Math.Sign(yOffset) <> Math.Sign(dx)) Then yOffset *= -1
            If (Math.Sign(xOffset) <> Math.Sign(dy)) Then xOffset *= -1
            ' The base center sits two head-lengths behind the tip, measured against the shaft
            ' direction.
            Dim centerX = (headX - yOffset * 2)
            Dim centerY = (headY - xOffset * 2)
            g.DrawLine(pen, headX, headY, centerX - xOffset, centerY + yOffset)
            g.DrawLine(pen, headX, headY, centerX + xOffset, centerY - yOffset)
            ' fill in the triangle
            Dim points(2) As System.Drawing.Point
            points(0) = New System.Drawing.Point(headX, headY)
            points(1).X = centerX + xOffset
            points(1).Y = centerY - yOffset
            points(2).X = centerX - xOffset
            points(2).Y = centerY + yOffset
            ' Filling with the pen's brush makes the head solid, in the same color as the outline.
            g.FillPolygon(pen.Brush, points)
        End Sub

        ''' <summary>
        ''' A six-parameter form that takes an offset vector directly. It draws only the two wing
        ''' lines, ending at head − 2·(dx, dy) ± (dy, −dx), and does no fill.
        ''' </summary>
        Private Shared Sub DrawArrowHead(g As IGraphics, pen As Pen, headX As Integer, headY As Integer, dx As Integer, dy As Integer)
            Dim centerX = (headX - dx * 2)
            Dim centerY = (headY - dy * 2)
            g.DrawLine(pen, headX, headY, centerX - dy, centerY + dx)
            g.DrawLine(pen, headX, headY, centerX + dy, centerY - dx)
        End Sub

        ''' <summary>
        ''' Extends the segment at its A end by overallLength, then draws only the head. The head is
        ''' sized from the extended length by DrawArrow's one-tenth rule, capped at 35 px.
        ''' </summary>
        Public Shared Sub DrawArrowHead(raster As RasterM, g As IGraphics, pen As Pen, finalSeg As SegmentM, overallLength As Double)

            finalSeg.ExtendA(overallLength)
            DrawArrow(raster, g, pen, finalSeg, True)
        End Sub

        ''' <summary>
        ''' Works in pixels with no raster culling. The head covers the last third of the shaft, and
        ''' its half-width is one ninth of the shaft. For tail (0, 0) and head (90, 0), the triangle
        ''' is (90, 0), (60, −10), (60, 10).
        ''' </summary>
        Public Shared Sub DrawArrowPixel(g As IGraphics, pen As Pen, tail As System.Drawing.Point, head As System.Drawing.Point)
            g.DrawLine(pen, tail, head)
            Dim dx As Single = CSng((head.X - tail.X) / 3)
            Dim dy As Single = CSng((head.Y - tail.Y) / 3)
            Dim xx As Single = head.X - dx
            Dim yy As Single = head.Y - dy
            ' Reused as the perpendicular half-width, which is one third of the back-off distance.
            dx = dx / 3
            dy = dy / 3
            Dim pts(2) As System.Drawing.Point
            pts(0) = head
            pts(1).X = CInt(xx + dy)
            pts(1).Y = CInt(yy - dx)
            pts(2).X = CInt(xx - dy)
            pts(2).Y = CInt(yy + dx)
            g.FillPolygon(pen.Brush, pts)
        End Sub

        ''' <summary>
        ''' Traces corner arcs of diameter 2×radius clockwise from the top-left, and CloseFigure
        ''' adds the straight edges between them. For radius 5 at (0, 0) with size 100×40, the arc
        ''' boxes sit at (0, 0), (90, 0), (90, 30) and (0, 30), so the shape fills exactly 100×40.
        ''' </summary>
        Public Shared Sub DrawRoundedRectangle(g As IGraphics, radius As Integer, pos As System.Drawing.Point, width As Integer, height As Integer)
            Using path As Drawing2D.GraphicsPath = New Drawing2D.GraphicsPath()
                Dim rad2 As Integer = radius * 2

                Dim x1 As Integer = pos.X
                Dim x2 As Integer = pos.X + rad2
                Dim x3 As Integer = pos.X + width - rad2

                Dim y1 As Integer = pos.Y
                Dim y2 As Integer = pos.Y - rad2
                Dim y3 As Integer = pos.Y + height - rad2

                ' The start angles 180, 270, 0 and 90 give the top-left, top-right, bottom-right
                ' and bottom-left quarters, in the order the path runs.
                path.AddArc(x1, y1, rad2, rad2, 180, 90)
                path.AddArc(x3, y1, rad2, rad2, 270, 90)
                path.AddArc(x3, y3, rad2, rad2, 0, 90)
                path.AddArc(x1, y3, rad2, rad2, 90, 90)
                path.CloseFigure()
                g.FillPath(Brushes.White, path)
                g.DrawPath(Pens.Black, path)
            End Using
        End Sub

        ''' <summary>
        ''' Chooses a label side from the segment slope. A steep segment (|slope| &gt; 3) is
        ''' labelled below its lower end. A shallow one (|slope| &lt; 1/3) is labelled to the right
        ''' of its right end. Anything between goes below-right. renderToPt receives the anchor in
        ''' pixels.
        ''' </summary>
        Public Shared Function BestSegmentLabelStringPosition(labelSeg As SegmentM, raster As RasterM, ByRef renderToPt As System.Drawing.Point) As StringPosition
            Dim stringPos As StringPosition
            'Handle non-horizontal label line
            Dim slp As Double = labelSeg.Slope()
            ' A NaN slope is forced large, so it takes the steep branch.
            If Double.IsNaN(slp) Then slp = 99999.0
            Dim absSlp As Double = Math.Abs(slp)
            If absSlp > 3.0 Then
                renderToPt = raster.PixelPoint(labelSeg.LowerPoint())
                stringPos = StringPosition.Below
            ElseIf absSlp < 1.0F / 3 Then
                renderToPt = raster.PixelPoint(labelSeg.RighterPoint())
                stringPos = StringPosition.Right
            Else
                Dim dx As Double = labelSeg.DeltaX()
                ' For diagonal segments, the anchor is the lower end when the segment is more
                ' vertical than horizontal, and the right end otherwise; a slope of 2 therefore
                ' anchors at the lower point.
                If Math.Abs(labelSeg.DeltaY()) > Math.Abs(dx) Then
                    renderToPt = raster.PixelPoint(labelSeg.LowerPoint())
                Else
                    renderToPt = raster.PixelPoint(labelSeg.RighterPoint())
                End If
                stringPos = StringPosition.BelowRight
            End If
            Return stringPos
        End Function

        ''' <summary>
        ''' Returns the top-left corner of a width×height box placed on the named side of (x, y).
        ''' The box is spacing pixels away on each offset axis and centered on any middle axis. For
        ''' example, BelowRight at (100, 50) with a 40×12 box and spacing 3 gives (103, 53), and
        ''' AboveLeft gives (57, 35).
        ''' </summary>
        Public Shared Function DrawStringPosition(sa As StringPosition, x As Integer, y As Integer, width As Integer, height As Integer, spacing As Integer) As System.Drawing.Point
            Dim tl As System.Drawing.Point
            Select Case sa
                Case StringPosition.AboveLeft, StringPosition.Left, StringPosition.BelowLeft
                    tl.X = x - width - spacing
                Case StringPosition.Above, StringPosition.Centered, StringPosition.Below
                    tl.X = CInt(x - width * 0.5)
                Case Else 'StringPosition.AboveRight, StringPosition.Right, StringPosition.BelowRight
                    tl.X = x + spacing
            End Select
            Select Case sa
                Case StringPosition.AboveLeft, StringPosition.Above, StringPosition.AboveRight
                    tl.Y = y - height - spacing
                Case StringPosition.Left, StringPosition.Centered, StringPosition.Right
                    tl.Y = CInt((y - height * 0.5))
                Case Else 'StringPosition.BelowLeft, StringPosition.Below, StringPosition.BelowRight)
                    tl.Y = y + spacing
            End Select
            Return tl
        End Function

        ''' <summary>
        ''' The gap is a quarter of the text height. With no mask, the label is drawn whenever it
        ''' fits the raster. With a mask, it is drawn only if no cell under it is already taken, and
        ''' then its cells are marked. Earlier calls therefore win space over later ones.
        ''' </summary>
        Public Shared Sub DrawStringCheckOverlap(raster As RasterM, mask() As Byte, g As IGraphics, font As Font, brush As Brush, sa As StringPosition, x As Integer, y As Integer, label As String)

            Dim sz As SizeF = g.MeasureString(label, font)
            Dim w As Integer = CInt(sz.Width)
            Dim h As Integer = CInt(sz.Height)
            Dim sp As Integer = h \ 4 'spacing
            Dim topL As System.Drawing.Point = DrawStringPosition(sa, x, y, w, h, sp)
            Dim testRect As Rectangle = Rectangle.Empty
            ' RectangleInRange fills testRect, and the mask helpers need that rectangle to lie
            ' inside the raster.
            If raster.RectangleInRange(topL.X, topL.Y, w, h, testRect) Then
                If mask Is Nothing OrElse MaskRangeIsClear(raster, mask, testRect) Then
                    g.FillRectangle(OverlayTextBrush, testRect)
                    g.DrawString(label, font, brush, topL)
                    If mask IsNot Nothing Then MaskRange(raster, mask, testRect)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Like the overload above, but the clear test and the reservation use a box enlarged by
        ''' margin on every side, while the backdrop covers only the text. With margin 2, a 40×12
        ''' label reserves 44×16, keeping neighbours apart.
        ''' </summary>
        Public Shared Sub DrawStringCheckOverlap(raster As RasterM, mask() As Byte, g As IGraphics, font As Font, brush As Brush, sa As StringPosition, x As Integer, y As Integer, label As String, margin As Integer)

            Dim sz As SizeF = g.MeasureString(label, font)
            Dim w As Integer = CInt(sz.Width)
            Dim h As Integer = CInt(sz.Height)
            Dim sp As Integer = h \ 4 'spacing
            Dim topL As System.Drawing.Point = DrawStringPosition(sa, x, y, w, h, sp)
            Dim testRect As Rectangle = Rectangle.Empty
            Dim testBigRect As Rectangle = Rectangle.Empty
            If raster.RectangleInRange(topL.X, topL.Y, w, h, testRect) AndAlso raster.RectangleInRange(topL.X - margin, topL.Y - margin, w + (2 * margin), h + (2 * margin), testBigRect) Then
                If mask Is Nothing OrElse MaskRangeIsClear(raster, mask, testBigRect) Then
                    g.FillRectangle(OverlayTextBrush, testRect)
                    g.DrawString(label, font, brush, topL)
                    If mask IsNot Nothing Then MaskRange(raster, mask, testBigRect)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Lays out a table of labels as a grid anchored at (x, y). Empty strings are skipped, but
        ''' their row and column still take space. Unlike the overloads above, this one reads mask
        ''' directly, so mask must not be Nothing. Drawing happens only when every cell under the
        ''' visible part of the grid is clear.
        ''' </summary>
        Public Shared Sub DrawStringCheckOverlap(raster As RasterM, mask() As Byte, g As IGraphics, font As Font, brush As Brush, sa As StringPosition, x As Integer, y As Integer, labels(,) As String)

            'Iterate through all values of labels and measure the maximum string dimensions per row and per column.  Buffer each result by 10% of the maximum string height.
            Dim maxRow As Integer = labels.GetUpperBound(0)
            ' labels(row, col) is indexed row first, so dimension 0 counts rows and dimension 1
            ' counts columns.
            Dim maxCol As Integer = labels.GetUpperBound(1)
            ' Has the same shape as labels. Cells skipped as empty keep a zero size, so they never
            ' widen a column.
            Dim szs(,) As SizeF = New SizeF((maxRow + 1) - 1, (maxCol + 1) - 1) {}
            Dim maxStrHt As Single = 0.0F
            For row As Integer = 0 To maxRow
                For col As Integer = 0 To maxCol
                    If labels(row, col) = "" Then Continue For
                    szs(row, col) = g.MeasureString(labels(row, col), font)
                    maxStrHt = Math.Max(maxStrHt, szs(row, col).Height)
                Next
            Next
            ' Both gaps are 10% of the tallest label; a 14.6 px height gives CInt(1.46), which is
            ' 1 px.
            Dim bufferH As Integer = CInt(maxStrHt * 0.1) 'buffer in middle between rows and columns
            Dim bufferV As Integer = CInt(maxStrHt * 0.1) 'buffer between rows
            Dim colW(maxCol) As Single
            Dim totalW As Single = 0.0F
            Dim i As Integer
            ' Each column is as wide as its widest label, and every column adds one bufferH,
            ' including the last. Widths of 30 and 20 with a 1 px buffer give totalW = 52.
            For i = 0 To maxCol
                colW(i) = szs(0, i).Width
                For j As Integer = 1 To maxRow
                    colW(i) = Math.Max(colW(i), szs(j, i).Width)
                Next
                totalW += colW(i) + bufferH
            Next
            ' Every row uses the tallest height, with gaps only between rows. Two rows of 10 px
            ' with a 1 px gap give 21.
            Dim totalH As Single = (maxRow + 1) * maxStrHt + bufferV * maxRow

            'Find the top left corner of the grid.
            Dim topL, topT As Integer
            Select Case sa
                Case StringPosition.AboveLeft, StringPosition.Left, StringPosition.BelowLeft
                    topL = CInt(x - totalW)
                Case StringPosition.Above, StringPosition.Centered, StringPosition.Below
                    topL = CInt(x - totalW * 0.5)
                Case Else 'StringPosition.AboveRight, StringPosition.Right, StringPosition.BelowRight:
                    topL = x + bufferH
            End Select
            Select Case sa
                Case StringPosition.AboveLeft, StringPosition.Above, StringPosition.AboveRight
                    ' The Above cases subtract bufferV once more, so the grid clears the anchor
                    ' point.
                    topT = CInt(y - totalH - bufferV)
                Case StringPosition.Left, StringPosition.Centered, StringPosition.Right
                    topT = CInt(y - totalH * 0.5)
                Case Else 'StringPosition.BelowLeft, StringPosition.Below, StringPosition.BelowRight:
                    topT = y + bufferV
            End Select

            Dim rightL As Integer = CInt(topL + totalW)
            Dim bottomT As Integer = CInt(topT + totalH)

            'If within the range of labels draw the labels but cache this first.  If any part is out of range then don't draw.
            If topL > raster.Cols - 1 OrElse rightL < 0 OrElse topT > raster.Rows - 1 Then Return
            If bottomT < 0 Then Return
            ' Clamps the grid box to raster cells, so the mask test and the mask marking stay
            ' inside the array.
            Dim minR As Integer = Math.Max(topT, 0)
            Dim maxR As Integer = Math.Min(bottomT, raster.Rows - 1)
            Dim minC As Integer = Math.Max(topL, 0)
            Dim maxC As Integer = Math.Min(rightL, raster.Cols - 1)

            For r = minR To maxR
                For c = minC To maxC
                    ' A single marked cell anywhere in the clipped box cancels the whole grid.
                    If mask(raster.CellIndex(r, c)) > 0 Then Return
                Next
            Next

            Dim currY As Integer = topT
            Dim currX As Integer
            Dim minS, minE, maxS, maxE As Integer
            ' minS and maxE clip each row vertically, and minE and maxS clip each cell
            ' horizontally. Only the backdrop is clipped; the text is drawn at its unclipped
            ' position.
            For row = 0 To maxRow
                currX = topL
                minS = Math.Max(currY, 0)
                maxE = CInt(Math.Min(currY + maxStrHt, raster.Rows - 1))
                If minS < raster.Rows AndAlso maxE > 0 Then
                    For col = 0 To maxCol
                        If labels(row, col) <> "" Then
                            minE = Math.Max(currX, 0)
                            maxS = CInt(Math.Min(currX + colW(col), raster.Cols - 1))
                            If minE < raster.Cols AndAlso maxS > 0 Then
                                g.FillRectangle(OverlayTextBrush, minE, minS, maxS - minE, maxE - minS)
                                g.DrawString(labels(row, col), font, brush, currX, currY)
                            End If
                        End If
                        ' Advances even past empty cells, so the columns stay aligned from row to
                        ' row.
                        currX += CInt(colW(col) + bufferH)
                    Next
                End If
                currY += CInt(maxStrHt + bufferV)
            Next

            ' Marks the whole clipped box, gaps included, after drawing.
            For r = minR To maxR
                For c = minC To maxC
                    mask(raster.CellIndex(r, c)) = 1
                Next
            Next

        End Sub

        ''' <summary>
        ''' Indexes the mask row-major as Y×Cols + X, which needs the rectangle to lie inside the
        ''' raster. For Cols = 100, the rectangle (10, 5, 3, 2) checks indexes 510–512 and 610–612.
        ''' It returns False at the first marked cell it finds.
        ''' </summary>
        Private Shared Function MaskRangeIsClear(raster As RasterM, mask As Byte(), rectangle As Rectangle) As Boolean
            Dim maxI As Integer = rectangle.Y + rectangle.Height - 1
            Dim maxJ As Integer = rectangle.X + rectangle.Width - 1
            Dim ij As Integer = rectangle.Y * raster.Cols + rectangle.X
            For i As Integer = rectangle.Y To maxI
                Dim ic As Integer = ij
                For j As Integer = rectangle.X To maxJ
                    If mask(ic) > 0 Then Return False
                    ic += 1
                Next
                ij += raster.Cols
            Next
            Return True
        End Function

        ''' <summary>
        ''' Sets the first row of the rectangle, then copies that row into each row below; ij stays
        ''' on the first row, so it is the source for every copy. A height of 1 skips the copy loop.
        ''' </summary>
        Private Shared Sub MaskRange(raster As RasterM, mask As Byte(), rectangle As Rectangle)
            Dim maxI As Integer = rectangle.Y + rectangle.Height - 1
            Dim maxJ As Integer = rectangle.X + rectangle.Width - 1
            Dim ij As Integer = rectangle.Y * raster.Cols + rectangle.X
            Dim ic As Integer = ij
            For j As Integer = rectangle.X To maxJ
                mask(ic) = 1
                ic += 1
            Next
            ' CellIndex gives the start of the second row, and each later row is raster.Cols
            ' further along.
            ic = raster.CellIndex(rectangle.Y + 1, rectangle.X)
            For i As Integer = (rectangle.Y + 1) To maxI
                Array.Copy(mask, ij, mask, ic, rectangle.Width)
                ic += raster.Cols
            Next
        End Sub

        ''' <summary>
        ''' Writes the color as A, R, G and B attributes, the dash as the DashStyle number (Dash is
        ''' 1), and the width. Reading it back goes through PenLoadXMLInternal.
        ''' </summary>
        Public Shared Function PenSaveXML(pen As Pen, doc As XmlDocument, Optional elementName As String = PenTag) As XmlElement
            Dim el As XmlElement = doc.CreateElement(elementName)
            SetColorAttributes(el, pen.Color)
            el.SetAttribute(DashTag, CInt(pen.DashStyle))
            el.SetAttribute(WidthTag, pen.Width)
            Return el
        End Function

        ''' <summary>
        ''' Returns Nothing when the pen matches the comparison pen, so callers add an element only
        ''' when it is not Nothing. On load, PenLoadXML then falls back to its defaultPen.
        ''' </summary>
        Public Shared Function PenSaveXMLIfDifferent(penSave As Pen, penCompare As Pen, doc As XmlDocument, Optional elementName As String = PenTag) As XmlElement
            If PenMatches(penSave, penCompare) Then Return Nothing
            Return PenSaveXML(penSave, doc, elementName)
        End Function

        ''' <summary>
        ''' elementName is used as an XPath relative to parentNode, so it selects the first child
        ''' element with that name. If there is none, defaultPen comes back, and that may be
        ''' Nothing.
        ''' </summary>
        Public Shared Function PenLoadXML(parentNode As XmlNode, Optional defaultPen As Pen = Nothing, Optional elementName As String = PenTag) As Pen
            Dim penNode As XmlNode = parentNode.SelectSingleNode(elementName)
            If penNode Is Nothing Then Return defaultPen
            Return PenLoadXMLInternal(penNode)
        End Function

        ''' <summary>
        ''' Always reads children named Pen; there is no elementName option here. Each pen is keyed
        ''' by its own element.
        ''' </summary>
        Public Shared Function PenLoadXMLMany(parentNode As XmlNode) As Dictionary(Of XmlElement, Pen)
            Dim retVal As New Dictionary(Of XmlElement, Pen)
            For Each node As XmlNode In parentNode.SelectNodes(PenTag)
                retVal.Add(CType(node, XmlElement), PenLoadXMLInternal(node))
            Next
            Return retVal
        End Function
        Public Shared Function PenLoadXMLMany(parentEl As XElement) As Dictionary(Of XElement, Pen)
            ' Matches the child name against "Pen" with no XML namespace, then parses each match
            ' with the XElement overload.
            Return parentEl.Elements.Where(Function(el As XElement) el.Name = PenTag).ToDictionary(Function(el As XElement) el, Function(el As XElement) PenLoadXMLInternal(el))
        End Function

        ''' <summary>
        ''' Width falls back to 1.0 and dash to −1, and a dash of −1 leaves the new pen's default
        ''' style. The node must be an XmlElement for the color cast.
        ''' </summary>
        Private Shared Function PenLoadXMLInternal(penNode As XmlNode) As Pen
            Dim width As Single = XML.SingleAttribute(penNode, WidthTag, 1.0F)
            Dim dash As Integer = XML.IntegerAttribute(penNode, DashTag, -1)
            Dim pen As New Pen(GetColorFromXML(CType(penNode, XmlElement)), width)
            If Not dash = -1 Then pen.DashStyle = CType(dash, System.Drawing.Drawing2D.DashStyle)
            Return pen
        End Function
        ''' <summary>
        ''' Width, colour and dash style are read here; a missing dash leaves the pen's own dash
        ''' style.
        ''' </summary>
        Private Shared Function PenLoadXMLInternal(penEl As XElement) As Pen
            ' When TryParse fails it sets width to 0, so the check below turns both unparsable and
            ' non-positive widths into 1.
            Dim widthAt As XAttribute = penEl.Attribute(WidthTag)
            Dim width As Single = 1
            If widthAt IsNot Nothing Then Single.TryParse(widthAt.Value, width)
            If width <= 0 Then width = 1
            Dim pen As New Pen(GetColorFromXML(penEl), width)
            Dim dashAt As XAttribute = penEl.Attribute(DashTag)
            Dim dash As Integer = -1
            If dashAt IsNot Nothing AndAlso Integer.TryParse(dashAt.Value, dash) AndAlso dash <> -1 Then pen.DashStyle = CType(dash, System.Drawing.Drawing2D.DashStyle)
            Return pen
        End Function

        ''' <summary>
        ''' Type records the runtime class name, which is "SolidBrush" or "HatchBrush" for the types
        ''' GetTypeFromXML reads. The color comes from GetSolidBrushEquivalent, so a hatch brush
        ''' stores its foreground color, and other brush types throw. Hatch-only attributes are
        ''' added last.
        ''' </summary>
        Public Shared Function BrushSaveXML(brush As Brush, doc As XmlDocument, Optional elementName As String = BrushTag) As XmlElement
            Dim el As XmlElement = doc.CreateElement(elementName)
            el.SetAttribute(TypeTag, brush.GetType().Name)
            SetColorAttributes(el, GetSolidBrushEquivalent(brush).Color)
            SetOtherBrushAttributes(el, brush)
            Return el
        End Function

        ''' <summary>
        ''' Returns Nothing when the brushes match, so nothing is written, and the default passed to
        ''' BrushLoadXML is used on load.
        ''' </summary>
        Public Shared Function BrushSaveXMLIfDifferent(brushSave As Brush, brushCompare As Brush, doc As XmlDocument, Optional elementName As String = BrushTag) As XmlElement
            If BrushMatches(brushSave, brushCompare) Then Return Nothing
            Return BrushSaveXML(brushSave, doc, elementName)
        End Function

        ''' <summary>
        ''' Has the same lookup and fallback rules as PenLoadXML, using the brush element name.
        ''' </summary>
        Public Shared Function BrushLoadXML(parentNode As XmlNode, Optional defaultBrush As Brush = Nothing, Optional elementName As String = BrushTag) As Brush
            Dim penNode As XmlNode = parentNode.SelectSingleNode(elementName)
            If penNode Is Nothing Then Return defaultBrush
            Return BrushLoadXMLInternal(penNode)
        End Function

        ''' <summary>
        ''' Always reads children named Brush. Each brush is keyed by its own element, and an
        ''' unknown Type throws during the loop.
        ''' </summary>
        Public Shared Function BrushLoadXMLMany(parentNode As XmlNode) As Dictionary(Of XmlElement, Brush)
            Dim retVal As New Dictionary(Of XmlElement, Brush)
            For Each node As XmlNode In parentNode.SelectNodes(BrushTag)
                retVal.Add(CType(node, XmlElement), BrushLoadXMLInternal(node))
            Next
            Return retVal
        End Function

        ''' <summary>
        ''' Chooses the brush class from the Type attribute. A hatch brush takes its style,
        ''' foreground and BG* background colors from the same element.
        ''' </summary>
        Private Shared Function BrushLoadXMLInternal(brushNode As XmlNode) As Brush
            Dim brushType As Type = GetTypeFromXML(CType(brushNode, XmlElement))
            If brushType Is GetType(SolidBrush) Then
                Return New SolidBrush(GetColorFromXML(CType(brushNode, XmlElement)))
            ElseIf brushType Is GetType(Drawing2D.HatchBrush) Then
                Return New Drawing2D.HatchBrush(GetHatchStyleFromXML(CType(brushNode, XmlElement)), GetColorFromXML(CType(brushNode, XmlElement)), GetBackgroundColorFromXML(CType(brushNode, XmlElement)))
            Else
                Throw New NotImplementedException
            End If
        End Function

        ''' <summary>
        ''' Writes "SolidBrush" for any brush that is not a HatchBrush.
        ''' </summary>
        Public Shared Sub SetBrushTypeAttribute(el As XmlElement, brush As Brush)
            If brush.GetType() Is GetType(Drawing2D.HatchBrush) Then
                el.SetAttribute(TypeTag, "HatchBrush")
                Return
            End If
            el.SetAttribute(TypeTag, "SolidBrush")
        End Sub

        ''' <summary>
        ''' Each channel is stored as a decimal byte, and GetColorFromXML reads it back.
        ''' </summary>
        Public Shared Sub SetColorAttributes(el As XmlElement, Color As Color)
            'Assumes the node is an element
            el.SetAttribute("B", Color.B)
            el.SetAttribute("G", Color.G)
            el.SetAttribute("R", Color.R)
            el.SetAttribute("A", Color.A)
        End Sub

        ''' <summary>
        ''' Uses the BG prefix so that a hatch brush's background can share an element with its
        ''' foreground attributes.
        ''' </summary>
        Public Shared Sub SetBackgroundColorAttribute(el As XmlElement, Color As Color)
            'Assumes the node is an element
            el.SetAttribute("BGB", Color.B)
            el.SetAttribute("BGG", Color.G)
            el.SetAttribute("BGR", Color.R)
            el.SetAttribute("BGA", Color.A)
        End Sub

        ''' <summary>
        ''' Stores the enum name, which GetHatchStyleFromXML matches with ToString on the list
        ''' entries.
        ''' </summary>
        Public Shared Sub SetHatchStyle(el As XmlElement, hatchStyle As System.Drawing.Drawing2D.HatchStyle)

            'Assumes the node is an element.
            el.SetAttribute("HatchStyle", hatchStyle.ToString())

        End Sub

        ''' <summary>
        ''' Only a HatchBrush has a background and a style to add; every other brush returns
        ''' unchanged.
        ''' </summary>
        Public Shared Sub SetOtherBrushAttributes(el As XmlElement, brush As Brush)
            If brush.GetType() IsNot GetType(Drawing2D.HatchBrush) Then Return
            Dim hatchBrush As Drawing2D.HatchBrush = CType(brush, Drawing2D.HatchBrush)
            SetBackgroundColorAttribute(el, hatchBrush.BackgroundColor)
            SetHatchStyle(el, hatchBrush.HatchStyle)
        End Sub

        ''' <summary>
        ''' A missing Type attribute reads as an empty string, which is taken as SolidBrush. Any
        ''' other unknown name throws.
        ''' </summary>
        Public Shared Function GetTypeFromXML(el As XmlElement) As Type
            Dim brushType As String = el.GetAttribute(TypeTag)
            If String.IsNullOrEmpty(brushType) OrElse brushType = "SolidBrush" Then Return GetType(SolidBrush)
            If brushType = "HatchBrush" Then Return GetType(Drawing2D.HatchBrush)
            Throw New NotImplementedException
        End Function

        ''' <summary>
        ''' A component that is missing, not a number, or outside 0–255 becomes 0 through TryParse.
        ''' A missing A therefore gives a fully transparent color, and R = "300" gives red 0.
        ''' </summary>
        Public Shared Function GetColorFromXML(el As XmlElement) As Color
            'Assumes the node is an element
            Dim sa As String = el.GetAttribute("A")
            Dim sr As String = el.GetAttribute("R")
            Dim sg As String = el.GetAttribute("G")
            Dim sb As String = el.GetAttribute("B")
            Dim ba As Byte
            Byte.TryParse(sa, ba)
            Dim br As Byte
            Byte.TryParse(sr, br)
            Dim bg As Byte
            Byte.TryParse(sg, bg)
            Dim bb As Byte
            Byte.TryParse(sb, bb)
            Return Color.FromArgb(ba, br, bg, bb)
        End Function
        ''' <summary>
        ''' A missing attribute becomes an empty string, which TryParse turns into 0, the same as in
        ''' the XmlElement overload.
        ''' </summary>
        Public Shared Function GetColorFromXML(el As XElement) As Color
            'Assumes the node is an element
            Dim valA As XAttribute = el.Attribute("A")
            Dim valR As XAttribute = el.Attribute("R")
            Dim valG As XAttribute = el.Attribute("G")
            Dim valB As XAttribute = el.Attribute("B")
            Dim sa As String = ""
            Dim sr As String = ""
            Dim sg As String = ""
            Dim sb As String = ""
            If valA IsNot Nothing Then sa = valA.Value
            If valR IsNot Nothing Then sr = valR.Value
            If valG IsNot Nothing Then sg = valG.Value
            If valB IsNot Nothing Then sb = valB.Value

            Dim ba As Byte
            Byte.TryParse(sa, ba)
            Dim br As Byte
            Byte.TryParse(sr, br)
            Dim bg As Byte
            Byte.TryParse(sg, bg)
            Dim bb As Byte
            Byte.TryParse(sb, bb)
            Return Color.FromArgb(ba, br, bg, bb)
        End Function

        ''' <summary>
        ''' Follows the same fallback rules as GetColorFromXML, applied to the BG attributes.
        ''' </summary>
        Public Shared Function GetBackgroundColorFromXML(el As XmlElement) As Color
            'Assumes the node is an element
            Dim sa As String = el.GetAttribute("BGA")
            Dim sr As String = el.GetAttribute("BGR")
            Dim sg As String = el.GetAttribute("BGG")
            Dim sb As String = el.GetAttribute("BGB")
            Dim ba As Byte
            Byte.TryParse(sa, ba)
            Dim br As Byte
            Byte.TryParse(sr, br)
            Dim bg As Byte
            Byte.TryParse(sg, bg)
            Dim bb As Byte
            Byte.TryParse(sb, bb)
            Return Color.FromArgb(ba, br, bg, bb)
        End Function

        ''' <summary>
        ''' Skips the Nothing at index 0 and returns the first style whose name matches. A missing
        ''' or unknown name falls back to ForwardDiagonal.
        ''' </summary>
        Public Shared Function GetHatchStyleFromXML(el As XmlElement) As Drawing2D.HatchStyle

            'Assumes the node is an element
            Dim ss As String = el.GetAttribute("HatchStyle")
            For i As Integer = 1 To HatchStylesList.Count - 1
                If HatchStylesList(i).ToString() = ss Then Return HatchStylesList(i).Value
            Next

            Return Drawing2D.HatchStyle.ForwardDiagonal

        End Function

        ''' <summary>
        ''' Pen does not override Equals, so the first test catches the same instance. After that,
        ''' only color in ARGB, width and dash style are compared.
        ''' </summary>
        Public Shared Function PenMatches(pen1 As Pen, pen2 As Pen) As Boolean
            If pen1.Equals(pen2) Then Return True
            If Not ColorMatchesARGB(pen1.Color, pen2.Color) Then Return False
            If Not pen1.Width = pen2.Width Then Return False
            If Not pen1.DashStyle = pen2.DashStyle Then Return False
            Return True
        End Function

        ''' <summary>
        ''' The types must match exactly. Solid brushes compare their color in ARGB, and hatch
        ''' brushes compare both colors and the style. Two brushes of any other type go through
        ''' GetSolidBrushEquivalent, which throws NotImplementedException for them.
        ''' </summary>
        Public Shared Function BrushMatches(brush1 As Brush, brush2 As Brush) As Boolean
            If brush1.Equals(brush2) Then Return True
            If Not brush1.GetType() Is brush2.GetType() Then Return False
            If brush1.GetType() Is GetType(SolidBrush) Then
                If Not ColorMatchesARGB(DirectCast(brush1, SolidBrush).Color, DirectCast(brush2, SolidBrush).Color) Then Return False
            ElseIf brush1.GetType() Is GetType(Drawing2D.HatchBrush) Then
                Dim hatchBrushFirst As Drawing2D.HatchBrush = CType(brush1, Drawing2D.HatchBrush)
                Dim hatchBrushSecond As Drawing2D.HatchBrush = CType(brush2, Drawing2D.HatchBrush)
                If Not ColorMatchesARGB(hatchBrushFirst.ForegroundColor, hatchBrushSecond.ForegroundColor) Then Return False
                If Not ColorMatchesARGB(hatchBrushFirst.BackgroundColor, hatchBrushSecond.BackgroundColor) Then Return False
                If Not hatchBrushFirst.HatchStyle = hatchBrushSecond.HatchStyle Then Return False
            Else
                If Not ColorMatchesARGB(GetSolidBrushEquivalent(brush1).Color, GetSolidBrushEquivalent(brush2).Color) Then Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Compares only channel values. Unlike Color.Equals, it treats Color.Red and
        ''' Color.FromArgb(255, 255, 0, 0) as equal.
        ''' </summary>
        Public Shared Function ColorMatchesARGB(color1 As Color, color2 As Color) As Boolean
            If Not color1.A() = color2.A() Then Return False
            If Not color1.R() = color2.R() Then Return False
            If Not color1.G() = color2.G() Then Return False
            If Not color1.B() = color2.B() Then Return False
            Return True
        End Function

        ''' <summary>
        ''' Ignores alpha, so a translucent and an opaque version of the same RGB match.
        ''' </summary>
        Public Shared Function ColorMatchesRGB(color1 As Color, color2 As Color) As Boolean
            If Not color1.R() = color2.R() Then Return False
            If Not color1.G() = color2.G() Then Return False
            If Not color1.B() = color2.B() Then Return False
            Return True
        End Function
    End Class
End Namespace
