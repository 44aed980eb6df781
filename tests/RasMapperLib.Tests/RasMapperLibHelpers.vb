''' <summary>Inputs of the RasMapperLib tests only, made with the project's own writers.</summary>
Public Module RasMapperLibHelpers

    ''' <summary>A 20 x 20 GeoTIFF, cells of 1 from (0, 0) to (20, 20), elevation = column + 1.</summary>
    Public Function WriteElevationTiff(dir As String) As String
        Return WriteTiff(Path.Combine(dir, "dem.tif"), 0, 20, 20, 20, Function(r, c) c + 1)
    End Function

    ''' <summary>A terrain built from the rasters as RasProcess CreateTerrain builds one.</summary>
    Public Function CreateTerrain(dir As String, name As String, rasters As List(Of String)) As String
        Dim md As New TiffAssist.TiffMetadata(Of Single)(-9999.0F, TiffAssist.RoundTo.Thousandths)
        Dim create As New RasMapperLib.TerrainComputable(md, True, Nothing, rasters, dir, name, Single.NaN, False, False, False)
        create.Run(CType(Nothing, Global.Utility.Progress.ProgressReporter))
        Assert.True(create.Succeeded)
        Return create.TerrainFilename
    End Function

    ''' <summary>A point shapefile with two gauges, saved through the feature layer.</summary>
    Public Function WritePointShapefile(dir As String) As String
        Dim shp As String = Path.Combine(dir, "Gauges.shp")
        Dim layer As New RasMapperLib.PointFeatureLayer("Gauges", shp)
        layer.AddFeature(New RasMapperLib.Point(5, 5))
        layer.AddFeature(New RasMapperLib.Point(12.5, 7))
        Assert.True(layer.Save())
        Return shp
    End Function

    ''' <summary>A terrain of 20 x 20 cells of size 1 from (0, 0), all at elevation 5.</summary>
    Public Function FlatTerrain() As String
        Dim dir As String = NewFolder()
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
        Return create.TerrainFilename
    End Function
End Module
