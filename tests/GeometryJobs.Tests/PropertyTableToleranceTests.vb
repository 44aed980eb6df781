' A 2D flow area's property tables stay current while its tolerances are those they were computed
' with, and are out of date once a tolerance (here the face laminar depth) is changed.
<Collection("GDAL")>
Public Class PropertyTableToleranceTests

    <Fact>
    Public Sub ChangedLaminarDepthPutsTheTablesOutOfDate()
        GeometryFeatureSetTests.WithMapper(
            Sub(dir)
                Dim geom = GeometryFeatureSetTests.MeshedGeometry(dir)
                geom.LoadSaveAllLayers()
                Dim areas = geom.D2FlowArea
                areas.CreatePropertyTables(0)
                Assert.Equal(RasMapperLib.TablesStatus.Good, areas.ContainsCurrentTables(0).Status)

                areas.SetFaceLaminarDepth(0, areas.GetFaceLaminarDepth(0) + 0.1F)
                Dim state = areas.ContainsCurrentTables(0)
                Assert.Equal(RasMapperLib.TablesStatus.OutOfDate, state.Status)
                Assert.Contains(RasMapperLib.RASD2FlowArea.sFaceLaminarDepth & " changed", state.Message)
            End Sub)
    End Sub
End Class
