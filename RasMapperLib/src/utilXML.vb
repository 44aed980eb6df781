Imports System.Xml

Public MustInherit Class utilXML
#Region "Formatted Values"
    ''' <summary>
    ''' Converts a string to a double, returning NaN if the convertsion fails
    ''' </summary>
    ''' <param name="value">The string to convert</param>
    ''' <returns>the double (or NaN)</returns>
    Public Shared Function DoubleVal(value As String) As Double
        ' Empty input returns NaN without throwing. Parsing uses the invariant culture.
        If value = "" Then Return Double.NaN
        Try
            Return Double.Parse(value, System.Globalization.CultureInfo.InvariantCulture)
        Catch ex As Exception
            Return Double.NaN
        End Try
    End Function

    ''' <summary>
    ''' Converts a string to a single, returning NaN if the convertsion fails
    ''' </summary>
    ''' <param name="value">The string to convert</param>
    ''' <returns>the Single (or NaN)</returns>
    Public Shared Function SingleVal(value As String) As Single
        If value = "" Then Return Single.NaN
        Try
            Return Single.Parse(value, System.Globalization.CultureInfo.InvariantCulture)
        Catch ex As Exception
            Return Single.NaN
        End Try
    End Function

    ''' <summary>
    ''' Converts a string to an integer, returning Integer.MinValue
    ''' if the string is empty or if the conversion fails
    ''' </summary>
    ''' <param name="value">The string to convert</param>
    ''' <returns>The integer value, or Integer.MinValeu</returns>
    Public Shared Function IntegerVal(value As String) As Integer
        ' Integer.MinValue is the failure sentinel, so a string that genuinely holds that value
        ' cannot be told apart from a failure.
        If value = "" Then Return Integer.MinValue
        Try
            Return Integer.Parse(value)
        Catch ex As Exception
            Return Integer.MinValue
        End Try
    End Function

    ''' <summary>
    ''' Converts a string to a boolean value, returning False
    ''' if the string is empty or if the conversion fails
    ''' </summary>
    ''' <param name="value">The string to be parsed</param>
    ''' <returns>True or False</returns>
    ''' <remarks>The conversion is carried out using Boolean.Parse.</remarks>
    Public Shared Function BooleanVal(value As String) As Integer
        If value = "" Then Return False
        Try
            Return CType(Boolean.Parse(value), Integer)
        Catch ex As Exception
            Return False
        End Try
    End Function
#End Region

#Region "XML Attributes"
    Public Shared Function DoubleAttribute(xmlNode As Xml.XPath.IXPathNavigable,
                                           attributeName As String) As Double
        If xmlNode Is Nothing Then Return Double.NaN
        ' GetAttribute returns "" for a missing attribute, which DoubleVal turns into NaN. A
        ' navigable that is not an XmlElement throws InvalidCastException.
        Return DoubleVal(CType(xmlNode, Xml.XmlElement).GetAttribute(attributeName))
    End Function
    Public Shared Function SingleAttribute(xmlNode As Xml.XPath.IXPathNavigable,
                                           attributeName As String) As Single
        If xmlNode Is Nothing Then Return Single.NaN
        Return SingleVal(CType(xmlNode, Xml.XmlElement).GetAttribute(attributeName))
    End Function
    Public Shared Function IntegerAttribute(xmlNode As Xml.XPath.IXPathNavigable,
                                            attributeName As String) As Integer
        If xmlNode Is Nothing Then Return Integer.MinValue
        Return IntegerVal(CType(xmlNode, Xml.XmlElement).GetAttribute(attributeName))
    End Function
    Public Shared Function StringAttribute(xmlNode As Xml.XPath.IXPathNavigable,
                                           attributeName As String) As String
        If xmlNode Is Nothing Then Return ""
        ' A missing attribute and an empty attribute both return "".
        Return CType(xmlNode, Xml.XmlElement).GetAttribute(attributeName)
    End Function
    Public Shared Function BooleanAttribute(xmlNode As Xml.XPath.IXPathNavigable,
                                            attributeName As String) As Boolean
        If xmlNode Is Nothing Then Return Nothing
        Return BooleanVal(CType(xmlNode, Xml.XmlElement).GetAttribute(attributeName))
    End Function
#End Region

#Region "XML Text Code"
    ''' <summary>
    ''' Adds a text node to an XML document given a base node
    ''' </summary>
    ''' <param name="doc">The XML document</param>
    ''' <param name="base">The base</param>
    ''' <param name="name">The tag name</param>
    ''' <param name="value">The inner text</param>
    ''' <returns>The element added</returns>
    ''' <remarks></remarks>
    Public Shared Function AddTextElement(doc As XmlDocument,
                                   base As XmlNode,
                                   name As String,
                                   value As String) As XmlElement
        ' An empty or Nothing value adds nothing and returns Nothing, so callers must not assume
        ' an element came back.
        If value <> "" Then
            Dim element As XmlElement = doc.CreateElement(name)
            element.InnerText = value
            base.AppendChild(element)
            Return element
        End If
        Return Nothing
    End Function


    ''' <summary>
    ''' Gets the double value from a named node.  For example, <Min>0.0236</Min>
    ''' </summary>
    ''' <param name="base">The base node</param>
    ''' <param name="name">The name of the node</param>
    ''' <param name="nsmgr">An (optional) namespace manager</param>
    ''' <returns>The Double</returns>
    ''' <remarks>If base is Nothing, or if there is no such node, then Double.NaN is returned.</remarks>
    Public Shared Function DoubleTextElement(base As XmlNode, name As String,
                                      Optional nsmgr As XmlNamespaceManager = Nothing) As Double
        If base Is Nothing Then Return Double.NaN
        ' name is an XPath expression and only the first match is used. A prefixed name needs
        ' nsmgr.
        Dim node As XmlNode = base.SelectSingleNode(name, nsmgr)
        If node Is Nothing Then Return Double.NaN
        Return DoubleVal(node.InnerText)
    End Function


    ''' <summary>
    ''' Gets the single value from a named node.  For example, <Min>0.0236</Min>
    ''' </summary>
    ''' <param name="base">The base node</param>
    ''' <param name="name">The name of the node</param>
    ''' <returns>The Single</returns>
    ''' <remarks>If base is Nothing, or if there is no such node, then Single.NaN is returned.</remarks>
    Public Shared Function SingleTextElement(base As XmlNode, name As String) As Single
        If base Is Nothing Then Return Single.NaN
        Dim node As XmlNode = base.SelectSingleNode(name)
        If node Is Nothing Then Return Single.NaN
        Return SingleVal(node.InnerText)
    End Function

    ''' <summary>
    ''' Gets the integer value from a named node.  For example, <Min>24</Min>
    ''' </summary>
    ''' <param name="base">The base node</param>
    ''' <param name="name">The name of the node</param>
    ''' <returns>The integer</returns>
    ''' <remarks>If base is Nothing, or if there is no such node, then Integer.MinValue is returned.</remarks>
    Public Shared Function IntegerTextElement(base As XmlNode, name As String) As Integer
        If base Is Nothing Then Return Integer.MinValue
        Dim node As XmlNode = base.SelectSingleNode(name)
        If node Is Nothing Then Return Integer.MinValue
        Return IntegerVal(node.InnerText)
    End Function

    ''' <summary>
    ''' Gets the text from a named node.  For example, <Name>YF3</Name>
    ''' </summary>
    ''' <param name="base">The base node</param>
    ''' <param name="name">The name of the node</param>
    ''' <returns>The text</returns>
    ''' <remarks>If base is Nothing, or there is no such node, 
    ''' then String.Empty is returned.</remarks>
    Public Shared Function StringTextElement(base As XmlNode, name As String) As String
        If base Is Nothing Then Return String.Empty
        Dim node As XmlNode = base.SelectSingleNode(name)
        If node Is Nothing Then Return String.Empty
        ' InnerText joins the text of all descendants, not only the element's direct text.
        Return node.InnerText
    End Function
#End Region
End Class
