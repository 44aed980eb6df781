' A new polygon layer made as the Features group's "Create New Layer" > "Polygon Layer"
' makes it (RASMapper.AddNewFeatureLayer, which starts editing), features pasted and undone/redone
' through its editor, saved by "Stop Editing" and read back, then exported to KML as "Save
' Features to KML" does (through a temporary shapefile).
<Collection("GDAL")>
Public Class FeatureLayerJobTests

    ''' <summary>
    ''' Builds an axis-aligned square with its corners in order from (x, y). For example,
    ''' Square(500200, 4000000, 50) has an area of 50 * 50 = 2500, which the read-back check expects
    ''' of the second feature.
    ''' </summary>
    Private Shared Function Square(x As Double, y As Double, size As Double) As RasMapperLib.Polygon
        Return New RasMapperLib.Polygon(New RasMapperLib.PointMs({x, x + size, x + size, x}, {y, y, y + size, y + size}))
    End Function

    <Fact>
    Public Sub NewPolygonLayerIsEditedSavedReadBackAndExportedToKml()
        Dim dir As String = NewFolder()
        RasMapperLib.SharedData.RasMapFilename = Path.Combine(dir, "Project.rasmap")
        ' The KML check below depends on this UTM 15N projection. Easting 500000 lies on its
        ' central meridian, so the first coordinate comes out as longitude -93. Northing 4000000
        ' gives latitude of about 36.14.
        RasMapperLib.SharedData.SRSFilename = WriteProjection(dir)
        Dim mapper As New RasMapperLib.RASMapper()
        RasMapperLib.SharedData.RasMapper = mapper
        Try
            Dim layer = mapper.AddNewFeatureLayer(Of RasMapperLib.Polygon)("Areas", True, "Features")
            Assert.IsType(Of RasMapperLib.PolygonFeatureLayer)(layer)
            Dim editor = layer.FeatureEditor
            Assert.NotNull(editor)

            ' CopiedFeatures is shared static state, so it is cleared first; otherwise features
            ' left by another test would be pasted too and the count of 2 would fail.
            RasMapperLib.SharedData.CopiedFeatures.Clear()
            RasMapperLib.SharedData.CopiedFeatures.Add(Square(500000, 4000000, 100))
            RasMapperLib.SharedData.CopiedFeatures.Add(Square(500200, 4000000, 50))
            editor.PasteFeaturesFromSharedData()
            Assert.Equal(2, layer.FeatureCount())

            ' One undo removes the whole paste (2 to 0 features), and one redo restores both.
            Assert.True(editor.TryUndo())
            Assert.Equal(0, layer.FeatureCount())
            Assert.True(editor.TryRedo())
            Assert.Equal(2, layer.FeatureCount())

            ' The layer file exists only after both calls, StopEditing(True) followed by
            ' AfterStoppedEditing.
            layer.StopEditing(True)
            layer.AfterStoppedEditing()
            Assert.True(File.Exists(layer.SourceFilename))

            Dim back = Assert.IsType(Of RasMapperLib.PolygonFeatureLayer)(RasMapperLib.Layer.FromFiles({layer.SourceFilename}).Single())
            Assert.Equal(2, back.FeatureCount())
            ' Index 1 is the 50 x 50 square. Abs keeps the check independent of the ring's winding
            ' sign.
            Dim p = CType(back.Feature(1), RasMapperLib.Polygon)
            Assert.Equal(2500.0, Math.Abs(p.Area), 3)

            Dim kml As String = Path.Combine(dir, "Areas.kml")
            ' The export method is a non-public instance member, so it is reached by reflection
            ' and run on the layer read back from disk.
            GetType(RasMapperLib.FeatureLayer).GetMethod("ExportAsKML_FromSHP", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(back, {kml})
            Dim text As String = File.ReadAllText(kml)
            Assert.Equal(2, System.Text.RegularExpressions.Regex.Matches(text, "<Polygon").Count)
            Assert.Contains("<coordinates>-93,36.14", text)
            Assert.False(File.Exists(kml & ".tmp.shp"))
        Finally
            ' These shared settings are reset even when an assertion fails, so later tests in the
            ' collection start without this mapper.
            RasMapperLib.SharedData.RasMapper = Nothing
            RasMapperLib.SharedData.RasMapFilename = ""
            RasMapperLib.SharedData.SRSFilename = ""
        End Try
    End Sub

    ' LayerProperties > Features > "Import Features" appends another shapefile's features
    ' (ShapefileStorage.LoadFeatureLayerShell, FeatureLayer.AppendFeatureTable) to a layer in edit
    ' mode; ImportShapefileFeatures then lists a display column through GetValuesFromColumn.
    <Fact>
    Public Sub FeaturesImportedFromAnotherShapefileKeepTheirNames()
        Dim dir As String = NewFolder()
        RasMapperLib.SharedData.RasMapFilename = Path.Combine(dir, "Project.rasmap")
        Dim mapper As New RasMapperLib.RASMapper()
        RasMapperLib.SharedData.RasMapper = mapper
        Try
            Dim source = mapper.AddNewFeatureLayer(Of RasMapperLib.Polygon)("Ponds", True, "Features")
            source.AddFeature(Square(0, 0, 10))
            source.SetFeatureName(0, "North Pond")
            source.AddFeature(Square(20, 0, 10))
            source.SetFeatureName(1, "South Pond")
            source.StopEditing(True)
            source.AfterStoppedEditing()

            Dim target = mapper.AddNewFeatureLayer(Of RasMapperLib.Polygon)("Water", True, "Features")
            ' The other layer's saved file is loaded as a shell and its table appended; the names
            ' then come back in the source's order.
            target.AppendFeatureTable(RasMapperLib.ShapefileStorage.LoadFeatureLayerShell(source.SourceFilename))

            Assert.Equal(2, target.FeatureCount())
            Assert.Equal({"North Pond", "South Pond"}, target.GetValuesFromColumn("Name").Cast(Of String)())
        Finally
            RasMapperLib.SharedData.RasMapper = Nothing
            RasMapperLib.SharedData.RasMapFilename = ""
        End Try
    End Sub
End Class
