Imports RasMapperLib

<Collection("GDAL")>
Public Class StoreMapTests

    ''' <summary>
    ''' RasProcess StoreMap: loads the plan through the Results group as the program does, then
    ''' stores a depth and a water-surface map over the terrain; depth = WSE - terrain where wet.
    ''' </summary>
    <Fact>
    Public Sub StoreMap_WritesDepthAndWseOverTerrain()
        Dim dir As String = PlanFile.NewFolder()
        Dim terrain As String = PlanFile.CreateTerrain(dir)
        Dim hdf As String = PlanFile.Write(dir, terrain, Function(t, c) If(t = 0, 5.0F, 12.5F))

        Dim group As New ResultsGroup
        Dim res As RASResults = group.EnsureResult(hdf)
        Assert.Same(res, group.EnsureResult(hdf))
        Assert.True(res.UnsteadyHydraulics, res.ErrorMessage)
        Assert.Equal(PlanFile.ProfileNames, res.ProfileNames.ToArray())
        Assert.Equal(1, res.Geometry.D2FlowArea.FeatureCount)

        Dim depthCmd = Scripting.StoreMapCommand.Depth(hdf, PlanFile.ProfileNames(1), Path.Combine(dir, "out", "Depth"))
        depthCmd.Terrain = terrain
        depthCmd.Execute()
        Assert.True(depthCmd.ComputeSuccessful)
        Dim wseCmd = Scripting.StoreMapCommand.WSEL(hdf, PlanFile.ProfileNames(1), Path.Combine(dir, "out", "WSE"))
        wseCmd.Terrain = terrain
        wseCmd.Execute()
        Assert.True(wseCmd.ComputeSuccessful)

        Dim depthTif = Directory.GetFiles(Path.Combine(dir, "out"), "Depth*.tif").Single()
        Dim wseTif = Directory.GetFiles(Path.Combine(dir, "out"), "WSE*.tif").Single()
        Dim depth = ReadTiff(depthTif), wse = ReadTiff(wseTif)
        ' Inside the area (x 2..18) columns with terrain c + 1 below 12.5 are wet.
        Dim row As Integer = 10
        For c = 3 To 10
            Assert.Equal(12.5F, wse(row, c), 2)
            Assert.Equal(12.5F - (c + 1), depth(row, c), 2)
        Next
        ' Dry or outside the area: no data.
        Assert.Equal(-9999.0F, depth(row, 15))
        Assert.Equal(-9999.0F, depth(row, 0))
    End Sub

    ''' <summary>
    ''' A profile name that is only near one of the plan's output times selects no profile, so no
    ''' map of the wrong time is stored.
    ''' </summary>
    <Fact>
    Public Sub AProfileNameNotInThePlanStoresNoMap()
        Dim dir As String = PlanFile.NewFolder()
        Dim terrain As String = PlanFile.CreateTerrain(dir)
        Dim hdf As String = PlanFile.Write(dir, terrain, Function(t, c) 12.5F)

        Dim cmd = Scripting.StoreMapCommand.Depth(hdf, "01JAN2000 00:30:00", Path.Combine(dir, "out", "Depth"))
        cmd.Execute()

        Assert.False(cmd.ComputeSuccessful)
        Assert.False(File.Exists(Path.Combine(dir, "out", "Depth.vrt")))
    End Sub

    ''' <summary>The first band of a stored map, as rows of the 20 x 20 terrain grid.</summary>
    Private Shared Function ReadTiff(tif As String) As Single(,)
        Using gr As New Geospatial.GDALAssist.GDALRaster(tif)
            Assert.Equal(New Double() {0, 1, 0, 20, 0, -1}, gr.GetGeoTransform())
            Dim values As Single() = Nothing
            gr.ReadBand(1, values)
            Dim data(19, 19) As Single
            For r = 0 To 19
                For c = 0 To 19
                    data(r, c) = values(r * gr.PixelsWide + c)
                Next
            Next
            Return data
        End Using
    End Function
End Class
