Imports RasMapperLib

''' <summary>
''' Result values computed by the renderers at plain points of the plan's 2D area.
''' </summary>
<Collection("GDAL")>
Public Class ResultRendererTests

    ''' <summary>
    ''' The plan made by PlanFile with one output time an hour and one water surface per hour for
    ''' every cell, wse(time index).
    ''' </summary>
    Private Shared Function WritePlan(dir As String, wse As Single()) As String
        Return PlanFile.Write(dir, Nothing, Function(t, c) wse(t), hours:=wse.Length)
    End Function

    Private Shared Function MapPoints(res As RASResults, ParamArray xy As Double()) As RASGeometryMapPoints
        Dim pts As New PointMs
        For i = 0 To xy.Length - 1 Step 2
            pts.Add(New PointM(xy(i), xy(i + 1)))
        Next
        Dim mps As New RASGeometryMapPoints(res.Geometry)
        mps.ComputeForPoints(pts)
        Return mps
    End Function

    ''' <summary>
    ''' Recession is the last time a point is wet. The water falls by 1 each hour from 10 to 5:
    ''' ground at 7 is last wet at hour 2, ground at 9.5 only at hour 0.
    ''' </summary>
    <Fact>
    Public Sub RecessionIsTheLastWetTimeInAFallingWindow()
        Dim dir As String = PlanFile.NewFolder()
        Dim hdf As String = WritePlan(dir, {10, 9, 8, 7, 6, 5})
        Dim res As New RASResults(hdf)
        Dim mps = MapPoints(res, 5, 9, 9, 13)
        Dim values As Single() = Nothing
        Render.ArrivalTimeRenderer.ComputeRecessionGrid(res, mps, {7.0F, 9.5F}, 0.01F, True, False, values, New H5Assist.Caching.CacheCollection())
        Assert.Equal(2.0F, values(0), 3)
        Assert.Equal(0.0F, values(1), 3)
    End Sub

    ''' <summary>
    ''' Monte Carlo velocity range: runs in the "run" folder beside the plan, with face velocities
    ''' of 1 and of 3, give the spread between the two runs' velocities at a point.
    ''' </summary>
    <Fact>
    Public Sub MonteCarloVelocityRangeSpansTheRuns()
        Dim dir As String = PlanFile.NewFolder()
        Dim hdf As String = PlanFile.Write(dir, Nothing, Function(t, c) 12.5F, faceVelocity:=Function(t, f) 2.0F)
        Dim runs As String() = {
            PlanFile.Write(Directory.CreateDirectory(Path.Combine(dir, "run", "1")).FullName, Nothing, Function(t, c) 12.5F, "run1.p01.hdf", Function(t, f) 1.0F),
            PlanFile.Write(Directory.CreateDirectory(Path.Combine(dir, "run", "2")).FullName, Nothing, Function(t, c) 12.5F, "run2.p01.hdf", Function(t, f) 3.0F)}
        Dim res As New RASResults(hdf)
        Dim mps = MapPoints(res, 5.3, 9.1)
        Dim terrain As Single() = {5.0F}
        Dim speeds As New List(Of Single)
        For Each runFile In runs
            Dim v As Single() = Nothing
            Render.VelocityRenderer.Compute(New RASResults(runFile), 1, mps, terrain, Nothing, Nothing, v)
            speeds.Add(v(0))
        Next
        Assert.NotEqual(speeds(0), speeds(1))

        Dim deltas As Single() = Nothing
        Render.VelocityMC.Compute(res, 1, mps, terrain, deltas)
        Assert.Equal(Math.Abs(speeds(1) - speeds(0)), Math.Abs(deltas(0)), 3)
    End Sub

    ''' <summary>
    ''' A plan with two 2D areas side by side, "A" over (2, 2)-(10, 10) and "B" over (12, 2)-(20, 10),
    ''' each of 2 x 2 cells of 4, a water surface of 12.5 and a face velocity of 1 at both output
    ''' times, and the computation time step of each area, dt(area index).
    ''' </summary>
    Private Shared Function WriteTwoAreaPlan(dir As String, dt As Single()) As String
        Dim hdf As String = Path.Combine(dir, "Plan.p01.hdf")
        Dim geom As RASGeometry = RASGeometry.CreateEmpty(hdf, "Geom", SharedData.EnumUnits.SIUnits)
        Dim areas As RASD2FlowArea = geom.D2FlowArea
        Dim areaNames As String() = {"A", "B"}
        For i = 0 To 1
            Dim x0 As Double = 2 + 10 * i
            Dim perim As New Polygon(New PointMs(New Double() {x0, x0 + 8, x0 + 8, x0}, New Double() {2, 2, 10, 10}))
            Dim centers As New PointMs
            For y = 4 To 8 Step 4
                For x = 2 To 6 Step 4
                    centers.Add(New PointM(x0 + x, y))
                Next
            Next
            Dim mesh As New MeshFV2D(perim, centers)
            Assert.True(mesh.IsComplete, mesh.StatusMessage)
            areas.AddFeature(mesh)
            areas.SetFeatureName(i, areaNames(i))
            areas.SetMeshUpToDate(i, True)
            areas.SetMeshHasBeenRecomputed(i, True)
        Next
        Assert.True(areas.SaveFeatureTable())

        Using hw As New H5Assist.H5Writer(hdf, True, False)
            PlanFile.WritePlanInformation(hw)
            Dim ts As String = RASResults.sUnsteadyProfileGroup
            For Each g In {"Results", "Results/Unsteady", "Results/Unsteady/Output", RASResults.sUnsteadyOutputBlocks,
                           RASResults.sUnsteadyBaseOutput, ts, ts & RASResults.sD2FlowAreas}
                hw.CreateGroup(g)
            Next
            PlanFile.WriteOutputTimes(hw, 2)
            For i = 0 To 1
                hw.CreateGroup(ts & RASResults.sD2FlowAreas & "/" & areaNames(i))
                Dim mesh As MeshFV2D = areas.Mesh(i)
                Dim ws(1, mesh.CellCount - 1) As Single
                Dim fv(1, mesh.FaceCount - 1) As Single
                For t = 0 To 1
                    For c = 0 To mesh.CellCount - 1
                        ws(t, c) = 12.5F
                    Next
                    For f = 0 To mesh.FaceCount - 1
                        fv(t, f) = 1.0F
                    Next
                Next
                hw.WriteArray(Names.ResultsDatasets.Unsteady.TimeSeriesOutput.FlowAreas.WaterSurface(areaNames(i)), ws)
                hw.WriteArray(Names.ResultsDatasets.Unsteady.TimeSeriesOutput.FlowAreas.FaceVelocity(areaNames(i)), fv)
                hw.WriteArray(Names.ResultsDatasets.Unsteady.TimeSeriesOutput.FlowAreas.ComputeTimeStep(areaNames(i)), New Single() {dt(i), dt(i)})
            Next
        End Using
        Return hdf
    End Function

    ''' <summary>
    ''' Courant numbers of two 2D areas computed together: each area uses its own time step, so a
    ''' point keeps the value it has when its area is mapped alone, and the area with twice the time
    ''' step shows twice the number.
    ''' </summary>
    <Fact>
    Public Sub CourantOfEachAreaUsesItsOwnTimeStep()
        Dim dir As String = PlanFile.NewFolder()
        Dim res As New RASResults(WriteTwoAreaPlan(dir, {1.0F, 2.0F}))
        ' Cells of 1 from (0, 0): the first raster covers area A only, the second both areas.
        Dim alone As Single() = Courant(res, 11)
        Dim both As Single() = Courant(res, 24)
        Dim inA As Integer = 6 * 11 + 5, inA2 As Integer = 6 * 24 + 5, inB As Integer = 6 * 24 + 15
        Assert.True(alone(inA) > 0)
        Assert.Equal(alone(inA), both(inA2), 4)
        Assert.Equal(2 * alone(inA), both(inB), 4)
    End Sub

    ''' <summary>Courant numbers over a raster of 12 rows and the given columns, on ground at 5.</summary>
    Private Shared Function Courant(res As RASResults, cols As Integer) As Single()
        Dim mps As New RASGeometryMapPoints(res.Geometry)
        mps.ComputeForRaster(New RasterM(New PointM(0, 12), 12, cols, 1.0))
        Dim terrain(12 * cols - 1) As Single
        For i = 0 To terrain.Length - 1
            terrain(i) = 5.0F
        Next
        Dim values As Single() = Nothing
        Render.CourantRenderer.Compute(res, 1, mps, terrain, values)
        Return values
    End Function

    ''' <summary>
    ''' Face point values of a face-normal scalar where no face around the point is connected: each
    ''' face gets the mean of its own value and its CCW neighbour's, not a fit over earlier arcs too.
    ''' </summary>
    <Fact>
    Public Sub FacePointDVFitsEachArcAlone()
        Dim perim As New Polygon(New PointMs(New Double() {2, 10, 10, 2}, New Double() {2, 2, 10, 10}))
        Dim mesh As New MeshFV2D(perim, New PointMs(New Double() {4, 8, 4, 8}, New Double() {4, 4, 8, 8}))
        mesh.EnsureFaceNormals()
        Dim fp As Integer = mesh.FacePoints.FindIndex(Function(p) p.Faces.Count = 4)
        Dim dv(mesh.FaceCount - 1) As Single
        dv(mesh.FacePoints(fp).Faces(0)) = 1
        Dim dvs = mesh.ComputeFacePointDV_FacePerpLeastSquares_Weighted(fp, dv, New Mesh.FaceValues(mesh.FaceCount - 1) {},
            Function(f) mesh.FacePoints(mesh.Faces(f).fpA).Point.MidPoint(mesh.FacePoints(mesh.Faces(f).fpB).Point))
        Assert.Equal(New Single() {0.5F, 0, 0, 0.5F}, dvs)
    End Sub
End Class
