' Builds byte-keyed colour maps from XML attributes or from a raster file's palette.
' TryFindColorMap sends TIFF files to the TIFF reader and all others to GDAL. Both palette paths
' pass their entries to FromValues, which keys each colour by its palette index. Every failure on
' those paths returns Nothing instead of throwing.
Imports Geospatial.GDALAssist
Imports TiffAssist
Imports System.Xml
Imports RasMapperLib.Utility

<System.Runtime.InteropServices.ComVisible(False)>
Public Class ColorByteMap
    Inherits ColorMap(Of Byte)

    ''' <summary>
    ''' Contructor
    ''' </summary>
    ''' <param name="alpha"></param>
    Public Sub New(alpha As Byte)
        MyBase.New(alpha)
    End Sub

    Public Shared Function ValidateXML(xmlColormap As XmlNode) As Boolean
        ' False for a missing node, or when either the Colors or the Values attribute is absent or
        ' empty, which the XML constructor would reject by throwing.
        If xmlColormap Is Nothing OrElse Utilities.XML.StringAttribute(xmlColormap, "Colors", "") = "" OrElse Utilities.XML.StringAttribute(xmlColormap, "Values", "") = "" Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Contructor based on xml ElementNode
    ''' </summary>
    ''' <param name="xmlColorMap"></param>
    Public Sub New(xmlColorMap As XmlNode)
        ' The base constructor reads only Alpha and leaves the dictionary unset, so it is created
        ' below.
        MyBase.New(xmlColorMap)
        Dim colors As String = Utilities.XML.StringAttribute(xmlColorMap, "Colors", "")
        If colors = "" Then Throw New Exception("Error reading colors from xml file")
        Dim col() As Color = Form.CSSToColorArray(colors)
        Dim valstr As String = Utilities.XML.StringAttribute(xmlColorMap, "Values", "")
        If valstr = "" Then Throw New Exception("Error reading colors from xml file")
        Dim values() As Byte = Form.CSSToByteArray(valstr)
        _valueColorPair = New Dictionary(Of Byte, Color)
        For i As Integer = 0 To values.Length - 1
            ' Values and colours are paired by position, and the colours keep their stored alpha.
            ' A repeated value makes Add throw.
            _valueColorPair.Add(values(i), col(i))
        Next
    End Sub

    ''' <summary>Try to read color map. GDAL format first, then tiff tag.</summary>
    ''' <param name="file">path</param>
    ''' <returns>Nothing of no colormap in file.</returns>
    Public Shared Function TryFindColorMap(file As String) As ColorByteMap
        ' A TIFF file that has no palette returns Nothing here and is not retried with GDAL.
        If TiffBase.IsTiffFile(file) Then
            Return FromTiffColorMap(file)
        End If
        Return FromGDALColorMap(file)
    End Function


    Private Shared Function FromValues(alpha As Byte, values() As Tuple(Of Byte, Byte, Byte)) As ColorByteMap
        If ListExtensionMethods.IsNullOrEmpty(values) Then Return Nothing
        Dim cm As New ColorByteMap(alpha)
        ' The palette index becomes the byte value, and only the first 256 entries are read. For
        ' example, entry 3 holding (10,20,30) maps value 3 to ARGB(255,10,20,30) when alpha is
        ' 255.
        For i As Integer = 0 To System.Math.Min(values.Count, 256) - 1
            Dim vals As Tuple(Of Byte, Byte, Byte) = values(i)
            cm.SetColor(CType(i, Byte), Color.FromArgb(CInt(vals.Item1), CInt(vals.Item2), CInt(vals.Item3)))
        Next
        Return cm
    End Function
    Private Shared Function FromValues(alpha As Byte, values() As Tuple(Of Byte, Byte, Byte, Byte)) As ColorByteMap
        If ListExtensionMethods.IsNullOrEmpty(values) Then Return Nothing
        Dim cm As New ColorByteMap(alpha)
        For i As Integer = 0 To System.Math.Min(values.Count, 256) - 1
            Dim vals As Tuple(Of Byte, Byte, Byte, Byte) = values(i)
            ' The fourth tuple component is not read. SetColor gives every colour the map's alpha.
            cm.SetColor(CType(i, Byte), Color.FromArgb(vals.Item1, vals.Item2, vals.Item3))
        Next
        Return cm
    End Function
    Public Shared Function FromGDALColorMap(file As String) As ColorByteMap
        If Not IO.File.Exists(file) Then Return Nothing
        If Not GDALRaster.IsValid(file) Then Return Nothing
        Try
            Using gr As New GDALRaster(file)
                'get the color table
                Dim values() As Tuple(Of Byte, Byte, Byte, Byte) = gr.GetColorMap(1)
                If ListExtensionMethods.IsNullOrEmpty(values) Then Return Nothing
                Return FromValues(255, values)
            End Using
        Catch ex As Exception
            ' Any error from opening or reading the raster yields Nothing, the same as having no
            ' palette.
            Return Nothing
        End Try

    End Function
    Public Shared Function FromTiffColorMap(file As String) As ColorByteMap
        If Not IO.File.Exists(file) Then Return Nothing
        Try
            Using tr As New TiffReaderBase(file)
                'get the color table
                Dim values() As Tuple(Of Byte, Byte, Byte) = tr.GetColorMap(0)
                If ListExtensionMethods.IsNullOrEmpty(values) Then Return Nothing
                Return FromValues(255, values)
            End Using
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

End Class
