' A terrain modification layer renamed in the layer tree (Text and Name set, as the tree's label
' edit does) and then saved keeps its shapes: they are stored under the group of the new name and
' come back with the terrain.
<Collection("GDAL")>
Public Class ModificationRenameTests

    <Theory>
    <InlineData("Triangle")>
    <InlineData("Rectangle")>
    Public Sub RenamedModificationLayerKeepsItsShapesAfterSaving(kind As String)
        Dim terrainFile As String = FlatTerrain()
        Dim terrain As New RasMapperLib.TerrainLayer("T", terrainFile)
        Dim mods As RasMapperLib.FeatureLayer
        If kind = "Triangle" Then
            Dim ramps As New RasMapperLib.TriangleElevationModificationLayer("Ramps")
            terrain.Modifications.Nodes.Insert(0, ramps)
            ramps.AddFeature(New RasMapperLib.Triangle(New RasMapperLib.PointM(10, 10), 4, 4))
            mods = ramps
        Else
            Dim pads As New RasMapperLib.RectangleElevationModificationLayer("Ramps")
            terrain.Modifications.Nodes.Insert(0, pads)
            pads.AddFeature(New RasMapperLib.RectangleFeature(New RasMapperLib.PointM(10, 10), 4, 4))
            mods = pads
        End If

        mods.Text = "Ramps 2"
        mods.Name = "Ramps 2"
        Assert.True(mods.Save())

        Dim reopened As New RasMapperLib.TerrainLayer("T", terrainFile)
        Dim readBack = Assert.IsAssignableFrom(Of RasMapperLib.FeatureLayer)(reopened.Modifications.AllModifiers.Single())
        Assert.Equal("Ramps 2", readBack.LayerName)
        Assert.Equal(1, readBack.FeatureCount)
    End Sub
End Class
