' Sets GDAL up once for the tests that use RasMapperLib in-process, the way the programs do
' (GDALSetup.InitializeMultiplatform on the GDAL folder beside them), before SharedData is first
' touched: SharedData's own setup would otherwise show a modal message box.
Public Class GdalFixture
    Public Sub New()
        Dim bin As String = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(GetType(GdalFixture).Assembly.Location), "..", ".."))
        Geospatial.GDALAssist.GDALSetup.InitializeMultiplatform(Path.Combine(bin, "GDAL"))
    End Sub
End Class

<CollectionDefinition("GDAL")>
Public Class GdalCollection
    Implements ICollectionFixture(Of GdalFixture)
End Class

''' <summary>Small input files made with the project's own writers.</summary>
Public Module TestInputs

    Public Function NewFolder() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
    End Function

    ''' <summary>A 20 x 20 GeoTIFF, cells of 1 from (0, 0) to (20, 20), elevation = column + 1.</summary>
    Public Function WriteElevationTiff(dir As String) As String
        Return WriteTiff(Path.Combine(dir, "dem.tif"), 0, 20, 20, 20, Function(r, c) c + 1)
    End Function

    ''' <summary>A GeoTIFF of cells of 1 with its top-left corner at (left, top).</summary>
    Public Function WriteTiff(tif As String, left As Double, top As Double, cols As Integer, rows As Integer, value As Func(Of Integer, Integer, Single)) As String
        Dim data(rows - 1, cols - 1) As Single
        For r = 0 To rows - 1
            For c = 0 To cols - 1
                data(r, c) = value(r, c)
            Next
        Next
        TiffAssist.FloatTiffWriter.Write(tif, data, New TiffAssist.TiffMetadata(Of Single)(-9999))
        Geospatial.GDALAssist.Metadata.SetLocationInfo(tif, left, top, 1)
        Return tif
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
End Module
