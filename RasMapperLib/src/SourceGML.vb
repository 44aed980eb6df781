''' <summary>
''' Holds a GML XML document, either loaded from a file or passed in already parsed, and imports the
''' features of one chosen group into a FeatureLayer. Every constructor reads the document's
''' bounding box into the extent. GetGroupnames lists the element names found under featureMember so
''' a caller can pick a group. ImportFeatures walks the same elements, turning LineString and
''' Polygon geometry into Polyline and Polygon features and copying the other child elements into
''' string attribute columns. Persistence stores only the filename and group name and reloads from
''' the file, so an in-memory document with an empty filename reports that it need not be saved.
''' </summary>
Public Class SourceGML
    Implements ISource


    Private _filename As String
    ''' <summary>
    ''' Qualified element name, prefix included, that ImportFeatures compares exactly against each
    ''' featureMember child.
    ''' </summary>
    Private _groupname As String

    Private _extent As Extent
    ''' <summary>
    ''' Parsed document; it is Nothing only if loading never ran, in which case LoadExtent does
    ''' nothing and ImportFeatures returns 0.
    ''' </summary>
    Private _doc As System.Xml.XmlDocument

#Region "Construction and destruction"
    Public Sub New(ByVal filename As String, ByVal groupname As String)
        _filename = filename
        _groupname = groupname
        LoadFile()
    End Sub
    Private Sub LoadFile()
        _doc = New System.Xml.XmlDocument
        ' With no resolver, Load does not fetch external resources the document refers to, such as
        ' DTDs.
        _doc.XmlResolver = Nothing
        _doc.Load(_filename)
        LoadExtent()
    End Sub
    ''' <summary>
    ''' No filename is recorded for a document passed in this way, so XMLSaveSource returns False
    ''' for it.
    ''' </summary>
    Public Sub New(ByVal doc As System.Xml.XmlDocument, ByVal groupname As String)
        _filename = ""
        _groupname = groupname
        _doc = doc
        LoadExtent()
    End Sub
    ''' <summary>
    ''' XMLLoad itself calls LoadFile, so the document and extent are loaded here as well.
    ''' </summary>
    Public Sub New(ByVal sourceElement As System.Xml.XmlElement)
        XMLLoad(sourceElement)
    End Sub
#End Region 'Construction and destruction

#Region "Properties"
    Public ReadOnly Property Filename() As String
        Get
            Return _filename
        End Get
    End Property
    Public ReadOnly Property Groupname() As String
        Get
            Return _groupname
        End Get
    End Property
#End Region 'Properties

#Region "Class Methods"

    ' *
    ' * Class methods
    ' *
    Public Shared Function GetGroupnames(ByVal doc As System.Xml.XmlDocument) As List(Of String)
        ' Collects distinct child element names in first-seen order, with the prefix exactly as
        ' written, so each entry can be passed back as the groupname.
        Dim groupnames As List(Of String), groupname As String
        groupnames = New List(Of String)
        Dim nsmgr As System.Xml.XmlNamespaceManager
        nsmgr = New System.Xml.XmlNamespaceManager(doc.NameTable)
        nsmgr.AddNamespace("gml", "http://www.opengis.net/gml")
        Dim root As System.Xml.XmlElement
        root = doc.DocumentElement
        Dim featureMembers As System.Xml.XmlNodeList
        featureMembers = root.SelectNodes("gml:featureMember", nsmgr)
        For Each featureMember As System.Xml.XmlNode In featureMembers
            For Each child As System.Xml.XmlNode In featureMember.ChildNodes
                groupname = child.Name
                If Not groupnames.Contains(groupname) Then groupnames.Add(groupname)
            Next
        Next
        Return groupnames

    End Function

    Public Function Name() As String Implements ISource.Name
        Return "GML"
    End Function
    Public Function Description() As String Implements ISource.Description
        ' The two spaces before "table:" are part of the text shown to users.
        Return Name() + " [" + _filename + "  table:" + _groupname + "]"
    End Function

    Public Function Extent() As Extent Implements ISource.Extent
        Return _extent
    End Function

    Public Sub XMLLoad(ByVal sourceElement As System.Xml.XmlElement) Implements ISource.XMLLoad
        _filename = utilXML.StringAttribute(sourceElement, "Filename")
        _groupname = utilXML.StringAttribute(sourceElement, "Groupname")
        LoadFile()
    End Sub
    Public Function XMLSaveSource() As Boolean Implements ISource.XMLSaveSource
        Return Not (_filename = "")
    End Function
    Public Sub XMLSave(ByVal sourceElement As System.Xml.XmlElement) Implements ISource.XMLSave
        sourceElement.SetAttribute("Filename", _filename)
        sourceElement.SetAttribute("Groupname", _groupname)
    End Sub

    ''' <summary>
    ''' When there is no gml:boundedBy or gml:Box under the root, _extent is left unassigned.
    ''' </summary>
    Private Sub LoadExtent()
        If Not _doc Is Nothing Then
            Dim bbElement As System.Xml.XmlNode
            Dim nsmgr As System.Xml.XmlNamespaceManager
            nsmgr = New System.Xml.XmlNamespaceManager(_doc.NameTable)
            nsmgr.AddNamespace("gml", "http://www.opengis.net/gml")
            bbElement = _doc.DocumentElement.SelectSingleNode("gml:boundedBy", nsmgr)
            If Not bbElement Is Nothing Then
                Dim boxElement As System.Xml.XmlNode = bbElement.SelectSingleNode("gml:Box", nsmgr)
                If Not boxElement Is Nothing Then
                    ' The bounds start at opposite extremes so the first coordinate replaces them
                    ' all. For example, coords (10,5) and (2,8) give upperX 10, lowerX 2, upperY 8
                    ' and lowerY 5.
                    Dim upperX As Double = Double.MinValue
                    Dim upperY As Double = Double.MinValue
                    Dim lowerX As Double = Double.MaxValue
                    Dim lowerY As Double = Double.MaxValue
                    Dim coords As System.Xml.XmlNodeList
                    coords = boxElement.SelectNodes("gml:coord", nsmgr)
                    For Each element As System.Xml.XmlNode In coords
                        Dim X As Double = utilXML.DoubleTextElement(element, "gml:X", nsmgr)
                        Dim Y As Double = utilXML.DoubleTextElement(element, "gml:Y", nsmgr)
                        upperX = Math.Max(X, upperX)
                        upperY = Math.Max(Y, upperY)
                        lowerX = Math.Min(X, lowerX)
                        lowerY = Math.Min(Y, lowerY)
                    Next
                    ' If the Box has no gml:coord children, the extremes pass through unchanged,
                    ' giving an inverted extent.
                    _extent = New Extent(upperX, lowerX, upperY, lowerY)
                End If
            End If
        End If
    End Sub

    Public Function ImportFeatures(ByVal layer As FeatureLayer, ByVal sourceID As Integer) As Integer Implements ISource.ImportFeatures
        If _doc Is Nothing Then Return 0
        Dim nsmgr As System.Xml.XmlNamespaceManager
        nsmgr = New System.Xml.XmlNamespaceManager(_doc.NameTable)
        nsmgr.AddNamespace("gml", "http://www.opengis.net/gml")

        Dim groupMappingID As Integer = -1
        Dim root As System.Xml.XmlElement
        root = _doc.DocumentElement
        Dim loadCount As Integer = 0
        Dim featureMembers As System.Xml.XmlNodeList
        featureMembers = root.SelectNodes("gml:featureMember", nsmgr)
        For Each featureMember As System.Xml.XmlNode In featureMembers
            For Each child As System.Xml.XmlNode In featureMember.ChildNodes
                ' Only children whose qualified name equals the group name are imported; every
                ' other group in the same document is skipped.
                If child.Name = Groupname Then
                    ' The path has no prefix, so it matches a geometryProperty element that is in
                    ' no namespace.
                    Dim geometryProperty As System.Xml.XmlNode = child.SelectSingleNode("geometryProperty")
                    If Not geometryProperty Is Nothing Then
                        Dim importedFeature As Feature = Nothing
                        ' Takes the first child element in the GML namespace. Geometry types other
                        ' than LineString and Polygon leave importedFeature as Nothing, so they
                        ' are skipped.
                        Dim featureGeometry As System.Xml.XmlNode = geometryProperty.SelectSingleNode("gml:*", nsmgr)
                        If Not featureGeometry Is Nothing AndAlso featureGeometry.Name = "gml:LineString" Then
                            Dim coordinates As System.Xml.XmlNode = featureGeometry.SelectSingleNode("gml:coordinates", nsmgr)
                            ' An empty or missing gml:coordinates element also skips the feature
                            ' rather than creating an empty shape.
                            If Not coordinates Is Nothing AndAlso Not coordinates.InnerText = "" Then
                                importedFeature = New Polyline(Layer.GMLCoordinates(coordinates.InnerText))
                            End If
                        ElseIf Not featureGeometry Is Nothing AndAlso featureGeometry.Name = "gml:Polygon" Then
                            Dim coordinates As System.Xml.XmlNode = featureGeometry.SelectSingleNode("gml:coordinates", nsmgr)
                            If Not coordinates Is Nothing AndAlso Not coordinates.InnerText = "" Then
                                importedFeature = New Polygon(Layer.GMLCoordinates(coordinates.InnerText))
                            End If
                        End If
                        If Not importedFeature Is Nothing Then
                            ' The row returned for the new feature receives the attributes below,
                            ' and loadCount counts only features actually added.
                            Dim row As DataRow = layer.AddFeature(importedFeature)
                            loadCount = loadCount + 1

                            ' Save attributes out
                            For Each attributeNode As System.Xml.XmlNode In child.ChildNodes
                                ' Every sibling except the geometry becomes an attribute, named
                                ' after its element and stored as its inner text.
                                If Not attributeNode Is geometryProperty Then
                                    Dim attributeName As String = attributeNode.Name
                                    Dim attributeValue As String = attributeNode.InnerText
                                    ' The column index comes back from the layer, and each value
                                    ' is written as a string.
                                    Dim columnNumber As Integer = layer.AddAttributeColumn(attributeName, GetType(String))
                                    row(columnNumber) = attributeValue
                                End If
                            Next

                        End If
                    End If
                End If
            Next
        Next
        ' The returned count can be 0 when no member of the group has a usable LineString or
        ' Polygon.
        Return loadCount
    End Function

#End Region    ' Class methods

End Class
