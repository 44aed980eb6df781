' The crossings of a reach with the cross sections follow an edit of the cross sections, also when
' the crossings of one cross section are asked for first (as the XS tools do).
<Collection("GDAL")>
Public Class XSRiverIntersectionTests

    Private Shared Function Line(x1 As Double, y1 As Double, x2 As Double, y2 As Double) As RasMapperLib.Polyline
        Return New RasMapperLib.Polyline(New RasMapperLib.PointMs({x1, x2}, {y1, y2}))
    End Function

    <Fact>
    Public Sub ReachCrossingsFollowAnAddedCrossSectionAfterTheSectionsCrossingsAreRead()
        GeometryFeatureSetTests.WithMapper(
            Sub(dir)
                Dim geom = GeometryFeatureSetTests.NewGeometry(dir)
                geom.River.AddFeature(Line(0, 500, 1000, 500))
                For Each x In {200.0, 500.0}
                    geom.XS.AddFeature(Line(x, 300, x, 700))
                Next
                Assert.Single(geom.XSIntersectRiver(0))
                Assert.Equal(2, geom.RiverXSIntersections(0).Count)

                geom.XS.AddFeature(Line(800, 300, 800, 700))
                Assert.Single(geom.XSIntersectRiver(2))
                Assert.Equal(3, geom.RiverXSIntersections(0).Count)
            End Sub)
    End Sub
End Class
