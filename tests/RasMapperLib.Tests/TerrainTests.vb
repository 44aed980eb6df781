' A terrain made from an elevation raster (as RasProcess CreateTerrain makes it), then
' queried: elevations at points, a profile, and an export of the whole terrain to one GeoTIFF.
<Collection("GDAL")>
Public Class TerrainTests

    ''' <summary>
    ''' The terrain is built from the 20 x 20 GeoTIFF where column c holds c + 1, so each queried
    ''' value can be predicted from its x alone.
    ''' </summary>
    <Fact>
    Public Sub TerrainFromGeoTiffGivesPointElevationsProfileAndExport()
        Dim dir As String = NewFolder()
        Dim hdf As String = CreateTerrain(dir, "T", New List(Of String) From {WriteElevationTiff(dir)})
        Dim terrain As New RasMapperLib.TerrainLayer("T", hdf)

        ' Cell centres: column c (x = c + 0.5) holds c + 1.
        Dim z = terrain.ComputePointElevations(New RasMapperLib.PointMs From {New RasMapperLib.PointM(10.5, 5.5), New RasMapperLib.PointM(0.5, 19.5), New RasMapperLib.PointM(50, 50)})
        ' (10.5, 5.5) lies in column 10, giving 11. (0.5, 19.5) lies in column 0, giving 1. (50,
        ' 50) is outside 0..20, so it gets NoData.
        Assert.Equal(11.0F, z(0))
        Assert.Equal(1.0F, z(1))
        Assert.Equal(RasMapperLib.TerrainLayer.NoData, z(2))

        Dim line As New RasMapperLib.Polyline(New RasMapperLib.PointMs From {New RasMapperLib.PointM(0.5, 10.5), New RasMapperLib.PointM(19.5, 10.5)})
        Dim profile = terrain.ComputeProfile(line)
        ' The line at y = 10.5 runs through columns 0 to 19, so elevations run from 1 to 20.
        ' Stations are measured from the line's start, so they run from 0 to 19.
        Assert.Equal(1.0F, profile.Min(Function(p) p.Y))
        Assert.Equal(20.0F, profile.Max(Function(p) p.Y))
        Assert.Equal(0.0, profile.First().X, 6)
        Assert.Equal(19.0, profile.Last().X, 6)

        Dim tif As String = Path.Combine(dir, "export.tif")
        terrain.ExportResampleToSingleFile(tif, 1.0)
        Using gr As New Geospatial.GDALAssist.GDALRaster(tif)
            Assert.Equal(20, gr.PixelsWide)
            ' The geotransform gives the origin x 0, a pixel width of 1, a top edge at y 20 and a
            ' height of -1, so rows run north to south.
            Assert.Equal(New Double() {0, 1, 0, 20, 0, -1}, gr.GetGeoTransform())
            Dim values As Single() = Nothing
            gr.ReadBand(1, values)
            ' The index is row 14 * 20 + column 10. Column 10 holds 11 in every row.
            Assert.Equal(11.0F, values(14 * 20 + 10))
        End Using
    End Sub

    <Fact>
    Public Sub FirstSourceWinsWhereSourcesOverlapAndTheOtherFillsTheRest()
        Dim dir As String = NewFolder()
        Dim first As String = WriteTiff(Path.Combine(dir, "first.tif"), 0, 10, 10, 10, Function(r, c) 100)
        Dim second As String = WriteTiff(Path.Combine(dir, "second.tif"), 0, 20, 20, 20, Function(r, c) 50)
        Dim terrain As New RasMapperLib.TerrainLayer("T", CreateTerrain(dir, "T", New List(Of String) From {first, second}))

        ' (4.5, 4.5) lies in both sources and must take first.tif's 100. The other two points lie
        ' only in second.tif and take 50.
        Dim z = terrain.ComputePointElevations(New RasMapperLib.PointMs From {New RasMapperLib.PointM(4.5, 4.5), New RasMapperLib.PointM(15.5, 15.5), New RasMapperLib.PointM(4.5, 15.5)})

        Assert.Equal(New Single() {100, 50, 50}, z)
    End Sub

    <Fact>
    Public Sub AnExistingTerrainIsKeptUnlessOverwriteIsAsked()
        Dim dir As String = NewFolder()
        Dim hdf As String = CreateTerrain(dir, "T", New List(Of String) From {WriteElevationTiff(dir)})
        ' The second run uses the same folder, name and source as the first, so it targets the
        ' existing T.hdf. Its last-write time is recorded to show it is not rewritten.
        Dim written As Date = File.GetLastWriteTimeUtc(hdf)
        Dim again As New RasMapperLib.TerrainComputable(New TiffAssist.TiffMetadata(Of Single)(-9999.0F), True, Nothing,
                                                        New List(Of String) From {Path.Combine(dir, "dem.tif")}, dir, "T", Single.NaN, False, False, False)
        again.Run(CType(Nothing, Global.Utility.Progress.ProgressReporter))
        Assert.False(again.Succeeded)
        ' An unchanged write time shows the failed run left the existing terrain file untouched.
        Assert.Equal(written, File.GetLastWriteTimeUtc(hdf))
    End Sub
End Class
