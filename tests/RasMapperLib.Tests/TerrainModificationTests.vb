' Terrain modifications: a modification layer under a terrain is saved in the terrain's own file,
' comes back with the terrain (TerrainLayer.Modifications) and is rasterized onto the terrain.
<Collection("GDAL")>
Public Class TerrainModificationTests

    <Fact>
    Public Sub RectangleModificationSavedInTheTerrainFileRaisesTheResampledTerrain()
        Dim dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
        Dim asc As String = Path.Combine(dir, "ground.asc")
        Dim lines As New List(Of String) From {"ncols 20", "nrows 20", "xllcorner 0", "yllcorner 0", "cellsize 1", "NODATA_value -9999"}
        lines.AddRange(Enumerable.Repeat(String.Join(" ", Enumerable.Repeat("5", 20)), 20))
        File.WriteAllLines(asc, lines)
        ' Saved here without an edit session, so the layer must not reload itself from the file it writes.
        RasMapperLib.SharedData.ListenForSourceFileChanges = False
        Dim create As New RasMapperLib.TerrainComputable(New TiffAssist.TiffMetadata(Of Single)(-9999), False, Nothing,
                                                         New List(Of String) From {asc}, dir, "T", Single.NaN, False, True, False)
        create.Run(CType(Nothing, Global.Utility.Progress.ProgressReporter))
        Assert.True(create.Succeeded)

        Dim terrain As New RasMapperLib.TerrainLayer("T", create.TerrainFilename)
        Dim pads As New RasMapperLib.RectangleElevationModificationLayer("Pads")
        terrain.Modifications.Nodes.Insert(0, pads)
        pads.AddFeature(New RasMapperLib.RectangleFeature(New RasMapperLib.PointM(10, 10), 4, 4))
        pads.SetElevationModificationValue(0, 10.0F)
        pads.SetElevationModificationType(0, RasMapperLib.ElevationModificationType.TakeHigher)
        Assert.True(pads.Save())

        Dim reopened As New RasMapperLib.TerrainLayer("T", create.TerrainFilename)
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
End Class
