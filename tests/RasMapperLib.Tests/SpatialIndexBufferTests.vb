' Deleting mesh points inside a polygon and within a distance buffer of it (PointGenerator) asks the
' point index for the bins to look in: bins wholly inside, and bins to test point by point. A bin
' that no polygon edge crosses but that lies within the buffer must be among the latter.
Public Class SpatialIndexBufferTests

    <Fact>
    Public Sub ABinWithinTheBufferOfThePolygonIsTestedPointByPoint()
        ' Bins of 10 by 10 over 0..100; the square 42..58 lies in the bins of columns and rows 4 and 5.
        Dim index As New RasMapperLib.SpatialIndex(Of Integer)(New RasMapperLib.RasterM(10, 10, 100, 0, 100, 0))
        Dim square As New RasMapperLib.Polygon(New RasMapperLib.PointMs({42, 58, 58, 42}, {42, 42, 58, 58}))

        Dim inside As List(Of Integer) = Nothing
        Dim edge As List(Of Integer) = Nothing
        index.GetBinRangeBuffered(square, 5, inside, edge)

        ' The bin 30..40 left of the square reaches to 2 units from its edge, inside the buffer of 5.
        Dim leftBin As Integer = index.Raster.CellIndex(index.Raster.Row(50), index.Raster.Col(35))
        Assert.Contains(leftBin, edge)
        ' The bin 10..20 is 22 units away and stays out of both lists.
        Dim farBin As Integer = index.Raster.CellIndex(index.Raster.Row(50), index.Raster.Col(15))
        Assert.DoesNotContain(farBin, edge)
        Assert.DoesNotContain(farBin, inside)
    End Sub
End Class
