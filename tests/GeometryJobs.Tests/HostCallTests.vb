' RASMapperCom members called as the host calls them (a new RASMapperCom on an STA
' thread, GDAL set up), on small inputs made here: the project copied to a new folder, terrain
' profiles along two lines, a Boolean column of a compound table, and attribute-table rows
' imported from a shapefile.
<Collection("GDAL")>
Public Class HostCallTests

    ''' <summary>
    ''' Each test builds its inputs in a new folder, runs one RASMapperCom call inside RunSta, and
    ''' passes results out through local variables captured by the lambda, so every assertion runs
    ''' on the test thread after RunSta returns. The profile, table and feature-table calls fill
    ''' ByRef arrays that start as Nothing or as the caller's current data. The two EditGISDataTable
    ''' tests register a FeatureEditorToolbarTests.WhenShown handler before the call, so the dialog
    ''' that the call opens gets answered by that handler.
    ''' </summary>
    <Fact>
    Public Sub SaveRasmapToNewFolderKeepsTheLayerFilesReachable()
        Dim dir As String = NewFolder()
        Dim rasmap As String = Path.Combine(dir, "Project.rasmap")
        ' The terrain filename is relative to the project folder and the web layer's filename is a
        ' URL, so the copy has to rebase the first and keep the second as it is.
        File.WriteAllText(rasmap, "<RASMapper><Terrains><Layer Name=""Terrain"" Type=""TerrainLayer"" Filename="".\Terrain.hdf"" /></Terrains>" &
                                  "<MapLayers><Layer Name=""Web"" Type=""WMSLayer"" Filename=""http://tiles"" /></MapLayers></RASMapper>")
        Dim copy As String = Path.Combine(Directory.CreateDirectory(Path.Combine(dir, "Copy")).FullName, "Project.rasmap")
        Dim ok As Boolean
        RunSta(Sub() ok = New RasMapperLib.RASMapperCom().SaveRasmapToNewFolder(rasmap, copy), 30)

        Assert.True(ok)
        Dim doc As New Xml.XmlDocument()
        doc.Load(copy)
        Dim terrain As String = doc.SelectSingleNode("RASMapper/Terrains/Layer/@Filename").Value
        ' Resolving the stored filename against the copy's folder must give dir\Terrain.hdf. This
        ' holds whether it is stored relative to Copy (..\Terrain.hdf) or absolute, because
        ' Path.Combine keeps an absolute second path.
        Assert.Equal(Path.Combine(dir, "Terrain.hdf"), Path.GetFullPath(Path.Combine(Path.GetDirectoryName(copy), terrain)))
        Assert.Equal("http://tiles", doc.SelectSingleNode("RASMapper/MapLayers/Layer/@Filename").Value)
    End Sub

    <Fact>
    Public Sub TerrainProfilesPutsEachLineAfterThePreviousOne()
        Dim dir As String = NewFolder()
        ' Elevation = column + 1 over x 0..20.
        CreateTerrain(dir, WriteTiff(Path.Combine(dir, "dem.tif"), 0, 20, 20, 20, Function(r, c) c + 1))
        Dim rasmap As String = Path.Combine(dir, "Project.rasmap")
        File.WriteAllText(rasmap, "<RASMapper><Terrains><Layer Name=""Terrain"" Type=""TerrainLayer"" Filename="".\Terrain.hdf"" /></Terrains></RASMapper>")
        Dim starts() As Integer = Nothing, counts() As Integer = Nothing
        Dim station() As Single = Nothing, elevation() As Single = Nothing
        Dim err As String = Nothing
        ' Across the slope along y = 10.5, then down the column x = 15.5.
        RunSta(Sub() Call New RasMapperLib.RASMapperCom().TerrainProfiles(rasmap, "", 2, {0, 2}, {2, 2}, {0.5, 10.5, 15.5, 15.5}, {10.5, 10.5, 18.5, 2.5}, 0.0, starts, counts, station, elevation, err))

        Assert.Equal("", err)
        ' The output is one flat array, and the second line's samples begin right after the first
        ' line's samples.
        Assert.Equal(counts(0), starts(1))
        Assert.Equal(counts(0) + counts(1), elevation.Length)
        Assert.Equal(elevation.Length, station.Length)
        ' x 0.5 lies in column 0, so the elevation is 1, and x 10.5 lies in column 10, so the
        ' elevation is 11. The first line therefore starts below 2 and ends above 10.
        Assert.True(elevation(0) < 2 AndAlso elevation(counts(0) - 1) > 10, String.Join(" ", elevation))
        ' x 15.5 lies in column 15 for the whole second line, so every sample of that line is 16.
        Assert.All(elevation.Skip(starts(1)), Sub(z) Assert.Equal(16.0, z, 1))
    End Sub

    <Fact>
    Public Sub CompoundBooleanColumnReadsBackAsWritten()
        Dim hdf As String = Path.Combine(NewFolder(), "Table.hdf")
        ' The array starts all False, so a read that leaves it untouched fails the {True, False,
        ' True} check below.
        Dim flags() As Boolean = {False, False, False}
        Dim ok As Boolean, rows As Integer
        RunSta(
            Sub()
                Dim com As New RasMapperLib.RASMapperCom()
                Assert.True(com.H5_Open(hdf, True, True))
                com.H5_CompoundCreate("Table", 3, {"Flag", "Code"}, {"Boolean", "Integer"}, {0, 0})
                com.H5_CompoundWriteBooleanColumn("Flag", {True, False, True})
                com.H5_CompoundWriteIntegerColumn("Code", {7, 8, 9})
                com.H5_CompoundClose()
                com.H5_Close()
                Assert.True(com.H5_Open(hdf, False, False))
                rows = com.H5_CompoundReadDataset("Table")
                ok = com.H5_CompoundReadBooleanColumn("Flag", flags)
                com.H5_Close()
            End Sub, 30)

        Assert.Equal(3, rows)
        Assert.True(ok)
        Assert.Equal({True, False, True}, flags)
    End Sub

    <Fact>
    Public Sub EditGISDataTableNumbersImportedFeatures()
        Dim shp As String = Path.Combine(NewFolder(), "Lines.shp")
        Dim lines As New RasMapperLib.PolylineFeatureLayer("Lines", shp)
        lines.AddFeature(New RasMapperLib.Polyline(New RasMapperLib.PointMs({20.0, 30.0}, {5.0, 5.0})))
        lines.AddFeature(New RasMapperLib.Polyline(New RasMapperLib.PointMs({40.0, 50.0, 60.0}, {5.0, 6.0, 7.0})))
        Assert.True(lines.Save())
        ' The caller's table holds one feature, FID 0, named "Upper" with the two points (0,0) and
        ' (10,0). The import appends the shapefile's two lines after it.
        Dim rows As Integer = 1
        Dim fids() As Integer = Nothing, counts() As Integer = {2}
        Dim edited(,) As String = Nothing
        Dim x() As Double = {0, 10}, y() As Double = {0, 0}
        Dim ok As Boolean
        RunSta(
            Sub()
                FeatureEditorToolbarTests.WhenShown(Function(f) TypeOf f Is RasMapperLib.EditGISDataTable,
                                    Sub(dlg)
                                        FeatureEditorToolbarTests.AnswerFileDialog(dlg, shp)
                                        DirectCast(dlg.Controls.Find("btnImport", True).Single(), System.Windows.Forms.Button).PerformClick()
                                        DirectCast(dlg.Controls.Find("btnOK", True).Single(), System.Windows.Forms.Button).PerformClick()
                                    End Sub)
                ok = New RasMapperLib.RASMapperCom().EditGISDataTable(rows, 1, {"Name"}, New String(,) {{"Upper"}}, {0}, fids, edited, counts, x, y)
            End Sub)

        Assert.True(ok)
        Assert.Equal(3, rows)
        Assert.Equal({0, 1, 2}, fids)
        ' Point counts per feature: the original 2, then 2 and 3 from the shapefile, with their x
        ' values concatenated in that same order below.
        Assert.Equal({2, 2, 3}, counts)
        Assert.Equal({0.0, 10.0, 20.0, 30.0, 40.0, 50.0, 60.0}, x)
    End Sub
    ' A feature row the user adds in the grid has no line yet: it gets the next FID, can be selected,
    ' and comes back with no points when OK is pressed.
    <Fact>
    Public Sub EditGISDataTableTakesARowAddedInTheGrid()
        Dim rows As Integer = 1
        Dim fids() As Integer = Nothing, counts() As Integer = {2}
        Dim edited(,) As String = Nothing
        Dim x() As Double = {0, 10}, y() As Double = {0, 0}
        Dim ok As Boolean
        Dim fault As Exception = Nothing
        RunSta(
            Sub()
                FeatureEditorToolbarTests.WhenShown(Function(f) TypeOf f Is RasMapperLib.EditGISDataTable,
                                    Sub(dlg)
                                        ' Any failure is stored and the dialog is closed, so the
                                        ' call can return and the fault is reported on the test
                                        ' thread by Assert.Null.
                                        Try
                                            Dim grid = DirectCast(dlg.Controls.Find("dgvFeatures", True).Single(), System.Windows.Forms.DataGridView)
                                            Dim tbl = DirectCast(grid.DataSource, System.Data.DataTable)
                                            Dim added = tbl.NewRow()
                                            added(4) = "Lower"
                                            tbl.Rows.Add(added)
                                            grid.ClearSelection()
                                            ' Selecting the new row checks that a row without a
                                            ' line can be selected before OK is pressed.
                                            grid.Rows(1).Selected = True
                                            DirectCast(dlg.Controls.Find("btnOK", True).Single(), System.Windows.Forms.Button).PerformClick()
                                        Catch ex As Exception
                                            fault = ex
                                            dlg.Close()
                                        End Try
                                    End Sub)
                ok = New RasMapperLib.RASMapperCom().EditGISDataTable(rows, 1, {"Name"}, New String(,) {{"Upper"}}, {0}, fids, edited, counts, x, y)
            End Sub)

        Assert.Null(fault)
        Assert.True(ok)
        Assert.Equal(2, rows)
        Assert.Equal({0, 1}, fids)
        Assert.Equal("Lower", edited(1, 0))
        ' The row added in the grid has no line, so its point count is 0 and x and y gain no
        ' values for it.
        Assert.Equal({2, 0}, counts)
    End Sub
End Class
