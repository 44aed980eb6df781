''' <summary>
''' The seam between two sources that meet edge to edge is stitched, so the
''' single-GeoTIFF export keeps the cells on both sides of it; the terrain's VRT gives the
''' higher-priority source where two sources overlap; a lone source's NoData hole gets no stitch.
''' </summary>
<Collection("Window")>
Public Class TerrainSeamAndVrtTests

    ''' <summary>Opens the terrain in the window and exports it whole at 10 m; returns the GeoTIFF.</summary>
    Private Shared Function ExportWhole(dir As String, hdf As String) As String
        Dim tif = Path.Combine(dir, "whole.tif")
        Window.Run(Sub()
                       Dim form = OpenWindow(dir)
                       form.AddFiles({hdf})
                       ExportSingleGeoTiff(Terrains(form).Single(), tif)
                   End Sub)
        Return tif
    End Function

    <Fact>
    Public Sub SingleGeoTiffExportKeepsTheCellsOnBothSidesOfTheSeam()
        Dim dir = NewFolder()
        Using gr As New Geospatial.GDALAssist.GDALRaster(ExportWhole(dir, MakeTerrain(dir, "T")))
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
        Using gr As New Geospatial.GDALAssist.GDALRaster(ExportWhole(dir, MakeTerrain(dir, "T", {src})))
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
        ' The terrain's VRT stands beside its .hdf.
        Using gr As New Geospatial.GDALAssist.GDALRaster(Path.ChangeExtension(MakeTerrain(dir, "T", tifs), ".vrt"))
            Dim values As Single() = Nothing
            gr.ReadBand(1, values)
            Assert.Equal(New Single() {105, 109, 205}, {values(5), values(9), values(10)})
        End Using
    End Sub
End Class
