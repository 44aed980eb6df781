Imports RasMapperLib

<Collection("GDAL")>
Public Class EventConditionsTests

    ''' <summary>
    ''' A plan before its computation, Plan.p01.tmp.hdf in a new folder with its terrain, whose event
    ''' conditions hold a constant precipitation of 2 mm/hr. Returns the plan file.
    ''' </summary>
    Friend Shared Function PlanWithConstantPrecipitation() As String
        Dim dir As String = PlanFile.NewFolder()
        Dim terrain As String = PlanFile.CreateTerrain(dir)
        Dim hdf As String = PlanFile.Write(dir, terrain, Nothing, "Plan.p01.tmp.hdf")
        Using hw As New H5Assist.H5Writer(hdf, True, False)
            For Each g In {"Event Conditions", "Event Conditions/Meteorology", PrecipitationLayer.HDFPrecipGroupName}
                hw.CreateGroup(g)
            Next
            hw.WriteAttribute(Of String)(PrecipitationLayer.HDFPrecipGroupName, "Mode", "Constant")
            hw.WriteAttribute(Of Single)(PrecipitationLayer.HDFPrecipGroupName, PrecipitationLayer.PrecipConstantAttribute, 2.0F)
            hw.WriteAttribute(Of String)(PrecipitationLayer.HDFPrecipGroupName, PrecipitationLayer.PrecipConstantUnitsAttribute, "mm/hr")
        End Using
        Return hdf
    End Function

    ''' <summary>
    ''' RasProcess CompleteEventConditions, run on a plan before its computation: a constant
    ''' precipitation of 2 mm/hr becomes hourly values over the simulation window (in in/hr) and the raster
    ''' index of every 2D cell.
    ''' </summary>
    <Fact>
    Public Sub RasProcessWritesConstantPrecipitationForTheComputation()
        Dim hdf As String = PlanWithConstantPrecipitation()

        Dim run = ProgramRunner.Run("RasProcess.exe", "CompleteEventConditions ResultFilename=" & ProgramRunner.Q(hdf))

        Assert.True(run.Item1 = 0, run.Item2)
        Assert.Contains("Completed Writing Event Condition Data", run.Item2)
        Dim precip As String = PrecipitationLayer.HDFPrecipGroupName
        Using r As New H5Assist.H5Reader(hdf)
            Dim stamps() As String = Nothing
            r.ReadDataset(precip & "/Timestamp", stamps)
            Assert.Equal({"01JAN2000 00:00:00.000", "01JAN2000 01:00:00.000"}, stamps.Select(Function(t) t.Trim().ToUpperInvariant()).ToArray())
            Dim values(,) As Single = Nothing
            r.ReadDataset(precip & "/Values", values)
            Assert.Equal(2, values.GetLength(0))
            ' Without a Units argument the program's default (US customary) rate units are written.
            Dim units As String = ""
            r.ReadAttributeScalar(Of String)(precip, "Units", units)
            Assert.Equal("in", units)
            Assert.Equal(2.0 / 25.4, values(1, 0), 5)
            Dim cells() As Integer = Nothing
            r.ReadDataset(precip & "/2D Flow Areas/" & PlanFile.MeshName & "/Cell Raster Index", cells)
            Assert.True(cells.Length >= 16)
            Assert.All(cells.Take(16), Sub(c) Assert.Equal(0, c))
        End Using
    End Sub

    ''' <summary>
    ''' A constant wind asked for its velocities without a magnitude array, as the optional argument
    ''' allows: the magnitude comes back filled for every cell of the grid.
    ''' </summary>
    <Fact>
    Public Sub ConstantWindGivesMagnitudesWithoutAnArrayFromTheCaller()
        Dim wind As New ConstantWindLayer("Wind", 3.0F, 4.0F)
        Dim vx() As Single = Nothing, vy() As Single = Nothing, mag() As Single = Nothing
        wind.ResampleVelocities(New RasterM(2, 3, 30, 0, 20, 0), vx, vy, mag)
        Assert.Equal(6, mag.Length)
        Assert.All(mag, Sub(m) Assert.Equal(5.0F, m))
        Assert.All(vx, Sub(v) Assert.Equal(3.0F, v))
    End Sub

    ''' <summary>
    ''' Accumulated precipitation over a constant precipitation, which has no profiles: the animation
    ''' controls' max profile and a profile name both leave it on the null profile.
    ''' </summary>
    <Fact>
    Public Sub AccumulatedConstantPrecipitationStaysOnTheNullProfile()
        Dim acc As New AccumulatedPrecipitationLayer(New ConstantPrecipitationLayer("Precipitation", 2.0F))
        acc.SetToMinProfile()
        acc.TrySetProfile("01JAN2000 01:00:00")
        Assert.True(acc.IsNullProfile)
        acc.SetToMaxProfile()
        Assert.True(acc.IsNullProfile)
        Assert.Equal("None", acc.CurrentProfileName)
    End Sub
End Class
