' Gridded DSS precipitation: its fixed native projection is the standard hydrologic grid, the
' contiguous-USA Albers of EPSG:5070 (parallels 29.5 and 45.5, origin 23N 96W).
<Collection("GDAL")>
Public Class DssPrecipitationTests

    <Fact>
    Public Sub NativeProjectionPlacesGridPointsAsTheStandardHydrologicGrid()
        Dim native = New RasMapperLib.DSSPrecipitationProvider("precip.dss", "/SHG/BASIN/PRECIP///NEXRAD/").NativeProjection
        Dim xy As Double() = {1000000, 2000000}
        Geospatial.GDALAssist.Projector.TransformPoints(native, New Geospatial.GDALAssist.EPSGProjection(5070), xy)
        Assert.InRange(xy(0), 999990.0, 1000010.0)
        Assert.InRange(xy(1), 1999990.0, 2000010.0)
    End Sub
End Class
