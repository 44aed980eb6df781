Imports RasMapperLib

<Collection("GDAL")>
Public Class ResultsOutputTests

    ''' <summary>
    ''' Polygon output of a results map: RasProcess StoreAllMaps on a .rasmap whose depth
    ''' map is stored as "Stored Polygon Specified Depth" contours the depth over every terrain tile,
    ''' merges the pieces through RasProcess MergePolygon in another process, and writes the wet
    ''' area's boundary as a shapefile in the plan's output folder.
    ''' </summary>
    <Fact>
    Public Sub RasProcessStoresTheDepthMapAsTheWetAreaPolygon()
        Dim dir As String = PlanFile.NewFolder()
        Dim terrain As String = PlanFile.CreateTerrain(dir)
        PlanFile.Write(dir, terrain, Function(t, c) If(t = 0, 5.0F, 12.5F))
        PlanFile.WritePrj(dir)
        Dim rasmap As String = Path.Combine(dir, "Project.rasmap")
        File.WriteAllText(rasmap,
            "<RASMapper><Version>2.0.0</Version><RASProjectionFilename Filename="".\Project.prj"" />" &
            "<Results><Layer Name=""Test Plan"" Type=""RASResults"" Filename="".\Plan.p01.hdf"">" &
            "<Layer Name=""Inundation"" Type=""RASResultsMap""><MapParameters MapType=""depth"" OutputMode=""Stored Polygon Specified Depth"" ProfileIndex=""1"" ProfileName=""" & PlanFile.ProfileNames(1) & """ /></Layer>" &
            "</Layer></Results></RASMapper>")

        Dim run = ProgramRunner.Run("RasProcess.exe", "StoreAllMaps RasMapFilename=" & ProgramRunner.Q(rasmap))

        Assert.True(run.Item1 = 0, run.Item2)
        Assert.Contains("1 Maps generated for 'Plan.p01.hdf'", run.Item2)
        Dim shp As String = Directory.GetFiles(Path.Combine(dir, "P01"), "*.shp").Single()
        Dim layer As New PolygonFeatureLayer("Inundation", shp)
        Assert.Equal(1, layer.FeatureCount())
        ' The contour runs through the terrain cell centres: the surface of 12.5 over the area
        ' (2, 2)-(18, 18) is wet from the first centre (2.5) to where the terrain (column + 1) reaches it.
        Dim pg As Polygon = layer.Polygon(0)
        Assert.Equal(2.5, pg.MinX, 3)
        Assert.Equal(12.0, pg.MaxX, 3)
        Assert.Equal(2.5, pg.MinY, 3)
        Assert.Equal(17.5, pg.MaxY, 3)
        Assert.Equal(15 * 9.5, pg.Area, 3)
    End Sub
End Class
