' Structure identifiers: one naming a connection and one naming a river station are simply unequal.
Public Class StructureIdentifierTests

    <Fact>
    Public Sub ConnectionAndRiverStationIdentifiersDoNotMatch()
        Dim conn As New RasMapperLib.StructureIdentifier("Levee")
        Dim rs As New RasMapperLib.StructureIdentifier("Creek", "Upper", "100")
        Assert.False(conn.Matches(rs))
        Assert.False(rs.Matches(conn))
    End Sub
End Class
