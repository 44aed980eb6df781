' Filling raster cells from a mesh cell's edges: a cell is filled when its center lies inside.
Public Class RasterizePolygonTests

    <Fact>
    Public Sub DiamondWithTopAndBottomOnCenterLinesFillsOnlyItsInside()
        ' Cells of 1 over 0..10, centers at .5. The diamond (5,7.5) (7,5.5) (5,3.5) (3,5.5) has every
        ' vertex on a center line; 4 centers on y 5.5 and 2 on each of y 4.5 and 6.5 lie inside.
        Dim xy = {5, 7.5, 7, 5.5, 5, 3.5, 3, 5.5}
        Dim edges As New List(Of RasMapperLib.Mesh.Segment2Double)
        For i = 0 To 6 Step 2
            Dim j = (i + 2) Mod 8
            edges.Add(New RasMapperLib.Mesh.Segment2Double With {.A = New RasMapperLib.Point2Double(xy(i), xy(i + 1)), .B = New RasMapperLib.Point2Double(xy(j), xy(j + 1))})
        Next
        Dim cells As New List(Of Integer)
        Dim rasterizer As New RasMapperLib.RasterizePolygon(New RasMapperLib.RasterM(10, 10, 10, 0, 10, 0))
        rasterizer.ComputeCells(edges, Sub(n) cells.Add(n))
        Assert.Equal(8, cells.Count)
    End Sub

    <Fact>
    Public Sub DiamondAsSegmentMEdgesFillsOnlyItsInside()
        ' The same diamond through the SegmentM edge list.
        Dim xy = {5, 7.5, 7, 5.5, 5, 3.5, 3, 5.5}
        Dim edges As New List(Of RasMapperLib.SegmentM)
        For i = 0 To 6 Step 2
            Dim j = (i + 2) Mod 8
            edges.Add(New RasMapperLib.SegmentM(New RasMapperLib.PointM(xy(i), xy(i + 1)), New RasMapperLib.PointM(xy(j), xy(j + 1))))
        Next
        Dim cells As New List(Of Integer)
        Dim rasterizer As New RasMapperLib.RasterizePolygon(New RasMapperLib.RasterM(10, 10, 10, 0, 10, 0))
        rasterizer.ComputeCells(edges, Sub(n) cells.Add(n))
        Assert.Equal(8, cells.Count)
    End Sub
End Class
