''' <summary>Dialog answers and inputs of the terrain job tests only.</summary>
Public Module TerrainHelpers

    ''' <summary>Presses the button of the next message box (or other dialog) with that caption.</summary>
    Public Sub AnswerMessage(caption As String, buttonText As String)
        WhenShown(Function(f) f.Text = caption, Sub(dlg) Button(dlg, buttonText).PerformClick())
    End Sub

    ''' <summary>When the progress window's button reads Close (its job is done), presses it.</summary>
    Public Sub CloseProgressWhenDone(windowType As String)
        WhenShown(Function(f) f.GetType().Name = windowType AndAlso Button(f, "Close") IsNot Nothing,
                  Sub(dlg) Button(dlg, "Close").PerformClick())
    End Sub

    ''' <summary>
    ''' A 10 x 10 float GeoTIFF in UTM 15N with cells of 10 m, its top-left corner at (left, 4000000),
    ''' valued f(row, column).
    ''' </summary>
    Public Function WriteTiff(dir As String, name As String, left As Double, f As Func(Of Integer, Integer, Single)) As String
        Dim tif As String = Path.Combine(dir, name & ".tif")
        TiffAssist.FloatTiffWriter.Write(tif, 10, 10, f, New TiffAssist.TiffMetadata(Of Single)(-9999, TiffAssist.RoundTo.None))
        Geospatial.GDALAssist.Metadata.SetLocationInfo(tif, left, 4000000, 10)
        Geospatial.GDALAssist.Metadata.SetProjectionInfo(tif, New Geospatial.GDALAssist.EPSGProjection(26915))
        Return tif
    End Function

    ''' <summary>Two side-by-side rasters: a.tif (x 500000..500100) of 100 + column, b.tif (x 500100..500200) of 200 + column.</summary>
    Public Function WriteTwoTiffs(dir As String) As String()
        Return {WriteTiff(dir, "a", 500000, Function(r, c) 100 + c), WriteTiff(dir, "b", 500100, Function(r, c) 200 + c)}
    End Function

    ''' <summary>
    ''' Makes a terrain of the GeoTIFFs (highest priority first; WriteTwoTiffs when none are given)
    ''' through the library call the programs make (TerrainComputable).
    ''' </summary>
    Public Function MakeTerrain(dir As String, name As String, Optional tifs As IList(Of String) = Nothing) As String
        Dim md As New TiffAssist.TiffMetadata(Of Single)(-9999.0F, TiffAssist.RoundTo.Thousandths)
        md.DataType = "Elevation"
        md.DataUnits = "Meters"
        Dim comp As New TerrainComputable(md, True, New Geospatial.GDALAssist.EPSGProjection(26915), If(tifs, WriteTwoTiffs(dir)).ToList(),
                                          Path.Combine(dir, "Terrain"), name, Single.NaN, False, False, False)
        comp.Run(CType(Nothing, Global.Utility.Progress.ProgressReporter))
        Assert.True(comp.Succeeded)
        Return comp.TerrainFilename
    End Function

    Public Function Terrains(form As RASMapper) As List(Of TerrainLayer)
        Return form.TerrainsGroup.Nodes.OfType(Of TerrainLayer)().ToList()
    End Function

    ''' <summary>
    ''' Makes terrain T of WriteTwoTiffs in a new folder, opens the window there with T added and
    ''' zoomed to, and runs the job on the window thread; returns T's file.
    ''' </summary>
    Public Function RunOnTerrain(job As Action(Of RASMapper, TerrainLayer)) As String
        Dim dir = NewFolder()
        Dim hdf = MakeTerrain(dir, "T")
        Window.Run(Sub()
                       Dim form = OpenWindow(dir)
                       form.AddFiles({hdf})
                       Dim terrain = Terrains(form).Single()
                       ContextItem(terrain, Layer.sZoomToLayer).PerformClick()
                       job(form, terrain)
                   End Sub)
        Return hdf
    End Function

    ''' <summary>Exports the terrain to tif at 10 m through "Resample entire terrain to single GeoTiff ...".</summary>
    Public Sub ExportSingleGeoTiff(terrain As TerrainLayer, tif As String)
        WhenShown(Function(f) TypeOf f Is CreateTiff,
                  Sub(f)
                      Dim boxes = AllControls(f).OfType(Of TextBox)().ToList()
                      boxes(0).Text = tif
                      boxes(1).Text = "10"
                      Button(f, "OK").PerformClick()
                  End Sub)
        ContextItem(terrain, "Export Layer", "Resample entire terrain to single GeoTiff ...").PerformClick()
    End Sub
End Module
