' The Con/Span arch culvert outline (CulvertShapeOperations.ConspanCulvert) for a span and rise of
' the maker's table: the outline runs from the right springing over the crown to the left one.
Public Class CulvertShapeTests

    <Fact>
    Public Sub ConspanOfATableSizeReachesItsRiseAtTheCrown()
        ' The 12 ft span of the table has a rise of 3 ft.
        Dim dxy As New List(Of RasMapperLib.Point2Double)
        RasMapperLib.CulvertShapeOperations.ConspanCulvert(3, 12, dxy)

        Assert.Equal(3.0, dxy.Max(Function(p) p.Y), 3)
        Assert.Contains(dxy, Function(p) p.X = 0 AndAlso Math.Abs(p.Y - 3) < 0.001)
        Assert.Equal(6.0, dxy.First().X, 3)
        Assert.Equal(-6.0, dxy.Last().X, 3)
    End Sub
End Class
