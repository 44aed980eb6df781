Imports System.Xml
Imports RasMapperLib.Utility
Imports System.Collections.ObjectModel

''' <summary>
''' A color map consists of a dictionary with ids (as type) and colors together with an alpha value.
''' </summary>
''' <typeparam name="T"></typeparam>
<System.Runtime.InteropServices.ComVisible(False)>
Public Class ColorMap(Of T As Structure)
    Implements ISurfaceFill

    ''' <summary>
    ''' Random number generator
    ''' </summary>
    Private _random As New Random(Date.Now.Millisecond)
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
    ''' A map of the given values to the given colours, paired by position (colours kept as given).
    ''' </summary>
    Public Sub New(values() As T, colors() As Color)
        Me.New(CByte(255))
        For i As Integer = 0 To values.Length - 1
            _valueColorPair(values(i)) = colors(i)
        Next
    End Sub

    ''' <summary>
    ''' A map holding the given values, each with a colour as GetColor gives a new value.
    ''' </summary>
    Public Sub New(alpha As Byte, values() As T)
        Me.New(alpha)
        For Each v As T In values
            GetColor(v)
        Next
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
    Public Property Alpha As Byte Implements ISurfaceFill.Alpha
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
            _valueColorPair.Add(value, Color.FromArgb(_alpha, _random.Next(0, 256), _random.Next(0, 256), _random.Next(0, 256)))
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
    ''' Raised when SyncValues adds colours for new values, so a layer drawing with this map can
    ''' redraw.
    ''' </summary>
    Public Event ColorValuesChanged As EventHandler

    ''' <summary>
    ''' Text shown for a value in a legend (for example a class name for a class ID); Nothing shows
    ''' the value itself.
    ''' </summary>
    Public Property GetLabelForValueFunc As Func(Of Double, String)

    ''' <summary>
    ''' Values a legend leaves out (see SetExcludeValuesFromLegend).
    ''' </summary>
    Public ReadOnly Property ExcludedFromLegend As New HashSet(Of T)

    Public Sub SetExcludeValuesFromLegend(values As IEnumerable(Of T))
        ExcludedFromLegend.Clear()
        If values IsNot Nothing Then ExcludedFromLegend.UnionWith(values)
    End Sub

    ''' <summary>
    ''' Gives every value in values a colour (a new value gets one as GetColor gives it); colours of
    ''' values already in the map are kept. Raises ColorValuesChanged when any value was added.
    ''' </summary>
    Public Sub SyncValues(values() As T)
        Dim added As Boolean = False
        For Each v As T In values
            If Not _valueColorPair.ContainsKey(v) Then
                GetColor(v)
                added = True
            End If
        Next
        If added Then RaiseEvent ColorValuesChanged(Me, EventArgs.Empty)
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

    ''' <summary>
    ''' The map as an element of doc (not yet placed in it), with the same attributes as
    ''' XMLSave(doc, node) writes plus the value type, which ColorMap.XMLLoadUnknownType reads.
    ''' </summary>
    Public Function XMLSave(doc As XmlDocument) As XmlElement Implements ISurfaceFill.XMLSave
        Dim cnode As XmlElement = doc.CreateElement(ColorMap.ColorMapTag)
        cnode.SetAttribute("Type", GetType(T).FullName)
        cnode.SetAttribute("Alpha", _alpha.ToString)
        cnode.SetAttribute("Values", Form.ArrayToCSS(Of T)(_valueColorPair.Keys.ToArray))
        cnode.SetAttribute("Colors", Form.ArrayToCSS(_valueColorPair.Values.ToArray))
        Return cnode
    End Function

#Region "ISurfaceFill"

    ''' <summary>
    ''' A color map is a discrete fill: each exact value has its own colour.
    ''' </summary>
    Public Property SurfaceFillType As SurfaceFillType Implements ISurfaceFill.SurfaceFillType
        Get
            Return SurfaceFillType.DiscreteValues
        End Get
        Set(value As SurfaceFillType)
            If value <> SurfaceFillType.DiscreteValues Then Throw New NotImplementedException
        End Set
    End Property

    Public ReadOnly Property AvailableSurfaceFillTypes As IList(Of SurfaceFillType) Implements ISurfaceFill.AvailableSurfaceFillTypes
        Get
            Return {SurfaceFillType.DiscreteValues}
        End Get
    End Property

    ''' <summary>
    ''' The map's colours in ascending value order.
    ''' </summary>
    Public ReadOnly Property ColorScale As ColorScale Implements ISurfaceFill.ColorScale
        Get
            Return New ColorScale(Colors())
        End Get
    End Property

    Public ReadOnly Property UseDatasetMinMax As Boolean Implements ISurfaceFill.UseDatasetMinMax
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Same value type, alpha and value/colour pairs.
    ''' </summary>
    Public Function Matches(other As ISurfaceFill) As Boolean Implements ISurfaceFill.Matches
        If Me Is other Then Return True
        Dim cm = TryCast(other, ColorMap(Of T))
        If cm Is Nothing OrElse cm.Alpha <> Me.Alpha OrElse cm.Count <> Me.Count Then Return False
        For Each pair In _valueColorPair
            Dim c As Color
            If Not cm._valueColorPair.TryGetValue(pair.Key, c) OrElse c.ToArgb <> pair.Value.ToArgb Then Return False
        Next
        Return True
    End Function

    Public Function XMLSaveIfDifferent(doc As XmlDocument, base As ISurfaceFill) As XmlElement Implements ISurfaceFill.XMLSaveIfDifferent
        If Me.Matches(base) Then Return Nothing
        Return XMLSave(doc)
    End Function

    Private Sub XMLLoadElement(ele As XmlElement) Implements ISurfaceFill.XMLLoad
        XMLLoad(ele)
    End Sub

    Private Const LegendRowHeight As Integer = 16

    ''' <summary>
    ''' Values shown in a legend: all but those excluded, ascending.
    ''' </summary>
    Private Function LegendValues() As T()
        Return IDs().Where(Function(v) Not ExcludedFromLegend.Contains(v)).ToArray
    End Function

    Private Function LegendLabel(value As T) As String
        If GetLabelForValueFunc IsNot Nothing Then Return GetLabelForValueFunc(System.Convert.ToDouble(value))
        Return value.ToString
    End Function

    ''' <summary>
    ''' A vertical legend has one row per value, so the height grows to fit them.
    ''' </summary>
    Public Sub ModifyGivenBackgroundRectangleVertical(ByRef height As Integer) Implements ISurfaceFill.ModifyGivenBackgroundRectangleVertical
        height = System.Math.Max(height, LegendValues.Length * LegendRowHeight)
    End Sub

    ''' <summary>
    ''' Labels each row of the vertical legend, to the right of its colour box.
    ''' </summary>
    Public Sub PlotLegendValuesVertical(g As IGraphics, rect As Rectangle, Optional font As Font = Nothing, Optional fontHeight As Integer = 8, Optional valueToStringShim As Func(Of Double, String) = Nothing) Implements ISurfaceFill.PlotLegendValuesVertical
        Dim disposeFont As Boolean = font Is Nothing
        If disposeFont Then font = New Font("Arial", fontHeight, FontStyle.Regular, GraphicsUnit.Point)
        Dim vals = LegendValues()
        For i As Integer = 0 To vals.Length - 1
            Dim label As String = If(valueToStringShim IsNot Nothing, valueToStringShim(System.Convert.ToDouble(vals(i))), LegendLabel(vals(i)))
            g.DrawString(label, font, Brushes.Black, rect.Left + LegendRowHeight + 2, rect.Top + i * LegendRowHeight)
        Next
        If disposeFont Then font.Dispose()
    End Sub

    ''' <summary>
    ''' Horizontal: the colours side by side across rect. Vertical: one row per value, a colour box
    ''' and its label.
    ''' </summary>
    Public Sub PlotLegend(g As IGraphics, rect As Rectangle, Optional horizontal As Boolean = True, Optional plotColors As Boolean = True, Optional plotValues As Boolean = True, Optional font As Font = Nothing, Optional fontHeight As Integer = 8) Implements ISurfaceFill.PlotLegend
        Dim vals = LegendValues()
        If vals.Length = 0 Then Return
        If horizontal Then
            If plotColors Then
                Dim w As Single = CSng(rect.Width) / vals.Length
                For i As Integer = 0 To vals.Length - 1
                    Using br As New SolidBrush(_valueColorPair(vals(i)))
                        g.FillRectangle(br, rect.Left + i * w, rect.Top, w, rect.Height)
                    End Using
                Next
                g.DrawRectangle(Pens.Black, rect.Left, rect.Top, rect.Width - 1, rect.Height - 1)
            End If
        Else
            If plotColors Then
                For i As Integer = 0 To vals.Length - 1
                    Using br As New SolidBrush(_valueColorPair(vals(i)))
                        g.FillRectangle(br, rect.Left, rect.Top + i * LegendRowHeight + 1, LegendRowHeight - 2, LegendRowHeight - 2)
                    End Using
                    g.DrawRectangle(Pens.Black, rect.Left, rect.Top + i * LegendRowHeight + 1, LegendRowHeight - 2, LegendRowHeight - 2)
                Next
            End If
            If plotValues Then PlotLegendValuesVertical(g, rect, font, fontHeight)
        End If
    End Sub

    Public Function GetStringFormat() As String Implements ISurfaceFill.GetStringFormat
        Return "0"
    End Function

    ''' <summary>
    ''' The smallest and largest value; both stay as given for an empty map.
    ''' </summary>
    Public Sub GetMaxMin(ByRef minValue As Object, ByRef maxValue As Object) Implements ISurfaceFill.GetMaxMin
        Dim ids = Me.IDs()
        If ids.Length = 0 Then Return
        minValue = ids.First
        maxValue = ids.Last
    End Sub

    ''' <summary>
    ''' Each value is rounded to the map's value type and painted with its colour (GetColor, so a new
    ''' value gets a colour). Runs in order, because GetColor can add to the map.
    ''' </summary>
    Public Sub ParallelPaint(nodata As Single, values() As Single, outputColorBuf() As Integer) Implements ISurfaceFill.ParallelPaint
        For i As Integer = 0 To values.Length - 1
            If values(i) = nodata OrElse Single.IsNaN(values(i)) Then Continue For
            outputColorBuf(i) = GetColor(CType(System.Convert.ChangeType(System.Math.Round(values(i)), GetType(T)), T)).ToArgb
        Next
    End Sub

#End Region
End Class
