' Saving a multipoint, polyline or polygon layer whose points carry elevations
' (ShapefileStorage.WriteShapefile) and reading the shapefile back keeps each point's Z.
<Collection("GDAL")>
Public Class ShapefileZExportTests

    ''' <summary>
    ''' Four corner points of a 100 by 100 square, each with its own Z, go into a multipoint,
    ''' polyline or polygon layer, chosen by kind; any kind other than the first two falls to the
    ''' polygon branch.
    ''' </summary>
    <Theory>
    <InlineData("MultiPoint")>
    <InlineData("Polyline")>
    <InlineData("Polygon")>
    Public Sub ElevationsSurviveAShapefileRoundTrip(kind As String)
        Dim dir As String = NewFolder()
        Dim shp As String = Path.Combine(dir, kind & ".shp")
        ' The Z values are distinct and unevenly spaced, so a lost, zeroed or swapped Z shows up
        ' in the comparisons below.
        Dim zs As Double() = {10.5, 20.25, 30.75, 40.0}
        Dim pts As RasMapperLib.PointM() = {New RasMapperLib.PointM(0, 0, zs(0)), New RasMapperLib.PointM(100, 0, zs(1)),
                                             New RasMapperLib.PointM(100, 100, zs(2)), New RasMapperLib.PointM(0, 100, zs(3))}
        Dim layer As RasMapperLib.FeatureLayer
        ' make builds a new feature on each call, so the two features added below are separate
        ' objects.
        Dim make As Func(Of RasMapperLib.Feature)
        Select Case kind
            Case "MultiPoint"
                layer = New RasMapperLib.MultiPointFeatureLayer(kind)
                make = Function() New RasMapperLib.Points(New RasMapperLib.PointMs(pts))
            Case "Polyline"
                layer = New RasMapperLib.PolylineFeatureLayer(kind)
                make = Function() New RasMapperLib.Polyline(New RasMapperLib.PointMs(pts))
            Case Else
                layer = New RasMapperLib.PolygonFeatureLayer(kind)
                make = Function() New RasMapperLib.Polygon(New RasMapperLib.PointMs(pts))
        End Select
        ' Two features, so a record that lacks its Z block would be read on into the next one.
        layer.AddFeature(make())
        layer.AddFeature(make())

        Assert.True(RasMapperLib.ShapefileStorage.WriteShapefile(layer, shp))

        ' Both the feature written and the feature read back are viewed as Points, so their vertex
        ' counts and Z values can be compared index by index.
        Dim written = CType(layer.Feature(0), RasMapperLib.Points)
        Dim back = CType(CType(RasMapperLib.Layer.FromFiles({shp}).Single(), RasMapperLib.FeatureLayer).Feature(0), RasMapperLib.Points)
        Assert.Equal(written.Count, back.Count)
        ' Sorting compares the first four Z values held in memory with the input as a set,
        ' whatever their vertex order; the next line then checks the whole sequence against the
        ' one read from the file.
        Assert.Equal(zs.OrderBy(Function(z) z), Enumerable.Range(0, 4).Select(Function(i) written.Z(i)).OrderBy(Function(z) z))
        Assert.Equal(Enumerable.Range(0, written.Count).Select(Function(i) written.Z(i)), Enumerable.Range(0, back.Count).Select(Function(i) back.Z(i)))
    End Sub
End Class
