' Describes how a point marker is drawn: its shape, pixel size, outline color and fill color, all
' set only in the constructor. The constructor renders the shape once into a square bitmap sprite,
' and every Plot call stamps that sprite centered on a point. TryPlotMasked adds a byte grid that
' skips points falling on already-covered cells and then marks the new symbol's footprint, which
' thins out overlapping markers. The GetModified overloads return new instances rather than
' changing this one. XMLSave and XMLLoad round-trip the type, the size and each ARGB channel as
' integer attributes, and XMLSaveIfDifferent writes nothing when the symbol equals a base.
Imports System.Drawing.Drawing2D
Imports System.Xml
Imports RasMapperLib.Utility

Public Class PointSymbol
    Private Const PointSymbolTag As String = "PointSymbol"
    Private Const TypeTag As String = "Type"
    Private Const SizeTag As String = "Size"
    Private Const OutlineATag As String = "pA"
    Private Const OutlineRTag As String = "pR"
    Private Const OutlineGTag As String = "pG"
    Private Const OutlineBTag As String = "pB"
    Private Const FillATag As String = "bA"
    Private Const FillRTag As String = "bR"
    Private Const FillGTag As String = "bG"
    Private Const FillBTag As String = "bB"

    ''' <summary>
    ''' Shared presets whose sprites are rendered when the class is first initialized; instances are
    ''' never changed after construction, so sharing them is harmless.
    ''' </summary>
    Public Shared ReadOnly DefaultCircle As New PointSymbol(PointSymbolType.Circle, 7, Color.Black, Color.Black)
    Public Shared ReadOnly DefaultXSIS As New PointSymbol(PointSymbolType.Circle, 6, Color.Black, Color.Aqua)
    Public Shared ReadOnly DefaultLeveePoints As New PointSymbol(PointSymbolType.Square, 6, Color.Black, Color.Purple)

    ''' <summary>
    ''' The Names property hands out this same list instance, not a copy.
    ''' </summary>
    Private Shared _Names As List(Of String) = (New String() {"Square", "Circle", "Cross", "Diamond", "X", "Triangle"}).ToList
    Public Shared ReadOnly Property Names As List(Of String)
        Get
            Return _Names
        End Get
    End Property

    Private _SymbolType As PointSymbolType
    Public ReadOnly Property SymbolType As PointSymbolType
        Get
            Return _SymbolType
        End Get
    End Property

    Private _Size As Int32
    Public ReadOnly Property Size As Int32
        Get
            Return _Size
        End Get
    End Property

    Private _OutlineColor As Color
    Public ReadOnly Property OutlineColor As Color
        Get
            Return _OutlineColor
        End Get
    End Property

    Private _FillColor As Color
    Public ReadOnly Property FillColor As Color
        Get
            Return _FillColor
        End Get
    End Property

    ''' <summary>
    ''' ptSize becomes both the width and height of the sprite bitmap, so it must be positive for
    ''' the Bitmap to be created.
    ''' </summary>
    Public Sub New(pointSymbolType As PointSymbolType,
                   ptSize As Int32,
                   outlineColor As Color,
                   fillColor As Color)
        _SymbolType = pointSymbolType
        _Size = ptSize
        _OutlineColor = outlineColor
        _FillColor = fillColor
        EnsureSprite()
    End Sub

    ''' <summary>
    ''' Each overload builds a new instance, so a fresh sprite is rendered and the original symbol
    ''' and its sprite stay as they were.
    ''' </summary>
    Public Function GetModified(newOutlineColor As Color, newFillColor As Color) As PointSymbol
        Return New PointSymbol(SymbolType, Size, newOutlineColor, newFillColor)
    End Function

    Public Function GetModified(newColor As Color) As PointSymbol
        Return New PointSymbol(SymbolType, Size, newColor, newColor)
    End Function

    Public Function GetModified(newSize As Integer) As PointSymbol
        Return New PointSymbol(SymbolType, newSize, Me.OutlineColor, Me.FillColor)
    End Function

    Public Sub Plot(g As Graphics,
            rect As Rectangle)
        ' Integer center of the rectangle, e.g. Left 10 and Width 7 give 10 + 3 = 13.
        Dim x As Integer = rect.Left + (rect.Width \ 2)
        Dim y As Integer = rect.Top + (rect.Height \ 2)
        Plot(g, x, y)
    End Sub

    ''' <summary>
    ''' Created once by EnsureSprite during construction and reused by every Plot call.
    ''' </summary>
    Private _sprite As Bitmap = Nothing
    Public Sub Plot(g As Graphics,
                    x As Integer, y As Integer)
        ' Offsets the top-left corner by half the size so (x, y) is the center: Size 7 gives
        ' offset 3 and covers x-3..x+3; Size 6 also gives 3 and covers x-3..x+2.
        g.DrawImageUnscaled(_sprite,
                            x - (Me.Size \ 2), y - (Me.Size \ 2))
    End Sub

    ''' <summary>
    ''' The mask is indexed (row = y, column = x). A point is drawn only if it lies inside the grid
    ''' and its cell is still 0; afterwards its square footprint is set to 1, so later points inside
    ''' it are skipped.
    ''' </summary>
    Public Sub TryPlotMasked(g As Graphics,
                     x As Integer, y As Integer,
                     mask As Byte(,))
        If x < 0 OrElse x >= mask.GetLength(1) Then Exit Sub
        If y < 0 OrElse y >= mask.GetLength(0) Then Exit Sub
        If mask(y, x) > 0 Then Exit Sub
        Me.Plot(g, x, y)

        Dim pointDia As Integer = Me.Size
        ' For a positive size this equals integer division: Size 7 gives radius 3, so a 7x7 block
        ' is marked, and Size 6 also gives radius 3 and a 7x7 block.
        Dim pointRadius As Integer = CInt(System.Math.Floor(pointDia / 2))
        Dim y1 As Integer = y - pointRadius
        Dim y2 As Integer = y + pointRadius
        For yy As Integer = y1 To y2
            Dim x1 As Integer = x - pointRadius
            Dim x2 As Integer = x + pointRadius
            For xx As Integer = x1 To x2
                ' Footprint cells outside the grid are skipped, so points near an edge mark only
                ' the part that lies inside.
                If yy < 0 OrElse xx < 0 Then Continue For
                If yy >= mask.GetLength(0) OrElse xx >= mask.GetLength(1) Then Continue For
                mask(yy, xx) = 1
            Next
        Next
    End Sub

    ''' <summary>
    ''' Renders only while _sprite is Nothing; since the constructor calls it, the work happens once
    ''' per instance.
    ''' </summary>
    Private Sub EnsureSprite()
        If _sprite Is Nothing Then
            Dim nSizePx As Integer = Me.Size
            Dim halfSize As Integer = nSizePx \ 2
            _sprite = New Bitmap(nSizePx, nSizePx)
            Dim penOutline As New Pen(_OutlineColor)
            Dim brushFill As New SolidBrush(Me._FillColor)
            Using g As Graphics = Graphics.FromImage(_sprite)
                ' A transparent background lets only the shape's pixels cover whatever the sprite
                ' is drawn over.
                g.Clear(Color.Transparent)
                Select Case SymbolType
                    Case PointSymbolType.Square
                        ' Width and height of Size-1 keep the outline, which GDI+ draws one pixel
                        ' wider than the rectangle, inside the Size by Size bitmap.
                        g.FillRectangle(brushFill, 0, 0, nSizePx - 1, nSizePx - 1)
                        g.DrawRectangle(penOutline, 0, 0, nSizePx - 1, nSizePx - 1)
                    Case PointSymbolType.Circle
                        g.FillEllipse(brushFill, 0, 0, nSizePx - 1, nSizePx - 1)
                        g.DrawEllipse(penOutline, 0, 0, nSizePx - 1, nSizePx - 1)
                    Case PointSymbolType.Cross
                        ' Cross, X and Triangle are drawn with the outline pen only; the fill
                        ' color is not used for them.
                        g.DrawLine(penOutline, halfSize, 0, halfSize, nSizePx)
                        g.DrawLine(penOutline, 0, halfSize, nSizePx, halfSize)
                    Case PointSymbolType.Diamond
                        Using g2 As New GraphicsPath
                            ' GraphicsPath joins consecutive AddLine segments, so these two lines
                            ' plus CloseFigure form four edges; Size 7 (halfSize 3) gives vertices
                            ' (3,0), (6,3), (3,6), (0,3).
                            g2.AddLine(halfSize, 0, halfSize * 2, halfSize)
                            g2.AddLine(halfSize, halfSize * 2, 0, halfSize)
                            g2.CloseFigure()
                            g.FillPath(brushFill, g2)
                            g.DrawPath(penOutline, g2)
                        End Using
                    Case PointSymbolType.X
                        g.DrawLine(penOutline, 0, 0, nSizePx - 1, nSizePx - 1)
                        g.DrawLine(penOutline, 0, nSizePx - 1, nSizePx - 1, 0)
                    Case PointSymbolType.Triangle
                        ' The apex is at (halfSize, 0) and the base runs along the bottom row from
                        ' x = 1 to x = Size-1.
                        g.DrawLine(penOutline, halfSize, 0, nSizePx - 1, nSizePx - 1)
                        g.DrawLine(penOutline, nSizePx - 1, nSizePx - 1, 1, nSizePx - 1)
                        g.DrawLine(penOutline, 1, nSizePx - 1, halfSize, 0)
                End Select
            End Using
            ' The pen and brush are released only after the Using block has finished all drawing
            ' with them.
            penOutline.Dispose()
            brushFill.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' other must not be Nothing, because its members are read directly. The type and size are
    ''' compared as values, and the colors go through Drawing.ColorMatchesARGB.
    ''' </summary>
    Public Function Matches(other As PointSymbol) As Boolean
        If SymbolType <> other.SymbolType Then Return False
        If Size <> other.Size Then Return False
        If Not Drawing.ColorMatchesARGB(OutlineColor, other.OutlineColor) Then Return False
        If Not Drawing.ColorMatchesARGB(FillColor, other.FillColor) Then Return False
        Return True
    End Function

    Public Function XMLSave(doc As XmlDocument) As XmlElement
        Dim result As XmlElement = doc.CreateElement(PointSymbolTag)
        ' The type is stored as its integer value, the form XMLLoad validates with Enum.IsDefined;
        ' each color is stored as four separate channel attributes.
        result.SetAttribute(TypeTag, CInt(SymbolType).ToString)
        result.SetAttribute(SizeTag, Size.ToString)
        result.SetAttribute(OutlineATag, OutlineColor.A.ToString)
        result.SetAttribute(OutlineRTag, OutlineColor.R.ToString)
        result.SetAttribute(OutlineGTag, OutlineColor.G.ToString)
        result.SetAttribute(OutlineBTag, OutlineColor.B.ToString)
        result.SetAttribute(FillATag, FillColor.A.ToString)
        result.SetAttribute(FillRTag, FillColor.R.ToString)
        result.SetAttribute(FillGTag, FillColor.G.ToString)
        result.SetAttribute(FillBTag, FillColor.B.ToString)
        Return result
    End Function

    ''' <summary>
    ''' Returns Nothing when the symbol equals base, so the caller writes only overrides; passing
    ''' the same base to XMLLoad as its default restores the symbol when the element is absent.
    ''' </summary>
    Public Function XMLSaveIfDifferent(doc As XmlDocument, base As PointSymbol) As XmlElement
        If Matches(base) Then Return Nothing
        Return XMLSave(doc)
    End Function

    ''' <summary>
    ''' Reads the first PointSymbol child of parentNode and returns defaultPointSymbol, possibly
    ''' Nothing, when there is none.
    ''' </summary>
    Public Shared Function XMLLoad(parentNode As XmlNode, Optional defaultPointSymbol As PointSymbol = Nothing) As PointSymbol
        Dim myNode As XmlNode = parentNode.SelectSingleNode(PointSymbolTag)
        If myNode Is Nothing Then Return defaultPointSymbol
        Dim symType As PointSymbolType = PointSymbolType.Circle
        Dim iSymTypeLoaded As Integer = Utilities.XML.IntegerAttribute(myNode, TypeTag, Int32.MinValue)
        ' A missing or unknown type value falls back to Circle.
        If [Enum].IsDefined(GetType(PointSymbolType), iSymTypeLoaded) Then symType = CType(iSymTypeLoaded, PointSymbolType)
        ' The size and the channel values are used exactly as read, so each must be present and
        ' valid for the constructor and Color.FromArgb (0–255 per channel) to succeed.
        Dim symSize As Integer = Utilities.XML.IntegerAttribute(myNode, SizeTag, Int32.MinValue)
        Dim outA As Integer = Utilities.XML.IntegerAttribute(myNode, OutlineATag, Int32.MinValue)
        Dim outR As Integer = Utilities.XML.IntegerAttribute(myNode, OutlineRTag, Int32.MinValue)
        Dim outG As Integer = Utilities.XML.IntegerAttribute(myNode, OutlineGTag, Int32.MinValue)
        Dim outB As Integer = Utilities.XML.IntegerAttribute(myNode, OutlineBTag, Int32.MinValue)
        Dim fillA As Integer = Utilities.XML.IntegerAttribute(myNode, FillATag, Int32.MinValue)
        Dim fillR As Integer = Utilities.XML.IntegerAttribute(myNode, FillRTag, Int32.MinValue)
        Dim fillG As Integer = Utilities.XML.IntegerAttribute(myNode, FillGTag, Int32.MinValue)
        Dim fillB As Integer = Utilities.XML.IntegerAttribute(myNode, FillBTag, Int32.MinValue)
        Return New PointSymbol(symType, symSize, Color.FromArgb(outA, outR, outG, outB), Color.FromArgb(fillA, fillR, fillG, fillB))
    End Function
End Class
