' Holds one saved sediment plot selection (name, variable, grain class, a numeric plot type,
' river, reach, and lists of profiles and river stations) and round-trips it through XML. The
' XmlNode constructor reads attributes, falling back to empty strings or 0, and collects child
' Profile and RS elements in document order. XMLSave writes a SedimentPlotFavorite element with
' the same attribute and child names under the given node. Empty strings are left out on save and
' read back as empty.
Imports System.Xml

Public Class FavoriteSedSettings

    Public Name As String
    Public Variable As String
    Public GrainClassIndex As Integer
    Public GrainClass As String
    Public Type As Integer 'Bed Change, mass, sed. press etc. defined in the Sed Plot form in RAS.
    Public River As String
    Public Reach As String
    Public Profiles As New List(Of String)
    Public RSs As New List(Of String)

#Region "XML"
    Sub New()

    End Sub
    Sub New(xmlNode As XmlNode)

        Name = Utilities.XML.StringAttribute(xmlNode, "Name", "")
        Variable = Utilities.XML.StringAttribute(xmlNode, "Variable", "")
        GrainClassIndex = Utilities.XML.IntegerAttribute(xmlNode, "GrainClassIndex", 0)
        GrainClass = Utilities.XML.StringAttribute(xmlNode, "GrainClass", "")
        Type = Utilities.XML.IntegerAttribute(xmlNode, "Type", 0)
        River = Utilities.XML.StringAttribute(xmlNode, "River", "")
        Reach = Utilities.XML.StringAttribute(xmlNode, "Reach", "")

        ' SelectNodes with a bare name matches only direct child elements, so Profile or RS
        ' elements nested deeper are not read.
        Dim ps As XmlNodeList = xmlNode.SelectNodes("Profile")
        For Each p As XmlNode In ps
            Profiles.Add(p.InnerText)
        Next

        Dim rsNodes As XmlNodeList = xmlNode.SelectNodes("RS")
        For Each r As XmlNode In rsNodes
            RSs.Add(r.InnerText)
        Next

    End Sub

    ''' <summary>
    ''' Each call appends a new element, so saving the same object twice under one node produces two
    ''' favorites.
    ''' </summary>
    Sub XMLSave(doc As XmlDocument, xmlNode As XmlNode)
        Dim favNode As XmlElement = doc.CreateElement("SedimentPlotFavorite")
        xmlNode.AppendChild(favNode)

        If Name <> "" Then favNode.SetAttribute("Name", Name)
        If Variable <> "" Then favNode.SetAttribute("Variable", Variable)
        ' GrainClassIndex and Type are written even when they are 0, unlike the string attributes.
        favNode.SetAttribute("GrainClassIndex", GrainClassIndex.ToString)
        If GrainClass <> "" Then favNode.SetAttribute("GrainClass", GrainClass)
        favNode.SetAttribute("Type", Type.ToString)
        If River <> "" Then favNode.SetAttribute("River", River)
        If Reach <> "" Then favNode.SetAttribute("Reach", Reach)

        For Each p In Profiles
            Utilities.XML.AddTextElement(doc, favNode, "Profile", p)
        Next

        For Each rs In RSs
            Utilities.XML.AddTextElement(doc, favNode, "RS", rs)
        Next
    End Sub

#End Region

End Class
