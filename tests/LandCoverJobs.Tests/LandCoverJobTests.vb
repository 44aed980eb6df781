' Tools > "New Land Cover ..." opens CreateLandCoverLayer; its "From a polygon
' shapefile" choice names each classification polygon by the shapefile's class field, saves the
' layer and exports its class IDs to the GeoTIFF beside the HDF. Manning's n is then set per class
' in the layer's data table (what "Edit Land Cover Data Table" edits).
<Collection("Window")>
Public Class LandCoverJobTests

    Private Shared Function Square(x As Double, y As Double, size As Double) As Polygon
        Return New Polygon(New PointMs({x, x + size, x + size, x}, {y, y, y + size, y + size}))
    End Function

    ''' <summary>Forest (x 500000..500100) beside grass (x 500100..500200), y 4000000..4000100, saved by the feature layer.</summary>
    Friend Shared Function WriteCoverShapefile(dir As String) As String
        Dim shp As String = Path.Combine(dir, "Cover.shp")
        Dim layer As New PolygonFeatureLayer("Cover", shp)
        layer.AddAttributeColumn("Class", GetType(String))
        layer.AddFeature(Square(500000, 4000000, 100))("Class") = "Forest"
        layer.AddFeature(Square(500100, 4000000, 100))("Class") = "Grass"
        Assert.True(layer.Save())
        Return shp
    End Function

    ''' <summary>The dialog's control of that name (a WithEvents control is kept in a field named with a leading "_").</summary>
    Friend Shared Function Field(Of T)(dlg As Form, name As String) As T
        Dim flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim f = If(dlg.GetType().GetField(name, flags), dlg.GetType().GetField("_" & name, flags))
        Return CType(f.GetValue(dlg), T)
    End Function

    ''' <summary>Band 1 of the GeoTIFF as grid(column, row).</summary>
    Friend Shared Function ReadBand(tif As String) As Single(,)
        Using r As New Geospatial.GDALAssist.GDALRaster(tif)
            Dim rd = r.GetNativeRaster()
            Dim grid(rd.Cols - 1, rd.Rows - 1) As Single
            r.ReadBand(1, 0, 0, rd.Cols, rd.Rows, rd.Cols, rd.Rows, grid)
            Return grid
        End Using
    End Function

    <Fact>
    Public Sub ToolsNewLandCoverFromPolygonShapefileWritesClassTiffAndTakesManningsN()
        Dim dir = NewFolder()
        Dim shp = WriteCoverShapefile(dir)
        Dim hdf = Path.Combine(dir, "Land Classification", "Cover.hdf")
        Window.Run(Sub()
                       Dim form = OpenWindow(dir)
                       SharedData.SRSFilename = WritePrj(dir)
                       WhenShown(Function(f) TypeOf f Is CreateLandCoverLayer,
                                 Sub(dlg)
                                     Field(Of TextBox)(dlg, "tbFilename").Text = hdf
                                     Field(Of RadioButton)(dlg, "rbShapefile").Checked = True
                                     Field(Of TextBox)(dlg, "tbShapefile").Text = shp
                                     Field(Of ComboBox)(dlg, "cboField").SelectedItem = "Class"
                                     Field(Of TextBox)(dlg, "tbCellSize").Text = "10"
                                     Button(dlg, "Create").PerformClick()
                                 End Sub)
                       MenuItem(form, "Tools", "New Land Cover ...").PerformClick()
                       If MessageFault IsNot Nothing Then Throw New Exception("dialog", MessageFault)

                       Dim lyr = form.MapLayersGroup.Nodes.OfType(Of LandCoverLayer)().Single()
                       Assert.Equal("Cover", lyr.Name)
                       Dim forest = lyr.Classification.GetID("Forest")
                       Dim grass = lyr.Classification.GetID("Grass")
                       Assert.True(forest > 0 AndAlso grass > 0 AndAlso forest <> grass)

                       Dim ids = ReadBand(Path.ChangeExtension(hdf, "tif"))
                       Assert.Equal(20, ids.GetLength(0))
                       Assert.Equal(10, ids.GetLength(1))
                       Assert.Equal(CSng(forest), ids(2, 5))
                       Assert.Equal(CSng(grass), ids(17, 5))

                       Dim tbl = LandCoverLayer.GetClassificationVariablesAsDataTable(lyr.Classification, lyr.Parameters)
                       For Each row As System.Data.DataRow In tbl.Rows
                           row(LandCoverLayer.MANNINGS_HDF) = If(CStr(row(LandCoverLayer.DTName)) = "Forest", 0.12F, 0.035F)
                       Next
                       Assert.True(lyr.TryAssigningNewParamtersUsingTable(tbl, True))
                   End Sub)

        ' Read back from its file, n at a point in each polygon is its class's value.
        Dim back As LandCoverLayer = Nothing
        Dim err As String = ""
        Assert.True(LandCoverLayer.TryLoadLayer(hdf, back, err), err)
        Dim n = Function(x As Double, y As Double) back.GetTileValues(New Single(0) {}, New RasterM(1, 1, x + 1, x, y + 1, y), LandCoverLayer.MANNINGS_HDF)(0)
        Assert.Equal(0.12F, n(500020, 4000050))
        Assert.Equal(0.035F, n(500170, 4000050))
    End Sub

    ' A class name with a slash (or "NoData") is not a valid class: its polygon gets no class, so its
    ' cells in the GeoTIFF hold 0 (NoData) as cells outside every polygon do.
    <Fact>
    Public Sub PolygonWithInvalidClassNameGetsNoClassInTheTiff()
        Dim dir = NewFolder()
        Dim shp As String = Path.Combine(dir, "Cover.shp")
        Dim layer As New PolygonFeatureLayer("Cover", shp)
        layer.AddAttributeColumn("Class", GetType(String))
        layer.AddFeature(Square(0, 0, 10))("Class") = "Forest"
        layer.AddFeature(Square(10, 0, 10))("Class") = "Water/Lake"
        Assert.True(layer.Save())

        Dim lyr = CreateLandCoverLayer.CreateFromPolygons(Path.Combine(dir, "LC.hdf"), LandCoverLayer.LandCoverType.LandCover, shp, "Class", 1.0)
        Assert.Equal({"NoData", "Forest"}, lyr.Classification.Classes.ToArray())
        Dim ids = ReadBand(lyr.TiffFilename)
        Assert.Equal(CSng(lyr.Classification.GetID("Forest")), ids(2, 5))
        Assert.Equal(0.0F, ids(17, 5))
    End Sub

    ' "Sanitize Classification Names" on a layer whose classes are named "a/b" and "a-b" (as a raster's
    ' class table may name them) and whose table also holds a value of no current class: "a/b" becomes
    ' "a-b" while that name is still held, and "a-b" becomes "a-b (2)"; each keeps its values.
    <Fact>
    Public Sub SanitizeClassificationNamesKeepsEachClassValuesUnderItsNewName()
        Dim dir = NewFolder()
        Dim lc = CreateLandCoverLayer.CreateFromPolygons(Path.Combine(dir, "LC.hdf"), LandCoverLayer.LandCoverType.LandCover, WriteCoverShapefile(dir), "Class", 10)
        Window.Run(Sub()
                       Dim form = OpenWindow(dir)
                       form.MapLayersGroup.AddIfNotContains(lc)
                       Dim cls = CType(lc.Classification, Geospatial.Rasters.Classifications.Classification)
                       cls.Add(cls.GetID("Forest"), "a/b")
                       cls.Add(cls.GetID("Grass"), "a-b")
                       Dim n = lc.Parameters(LandCoverLayer.MANNINGS_HDF).Values
                       n.Clear()
                       n("a/b") = 0.1F
                       n("a-b") = 0.2F
                       n("Gone") = 0.3F
                       WhenShown(Function(f) f.GetType().Name = "MessageBoxForm", Sub(box) box.Close())
                       ContextItem(lc, "Sanitize Classification Names").PerformClick()
                       Assert.Equal({"NoData", "a-b", "a-b (2)"}, lc.Classification.Classes.ToArray())
                       Dim back = lc.Parameters(LandCoverLayer.MANNINGS_HDF).Values
                       Assert.Equal(0.1F, back("a-b"))
                       Assert.Equal(0.2F, back("a-b (2)"))
                   End Sub)
    End Sub

    ' Tools > New Land Cover with its default "empty" choice: the new layer holds class 0 "NoData" (the
    ' class of cells outside every classification polygon), saves, and its table edited in "Edit Land
    ' Cover Data Table" is saved with it.
    <Fact>
    Public Sub ToolsNewEmptyLandCoverHasNoDataClassAndSavesEditedTable()
        Dim dir = NewFolder()
        Dim hdf = Path.Combine(dir, "Land Classification", "Empty.hdf")
        Window.Run(Sub()
                       Dim form = OpenWindow(dir)
                       SharedData.SRSFilename = WritePrj(dir)
                       WhenShown(Function(f) TypeOf f Is CreateLandCoverLayer,
                                 Sub(dlg)
                                     Field(Of TextBox)(dlg, "tbFilename").Text = hdf
                                     Button(dlg, "Create").PerformClick()
                                 End Sub)
                       MenuItem(form, "Tools", "New Land Cover ...").PerformClick()
                       If MessageFault IsNot Nothing Then Throw New Exception("dialog", MessageFault)
                       Dim lyr = form.MapLayersGroup.Nodes.OfType(Of LandCoverLayer)().Single()
                       Assert.Equal("NoData", lyr.Classification.GetName(LandCoverLayer.NoData))

                       ' A classification polygon drawn and named "Forest", then n set in the table editor.
                       Dim polys = lyr.Nodes.OfType(Of PolygonFeatureLayer)().Single()
                       polys.AddFeature(Square(0, 0, 10))
                       polys.SetFeatureName(0, "Forest")
                       lyr.Save()
                       WhenShown(Function(f) TypeOf f Is DataTableEditor,
                                 Sub(dlg)
                                     Dim tbl = CType(Field(Of DataGridView)(dlg, "dgv").DataSource, System.Data.DataTable)
                                     tbl.Select("Name = 'Forest'")(0)(LandCoverLayer.MANNINGS_HDF) = 0.08F
                                     Field(Of Button)(dlg, "OK_Button").PerformClick()
                                 End Sub)
                       ContextItem(lyr, "Edit Land Cover Data Table").PerformClick()
                   End Sub)

        Dim back As LandCoverLayer = Nothing
        Dim err As String = ""
        Assert.True(LandCoverLayer.TryLoadLayer(hdf, back, err), err)
        Assert.Equal(0.08F, back.Parameters(LandCoverLayer.MANNINGS_HDF).Values("Forest"))
    End Sub

    ' Tools > New Land Cover, an infiltration layer merged from a land cover layer and a soils layer:
    ' each land cover : soil pair is a class, with its values in the layer's table. The geometry's
    ' infiltration and soils associations (RasProcess SetGeometryAssociation) then give those values.
    <Fact>
    Public Sub ToolsNewLandCoverMergesLandCoverAndSoilsIntoTheGeometrysInfiltrationLayer()
        Dim dir = NewFolder()
        Dim lc = CreateLandCoverLayer.CreateFromPolygons(Path.Combine(dir, "LC.hdf"), LandCoverLayer.LandCoverType.LandCover, WriteCoverShapefile(dir), "Class", 10)
        Dim soilShp = Path.Combine(dir, "Soil.shp")
        Dim soil As New PolygonFeatureLayer("Soil", soilShp)
        soil.AddAttributeColumn("Group", GetType(String))
        soil.AddFeature(Square(500000, 4000000, 200))("Group") = "B"
        Assert.True(soil.Save())
        Dim soils = CreateLandCoverLayer.CreateFromPolygons(Path.Combine(dir, "Soils.hdf"), LandCoverLayer.LandCoverType.Soils, soilShp, "Group", 10)
        Dim inf = Path.Combine(dir, "Infiltration.hdf")
        Window.Run(Sub()
                       Dim form = OpenWindow(dir)
                       SharedData.SRSFilename = WritePrj(dir)
                       WhenShown(Function(f) TypeOf f Is CreateLandCoverLayer,
                                 Sub(dlg)
                                     Field(Of TextBox)(dlg, "tbFilename").Text = inf
                                     Field(Of ComboBox)(dlg, "cboType").SelectedItem = LandCoverLayer.LandCoverType.InfiltrationDeficitConstantLoss
                                     Field(Of RadioButton)(dlg, "rbMerge").Checked = True
                                     Field(Of TextBox)(dlg, "tbInputA").Text = lc.SourceFilename
                                     Field(Of TextBox)(dlg, "tbInputB").Text = soils.SourceFilename
                                     Button(dlg, "Create").PerformClick()
                                 End Sub)
                       MenuItem(form, "Tools", "New Land Cover ...").PerformClick()
                       If MessageFault IsNot Nothing Then Throw New Exception("dialog", MessageFault)

                       Dim lyr = form.MapLayersGroup.Nodes.OfType(Of LandCoverLayer)().Single(Function(l) l.Name = "Infiltration")
                       Assert.Equal({"NoData", "Forest : B", "Grass : B"}, lyr.Classification.Classes.ToArray())
                       Dim tbl = LandCoverLayer.GetClassificationVariablesAsDataTable(lyr.Classification, lyr.Parameters)
                       tbl.Select("Name = 'Forest : B'")(0)("Maximum Deficit") = 2.5F
                       Assert.True(lyr.TryAssigningNewParamtersUsingTable(tbl, True))
                   End Sub)

        Dim geo = Path.Combine(dir, "G.g01.hdf")
        RASGeometry.CreateEmpty(geo, "G", SharedData.EnumUnits.SIUnits)
        Call New Scripting.SetGeometryAssociationCommand().ExecuteWith(New Dictionary(Of String, String) From {
            {"GeometryFilename", geo}, {"InfiltrationFilename", inf}, {"SedimentSoilsFilename", soils.SourceFilename}}, New List(Of String))
        Dim g As New RASGeometry(geo)
        Assert.Equal(soils.SourceFilename, g.SedimentSoilsLayer.SourceFilename)
        Assert.Equal(2.5F, g.InfiltrationLayer.GetTileValues(New Single(0) {}, New RasterM(1, 1, 500021, 500020, 4000051, 4000050), "Maximum Deficit")(0))
    End Sub

    ' "Edit Classification Value" on a classification polygon opens ManningsNValuePolygonEditorDialog.
    ' Its value box lets a lone period through; OK then leaves the dialog open with no result, and a
    ' number typed after it is taken.
    <Fact>
    Public Sub ClassificationValueDialogRejectsALonePeriodAndTakesANumber()
        Dim dir = NewFolder()
        Dim lc = CreateLandCoverLayer.CreateFromPolygons(Path.Combine(dir, "LC.hdf"), LandCoverLayer.LandCoverType.LandCover, WriteCoverShapefile(dir), "Class", 10)
        Window.Run(Sub()
                       Using dlg As New ManningsNValuePolygonEditorDialog(lc, "Forest")
                           Dim periodLeftItOpen As Boolean = False
                           WhenShown(Function(f) f Is dlg,
                                     Sub(d)
                                         Field(Of TextBox)(d, "txtnValue").Text = "."
                                         Field(Of Button)(d, "btnOk").PerformClick()
                                         periodLeftItOpen = d.Visible AndAlso Not dlg.Result
                                         Field(Of TextBox)(d, "txtnValue").Text = "0.08"
                                         Field(Of Button)(d, "btnOk").PerformClick()
                                     End Sub)
                           dlg.ShowDialog()
                           Assert.True(periodLeftItOpen)
                           Assert.True(dlg.Result)
                           Assert.Equal("Forest", dlg.Classification)
                           Assert.Equal({0.08F}, dlg.Values)
                       End Using
                   End Sub)
    End Sub

    ' An old Manning's n layer (LandCover, added by "Add existing land cover") whose HDF comes from
    ' a RAS Beta version holds names and IDs but no n values: the n of a listed ID is undefined, as
    ' the layer's properties table shows it.
    <Fact>
    Public Sub OldManningsNLayerWithoutNValuesGivesUndefinedN()
        Dim dir = NewFolder()
        Dim lc = CreateLandCoverLayer.CreateFromPolygons(Path.Combine(dir, "LC.hdf"), LandCoverLayer.LandCoverType.LandCover, WriteCoverShapefile(dir), "Class", 10)
        File.Copy(lc.TiffFilename, Path.Combine(dir, "Old.tif"))
        Using w As New H5Assist.H5Writer(Path.Combine(dir, "Old.hdf"))
            w.WriteArray(LandCover.NAMES_HDF, New String() {"Open Water", "Forest"})
            w.WriteArray(LandCover.IDS_HDF, New Byte() {11, 41})
        End Using
        Dim old As New LandCover("Old", Path.Combine(dir, "Old.tif"))
        Assert.Contains("old RAS Beta version", old.ErrorMessage)
        Assert.Equal(LandCover.UndefinedMann, old.GetManningsN(41))
    End Sub
End Class
