' A 2D flow area's hydraulic property tables computed from its menu ("Compute 2D Flow Areas
' Hydraulic Tables") and opened at a cell from the map's right-click menu ("Plot Property Table" >
' "Cell: Volume - Elevation", MeshTablesPlot), whose table shows the cell's volume against
' elevation over the terrain. The geometry's terrain association shown by "RAS Geometry
' Properties" and changed in the Geometries group's "Manage Geometry Associations..." dialog
' (ManageGeometryTerrains), and kept in the geometry file. This class uses the project window,
' STA runner and helpers of GeometryFeatureSetTests.
<Collection("GDAL")>
Public Class GeometryTablesTests

    Private Shared Function FindControl(Of T As System.Windows.Forms.Control)(form As System.Windows.Forms.Form, name As String) As T
        Return DirectCast(form.Controls.Find(name, True).Single(), T)
    End Function

    <Fact>
    Public Sub CellVolumeTableIsComputedFromTheMenuAndPlottedAtTheCell()
        RunSta(
            Sub()
                GeometryFeatureSetTests.WithMapper(
                    Sub(dir)
                        Dim geom = GeometryFeatureSetTests.MeshedGeometry(dir)
                        geom.LoadSaveAllLayers()
                        Assert.NotEqual(RasMapperLib.TablesStatus.Good, geom.D2FlowArea.ContainsCurrentTables(0).Status)

                        GeometryFeatureSetTests.ClickLayerMenu(geom.D2FlowArea, "Compute 2D Flow Areas Hydraulic Tables")
                        Assert.Equal(RasMapperLib.TablesStatus.Good, geom.D2FlowArea.ContainsCurrentTables(0).Status)

                        ' Right-click on the map inside a cell: its "Plot Property Table" submenu.
                        Dim mesh = DirectCast(geom.D2FlowArea.Feature(0), RasMapperLib.MeshFV2D)
                        Dim p As New RasMapperLib.PointM(2230, 230)
                        Dim cell = Enumerable.Range(0, mesh.NonVirtualCellCount).Single(Function(c) mesh.CellPolygon(c).Contains(p))
                        Dim cms As New System.Windows.Forms.ContextMenuStrip()
                        geom.D2FlowArea.RightClickContextMenuStripItems(0, 0, p, 1, cms)
                        Dim tables = cms.Items.OfType(Of System.Windows.Forms.ToolStripMenuItem)().Single(Function(i) i.Text.Trim() = "Plot Property Table")
                        tables.DropDownItems.OfType(Of System.Windows.Forms.ToolStripMenuItem)().Single(Function(i) i.Text = "Cell: Volume - Elevation").PerformClick()

                        Dim plot = System.Windows.Forms.Application.OpenForms.OfType(Of RasMapperLib.MeshTablesPlot)().Single()
                        Try
                            ' The volume pane's Table tab.
                            FindControl(Of System.Windows.Forms.TabControl)(plot, "tabCtrl1").SelectedIndex = 1
                            Dim dt = DirectCast(FindControl(Of System.Windows.Forms.DataGridView)(plot, "dgv1").DataSource, System.Data.DataTable)
                            Assert.NotNull(dt)
                            Assert.Equal({" ", "Volume (m" & ChrW(179) & ")", "Elevation (m)"}, dt.Columns.Cast(Of System.Data.DataColumn)().Select(Function(c) c.ColumnName))
                            Dim rows = dt.Rows.Cast(Of System.Data.DataRow)().Select(Function(r) (V:=CDbl(r(1)), Z:=CDbl(r(2)))).ToList()
                            Assert.InRange(rows.Count, 2, 100)

                            ' The ground, 100 + 0.01 (x - 1990.5), under the square 50 m cell: dry at its lowest edge,
                            ' and wet all over at the top, where the volume is the cell's area times the depth over its
                            ' mean ground (within 1%: the ground is binned in 256 steps of its 0.5 m rise).
                            Dim cellPoly = mesh.CellPolygon(cell)
                            Dim xs = Enumerable.Range(0, cellPoly.Count).Select(Function(k) cellPoly.X(k)).ToList()
                            Dim ground As Func(Of Double, Double) = Function(x) 100 + 0.01 * (x - 1990.5)
                            Dim area = Math.Abs(cellPoly.Area)
                            Assert.Equal(2500, area, 0)
                            Assert.Equal(0, rows.First().V, 3)
                            Assert.Equal(ground(xs.Min()), rows.First().Z, 2)
                            Dim top = rows.Last()
                            Assert.Equal(ground(xs.Max()), top.Z, 1)
                            Dim full = area * (top.Z - ground((xs.Min() + xs.Max()) / 2))
                            Assert.InRange(top.V, full * 0.99, full * 1.01)
                            Assert.True(rows.Zip(rows.Skip(1), Function(a, b) b.V > a.V AndAlso b.Z > a.Z).All(Function(ok) ok))

                            ' The area pane holds the cell's first face, a straight edge of level ground: its flow area is
                            ' its length times the depth.
                            Dim face = mesh.FaceSegment(mesh.CellFaces(cell)(0))
                            Assert.Equal(face.MinX, face.MaxX)
                            FindControl(Of System.Windows.Forms.TabControl)(plot, "tabCtrl2").SelectedIndex = 1
                            Dim faceRows = DirectCast(FindControl(Of System.Windows.Forms.DataGridView)(plot, "dgv2").DataSource, System.Data.DataTable).Rows.Cast(Of System.Data.DataRow)().ToList()
                            Assert.InRange(faceRows.Count, 2, 100)
                            Assert.All(faceRows, Sub(r) Assert.Equal(face.Length * (CDbl(r(2)) - ground(face.MinX)), CDbl(r(1)), 2))
                        Finally
                            plot.Close()
                        End Try
                    End Sub)
            End Sub)
    End Sub

    ''' <summary>Opens the group's right-click menu (as the layer tree does) and clicks the named item.</summary>
    Private Shared Sub ClickGroupMenu(group As System.Windows.Forms.TreeNode, text As String)
        Dim cms = group.ContextMenuStrip
        cms.Show(New System.Drawing.Point(0, 0))
        Dim item = cms.Items.OfType(Of System.Windows.Forms.ToolStripMenuItem)().Single(Function(i) i.Text = text)
        cms.Close()
        item.PerformClick()
    End Sub

    <Fact>
    Public Sub TerrainChosenInTheAssociationsDialogIsKeptInTheGeometryFile()
        RunSta(
            Sub()
                GeometryFeatureSetTests.WithMapper(
                    Sub(dir)
                        Dim mapper = RasMapperLib.SharedData.RasMapper
                        ' Two terrains in the project, and a geometry added as the host's "Add New Geometry" answer adds it.
                        Dim sloping = GeometryFeatureSetTests.SlopingTerrain(dir)
                        Dim flatDir = Directory.CreateDirectory(Path.Combine(dir, "Flat")).FullName
                        Dim flat As New RasMapperLib.TerrainLayer("Flat", CreateTerrain(flatDir, WriteTiff(Path.Combine(flatDir, "flat.tif"), 1990, 510, 20, 20, Function(r, c) 100.0F)))
                        mapper.TerrainsGroup.Nodes.Add(sloping)
                        mapper.TerrainsGroup.Nodes.Add(flat)
                        Dim geomFile = GeometryFeatureSetTests.NewGeometry(dir).SourceFilename
                        mapper.GeometriesGroup.AddNewGeometry(Path.ChangeExtension(geomFile, Nothing), "Creek")
                        Dim geom = mapper.GeometriesGroup.FindGeometry(geomFile)
                        geom.Terrain = sloping

                        ' "RAS Geometry Properties" shows the terrain the geometry is associated with.
                        Dim terrainShown As Func(Of String) =
                            Function()
                                GeometryFeatureSetTests.ClickLayerMenu(geom, "RAS Geometry Properties")
                                Dim props = System.Windows.Forms.Application.OpenForms.OfType(Of RasMapperLib.RasGeometryProperties)().Single()
                                Dim shown = FindControl(Of System.Windows.Forms.Label)(props, "lblTerrainLayerName").Text
                                FindControl(Of System.Windows.Forms.Button)(props, "btnClose").PerformClick()
                                Return shown
                            End Function
                        Assert.Equal("Terrain", terrainShown())

                        ' "Manage Geometry Associations...": the geometry's row shows its terrain, and the other is chosen.
                        Dim before As String = Nothing
                        Dim timer As New System.Windows.Forms.Timer With {.Interval = 200}
                        AddHandler timer.Tick,
                            Sub()
                                Dim dlg = System.Windows.Forms.Application.OpenForms.OfType(Of RasMapperLib.ManageGeometryTerrains)().FirstOrDefault(Function(f) f.Visible)
                                If dlg Is Nothing Then Return
                                timer.Stop()
                                Dim row = FindControl(Of System.Windows.Forms.DataGridView)(dlg, "dgv").Rows.Cast(Of System.Windows.Forms.DataGridViewRow)().Single(Function(r) CStr(r.Cells(1).Value) = "Creek")
                                before = CStr(row.Cells(2).Value)
                                row.Cells(2).Value = "Flat"
                                FindControl(Of System.Windows.Forms.Button)(dlg, "btnClose").PerformClick()
                            End Sub
                        timer.Start()
                        ClickGroupMenu(mapper.GeometriesGroup, "Manage Geometry Associations...")
                        timer.Dispose()

                        Assert.Equal("Terrain", before)
                        Assert.Equal("Flat", terrainShown())
                        Assert.Equal(Path.GetFullPath(flat.SourceFilename), Path.GetFullPath(RasMapperLib.RASGeometry.GetAssociatedTerrainFilename(geomFile)))
                        Assert.Equal(Path.GetFullPath(flat.SourceFilename), Path.GetFullPath(New RasMapperLib.RASGeometry(geomFile).TerrainFilename))
                    End Sub)
            End Sub)
    End Sub

End Class
