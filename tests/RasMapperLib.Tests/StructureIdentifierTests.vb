' Structure and group identifiers: one naming a connection and one naming a river station are
' simply unequal, and identifiers that are equal hash alike, so group lookups find them.
Public Class StructureIdentifierTests

    <Fact>
    Public Sub ConnectionAndRiverStationIdentifiersDoNotMatch()
        Dim conn As New RasMapperLib.StructureIdentifier("Levee")
        Dim rs As New RasMapperLib.StructureIdentifier("Creek", "Upper", "100")
        Assert.False(conn.Matches(rs))
        Assert.False(rs.Matches(conn))
    End Sub

    <Fact>
    Public Sub EqualGroupIdentifiersHashAlike()
        ' Equal after trimming, and equal through the connection name alone.
        Dim trimmed As New RasMapperLib.StructureGroupIdentifier("Creek", "Upper", "100 ", "", "Gate #1")
        Dim plain As New RasMapperLib.StructureGroupIdentifier("Creek", "Upper", "100", "", "Gate #1")
        Dim byConn As New RasMapperLib.StructureGroupIdentifier("Creek", "Upper", "100", "Levee", "Gate #1")
        Dim connOnly As New RasMapperLib.StructureGroupIdentifier("", "", "", "Levee", "Gate #1")
        Assert.True(trimmed.Equals(plain))
        Assert.True(byConn.Equals(connOnly))
        Dim lookup As New HashSet(Of RasMapperLib.StructureGroupIdentifier) From {trimmed, byConn}
        Assert.True(lookup.Contains(plain))
        Assert.True(lookup.Contains(connOnly))
    End Sub
End Class
