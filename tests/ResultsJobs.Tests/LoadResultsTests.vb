Imports RasMapperLib

' A .rasmap naming a terrain and a plan's results is opened by the main window as
' RASMapperCom.LoadRasMap opens it (LoadRASMapFile), which loads the plan through the Results
' group; "RAS Results Information"; then "Plot Time Series" > Depth at a clicked point (RASResultsMap.ParseMultipleUnsteadyResults).
<Collection("GDAL")>
Public Class LoadResultsTests

    <Fact>
    Public Sub RasmapLoadsThePlanAndPlotsADepthTimeSeries()
        Dim dir As String = PlanFile.NewFolder()
        Dim terrain As String = PlanFile.CreateTerrain(dir)
        PlanFile.Write(dir, terrain, Function(t, c) If(t = 0, 5.0F, 12.5F))
        Dim rasmap As String = Path.Combine(dir, "Project.rasmap")
        File.WriteAllText(rasmap, "<RASMapper><Version>2.0.0</Version>" &
            "<Results><Layer Name=""Test Plan"" Type=""RASResults"" Checked=""True"" Filename="".\Plan.p01.hdf"">" &
            "<Layer Name=""Depth"" Type=""RASResultsMap"" Checked=""True""><MapParameters MapType=""depth"" OutputMode=""Dynamic Surface"" ProfileIndex=""1"" ProfileName=""" & PlanFile.ProfileNames(1) & """ /></Layer>" &
            "</Layer></Results>" &
            "<Terrains><Layer Name=""Terrain"" Type=""TerrainLayer"" Checked=""True"" Filename="".\Terrain.hdf"" /></Terrains>" &
            "</RASMapper>")

        SharedData.RasMapFilename = rasmap
        Dim mapper As New RASMapper()
        Try
            mapper.LoadRASMapFile(SharedData.RasMapDoc, rasmap)

            Dim res = Assert.IsType(Of RASResults)(mapper.ResultsGroup.FindAllResults().Single())
            Assert.Same(res, mapper.ResultsGroup.EnsureResult(Path.Combine(dir, "Plan.p01.hdf")))
            Assert.Equal("P01", res.PlanAttributes.PlanShortID)
            Assert.Equal(New Date(2000, 1, 1), res.PlanAttributes.StartTime)
            Assert.Equal(MeshName, res.Geometry.D2FlowArea.GetFeatureName(0))
            ' Results menu "RAS Results Information" lists the Plan Information attributes.
            res.ShowPropertiesWindow()
            Using info = Windows.Forms.Application.OpenForms.OfType(Of RASResultsInformation)().Single()
                Dim text As String = info.Controls.Find("txt", True).Single().Text
                Assert.Contains("Plan ShortID = P01", text)
                Assert.Contains("Simulation Start Time = " & PlanFile.ProfileNames(0), text)
            End Using
            ' The saved depth map keeps its profile; the velocity and WSE defaults are added.
            Dim maps = res.ChildrenOfType(Of RASResultsMap)().ToList()
            Assert.Equal(3, maps.Count)
            Dim depth = maps.Single(Function(m) m.MapType Is Mapping.MapTypes.Depth)
            Assert.Equal(1, depth.ProfileIndex)
            Assert.Contains(maps, Function(m) m.MapType Is Mapping.MapTypes.Elevation)
            Assert.Same(mapper.TerrainsGroup.FindAllTerrains().Single(), depth.Terrain)

            ' Terrain at x = 6.5 is 7: the surface of 5 then 12.5 gives depths of none then 5.5. A
            ' stored map among the maps plotted has no time series and is left out.
            Dim stored As New RASResultsMap(res, Mapping.MapTypes.Depth) With {.OutputMode = Mapping.OutputModes.StoredDefaultTerrain}
            RASResultsMap.ParseMultipleUnsteadyResults(New List(Of RASResultsMap) From {stored, depth}, New PointM(6.5, 10.5))
            Dim plot = Windows.Forms.Application.OpenForms.OfType(Of PlotTimeSeries)().Single()
            Try
                Dim series = CType(Oxy.OxyPlotExtensionMethods.GetPlotModel(plot).Series.Single(), OxyPlot.Series.LineSeries)
                Assert.Equal("Test Plan", series.Title)
                Assert.Equal(2, series.Points.Count)
                Assert.Equal(0.0, series.Points(0).Y, 3)
                Assert.Equal(5.5, series.Points(1).Y, 3)
                Assert.Equal(OxyPlot.Axes.DateTimeAxis.ToDouble(New Date(2000, 1, 1, 1, 0, 0)), series.Points(1).X, 6)
            Finally
                plot.Close()
            End Try
        Finally
            mapper.Dispose()
            SharedData.RasMapper = Nothing
            SharedData.RasMapFilename = ""
        End Try
    End Sub

    ' The results menu's "Show Compute Messages ..." (RASMapperCom.ShowComputeMessages) lists the plan
    ' and shows the compute messages stored in its results summary.
    <Fact>
    Public Sub ResultsMenuShowsTheComputeMessages()
        Dim dir As String = PlanFile.NewFolder()
        Dim hdf As String = PlanFile.Write(dir, Nothing, Function(t, c) 5.0F, computeMessages:="{\rtf1\ansi Computations Summary\par Unsteady Finished Successfully\par}")
        SharedData.RasMapFilename = Path.Combine(dir, "Project.rasmap")
        Dim mapper As New RASMapper()
        Try
            Dim res = mapper.ResultsGroup.EnsureResult(hdf)
            Dim cms = res.ContextMenuStrip
            cms.Show(New Drawing.Point(0, 0))
            Dim item = cms.Items.OfType(Of Windows.Forms.ToolStripMenuItem)().Single(Function(i) i.Text = "Show Compute Messages ...")
            cms.Close()
            item.PerformClick()
            Using msgs = Windows.Forms.Application.OpenForms.OfType(Of RTFMessages)().Single()
                Assert.Equal("Plan.p01   P01", CType(msgs.Controls.Find("lstFiles", True).Single(), Windows.Forms.ListBox).Items(0))
                Dim text As String = msgs.Controls.Find("rtb", True).Single().Text
                Assert.Contains("Computations Summary", text)
                Assert.Contains("Unsteady Finished Successfully", text)
                Assert.DoesNotContain("rtf1", text)
            End Using
        Finally
            mapper.Dispose()
            SharedData.RasMapper = Nothing
            SharedData.RasMapFilename = ""
        End Try
    End Sub
End Class
