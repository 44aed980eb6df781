''' <summary>
''' The terrain jobs of the main window, each run from its menu item on a terrain made
''' here: opening the terrain RasProcess CreateTerrain writes, Tools > New Terrain, Rename Terrain,
''' and the Export items (single GeoTIFF, new resampled terrain, current view as .flt, DEBUG explode to GeoTIFFs).
''' </summary>
<Collection("Window")>
Public Class TerrainJobsTests

    ' a.tif holds 100 + column, b.tif (to its east) 200 + column; cells are 10 m, rows run down from y = 4000000.
    Private Shared ReadOnly InA As New PointM(500015, 3999995)
    ''' <summary>
    ''' InA falls in column 1, row 0 of a.tif (x 500010..500020), so it reads 100 + 1 = 101. InB
    ''' falls in column 2, row 4 of b.tif (x 500120..500130, 45 m below the top), so it reads 200 +
    ''' 2 = 202.
    ''' </summary>
    Private Shared ReadOnly InB As New PointM(500125, 3999955)
    ''' <summary>
    ''' This point is west of x 500000 and below y 3999900, the bottom of the 10 rows, so no source
    ''' raster covers it.
    ''' </summary>
    Private Shared ReadOnly Outside As New PointM(499000, 3999000)

    Private Shared Sub AssertElevations(terrain As TerrainLayer)
        ' All three points go through one call, and the results come back in the order of the
        ' list; the indices below rely on that order.
        Dim z = terrain.ComputePointElevations(New PointMs From {InA, InB, Outside})
        Assert.Equal(101.0F, z(0))
        Assert.Equal(202.0F, z(1))
        ' A point outside every source raster gives the layer's NoData value rather than zero.
        Assert.Equal(TerrainLayer.NoData, z(2))
    End Sub

    ''' <summary>Runs RasProcess.exe (under mono when the tests run on Mono) and kills it after the time limit.</summary>
    Private Shared Function RunRasProcess(arguments As String, Optional seconds As Integer = 120) As String
        ' Bin is two folders above the test's folder, where the programs are built.
        Dim exe = Path.Combine(Bin, "RasProcess.exe")
        ' The Mono.Runtime type exists only when running on Mono, which is how this tells the two
        ' runtimes apart.
        Dim mono = Type.GetType("Mono.Runtime") IsNot Nothing
        ' On Mono, mono is started and the quoted executable path goes ahead of the arguments;
        ' elsewhere the exe runs directly. UseShellExecute must be False for the redirects and the
        ' environment variable to take effect.
        Dim psi As New Diagnostics.ProcessStartInfo With {
            .FileName = If(mono, "mono", exe), .Arguments = If(mono, """" & exe & """ ", "") & arguments,
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True, .WorkingDirectory = Bin}
        ' MONO_IOMAP=all lets Mono resolve file paths whatever their case and separators.
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p = Diagnostics.Process.Start(psi)
            ' Both streams are read as tasks before the wait, so a process that fills one pipe
            ' cannot stall while the test waits for it to exit.
            Dim err = p.StandardError.ReadToEndAsync()
            Dim out = p.StandardOutput.ReadToEndAsync()
            ' On time-out the process is killed before the test fails, so no RasProcess is left
            ' running.
            If Not p.WaitForExit(seconds * 1000) Then
                p.Kill()
                Assert.Fail("RasProcess " & arguments & " did not finish within " & seconds & " s.")
            End If
            ' After the timed wait succeeds, the unbounded wait lets the exit finish; Result then
            ' blocks until each stream has been read to its end.
            p.WaitForExit()
            ' Output and error are joined so that a failed assertion can show everything the
            ' process printed.
            Return out.Result & err.Result
        End Using
    End Function

    <Fact>
    Public Sub TerrainWrittenByCreateTerrainOpensInTheWindowAndGivesElevationsAndProfile()
        Dim dir = NewFolder()
        Dim tifs = WriteTwoTiffs(dir)
        Dim hdf = Path.Combine(dir, "Terrain", "T.hdf")
        ' Each path is quoted in case it holds spaces. The rasters follow the options, with a.tif
        ' first.
        Dim output = RunRasProcess("CreateTerrain units=Meters stitch=true prj=""" & WritePrj(dir) & """ out=""" & hdf & """ """ & tifs(0) & """ """ & tifs(1) & """")
        ' If the file is missing, the process output becomes the assertion message.
        Assert.True(File.Exists(hdf), output)

        Window.Run(Sub()
                       Dim form = OpenWindow(dir)
                       ' The answer is queued before the click because PerformClick opens the file
                       ' dialog modally and blocks this thread. The WhenShown timer then fires
                       ' inside the dialog's message loop.
                       AnswerFileDialog(hdf)
                       MenuItem(form, "Tools", "Add Map Layers ...").PerformClick()
                       Dim terrain = Terrains(form).Single()
                       ' The layer takes its name from the file name, without the extension.
                       Assert.Equal("T", terrain.Name)
                       Assert.True(terrain.Checked)
                       AssertElevations(terrain)

                       ' The line runs along row 4 from the centre of a.tif's column 0 (x 500005)
                       ' to the centre of b.tif's column 9 (x 500195), so it crosses both rasters.
                       Dim line As New Polyline(New PointMs From {New PointM(500005, 3999955), New PointM(500195, 3999955)})
                       Dim profile = terrain.ComputeProfile(line)
                       ' The lowest value is a.tif's column 0 (100), and the highest is b.tif's
                       ' column 9 (200 + 9 = 209).
                       Assert.Equal(100.0F, profile.Min(Function(p) p.Y))
                       Assert.Equal(209.0F, profile.Max(Function(p) p.Y))
                       ' Stations start at 0, so the last one equals the line's length: 500195 −
                       ' 500005 = 190.
                       Assert.Equal(190.0, profile.Last().X, 6)
                   End Sub)
    End Sub

    <Fact>
    Public Sub ToolsNewTerrainCreatesTheTerrainFromTheChosenRastersAndAddsIt()
        Dim dir = NewFolder()
        Dim tifs = WriteTwoTiffs(dir)
        Dim prj = WritePrj(dir)
        Dim hdf = Path.Combine(dir, "Terrain", "New.hdf")
        Window.Run(Sub()
                       Dim form = OpenWindow(dir)
                       ' The UTM 15N projection of the rasters is set on SharedData before the New
                       ' Terrain dialog opens.
                       SharedData.SRSFilename = prj
                       MenuItem(form, "Tools", "New Terrain ...").PerformClick()
                       ' The menu click returns while the dialog is still open, so the dialog can
                       ' be found among the open forms.
                       Dim create = Application.OpenForms.OfType(Of TerrainLayerCreate)().Single()
                       For Each tif In tifs
                           ' Each Add Files press opens its own file dialog, so one answer is
                           ' queued before each press. a.tif is added first, then b.tif.
                           AnswerFileDialog(tif)
                           Button(create, "Add Files...").PerformClick()
                       Next
                       ' The output box is the one the dialog already filled with a path ending in
                       ' .hdf; that path is replaced with the wanted file.
                       AllControls(create).OfType(Of TextBox)().First(Function(t) t.Text.EndsWith(".hdf")).Text = hdf
                       ' This is queued before Create, which shows the progress window; pressing
                       ' its Close button once the job is done lets Create return.
                       CloseProgressWhenDone("ComputeWindow")
                       Button(create, "Create").PerformClick()
                       ' By the time Create returns, the dialog has closed itself.
                       Assert.True(create.IsDisposed)

                       Dim terrain = Terrains(form).Single()
                       Assert.Equal("New", terrain.Name)
                       AssertElevations(terrain)
                       ' Each source is written beside the .hdf under the name
                       ' <terrain>.<source>.tif.
                       Assert.True(File.Exists(Path.Combine(dir, "Terrain", "New.a.tif")))
                       Assert.True(File.Exists(Path.Combine(dir, "Terrain", "New.b.tif")))
                   End Sub)
    End Sub

    <Fact>
    Public Sub NewTerrainWithMergeAndACellSizeWritesOneRasterAtThatCellSize()
        Dim dir = NewFolder()
        Dim tifs = WriteTwoTiffs(dir)
        Dim hdf = Path.Combine(dir, "Terrain", "M.hdf")
        Window.Run(Sub()
                       Dim form = OpenWindow(dir)
                       SharedData.SRSFilename = WritePrj(dir)
                       MenuItem(form, "Tools", "New Terrain ...").PerformClick()
                       Dim create = Application.OpenForms.OfType(Of TerrainLayerCreate)().Single()
                       For Each tif In tifs
                           AnswerFileDialog(tif)
                           Button(create, "Add Files...").PerformClick()
                       Next
                       Dim boxes = AllControls(create).OfType(Of TextBox)().ToList()
                       boxes.First(Function(t) t.Text.EndsWith(".hdf")).Text = hdf
                       ' The cell size box is the first box left empty. Setting it to 5 m halves
                       ' the sources' 10 m cells.
                       boxes.First(Function(t) t.Text = "").Text = "5"
                       AllControls(create).OfType(Of CheckBox)().First(Function(c) c.Text.StartsWith("Merge")).Checked = True
                       CloseProgressWhenDone("ComputeWindow")
                       Button(create, "Create").PerformClick()

                       Dim terrain = Terrains(form).Single()
                       ' With Merge checked, both sources become one raster file at the 5 m cell
                       ' size asked for.
                       Assert.Equal(1, terrain.RasterFileCount)
                       Assert.Equal(5.0, terrain.RasterFileCellSize(0), 6)
                       ' Across the former seam the 5 m cells take the source beneath them.
                       Dim z = terrain.ComputePointElevations(New PointMs From {New PointM(500097.5, 3999952.5), New PointM(500102.5, 3999952.5)})
                       ' x 500097.5 lies in a.tif's column 9 (500090..500100), so it reads 109. x
                       ' 500102.5 lies in b.tif's column 0, so it reads 200. y 3999952.5 is in row
                       ' 4 of both rasters.
                       Assert.Equal(New Single() {109, 200}, z)
                       ' Sorted by name, the folder holds only the .hdf, the merged raster and a
                       ' .vrt, with no copy of each source.
                       Assert.Equal({"M.hdf", "M.Merged.tif", "M.vrt"}, Directory.GetFiles(Path.GetDirectoryName(hdf)).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray())
                   End Sub)
    End Sub

    <Fact>
    Public Sub RenameTerrainRenamesItsFilesAndTheNewLayerReadsThem()
        Dim dir = NewFolder()
        Dim hdf = MakeTerrain(dir, "Old")
        Dim folder = Path.GetDirectoryName(hdf)
        Window.Run(Sub()
                       Dim form = OpenWindow(dir)
                       form.AddFiles({hdf})
                       Dim terrain = Terrains(form).Single()
                       ' The answer is queued before the context item, which opens TerrainRename
                       ' modally.
                       WhenShown(Function(f) TypeOf f Is TerrainRename,
                                 Sub(f)
                                     Dim name = AllControls(f).OfType(Of TextBox)().First(Function(t) t.Name = "tbNewTerrainName")
                                     name.Text = "Renamed"
                                     ' The user presses Enter in the name box, which refreshes the file names.
                                     GetType(Control).GetMethod("OnKeyUp", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).
                                         Invoke(name, {New KeyEventArgs(Keys.Enter)})
                                     ' This is queued inside the answer, before OK, because OK
                                     ' shows the rename summary modally. The new timer then runs
                                     ' in that message box's loop.
                                     AnswerMessage("Summary of Rename", "OK")
                                     Button(f, "OK").PerformClick()
                                 End Sub)
                       ContextItem(terrain, "Rename Terrain").PerformClick()

                       ' The .hdf and both source rasters take the new name, and the old files are
                       ' gone.
                       Assert.True(File.Exists(Path.Combine(folder, "Renamed.hdf")))
                       Assert.True(File.Exists(Path.Combine(folder, "Renamed.a.tif")))
                       Assert.True(File.Exists(Path.Combine(folder, "Renamed.b.tif")))
                       Assert.False(File.Exists(hdf))
                       Assert.False(File.Exists(Path.Combine(folder, "Old.a.tif")))
                       ' Single confirms that the old layer is replaced rather than kept beside
                       ' the new one.
                       Dim renamed = Terrains(form).Single()
                       Assert.Equal("Renamed", renamed.Name)
                       AssertElevations(renamed)
                   End Sub)
    End Sub

    <Fact>
    Public Sub ExportToSingleGeoTiffAndResampleToANewTerrain()
        Dim dir = NewFolder()
        Dim hdf = MakeTerrain(dir, "T")
        Dim tif = Path.Combine(dir, "whole.tif")
        Window.Run(Sub()
                       Dim form = OpenWindow(dir)
                       form.AddFiles({hdf})
                       Dim terrain = Terrains(form).Single()

                       ExportSingleGeoTiff(terrain, tif)
                       Using gr As New Geospatial.GDALAssist.GDALRaster(tif)
                           ' The origin is the terrain's top-left corner (500000, 4000000) with 10
                           ' m cells and no rotation; the −10 is there because rows run south.
                           Assert.Equal(New Double() {500000, 10, 0, 4000000, 0, -10}, gr.GetGeoTransform())
                           Dim values As Single() = Nothing
                           gr.ReadBand(1, values)
                           Dim wide = gr.PixelsWide
                           ' Band values are row-major, so row r, column c sits at r × wide + c.
                           ' Row 0, column 1 is a.tif's column 1, which reads 101.
                           Assert.Equal(101.0F, values(0 * wide + 1))
                           ' Column 12 is b.tif's column 2 (12 − 10), so it reads 202 in any row;
                           ' here the row is 5.
                           Assert.Equal(202.0F, values(5 * wide + 12))
                       End Using

                       WhenShown(Function(f) TypeOf f Is TerrainExport,
                                 Sub(f)
                                     ' The cell size box is found by its default of 10 and set to
                                     ' 5.
                                     AllControls(f).OfType(Of TextBox)().First(Function(t) t.Text = "10").Text = "5"
                                     Button(f, "OK").PerformClick()
                                 End Sub)
                       ContextItem(terrain, "Export Layer", "Resample to new RAS Terrain").PerformClick()
                       ' The new terrain's layer has the source's name with .Resampled added.
                       Dim resampled = Terrains(form).Single(Function(t) t.Name = "T.Resampled")
                       Assert.Equal(5.0, resampled.RasterFileCellSize(0), 6)
                       ' At the centres of the new 5 m cells the new terrain holds what the old one gives there.
                       Dim centres As New PointMs From {New PointM(500052.5, 3999952.5), New PointM(500152.5, 3999932.5)}
                       Dim expected = terrain.ComputePointElevations(centres)
                       ' x 500052.5 lies 7.5 m along the 10 m from the centre of column 4 (104, at
                       ' 500045) to the centre of column 5 (105, at 500055). 104 + 0.75 = 104.75,
                       ' so the terrain gives a value between the two cells.
                       Assert.Equal(104.75F, expected(0))
                       ' The resampled terrain must give exactly the same values as the original
                       ' at both centres.
                       Assert.Equal(expected, resampled.ComputePointElevations(centres))
                   End Sub)
    End Sub

    <Fact>
    Public Sub CurrentViewAsFltWritesTheTerrainUnderTheView()
        Dim dir = NewFolder()
        Dim hdf = MakeTerrain(dir, "T")
        Dim flt = Path.Combine(dir, "view.flt")
        Window.Run(Sub()
                       Dim form = OpenWindow(dir)
                       form.AddFiles({hdf})
                       Dim terrain = Terrains(form).Single()
                       ' Zooming to the layer sets a view that covers the terrain.
                       ContextItem(terrain, Layer.sZoomToLayer).PerformClick()
                       ' The answer is queued before the export item, whose save dialog is modal.
                       AnswerFileDialog(flt)
                       ContextItem(terrain, "Export Layer", "Current view as flt ...").PerformClick()
                       ' form.Raster is the grid of the current view. The file written has that
                       ' grid's size.
                       Dim raster = form.Raster
                       Dim expected() As Single = Nothing
                       ' The expected values come from resampling the terrain on that same grid.
                       terrain.Resample(raster, expected)
                       ' At least one value in 100..209 shows that the view really covers the
                       ' terrain, so the comparison is not of nodata alone.
                       Assert.Contains(expected, Function(v) v >= 100 AndAlso v <= 209)
                       Using gr As New Geospatial.GDALAssist.GDALRaster(flt)
                           Dim values As Single() = Nothing
                           gr.ReadBand(1, values)
                           ' The file has one pixel for each cell of the view.
                           Assert.Equal(New Integer() {raster.Cols, raster.Rows}, New Integer() {gr.PixelsWide, gr.PixelsTall})
                           Assert.Equal(expected, values)
                       End Using
                   End Sub)
    End Sub

    <Fact>
    Public Sub DebugExplodeWritesEachSourceGeoTiffIntoTheChosenFolder()
        Dim dir = NewFolder()
        Dim hdf = MakeTerrain(dir, "T")
        Dim folder = Path.GetDirectoryName(hdf)
        Window.Run(Sub()
                       Dim form = OpenWindow(dir)
                       form.AddFiles({hdf})
                       Dim terrain = Terrains(form).Single()
                       ' DebugMode is on for the export item. Finally turns it off even if the
                       ' click fails, because SharedData stays shared with later tests in the
                       ' process.
                       SharedData.DebugMode = True
                       Try
                           ' The folder dialog opens on the terrain's folder; the user accepts it.
                           WhenShown(Function(f) f.GetType().FullName.StartsWith("System.Windows.Forms"), Sub(f) Button(f, "OK").PerformClick(), 10)
                           ContextItem(terrain, "Export Layer", "Explode files to individual GeoTiffs (DEBUG)").PerformClick()
                       Finally
                           SharedData.DebugMode = False
                       End Try
                       ' Each source is written into the chosen folder as
                       ' <terrain>.<source>_Level0.tif.
                       Using gr As New Geospatial.GDALAssist.GDALRaster(Path.Combine(folder, "T.b_Level0.tif"))
                           ' The file keeps b.tif's own origin, x 500100.
                           Assert.Equal(New Double() {500100, 10, 0, 4000000, 0, -10}, gr.GetGeoTransform())
                           Dim values As Single() = Nothing
                           gr.ReadBand(1, values)
                           ' Row 3, column 2 of b.tif reads 200 + 2 = 202.
                           Assert.Equal(202.0F, values(gr.PixelsWide * 3 + 2))
                       End Using
                   End Sub)
    End Sub
End Class
