Imports System.Drawing.Imaging
Imports RasMapperLib.Utility

''' <summary>
''' Holds reusable drawing buffers sized to the raster, so repeated renders do not reallocate.
''' </summary>
Public Class Plot
    Private _raster As RasterM
    Private _bitmap As Bitmap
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

    ''' <summary>
    ''' BufferColors must have been called first, or _colors has nothing to copy.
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
        _raster.EnsureBufferSize(_colors)
        ' A color of 0 is fully transparent ARGB, so pixels left unset draw nothing.
        Array.Clear(_colors, 0, _colors.Length) '' Clear Colors to 0
        Return _colors
    End Function

    Public Function BufferValues(noData As Single) As Single()
        _raster.EnsureBufferSize(_values)
        Math.ArraySetAll(_values, noData)
        Return _values
    End Function
    ''' <summary>
    ''' The copy stays unchanged when the next BufferValues call overwrites the buffer. Nothing is
    ''' returned if BufferValues was never called.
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
