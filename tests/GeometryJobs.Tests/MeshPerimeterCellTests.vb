' A 2D area's mesh computed as "Force Recompute of All Meshes" does (RASD2FlowArea.ComputeMeshesFromInputs)
' from the area's perimeter and its computation points, and the facepoints that a perimeter cell gets on
' the perimeter's bends.
<Collection("GDAL")>
Public Class MeshPerimeterCellTests

    <Fact>
    Public Sub PerimeterCellGetsFacepointsOnlyOnTheBendsItsAreaNeeds()
        GeometryFeatureSetTests.WithMapper(
            Sub(dir)
                Dim geom = GeometryFeatureSetTests.NewGeometry(dir)
                ' Two points split the area at x = 100. The west cell's perimeter runs (100,100) (-30,100) (-60,50)
                ' (-20,30) (100,13.6); with facepoints at the spike (-60,50) and the corner (-30,100) the cell's
                ' facepoint polygon misses only the 873 m2 at the bend (-20,30), under a fifth of it, so that bend
                ' stays a point of the perimeter face.
                geom.MeshPerimeters.AddFeature(New RasMapperLib.Polygon(New RasMapperLib.PointMs({-20, 200, 200, -30, -60}, {30, 0, 100, 100, 50})))
                geom.MeshPoints.AddFeature(New RasMapperLib.Points(New RasMapperLib.PointMs({50, 150}, {50, 50})))
                geom.D2FlowArea.ComputeMeshesFromInputs(Nothing, False)
                Dim mesh = Assert.IsType(Of RasMapperLib.MeshFV2D)(geom.D2FlowArea.Feature(0))
                Assert.True(mesh.IsComplete, mesh.StatusMessage)
                Dim fps = mesh.FacePointLocations()
                Assert.Contains(fps, Function(p) p.X = -60 AndAlso p.Y = 50)
                Assert.Contains(fps, Function(p) p.X = -30 AndAlso p.Y = 100)
                Assert.DoesNotContain(fps, Function(p) p.X = -20 AndAlso p.Y = 30)
            End Sub)
    End Sub
End Class
