Imports System.Reflection

''' <summary>
''' The Add Web Terrain form, opened through its door AddWebTerrain.ShowAddWebTerrain over the main
''' window: what it takes from the project and the map without going to the web.
''' </summary>
<Collection("Window")>
Public Class AddWebTerrainTests

    <Fact>
    Public Sub ShowAddWebTerrainOpensTheFormThatTakesItsRequestExtentFromTheMapView()
        Dim dir = NewFolder()
        Dim tif = WriteTiff(dir, "terrain")
        Window.Run(Sub()
                       Dim form = OpenWindow(dir)
                       SharedData.SRSFilename = WritePrj(dir)
                       form.AddFiles({tif})

                       Dim usgs = AddWebTerrain.ShowAddWebTerrain(AddWebTerrain.WebSource.USGS)
                       Assert.True(usgs.Visible)
                       Assert.Same(usgs, AddWebTerrain.ShowAddWebTerrain(AddWebTerrain.WebSource.USGS))
                       Dim grid = AddWebTerrain.ShowAddWebTerrain(AddWebTerrain.WebSource.GRiD)
                       Assert.NotSame(usgs, grid)
                       ' Each source offers its own product types.
                       Dim types = Function(f As Form) DirectCast(AllControls(f).First(Function(c) c.Name = "cbDataType"), ComboBox).Items.Cast(Of String)()
                       Assert.Equal({"Elevation Models", "Topo Maps"}, types(usgs))
                       Assert.Equal({"Elevation Models"}, types(grid))

                       ' The request extent of the first extent source, Current View, is the map's view, in the project's projection.
                       Dim request = GetType(AddWebTerrain).GetMethod("GetExtentAndProjectionFromFormControls", BindingFlags.NonPublic Or BindingFlags.Instance)
                       Dim args As Object() = {False, "", Nothing, Nothing, Nothing}
                       request.Invoke(usgs, args)
                       Assert.False(CBool(args(0)), CStr(args(1)))
                       Dim ext = DirectCast(args(2), Extent), view = form.ExtentUsed
                       Assert.Equal({view.MinX, view.MaxX, view.MinY, view.MaxY}, {ext.MinX, ext.MaxX, ext.MinY, ext.MaxY})
                       Assert.True(ext.MinX <= 0 AndAlso ext.MaxX >= 10 AndAlso ext.MinY <= 0 AndAlso ext.MaxY >= 10)
                       Assert.NotNull(args(3))

                       ' Latitude/Longitude shows its corner boxes; with no corners set there is no extent.
                       DirectCast(AllControls(usgs).First(Function(c) c.Name = "cbExtentSource"), ComboBox).SelectedItem = "Latitude/Longitude"
                       Assert.True(AllControls(usgs).First(Function(c) c.Name = "tbTopLeft").Visible)
                       args = {False, "", Nothing, Nothing, Nothing}
                       request.Invoke(usgs, args)
                       Assert.True(CBool(args(0)))
                       Assert.Contains("Lat/long is invalid.", CStr(args(1)))

                       ' A GRiD query over the Current View (the stand-in finds no products) adds its product layers to Map Layers; closing the form takes them out.
                       WhenShown(Function(f) f.Text = "Unable to query GRiD.", Sub(d) Button(d, "OK").PerformClick())
                       Button(grid, "Query Products").PerformClick()
                       Assert.Contains("GRiD Products Available", LayerNames(form.MapLayersGroup))
                       Button(grid, "Close").PerformClick()
                       Assert.Equal({"terrain"}, LayerNames(form.MapLayersGroup))

                       ' A Mapzen query gives its one default row and one product feature over the request extent, the map's view; closing takes it out.
                       Dim mapzen = AddWebTerrain.ShowAddWebTerrain(AddWebTerrain.WebSource.Mapzen)
                       Button(mapzen, "Query Products").PerformClick()
                       Assert.Equal("Default Product", DirectCast(AllControls(mapzen).First(Function(c) c.Name = "dgv"), DataGridView).Rows(0).Cells("Name").Value)
                       Assert.True(Button(mapzen, "Query Products").Enabled)
                       Assert.False(AllControls(mapzen).First(Function(c) c.Name = "pbQueryProducts").Visible)
                       Dim products = form.MapLayersGroup.Nodes.OfType(Of WebPolygonLayer)().Single(Function(l) l.Text = "Mapzen Products Available")
                       Assert.Equal(1, products.FeatureCount())
                       Dim area = products.Polygon(0)
                       Assert.Equal({view.MinX, view.MaxX, view.MinY, view.MaxY}, {area.MinX, area.MaxX, area.MinY, area.MaxY})
                       Button(mapzen, "Close").PerformClick()
                       Assert.Equal({"terrain"}, LayerNames(form.MapLayersGroup))
                   End Sub)
    End Sub
End Class
