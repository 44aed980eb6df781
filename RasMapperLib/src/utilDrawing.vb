' Shared drawing helpers. They list the opaque named system colors and define color ramps with
' evenly spaced stops. A ramp can be picked from a variable name. Other helpers give byte access
' to 32-bit ARGB bitmaps and draw arrows and text over a pale box. GetBitmapData locks the bitmap
' and SetBitmapBytes unlocks it, so those two calls must be paired, with GetBitmapBytes in
' between. GetColorScale selects ramps by their position, so the order of the list in
' SetColorScales matters.
Imports System.Drawing.Drawing2D
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports VB = System.Drawing

Public Class utilDrawing
    ''' <summary>
    ''' Both shared lists are built once, when the class is first used.
    ''' </summary>
    Public Shared NameColors As List(Of NameColor) = SetNameColors()

    Public Shared ColorScales As List(Of ColorScale) = SetColorScales()

    Public Structure ColorScale
        Public Name As String
        Public Colors() As Color
        Public Positions() As Single

        Public Sub New(ByVal argName As String, ByVal ParamArray argColors() As Color)
            Name = argName
            Colors = argColors
            ' Positions spread the colors evenly from 0 to 1; for example, three colors get 0, 0.5
            ' and 1.
            ReDim Positions(0 To Colors.Count - 1)

            For iPos As Integer = 0 To Colors.Count - 1
                Positions(iPos) = iPos / (Colors.Count - 1)
            Next

        End Sub

        ''' <summary>
        ''' Compares only the colors, in order; the names and positions are ignored.
        ''' </summary>
        Public Function EqualCS(ByVal cs As ColorScale) As Boolean
            If cs.Colors.Count = Colors.Count Then
                For i As Integer = 0 To Colors.Count - 1
                    If cs.Colors(i) <> Colors(i) Then
                        Return False
                    End If
                Next
                Return True
            Else
                Return False
            End If
        End Function

    End Structure

    Public Shared Function ChangeAlpha(ByVal alpha As Byte, ByVal color As Color) As Color
        Return Color.FromArgb(alpha, color.R, color.G, color.B)
    End Function

    ' Creates a list of names from System.Drawing.Color
    Public Structure NameColor
        Public Name As String
        Public Color As Color
    End Structure

    ''' <summary>
    ''' Uses reflection to read the public static properties declared on Color. Only colors with
    ''' nonzero alpha are kept, which leaves out Transparent.
    ''' </summary>
    Public Shared Function SetNameColors() As List(Of NameColor)
        Dim c As New List(Of NameColor)

        ' Get a System.Type representing class Color.
        Dim type As Type = GetType(Color)
        ' Query all Color (static) properties.
        Dim properties As PropertyInfo() = _
          type.GetProperties(BindingFlags.DeclaredOnly Or _
          BindingFlags.Static Or BindingFlags.Public)

        For i As Integer = 0 To properties.Count - 1
            Dim nc As NameColor
            nc.Name = properties(i).Name
            nc.Color = CType(properties(i).GetValue(Nothing, Nothing), Color)
            If nc.Color.A > 0 Then
                c.Add(nc)
            End If
        Next

        Return c
    End Function

    Public Shared Function SetColorScales() As List(Of ColorScale)
        Dim cs As New List(Of ColorScale)

        ' add custom colorramps
        cs.Add(New ColorScale("Water Depth", VB.Color.Cyan, VB.Color.DarkBlue))

        cs.Add(New ColorScale("Terrain", VB.Color.Cyan, VB.Color.Yellow, VB.Color.Green, VB.Color.Orange, VB.Color.DarkRed, VB.Color.Brown, VB.Color.Gray, VB.Color.White))

        cs.Add(New ColorScale("LightGray-Red", VB.Color.LightGray, VB.Color.Red))
        cs.Add(New ColorScale("Tan-Red", VB.Color.Tan, VB.Color.Red))
        cs.Add(New ColorScale("Yellow-Red", VB.Color.Yellow, VB.Color.Red))
        cs.Add(New ColorScale("LightGray-SteelBlue", VB.Color.LightGray, VB.Color.SteelBlue))

        ' additional colorramps
        cs.Add(New ColorScale("Blue-Red", VB.Color.Blue, VB.Color.Red))
        cs.Add(New ColorScale("Green-Red", VB.Color.Green, VB.Color.Red))
        cs.Add(New ColorScale("Gray-Black", VB.Color.Gray, VB.Color.Black))
        cs.Add(New ColorScale("Blue-Cyan-Green-Yellow-Red", VB.Color.Blue, VB.Color.Cyan, VB.Color.Green, VB.Color.Yellow, VB.Color.Red))
        cs.Add(New ColorScale("Cyan-Blue-Magenta-Red-Yellow-Green", VB.Color.Cyan, VB.Color.Blue, VB.Color.Magenta, VB.Color.Red, VB.Color.Yellow, VB.Color.Green))

        cs.Add(New ColorScale("LawnGreen-DarkSeaGreen-DarkGreen-Yellow-Orange-Red", VB.Color.LawnGreen, VB.Color.DarkSeaGreen, VB.Color.DarkGreen, VB.Color.Yellow, VB.Color.Orange, VB.Color.Red))

        cs.Add(New ColorScale("Gray-Yellow-Orange-Red", VB.Color.Gray, VB.Color.Yellow, VB.Color.Orange, VB.Color.Red))

        cs.Add(New ColorScale("Green-Brown-Light Gray", VB.Color.Green, VB.Color.Brown, VB.Color.LightGray))

        Return cs
    End Function

    ''' <summary>
    ''' Keywords are tested in a fixed order, so a name containing both terrain and depth gets index
    ''' 1, the Terrain ramp. Indexes 0 to 5 follow the order of the list in SetColorScales.
    ''' </summary>
    Public Shared Function GetColorScale(ByVal name As String)
        name = name.ToLower

        If name.Contains("terrain") Then
            Return ColorScales.Item(1)
        ElseIf name.Contains("water") OrElse name.Contains("depth") Then
            Return ColorScales.Item(0)
        ElseIf name.Contains("velocity") Then
            Return ColorScales.Item(2)
        ElseIf name.Contains("shear") Then
            Return ColorScales.Item(3)
        ElseIf name.Contains("power") Then
            Return ColorScales.Item(4)
        ElseIf name.Contains("ice") Then
            Return ColorScales.Item(5)
        End If

        ' In the list order of SetColorScales, index 7 is Green-Red.
        Return ColorScales.Item(7) ' Blue-Red
    End Function

    Public Shared Function GetBitmapData(ByVal bmp As Bitmap) As BitmapData
        Dim BoundsRect As New Rectangle(0, 0, bmp.Width, bmp.Height)
        ' The lock uses four bytes per pixel whatever the bitmap's own format, and it stays held
        ' until SetBitmapBytes unlocks it.
        Return bmp.LockBits(BoundsRect, ImageLockMode.ReadWrite, PixelFormat.Format32bppArgb)

    End Function

    Public Shared Function GetBitmapBytes(ByVal bmpData As BitmapData) As Byte()
        ' Stride times Height covers every row, including any padding at the end of each row.
        Dim Bytes((bmpData.Stride * bmpData.Height) - 1) As Byte
        Marshal.Copy(bmpData.Scan0, Bytes, 0, Bytes.Length)
        Return Bytes
    End Function

    Public Shared Sub SetBitmapBytes(ByVal bmp As Bitmap, ByVal bmpData As BitmapData, ByVal bytes() As Byte)
        ' The buffer must come from GetBitmapBytes on this same BitmapData so that its length
        ' matches the locked area.
        Marshal.Copy(bytes, 0, bmpData.Scan0, bytes.Length)
        bmp.UnlockBits(bmpData)
    End Sub

    Public Shared Sub DrawArrow(ByVal g As Graphics, ByVal plot As Plot, ByVal pen As Pen, ByVal tailPoint As Point, ByVal headPoint As Point)
        If plot.ExtentUsed.Contains(tailPoint) And plot.ExtentUsed.Contains(headPoint) Then
            Dim tail As Drawing.Point = plot.CreatePixelPoint(tailPoint)
            Dim head As Drawing.Point = plot.CreatePixelPoint(headPoint)
            g.DrawLine(pen, tail, head)

            ' The barbs start from a point two tenths of the shaft back from the head, offset
            ' sideways by one tenth. For a shaft from (0,0) to (100,0), the barbs end at (80,10)
            ' and (80,-10).
            Dim xHatMinor As Integer = (head.X - tail.X) * 0.1
            Dim yHatMinor As Integer = (head.Y - tail.Y) * 0.1
            Dim xHatMajor As Integer = head.X - xHatMinor * 2
            Dim yHatMajor As Integer = head.Y - yHatMinor * 2

            g.DrawLine(pen, head.X, head.Y, xHatMajor - yHatMinor, yHatMajor + xHatMinor)
            g.DrawLine(pen, head.X, head.Y, xHatMajor + yHatMinor, yHatMajor - xHatMinor)
        End If
    End Sub


    Public Shared Sub DrawStringTransluscentBackGround(ByVal g As Graphics, ByVal font As Font, ByVal brush As Brush, ByVal text As String, ByVal centerX As Integer, ByVal centerY As Integer)
        Dim textSize As New SizeF
        textSize = g.MeasureString(text, font)
        ' Centres the measured text box on centerX and centerY. The sizes are rounded to whole
        ' pixels for the Rectangle.
        Dim textRect As New Rectangle(centerX - textSize.Width / 2, centerY - textSize.Height / 2, textSize.Width, textSize.Height)

        ' White at alpha 212 lets the map show faintly behind the text. The brush is created on
        ' every call and disposed straight after filling.
        Dim transluscentBackGround As New SolidBrush(Color.FromArgb(212, 255, 255, 255))
        g.FillRectangle(transluscentBackGround, textRect)
        transluscentBackGround.Dispose()
        g.DrawString(text, font, brush, centerX - textSize.Width / 2, centerY - textSize.Height / 2)
    End Sub


End Class
