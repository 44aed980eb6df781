Public Class RasterMapDefinition

    'Give the map a name
    Public RasterName As String = ""

    ' Which results
    Public Result As RasMapperLib.RASResults

    ' Which Map
    Public MapType As Mapping.MapTypes

    ' Which profile
    Public ProfileIndex As Integer

    ' What about static stuff
    Public DynamicBehavoir As RasterMapBehavior


    ''' <summary>
    ''' This builds "name = plan | layer | profile | behavior", using the same separator as the
    ''' dialog label.
    ''' </summary>
    Public Function RasterInfo() As String

        Dim sAndJoin As String = " | "
        Dim rasterInfoText As String = ""

        rasterInfoText = RasterName & " = "
        rasterInfoText &= Result.PlanShortID & sAndJoin
        rasterInfoText &= MapType.DefaultLayerName & sAndJoin
        ' ProfileIndex may be Int32.MaxValue or MinValue for Max and Min, and it is passed on
        ' unchanged.
        rasterInfoText &= Result.ProfileName(ProfileIndex) & sAndJoin
        rasterInfoText &= BehavoirType()

        Return rasterInfoText

    End Function

    ''' <summary>
    ''' Writes one "RasterMap" element per definition under the layer's node: its name, the
    ''' results file (relative to the project), the map type, the profile and the behavior.
    ''' </summary>
    Public Shared Sub XMLSaveAll(definitions As IEnumerable(Of RasterMapDefinition), doc As System.Xml.XmlDocument, parent As System.Xml.XmlElement)
        If definitions Is Nothing Then Return
        For Each def In definitions
            Dim el As System.Xml.XmlElement = doc.CreateElement("RasterMap")
            parent.AppendChild(el)
            el.SetAttribute("Name", def.RasterName)
            If def.Result IsNot Nothing Then el.SetAttribute("Results", Utilities.Path.MakeRelative(def.Result.SourceFilename, SharedData.RasMapFilename))
            If def.MapType IsNot Nothing Then el.SetAttribute("MapType", def.MapType.XMLName)
            el.SetAttribute("ProfileIndex", def.ProfileIndex.ToString)
            el.SetAttribute("Behavior", def.DynamicBehavoir.ToString)
        Next
    End Sub

    ''' <summary>
    ''' Reads the definitions XMLSaveAll wrote. The results are looked up among the results loaded
    ''' in the main window; a definition whose results are not loaded is left out.
    ''' </summary>
    Public Shared Function XMLLoadAll(parent As System.Xml.XmlElement) As List(Of RasterMapDefinition)
        Dim defs As New List(Of RasterMapDefinition)
        For Each el As System.Xml.XmlElement In parent.SelectNodes("RasterMap")
            Dim resultsFilename As String = Utilities.Path.MakeAbsolute(el.GetAttribute("Results"), SharedData.RasMapFilename)
            Dim res As RASResults = SharedData.RasMapper?.ResultsGroup.FindResult(resultsFilename)
            If res Is Nothing Then Continue For
            Dim def As New RasterMapDefinition
            def.RasterName = el.GetAttribute("Name")
            def.Result = res
            def.MapType = Mapping.MapTypes.LoadFromXMLName(el.GetAttribute("MapType"))
            Integer.TryParse(el.GetAttribute("ProfileIndex"), def.ProfileIndex)
            [Enum].TryParse(el.GetAttribute("Behavior"), def.DynamicBehavoir)
            defs.Add(def)
        Next
        Return defs
    End Function

    'Used to create names of layers
    Private Function BehavoirType() As String

        If DynamicBehavoir = RasterMapBehavior.Dynamic Then
            Return RasterCalculatorLayerBuilder.sDYNAMIC
        ElseIf DynamicBehavoir = RasterMapBehavior.Fixed Then
            Return RasterCalculatorLayerBuilder.sSTATIC
        ElseIf DynamicBehavoir = RasterMapBehavior.DynamicLag Then
            Return RasterCalculatorLayerBuilder.sDYNAMICLAG
        End If

        ' This is returned when DynamicBehavoir matches none of the three behaviors.
        Return "NONE"

    End Function


End Class
