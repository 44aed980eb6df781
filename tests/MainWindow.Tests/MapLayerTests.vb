Imports System.Reflection

''' <summary>
''' Map jobs of the main window with a shapefile beside a GeoTIFF: the layers saved in the project
''' and read back, Zoom To Layer from the layer's own context menu, and the mouse wheel zoom.
''' </summary>
<Collection("Window")>
Public Class MapLayerTests

    ''' <summary>A polyline shapefile of two lines inside x 2..6, y 3..5, saved through the feature layer.</summary>
    Friend Shared Function WriteLines(dir As String) As String
        Dim shp As String = Path.Combine(dir, "lines.shp")
        Dim layer As New PolylineFeatureLayer("lines", shp)
        layer.AddFeature(New Polyline(New PointMs({2.0, 6.0}, {3.0, 5.0})))
        layer.AddFeature(New Polyline(New PointMs({2.0, 4.0, 6.0}, {5.0, 3.0, 4.0})))
        Assert.True(layer.Save())
        Return shp
    End Function

    <Fact>
    Public Sub FiaToolsMapDrawsTheShapefileLinesOverTheGeoTiff()
        Dim dir = NewFolder()
        Dim tif = WriteTiff(dir, "terrain")
        Dim shp = WriteLines(dir)
        Dim onLine, offLine As System.Drawing.Color
        Window.Run(Sub()
                       Dim look As New System.Windows.Forms.Timer With {.Interval = 100}
                       AddHandler look.Tick, Sub()
                                                 look.Stop()
                                                 Dim form = SharedData.RasMapper
                                                 Dim frame = form.OnscreenFrame()
                                                 ' (4, 4) is the middle of the first line; (8, 8) is on the raster only.
                                                 Dim p = frame.Raster.PixelPoint(New PointM(4, 4))
                                                 onLine = Enumerable.Range(-1, 3).SelectMany(Function(dy) Enumerable.Range(-1, 3).Select(Function(dx) frame.BitmapBase.GetPixel(p.X + dx, p.Y + dy))).
                                                     OrderBy(Function(c) c.GetBrightness()).First()
                                                 Dim q = frame.Raster.PixelPoint(New PointM(8, 8))
                                                 offLine = frame.BitmapBase.GetPixel(q.X, q.Y)
                                                 MenuItem(form, "File", "Exit").PerformClick()
                                             End Sub
                       look.Start()
                       ' The first file listed is the top layer of the tree, drawn over the ones below it.
                       Dim verb As New FiaTools.LaunchMapper With {.MapList = shp & ", " & tif}
                       Assert.Equal(0, verb.Execute())
                   End Sub)
        ' The pen is black; the raster's colour ramp is blue there.
        Assert.True(onLine.R < 64 AndAlso onLine.G < 64 AndAlso onLine.B < 64, onLine.ToString())
        Assert.True(offLine.B > 128, offLine.ToString())
    End Sub

    <Fact>
    Public Sub ShapefileAndGeoTiffLayersAreSavedAndReadBack()
        Dim dir = NewFolder()
        Dim tif = WriteTiff(dir, "terrain")
        Dim shp = WriteLines(dir)
        Dim rasmap = Path.Combine(dir, "lines.rasmap")
        Window.Run(Sub()
                       Dim com As New RASMapperCom()
                       com.ShowRasMapper(rasmap, "")
                       Dim form = SharedData.RasMapper
                       form.AddFiles({tif, shp})
                       MenuItem(form, "File", "Save").PerformClick()
                       form.ForceCloseProject()

                       com.ShowRasMapper(rasmap, "")
                       Dim back = SharedData.RasMapper
                       Assert.NotSame(form, back)
                       Assert.Equal({"terrain", "lines"}, LayerNames(back.MapLayersGroup))
                       Assert.IsType(Of InterpolatedLayer)(back.MapLayersGroup.Nodes(0))
                       Dim lines = Assert.IsType(Of PolylineFeatureLayer)(back.MapLayersGroup.Nodes(1))
                       Assert.Equal(Path.GetFullPath(shp), Path.GetFullPath(lines.SourceFilename))
                       Assert.Equal(2, lines.FeatureCount())
                       Assert.Equal(3, lines.Polyline(1).Count)
                   End Sub)
    End Sub

    <Fact>
    Public Sub ZoomToLayerFromItsContextMenuShowsTheLayer()
        Dim dir = NewFolder()
        Dim tif = WriteTiff(dir, "terrain")
        Dim shp = WriteLines(dir)
        Window.Run(Sub()
                       Dim com As New RASMapperCom()
                       com.ShowRasMapper(Path.Combine(dir, "zoom.rasmap"), "")
                       Dim form = SharedData.RasMapper
                       form.AddFiles({tif, shp})
                       Dim lines = DirectCast(form.MapLayersGroup.Nodes(1), Layer)
                       ' The full view shows the whole 10 x 10 raster.
                       Assert.True(form.ExtentUsed.DeltaX >= 10 AndAlso form.ExtentUsed.DeltaY >= 10)

                       Dim cms = lines.ContextMenuStrip
                       cms.Show(lines.TreeView, New System.Drawing.Point(5, 5))
                       Dim zoom = cms.Items.OfType(Of ToolStripMenuItem)().First(Function(i) i.Text = "Zoom To Layer")
                       cms.Close()
                       zoom.PerformClick()

                       ' The view is the layer's extent and a tenth more, widened in one direction to the window's shape.
                       Dim used = form.ExtentUsed
                       Dim layerExtent = lines.Extent
                       Assert.Equal(4.0, layerExtent.DeltaX, 6)
                       Assert.Equal(2.0, layerExtent.DeltaY, 6)
                       Assert.Equal(1.1, Math.Min(used.DeltaX / layerExtent.DeltaX, used.DeltaY / layerExtent.DeltaY), 1)
                       Dim cell = Math.Max(used.DeltaX / form.Raster.Cols, used.DeltaY / form.Raster.Rows)
                       Assert.Equal(4.0, used.CenterPointM().X, tolerance:=cell)
                       Assert.Equal(4.0, used.CenterPointM().Y, tolerance:=cell)
                   End Sub)
    End Sub

    <Fact>
    Public Sub MouseWheelZoomsInAboutTheCursor()
        Dim dir = NewFolder()
        Dim tif = WriteTiff(dir, "terrain")
        Window.Run(Sub()
                       Dim com As New RASMapperCom()
                       com.ShowRasMapper(Path.Combine(dir, "wheel.rasmap"), "")
                       Dim form = SharedData.RasMapper
                       form.AddFiles({tif})
                       Dim before = form.ExtentUsed
                       Dim pic = form.Controls.Find("pic", True).Single()
                       ' The cursor a quarter of the way in from the top-left corner of the map.
                       Dim x = pic.Width \ 4, y = pic.Height \ 4
                       Dim under = form.Raster.CellCenter(y, x)

                       ' One notch forward, as the mouse raises it over the map.
                       Dim onWheel = GetType(Control).GetMethod("OnMouseWheel", BindingFlags.NonPublic Or BindingFlags.Instance)
                       onWheel.Invoke(pic, {New MouseEventArgs(MouseButtons.None, 0, x, y, 120)})

                       ' The map is redrawn at the new extent once the wheel has been still for a moment.
                       Dim wait = Stopwatch.StartNew()
                       Do While form.ExtentUsed.EqualXY(before) AndAlso wait.ElapsedMilliseconds < 10000
                           Application.DoEvents()
                           Thread.Sleep(20)
                       Loop
                       Dim after = form.ExtentUsed
                       Assert.Equal(0.9 * before.DeltaX, after.DeltaX, 6)
                       Assert.Equal(0.9 * before.DeltaY, after.DeltaY, 6)
                       ' The map point under the cursor keeps its place on screen.
                       Dim cell = before.DeltaX / form.Raster.Cols
                       Assert.Equal(under.X, after.MinX + (under.X - before.MinX) * 0.9, tolerance:=cell)
                       Assert.Equal(under.Y, after.MaxY - (before.MaxY - under.Y) * 0.9, tolerance:=cell)
                   End Sub)
    End Sub
End Class
