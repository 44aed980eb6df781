' A calculated layer (a .rasscript of raster math over the map's layers). Its menu
' "Edit Script" opens the Raster Calculator on the layer's script, "Save Calculated Layer As..."
' writes the script to a new .rasscript, and Export Layer > "Export Raster" writes its values on
' the template terrain's grid to a GeoTIFF (with a .vrt) in the project's "Calculated Layers" folder.
<Collection("Window")>
Public Class CalculatedRasterTests

    Private Shared Function Script(factor As String) As String
        Return "using System;" & vbLf & "using System.Collections.Generic;" & vbLf &
               "namespace RasterCode { public static class Processor {" & vbLf &
               "  public static float[] ProcessTile(List<float[]> tiles) {" & vbLf &
               "    var rv = new float[tiles[0].Length];" & vbLf &
               "    for (int i = 0; i < rv.Length; i++) rv[i] = tiles[0][i] == -9999f ? -9999f : tiles[0][i] * " & factor & "f;" & vbLf &
               "    return rv; } } }"
    End Function

    <Fact>
    Public Sub EditScriptSaveAsRasscriptAndExportRaster()
        Dim dir = NewFolder()
        ' A 10 x 10 terrain of 10 m cells, elevation 100 + column.
        Dim tif = Path.Combine(dir, "elev.tif")
        TiffAssist.FloatTiffWriter.Write(tif, 10, 10, Function(r, c) 100.0F + c, New TiffAssist.TiffMetadata(Of Single)(-9999, TiffAssist.RoundTo.None))
        Geospatial.GDALAssist.Metadata.SetLocationInfo(tif, 500000, 4000000, 10)
        Geospatial.GDALAssist.Metadata.SetProjectionInfo(tif, New Geospatial.GDALAssist.EPSGProjection(26915))
        Dim prj = WritePrj(dir)
        SharedData.SRSFilename = prj
        Call New TerrainComputable(New TiffAssist.TiffMetadata(Of Single)(-9999, TiffAssist.RoundTo.Thousandths), True, New Geospatial.GDALAssist.ESRIProjection(prj),
                                   New List(Of String) From {tif}, Path.Combine(dir, "Terrain"), "T", Single.NaN, False, False, False).Run(Global.Utility.Progress.ProgressReporter.None)
        Dim script1 = Path.Combine(dir, "Calculated Layers", "Double.rasscript")
        Directory.CreateDirectory(Path.GetDirectoryName(script1))
        File.WriteAllText(script1, Script("2"))

        Window.Run(Sub()
                       Dim form = OpenWindow(dir)
                       SharedData.SRSFilename = prj
                       form.TerrainsGroup.Nodes.Add(New TerrainLayer("T", Path.Combine(dir, "Terrain", "T.hdf")))
                       ' The layer as Map Layers > Add Existing Layer makes it from a .rasscript (Layer.LayersFromFile).
                       Dim calc As New CalculatedLayer(script1, New List(Of RasterMapDefinition), New List(Of String), New List(Of String), File.ReadAllText(script1))
                       form.MapLayersGroup.Nodes.Add(calc)

                       ' Edit Script: the calculator shows the script (with the terrain among its layers); the edit is kept.
                       WhenShown(Function(f) TypeOf f Is RasterCalculator,
                                 Sub(dlg)
                                     Dim code = AllControls(dlg).OfType(Of RichTextBox)().Single()
                                     Assert.Equal(Script("2"), code.Text)
                                     Assert.Contains("T", AllControls(dlg).OfType(Of ListBox)().Single().Items.Cast(Of Object)().Select(Function(o) o.ToString()))
                                     code.Text = Script("3")
                                     Button(dlg, "Calculate Raster").PerformClick()
                                 End Sub)
                       ContextItem(calc, "Edit Script").PerformClick()
                       If MessageFault IsNot Nothing Then Throw New Exception("calculator", MessageFault)
                       Assert.Equal(Script("3"), calc.CodeBase)

                       ' Save Calculated Layer As... "Triple": a new layer and its .rasscript.
                       WhenShown(Function(f) TypeOf f Is ShowGetInput,
                                 Sub(dlg)
                                     CType(dlg, ShowGetInput).txtInput.Text = "Triple"
                                     CType(dlg, ShowGetInput).btnOK.PerformClick()
                                 End Sub)
                       ContextItem(calc, "Save Calculated Layer As...").PerformClick()
                       If MessageFault IsNot Nothing Then Throw New Exception("save as", MessageFault)
                       Assert.Equal(Script("3"), File.ReadAllText(Path.Combine(dir, "Calculated Layers", "Triple.rasscript")))
                       Dim triple = form.MapLayersGroup.Nodes.OfType(Of CalculatedLayer)().Single(Function(l) l.Name = "Triple")

                       ' Export Raster: named "Out", written on the terrain's grid; the success message is answered.
                       WhenShown(Function(f) TypeOf f Is ShowGetInput,
                                 Sub(dlg)
                                     CType(dlg, ShowGetInput).txtInput.Text = "Out"
                                     CType(dlg, ShowGetInput).btnOK.PerformClick()
                                     WhenShown(Function(f) f.Text = "Success", Sub(ok) Button(ok, "OK").PerformClick())
                                 End Sub)
                       ContextItem(triple, "Export Layer", "Export Raster").PerformClick()
                       If MessageFault IsNot Nothing Then Throw New Exception("export", MessageFault)
                   End Sub)

        Dim outTif = Directory.GetFiles(Path.Combine(dir, "Calculated Layers"), "Out*.tif").Single()
        Assert.True(File.Exists(Path.Combine(dir, "Calculated Layers", "Out.vrt")))
        Using r As New Geospatial.GDALAssist.GDALRaster(outTif)
            Dim rd = r.GetNativeRaster()
            Dim grid(rd.Cols - 1, rd.Rows - 1) As Single
            r.ReadBand(1, 0, 0, rd.Cols, rd.Rows, rd.Cols, rd.Rows, grid)
            Assert.Equal(10, rd.Cols)
            Assert.Equal(3 * 100.0F, grid(0, 4))
            Assert.Equal(3 * 109.0F, grid(9, 4))
        End Using
    End Sub

    ''' <summary>
    ''' A calculated layer whose script names a terrain the project no longer has: drawing it gives
    ''' no values instead of failing on every redraw.
    ''' </summary>
    <Fact>
    Public Sub LayerNamingAMissingTerrainDrawsNothing()
        Dim dir = NewFolder()
        Dim script1 = Path.Combine(dir, "Calculated Layers", "Gone.rasscript")
        Window.Run(Sub()
                       OpenWindow(dir)
                       Dim calc As New CalculatedLayer(script1, New List(Of RasterMapDefinition), New List(Of String) From {"Removed Terrain"}, New List(Of String), Script("2"))
                       Dim values() As Single = Nothing
                       Assert.False(calc.Resample(New RasterM(New PointM(500000, 4000100), 10, 10, 10), values))
                   End Sub)
    End Sub
End Class
