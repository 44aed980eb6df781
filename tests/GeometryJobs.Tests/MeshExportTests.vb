' The 2D flow area's Export menu, "Create Polygon Shapefile for 2D Cells", "Create Point
' Shapefile for 2D Cells" and "Create Flow Paths Shapefile for 2D meshes", on a geometry with a
' meshed 2D area over a terrain and its hydraulic tables; each asks for the shapefile name, writes
' it and adds it to the map layers.
<Collection("GDAL")>
Public Class MeshExportTests

    ''' <summary>Opens the layer's right-click menu and clicks the item of its "Export Layer" menu, answering the file dialog with shp.</summary>
    Private Shared Sub Export(layer As RasMapperLib.Layer, text As String, shp As String)
        Dim cms = layer.ContextMenuStrip
        cms.Show(New System.Drawing.Point(0, 0))
        Dim export = cms.Items.OfType(Of System.Windows.Forms.ToolStripMenuItem)().Single(Function(i) i.Text = "Export Layer")
        Dim item = export.DropDownItems.OfType(Of System.Windows.Forms.ToolStripMenuItem)().Single(Function(i) i.Text = text)
        cms.Close()
        FeatureEditorToolbarTests.AnswerFileDialog(Nothing, shp)
        item.PerformClick()
    End Sub

    <Fact>
    Public Sub CellPolygonsPointsAndFlowPathsAreExportedToShapefiles()
        RunSta(
            Sub()
                GeometryFeatureSetTests.WithMapper(
                    Sub(dir)
                        Dim geom = GeometryFeatureSetTests.MeshedGeometry(dir)
                        geom.LoadSaveAllLayers()
                        Assert.True(geom.CompleteForComputations())
                        Dim mesh = DirectCast(geom.D2FlowArea.Feature(0), RasMapperLib.MeshFV2D)
                        Dim cells As Integer = mesh.NonVirtualCellCount

                        Dim shp As String = Path.Combine(dir, "Cells.shp")
                        Export(geom.D2FlowArea, "Create Polygon Shapefile for 2D Cells", shp)
                        Dim polys = Assert.IsType(Of RasMapperLib.PolygonFeatureLayer)(RasMapperLib.Layer.FromFiles({shp}).Single())
                        Assert.Equal(cells, polys.FeatureCount())
                        ' The cells tile the 500 x 500 area; the one around (2225, 225) is a 50 m square.
                        Dim areas = Enumerable.Range(0, cells).Select(Function(i) Math.Abs(CType(polys.Feature(i), RasMapperLib.Polygon).Area)).ToList()
                        Assert.Equal(250000.0, areas.Sum(), 3)
                        Dim inner = Enumerable.Range(0, cells).Single(Function(i) CType(polys.Feature(i), RasMapperLib.Polygon).Contains(New RasMapperLib.PointM(2225, 225)))
                        Assert.Equal(2500.0, areas(inner), 3)
                        Assert.Contains(RasMapperLib.SharedData.RasMapper.MapLayersGroup.Nodes.OfType(Of RasMapperLib.FeatureLayer)(), Function(l) l.SourceFilename = shp)

                        Dim pts As String = Path.Combine(dir, "CellPoints.shp")
                        Export(geom.D2FlowArea, "Create Point Shapefile for 2D Cells", pts)
                        Dim points = Assert.IsType(Of RasMapperLib.PointFeatureLayer)(RasMapperLib.Layer.FromFiles({pts}).Single())
                        Assert.Equal(cells, points.FeatureCount())

                        ' Every cell, the outer (virtual) ones too, gets a path; on ground rising eastwards the cell flows to its west neighbour
                        ' (the .dbf keeps the first 10 letters of "Downstream Cell Index").
                        Dim paths As String = Path.Combine(dir, "FlowPaths.shp")
                        Export(geom.D2FlowArea, "Create Flow Paths Shapefile for 2D meshes", paths)
                        Dim flow = Assert.IsType(Of RasMapperLib.PolylineFeatureLayer)(RasMapperLib.Layer.FromFiles({paths}).Single())
                        Assert.Equal(mesh.CellCount, flow.FeatureCount())
                        Dim west = Enumerable.Range(0, cells).Single(Function(i) CType(polys.Feature(i), RasMapperLib.Polygon).Contains(New RasMapperLib.PointM(2175, 225)))
                        Assert.Equal(west, CInt(flow.FeatureRow(inner)("Downstream")))
                    End Sub)
            End Sub)
    End Sub
End Class
