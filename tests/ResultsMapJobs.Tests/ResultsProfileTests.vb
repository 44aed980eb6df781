''' <summary>
''' Results along a line and over the map: the plan made by PlanFile (water surface 5 at
''' the first output time, 12.5 at the second, over ground of column + 1) opened in the main window
''' with its Depth map, as ResultsMapTests opens it.
''' </summary>
<Collection("Window")>
Public Class ResultsProfileTests

    Private Shared Sub Mouse(form As RASMapper, action As String, button As MouseButtons, clicks As Integer, x As Double, y As Double)
        Dim px = form.Raster.CreatePixelPoint(New PointM(x, y))
        Dim pic = Find(Of PictureBox)(form, "pic")
        GetType(Control).GetMethod("OnMouse" & action, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(pic, {New MouseEventArgs(button, clicks, px.X, px.Y, 0)})
    End Sub

    ''' <summary>The item of the shortcut menu on show, found among the tool strips Windows Forms keeps (the window keeps no hold of the menu).</summary>
    Private Shared Function ShownMenuItem(text As String) As ToolStripItem
        Dim strips = CType(GetType(ToolStripManager).GetField("toolstrips", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing), List(Of WeakReference))
        Dim menu = strips.Select(Function(w) TryCast(w.Target, ContextMenuStrip)).Where(Function(m) m IsNot Nothing AndAlso m.Visible).Last()
        Dim item = menu.Items.Cast(Of ToolStripItem)().First(Function(i) i.Text = text)
        menu.Close()
        Return item
    End Function

    ''' <summary>
    ''' A line measured on the map across the area (clicks, double-click at its end), kept with
    ''' "Save as Profile Line", then its shortcut menu "Plot Profile" > "Depth": the plot's table
    ''' shows along the line the second time's water surface less the terrain where the ground is
    ''' below it, and 0 where it is dry.
    ''' </summary>
    <Fact>
    Public Sub DepthProfileAlongAMeasuredLine()
        Window.Run(Sub()
                       Dim form = ResultsMapTests.OpenPlan()
                       Find(Of RadioButton)(form, "cmdMeasure").Checked = True
                       Mouse(form, "Down", MouseButtons.Left, 1, 2.5, 10.5)
                       Mouse(form, "Up", MouseButtons.Left, 1, 2.5, 10.5)
                       Mouse(form, "Down", MouseButtons.Left, 1, 16.5, 10.5)
                       Mouse(form, "DoubleClick", MouseButtons.Left, 2, 16.5, 10.5)
                       Mouse(form, "Up", MouseButtons.Left, 2, 16.5, 10.5)
                       Answer(Of ShowGetInput)(Sub(dlg)
                                                   dlg.txtInput.Text = "Across"
                                                   dlg.Controls.OfType(Of Button)().Single(Function(b) b.Text = "OK").PerformClick()
                                               End Sub)
                       ShownMenuItem("Save as Profile Line").PerformClick()
                       Dim lines = form.FeaturesGroup.ProfileLineLayer
                       Assert.Equal("Across", lines.GetFeatureName(0))
                       Dim line = lines.GetPolyline(0)
                       ' The new Profile Lines layer is ticked in the tree, so that the line is shown and answers clicks.
                       lines.Checked = True

                       Mouse(form, "Down", MouseButtons.Right, 1, 9.5, 10.5)
                       Mouse(form, "Up", MouseButtons.Right, 1, 9.5, 10.5)
                       Dim plot = CType(ShownMenuItem("  Plot Profile"), ToolStripMenuItem)
                       plot.DropDownItems.Cast(Of ToolStripItem)().Single(Function(i) i.Text = Mapping.MapTypes.Depth.DefaultLayerName).PerformClick()

                       Dim plotter = Application.OpenForms.OfType(Of PlotTimeSeries)().Single()
                       Dim table = Find(Of DataGridView)(plotter, "dgv")
                       Find(Of TabControl)(plotter, "tabCtrl").SelectedIndex = 1
                       Dim rows = table.Rows.Cast(Of DataGridViewRow)().Where(Function(r) Not r.IsNewRow).Select(Function(r) (Station:=CDbl(r.Cells(1).Value), Depth:=CDbl(r.Cells(2).Value))).ToList()
                       Assert.True(rows.Count > 10, rows.Count.ToString())
                       For Each row In rows
                           ' The terrain along the line is interpolated between cell centres: column + 1 gives x + 0.5.
                           Dim x = line.PointAtDistance(row.Station).PointM.X
                           Assert.Equal(Math.Max(0, 12.5 - (x + 0.5)), row.Depth, 3)
                       Next
                       Assert.Contains(rows, Function(r) r.Depth > 9)
                       Assert.Contains(rows, Function(r) r.Depth = 0)
                       plotter.Close()
                   End Sub)
    End Sub

    ''' <summary>
    ''' Closes, from a timer on the window thread, every message box that has stayed up for a tick
    ''' (so that its modal loop runs), and again at the next tick if it is still up; the texts
    ''' shown are kept in order.
    ''' </summary>
    Private Shared Function CloseMessageBoxes(texts As List(Of String)) As System.Windows.Forms.Timer
        Dim timer As New System.Windows.Forms.Timer With {.Interval = 100}
        Dim seen As New HashSet(Of Form)
        AddHandler timer.Tick, Sub()
                                   For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Visible AndAlso f.GetType().Name = "MessageBoxForm").ToList()
                                       If seen.Add(box) Then Continue For
                                       Dim text = CStr(box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box))
                                       If Not texts.Contains(text) Then texts.Add(text)
                                       box.Close()
                                   Next
                                   ' A compute window left open when its task has ended holds an error: it is kept and closed too.
                                   For Each w In Application.OpenForms.OfType(Of SimpleComputeWindow)().Where(Function(f) f.Visible AndAlso f.Controls.OfType(Of Button)().Single().Text = "Close").ToList()
                                       texts.Add(w.Controls.OfType(Of RichTextBox)().Single().Text)
                                       w.Close()
                                   Next
                               End Sub
        timer.Start()
        Return timer
    End Function

    ''' <summary>
    ''' The Depth map's "Show Summary Statistics" (debug mode) computes the depths of both output
    ''' times over the area in its progress window and shows them in a message, taken at the cells
    ''' of the area only (the deepest over ground of 3, not over the ground of 2 beside the area).
    ''' </summary>
    <Fact>
    Public Sub SummaryStatisticsOfTheDepthMap()
        Dim texts As New List(Of String)
        Window.Run(Sub()
                       SharedData.DebugMode = True
                       Dim timer = CloseMessageBoxes(texts)
                       Try
                           Dim depth = ResultsMapTests.Map(ResultsMapTests.OpenPlan(), "Depth")
                           Dim cms = depth.ContextMenuStrip
                           cms.Show(depth.TreeView, New System.Drawing.Point(5, 5))
                           Dim show = cms.Items.OfType(Of ToolStripMenuItem)().First(Function(i) i.Text = "Show Summary Statistics")
                           cms.Close()
                           show.PerformClick()
                       Finally
                           timer.Dispose()
                           SharedData.DebugMode = False
                       End Try
                   End Sub)
        ' Depths at the full resolution of the terrain (its only level), 16 rows of cells: 9.5 down
        ' to 0.5 over ground of 3 to 12 at the second time, 2 and 1 over ground of 3 and 4 at the first.
        Dim depths = Enumerable.Range(0, 10).Select(Function(i) i + 0.5).Concat({2.0, 1.0}).ToList()
        Dim mean = depths.Average()
        Dim stdDev = Math.Sqrt(depths.Average(Function(d) (d - mean) ^ 2))
        Dim shown = Assert.Single(texts)
        Dim values = Text.RegularExpressions.Regex.Match(shown, "^Mean: (.+)\rStdDev: (.+)\rMin: (.+)\rMax: (.+)$").Groups
        Assert.True(values(0).Success, shown)
        Assert.Equal(mean, Double.Parse(values(1).Value), 6)
        Assert.Equal(stdDev, Double.Parse(values(2).Value), 6)
        Assert.Equal(0.5, Double.Parse(values(3).Value))
        Assert.Equal(9.5, Double.Parse(values(4).Value))
    End Sub
End Class
