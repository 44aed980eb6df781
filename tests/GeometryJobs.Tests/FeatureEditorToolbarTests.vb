' Features edited through the map's FeatureEditorToolbar (its own buttons and Tools menu
' items, enabled as they are when the pointer enters the toolbar) on polyline and polygon layers made
' as the Features group's "Create New Layer" makes them, and the attribute table (EditGISDataTable)
' as the host opens it. The jobs run on an STA thread with a time limit; the prompts they open
' (InputBox) are answered as a user does.
<Collection("GDAL")>
Public Class FeatureEditorToolbarTests

    Private Shared Function Square(x As Double, y As Double, size As Double) As RasMapperLib.Polygon
        Return New RasMapperLib.Polygon(New RasMapperLib.PointMs({x, x + size, x + size, x}, {y, y, y + size, y + size}))
    End Function

    Private Shared Function Line(xs As Double(), ys As Double()) As RasMapperLib.Polyline
        Return New RasMapperLib.Polyline(New RasMapperLib.PointMs(xs, ys))
    End Function

    Private Shared Function Xs(p As RasMapperLib.Polyline) As Double()
        Return Enumerable.Range(0, p.Count).Select(Function(i) Math.Round(p.X(i), 6)).ToArray()
    End Function

    ''' <summary>Types text into a cell of the dialog's grid, as a user edits a table, and presses OK.</summary>
    Private Shared Sub TypeIntoCellAndPressOK(dlg As System.Windows.Forms.Form, gridName As String, row As Integer, col As Integer, text As String)
        Dim grid = DirectCast(dlg.Controls.Find(gridName, True).Single(), System.Windows.Forms.DataGridView)
        grid.CurrentCell = grid.Rows(row).Cells(col)
        grid.BeginEdit(True)
        grid.EditingControl.Text = text
        grid.EndEdit()
        DirectCast(dlg.Controls.Find("btnOK", True).Single(), System.Windows.Forms.Button).PerformClick()
    End Sub

    ''' <summary>
    ''' A project with a new layer made as Features group > Create New Layer makes it: created in
    ''' edit mode, added to the group and selected in the tree, so the toolbar drives its editor.
    ''' </summary>
    Private Shared Function NewLayer(Of T As RasMapperLib.Feature)(mapper As RasMapperLib.RASMapper, name As String) As RasMapperLib.FeatureLayer
        Dim layer = mapper.AddNewFeatureLayer(Of T)(name, False, "Features")
        mapper.FeaturesGroup.Nodes.Add(layer)
        layer.TreeView.SelectedNode = layer
        Return layer
    End Function

    ''' <summary>
    ''' Opens a new project in the main window as the host does (RASMapperCom.ShowRasMapper) and
    ''' runs the job on it; the project is closed afterwards.
    ''' </summary>
    Private Shared Sub WithMapper(job As Action(Of RasMapperLib.RASMapper))
        Dim rasmap As String = Path.Combine(NewFolder(), "Project.rasmap")
        RunSta(Sub()
                   Try
                       Dim com As New RasMapperLib.RASMapperCom()
                       com.ShowRasMapper(rasmap, "")
                       job(RasMapperLib.SharedData.RasMapper)
                   Finally
                       ' The layers still being edited are closed unsaved, so closing asks nothing.
                       If RasMapperLib.SharedData.RasMapper IsNot Nothing Then
                           For Each layer In RasMapperLib.SharedData.RasMapper.FeaturesGroup.Nodes.OfType(Of RasMapperLib.FeatureLayer)().Where(Function(l) l.IsEditingData)
                               layer.StopEditing(False)
                               layer.AfterStoppedEditing()
                           Next
                           RasMapperLib.SharedData.RasMapper.ForceCloseProject()
                       End If
                   End Try
               End Sub)
    End Sub

    ''' <summary>The toolbar's strip, wherever the map has placed it.</summary>
    Private Shared Function Strip(mapper As RasMapperLib.RASMapper) As System.Windows.Forms.ToolStrip
        Dim found = mapper.Controls.Find("toolStripEdit", True)
        If found.Length = 0 Then found = mapper.GetActiveEditorToolbar().Controls.Find("toolStripEdit", True)
        Return DirectCast(found.Single(), System.Windows.Forms.ToolStrip)
    End Function

    ''' <summary>A toolbar button, or an item of its Tools menu, found by name.</summary>
    Private Shared Function Item(mapper As RasMapperLib.RASMapper, name As String) As System.Windows.Forms.ToolStripItem
        Dim s = Strip(mapper)
        Dim top = s.Items.Cast(Of System.Windows.Forms.ToolStripItem)().FirstOrDefault(Function(i) i.Name = name)
        If top IsNot Nothing Then Return top
        Dim tools = s.Items.OfType(Of System.Windows.Forms.ToolStripSplitButton)().First(Function(i) i.Name = "tsbEditTools")
        Return tools.DropDownItems.Cast(Of System.Windows.Forms.ToolStripItem)().First(Function(i) i.Name = name)
    End Function

    ''' <summary>Moves the pointer onto the toolbar, which sets the Tools menu up for the selection.</summary>
    Private Shared Sub Hover(mapper As RasMapperLib.RASMapper)
        GetType(System.Windows.Forms.Control).GetMethod("OnMouseEnter", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Strip(mapper), {EventArgs.Empty})
    End Sub

    ''' <summary>Moves the pointer onto the toolbar and clicks the item, which must be enabled.</summary>
    Private Shared Sub Click(mapper As RasMapperLib.RASMapper, name As String)
        Hover(mapper)
        Dim i = Item(mapper, name)
        Assert.True(i.Enabled, name & " is not enabled")
        i.PerformClick()
    End Sub

    ''' <summary>Answers the next InputBox opened on this thread with the text, pressing OK.</summary>
    Private Shared Sub AnswerInputBox(answer As String)
        Dim t As New System.Windows.Forms.Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               Dim dlg = System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form)().
                                   FirstOrDefault(Function(f) f.Visible AndAlso f.Controls.OfType(Of System.Windows.Forms.TextBox)().Any())
                               If dlg Is Nothing Then Return
                               t.Stop()
                               t.Dispose()
                               dlg.Controls.OfType(Of System.Windows.Forms.TextBox)().First().Text = answer
                               dlg.Controls.OfType(Of System.Windows.Forms.Button)().First(Function(b) b.Text = "OK").PerformClick()
                           End Sub
        t.Start()
    End Sub

    ''' <summary>
    ''' Answers the next file dialog opened on this thread: types the file name and presses its
    ''' button, as a user does. Mono's file dialog can deadlock with its thumbnail thread when
    ''' answered at once, so the answer waits about a second after the dialog shows.
    ''' </summary>
    Friend Shared Sub AnswerFileDialog(owner As System.Windows.Forms.Form, filename As String)
        Dim t As New System.Windows.Forms.Timer With {.Interval = 100}
        Dim seen As Integer = 0
        AddHandler t.Tick, Sub()
                               Dim dlg = System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form)().FirstOrDefault(Function(f) f IsNot owner AndAlso f.Visible)
                               If dlg Is Nothing Then Return
                               seen += 1
                               If seen < 10 Then Return
                               t.Stop()
                               t.Dispose()
                               Dim name = dlg.Controls.OfType(Of System.Windows.Forms.ComboBox)().First(Function(c) c.GetType() Is GetType(System.Windows.Forms.ComboBox) AndAlso c.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDown)
                               name.Text = filename
                               dlg.Controls.OfType(Of System.Windows.Forms.Button)().First(Function(b) b.Text = "Save" OrElse b.Text = "Open").PerformClick()
                           End Sub
        t.Start()
    End Sub

    ''' <summary>Sends a mouse event (Down, Up, Move, DoubleClick) to the map at the pixel.</summary>
    Private Shared Sub Mouse(mapper As RasMapperLib.RASMapper, action As String, p As System.Drawing.Point, Optional clicks As Integer = 1)
        Dim pic = mapper.Controls.Find("pic", True).Single()
        Dim e As New System.Windows.Forms.MouseEventArgs(If(action = "Move", System.Windows.Forms.MouseButtons.None, System.Windows.Forms.MouseButtons.Left), clicks, p.X, p.Y, 0)
        GetType(System.Windows.Forms.Control).GetMethod("OnMouse" & action, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(pic, {e})
    End Sub

    ' Add New Feature: in add mode each click on the map adds a vertex and a double click ends the
    ' polygon.
    <Fact>
    Public Sub PolygonIsDrawnOnTheMapInAddMode()
        WithMapper(Sub(mapper)
                       Dim layer = NewLayer(Of RasMapperLib.Polygon)(mapper, "Areas")
                       System.Windows.Forms.Application.DoEvents()
                       Click(mapper, "btnAddNew")
                       Dim pixels = {New System.Drawing.Point(100, 100), New System.Drawing.Point(200, 100), New System.Drawing.Point(200, 200)}
                       For Each p In pixels
                           Mouse(mapper, "Move", p)
                           Mouse(mapper, "Down", p)
                           Mouse(mapper, "Up", p)
                       Next
                       Mouse(mapper, "Down", pixels.Last(), 2)
                       Mouse(mapper, "DoubleClick", pixels.Last(), 2)
                       Mouse(mapper, "Up", pixels.Last(), 2)

                       Assert.Equal(1, layer.FeatureCount())
                       Dim raster = mapper.OnscreenFrame().Raster
                       Dim drawn = CType(layer.Feature(0), RasMapperLib.Polygon)
                       Dim expected = pixels.Select(Function(p) raster.CellCenter(p)).ToList()
                       ' The ring may be turned round and start elsewhere, but its corners are the clicks.
                       Dim corners = Enumerable.Range(0, drawn.Count).Select(Function(k) (Math.Round(drawn.X(k), 6), Math.Round(drawn.Y(k), 6))).Distinct().OrderBy(Function(c) c).ToList()
                       Assert.Equal(expected.Select(Function(c) (Math.Round(c.X, 6), Math.Round(c.Y, 6))).OrderBy(Function(c) c), corners)
                       Assert.Equal(Math.Abs((expected(1).X - expected(0).X) * (expected(2).Y - expected(1).Y)) / 2, Math.Abs(drawn.Area), 6)
                   End Sub)
    End Sub

    ' Edit Feature: a double click opens the selected polygon, and a corner dragged on the map
    ' moves to where the mouse is let go; Undo puts it back.
    <Fact>
    Public Sub PolygonCornerIsDraggedInEditMode()
        WithMapper(Sub(mapper)
                       Dim layer = NewLayer(Of RasMapperLib.Polygon)(mapper, "Areas")
                       System.Windows.Forms.Application.DoEvents()
                       Dim raster = mapper.OnscreenFrame().Raster
                       Dim a = raster.CellCenter(New System.Drawing.Point(100, 100))
                       Dim b = raster.CellCenter(New System.Drawing.Point(200, 200))
                       layer.AddFeature(New RasMapperLib.Polygon(New RasMapperLib.PointMs({a.X, b.X, b.X, a.X}, {a.Y, a.Y, b.Y, b.Y})))
                       Click(mapper, "btnEditFeature")
                       layer.SelectedFeatures.Add(0)
                       Dim inside As New System.Drawing.Point(150, 150)
                       Mouse(mapper, "Move", inside)
                       Mouse(mapper, "Down", inside, 2)
                       Mouse(mapper, "DoubleClick", inside, 2)
                       Mouse(mapper, "Up", inside, 2)
                       Assert.True(layer.SelectedFeatures.HasOpenedFeature())

                       Dim corner As New System.Drawing.Point(200, 200)
                       Dim target As New System.Drawing.Point(250, 240)
                       Mouse(mapper, "Move", corner)
                       Mouse(mapper, "Down", corner)
                       Mouse(mapper, "Up", target)
                       Dim moved = raster.CellCenter(target)
                       Dim p = CType(layer.Feature(0), RasMapperLib.Polygon)
                       Dim corners = Enumerable.Range(0, p.Count).Select(Function(k) (Math.Round(p.X(k), 6), Math.Round(p.Y(k), 6))).ToList()
                       Assert.Contains((Math.Round(moved.X, 6), Math.Round(moved.Y, 6)), corners)
                       Assert.DoesNotContain((Math.Round(b.X, 6), Math.Round(b.Y, 6)), corners)
                       Click(mapper, "btnUndo")
                       Assert.Equal(Math.Abs((b.X - a.X) * (b.Y - a.Y)), Math.Abs(CType(layer.Feature(0), RasMapperLib.Polygon).Area), 6)
                   End Sub)
    End Sub

    ' Reverse, Undo/Redo and Merge on a polyline layer: the lines are pasted through the Tools
    ' menu, one is reversed, the reverse undone and redone, then both merged end to end.
    <Fact>
    Public Sub PolylinesArePastedReversedAndMergedFromTheToolbar()
        WithMapper(Sub(mapper)
                       Dim layer = NewLayer(Of RasMapperLib.Polyline)(mapper, "Lines")
                       RasMapperLib.SharedData.CopiedFeatures.Clear()
                       RasMapperLib.SharedData.CopiedFeatures.Add(Line({0, 10, 20}, {0, 0, 0}))
                       RasMapperLib.SharedData.CopiedFeatures.Add(Line({35, 25}, {0, 0}))
                       Click(mapper, "tsmiPasteFeatures")
                       Assert.Equal(2, layer.FeatureCount())

                       layer.SelectedFeatures.Add(0)
                       Click(mapper, "tsmiReverse")
                       Assert.Equal({20.0, 10.0, 0.0}, Xs(layer.Feature(0)))
                       Click(mapper, "btnUndo")
                       Assert.Equal({0.0, 10.0, 20.0}, Xs(layer.Feature(0)))
                       Click(mapper, "btnRedo")
                       Assert.Equal({20.0, 10.0, 0.0}, Xs(layer.Feature(0)))

                       ' The nearest free ends are joined (the reversed first line's start (20,0) to
                       ' the second line's end (25,0)), and the merged line runs from the free
                       ' start left, the second line's (35,0).
                       layer.SelectedFeatures.AddRange({0, 1})
                       Click(mapper, "tsmiMerge")
                       Assert.Equal(1, layer.FeatureCount())
                       Assert.Equal({35.0, 25.0, 20.0, 10.0, 0.0}, Xs(layer.Feature(0)))
                   End Sub)
    End Sub

    ' Merge on a polygon layer: offered only when the selected polygons overlap; the union of two
    ' 10 x 10 squares overlapping by half has an area of 150.
    <Fact>
    Public Sub OverlappingPolygonsAreMergedFromTheToolbar()
        WithMapper(Sub(mapper)
                       Dim layer = NewLayer(Of RasMapperLib.Polygon)(mapper, "Areas")
                       layer.AddFeature(Square(0, 0, 10))
                       layer.AddFeature(Square(5, 0, 10))
                       layer.AddFeature(Square(50, 0, 10))

                       layer.SelectedFeatures.AddRange({0, 2})
                       Hover(mapper)
                       Assert.False(Item(mapper, "tsmiMerge").Enabled)

                       layer.SelectedFeatures.ClearSelection()
                       layer.SelectedFeatures.AddRange({0, 1})
                       Click(mapper, "tsmiMerge")
                       Assert.Equal(2, layer.FeatureCount())
                       Dim merged = CType(layer.Feature(1), RasMapperLib.Polygon)
                       Assert.Equal(150.0, Math.Abs(merged.Area), 3)
                   End Sub)
    End Sub

    ' Clip - Discard cuts the overlapping polygons out of the selected one; Clip - Preserve cuts
    ' the selected one out of the polygons it overlaps.
    <Fact>
    Public Sub PolygonsAreClippedFromTheToolbar()
        WithMapper(Sub(mapper)
                       Dim layer = NewLayer(Of RasMapperLib.Polygon)(mapper, "Areas")
                       layer.AddFeature(Square(0, 0, 10))
                       layer.AddFeature(Square(5, 0, 10))

                       layer.SelectedFeatures.Add(0)
                       Click(mapper, "tsmiClipDiscard")
                       Assert.Equal(50.0, Math.Abs(CType(layer.Feature(0), RasMapperLib.Polygon).Area), 3)
                       Assert.Equal(100.0, Math.Abs(CType(layer.Feature(1), RasMapperLib.Polygon).Area), 3)

                       Click(mapper, "btnUndo")
                       layer.SelectedFeatures.ClearSelection()
                       layer.SelectedFeatures.Add(0)
                       Click(mapper, "tsmiClipPreserve")
                       Assert.Equal(100.0, Math.Abs(CType(layer.Feature(0), RasMapperLib.Polygon).Area), 3)
                       Dim rest = CType(layer.Feature(1), RasMapperLib.Polygon)
                       Assert.Equal(50.0, Math.Abs(rest.Area), 3)
                       Assert.Equal(10.0, Xs(rest).Min())
                   End Sub)
    End Sub

    ' Buffer Polygon (the polygon's right-click item, or the toolbar's with one polygon selected) asks
    ' for a distance: a 10 x 10 square grown by 1 gains four 10 x 1 strips and four square-joined
    ' corners (a 1 x 1 square less the triangle cut off 1 from the vertex, legs 2 - sqrt 2).
    <Fact>
    Public Sub PolygonIsBufferedFromItsRightClickMenuAndTheToolbar()
        WithMapper(Sub(mapper)
                       Dim layer = NewLayer(Of RasMapperLib.Polygon)(mapper, "Areas")
                       layer.AddFeature(Square(0, 0, 10))
                       layer.SelectedFeatures.Add(0)
                       Dim menu As New System.Windows.Forms.ContextMenuStrip()
                       layer.OnFeatureRightClicked(0, menu)
                       AnswerInputBox("1")
                       menu.Items.Cast(Of System.Windows.Forms.ToolStripItem)().First(Function(i) i.Text.Trim() = "Buffer Polygon").PerformClick()
                       Dim area = Math.Abs(CType(layer.Feature(0), RasMapperLib.Polygon).Area)
                       Assert.Equal(100 + 40 + 4 * (1 - (2 - Math.Sqrt(2)) ^ 2 / 2), area, 2)
                       Click(mapper, "btnUndo")
                       Assert.Equal(100.0, Math.Abs(CType(layer.Feature(0), RasMapperLib.Polygon).Area), 3)
                       ' The toolbar's Buffer Polygon does the same for the one selected polygon.
                       If layer.SelectedFeatures.Count = 0 Then layer.SelectedFeatures.Add(0)
                       AnswerInputBox("1")
                       Click(mapper, "tsmiBufferPolygon")
                       Assert.Equal(area, Math.Abs(CType(layer.Feature(0), RasMapperLib.Polygon).Area), 3)
                   End Sub)
    End Sub

    ' Filter Feature asks for a tolerance and drops the points closer than it to the line through
    ' their neighbours, on polylines and polygons.
    <Fact>
    Public Sub PointsAreFilteredFromTheToolbar()
        WithMapper(Sub(mapper)
                       Dim lines = NewLayer(Of RasMapperLib.Polyline)(mapper, "Lines")
                       lines.AddFeature(Line({0, 5, 10}, {0, 0.01, 0}))
                       lines.SelectedFeatures.Add(0)
                       AnswerInputBox("0.1")
                       Click(mapper, "tsmiFilter")
                       Assert.Equal({0.0, 10.0}, Xs(lines.Feature(0)))
                       lines.StopEditing(False)
                       lines.AfterStoppedEditing()

                       Dim areas = NewLayer(Of RasMapperLib.Polygon)(mapper, "Areas")
                       areas.AddFeature(New RasMapperLib.Polygon(New RasMapperLib.PointMs({0, 5, 10, 10, 0}, {0, 0.01, 0, 10, 10})))
                       areas.SelectedFeatures.Add(0)
                       AnswerInputBox("0.1")
                       Click(mapper, "tsmiFilter")
                       Dim filtered = CType(areas.Feature(0), RasMapperLib.Polygon)
                       Assert.DoesNotContain(5.0, Xs(filtered))
                       Assert.Equal(100.0, Math.Abs(filtered.Area), 3)
                   End Sub)
    End Sub

    ' View/Edit Points opens the selected line's points in a table; a coordinate typed there
    ' replaces the line when OK is pressed, as one step that Undo takes back.
    <Fact>
    Public Sub LinePointsAreEditedFromTheToolbar()
        WithMapper(Sub(mapper)
                       Dim layer = NewLayer(Of RasMapperLib.Polyline)(mapper, "Lines")
                       layer.AddFeature(Line({0, 10, 20}, {0, 0, 0}))
                       layer.SelectedFeatures.Add(0)
                       WhenShown(Function(f) TypeOf f Is RasMapperLib.EditPoints,
                                 Sub(dlg) TypeIntoCellAndPressOK(dlg, "dgv", 1, 0, "12.5"))
                       Click(mapper, "tsmiEditPoints")
                       Assert.Equal({0.0, 12.5, 20.0}, Xs(layer.Feature(0)))
                       Click(mapper, "btnUndo")
                       Assert.Equal({0.0, 10.0, 20.0}, Xs(layer.Feature(0)))
                   End Sub)
    End Sub

    ' A row added in the View/Edit Points table of a line with Z, with X and Y typed and Z left
    ' empty: the table's Add Value passes over the empty cell, and OK gives a point with no Z.
    <Fact>
    Public Sub LinePointWithAnEmptyZCellIsAddedFromTheToolbar()
        WithMapper(Sub(mapper)
                       Dim layer = NewLayer(Of RasMapperLib.Polyline)(mapper, "Lines")
                       layer.AddFeature(New RasMapperLib.Polyline(New RasMapperLib.PointMs({New RasMapperLib.PointM(0, 0, 5), New RasMapperLib.PointM(10, 0, 6)})))
                       layer.SelectedFeatures.Add(0)
                       WhenShown(Function(f) TypeOf f Is RasMapperLib.EditPoints,
                                 Sub(dlg)
                                     Dim grid = DirectCast(dlg.Controls.Find("dgv", True).Single(), System.Windows.Forms.DataGridView)
                                     DirectCast(grid.DataSource, System.Data.DataTable).Rows.Add(20.0, 0.0)
                                     grid.SelectAll()
                                     AnswerInputBox("1")
                                     DirectCast(dlg.Controls.Find("btnAdd", True).Single(), System.Windows.Forms.Button).PerformClick()
                                     DirectCast(dlg.Controls.Find("btnOK", True).Single(), System.Windows.Forms.Button).PerformClick()
                                 End Sub)
                       Click(mapper, "tsmiEditPoints")
                       Dim pts = CType(layer.Feature(0), RasMapperLib.Polyline).CopyPoints()
                       Assert.Equal({1.0, 11.0, 21.0}, Xs(layer.Feature(0)))
                       Assert.Equal({6.0, 7.0}, {pts(0).Z, pts(1).Z})
                       Assert.True(Double.IsNaN(pts(2).Z))
                   End Sub)
    End Sub

    ' Copy, Delete and Paste from the Tools menu: copy takes the selection (or all features when
    ' none is selected), delete can be undone, paste adds the copies back; all of them pasted into
    ' another layer are saved by its "Save Features to Shapefile" and read back.
    <Fact>
    Public Sub FeaturesAreCopiedDeletedAndPastedFromTheToolbar()
        WithMapper(Sub(mapper)
                       Dim layer = NewLayer(Of RasMapperLib.Polygon)(mapper, "Areas")
                       layer.AddFeature(Square(0, 0, 10))
                       layer.AddFeature(Square(20, 0, 5))

                       layer.SelectedFeatures.Add(1)
                       Click(mapper, "tsmiCopyFeatures")
                       Assert.Equal(25.0, Math.Abs(CType(RasMapperLib.SharedData.CopiedFeatures.Single(), RasMapperLib.Polygon).Area), 3)

                       Click(mapper, "tsmiDeleteFeatures")
                       Assert.Equal(1, layer.FeatureCount())
                       Assert.Equal(100.0, Math.Abs(CType(layer.Feature(0), RasMapperLib.Polygon).Area), 3)
                       Click(mapper, "btnUndo")
                       Assert.Equal(2, layer.FeatureCount())
                       Click(mapper, "btnRedo")
                       Assert.Equal(1, layer.FeatureCount())

                       layer.SelectedFeatures.ClearSelection()
                       Click(mapper, "tsmiPasteFeatures")
                       Assert.Equal(2, layer.FeatureCount())
                       Assert.Equal(25.0, Math.Abs(CType(layer.Feature(1), RasMapperLib.Polygon).Area), 3)

                       layer.SelectedFeatures.ClearSelection()
                       Click(mapper, "tsmiCopyFeatures")
                       Assert.Equal(2, RasMapperLib.SharedData.CopiedFeatures.Count)

                       Dim other = NewLayer(Of RasMapperLib.Polygon)(mapper, "Copies")
                       Click(mapper, "tsmiPasteFeatures")
                       Assert.Equal(2, other.FeatureCount())
                       Dim shp As String = Path.Combine(NewFolder(), "Copies.shp")
                       AnswerFileDialog(mapper, shp)
                       other.ExportAsShapefilePrompt()
                       Dim back = Assert.IsType(Of RasMapperLib.PolygonFeatureLayer)(RasMapperLib.Layer.FromFiles({shp}).Single())
                       Assert.Equal({100.0, 25.0}, Enumerable.Range(0, 2).Select(Function(i) Math.Round(Math.Abs(CType(back.Feature(i), RasMapperLib.Polygon).Area), 3)))
                   End Sub)
    End Sub

    ' The attribute table as the host opens it (RASMapperCom.EditGISDataTable): a name typed into
    ' the second feature's row comes back, with the features' points, when OK is pressed.
    <Fact>
    Public Sub AttributeEditedInTheTableComesBack()
        Dim edited(,) As String = Nothing
        Dim fids() As Integer = Nothing
        Dim rows As Integer = 2
        Dim counts() As Integer = {2, 3}
        Dim x() As Double = {0, 10, 20, 30, 40}
        Dim y() As Double = {0, 0, 5, 5, 5}
        Dim ok As Boolean
        RunSta(Sub()
                   WhenShown(Function(f) TypeOf f Is RasMapperLib.EditGISDataTable,
                             Sub(dlg) TypeIntoCellAndPressOK(dlg, "dgvFeatures", 1, 4, "Lower"))
                   Dim com As New RasMapperLib.RASMapperCom()
                   ok = com.EditGISDataTable(rows, 1, {"Name"}, New String(,) {{"Upper"}, {"Middle"}}, {1}, fids, edited, counts, x, y)
               End Sub)
        Assert.True(ok)
        Assert.Equal(2, rows)
        Assert.Equal({0, 1}, fids)
        Assert.Equal("Upper", edited(0, 0))
        Assert.Equal("Lower", edited(1, 0))
        Assert.Equal({2, 3}, counts)
        Assert.Equal({0.0, 10.0, 20.0, 30.0, 40.0}, x)
    End Sub
End Class
