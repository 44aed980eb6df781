' Rows of a table appended to points already held, and a closed ring thinned by the
' Douglas-Peucker filter.
Public Class Point2DCollectionTests

    <Fact>
    Public Sub RowsAppendedToMorePointsThanRowsAreAdded()
        Dim pts As New RasMapperLib.Point2DCollection()
        pts.Add(New RasMapperLib.Point2D(0, 0))
        pts.Add(New RasMapperLib.Point2D(1, 1))
        pts.Add(New RasMapperLib.Point2D(2, 2))

        pts.AddRange(New Single(,) {{7, 8}}, 0, 1)

        Assert.Equal(4, pts.Count)
        Assert.Equal(7.0F, pts(3).X)
        Assert.Equal(8.0F, pts(3).Y)
    End Sub

    ' A square ring that starts and ends at the same corner keeps all its corners.
    <Fact>
    Public Sub AClosedRingKeepsItsCornersWhenFiltered()
        Dim ring As New RasMapperLib.Point2DCollection()
        For Each c In {(0, 0), (10, 0), (10, 10), (0, 10), (0, 0)}
            ring.Add(New RasMapperLib.Point2D(c.Item1, c.Item2))
        Next

        Assert.Equal(5, ring.Filter(0.1F).Count)
        Assert.Equal(5, ring.Filter_UPSCALEDOUBLE(0.1F).Count)
    End Sub
End Class
