' Reads a typed attribute from an XML element, returning the caller's fallback when the attribute
' is missing or its text fails to parse.
Option Strict On
Option Explicit On

Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports System.Xml.Linq

Module XElementExtensions

  <Extension()>
  Function GetAttribute(el As XElement, attrName As String, fallbackValue As Boolean) As Boolean
    Dim attr = el.Attribute(attrName)
    If attr Is Nothing Then Return fallbackValue
    ' TryParse resets result to the type's default on failure, which is why the fallback is
    ' assigned again afterward.
    Dim result As Boolean = fallbackValue
    If Not Boolean.TryParse(attr.Value, result) Then result = fallbackValue
    Return result
  End Function

  <Extension()>
  Function GetAttribute(el As XElement, attrName As String, fallbackValue As Integer) As Integer
    Dim attr = el.Attribute(attrName)
    If attr Is Nothing Then Return fallbackValue
    Dim result As Integer = fallbackValue
    If Not Integer.TryParse(attr.Value, result) Then result = fallbackValue
    Return result
  End Function

  <Extension()>
  Function GetAttribute(el As XElement, attrName As String, fallbackValue As Single) As Single
    Dim attr = el.Attribute(attrName)
    If attr Is Nothing Then Return fallbackValue
    ' Thousands separators are also accepted, so "1,234.5" reads as 1234.5.
    Dim result As Single = fallbackValue
    ' Values are parsed with the invariant culture, so the decimal separator read does not depend
    ' on the machine's settings.
    If Not Single.TryParse(attr.Value, NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, result) Then result = fallbackValue
    Return result
  End Function

End Module
