''' <summary>
''' Terrain modifications made from the terrain's Modifications group menu in the main window
''' ("Add Modification" ...): the layer is named in ShowGetInput, the shape is drawn with the mouse
''' on the map, its elevation is set in the shape's own editor, and "Stop Editing" saves it into
''' the terrain, whose point elevations then change.
''' </summary>
<Collection("Window")>
Public Class TerrainModificationMenuTests

    ' a.tif holds 100 + column, b.tif (to its east) 200 + column; cells are 10 m, rows run down from y = 4000000.
    Friend Shared ReadOnly Centre As New PointM(500055, 3999955)
    ''' <summary>
    ''' Centre is the centre of a.tif's row 4, column 5, which reads 105. FarAway is the centre of
    ''' the same row and column of b.tif, which reads 205 and lies 100 m east, beyond the shapes
    ''' drawn here.
    ''' </summary>
    Friend Shared ReadOnly FarAway As New PointM(500155, 3999955)

    ''' <summary>
    ''' The terrain as the map draws it (modifications included) on a 10 m grid whose cell centres
    ''' fall on the centres of the source cells: 10 rows by 20 columns from (500000, 4000000).
    ''' </summary>
    Friend Shared Function Drawn(terrain As TerrainLayer, ByRef raster As RasterM) As Single()
        ' With origin (500000, 4000000) and 10 m cells, each cell centre falls on a source cell
        ' centre, so unmodified cells read back the source values (for example, 105 at Centre).
        raster = New RasterM(New PointM(500000, 4000000), 10, 20, 10)
        Dim values() As Single = Nothing
        ' The call must report success. values then holds one entry per cell of raster, which is
        ' what CellIndex addresses.
        Assert.True(terrain.Resample(raster, values))
        Return values
    End Function

    ''' <summary>Presses, then releases, the left button on the map at the point, as a user clicks.</summary>
    Friend Shared Sub ClickMap(form As RASMapper, pt As PointM)
        ' The point is converted to pixels of the current view, so the view must already show it;
        ' RunOnTerrain zooms to the layer first.
        Dim px = form.Raster.CreatePixelPoint(pt)
        ' This is the map's picture control, found by name at any depth.
        Dim pic = AllControls(form).First(Function(c) c.Name = "pic")
        Dim flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        ' The protected handlers are called through reflection so the control raises its events as
        ' it would on real input. First comes a move with no button and 0 clicks, then down and up
        ' with the left button and 1 click.
        For Each name In {"OnMouseMove", "OnMouseDown", "OnMouseUp"}
            Dim button = If(name = "OnMouseMove", MouseButtons.None, MouseButtons.Left)
            GetType(Control).GetMethod(name, flags).Invoke(pic, {New MouseEventArgs(button, If(name = "OnMouseMove", 0, 1), px.X, px.Y, 0)})
        Next
    End Sub

    ''' <summary>Clicks each vertex in turn and double-clicks the last, which ends the shape.</summary>
    Friend Shared Sub DrawOnMap(form As RASMapper, ParamArray vertices As PointM())
        For Each v In vertices
            ClickMap(form, v)
        Next
        ' The last vertex has already been clicked once. It gets a second press, this time down,
        ' double-click and up, each with a click count of 2.
        Dim px = form.Raster.CreatePixelPoint(vertices.Last())
        Dim pic = AllControls(form).First(Function(c) c.Name = "pic")
        Dim flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        For Each name In {"OnMouseDown", "OnMouseDoubleClick", "OnMouseUp"}
            GetType(Control).GetMethod(name, flags).Invoke(pic, {New MouseEventArgs(MouseButtons.Left, 2, px.X, px.Y, 0)})
        Next
    End Sub

    ''' <summary>Names the new layer in the name prompt the menu item opens.</summary>
    Friend Shared Sub AnswerName(name As String)
        ' The answer is queued before the menu item, whose name prompt is modal.
        WhenShown(Function(f) TypeOf f Is ShowGetInput,
                  Sub(f)
                      ' The prompt's txtInput box is reached directly instead of being searched
                      ' for.
                      CType(f, ShowGetInput).txtInput.Text = name
                      Button(f, "OK").PerformClick()
                  End Sub)
    End Sub

    Friend Shared Sub StopEditingAndSave(mods As ElevationModificationGroup)
        ' Ampersands are removed before comparing the button text, since a mnemonic may mark the
        ' letter.
        WhenShown(Function(f) f.Text = "Stop Editing",
                  Sub(f) AllControls(f).OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = "Yes").PerformClick())
        ' Answering Yes to the prompt saves the edits into the terrain. The answer is queued first
        ' because the prompt is modal.
        ContextItem(mods, "Stop Editing").PerformClick()
    End Sub

    ''' <summary>
    ''' Shapes > Circle/Ellipse: names the layer "Mound", clicks the map at Centre, sets a circle of
    ''' radius 12 at elevation 500 (Set Value) in EllipseEditor and saves with Stop Editing.
    ''' </summary>
    Friend Shared Sub AddCircleAndSave(form As RASMapper, mods As ElevationModificationGroup)
        ' The name must be queued before the menu item opens its prompt.
        AnswerName("Mound")
        ContextItem(mods, "Add Modification", "Shapes", "Circle/Ellipse").PerformClick()
        ' The new layer must be the group's only modifier and an ellipse layer.
        Dim mound = Assert.IsType(Of EllipseElevationModificationLayer)(mods.AllModifiers().Single())
        Assert.Equal("Mound", mound.Name)

        ' This is queued before the click on the map, which opens EllipseEditor for the new shape.
        WhenShown(Function(f) TypeOf f Is EllipseEditor,
                  Sub(f)
                      Dim c = Function(n As String) AllControls(f).First(Function(x) x.Name = n)
                      CType(c("rbCircle"), RadioButton).Checked = True
                      ' The combo box lists descriptions, so the entry is chosen by the
                      ' description of SetValue.
                      CType(c("cbElevationModificationType"), ComboBox).SelectedItem = ElevationStringToModtype.GetDescription(ElevationModificationType.SetValue)
                      c("tbElevation").Text = "500"
                      c("tbRadius").Text = "12"
                      Button(f, "OK").PerformClick()
                  End Sub)
        ClickMap(form, Centre)
        ' Closing the editor with OK leaves exactly one feature in the layer.
        Assert.Equal(1, mound.FeatureCount)

        StopEditingAndSave(mods)
    End Sub

    <Fact>
    Public Sub CircleAddedFromTheMenuAndSetInItsEditorRaisesTheTerrainWhenSaved()
        RunOnTerrain(Sub(form, terrain)
                       Dim mods = terrain.Modifications
                       Dim grid As RasterM = Nothing
                       ' Drawn also fills grid, and the same grid indexes both before and after.
                       Dim before = Drawn(terrain, grid)

                       AddCircleAndSave(form, mods)
                       ' After Stop Editing, the group is no longer in edit mode.
                       Assert.False(mods.IsEditingData)
                       Dim after = Drawn(terrain, grid)
                       ' Before the edit, Centre holds a.tif's 105; after it, the circle sets it
                       ' to 500.
                       Assert.Equal(105.0F, before(grid.CellIndex(Centre)))
                       Assert.Equal(500.0F, after(grid.CellIndex(Centre)))
                       ' A radius of 12 m takes the centre cell and its four neighbours (10 m away), not the diagonals.
                       Assert.Equal(5, after.Count(Function(v) v = 500.0F))
                       ' FarAway lies far beyond the 12 m radius and keeps its value.
                       Assert.Equal(before(grid.CellIndex(FarAway)), after(grid.CellIndex(FarAway)))
                   End Sub)
    End Sub

    <Fact>
    Public Sub PolygonDrawnFromTheMenuAndSetInThePolygonEditorSetsTheTerrainInsideIt()
        RunOnTerrain(Sub(form, terrain)
                       Dim mods = terrain.Modifications
                       Dim grid As RasterM = Nothing
                       Dim before = Drawn(terrain, grid)

                       AnswerName("Pad")
                       ContextItem(mods, "Add Modification", "Polygons", "Multipoint").PerformClick()
                       ' This menu path makes a polygon layer whose shape is drawn vertex by
                       ' vertex.
                       Dim pad = Assert.IsType(Of PolygonElevationModificationLayer)(mods.AllModifiers().Single())

                       ' The answer is queued before drawing, because DrawOnMap opens
                       ' PolygonEditor for the new shape.
                       WhenShown(Function(f) TypeOf f Is PolygonEditor,
                                 Sub(f)
                                     Dim c = Function(n As String) AllControls(f).First(Function(x) x.Name = n)
                                     CType(c("rbConstElev"), RadioButton).Checked = True
                                     CType(c("cbElevationModificationType"), ComboBox).SelectedItem = ElevationStringToModtype.GetDescription(ElevationModificationType.SetValue)
                                     c("tbElevation").Text = "50"
                                     Button(f, "OK").PerformClick()
                                 End Sub)
                       ' A 50 m square around the cell centres of columns 3 to 7, rows 2 to 6 of a.tif.
                       DrawOnMap(form, New PointM(500030, 3999980), New PointM(500080, 3999980), New PointM(500080, 3999930), New PointM(500030, 3999930))
                       Assert.Equal(1, pad.FeatureCount)

                       StopEditingAndSave(mods)
                       Dim after = Drawn(terrain, grid)
                       Assert.Equal(50.0F, after(grid.CellIndex(Centre)))
                       ' 5 columns by 5 rows gives 25 cells at 50, and no others.
                       Assert.Equal(25, after.Count(Function(v) v = 50.0F))
                       ' (500025, 3999955) is the centre of column 2, 5 m west of the square's
                       ' edge at x 500030, so it keeps its value.
                       Assert.Equal(before(grid.CellIndex(New PointM(500025, 3999955))), after(grid.CellIndex(New PointM(500025, 3999955))))
                       Assert.Equal(before(grid.CellIndex(FarAway)), after(grid.CellIndex(FarAway)))
                   End Sub)
    End Sub

    <Fact>
    Public Sub RectanglePlacedFromThePolygonsMenuAndSetInTheRectangleEditorTakesTheHigherElevation()
        RunOnTerrain(Sub(form, terrain)
                       Dim mods = terrain.Modifications
                       Dim grid As RasterM = Nothing
                       Dim before = Drawn(terrain, grid)

                       AnswerName("Pads")
                       ContextItem(mods, "Add Modification", "Polygons", "Rectangle").PerformClick()
                       Dim pads = Assert.IsType(Of PolygonElevationModificationLayer)(mods.AllModifiers().Single())

                       WhenShown(Function(f) TypeOf f Is RectangleEditor,
                                 Sub(f)
                                     ' A text box is paired with its label by height: the box's
                                     ' Top is 3 pixels above the label's.
                                     Dim box = Function(caption As String)
                                                   Dim lbl = AllControls(f).OfType(Of Label)().First(Function(l) l.Text.StartsWith(caption))
                                                   Return AllControls(f).OfType(Of TextBox)().First(Function(t) t.Top = lbl.Top - 3)
                                               End Function
                                     ' The editor has exactly one combo box. With TakeHigher, each
                                     ' cell keeps the higher of the shape's elevation and the
                                     ' ground's.
                                     AllControls(f).OfType(Of ComboBox)().Single().SelectedItem = ElevationStringToModtype.GetDescription(ElevationModificationType.TakeHigher)
                                     box("Elevation").Text = "105.5"
                                     ' Center X and Center Y put the rectangle on Centre, the
                                     ' centre of row 4, column 5.
                                     box("Center X").Text = "500055"
                                     box("Center Y").Text = "3999955"
                                     box("Width").Text = "30"
                                     box("Height").Text = "30"
                                     box("Rotation").Text = "0"
                                     Button(f, "OK").PerformClick()
                                 End Sub)
                       ' The click opens RectangleEditor, whose values then place the rectangle.
                       ClickMap(form, Centre)
                       Assert.Equal(1, pads.FeatureCount)

                       StopEditingAndSave(mods)
                       Dim after = Drawn(terrain, grid)
                       ' The 30 m square covers columns 4 to 6 of rows 3 to 5: columns 4 and 5 (104, 105)
                       ' are raised to 105.5, column 6 (106) is higher already and stays.
                       Assert.Equal(6, after.Count(Function(v) v = 105.5F))
                       Assert.Equal(105.5F, after(grid.CellIndex(Centre)))
                       ' Column 6 already reads 106, which is above 105.5, so TakeHigher leaves
                       ' it.
                       Assert.Equal(106.0F, after(grid.CellIndex(New PointM(500065, 3999955))))
                       ' Column 3 (x 500035) lies 5 m west of the square's edge at 500040, so it
                       ' is unchanged.
                       Assert.Equal(before(grid.CellIndex(New PointM(500035, 3999955))), after(grid.CellIndex(New PointM(500035, 3999955))))
                   End Sub)
    End Sub

    <Fact>
    Public Sub RectangleCancelledInTheRectangleEditorLeavesNothingToUndo()
        RunOnTerrain(Sub(form, terrain)
                       Dim mods = terrain.Modifications
                       AnswerName("Pads")
                       ContextItem(mods, "Add Modification", "Polygons", "Rectangle").PerformClick()
                       Dim pads = Assert.IsType(Of PolygonElevationModificationLayer)(mods.AllModifiers().Single())
                       ' Cancel closes the editor without adding the rectangle.
                       WhenShown(Function(f) TypeOf f Is RectangleEditor, Sub(f) Button(f, "Cancel").PerformClick())
                       ClickMap(form, Centre)
                       Assert.Equal(0, pads.FeatureCount)
                       ' Because nothing was added, the editor has no step to undo.
                       Assert.False(form.Editor.CanUndo())
                   End Sub)
    End Sub

    <Fact>
    Public Sub HighGroundLineDrawnFromTheMenuWithItsProfileSetInTheGroundLineEditorRaisesTheTerrainAlongIt()
        RunOnTerrain(Sub(form, terrain)
                       Dim mods = terrain.Modifications
                       Dim grid As RasterM = Nothing
                       Dim before = Drawn(terrain, grid)

                       AnswerName("Levee")
                       ContextItem(mods, "Add Modification", "Lines", "High Ground").PerformClick()
                       Dim levee = Assert.IsType(Of GroundLineModificationLayer)(mods.AllModifiers().Single())

                       ' The answer waits 3 timer ticks after the editor appears before filling
                       ' it, about 0.3 s at the 100 ms interval.
                       WhenShown(Function(f) TypeOf f Is GroundLineEditor,
                                 Sub(f)
                                     Dim c = Function(n As String) AllControls(f).First(Function(x) x.Name = n)
                                     c("tbWidth").Text = "10"
                                     c("tbLeftSlope").Text = "1"
                                     c("tbRightSlope").Text = "1"
                                     ' These set a 10 m crest, 1:1 side slopes and a 30 m limit on
                                     ' how far the slopes reach.
                                     c("tbMaxReach").Text = "30"
                                     ' The user types the crest elevation over the ground elevations at both ends.
                                     Dim staElev = CType(c("dgvStaElev"), DataGridView)
                                     ' Rows 0 and 1 are the line's two ends. Both are set to 150,
                                     ' so the crest is level.
                                     staElev.Rows(0).Cells("Elevation").Value = 150.0
                                     staElev.Rows(1).Cells("Elevation").Value = 150.0
                                     Button(f, "OK").PerformClick()
                                 End Sub, 3)
                       ' Along the centres of row 4 of a.tif, from column 0 to column 9.
                       DrawOnMap(form, New PointM(500005, 3999955), New PointM(500095, 3999955))
                       ' The double-click ends the line as a single feature.
                       Assert.Equal(1, levee.FeatureCount)

                       StopEditingAndSave(mods)
                       Dim after = Drawn(terrain, grid)
                       ' The 10 m crest is at 150 along the line; 10 m to either side the 1:1 slopes give about
                       ' 145; 20 m away lies beyond the 30 m extent, and the ground to the east is untouched.
                       Assert.Equal(150.0F, after(grid.CellIndex(Centre)))
                       ' x 500025 is on the line, 30 m west of Centre, and the crest holds 150
                       ' there too.
                       Assert.Equal(150.0F, after(grid.CellIndex(New PointM(500025, 3999955))))
                       Assert.InRange(after(grid.CellIndex(New PointM(500055, 3999965))), 144.0F, 146.0F)
                       Assert.InRange(after(grid.CellIndex(New PointM(500055, 3999945))), 144.0F, 146.0F)
                       Assert.Equal(before(grid.CellIndex(New PointM(500055, 3999975))), after(grid.CellIndex(New PointM(500055, 3999975))))
                       Assert.Equal(before(grid.CellIndex(FarAway)), after(grid.CellIndex(FarAway)))
                   End Sub)
    End Sub

    <Fact>
    Public Sub CopyModificationsToAnotherTerrainChosenInTheDropdownRaisesThatTerrainWhenSaved()
        Dim dir = NewFolder()
        ' Both terrains are made from rasters of the same values, so before the copy they give the
        ' same elevations.
        Dim hdfT = MakeTerrain(dir, "T")
        Dim hdfU = MakeTerrain(dir, "U")
        Window.Run(Sub()
                       Dim form = OpenWindow(dir)
                       form.AddFiles({hdfT, hdfU})
                       Dim source = Terrains(form).Single(Function(t) t.Name = "T")
                       Dim recipient = Terrains(form).Single(Function(t) t.Name = "U")
                       ' Zooming to the source sets the view in which the circle is clicked; both
                       ' terrains cover the same ground.
                       ContextItem(source, Layer.sZoomToLayer).PerformClick()
                       AddCircleAndSave(form, source.Modifications)
                       Dim grid As RasterM = Nothing
                       ' The recipient is sampled after the source is edited and before the copy,
                       ' so before shows U still untouched.
                       Dim before = Drawn(recipient, grid)

                       WhenShown(Function(f) f.Text = "Select Recipient Terrain",
                                 Sub(f)
                                     Dim choice = AllControls(f).OfType(Of ComboBox)().Single()
                                     ' The dropdown lists the terrains by name.
                                     choice.SelectedItem = "U"
                                     Button(f, "OK").PerformClick()
                                 End Sub)
                       ContextItem(source.Modifications, "Copy Modifications To...").PerformClick()
                       ' The copy leaves the recipient's modifications in edit mode; they are
                       ' saved only by Stop Editing.
                       Assert.True(recipient.Modifications.IsEditingData)
                       StopEditingAndSave(recipient.Modifications)

                       Dim after = Drawn(recipient, grid)
                       Assert.Equal(105.0F, before(grid.CellIndex(Centre)))
                       Assert.Equal(500.0F, after(grid.CellIndex(Centre)))
                       ' The same 5 cells are raised as on the source.
                       Assert.Equal(5, after.Count(Function(v) v = 500.0F))
                       ' A new layer read from U's file shows that the copy was saved there under
                       ' the source's layer name.
                       Dim reopened As New TerrainLayer("U", hdfU)
                       Assert.Equal("Mound", CType(reopened.Modifications.AllModifiers().Single(), Layer).Name)
                   End Sub)
    End Sub
End Class
