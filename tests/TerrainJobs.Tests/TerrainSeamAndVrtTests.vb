''' <summary>
''' Issue 19, items 6 and 7: the seam between two sources that meet edge to edge is stitched, so the
''' single-GeoTIFF export keeps the cells on both sides of it; the terrain's VRT gives the
''' higher-priority source where two sources overlap; a lone source's NoData hole gets no stitch.
''' </summary>
<Collection("Window")>
Public Class TerrainSeamAndVrtTests

    <Fact>
    Public Sub SingleGeoTiffExportKeepsTheCellsOnBothSidesOfTheSeam()
        Dim dir = NewFolder()
        Dim hdf = MakeTerrain(dir, "T")
        Dim tif = Path.Combine(dir, "whole.tif")
        Window.Run(Sub()
                       Dim form = OpenWindow(dir)
                       form.AddFiles({hdf})
                       WhenShown(Function(f) TypeOf f Is CreateTiff,
                                 Sub(f)
                                     Dim boxes = AllControls(f).OfType(Of TextBox)().ToList()
                                     boxes(0).Text = tif
                                     boxes(1).Text = "10"
                                     Button(f, "OK").PerformClick()
                                 End Sub)
                       ContextItem(Terrains(form).Single(), "Export Layer", "Resample entire terrain to single GeoTiff ...").PerformClick()
                   End Sub)
        Using gr As New Geospatial.GDALAssist.GDALRaster(tif)
            Dim values As Single() = Nothing
            gr.ReadBand(1, values)
            ' Row 4: the last cell of a.tif and the first of b.tif.
            Assert.Equal(New Single() {109, 200}, values.Skip(4 * gr.PixelsWide + 9).Take(2).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub SingleGeoTiffExportLeavesTheNoDataHoleOfALoneRasterEmpty()
        Dim dir = NewFolder()
        ' Cells (3..6, 3..6) are NoData: no other raster lies across them, so no stitch fills them.
        Dim src = WriteTiff(dir, "a", 500000, Function(r, c) If(r >= 3 AndAlso r <= 6 AndAlso c >= 3 AndAlso c <= 6, -9999.0F, 100 + c))
        Dim md As New TiffAssist.TiffMetadata(Of Single)(-9999.0F, TiffAssist.RoundTo.Thousandths)
        Dim comp As New TerrainComputable(md, True, New Geospatial.GDALAssist.EPSGProjection(26915), New List(Of String) From {src},
                                          Path.Combine(dir, "Terrain"), "T", Single.NaN, False, False, False)
        comp.Run(CType(Nothing, Global.Utility.Progress.ProgressReporter))
        Dim tif = Path.Combine(dir, "whole.tif")
        Window.Run(Sub()
                       Dim form = OpenWindow(dir)
                       form.AddFiles({comp.TerrainFilename})
                       WhenShown(Function(f) TypeOf f Is CreateTiff,
                                 Sub(f)
                                     Dim boxes = AllControls(f).OfType(Of TextBox)().ToList()
                                     boxes(0).Text = tif
                                     boxes(1).Text = "10"
                                     Button(f, "OK").PerformClick()
                                 End Sub)
                       ContextItem(Terrains(form).Single(), "Export Layer", "Resample entire terrain to single GeoTiff ...").PerformClick()
                   End Sub)
        Using gr As New Geospatial.GDALAssist.GDALRaster(tif)
            Dim values As Single() = Nothing
            gr.ReadBand(1, values)
            For r = 3 To 6
                Assert.All(values.Skip(r * gr.PixelsWide + 3).Take(4), Sub(v) Assert.Equal(CSng(gr.GetNoData()(0)), v))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub TerrainVrtGivesTheHigherPriorityRasterWhereTwoOverlap()
        Dim dir = NewFolder()
        ' a.tif (first, so higher priority) holds 100 + column; b.tif starts at its sixth column.
        Dim tifs = {WriteTiff(dir, "a", 500000, Function(r, c) 100 + c), WriteTiff(dir, "b", 500050, Function(r, c) 200 + c)}
        Dim md As New TiffAssist.TiffMetadata(Of Single)(-9999.0F, TiffAssist.RoundTo.Thousandths)
        Dim comp As New TerrainComputable(md, True, New Geospatial.GDALAssist.EPSGProjection(26915), tifs.ToList(),
                                          Path.Combine(dir, "Terrain"), "T", Single.NaN, False, False, False)
        comp.Run(CType(Nothing, Global.Utility.Progress.ProgressReporter))
        Using gr As New Geospatial.GDALAssist.GDALRaster(comp.VRTFilename)
            Dim values As Single() = Nothing
            gr.ReadBand(1, values)
            Assert.Equal(New Single() {105, 109, 205}, {values(5), values(9), values(10)})
        End Using
    End Sub
End Class
