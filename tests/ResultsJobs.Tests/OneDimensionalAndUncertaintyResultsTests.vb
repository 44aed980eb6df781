Imports RasMapperLib

''' <summary>
''' Results files without 2D flow areas: a 1D unsteady plan (cross section summary output only) and
''' a plan holding only uncertainty analysis output.
''' </summary>
<Collection("GDAL")>
Public Class OneDimensionalAndUncertaintyResultsTests

    ''' <summary>An empty geometry and the plan information, in dir/Plan.p01.hdf.</summary>
    Private Shared Function WritePlanWithoutOutput(dir As String) As String
        Dim hdf As String = Path.Combine(dir, "Plan.p01.hdf")
        RASGeometry.CreateEmpty(hdf, "Geom", SharedData.EnumUnits.SIUnits)
        Using hw As New H5Assist.H5Writer(hdf, True, False)
            PlanFile.WritePlanInformation(hw)
            hw.CreateGroup("Results")
        End Using
        Return hdf
    End Function

    ''' <summary>
    ''' The global water surface range of a 1D plan, whose geometry has no 2D flow area, comes from
    ''' the cross sections' maximum and minimum water surfaces.
    ''' </summary>
    <Fact>
    Public Sub GlobalWaterSurfaceRangeOfA1DPlanComesFromTheCrossSections()
        Dim hdf As String = WritePlanWithoutOutput(PlanFile.NewFolder())
        Using hw As New H5Assist.H5Writer(hdf, True, False)
            Dim ts As String = RASResults.sUnsteadyProfileGroup
            For Each g In {"Results/Unsteady", "Results/Unsteady/Output", RASResults.sUnsteadyOutputBlocks, RASResults.sUnsteadyBaseOutput, ts,
                           RASResults.sUnsteadySummaryGroup, RASResults.sUnsteadySummaryGroup & RASResults.sCrossSections}
                hw.CreateGroup(g)
            Next
            PlanFile.WriteOutputTimes(hw, 2)
            hw.WriteArray(RASResults.sUnsteadySummaryXSMaxWaterSurface, New Single(,) {{10.5F, 12.25F, 11.0F}})
            hw.WriteArray(RASResults.sUnsteadySummaryXSMinWaterSurface, New Single(,) {{3.5F, 4.0F, 2.75F}})
        End Using

        Dim res As New RASResults(hdf)
        Assert.True(res.UnsteadyHydraulics, res.ErrorMessage)
        Assert.Equal(0, res.Geometry.D2FlowArea.FeatureCount())
        Dim min As Double = 0, max As Double = 0
        res.GetGlobalMinMaxWSEL(min, max)
        Assert.Equal(2.75, min, 5)
        Assert.Equal(12.25, max, 5)
    End Sub

    ''' <summary>
    ''' A plan holding only uncertainty analysis output loads with one profile per run.
    ''' </summary>
    <Fact>
    Public Sub UncertaintyOnlyResultsLoadOneProfilePerRun()
        Dim hdf As String = WritePlanWithoutOutput(PlanFile.NewFolder())
        Using hw As New H5Assist.H5Writer(hdf, True, False)
            hw.CreateGroup(RASResults.sUncertaintyAnalysisGroup)
            hw.WriteArray(RASResults.sUncertaintyAnalysisXSWaterSurface, New Single(,) {{10.0F, 9.0F}, {10.5F, 9.5F}, {11.0F, 10.0F}})
        End Using

        Dim res As New RASResults(hdf)

        Assert.True(res.UncertaintyAnalysis)
        Assert.Equal("", res.ErrorMessage)
        Assert.Equal({"Run0", "Run1", "Run2"}, res.ProfileNames)
    End Sub

    ''' <summary>
    ''' The uncertainty summary of a plan with two cross sections and two runs gathers each run's
    ''' maximum water surfaces into one row per run, which the plan then loads as its profiles.
    ''' </summary>
    <Fact>
    Public Sub UncertaintySummaryGathersOneRowPerRun()
        Dim dir As String = PlanFile.NewFolder()
        Dim hdf As String = WritePlanWithoutOutput(dir)
        Using hw As New H5Assist.H5Writer(hdf, True, False)
            hw.WriteArray("Geometry/Cross Sections/Lengths", New Single(,) {{1.0F, 1.0F, 1.0F}, {2.0F, 2.0F, 2.0F}})
        End Using
        For j = 0 To 1
            Dim runDir As String = Directory.CreateDirectory(Path.Combine(dir, "Title", "Uncertainty Analysis", j.ToString())).FullName
            ' The same name the summary builds for the run's plan file.
            Using hw As New H5Assist.H5Writer(Path.Combine(runDir, "Run" & j & ".p01.hdf"))
                hw.WriteArray(RASResults.sUnsteadySummaryXSMaxWaterSurface, New Single(,) {{10.0F + j, 20.0F + j}, {1.0F, 2.0F}})
            End Using
        Next

        Call New RASMapperCom().UncertaintySummarize(Path.Combine(dir, "Plan.p01"), "Title")

        Using hr As New H5Assist.H5Reader(hdf)
            Dim rows(,) As Single = Nothing
            hr.ReadDataset(RASResults.sUncertaintyAnalysisXSWaterSurface, rows)
            Assert.Equal(New Single(,) {{10.0F, 20.0F}, {11.0F, 21.0F}}, rows)
        End Using
        Assert.Equal({"Run0", "Run1"}, New RASResults(hdf).ProfileNames)
    End Sub
End Class
