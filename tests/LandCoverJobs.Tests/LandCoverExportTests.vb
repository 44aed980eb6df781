' A land cover layer's Export Layer > "Tiff Raster" with Manning's n chosen in CreateTiff: the
' GeoTIFF holds each class's n. The layer is LandCoverJobTests' forest beside grass.
<Collection("Window")>
Public Class LandCoverExportTests

    ''' <summary>
    ''' Builds the land cover layer outside the window, sets n per class, exports through the
    ''' layer's context menu, and reads the GeoTIFF after the window has closed.
    ''' </summary>
    <Fact>
    Public Sub ExportTiffRasterWritesTheChosenParameter()
        Dim dir = NewFolder()
        Dim lc = CreateLandCoverLayer.CreateFromPolygons(Path.Combine(dir, "LC.hdf"), LandCoverLayer.LandCoverType.LandCover, LandCoverJobTests.WriteCoverShapefile(dir), "Class", 10)
        Dim tbl = LandCoverLayer.GetClassificationVariablesAsDataTable(lc.Classification, lc.Parameters)
        For Each row As System.Data.DataRow In tbl.Rows
            ' Rows are matched by class name, so every row not named Forest, Grass included, gets
            ' 0.035.
            row(LandCoverLayer.MANNINGS_HDF) = If(CStr(row(LandCoverLayer.DTName)) = "Forest", 0.12F, 0.035F)
        Next
        Assert.True(lc.TryAssigningNewParamtersUsingTable(tbl, True))
        Dim tif = Path.Combine(dir, "n.tif")
        Window.Run(Sub()
                       Dim form = OpenWindow(dir)
                       form.AddFiles({lc.SourceFilename})
                       Dim lyr = form.MapLayersGroup.Nodes.OfType(Of LandCoverLayer)().Single()
                       WhenShown(Function(f) TypeOf f Is CreateTiff,
                                 Sub(dlg)
                                     LandCoverJobTests.Field(Of TextBox)(dlg, "tbFilename").Text = tif
                                     LandCoverJobTests.Field(Of TextBox)(dlg, "tbCellSize").Text = "10"
                                     ' cboParameter picks the parameter whose per-class values
                                     ' fill the exported cells.
                                     LandCoverJobTests.Field(Of ComboBox)(dlg, "cboParameter").SelectedItem = LandCoverLayer.MANNINGS_HDF
                                     Button(dlg, "OK").PerformClick()
                                 End Sub)
                       ContextItem(lyr, "Export Layer", "Tiff Raster").PerformClick()
                   End Sub)
        ' ReadBand gives grid(column, row).
        Dim n = LandCoverJobTests.ReadBand(tif)
        ' With 10 m cells from x 500000, column 2 spans x 500020..500030, inside Forest
        ' (500000..500100), and column 17 spans x 500170..500180, inside Grass.
        Assert.Equal(0.12F, n(2, 5))
        Assert.Equal(0.035F, n(17, 5))
    End Sub
End Class
