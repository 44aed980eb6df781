''' <summary>
''' How a raster layer draws contour lines: whether they are drawn, the elevation interval between
''' them and their colour (ARGB). Immutable; a changed setting makes a new instance.
''' </summary>
Public Class ContourProperties
    Private Const ContourTag As String = "Contour"
    Private Const PlotTag As String = "Plot"
    Private Const IntervalTag As String = "Interval"
    Private Const ColorTag As String = "Color"

    ''' <summary>Black contours every 1 unit, not drawn until the user turns them on.</summary>
    Public Shared ReadOnly DefaultContour As New ContourProperties(False, 1.0!, System.Drawing.Color.Black.ToArgb)
    Public Shared ReadOnly DefaultContourOff As New ContourProperties(False, 1.0!, System.Drawing.Color.Black.ToArgb)

    Public ReadOnly PlotContours As Boolean
    Public ReadOnly Interval As Single
    Public ReadOnly ColorARGB As Integer

    Public Sub New(plotContours As Boolean, interval As Single, colorARGB As Integer)
        Me.PlotContours = plotContours
        Me.Interval = interval
        Me.ColorARGB = colorARGB
    End Sub

    Public ReadOnly Property Color As System.Drawing.Color
        Get
            Return System.Drawing.Color.FromArgb(ColorARGB)
        End Get
    End Property

    ''' <summary>The same settings in another colour.</summary>
    Public Function GetModified(newColor As System.Drawing.Color) As ContourProperties
        Return New ContourProperties(PlotContours, Interval, newColor.ToArgb)
    End Function

    Public Function Matches(other As ContourProperties) As Boolean
        If other Is Nothing Then Return False
        Return PlotContours = other.PlotContours AndAlso Interval = other.Interval AndAlso ColorARGB = other.ColorARGB
    End Function

    Public Function XMLSave(doc As System.Xml.XmlDocument) As System.Xml.XmlElement
        Dim result As System.Xml.XmlElement = doc.CreateElement(ContourTag)
        result.SetAttribute(PlotTag, PlotContours.ToString)
        result.SetAttribute(IntervalTag, Interval.ToString(System.Globalization.CultureInfo.InvariantCulture))
        result.SetAttribute(ColorTag, ColorARGB.ToString)
        Return result
    End Function

    ''' <summary>Nothing when the settings match the base.</summary>
    Public Function XMLSaveIfDifferent(doc As System.Xml.XmlDocument, base As ContourProperties) As System.Xml.XmlElement
        If Matches(base) Then Return Nothing
        Return XMLSave(doc)
    End Function

    ''' <summary>
    ''' Reads the Contour child of parentNode; the base is returned when there is none, and fills
    ''' any attribute that is missing.
    ''' </summary>
    Public Shared Function XMLLoad(parentNode As System.Xml.XmlNode, Optional base As ContourProperties = Nothing) As ContourProperties
        If base Is Nothing Then base = DefaultContour
        Dim node As System.Xml.XmlNode = parentNode.SelectSingleNode(ContourTag)
        If node Is Nothing Then Return base
        Return New ContourProperties(Utilities.XML.BooleanAttribute(node, PlotTag, base.PlotContours),
                                     Utilities.XML.SingleAttribute(node, IntervalTag, base.Interval),
                                     Utilities.XML.IntegerAttribute(node, ColorTag, base.ColorARGB))
    End Function
End Class
