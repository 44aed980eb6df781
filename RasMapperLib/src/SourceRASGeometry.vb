' Exposes a RAS geometry file as a map source whose features come from GML text produced by the
' shared COM object. The constructor stores the filename and extent that Description and Extent
' report. ImportFeatures parses the GML once, then for each group adds a child layer backed by a
' GML source over the same parsed document. XML load and save do nothing.
Imports System.Xml

Public Class SourceRASGeometry
    Implements ISource
    Private _geomFilename As String
    Private _extent As Extent

    Public Sub New(ByVal geomFilename As String, ByVal extent As Extent)
        _geomFilename = geomFilename
        _extent = extent
    End Sub

    Public Function Name() As String Implements ISource.Name
        Name = "RAS Geometry"
    End Function

    Public Function Description() As String Implements ISource.Description
        Description = Name() & " [" & _geomFilename & "]"
    End Function

    Public Function Extent() As Extent Implements ISource.Extent
        Extent = _extent
    End Function

    Public Sub XMLLoad(ByVal sourceElement As XmlElement) Implements ISource.XMLLoad
        'No XML Load yet
    End Sub

    Public Function XMLSaveSource() As Boolean Implements ISource.XMLSaveSource
        XMLSaveSource = False
    End Function

    Public Sub XMLSave(ByVal sourceElement As XmlElement) Implements ISource.XMLSave
        ' Nothing
    End Sub

    Public Function ImportFeatures(ByVal layer As Layer, ByVal sourceID As Integer) As Integer Implements ISource.ImportFeatures
        ' Import only runs when the shared COM object exists; otherwise no layers are added.
        If SharedData.RasMapperCom Is Nothing = False Then
            Dim GMLTxt As String = ""
            SharedData.RasMapperCom.GetGML(_geomFilename, GMLTxt)
            Dim xdoc As New XmlDocument
            ' LoadXml throws if GetGML returns text that is not well-formed XML.
            xdoc.LoadXml(GMLTxt)

            Dim groupnames As List(Of String) = SourceGML.GetGroupnames(xdoc)

            'Loop through each group and add a layer to the map.
            For Each GroupName As String In groupnames
                ' A layer "Geometry" with group "Rivers" yields "Geometry\Rivers".
                Dim glayer As New Layer(layer.Name & "\" & GroupName)

                'Add the GML reading layer.
                glayer.AddSource(New SourceGML(xdoc, GroupName))

                'Add the layer to the maps layer table.
                SharedData.RasMapper.Plot.LayerAdd(glayer, False, True, True)
            Next
        End If
    End Function
End Class
