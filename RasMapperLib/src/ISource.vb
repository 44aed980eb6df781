' Declares what a feature source provides: a name, a description and an extent, loading from and
' saving to XML elements, and importing features into a layer under a given source ID.
Imports System.Xml
Public Interface ISource
    Function Name() As String
    Function Description() As String
    Function Extent() As Extent
    Sub XMLLoad(sourceElement As XmlElement)
    Function XMLSaveSource() As Boolean
    Sub XMLSave(sourceElement As XmlElement)
    Function ImportFeatures(layer As FeatureLayer, sourceID As Integer) As Integer
End Interface
