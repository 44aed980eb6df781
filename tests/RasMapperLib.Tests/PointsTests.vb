' Points built from a PointMs keep them in a fixed-size array; deleting some by index must still work.
Public Class PointsTests

    Private Class DeletablePoints
        Inherits RasMapperLib.Points
        Public Sub New(pms As RasMapperLib.PointMs)
            MyBase.New(pms)
        End Sub
        Public Sub Delete(ParamArray indexes() As Integer)
            DeletePoints_InternalMutable(indexes)
        End Sub
    End Class

    <Fact>
    Public Sub DeletingByIndexRemovesThosePoints()
        Dim pts As New DeletablePoints(New RasMapperLib.PointMs({0, 1, 2}, {0, 0, 0}))
        pts.Delete(1)
        Assert.Equal({0.0, 2.0}, pts.Select(Function(p) p.X))
    End Sub
End Class
