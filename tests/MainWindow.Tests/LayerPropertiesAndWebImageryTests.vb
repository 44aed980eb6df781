''' <summary>
''' A layer's properties window opened from its context menu, and Tools > "Add Web Imagery ...".
''' </summary>
<Collection("Window")>
Public Class LayerPropertiesAndWebImageryTests

    <Fact>
    Public Sub OpenAttributeTableOfAShapefileLayerShowsItsRows()
        Dim dir = NewFolder()
        Dim shp = MapLayerTests.WriteLines(dir)
        Window.Run(Sub()
                       Dim form = OpenWindow(dir)
                       form.AddFiles({shp})
                       ContextItem(form.MapLayersGroup.Nodes(0), "Open Attribute Table").PerformClick()
                       ' The menu item opens the properties window, and Single also checks that
                       ' exactly one is open.
                       Dim props = Application.OpenForms.OfType(Of LayerProperties)().Single()
                       Dim rows = AllControls(props).OfType(Of DataGridView)().Single(Function(g) g.Name = "dgvFeature").Rows
                       ' The grid's trailing new-row placeholder is skipped, so only the
                       ' shapefile's feature rows are counted.
                       Assert.Equal(2, rows.Cast(Of DataGridViewRow)().Count(Function(r) Not r.IsNewRow))
                   End Sub)
    End Sub

    <Fact>
    Public Sub AddWebImageryWritesADescriptionThatGdalOpens()
        Dim dir = NewFolder()
        Window.Run(Sub()
                       Dim form = OpenWindow(dir)
                       ' The handler is registered before the menu click that shows the dialog,
                       ' and it accepts the dialog's defaults.
                       WhenShown(Function(f) TypeOf f Is GDALWMS, Sub(dlg) Button(dlg, "OK").PerformClick())
                       MenuItem(form, "Tools", "Add Web Imagery ...").PerformClick()
                       Dim wms = form.MapLayersGroup.Nodes.OfType(Of WMSLayer)().Single()
                       ' With those defaults, the description is written as OpenStreetMap.xml in
                       ' the project's Web Imagery folder.
                       Assert.Equal(Path.Combine(dir, "Web Imagery", "OpenStreetMap.xml"), wms.SourceFilename)
                       Using r As New Geospatial.GDALAssist.GDALRaster(wms.SourceFilename)
                           ' GDAL opening the XML with its WMS driver and reporting three bands
                           ' shows the written description is one GDAL reads.
                           Assert.Equal("WMS", r.DriverShortName)
                           Assert.Equal(3, r.GetBandCount())
                       End Using
                   End Sub)
    End Sub
End Class
