''' <summary>
''' RM29, the two remaining shapes of the terrain's Modifications group menu ("Add Modification" >
''' "Shapes"): a triangle set in TriangleEditor and an elongated pier set in PierEditor. Each is
''' placed with a click on the map and saved with "Stop Editing"; the terrain then changes inside
''' the shape and nowhere else.
''' </summary>
<Collection("Window")>
Public Class TerrainModificationMenuTests2

    ' a.tif holds 100 + column, b.tif (to its east) 200 + column; cells are 10 m, rows run down from y = 4000000.
    Private Shared ReadOnly Centre As New PointM(500055, 3999955)
    Private Shared ReadOnly FarAway As New PointM(500155, 3999955)

    Private Shared Function Drawn(terrain As TerrainLayer, ByRef raster As RasterM) As Single()
        raster = New RasterM(New PointM(500000, 4000000), 10, 20, 10)
        Dim values() As Single = Nothing
        Assert.True(terrain.Resample(raster, values))
        Return values
    End Function

    ''' <summary>Presses, then releases, the left button on the map at the point, as a user clicks.</summary>
    Private Shared Sub ClickMap(form As RASMapper, pt As PointM)
        Dim px = form.Raster.CreatePixelPoint(pt)
        Dim pic = AllControls(form).First(Function(c) c.Name = "pic")
        Dim flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        For Each name In {"OnMouseMove", "OnMouseDown", "OnMouseUp"}
            Dim button = If(name = "OnMouseMove", MouseButtons.None, MouseButtons.Left)
            GetType(Control).GetMethod(name, flags).Invoke(pic, {New MouseEventArgs(button, If(name = "OnMouseMove", 0, 1), px.X, px.Y, 0)})
        Next
    End Sub

    Private Shared Sub AnswerName(name As String)
        WhenShown(Function(f) TypeOf f Is ShowGetInput,
                  Sub(f)
                      CType(f, ShowGetInput).txtInput.Text = name
                      Button(f, "OK").PerformClick()
                  End Sub)
    End Sub

    Private Shared Sub StopEditingAndSave(mods As ElevationModificationGroup)
        WhenShown(Function(f) f.Text = "Stop Editing",
                  Sub(f) AllControls(f).OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = "Yes").PerformClick())
        ContextItem(mods, "Stop Editing").PerformClick()
    End Sub

    <Fact>
    Public Sub TrianglePlacedFromTheShapesMenuAndSetInTheTriangleEditorSetsTheTerrainInsideIt()
        Dim dir = NewFolder()
        Dim hdf = MakeTerrain(dir, "T")
        Window.Run(Sub()
                       Dim form = OpenWindow(dir)
                       form.AddFiles({hdf})
                       Dim terrain = Terrains(form).Single()
                       ContextItem(terrain, Layer.sZoomToLayer).PerformClick()
                       Dim mods = terrain.Modifications
                       Dim grid As RasterM = Nothing
                       Dim before = Drawn(terrain, grid)

                       AnswerName("Wedge")
                       ContextItem(mods, "Add Modification", "Shapes", "Triangle").PerformClick()
                       Dim wedge = Assert.IsType(Of TriangleElevationModificationLayer)(mods.AllModifiers().Single())
                       Assert.Equal("Wedge", wedge.Name)

                       WhenShown(Function(f) TypeOf f Is TriangleEditor,
                                 Sub(f)
                                     Dim c = Function(n As String) AllControls(f).First(Function(x) x.Name = n)
                                     CType(c("cbElevationModificationType"), ComboBox).SelectedItem = ElevationStringToModtype.GetDescription(ElevationModificationType.SetValue)
                                     c("tbElevation").Text = "300"
                                     c("tbWidth").Text = "40"
                                     c("tbHeight").Text = "40"
                                     c("tbRotation").Text = "0"
                                     Button(f, "OK").PerformClick()
                                 End Sub)
                       ClickMap(form, Centre)
                       Assert.Equal(1, wedge.FeatureCount)

                       StopEditingAndSave(mods)
                       Dim after = Drawn(terrain, grid)
                       ' The 40 m by 40 m triangle stands on its base with its apex to the north: near the
                       ' base it takes three cells of a row, near the apex only the middle one.
                       Assert.Equal(105.0F, before(grid.CellIndex(Centre)))
                       Assert.Equal(300.0F, after(grid.CellIndex(Centre)))
                       Assert.Equal(300.0F, after(grid.CellIndex(New PointM(500045, 3999945))))
                       Assert.Equal(300.0F, after(grid.CellIndex(New PointM(500055, 3999965))))
                       Assert.Equal(before(grid.CellIndex(New PointM(500045, 3999965))), after(grid.CellIndex(New PointM(500045, 3999965))))
                       Assert.Equal(before(grid.CellIndex(New PointM(500065, 3999965))), after(grid.CellIndex(New PointM(500065, 3999965))))
                       Assert.Equal(before(grid.CellIndex(FarAway)), after(grid.CellIndex(FarAway)))
                   End Sub)
    End Sub

    <Fact>
    Public Sub ElongatedPierPlacedFromTheShapesMenuAndSetInThePierEditorSetsTheTerrainInsideIt()
        Dim dir = NewFolder()
        Dim hdf = MakeTerrain(dir, "T")
        Window.Run(Sub()
                       Dim form = OpenWindow(dir)
                       form.AddFiles({hdf})
                       Dim terrain = Terrains(form).Single()
                       ContextItem(terrain, Layer.sZoomToLayer).PerformClick()
                       Dim mods = terrain.Modifications
                       Dim grid As RasterM = Nothing
                       Dim before = Drawn(terrain, grid)

                       AnswerName("Pier A")
                       ContextItem(mods, "Add Modification", "Shapes", "Elongated Pier").PerformClick()
                       Dim pier = Assert.IsType(Of PierElevationModificationLayer)(mods.AllModifiers().Single())
                       Assert.Equal("Pier A", pier.Name)

                       WhenShown(Function(f) TypeOf f Is PierEditor,
                                 Sub(f)
                                     Dim c = Function(n As String) AllControls(f).First(Function(x) x.Name = n)
                                     CType(c("cbElevationModificationType"), ComboBox).SelectedItem = ElevationStringToModtype.GetDescription(ElevationModificationType.SetValue)
                                     c("tbElevation").Text = "400"
                                     c("tbWidth").Text = "8"
                                     c("tbLength").Text = "30"
                                     c("tbRotation").Text = "0"
                                     CType(c("chbBody"), CheckBox).Checked = True
                                     CType(c("chbTopCap"), CheckBox).Checked = False
                                     CType(c("chbBotCap"), CheckBox).Checked = False
                                     Button(f, "OK").PerformClick()
                                 End Sub)
                       ClickMap(form, Centre)
                       Assert.Equal(1, pier.FeatureCount)

                       StopEditingAndSave(mods)
                       Dim after = Drawn(terrain, grid)
                       ' The 8 m wide, 30 m long body runs north-south: it takes the centre cell and the
                       ' cells 10 m north and south of it, not those beside it or 20 m along.
                       Assert.Equal(105.0F, before(grid.CellIndex(Centre)))
                       Assert.Equal(3, after.Count(Function(v) v = 400.0F))
                       Assert.Equal(400.0F, after(grid.CellIndex(Centre)))
                       Assert.Equal(400.0F, after(grid.CellIndex(New PointM(500055, 3999965))))
                       Assert.Equal(400.0F, after(grid.CellIndex(New PointM(500055, 3999945))))
                       Assert.Equal(before(grid.CellIndex(New PointM(500065, 3999955))), after(grid.CellIndex(New PointM(500065, 3999955))))
                       Assert.Equal(before(grid.CellIndex(New PointM(500055, 3999975))), after(grid.CellIndex(New PointM(500055, 3999975))))
                       Assert.Equal(before(grid.CellIndex(FarAway)), after(grid.CellIndex(FarAway)))
                   End Sub)
    End Sub
End Class
