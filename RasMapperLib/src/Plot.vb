' Gives drawing code a pixel surface over a RasterM. Map coordinates become pixel positions by
' handing them to the raster, and one bitmap plus color, value and mask arrays are kept as
' reusable buffers sized by that raster. Callers fetch a buffer with a Buffer method and fill it.
' For colors they then call WriteColorsToGraphics, which copies the color array into the bitmap
' and paints it at the graphics origin. Each Buffer call returns the stored array itself after
' resetting it, so a later call wipes what an earlier caller wrote.
Imports System.Drawing.Imaging
Imports RasMapperLib.Utility

Public Class Plot
    ''' <summary>
    ''' Every pixel conversion and every buffer size below comes from this raster.
    ''' </summary>
    Private _raster As RasterM
    Private _bitmap As Bitmap
    ''' <summary>
    ''' Written only through the array BufferColors hands out; both WriteColorsToGraphics overloads
    ''' read it, so BufferColors must have run first.
    ''' </summary>
    Private _colors As Integer()
    Private _values As Single()
    Private _mask As Byte()

    Public Sub New(raster As RasterM)
        _raster = raster
    End Sub

    Public ReadOnly Property Raster As RasterM
        Get
            Return _raster
        End Get
    End Property

#Region "Map to pixel"
    ''' <summary>The map extent the raster (the drawing) covers.</summary>
    Public ReadOnly Property ExtentUsed As Extent
        Get
            Return _raster.ComputeExtent
        End Get
    End Property

    ''' <summary>The bitmap features are drawn into, sized to the raster.</summary>
    Public ReadOnly Property FeaturesBitmap As Bitmap
        Get
            Return BufferBitmap()
        End Get
    End Property

    Public ReadOnly Property SelectedPen As Pen
        Get
            Return SharedData.SelectedPen
        End Get
    End Property

    Public ReadOnly Property SelectedBrush As Brush
        Get
            Return SharedData.SelectedPolyFillBrush
        End Get
    End Property

    Public ReadOnly Property SelectedFont As Font
        Get
            Return SharedData.SelectedFont
        End Get
    End Property

    Public Function GetPixelPointX(x As Double) As Integer
        Return _raster.Col(x)
    End Function

    Public Function GetPixelPointY(y As Double) As Integer
        Return _raster.Row(y)
    End Function

    Public Function CreatePixelPoint(x As Double, y As Double) As System.Drawing.Point
        Return _raster.CreatePixelPoint(x, y)
    End Function

    Public Function CreatePixelPoint(pt As Point) As System.Drawing.Point
        Return _raster.CreatePixelPoint(pt)
    End Function

    Public Function CreatePixelPoint(pt As PointM) As System.Drawing.Point
        Return _raster.CreatePixelPoint(pt)
    End Function

    Public Function CreatePixelPoints(points As IPoints, Optional removeRepeats As Boolean = True) As System.Drawing.Point()
        Return _raster.CreatePixelPoints(points, removeRepeats)
    End Function

    Public Function CreatePixelPoints(count As Integer, xs() As Double, ys() As Double, Optional removeRepeats As Boolean = True) As System.Drawing.Point()
        Return _raster.CreatePixelPoints(count, xs, ys, removeRepeats)
    End Function
#End Region

    ''' <summary>
    ''' Reuses the stored bitmap and draws it unscaled at (0,0), so bitmap pixels and raster cells
    ''' line up one to one.
    ''' </summary>
    Public Sub WriteColorsToGraphics(g As Graphics)
        Dim bmp As Bitmap = BufferBitmap()
        RasMapperLib.Utility.Drawing.CopyARGBsToBitmap(_colors, bmp)
        g.DrawImageUnscaled(bmp, 0, 0)
    End Sub

    Public Sub WriteColorsToGraphics(g As Graphics, bmp As Bitmap)
        RasMapperLib.Utility.Drawing.CopyARGBsToBitmap(_colors, bmp)
        g.DrawImageUnscaled(bmp, 0, 0)
    End Sub

    Public Function BufferBitmap() As Bitmap
        _raster.EnsureBitmapSize(_bitmap)
        Return _bitmap
    End Function

    Public Function BufferColors() As Integer()
        ' Array.Clear reads _colors.Length, so this call must leave _colors non-null.
        _raster.EnsureBufferSize(_colors)
        Array.Clear(_colors, 0, _colors.Length) '' Clear Colors to 0
        Return _colors
    End Function

    Public Function BufferValues(noData As Single) As Single()
        _raster.EnsureBufferSize(_values)
        ' Every cell starts as the caller's noData, so cells nobody writes read as missing.
        Math.ArraySetAll(_values, noData)
        Return _values
    End Function
    ''' <summary>
    ''' ToArray makes an independent copy that survives later BufferValues resets; returns Nothing
    ''' while the value buffer has never been created.
    ''' </summary>
    Public Function CopyValueBuffer() As Single()
        If _values Is Nothing Then Return Nothing
        Return _values.ToArray
    End Function

    Public Function BufferMask() As Byte()
        _raster.EnsureBufferSize(_mask)
        Math.ArraySetAll(_mask, CByte(0))
        Return _mask
    End Function

End Class
