''' <summary>
''' How a raster layer shades its surface: whether the hillshade is drawn, the sun's compass
''' azimuth and its height above the horizon (Zenith, degrees), and the vertical exaggeration.
''' Immutable; a changed setting makes a new instance.
''' </summary>
Public Class HillshadeProperties
    Private Const HillshadeTag As String = "Hillshade"
    Private Const PlotTag As String = "Plot"
    Private Const AzimuthTag As String = "Azimuth"
    Private Const ZenithTag As String = "Zenith"
    Private Const ZFactorTag As String = "ZFactor"

    ''' <summary>Sun from the north-west (315°), 45° above the horizon, no exaggeration; drawn.</summary>
    Public Shared ReadOnly DefaultHillshade As New HillshadeProperties(True, 315.0!, 45.0!, 1.0!)
    ''' <summary>The same angles, not drawn.</summary>
    Public Shared ReadOnly DefaultHillshadeOff As New HillshadeProperties(False, 315.0!, 45.0!, 1.0!)

    Public ReadOnly PlotHillshade As Boolean
    Public ReadOnly Azimuth As Single
    Public ReadOnly Zenith As Single
    Public ReadOnly ZFactor As Single

    Public Sub New(plotHillshade As Boolean, azimuth As Single, zenith As Single, zFactor As Single)
        Me.PlotHillshade = plotHillshade
        Me.Azimuth = azimuth
        Me.Zenith = zenith
        Me.ZFactor = zFactor
    End Sub

    Public Function Matches(other As HillshadeProperties) As Boolean
        If other Is Nothing Then Return False
        Return PlotHillshade = other.PlotHillshade AndAlso Azimuth = other.Azimuth AndAlso
               Zenith = other.Zenith AndAlso ZFactor = other.ZFactor
    End Function

    Public Function XMLSave(doc As System.Xml.XmlDocument) As System.Xml.XmlElement
        Dim inv = System.Globalization.CultureInfo.InvariantCulture
        Dim result As System.Xml.XmlElement = doc.CreateElement(HillshadeTag)
        result.SetAttribute(PlotTag, PlotHillshade.ToString)
        result.SetAttribute(AzimuthTag, Azimuth.ToString(inv))
        result.SetAttribute(ZenithTag, Zenith.ToString(inv))
        result.SetAttribute(ZFactorTag, ZFactor.ToString(inv))
        Return result
    End Function

    ''' <summary>Nothing when the settings match the base.</summary>
    Public Function XMLSaveIfDifferent(doc As System.Xml.XmlDocument, base As HillshadeProperties) As System.Xml.XmlElement
        If Matches(base) Then Return Nothing
        Return XMLSave(doc)
    End Function

    ''' <summary>
    ''' Reads the Hillshade child of parentNode; the base is returned when there is none, and
    ''' fills any attribute that is missing.
    ''' </summary>
    Public Shared Function XMLLoad(parentNode As System.Xml.XmlNode, Optional base As HillshadeProperties = Nothing) As HillshadeProperties
        If base Is Nothing Then base = DefaultHillshade
        Dim node As System.Xml.XmlNode = parentNode.SelectSingleNode(HillshadeTag)
        If node Is Nothing Then Return base
        Return New HillshadeProperties(Utilities.XML.BooleanAttribute(node, PlotTag, base.PlotHillshade),
                                       Utilities.XML.SingleAttribute(node, AzimuthTag, base.Azimuth),
                                       Utilities.XML.SingleAttribute(node, ZenithTag, base.Zenith),
                                       Utilities.XML.SingleAttribute(node, ZFactorTag, base.ZFactor))
    End Function
End Class
