''' <summary>
''' Results map layers: the plan made by PlanFile (one 2D area, a water surface of 5 at
''' the first output time and 12.5 at the second) over a terrain of elevation column + 1, opened
''' in the main window from a .rasmap as RASMapperCom.ShowRasMapper opens one, and worked through
''' the window's own menus, tree and animation controls.
''' </summary>
<Collection("Window")>
Public Class ResultsMapTests

    ''' <summary>Opens the plan's project in the main window and draws the whole terrain grid.</summary>
    Friend Shared Function OpenPlan(Optional faceVelocity As Func(Of Integer, Integer, Single) = Nothing) As RASMapper
        Dim dir = PlanFile.NewFolder()
        Dim terrain = PlanFile.CreateTerrain(dir)
        PlanFile.Write(dir, terrain, Function(t, c) If(t = 0, 5.0F, 12.5F), faceVelocity:=faceVelocity)
        Dim com As New RASMapperCom()
        com.ShowRasMapper(PlanFile.WriteRasmap(dir), "")
        Dim form = SharedData.RasMapper
        form.PlotLayers(New Extent(20, 0, 20, 0))
        Return form
    End Function

    Private Shared Function Results(form As RASMapper) As RASResults
        Return form.ResultsGroup.FindAllResults().Single()
    End Function

    Friend Shared Function Map(form As RASMapper, name As String) As RASResultsMap
        Return Results(form).FindAllMaps().Single(Function(m) m.LayerName = name)
    End Function

    ''' <summary>The colour the window shows at a map point.</summary>
    Private Shared Function Drawn(form As RASMapper, x As Double, y As Double) As Color
        Dim frame = form.OnscreenFrame()
        Return frame.BitmapBase.GetPixel(frame.Plot.GetPixelPointX(x), frame.Plot.GetPixelPointY(y))
    End Function

    ''' <summary>The map's colour for a value, laid over the window's white background.</summary>
    Private Shared Sub AssertDrawnValue(form As RASMapper, m As RASResultsMap, value As Double, x As Double, y As Double)
        Dim c = CType(m.SurfaceFill, SurfaceFill).Color(value)
        Dim a = c.A / 255.0
        Dim seen = Drawn(form, x, y)
        For Each pair In {(c.R, seen.R), (c.G, seen.G), (c.B, seen.B)}
            Assert.InRange(CInt(pair.Item2), CInt(a * pair.Item1 + (1 - a) * 255) - 2, CInt(a * pair.Item1 + (1 - a) * 255) + 2)
        Next
    End Sub

    Private Shared Sub AssertBlank(form As RASMapper, x As Double, y As Double)
        Assert.Equal(Color.White.ToArgb(), Drawn(form, x, y).ToArgb())
    End Sub

    ''' <summary>
    ''' The Depth map, computed on the fly, draws the water surface less the terrain in the wet
    ''' part of the 2D area, and nothing where the ground is above the water or outside the area.
    ''' </summary>
    <Fact>
    Public Sub DepthMapDrawsWaterSurfaceLessTerrain()
        Window.Run(Sub()
                       Dim form = OpenPlan()
                       Dim depth = Map(form, "Depth")
                       Assert.True(String.IsNullOrEmpty(depth.ErrorMessage), depth.ErrorMessage)
                       ' Terrain is column + 1; the water surface is 12.5.
                       AssertDrawnValue(form, depth, 12.5 - 4, 3.5, 10.5)
                       AssertDrawnValue(form, depth, 12.5 - 7, 6.5, 10.5)
                       AssertDrawnValue(form, depth, 12.5 - 10, 9.5, 5.5)
                       AssertBlank(form, 15.5, 10.5)
                       AssertBlank(form, 1.0, 10.5)
                   End Sub)
    End Sub

    ''' <summary>
    ''' Results "Add New Results Map Layer ...": the parameters dialog filled as a user fills it
    ''' (map type, profile, layer name, OK) adds a ticked map of that type and time, which draws.
    ''' </summary>
    <Fact>
    Public Sub AddNewResultsMapThroughTheParametersDialog()
        Window.Run(Sub()
                       Dim form = OpenPlan()
                       Dim res = Results(form)
                       Dim cms = res.ContextMenuStrip
                       cms.Show(res.TreeView, New System.Drawing.Point(5, 5))
                       Dim add = cms.Items.OfType(Of ToolStripMenuItem)().First(Function(i) i.Text = "Add New Results Map Layer ...")
                       cms.Close()
                       Answer(Of RASResultsMapParameters)(
                           Sub(dlg)
                               Dim combos = dlg.Controls.OfType(Of ComboBox)().ToList()
                               Dim choose = Sub(cbo As ComboBox, text As String) cbo.SelectedIndex = cbo.Items.Cast(Of Object)().ToList().FindIndex(Function(o) o.ToString() = text)
                               choose(combos(0), Mapping.MapTypes.Elevation.Description)
                               choose(combos(1), PlanFile.ProfileNames(0))
                               choose(combos(2), Mapping.OutputModes.DynamicSurface.Description)
                               dlg.Controls.OfType(Of TextBox)().Last().Text = "WSE at start"
                               dlg.Controls.OfType(Of Button)().Single(Function(b) b.Text = "OK").PerformClick()
                           End Sub)
                       add.PerformClick()

                       Dim added = Map(form, "WSE at start")
                       Assert.Same(Mapping.MapTypes.Elevation, added.MapType)
                       Assert.Equal(0, added.ProfileIndex)
                       Assert.True(added.Checked)
                       Assert.Contains(added, res.Nodes.Cast(Of TreeNode)())

                       ' Shown alone, it draws the first time's water surface of 5 where the ground is lower.
                       For Each m In res.FindAllMaps().Where(Function(o) o IsNot added)
                           m.Checked = False
                       Next
                       form.PlotLayers(New Extent(20, 0, 20, 0))
                       AssertDrawnValue(form, added, 5.0, 3.5, 10.5)
                       AssertBlank(form, 6.5, 10.5)
                   End Sub)
    End Sub

    ''' <summary>Tools > "Manage Results Maps ..." lists every map of the loaded results and removes one.</summary>
    <Fact>
    Public Sub ToolsManageResultsMapsListsAndRemovesMaps()
        Window.Run(Sub()
                       Dim form = OpenPlan()
                       MenuItem(form, "Tools", "Manage Results Maps ...").PerformClick()
                       Dim manage = Application.OpenForms.OfType(Of ManageResultsMaps)().Single()
                       Dim grid = manage.Controls.OfType(Of DataGridView)().Single()
                       Dim rows = grid.Rows.Cast(Of DataGridViewRow)().Select(Function(r) r.Cells.Cast(Of DataGridViewCell)().Select(Function(c) CStr(c.Value)).ToArray()).ToList()
                       Assert.Equal({"Depth", "Velocity", "WSE"}, rows.Select(Function(r) r(1)).OrderBy(Function(n) n).ToArray())
                       Dim depthRow = rows.Single(Function(r) r(1) = "Depth")
                       Assert.Equal({"Test Plan", "Depth", Mapping.MapTypes.Depth.Description, PlanFile.ProfileNames(1), Mapping.OutputModes.DynamicSurface.Description, ""}, depthRow)

                       ' "Remove", answered Yes, takes the selected map out of the results and the list.
                       grid.ClearSelection()
                       grid.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CStr(r.Cells(1).Value) = "WSE").Selected = True
                       Answer(Of Form)(Sub(box) box.Controls.OfType(Of Button)().Single(Function(b) b.Text.Replace("&", "") = "Yes").PerformClick(),
                                       Function(f) f.GetType().Name = "MessageBoxForm")
                       manage.Controls.OfType(Of Button)().Single(Function(b) b.Text = "Remove").PerformClick()
                       Assert.Equal({"Depth", "Velocity"}, grid.Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(r.Cells(1).Value)).OrderBy(Function(n) n).ToArray())
                       Assert.Equal({"Depth", "Velocity"}, Results(form).FindAllMaps().Select(Function(m) m.LayerName).OrderBy(Function(n) n).ToArray())
                       manage.Close()
                   End Sub)
    End Sub

    ''' <summary>
    ''' Selecting the Depth map makes it the animated map; moving the time slider to the first
    ''' output time redraws it with that time's water surface; Play steps on to the last time.
    ''' </summary>
    <Fact>
    Public Sub AnimationSliderRedrawsTheChosenTime()
        Window.Run(Sub()
                       Dim form = OpenPlan()
                       Dim depth = Map(form, "Depth")
                       Find(Of TreeView)(form, "tvw").SelectedNode = depth
                       Dim slider = Find(Of HScrollBar)(form, "hsbAnimation")
                       Assert.True(slider.Enabled)
                       Assert.Equal(1, slider.Value)
                       AssertDrawnValue(form, depth, 12.5 - 7, 6.5, 10.5)

                       slider.Value = 0
                       Assert.Equal(0, depth.ProfileIndex)
                       Assert.Equal(PlanFile.ProfileNames(0), form.GetCurrentProfileName())
                       AssertDrawnValue(form, depth, 5.0 - 4, 3.5, 10.5)
                       AssertBlank(form, 6.5, 10.5)

                       ' Play steps through the times to the last one and stops there.
                       Find(Of Button)(form, "btnPlay").PerformClick()
                       Dim deadline = Date.Now.AddSeconds(20)
                       Do While slider.Value < 1 AndAlso Date.Now < deadline
                           Application.DoEvents()
                           Thread.Sleep(20)
                       Loop
                       Assert.Equal(1, slider.Value)
                       Assert.Equal(1, depth.ProfileIndex)
                       AssertDrawnValue(form, depth, 12.5 - 7, 6.5, 10.5)
                   End Sub)
    End Sub

    ''' <summary>
    ''' With face velocities in the plan, ticking the static arrows over the selected Depth map
    ''' draws arrows, and only in the wet part of the 2D area.
    ''' </summary>
    <Fact>
    Public Sub StaticVelocityArrowsAreDrawnInTheWetArea()
        Window.Run(Sub()
                       Dim form = OpenPlan(Function(t, f) 1.0F)
                       Dim depth = Map(form, "Depth")
                       Find(Of TreeView)(form, "tvw").SelectedNode = depth
                       form.PlotLayers(New Extent(20, 0, 20, 0))
                       Dim before = New Bitmap(form.OnscreenFrame().BitmapBase)
                       Dim arrows = Find(Of CheckBox)(form, "ckbStaticArrow")
                       Assert.True(arrows.Enabled)
                       arrows.Checked = True
                       Dim frame = form.OnscreenFrame()
                       Dim after = frame.BitmapBase
                       Assert.Equal(before.Size, after.Size)
                       Dim changed As Integer = 0
                       For py = 0 To after.Height - 1
                           For px = 0 To after.Width - 1
                               If before.GetPixel(px, py) <> after.GetPixel(px, py) Then
                                   changed += 1
                                   Dim x = frame.Raster.MinX + (px + 0.5) * frame.Raster.CellSize
                                   Dim y = frame.Raster.MaxY - (py + 0.5) * frame.Raster.CellSize
                                   Assert.InRange(x, 1.5, 13.0)
                                   Assert.InRange(y, 1.5, 18.5)
                               End If
                           Next
                       Next
                       Assert.True(changed > 0, "No arrow was drawn.")
                   End Sub)
    End Sub

    ''' <summary>
    ''' Ticking particle tracing over the selected Depth map moves particles over the wet part of
    ''' the area, drawn on top of the map; unticking stops them.
    ''' </summary>
    <Fact>
    Public Sub ParticleTracingDrawsParticlesOverTheMap()
        Window.Run(Sub()
                       Dim form = OpenPlan(Function(t, f) 1.0F)
                       Find(Of TreeView)(form, "tvw").SelectedNode = Map(form, "Depth")
                       form.PlotLayers(New Extent(20, 0, 20, 0))
                       Dim tracer = Find(Of CheckBox)(form, "ckbParticleTracer")
                       Assert.True(tracer.Enabled)
                       tracer.Checked = True
                       Dim particles As Integer = 0
                       Dim deadline = Date.Now.AddSeconds(15)
                       Do While particles = 0 AndAlso Date.Now < deadline
                           Application.DoEvents()
                           Thread.Sleep(20)
                           ' Particles are drawn over the snapshot of the frame on screen.
                           Dim frame = form.OnscreenFrame()
                           Dim x0 = frame.Plot.GetPixelPointX(3), x1 = frame.Plot.GetPixelPointX(11)
                           Dim y0 = frame.Plot.GetPixelPointY(17), y1 = frame.Plot.GetPixelPointY(3)
                           Dim shown = frame.Plot.BufferBitmap()
                           For py = y0 To y1 Step 2
                               For px = x0 To x1 Step 2
                                   If shown.GetPixel(px, py) <> frame.BitmapSnapshot.GetPixel(px, py) Then particles += 1
                               Next
                           Next
                       Loop
                       tracer.Checked = False
                       Assert.True(particles > 0, "No particle was drawn.")
                   End Sub)
    End Sub

    ''' <summary>
    ''' The Depth map's "Export RAS Tiles for Web Mapping": the options dialog filled as a user
    ''' fills it (file, deepest zoom, the first time besides the map's own), then the compute window writes the
    ''' web-mercator tiles of the map into the tile database while the map goes on being redrawn
    ''' (as when the user pans meanwhile); the deepest tiles show the depths.
    ''' </summary>
    <Fact>
    Public Sub ExportRasTilesWritesTheMapTiles()
        Dim db As String = Nothing
        Dim log As String = Nothing
        Window.Run(Sub()
                       Dim form = OpenPlan()
                       Dim depth = Map(form, "Depth")
                       db = Path.Combine(Path.GetDirectoryName(depth.Results.SourceFilename), "Web", "Tiles.db")
                       Dim cms = depth.ContextMenuStrip
                       cms.Show(depth.TreeView, New System.Drawing.Point(5, 5))
                       Dim export = cms.Items.OfType(Of ToolStripMenuItem)().First(Function(i) i.Text = "Export RAS Tiles for Web Mapping")
                       cms.Close()
                       Answer(Of TileCacheOptions)(
                           Sub(dlg)
                               dlg.Controls.OfType(Of TextBox)().First().Text = db
                               dlg.Controls.OfType(Of NumericUpDown)().Single().Value = 18
                               Dim profiles = dlg.Controls.OfType(Of CheckedListBox)().Single()
                               Assert.Equal(New Object() {"Max", "Min", PlanFile.ProfileNames(0), PlanFile.ProfileNames(1)}, profiles.Items.Cast(Of Object)().ToArray())
                               Assert.Equal(New Integer() {3}, profiles.CheckedIndices.Cast(Of Integer)().ToArray())
                               profiles.SetItemChecked(2, True)
                               dlg.Controls.OfType(Of Button)().Single(Function(b) b.Text = "OK").PerformClick()
                           End Sub)
                       export.PerformClick()
                       Dim compute = Application.OpenForms.OfType(Of ComputeWindow)().Single()
                       Dim close = compute.Controls.OfType(Of Button)().Single()
                       Dim deadline = Date.Now.AddSeconds(60)
                       Do While close.Text <> "Close" AndAlso Date.Now < deadline
                           Application.DoEvents()
                           form.PlotLayers(New Extent(20, 0, 20, 0))
                       Loop
                       log = compute.Controls.OfType(Of RichTextBox)().Single().Text
                       compute.Close()
                   End Sub, 90)
        Assert.Contains("Writing 2 profiles", log)
        Assert.True(log.Contains("Export Complete"), log)
        Dim wet = Function(table As String)
                      Dim tiles = TileDatabase.Tiles(db, table)
                      Assert.Equal(Enumerable.Range(1, 18).ToArray(), tiles.Select(Function(t) t.Zoom).Distinct().OrderBy(Function(z) z).ToArray())
                      Return tiles.Where(Function(t) t.Zoom = 18).Sum(Function(t) Enumerable.Range(0, 256 * 256).Count(Function(i) t.Image.GetPixel(i Mod 256, i \ 256).A > 0))
                  End Function
        ' At zoom 18 a pixel is about 0.6 m: the wet part at the second time (16 m by 10 m) covers
        ' some hundreds of pixels; each profile's pass draws its own time, and at the first time
        ' (water at 5) only the strip where the ground is below 5 is wet.
        Dim wetAtSecondTime = wet("tiles_depth_01jan2000_01_00_00")
        Assert.InRange(wetAtSecondTime, 200, 1000)
        Assert.InRange(wet("tiles_depth_01jan2000_00_00_00"), 1, wetAtSecondTime \ 3)
    End Sub

    ''' <summary>
    ''' In Manage Results Maps, "Edit..." on the Depth row opens its parameters with the map's own
    ''' values; switching it to a stored mode there, then "Compute Stored", stores the map, and the
    ''' list shows its stored status before and after.
    ''' </summary>
    <Fact>
    Public Sub ManageResultsMapsEditsAndComputesAStoredMap()
        Dim log As String = Nothing
        Window.Run(Sub()
                       Dim form = OpenPlan()
                       Dim depth = Map(form, "Depth")
                       MenuItem(form, "Tools", "Manage Results Maps ...").PerformClick()
                       Dim manage = Application.OpenForms.OfType(Of ManageResultsMaps)().Single()
                       Dim grid = manage.Controls.OfType(Of DataGridView)().Single()
                       Dim button = Function(text As String) manage.Controls.OfType(Of Button)().Single(Function(b) b.Text = text)
                       Dim depthRow = Function() grid.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CStr(r.Cells(1).Value) = "Depth")
                       grid.ClearSelection()
                       depthRow().Selected = True
                       Answer(Of RASResultsMapParameters)(
                           Sub(dlg)
                               Dim combos = dlg.Controls.OfType(Of ComboBox)().ToList()
                               Assert.Equal(Mapping.MapTypes.Depth.Description, combos(0).Text)
                               Assert.Equal(PlanFile.ProfileNames(1), combos(1).Text)
                               Assert.Equal(Mapping.OutputModes.DynamicSurface.Description, combos(2).Text)
                               Assert.Equal("Depth", dlg.Controls.OfType(Of TextBox)().Last().Text)
                               combos(2).SelectedIndex = combos(2).Items.Cast(Of Object)().ToList().FindIndex(Function(o) o.ToString() = Mapping.OutputModes.StoredDefaultTerrain.Description)
                               dlg.Controls.OfType(Of Button)().Single(Function(b) b.Text = "OK").PerformClick()
                           End Sub)
                       button("Edit...").PerformClick()
                       Assert.Same(Mapping.OutputModes.StoredDefaultTerrain, depth.OutputMode)
                       Assert.Equal(Mapping.StoredMapStatus.NotCreatedYet.Description, CStr(depthRow().Cells(5).Value))

                       grid.ClearSelection()
                       depthRow().Selected = True
                       Answer(Of SimpleComputeWindow)(Sub(w)
                                                          log = w.Controls.OfType(Of RichTextBox)().Single().Text
                                                          w.Close()
                                                      End Sub, Function(w) w.Controls.OfType(Of Button)().Single().Text = "Close")
                       button("Compute Stored").PerformClick()
                       Assert.Equal(Mapping.StoredMapStatus.FilesUpToDate.Description, CStr(depthRow().Cells(5).Value))
                       Assert.True(File.Exists(depth.VRTFilename), log)
                       ' The stored map is drawn from its files.
                       form.PlotLayers(New Extent(20, 0, 20, 0))
                       AssertDrawnValue(form, depth, 12.5 - 7, 6.5, 10.5)
                       AssertBlank(form, 15.5, 10.5)
                   End Sub)
    End Sub

    ''' <summary>
    ''' The velocity settings button opens the velocity map parameters; choosing white arrows there
    ''' redraws the static arrows in white over the wet area.
    ''' </summary>
    <Fact>
    Public Sub VelocitySettingsChangeTheArrowColour()
        Window.Run(Sub()
                       Dim form = OpenPlan(Function(t, f) 1.0F)
                       Find(Of TreeView)(form, "tvw").SelectedNode = Map(form, "Depth")
                       form.PlotLayers(New Extent(20, 0, 20, 0))
                       Find(Of CheckBox)(form, "ckbStaticArrow").Checked = True
                       Dim count = Function(c As Color)
                                       Dim frame = form.OnscreenFrame()
                                       Dim n = 0
                                       For py = frame.Plot.GetPixelPointY(17) To frame.Plot.GetPixelPointY(3)
                                           For px = frame.Plot.GetPixelPointX(3) To frame.Plot.GetPixelPointX(11)
                                               If frame.BitmapBase.GetPixel(px, py).ToArgb() = c.ToArgb() Then n += 1
                                           Next
                                       Next
                                       Return n
                                   End Function
                       Assert.True(count(Color.Black) > 0)
                       Assert.Equal(0, count(Color.White))

                       Find(Of Button)(form, "btnVelocitySettings").PerformClick()
                       Dim settings = Application.OpenForms.OfType(Of ParticleTrackingParameters)().Single()
                       Dim colour = Find(Of ComboBox)(settings, "cbStaticColor")
                       Assert.Equal(Color.Black.ToArgb(), CType(colour.SelectedItem, Color).ToArgb())
                       colour.SelectedIndex = colour.Items.Cast(Of Color)().ToList().FindIndex(Function(c) c.ToArgb() = Color.White.ToArgb())
                       Assert.True(count(Color.White) > 0)
                       Assert.Equal(0, count(Color.Black))
                       settings.Close()
                   End Sub)
    End Sub
End Class
