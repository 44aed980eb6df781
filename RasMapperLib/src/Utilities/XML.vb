Option Strict On
Option Explicit On

Imports System.IO
Imports System.Xml
Imports System.Xml.XPath
Imports Tags = Utility.Strings.XML.Tags
Imports Utility.Strings.XML

Namespace Utilities
Public MustInherit Class XML
    Protected Sub New()

    End Sub

    ''' <summary>Reduce a URI-formatted path to a file-path with backslashes.</summary>
    'Parameters:
    '  uri: A configuration-file-style URI or path-and-filename
    'Returns:
    '  path-and-filename with backslash separators, or empty string if not a URI
    'Remarks:
    '  unfortunately, the URI dialect <file://C:/blah/blah> annoyingly uses forward slashes
    Public Shared Function BaseURItoFilename(ByVal uri As String) As String
        If uri.StartsWith("file:///", StringComparison.Ordinal) Then
            Return uri.Substring(8).Replace("/", "\")
        Else
            Return ""
        End If
    End Function


    ''' <param name="value">Text string containing a numeric value.</param>
    ''' <remarks>If string does not contain a value, return NaN.</remarks>
    Public Shared Function DoubleVal(ByVal value As String) As Double
        ' Nothing equals "" in VB, so Nothing also yields NaN. Double.Parse follows the current
        ' culture's decimal separator.
        If value = "" Then
            Return Double.NaN
        Else
            Try
                Return Double.Parse(value)
            Catch ex As Exception
                Return Double.NaN
            End Try
        End If
    End Function
    Public Shared Function SingleVal(ByVal value As String, Optional ByVal defaultValue As Single = Single.NaN) As Single
        If value = "" Then
            Return defaultValue
        Else
            Try
                Return Single.Parse(value)
            Catch ex As Exception
                Return defaultValue
            End Try
        End If
    End Function

    Public Shared Function IntegerVal(ByVal value As String) As Integer
        If value = "" Then
            ' Integer.MinValue marks missing or unparseable input, so a stored -2147483648 reads
            ' the same as a failure.
            Return Integer.MinValue
        Else
            Try
                Return Integer.Parse(value)
            Catch ex As Exception
                Return Integer.MinValue
            End Try
        End If
    End Function
    Public Shared Function BooleanVal(ByVal value As String) As Boolean
        If value = "" Then
            Return False
        ElseIf Boolean.TryParse(value, BooleanVal) Then
            Return BooleanVal ' TryParse sets result
        Else
            Return False
        End If
    End Function
    Public Shared Function ByteVal(ByVal value As String) As Byte
        If value = "" Then
            ' Out-of-range text such as "256" or "-1" returns 0.
            Return 0
        Else
            Try
                Return Byte.Parse(value)
            Catch ex As Exception
                Return 0
            End Try
        End If
    End Function


    ''' <summary>Double Attribute.</summary>
    ''' <param name="xmlNode"> Node containing the element.</param>
    ''' <param name="attributeName">Name of the attribute to retrieve.</param>
    ''' <returns>Double value of attributeName or NaN.</returns>
    ''' <remarks>If value is not found, returns NaN.</remarks>
    Public Shared Function DoubleAttribute(ByVal xmlNode As IXPathNavigable, ByVal attributeName As String) As Double
        ' If Node not found, return NaN
        If xmlNode Is Nothing Then
            ' xmlNode must be an XmlElement; any other IXPathNavigable throws at the CType cast.
            Return Double.NaN
        Else
            ' If attribute not found, GetAttribute returns "", then DoubleVal returns NaN; else returns Double converted value.
            Return DoubleVal(CType(xmlNode, XmlElement).GetAttribute(attributeName))
        End If
    End Function
    Public Shared Function SingleAttribute(ByVal xmlNode As IXPathNavigable, ByVal attributeName As String, _
                                           Optional ByVal defaultValue As Single = Single.NaN) As Single
        ' If Node not found, return the default value
        If xmlNode Is Nothing Then
            Return defaultValue
        Else
            ' If attribute not found, GetAttribute returns "", then SingleVal returns the default value; else returns Single converted value.
            Return SingleVal(CType(xmlNode, XmlElement).GetAttribute(attributeName), defaultValue)
        End If
    End Function
    Public Shared Function IntegerAttribute(ByVal xmlNode As IXPathNavigable, ByVal attributeName As String, _
                                            Optional ByVal defaultValue As Integer = Integer.MinValue) As Integer
        ' If Node not found, return the default value
        If xmlNode Is Nothing Then
            Return defaultValue
        Else
            ' If attribute not found, GetAttribute returns "", then the default value is returned; else returns integer converted value.
            Dim s As String = CType(xmlNode, XmlElement).GetAttribute(attributeName)
            If s = "" Then
                Return defaultValue
            Else
                ' defaultValue covers only a missing node or empty attribute. Unparseable text
                ' returns Integer.MinValue.
                Return IntegerVal(s)
            End If
        End If
    End Function
    Public Shared Function LongAttribute(ByVal xmlNode As IXPathNavigable, ByVal attributeName As String, _
                                         Optional ByVal defaultValue As Long = Long.MinValue) As Long
        If xmlNode Is Nothing Then
            Return defaultValue
        Else
            Dim s As String = CType(xmlNode, XmlElement).GetAttribute(attributeName)
            If s = "" Then
                Return defaultValue
            Else
                Dim l As Long
                If Long.TryParse(s, l) Then
                    Return l
                Else
                    Return defaultValue
                End If
            End If
        End If
    End Function
    Public Shared Function StringAttribute(ByVal xmlNode As IXPathNavigable, ByVal attributeName As String, _
                                           Optional ByVal defaultValue As String = "") As String
        If xmlNode Is Nothing Then
            Return defaultValue
        Else
            Dim s As String = CType(xmlNode, XmlElement).GetAttribute(attributeName)
            ' An empty attribute and a missing one both give defaultValue.
            If s = "" Then s = defaultValue
            Return s
        End If
    End Function
    Public Shared Function BooleanAttribute(ByVal xmlNode As IXPathNavigable, ByVal attributeName As String, _
                                           Optional ByVal defaultValue As Boolean = False) As Boolean
        If xmlNode Is Nothing Then
            Return defaultValue
        Else
            Dim s As String = CType(xmlNode, XmlElement).GetAttribute(attributeName)
            If s = "" Then Return defaultValue
            Return BooleanVal(s)
        End If
    End Function
    Public Shared Function DateAttribute(ByVal xmlNode As IXPathNavigable, ByVal attributeName As String) As Date
        If xmlNode Is Nothing Then
            Return Date.MinValue
        Else
            ' DateValue keeps only the date part, so any time of day is dropped.
            Return DateValue(CType(xmlNode, XmlElement).GetAttribute(attributeName))
        End If
    End Function
    Public Shared Function ByteAttribute(ByVal xmlNode As IXPathNavigable, ByVal attributeName As String, _
                                         Optional ByVal defaultValue As Byte = 0) As Byte
        If xmlNode Is Nothing Then
            Return defaultValue
        Else
            ' defaultValue applies only when the node is Nothing. A missing or bad attribute gives
            ' 0.
            Return ByteVal(CType(xmlNode, XmlElement).GetAttribute(attributeName))
        End If
    End Function


    ''' <summary>Single Element.</summary>
    ''' <param name="doc">Xml Document containing the element.</param>
    ''' <param name="base">Node that is the parent of the element.</param>
    ''' <param name="name">A String containing the element tag.</param>
    ''' <param name="value"> A String containing the element value.</param>
    ''' <returns>An xml element is returned containing [base], if [value] is not empty.</returns>
    Public Shared Function AddTextElementSanitized(ByVal doc As XmlDocument, ByVal base As XmlNode, _
                                        ByVal name As String, ByVal value As String) As XmlElement
        name = SanitizeName(name)
        ' Escape turns < > & " ' into entities before InnerText is set. Readers get the escaped
        ' text back: a value "a&b" reads as "a&amp;b".
        value = SanitizeValue(value)
        Return AddTextElement(doc, base, name, value)
    End Function

    Public Shared Function SanitizeName(name As String) As String
        ' if name has a space, replace with underscore
        name = name.Replace(" ", "_")
        ' keep Xml-safe names
        name = New String((From ch In name Where XmlConvert.IsXmlChar(ch)).ToArray)
        name = name.Replace("'", "")
        name = name.Replace("""", "")
        Return name

    End Function

    ''' <summary>Single Element - not same as input to SanitizeName. We use underscored names in Xml.</summary>
    ''' <param name="name">Text containing xml Element name.</param>
    Public Shared Function UnsanitizeName(name As String) As String
        ' Every underscore becomes a space, including ones in the original name: "a_b" and "a b"
        ' both come back as "a b".
        name = name.Replace("_", " ")
        Return name

    End Function

    ''' <summary>Make sure value is XML-safe.</summary>
    Public Shared Function SanitizeValue(text As String) As String
        Return System.Security.SecurityElement.Escape(text)
    End Function
    Public Shared Function AddTextElement(ByVal doc As XmlDocument, ByVal base As XmlNode, _
                                        ByVal name As String, ByVal value As String) As XmlElement
        ' An empty or Nothing value creates no element and returns Nothing, which callers must
        ' handle.
        If value <> "" Then
            Dim p As System.Xml.XmlElement = doc.CreateElement(name)
            p.InnerText = value
            base.AppendChild(p)
            Return p
        Else
            Return Nothing
        End If
    End Function
    Public Shared Function AddTextElement(ByVal doc As XmlDocument, ByVal base As XmlNode, _
                                    ByVal prefix As String, ByVal name As String, _
                                    ByVal xmlns As String, ByVal value As String) As XmlElement
        If value <> "" Then
            Dim p As System.Xml.XmlElement = doc.CreateElement(prefix, name, xmlns)
            p.InnerText = value
            base.AppendChild(p)
            Return p
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>Change text value of an element or add the element if it is not present.</summary>
    ''' <param name="doc">XmlDocument containing node.</param>
    ''' <param name="base">XmlNode containing the named Element</param>
    ''' <param name="name">XmlElement name that is the tag of the element</param>
    ''' <param name="value">Text value to set to the Element's InnerText.</param>
    ''' <remarks>Does not work with XmlDeclaration tags or XmlAttribute properties.</remarks>
    Public Shared Sub SetTextElementText(ByVal doc As XmlDocument, ByVal base As XmlNode, ByVal name As String, ByVal value As String)
        ' An empty value leaves any existing element untouched rather than clearing it.
        If value <> "" Then
            ' If [prefix].[name] is present, update the value.
            Dim node As XmlElement = CType(base.SelectSingleNode(name), XmlElement)
            If node Is Nothing Then
                node = doc.CreateElement(name)
                base.AppendChild(node)
            End If
            node.InnerText = value
        End If
    End Sub

    Public Shared Function GetTextElementText(ByVal base As XmlNode, ByVal name As String) As String
        Dim node As XmlElement = CType(base.SelectSingleNode(name), XmlElement)
        If node IsNot Nothing Then
            Return node.InnerText
        Else
            Return ""
        End If
    End Function


    ''' <summary>Single Element Value.</summary>
    ''' <param name="base"> Node associated with the element.</param>
    ''' <param name="name"> A String containing the element name.</param>
    ''' <remarks>If the element is not found, or no value is stored in the element,
    '''   then this Function returns NaN.</remarks>
    Public Shared Function DoubleTextElement(ByVal base As XmlNode, ByVal name As String, _
                                              Optional nsmgr As XmlNamespaceManager = Nothing) As Double
        ' nsmgr is needed when name has prefixes. The other TextElement readers pass no manager,
        ' so prefixed names fail there.
        Dim node As XmlNode = base.SelectSingleNode(name, nsmgr)
        If node Is Nothing Then
            Return Double.NaN
        Else
            Return DoubleVal(node.InnerText)
        End If
    End Function
    Public Shared Function SingleTextElement(ByVal base As XmlNode, ByVal name As String) As Single
        Dim node As XmlNode = base.SelectSingleNode(name)
        If node Is Nothing Then
            Return Single.NaN
        Else
            Return SingleVal(node.InnerText, Single.NaN)
        End If
    End Function
    Public Shared Function BooleanTextElement(ByVal base As XmlNode, ByVal name As String) As Boolean
        Dim node As XmlNode = base.SelectSingleNode(name)
        If node Is Nothing Then
            Return False
        Else
            Return BooleanVal(node.InnerText)
        End If
    End Function
    Public Shared Function IntegerTextElement(ByVal base As XmlNode, ByVal name As String, _
                                               Optional defaultVal As Integer = Integer.MinValue) As Integer
        Dim node As XmlNode = base.SelectSingleNode(name)
        If node Is Nothing Then
            Return defaultVal
        Else
            ' defaultVal applies only when the element is missing. Empty or bad text gives
            ' Integer.MinValue.
            Return IntegerVal(node.InnerText)
        End If
    End Function
    Public Shared Function ElementExists(ByVal base As XmlNode, ByVal name As String) As Boolean
        Return (base.SelectSingleNode(name) IsNot Nothing)
    End Function

    Public Shared Function ByteTextElement(ByVal base As XmlNode, ByVal name As String, Optional defaultVal As Byte = 0) As Byte
        Dim node As XmlNode = base.SelectSingleNode(name)
        If node Is Nothing Then
            Return defaultVal
        Else
            Return ByteVal(node.InnerText)
        End If
    End Function
    ''' <summary>Convert the naming and cases of an enum to a number, if the named element is not present or the enumtype name is not present, returns integer min value.</summary>
    ''' <param name="base">An XmlNode showing the base or parent of the element to be converted.</param>
    ''' <param name="name">A string containing the name of the element.</param>
    ''' <param name="eType">A System.Type object naming the enum to which the naming should be matched.</param>
    Public Shared Function EnumTextElement(ByVal base As XmlNode, ByVal name As String, ByVal eType As Type, Optional defaultVal As Integer = Integer.MinValue) As Integer
        Dim node As XmlNode = base.SelectSingleNode(name)
        ' IsDefined matches member names case-sensitively. Numeric text such as "1" is not a
        ' defined name, so it returns defaultVal.
        If node Is Nothing OrElse Not [Enum].IsDefined(eType, node.InnerText) Then
            Return defaultVal
        Else
            Return CInt([Enum].Parse(eType, node.InnerText))
        End If
    End Function

    Public Shared Function StringTextElement(ByVal base As XmlNode, ByVal name As String) As String
        ' Only this reader tolerates a Nothing base.
        If base Is Nothing Then Return ""
        Dim node As XmlNode = base.SelectSingleNode(name)
        If node Is Nothing Then
            Return ""
        Else
            Return node.InnerText
        End If
    End Function


    ''' <summary>Gather xmlns information from an XMLDocument into an XmlNamespaceManager to use for XML selection.</summary>
    ''' <param name="doc">An XmlDocument that may contain xmlns attributes.</param>
    ''' <param name="dns">If an unnamed xmlns was found on the root element, dns will contain the namespace.</param>
    ''' <returns>An XmlNamespaceManager configured with the namespace(s) in the XmlDocument, or with a dns redefinition.</returns>
    ''' <remarks>The out variable "dns" is set to "dns" if there is a default namespace.</remarks>
    Public Shared Function MakeNameSpaceManager(ByVal doc As XmlDocument, ByRef dns As String) As XmlNamespaceManager
        Dim nsmgr As New XmlNamespaceManager(doc.NameTable)
        For Each xa As XmlAttribute In doc.DocumentElement.Attributes
            ' XPath treats unprefixed names as having no namespace, so a default xmlns registered
            ' under "" is not matched by queries. It is added again under prefix "dns" below.
            If xa.Name = "xmlns" Then nsmgr.AddNamespace("", xa.Value)
            ' Length > 6 skips a bare "xmlns:" with no prefix after it.
            If xa.Name.Length > 6 AndAlso xa.Name.Substring(0, 6) = "xmlns:" Then
                nsmgr.AddNamespace(xa.Name.Substring(6), xa.Value)
            End If
        Next
        If nsmgr.DefaultNamespace <> "" Then
            dns = "dns"
            nsmgr.AddNamespace(dns, nsmgr.DefaultNamespace)
        Else
            Dim root As XmlElement = doc.DocumentElement
            ' With no default namespace, dns takes the root's own prefix, or "" when the root is
            ' unqualified.
            dns = root.GetPrefixOfNamespace(root.NamespaceURI)
        End If
        ' Example: "dns" becomes "dns:", so callers can build "dns:Name" queries. An empty dns
        ' stays "".
        If dns.Length > 0 Then dns &= ":"
        Return nsmgr
    End Function
    Public Shared Function StripPrefix(ByVal name As String) As String
        ' Only the text after the first colon is kept: "a:b:c" gives "b:c".
        Dim i As Integer = name.IndexOf(":")
        If i > -1 Then
            Return name.Substring(i + 1)
        Else
            Return name
        End If
    End Function
    Public Shared Function FormattedXML(ByVal xmlText As String) As String
        Dim sw As New StringWriter()
        Dim tx As New XmlFragmentWriter(sw)
        tx.Formatting = Formatting.Indented
        ' Two-space indentation. LoadXml throws XmlException on malformed text.
        tx.Indentation = 2
        Dim doc As New XmlDocument
        doc.LoadXml(xmlText)
        doc.Save(tx)
        Return sw.ToString
    End Function
    ''' <summary>
    ''' xmlText is ByRef but not modified.
    ''' </summary>
    Public Shared Function PrettyXML(ByRef xmlText As String) As String
        Return FormattedXML(xmlText)
    End Function

    ''' <summary>A subclass so that the file-header will not be written into the fragment, used by PrettyXML.</summary>
    Private Class XmlFragmentWriter
        Inherits XmlTextWriter

        Public Sub New(sw As StringWriter)
            MyBase.New(sw)
        End Sub
        ''' <summary>
        ''' Suppresses the declaration WriteStartDocument would emit, so the output begins at the
        ''' root element.
        ''' </summary>
        Public Overrides Sub WriteStartDocument()
            ' Leave it out!!!
        End Sub
    End Class


End Class
End Namespace
