' A shapefile is read back (ShapefileStorage.LoadFeatureTable, through Layer.FromFiles) with each
' feature's attributes taken from its own .dbf record.
<Collection("GDAL")>
Public Class ShapefileStorageTests

    <Fact>
    Public Sub FeaturesAfterANullShapeKeepTheirOwnAttributes()
        Dim shp As String = Path.Combine(NewFolder(), "Gauges.shp")
        Dim layer As New RasMapperLib.PointFeatureLayer("Gauges", shp)
        layer.AddAttributeColumn("Name", GetType(String))
        layer.AddFeature(New RasMapperLib.Point(1, 1))("Name") = "A"
        layer.AddFeature(New RasMapperLib.Point(2, 2))("Name") = "B"
        layer.AddFeature(New RasMapperLib.Point(3, 3))("Name") = "C"
        Assert.True(layer.Save())
        ' The second record becomes a null shape (type 0); its offset in words is the .shx's second entry, big-endian.
        Dim shx As Byte() = File.ReadAllBytes(Path.ChangeExtension(shp, "shx"))
        Dim shpBytes As Byte() = File.ReadAllBytes(shp)
        Dim rec As Integer = ((CInt(shx(108)) << 24) Or (CInt(shx(109)) << 16) Or (CInt(shx(110)) << 8) Or shx(111)) * 2
        Array.Copy(BitConverter.GetBytes(0), 0, shpBytes, rec + 8, 4)
        File.WriteAllBytes(shp, shpBytes)

        Dim back = CType(RasMapperLib.Layer.FromFiles({shp}).Single(), RasMapperLib.FeatureLayer)

        Assert.Equal(2, back.FeatureCount())
        Assert.Equal({"A", "C"}, back.FeatureTable().Rows.Cast(Of System.Data.DataRow).Select(Function(r) CStr(r("Name"))))
        Assert.Equal(3.0, CType(back.Feature(1), RasMapperLib.Point).X, 6)
    End Sub
End Class
