Imports System.Xml

' A .rasmap naming a terrain and a shapefile layer is opened by the main window the way
' RASMapperCom.LoadRasMap opens it (LoadRASMapFile: each group through Layer.LoadLayersNew) and
' written back by File > Save (SaveRASMapFile: each layer's XMLSave); layers are made from files as
' Tools > Add Map Layers does (Layer.FromFiles).
<Collection("GDAL")>
Public Class LayerFileTests

    ''' <summary>
    ''' The terrain and shapefile are written into a fresh folder first, so the relative Filename
    ''' attributes in the .rasmap resolve to files that exist when the project is loaded.
    ''' </summary>
    <Fact>
    Public Sub RasmapWithTerrainAndShapefileLoadsAndSavesAgain()
        Dim dir As String = NewFolder()
        CreateTerrain(dir, "Terrain", New List(Of String) From {WriteElevationTiff(dir)})
        WritePointShapefile(dir)
        Dim rasmap As String = Path.Combine(dir, "Project.rasmap")
        ' The Filename values are relative to the .rasmap's folder. Later assertions require that
        ' they resolve against dir on load and stay relative on save.
        Dim original As String = "<RASMapper><Version>2.0.0</Version>" &
            "<MapLayers><Layer Name=""Gauges"" Type=""PointFeatureLayer"" Checked=""True"" Filename="".\Gauges.shp"" /></MapLayers>" &
            "<Terrains><Layer Name=""Terrain"" Type=""TerrainLayer"" Checked=""True"" Filename="".\Terrain.hdf"" /></Terrains>" &
            "</RASMapper>"
        File.WriteAllText(rasmap, original)

        ' SharedData is shared across tests, so the Finally block clears RasMapFilename and
        ' RasMapper; otherwise later tests in the GDAL collection would see this project.
        RasMapperLib.SharedData.RasMapFilename = rasmap
        Dim mapper As New RasMapperLib.RASMapper()
        Try
            mapper.LoadRASMapFile(RasMapperLib.SharedData.RasMapDoc, rasmap)

            Dim gauges = Assert.IsType(Of RasMapperLib.PointFeatureLayer)(mapper.MapLayersGroup.Nodes.Cast(Of Object).Single())
            ' GetFullPath normalises the ".\" form, so the comparison holds whether SourceFilename
            ' is kept relative or absolute.
            Assert.Equal(Path.Combine(dir, "Gauges.shp"), Path.GetFullPath(gauges.SourceFilename))
            Assert.Equal(2, gauges.FeatureCount())
            Dim terrain = Assert.IsType(Of RasMapperLib.TerrainLayer)(mapper.TerrainsGroup.Nodes.Cast(Of Object).Single())
            Assert.Equal("Terrain", terrain.Name)
            Assert.True(terrain.Checked)
            ' The source GeoTIFF spans x from 0 to 20, so the terrain's extent must end at 20.
            Assert.Equal(20.0, terrain.Extent.MaxX, 6)

            mapper.SaveRASMapFile()
        Finally
            mapper.Dispose()
            RasMapperLib.SharedData.RasMapper = Nothing
            RasMapperLib.SharedData.RasMapFilename = ""
        End Try

        ' Saving must leave the previous text in Project.rasmap.backup, byte for byte as written
        ' above, while Project.rasmap itself is rewritten.
        Assert.Equal(original, File.ReadAllText(rasmap & ".backup"))
        Dim back As New XmlDocument()
        back.Load(rasmap)
        Assert.Equal("2.0.0", back.SelectSingleNode("RASMapper/Version").InnerText)
        Dim t As XmlElement = back.SelectSingleNode("RASMapper/Terrains/Layer")
        Assert.Equal("TerrainLayer", t.GetAttribute("Type"))
        Assert.Equal("Terrain.hdf", Path.GetFileName(t.GetAttribute("Filename")))
        ' The terrain path must be written back relative, so the project still opens after its
        ' folder is moved.
        Assert.False(Path.IsPathRooted(t.GetAttribute("Filename")))
        Dim g As XmlElement = back.SelectSingleNode("RASMapper/MapLayers/Layer")
        Assert.Equal("PointFeatureLayer", g.GetAttribute("Type"))
        Assert.Equal("Gauges", g.GetAttribute("Name"))
    End Sub

    <Fact>
    Public Sub FromFilesMakesARasterLayerAndAShapefileLayer()
        Dim dir As String = NewFolder()
        Dim tif As String = WriteElevationTiff(dir)
        Dim shp As String = WritePointShapefile(dir)

        ' The returned layers follow the input order: the GeoTIFF first and the shapefile second.
        Dim layers = RasMapperLib.Layer.FromFiles({tif, shp})

        Assert.Equal(2, layers.Count)
        Dim raster = Assert.IsType(Of RasMapperLib.InterpolatedLayer)(layers(0))
        ' The layer name is the raster's file name without its extension, so dem.tif gives "dem".
        Assert.Equal("dem", raster.Name)
        Assert.Equal(20.0, raster.Extent.MaxY, 6)
        Dim points = Assert.IsType(Of RasMapperLib.PointFeatureLayer)(layers(1))
        Assert.Equal(2, points.FeatureCount())
        ' Feature(1) is the second gauge added by WritePointShapefile, at (12.5, 7).
        Dim p = CType(points.Feature(1), RasMapperLib.Point)
        Assert.Equal(12.5, p.X, 6)
    End Sub

    <Fact>
    Public Sub AnUnknownLayerTypeIsWrittenBackAsItWasRead()
        Dim doc As New XmlDocument()
        ' The unrecognised type carries a nested child Layer, and the round trip must keep that
        ' child as well as every attribute.
        doc.LoadXml("<MapLayers><Layer Name=""Later"" Type=""NotYetKnownLayer"" Checked=""True"" Filename=""./a.xyz""><Layer Name=""Child"" Type=""Other"" /></Layer></MapLayers>")

        Dim lyr = Assert.IsType(Of RasMapperLib.UnknownLayer)(RasMapperLib.Layer.LoadLayersNew(doc.DocumentElement).Single())
        Dim saved As XmlElement = lyr.XMLSave(New XmlDocument(), True)

        ' Comparing OuterXml requires the element, its attribute order and its children to be
        ' reproduced exactly, not just their values.
        Assert.Equal(doc.DocumentElement.FirstChild.OuterXml, saved.OuterXml)
    End Sub
End Class
