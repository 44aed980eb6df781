Imports RasMapperLib

<Collection("GDAL")>
Public Class StoreAllMapsTests

    ''' <summary>
    ''' RasProcess StoreAllMaps: a .rasmap names the plan results with a stored depth map; the
    ''' program stores it against the terrain associated with the plan's geometry, in the plan's
    ''' output folder.
    ''' </summary>
    <Fact>
    Public Sub RasProcessStoresTheStoredMapsOfTheRasmap()
        Dim dir As String = PlanFile.NewFolder()
        Dim terrain As String = PlanFile.CreateTerrain(dir)
        PlanFile.Write(dir, terrain, Function(t, c) If(t = 0, 5.0F, 12.5F))
        PlanFile.WritePrj(dir)
        Dim rasmap As String = WriteRasmap(dir)

        Dim run = ProgramRunner.Run("RasProcess.exe", "StoreAllMaps RasMapFilename=" & ProgramRunner.Q(rasmap))

        Assert.True(run.Item1 = 0, run.Item2)
        Assert.Contains("1 Maps generated for 'Plan.p01.hdf'", run.Item2)
        Dim outDir As String = Path.Combine(dir, "P01")
        Assert.Single(Directory.GetFiles(outDir, "*.vrt"))
        Using gr As New Geospatial.GDALAssist.GDALRaster(Directory.GetFiles(outDir, "*.tif").Single())
            Dim values As Single() = Nothing
            gr.ReadBand(1, values)
            ' At 00:00 the surface is 5: wet only in the area's first columns (terrain 3 and 4).
            Assert.Equal(2.0F, values(10 * 20 + 2), 2)
            Assert.Equal(1.0F, values(10 * 20 + 3), 2)
            Assert.Equal(-9999.0F, values(10 * 20 + 5))
        End Using
    End Sub

    ''' <summary>
    ''' A plan whose geometry has no terrain association is reported and no map is stored for it.
    ''' </summary>
    <Fact>
    Public Sub APlanWithoutTerrainIsReportedAndNotMapped()
        Dim dir As String = PlanFile.NewFolder()
        PlanFile.Write(dir, Nothing, Function(t, c) 12.5F)
        PlanFile.WritePrj(dir)
        Dim rasmap As String = WriteRasmap(dir)

        Dim run = ProgramRunner.Run("RasProcess.exe", "StoreAllMaps RasMapFilename=" & ProgramRunner.Q(rasmap))

        Assert.Contains("No Terrain association found for 'Plan.p01.hdf'", run.Item2)
        Assert.False(Directory.Exists(Path.Combine(dir, "P01")) AndAlso Directory.GetFiles(Path.Combine(dir, "P01")).Any())
    End Sub

    ''' <summary>Project.rasmap: the projection and the plan with a stored depth map at 00:00 and a dynamic velocity map.</summary>
    Private Shared Function WriteRasmap(dir As String) As String
        Dim rasmap As String = Path.Combine(dir, "Project.rasmap")
        File.WriteAllText(rasmap,
            "<RASMapper><Version>2.0.0</Version><RASProjectionFilename Filename="".\Project.prj"" />" &
            "<Results><Layer Name=""Test Plan"" Type=""RASResults"" Filename="".\Plan.p01.hdf"">" &
            "<Layer Name=""Depth"" Type=""RASResultsMap""><MapParameters MapType=""depth"" OutputMode=""Stored Current Terrain"" ProfileIndex=""0"" ProfileName=""" & PlanFile.ProfileNames(0) & """ /></Layer>" &
            "<Layer Name=""Velocity"" Type=""RASResultsMap""><MapParameters MapType=""velocity"" OutputMode=""Dynamic Surface"" /></Layer>" &
            "</Layer></Results></RASMapper>")
        Return rasmap
    End Function
End Class
