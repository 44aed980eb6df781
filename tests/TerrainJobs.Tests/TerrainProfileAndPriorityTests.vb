''' <summary>
''' The measure tool's "Plot Terrain Profile(s)", and a terrain modification's "Move Priority Down";
''' the terrains, points and steps are those of TerrainModificationMenuTests.
''' </summary>
<Collection("Window")>
Public Class TerrainProfileAndPriorityTests

    ''' <summary>
    ''' Draws a measure line along row 4, from the first cell centre of a.tif (100 + 0) to the last
    ''' of b.tif (200 + 9), so every plotted series should run from 100 to 209, one per terrain.
    ''' </summary>
    <Fact>
    Public Sub PlotTerrainProfilesOfAMeasuredLineShowsOneSeriesPerCheckedTerrain()
        Dim dir = NewFolder()
        Dim hdfs = {MakeTerrain(dir, "T"), MakeTerrain(dir, "U")}
        Window.Run(Sub()
                       Dim form = OpenWindow(dir)
                       form.AddFiles(hdfs)
                       ' Zooming to the first terrain puts both sources in view, so the points
                       ' drawn next fall on them.
                       ContextItem(Terrains(form)(0), Layer.sZoomToLayer).PerformClick()
                       CType(AllControls(form).First(Function(c) c.Name = "cmdMeasure"), RadioButton).Checked = True
                       ' Along the centres of row 4, across a.tif (100 + column) and b.tif (200 + column).
                       TerrainModificationMenuTests.DrawOnMap(form, New PointM(500005, 3999955), New PointM(500195, 3999955))
                       ' The measure menu is shown on the map; the window keeps no hold of it.
                       Dim strips = CType(GetType(ToolStripManager).GetField("toolstrips", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing), List(Of WeakReference))
                       ' Entries whose menu has been collected yield Nothing and are skipped; the
                       ' last visible one is taken as the measure menu.
                       Dim menu = strips.Select(Function(w) TryCast(w.Target, ContextMenuStrip)).Last(Function(m) m IsNot Nothing AndAlso m.Visible)
                       Dim plotItem = menu.Items.Cast(Of ToolStripItem)().First(Function(i) i.Text = "Plot Terrain Profile(s)")
                       menu.Close()
                       plotItem.PerformClick()

                       ' Single also checks that exactly one plot window opened.
                       Dim plot = Application.OpenForms.OfType(Of PlotTimeSeries)().Single()
                       Dim series = plot.GetPlotObject().Model.Series.OfType(Of OxyPlot.Series.LineSeries)().ToList()
                       Assert.Equal({"T", "U"}, series.Select(Function(s) s.Title).ToArray())
                       For Each s In series
                           ' The third argument rounds both values to one decimal place before
                           ' comparing.
                           Assert.Equal(100.0, s.Points.First().Y, 1)
                           Assert.Equal(209.0, s.Points.Last().Y, 1)
                       Next
                   End Sub)
    End Sub

    <Fact>
    Public Sub MovePriorityDownOnTheLastModificationKeepsIt()
        ' Moving the last modification down must leave it last, both in the tree and in the saved
        ' file.
        Dim hdf = RunOnTerrain(Sub(form, terrain)
                       Dim mods = terrain.Modifications
                       TerrainModificationMenuTests.AddCircleAndSave(form, mods)
                       Dim mound = CType(mods.AllModifiers().Single(), Layer)
                       Dim siblings = mound.Parent.Nodes

                       AnswerMessage("Start Editing?", "Yes")
                       ContextItem(mound, "Move Priority Down").PerformClick()
                       ' Siblings is the parent's live node collection, so this reads the order
                       ' after the move.
                       Assert.Same(mound, siblings(siblings.Count - 1))
                       TerrainModificationMenuTests.StopEditingAndSave(mods)
                   End Sub)
        ' Opening a new TerrainLayer from the returned .hdf checks what was saved, not the
        ' window's in-memory state.
        Dim reopened As New TerrainLayer("T", hdf)
        Assert.Equal("Mound", CType(reopened.Modifications.AllModifiers().Single(), Layer).Name)
    End Sub
End Class
