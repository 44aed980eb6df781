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
End Class
