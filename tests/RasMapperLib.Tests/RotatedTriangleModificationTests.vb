' A triangle terrain modification turned by its rotation angle, raising the profile of a line that
' starts on one of the triangle's drawn (turned) edges.
<Collection("GDAL")>
Public Class RotatedTriangleModificationTests

    <Fact>
    Public Sub ProfileStartingOnATurnedEdgeIsRaisedOnlyInsideTheTriangle()
        Dim terrain As New RasMapperLib.TerrainLayer("T", FlatTerrain())
        Dim pads As New RasMapperLib.TriangleElevationModificationLayer("Pads")
        terrain.Modifications.Nodes.Insert(0, pads)
        ' 4 x 4 about (10, 10), turned 90 degrees: corners (8, 12), (8, 8) and (12, 10).
        pads.AddFeature(New RasMapperLib.Triangle(New RasMapperLib.PointM(10, 10), 4, 4, 90))
        pads.SetElevationModificationValue(0, 10.0F)
        pads.SetElevationModificationType(0, RasMapperLib.ElevationModificationType.TakeHigher)

        ' y = 10.5 from the turned edge x = 8 leaves the triangle at x = 11, station 3.
        Dim line As New RasMapperLib.Polyline(New RasMapperLib.PointMs From {New RasMapperLib.PointM(8, 10.5), New RasMapperLib.PointM(14, 10.5)})
        Dim profile = terrain.ComputeProfile(line)
        Dim raised = profile.Where(Function(p) p.Y = 10.0F).Select(Function(p) p.X).ToList()
        Assert.NotEmpty(raised)
        Assert.Equal(0.0, raised.Min(), 2)
        Assert.Equal(3.0, raised.Max(), 2)
        Assert.Equal(5.0F, profile.Last().Y)
    End Sub
End Class
