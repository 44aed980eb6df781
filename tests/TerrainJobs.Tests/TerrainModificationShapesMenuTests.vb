''' <summary>
''' The two remaining shapes of the terrain's Modifications group menu ("Add Modification" >
''' "Shapes"): a triangle set in TriangleEditor and an elongated pier set in PierEditor. Each is
''' placed with a click on the map and saved with "Stop Editing"; the terrain then changes inside
''' the shape and nowhere else.
''' </summary>
<Collection("Window")>
Public Class TerrainModificationShapesMenuTests

    ' The terrain, points and steps are those of TerrainModificationMenuTests.

    <Fact>
    Public Sub TrianglePlacedFromTheShapesMenuAndSetInTheTriangleEditorSetsTheTerrainInsideIt()
        RunOnTerrain(Sub(form, terrain)
                       Dim mods = terrain.Modifications
                       Dim grid As RasterM = Nothing
                       Dim before = TerrainModificationMenuTests.Drawn(terrain, grid)

                       TerrainModificationMenuTests.AnswerName("Wedge")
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
                       TerrainModificationMenuTests.ClickMap(form, TerrainModificationMenuTests.Centre)
                       Assert.Equal(1, wedge.FeatureCount)

                       TerrainModificationMenuTests.StopEditingAndSave(mods)
                       Dim after = TerrainModificationMenuTests.Drawn(terrain, grid)
                       ' The 40 m by 40 m triangle stands on its base with its apex to the north: near the
                       ' base it takes three cells of a row, near the apex only the middle one.
                       Assert.Equal(105.0F, before(grid.CellIndex(TerrainModificationMenuTests.Centre)))
                       Assert.Equal(300.0F, after(grid.CellIndex(TerrainModificationMenuTests.Centre)))
                       Assert.Equal(300.0F, after(grid.CellIndex(New PointM(500045, 3999945))))
                       Assert.Equal(300.0F, after(grid.CellIndex(New PointM(500055, 3999965))))
                       Assert.Equal(before(grid.CellIndex(New PointM(500045, 3999965))), after(grid.CellIndex(New PointM(500045, 3999965))))
                       Assert.Equal(before(grid.CellIndex(New PointM(500065, 3999965))), after(grid.CellIndex(New PointM(500065, 3999965))))
                       Assert.Equal(before(grid.CellIndex(TerrainModificationMenuTests.FarAway)), after(grid.CellIndex(TerrainModificationMenuTests.FarAway)))
                   End Sub)
    End Sub

    <Fact>
    Public Sub ElongatedPierPlacedFromTheShapesMenuAndSetInThePierEditorSetsTheTerrainInsideIt()
        RunOnTerrain(Sub(form, terrain)
                       Dim mods = terrain.Modifications
                       Dim grid As RasterM = Nothing
                       Dim before = TerrainModificationMenuTests.Drawn(terrain, grid)

                       TerrainModificationMenuTests.AnswerName("Pier A")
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
                       TerrainModificationMenuTests.ClickMap(form, TerrainModificationMenuTests.Centre)
                       Assert.Equal(1, pier.FeatureCount)

                       TerrainModificationMenuTests.StopEditingAndSave(mods)
                       Dim after = TerrainModificationMenuTests.Drawn(terrain, grid)
                       ' The 8 m wide, 30 m long body runs north-south: it takes the centre cell and the
                       ' cells 10 m north and south of it, not those beside it or 20 m along.
                       Assert.Equal(105.0F, before(grid.CellIndex(TerrainModificationMenuTests.Centre)))
                       Assert.Equal(3, after.Count(Function(v) v = 400.0F))
                       Assert.Equal(400.0F, after(grid.CellIndex(TerrainModificationMenuTests.Centre)))
                       Assert.Equal(400.0F, after(grid.CellIndex(New PointM(500055, 3999965))))
                       Assert.Equal(400.0F, after(grid.CellIndex(New PointM(500055, 3999945))))
                       Assert.Equal(before(grid.CellIndex(New PointM(500065, 3999955))), after(grid.CellIndex(New PointM(500065, 3999955))))
                       Assert.Equal(before(grid.CellIndex(New PointM(500055, 3999975))), after(grid.CellIndex(New PointM(500055, 3999975))))
                       Assert.Equal(before(grid.CellIndex(TerrainModificationMenuTests.FarAway)), after(grid.CellIndex(TerrainModificationMenuTests.FarAway)))
                   End Sub)
    End Sub
End Class
