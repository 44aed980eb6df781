' Sets GDAL up once for the geometry, feature and land-cover job tests, the way the programs do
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

Public Module TestFolders
    Public Function NewFolder() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
    End Function

    ''' <summary>A UTM zone 15N projection file, for jobs that need the project's SRS.</summary>
    Public Function WriteProjection(dir As String) As String
        Dim prj As String = Path.Combine(dir, "utm15.prj")
        File.WriteAllText(prj, "PROJCS[""WGS_1984_UTM_Zone_15N"",GEOGCS[""GCS_WGS_1984"",DATUM[""D_WGS_1984"",SPHEROID[""WGS_1984"",6378137.0,298.257223563]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]],PROJECTION[""Transverse_Mercator""],PARAMETER[""False_Easting"",500000.0],PARAMETER[""False_Northing"",0.0],PARAMETER[""Central_Meridian"",-93.0],PARAMETER[""Scale_Factor"",0.9996],PARAMETER[""Latitude_Of_Origin"",0.0],UNIT[""Meter"",1.0]]")
        Return prj
    End Function

    ''' <summary>A GeoTIFF of cells of 1 with its top-left corner at (left, top), written by TiffAssist.</summary>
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

    ''' <summary>A terrain built from one raster as RasProcess CreateTerrain builds one.</summary>
    Public Function CreateTerrain(dir As String, raster As String) As String
        Dim md As New TiffAssist.TiffMetadata(Of Single)(-9999.0F, TiffAssist.RoundTo.Thousandths)
        Dim create As New RasMapperLib.TerrainComputable(md, True, Nothing, New List(Of String) From {raster}, dir, "Terrain", Single.NaN, False, False, False)
        create.Run(CType(Nothing, Global.Utility.Progress.ProgressReporter))
        Assert.True(create.Succeeded)
        Return create.TerrainFilename
    End Function
End Module
