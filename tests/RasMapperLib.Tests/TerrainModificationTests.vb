' Terrain modifications: a modification layer under a terrain is saved in the terrain's own file,
' comes back with the terrain (TerrainLayer.Modifications) and is rasterized onto the terrain.
<Collection("GDAL")>
Public Class TerrainModificationTests

    <Fact>
    Public Sub RectangleModificationSavedInTheTerrainFileRaisesTheResampledTerrain()
        Dim terrainFile As String = FlatTerrain()

        Dim terrain As New RasMapperLib.TerrainLayer("T", terrainFile)
        Dim pads As New RasMapperLib.RectangleElevationModificationLayer("Pads")
        terrain.Modifications.Nodes.Insert(0, pads)
        pads.AddFeature(New RasMapperLib.RectangleFeature(New RasMapperLib.PointM(10, 10), 4, 4))
        pads.SetElevationModificationValue(0, 10.0F)
        pads.SetElevationModificationType(0, RasMapperLib.ElevationModificationType.TakeHigher)
        Assert.True(pads.Save())

        Dim reopened As New RasMapperLib.TerrainLayer("T", terrainFile)
        Dim readBack = Assert.IsType(Of RasMapperLib.RectangleElevationModificationLayer)(reopened.Modifications.AllModifiers.Single())
        Assert.Equal(RasMapperLib.ElevationModificationType.TakeHigher, readBack.GetElevationModificationType(0))
        ' 20 x 20 cells of size 1: the 4 x 4 pad centred on (10, 10) covers 16 cell centres.
        Dim raster As New RasMapperLib.RasterM(20, 20, New RasMapperLib.Extent(20, 0, 20, 0))
        Dim values(399) As Single
        Assert.True(reopened.Resample(raster, values))
        Assert.Equal(10.0F, values(raster.CellIndex(10, 10)))
        Assert.Equal(5.0F, values(raster.CellIndex(0, 0)))
        Assert.Equal(16, values.Count(Function(v) v = 10.0F))
        Dim line As New RasMapperLib.Polyline(New RasMapperLib.PointMs From {New RasMapperLib.PointM(0.5, 10.5), New RasMapperLib.PointM(19.5, 10.5)})
        Assert.Equal(10.0F, reopened.ComputeProfile(line).Max(Function(p) p.Y))
        Assert.Equal(5.0F, reopened.ComputeProfile(line, Single.NaN, False).Max(Function(p) p.Y))
    End Sub

    <Fact>
    Public Sub CircleModificationRaisesTheProfileAlongTheWholeChordItCuts()
        Dim terrainFile As String = FlatTerrain()

        Dim terrain As New RasMapperLib.TerrainLayer("T", terrainFile)
        Dim mounds As New RasMapperLib.EllipseElevationModificationLayer("Mounds")
        terrain.Modifications.Nodes.Insert(0, mounds)
        mounds.AddFeature(New RasMapperLib.Ellipse(New RasMapperLib.PointM(10, 10), 3))
        mounds.SetElevationModificationValue(0, 10.0F)
        mounds.SetElevationModificationType(0, RasMapperLib.ElevationModificationType.TakeHigher)

        ' The line y = 10.5 from x = 0.5 crosses the circle of radius 3 at x = 10 -/+ sqrt(8.75),
        ' that is at stations 9.5 -/+ 2.958.
        Dim line As New RasMapperLib.Polyline(New RasMapperLib.PointMs From {New RasMapperLib.PointM(0.5, 10.5), New RasMapperLib.PointM(19.5, 10.5)})
        Dim raised = terrain.ComputeProfile(line).Where(Function(p) p.Y = 10.0F).Select(Function(p) p.X).ToList()
        Assert.NotEmpty(raised)
        Assert.Equal(6.542, raised.Min(), 2)
        Assert.Equal(12.458, raised.Max(), 2)
    End Sub

    <Fact>
    Public Sub RotatedEllipseAndHalfEllipseMeetTheirShapeWhereTheyAreDrawn()
        ' Radii 10 and 2 turned a quarter: the shape runs from y = 0 to y = 20 and x = 8 to 12.
        Dim turned As New RasMapperLib.Ellipse(New RasMapperLib.PointM(10, 10), 10, 2, 90)
        Assert.True(turned.Intersects(New RasMapperLib.Extent(11, 9, 19, 17)))
        Assert.False(turned.Intersects(New RasMapperLib.Extent(19, 15, 11, 9)))

        ' The top half of the same radii turned 45 degrees is drawn turned clockwise, so its cut
        ' runs through the centre along (1, -1). The point (11, 7) lies on the cut-off side,
        ' sqrt(2) from the cut, and 3 from the cut unturned.
        Dim half As New RasMapperLib.Ellipse(New RasMapperLib.PointM(10, 10), 10, 2, 45, RasMapperLib.EllipseSection.Top)
        Assert.False(half.Contains(New RasMapperLib.PointM(11, 7)))
        Assert.Equal(Math.Sqrt(2), half.PerimeterDistanceToPoint(New RasMapperLib.PointM(11, 7)), 3)
    End Sub
End Class
