' A TIN needs some input: inputs that are all empty are refused just as missing ones are.
Public Class DelaunayTINFactoryTests

    <Fact>
    Public Sub OnlyAnEmptyMassPointSetIsRefused()
        Dim factory As New RasMapperLib.DelaunayTINFactory(0.01)
        Assert.Throws(Of ArgumentException)(Function() factory.ComputeTIN(Nothing, massPoints:=New RasMapperLib.PointMs()))
    End Sub
End Class
