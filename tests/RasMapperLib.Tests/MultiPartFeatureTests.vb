' Features of two parts: the centroid of a polygon, and the reverse and the nearest vertex of a
' polyline, must follow every part, not only the first.
Public Class MultiPartFeatureTests

    Private Shared Function Pts(ParamArray xy() As Double) As RasMapperLib.PointMs
        Dim pms As New RasMapperLib.PointMs
        For i = 0 To xy.Length - 1 Step 2
            pms.Add(New RasMapperLib.PointM(xy(i), xy(i + 1)))
        Next
        Return pms
    End Function

    <Fact>
    Public Sub CentroidOfTwoSquaresLiesBetweenThem()
        ' Unit squares at x 0..1 and 10..11: equal areas, so the centroid is halfway, (5.5, 0.5).
        Dim pgon As New RasMapperLib.Polygon(Pts(0, 0, 1, 0, 1, 1, 0, 1, 0, 0, 10, 0, 11, 0, 11, 1, 10, 1, 10, 0), {0, 5})
        Dim c = pgon.Centroid()
        Assert.Equal(5.5, c.X, 6)
        Assert.Equal(0.5, c.Y, 6)
    End Sub

    <Fact>
    Public Sub ReversedPolylineKeepsItsPartsApart()
        ' Parts (0,0)-(1,0)-(2,0) and (0,5)-(1,5): reversed, the two-point part comes first.
        Dim line As New RasMapperLib.Polyline(Pts(0, 0, 1, 0, 2, 0, 0, 5, 1, 5), {0, 3})
        Dim rev = line.Reverse()
        Assert.Equal(2, rev.PartsCount())
        Assert.Equal(2, rev.PartStartIndex(1))
        Assert.Equal(3, rev.SegmentCount())
        Assert.All(Enumerable.Range(0, rev.SegmentCount()), Sub(s) Assert.Equal(1.0, rev.Segment(s).Length, 6))
    End Sub

    <Fact>
    Public Sub NearestVertexOnTheSecondPart()
        ' Part 2 is (0,10)-(10,10)-(20,10); a point near its end is nearest to the last vertex.
        Dim line As New RasMapperLib.Polyline(Pts(0, 0, 10, 0, 0, 10, 10, 10, 20, 10), {0, 2})
        Dim pop = line.NearestPointOnPolyline(New RasMapperLib.PointM(19, 11))
        Dim dist As Double
        Assert.Equal(4, line.NearestPointIndex(pop, dist))
        Assert.Equal(1.0, dist, 6)
    End Sub
End Class
