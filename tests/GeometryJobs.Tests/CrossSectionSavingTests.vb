' A cross section drawn on a new geometry before any terrain is associated, given its Manning's n
' values, the geometry saved (as Save Geometry does, RASGeometry.LoadSaveAllLayers) and reopened.
<Collection("GDAL")>
Public Class CrossSectionSavingTests

    <Fact>
    Public Sub ManningsNOfASectionDrawnWithoutATerrainIsSaved()
        GeometryFeatureSetTests.WithMapper(
            Sub(dir)
                Dim geomFile As String = Path.Combine(dir, "Project.g01.hdf")
                Dim geom = RasMapperLib.RASGeometry.CreateEmpty(geomFile, "Creek", RasMapperLib.SharedData.EnumUnits.SIUnits)
                geom.XS.AddFeature(New RasMapperLib.Polyline(New RasMapperLib.PointMs({500.0, 500.0}, {300.0, 700.0})))
                geom.XS.SetManningsN(0, New RasMapperLib.Point2DCollection(New List(Of RasMapperLib.Point2D) From {
                    New RasMapperLib.Point2D(0, 0.06F), New RasMapperLib.Point2D(100, 0.035F), New RasMapperLib.Point2D(300, 0.05F)}))
                geom.LoadSaveAllLayers()

                Dim back As New RasMapperLib.RASGeometry(geomFile)
                Assert.Equal(1, back.XS.FeatureCount())
                Assert.Equal({0.06F, 0.035F, 0.05F}, back.XS.GetManningsN(0).Select(Function(p) p.Y).ToArray())
            End Sub)
    End Sub
End Class
