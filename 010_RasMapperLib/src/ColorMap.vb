Imports System.Xml
Imports RasMapperLib.Utility
Imports System.Collections.ObjectModel

''' <summary>
''' A color map consists of a dictionary with ids (as type) and colors together with an alpha value.
''' </summary>
''' <typeparam name="T"></typeparam>
<System.Runtime.InteropServices.ComVisible(False)>
Public Class ColorMap(Of T As Structure)

    ''' <summary>
    ''' Random number generator
    ''' </summary>
    Private _r As New Random(Date.Now.Millisecond)
    ''' <summary>
    ''' Alpha value of the colors.
    ''' </summary>
    Protected _alpha As Byte
    Protected _valueColorPair As Dictionary(Of T, Color)

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="alpha"></param>
    Public Sub New(alpha As Byte)
        _alpha = alpha
        _valueColorPair = New Dictionary(Of T, Color)
    End Sub
    ''' <summary>
    ''' An empty map with the default alpha (128, as XMLLoad reads when none is stored); used when
    ''' the element type is known only at run time (ColorMap.XMLLoadUnknownType).
    ''' </summary>
    Public Sub New()
        Me.New(128)
    End Sub

    ''' <summary>
    ''' Reads what XMLSave writes: the alpha, and the values paired by position with the colours.
    ''' </summary>
    Public Sub XMLLoad(xmlColorMap As XmlNode)
        _alpha = Utilities.XML.ByteAttribute(xmlColorMap, "Alpha", 128)
        Dim values As List(Of String) = Form.CSSToStringList(Utilities.XML.StringAttribute(xmlColorMap, "Values", ""))
        Dim colors() As Color = Form.CSSToColorArray(Utilities.XML.StringAttribute(xmlColorMap, "Colors", ""))
        _valueColorPair = New Dictionary(Of T, Color)
        If colors Is Nothing Then Return
        For i As Integer = 0 To colors.Length - 1
            _valueColorPair.Add(CType(System.Convert.ChangeType(values(i), GetType(T)), T), colors(i))
        Next
    End Sub

    Public Sub New(xmlColorMap As XmlNode)
        ' The dictionary stays Nothing here; a derived class must create it before use.
        _alpha = Utilities.XML.ByteAttribute(xmlColorMap, "Alpha", 128)
    End Sub
    ''' <summary>
    ''' The view wraps the current dictionary; setting Alpha replaces that dictionary, so a view
    ''' taken earlier no longer follows the map.
    ''' </summary>
    Public Function ValueColorPairs() As IReadOnlyDictionary(Of T, Color)
        Return New ReadOnlyDictionary(Of T, Color)(_valueColorPair)
    End Function

    ''' <summary>
    ''' Number of colors in the map
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property Count As Integer
        Get
            Return _valueColorPair.Count
        End Get
    End Property

    ''' <summary>
    ''' The alpha property sets the alpha value for all colors in this instance.
    ''' </summary>
    ''' <returns></returns>
    Public Property Alpha As Byte
        Get
            Return _alpha
        End Get
        Set(value As Byte)
            _alpha = value
            'set new alpha values for each color
            Dim c As New Dictionary(Of T, Color)
            For Each pair As KeyValuePair(Of T, Color) In _valueColorPair
                c.Add(pair.Key, Color.FromArgb(_alpha, pair.Value))
            Next
            _valueColorPair = c
        End Set
    End Property

    ''' <summary>
    ''' Returns color for specific value and adds a random color to the map if it does not exist yet.
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns>Existing or new color.</returns>
    Public Function GetColor(value As T) As Color
        ' An unknown value is kept with its random colour, so GetColor grows Count and later calls
        ' return the same colour.
        If _valueColorPair.Keys.Contains(value) Then
            Return _valueColorPair(value)
        Else
            'random color
            _valueColorPair.Add(value, Color.FromArgb(_alpha, _r.Next(0, 256), _r.Next(0, 256), _r.Next(0, 256)))
            Return _valueColorPair(value)
        End If
    End Function

    ''' <summary>
    ''' Add new value color pair or overwrite color value pair if value already is in map.
    ''' </summary>
    ''' <param name="value"></param>
    ''' <param name="color"></param>
    ''' <remarks>Does not replace but overwrites alpha value of existing color value pair by the global <see cref="System.Drawing.Color.A"/> of color map.</remarks>
    Public Sub SetColor(value As T, color As Color)
        If _valueColorPair.ContainsKey(value) Then
            ' The alpha of the given colour is dropped in favour of the map's alpha.
            _valueColorPair(value) = Color.FromArgb(_alpha, color)
        Else
            _valueColorPair.Add(value, Color.FromArgb(_alpha, color))
        End If
    End Sub

    ''' <summary>
    ''' If value is part of the map the color value pair is removed.
    ''' </summary>
    ''' <param name="value"></param>
    Public Sub RemoveColor(value As T)
        If _valueColorPair.ContainsKey(value) Then
            _valueColorPair.Remove(value)
        End If
    End Sub

    ''' <summary>
    ''' Returns a array of all colors (sorted by ascending values)
    ''' </summary>
    ''' <returns></returns>
    Public Function Colors() As Color()
        ' Sorted by key in the same way as IDs, so Colors()(i) belongs to IDs()(i).
        Return _valueColorPair.OrderBy(Function(ks) ks.Key).Select(Function(ks) ks.Value).ToArray
    End Function

    ''' <summary>
    ''' Returns a array of all values
    ''' </summary>
    ''' <returns></returns>
    Public Function IDs() As T()
        Return _valueColorPair.OrderBy(Function(ks) ks.Key).Select(Function(ks) ks.Key).ToArray
    End Function

    Public Sub XMLSave(doc As XmlDocument, layernode As XmlNode)
        Dim cnode As XmlElement = doc.CreateElement("ColorByteMap")
        layernode.AppendChild(cnode)
        cnode.SetAttribute("Alpha", _alpha.ToString)
        ' Keys and colours are written in the same dictionary order, so positions line up as the
        ' XML constructor expects; the element is named ColorByteMap for any T.
        cnode.SetAttribute("Values", Form.ArrayToCSS(Of T)(_valueColorPair.Keys.ToArray))
        cnode.SetAttribute("Colors", Form.ArrayToCSS(_valueColorPair.Values.ToArray))
    End Sub
End Class
