Imports RasMapperLib

''' <summary>
''' Both tests sit in the GDAL collection, so xUnit runs them one at a time alongside the other GDAL
''' tests rather than in parallel.
''' </summary>
<Collection("GDAL")>
Public Class PostProcessTests

    ''' <summary>
    ''' RasProcess GeneratePostProcess: writes PostProcessing.hdf in the plan's output folder with the
    ''' 2D water surface time series copied in time-column chunks and its rising/falling regions.
    ''' </summary>
    <Fact>
    Public Sub RasProcessWritesThePostProcessingFile()
        Dim dir As String = PlanFile.NewFolder()
        Dim terrain As String = PlanFile.CreateTerrain(dir)
        ' At time 0 every cell is 5; at time 1 cell c is 5 + c (cell 3 gives 8), which the
        ' read-back loop below checks column by column.
        Dim hdf As String = PlanFile.Write(dir, terrain, Function(t, c) 5.0F + t * c)

        Dim run = ProgramRunner.Run("RasProcess.exe", "GeneratePostProcess ResultFilename=" & ProgramRunner.Q(hdf))

        Assert.True(run.Item1 = 0, run.Item2)
        Assert.DoesNotContain("Error", run.Item2)
        ' The output folder is named for the plan's short ID, P01, from the plan information.
        Dim post As String = Path.Combine(dir, "P01", "PostProcessing.hdf")
        Assert.True(File.Exists(post), run.Item2)
        Dim ws As String = Names.ResultsDatasets.Unsteady.TimeSeriesOutput.FlowAreas.WaterSurface(PlanFile.MeshName)
        Using r As New H5Assist.H5Reader(post)
            Dim version As String = ""
            r.ReadAttributeScalar(Of String)("/", "VERSION", version)
            Assert.False(String.IsNullOrWhiteSpace(version))
            Dim values(,) As Single = Nothing
            r.ReadDataset(ws, values)
            Assert.Equal(2, values.GetLength(0))
            For c = 0 To values.GetLength(1) - 1
                Assert.Equal(5.0F, values(0, c))
                Assert.Equal(5.0F + c, values(1, c))
            Next
            ' The rising/falling regions dataset is named by the water surface path plus the
            ' increasing-info suffix.
            Assert.True(r.ExistsAsDataset(ws & " " & RASResults.sIncreasingInfo), "no increasing regions info")
        End Using
        Dim res As New RASResults(hdf)
        ' Once the program has written the file, the post-processor should not see it as stale
        ' against the plan.
        Assert.False(res.GetPostProcessor().NeedsBaseFileUpdate())
    End Sub

    ''' <summary>
    ''' A plan computed again after its post-processing file was written makes that file stale; the
    ''' next EnsurePostProcess rebuilds it from the new output.
    ''' </summary>
    <Fact>
    Public Sub ARecomputedPlanIsPostProcessedAgain()
        Dim dir As String = PlanFile.NewFolder()
        Dim terrain As String = PlanFile.CreateTerrain(dir)
        Dim hdf As String = PlanFile.Write(dir, terrain, Function(t, c) 5.0F)
        Dim post As String = New RASResults(hdf).GetPostProcessor().EnsurePostProcess()
        ' Backdating the post-processing file by ten minutes leaves the plan rewritten below newer
        ' than it.
        File.SetLastWriteTime(post, Date.Now.AddMinutes(-10))

        ' The plan is removed first so the rewrite starts from an empty file.
        File.Delete(hdf)
        PlanFile.Write(dir, terrain, Function(t, c) 7.0F)
        Dim pp = New RASResults(hdf).GetPostProcessor()
        Assert.True(pp.NeedsBaseFileUpdate())
        ' The stale file is rebuilt at the same path rather than beside it.
        Assert.Equal(post, pp.EnsurePostProcess())

        Assert.False(pp.NeedsBaseFileUpdate())
        Using r As New H5Assist.H5Reader(post)
            Dim values(,) As Single = Nothing
            r.ReadDataset(Names.ResultsDatasets.Unsteady.TimeSeriesOutput.FlowAreas.WaterSurface(PlanFile.MeshName), values)
            ' Only rebuilt output holds 7; the earlier file held 5 everywhere.
            Assert.Equal(7.0F, values(1, 0))
        End Using
    End Sub
End Class
