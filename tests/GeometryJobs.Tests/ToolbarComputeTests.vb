' The geometry items of the map's FeatureEditorToolbar (its "Compute" menu, which acts on the
' geometry of the layer edited): "Extract Elevation Profile from Terrain" and "Validate Geometry" on cross
' sections, "Extract Elevation-Volume Curve" on a storage area and "Recompute Connections" on a
' boundary-condition line tied to it. The geometry is added to the project as the host answers
' "Add New Geometry", one of its layers is edited, and the items are clicked on the toolbar (the
' cross sections' Adjust River Stations table is opened as its menu item opens it). This
' part of FeatureEditorToolbarTests uses its project window, STA runner and toolbar strip.
Partial Public Class FeatureEditorToolbarTests

    ''' <summary>An item of the toolbar's "Compute" menu or of its submenus, found by name.</summary>
    Private Shared Function ComputeItem(mapper As RasMapperLib.RASMapper, name As String) As System.Windows.Forms.ToolStripItem
        Dim compute = Strip(mapper).Items.OfType(Of System.Windows.Forms.ToolStripSplitButton)().First(Function(i) i.Name = "tsmbRASWorks")
        Dim all As Func(Of System.Windows.Forms.ToolStripItemCollection, IEnumerable(Of System.Windows.Forms.ToolStripItem)) = Nothing
        all = Function(items) items.Cast(Of System.Windows.Forms.ToolStripItem)().
            SelectMany(Function(i) {i}.Concat(If(TypeOf i Is System.Windows.Forms.ToolStripDropDownItem, all(DirectCast(i, System.Windows.Forms.ToolStripDropDownItem).DropDownItems), {})))
        Return all(compute.DropDownItems).First(Function(i) i.Name = name)
    End Function

    ''' <summary>
    ''' A new empty geometry (the CreateGeometry command) over a terrain sloping 0.01 per metre
    ''' eastwards (100 at x = 1990, cells of 1, over x 1990..2510, y -10..510), added to the
    ''' project's Geometries group as the host's "Add New Geometry" answer adds it.
    ''' </summary>
    Private Shared Function NewGeometry(mapper As RasMapperLib.RASMapper) As RasMapperLib.RASGeometry
        Dim dir As String = NewFolder()
        Dim geomFile As String = Path.Combine(dir, "Project.g01.hdf")
        Dim cmd As New RasMapperLib.Scripting.CreateGeometryCommand()
        cmd.ExecuteWith(New Dictionary(Of String, String) From {{"GeometryFilename", geomFile}, {"Title", "Creek"}, {"UnitSystem", "si"}}, New List(Of String))
        mapper.GeometriesGroup.AddNewGeometry(Path.ChangeExtension(geomFile, Nothing), "Creek")
        Dim geom = mapper.GeometriesGroup.FindGeometry(geomFile)
        Dim tif = WriteTiff(Path.Combine(dir, "dem.tif"), 1990, 510, 520, 520, Function(r, c) 100 + c * 0.01F)
        geom.Terrain = New RasMapperLib.TerrainLayer("Terrain", CreateTerrain(dir, tif))
        Return geom
    End Function

    ''' <summary>Selects the geometry layer in the tree and edits it, so the toolbar drives its editor; the edits are dropped afterwards.</summary>
    Private Shared Sub Editing(layer As RasMapperLib.FeatureLayer, job As Action)
        layer.TreeView.SelectedNode = layer
        layer.StartEditing()
        Try
            job()
        Finally
            layer.StopEditing(False)
            layer.AfterStoppedEditing()
        End Try
    End Sub

    ' The reach "Creek" / "Upper" running west to east at y 250, from x 2000 to 2500.
    Private Shared Sub AddCreek(geom As RasMapperLib.RASGeometry)
        geom.River.AddFeature(New RasMapperLib.Polyline(New RasMapperLib.PointMs({2000, 2500}, {250, 250})))
        geom.River.SetRiverName(0, "Creek")
        geom.River.SetReachName(0, "Upper")
    End Sub

    ' Extract Elevation Profile from Terrain fills each cross section's profile from the terrain
    ' along its cut line; Validate Geometry then lists the sections' faults in the Errors layer,
    ' among them the one section drawn the wrong way (right to left looking downstream).
    <Fact>
    Public Sub CrossSectionProfilesAreCutFromTheTerrainAndValidatedFromTheToolbar()
        WithMapper(Sub(mapper)
                       Dim geom = NewGeometry(mapper)
                       AddCreek(geom)
                       geom.XS.AddFeature(New RasMapperLib.Polyline(New RasMapperLib.PointMs({2100, 2100}, {400, 100})))
                       geom.XS.AddFeature(New RasMapperLib.Polyline(New RasMapperLib.PointMs({2250, 2250}, {100, 400})))
                       geom.XS.AddFeature(New RasMapperLib.Polyline(New RasMapperLib.PointMs({2400, 2400}, {400, 100})))
                       geom.LoadSaveAllLayers()

                       Editing(geom.XS,
                               Sub()
                                   geom.XS.ComputeSetRRRSAll()
                                   ComputeItem(mapper, "ElevationProfileToolStripMenuItem").PerformClick()
                                   For Each i In {0, 1, 2}
                                       Dim x = geom.XS.GetPolyline(i).X(0)
                                       Dim pf = geom.XS.GetProfile(i)
                                       Assert.NotNull(pf)
                                       Assert.InRange(pf.Count, 2, 10000)
                                       Assert.Equal(300.0, pf.MaxX - pf.MinX, 0)
                                       ' The ground under the line: 100 + 0.01 * (x - 1990).
                                       Assert.Equal(100 + 0.01 * (x - 1990), pf.MinY, 1)
                                       Assert.Equal(100 + 0.01 * (x - 1990), pf.MaxY, 1)
                                   Next

                                   Dim errs = geom.Errors
                                   Assert.Equal(0, errs.FeatureCount())
                                   ComputeItem(mapper, "ValidateGeometryToolStripMenuItem").PerformClick()
                                   Assert.True(errs.Checked)
                                   Dim described = Enumerable.Range(0, errs.FeatureCount()).Select(Function(k) errs.GetDescription(k)).ToList()
                                   Assert.Equal(3, described.Count)
                                   ' No bank lines: no section crosses two.
                                   Assert.All(described, Sub(d) Assert.Contains("XS intersects < 2 banklines", d))
                                   Dim reversed = Enumerable.Range(0, errs.FeatureCount()).Where(Function(k) errs.GetDescription(k).Contains("XS is reversed")).Select(Function(k) errs.GetFeatureName(k))
                                   Assert.Equal({geom.XS.GetFeatureName(1)}, reversed)
                               End Sub)
                   End Sub)
    End Sub

    ' Extract Elevation-Volume Curve takes the storage area's curve from the terrain; Recompute
    ' Connections ties a boundary-condition line drawn round the area's corner to the piece of its
    ' edge between the line's ends, and saves the connected length.
    <Fact>
    Public Sub StorageAreaCurveAndBoundaryConnectionsAreComputedFromTheToolbar()
        WithMapper(Sub(mapper)
                       Dim geom = NewGeometry(mapper)
                       ' 100 x 100 on ground rising from 101.1 to 102.1: full at 102.1 it holds 5000 m3.
                       geom.StorageArea.AddFeature(New RasMapperLib.Polygon(New RasMapperLib.PointMs({2100, 2200, 2200, 2100}, {100, 100, 200, 200})))
                       geom.StorageArea.SetFeatureName(0, "Pond")
                       ' 5 m off the west and south sides, from (2095, 150) round to (2150, 95).
                       geom.BoundaryConditionLines.AddFeature(New RasMapperLib.Polyline(New RasMapperLib.PointMs({2095, 2095, 2150}, {150, 95, 95})))
                       geom.BoundaryConditionLines.SetFeatureName(0, "Inflow")
                       geom.BoundaryConditionLines.SetSA2DName(0, "Pond")
                       geom.BoundaryConditionLines.SetConnectionType(0, "External")
                       geom.LoadSaveAllLayers()

                       ' The project's units, as the host passes them (SI: volumes in 1000 m3).
                       Dim units = RasMapperLib.SharedData.UnitsSystem()
                       RasMapperLib.SharedData.SetUnitsSystem(RasMapperLib.SharedData.sSIUnits)
                       Try
                           Editing(geom.StorageArea,
                                   Sub()
                                       ' A curve typed into the table is replaced by the terrain's.
                                       geom.StorageArea.SetVolumeElevationCurve(0, {New RasMapperLib.Point2D(0, 90), New RasMapperLib.Point2D(1, 95)})
                                       Assert.False(geom.StorageArea.IsVolumeElevationCurveFromTerrain(0))
                                       ComputeItem(mapper, "ExtractElevationVolumeCurveToolStripMenuItem").PerformClick()
                                       Assert.True(geom.StorageArea.IsVolumeElevationCurveFromTerrain(0))
                                       Dim curve = geom.StorageArea.GetVolumeElevationCurve(0)
                                       Assert.NotNull(curve)
                                       Assert.InRange(curve.First().Y, 101.0, 101.2)
                                       Assert.InRange(curve.Last().Y, 102.0, 102.2)
                                       Assert.InRange(curve.Last().X * 1000, 4500, 5500)

                                       ComputeItem(mapper, "RecomputeConnectionsToolStripMenuItem").PerformClick()
                                       ' The length saved is that of the edge piece, from (2100, 150) down the west side
                                       ' and along the south side to (2150, 100): 100, not the drawn line's 110.
                                       Using hr As New H5Assist.H5Reader(geom.SourceFilename)
                                           Dim fields = hr.ReadCompoundElements("Geometry/Boundary Condition Lines/Attributes")
                                           Dim length = fields.Single(Function(f) f.Key.Name = "Length").Value
                                           Assert.Equal(100.0F, CSng(length.GetValue(0)), 3)
                                       End Using
                                   End Sub)
                       Finally
                           RasMapperLib.SharedData.SetUnitsSystem(units)
                       End Try
                   End Sub)
    End Sub

    ' Adjust River Stations (the cross sections' menu): Add on a selection that takes in the
    ' read-only RS column changes only the New RS column.
    <Fact>
    Public Sub AddOnWholeRowsOfAdjustRiverStationsChangesOnlyTheNewStations()
        WithMapper(Sub(mapper)
                       Dim geom = NewGeometry(mapper)
                       AddCreek(geom)
                       geom.XS.AddFeature(New RasMapperLib.Polyline(New RasMapperLib.PointMs({2100, 2100}, {400, 100})))
                       geom.XS.AddFeature(New RasMapperLib.Polyline(New RasMapperLib.PointMs({2400, 2400}, {400, 100})))
                       geom.LoadSaveAllLayers()

                       Editing(geom.XS,
                               Sub()
                                   geom.XS.ComputeSetRRRSAll()
                                   Using dlg As New RasMapperLib.RiverStationNamesByRiver(geom.XS.GetFeatureEditor(), Nothing)
                                       dlg.Show()
                                       Dim rs = DirectCast(dlg.Controls.Find("dgvRS", True).Single(), System.Windows.Forms.DataGridView)
                                       Dim old = rs.Rows.Cast(Of System.Windows.Forms.DataGridViewRow)().Select(Function(r) CDbl(r.Cells(0).Value)).ToArray()
                                       Assert.Equal(2, old.Length)
                                       rs.SelectAll()
                                       AnswerInputBox("1")
                                       DirectCast(dlg.Controls.Find("btnAdd", True).Single(), System.Windows.Forms.Button).PerformClick()
                                       For i = 0 To 1
                                           Assert.Equal(old(i), CDbl(rs.Rows(i).Cells(0).Value))
                                           Assert.Equal(old(i) + 1, CDbl(rs.Rows(i).Cells(1).Value))
                                       Next
                                   End Using
                               End Sub)
                   End Sub)
    End Sub

    ' Adjust River Stations: after a click on the stations grid's header, Add changes the station
    ' of the row selected; after a click on the river grid's header, the river picked in a row is
    ' the one named in it, with its own stations listed.
    <Fact>
    Public Sub RowsPickedAfterAHeaderClickInAdjustRiverStationsAreTheOnesShown()
        WithMapper(Sub(mapper)
                       Dim geom = NewGeometry(mapper)
                       AddCreek(geom)
                       geom.River.AddFeature(New RasMapperLib.Polyline(New RasMapperLib.PointMs({2000, 2500}, {50, 50})))
                       geom.River.SetRiverName(1, "Alpha")
                       geom.River.SetReachName(1, "Lower")
                       geom.XS.AddFeature(New RasMapperLib.Polyline(New RasMapperLib.PointMs({2100, 2100}, {400, 100})))
                       geom.XS.AddFeature(New RasMapperLib.Polyline(New RasMapperLib.PointMs({2400, 2400}, {400, 100})))
                       geom.XS.AddFeature(New RasMapperLib.Polyline(New RasMapperLib.PointMs({2300, 2300}, {90, 10})))
                       geom.LoadSaveAllLayers()

                       Editing(geom.XS,
                               Sub()
                                   geom.XS.ComputeSetRRRSAll()
                                   Using dlg As New RasMapperLib.RiverStationNamesByRiver(geom.XS.GetFeatureEditor(), Nothing)
                                       dlg.Show()
                                       Dim rivers = DirectCast(dlg.Controls.Find("dgvRivers", True).Single(), System.Windows.Forms.DataGridView)
                                       Dim rs = DirectCast(dlg.Controls.Find("dgvRS", True).Single(), System.Windows.Forms.DataGridView)
                                       Dim onHeaderClick = GetType(System.Windows.Forms.DataGridView).GetMethod("OnColumnHeaderMouseClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                                       Dim headerClick = New System.Windows.Forms.DataGridViewCellMouseEventArgs(0, -1, 5, 5, New System.Windows.Forms.MouseEventArgs(System.Windows.Forms.MouseButtons.Left, 1, 5, 5, 0))
                                       Dim pick = Sub(river As String) rivers.CurrentCell = rivers.Rows.Cast(Of System.Windows.Forms.DataGridViewRow)().Single(Function(r) CStr(r.Cells(0).Value) = river).Cells(0)

                                       pick("Creek")
                                       Assert.Equal(2, rs.RowCount)
                                       onHeaderClick.Invoke(rs, {headerClick})
                                       rs.ClearSelection()
                                       rs.Rows(0).Cells(1).Selected = True
                                       AnswerInputBox("1")
                                       DirectCast(dlg.Controls.Find("btnAdd", True).Single(), System.Windows.Forms.Button).PerformClick()
                                       Assert.Equal(CDbl(rs.Rows(0).Cells(0).Value) + 1, CDbl(rs.Rows(0).Cells(1).Value))

                                       onHeaderClick.Invoke(rivers, {headerClick})
                                       For Each river In {"Alpha", "Creek"}
                                           pick(river)
                                           Assert.Equal(If(river = "Alpha", 1, 2), rs.RowCount)
                                       Next
                                   End Using
                               End Sub)
                   End Sub)
    End Sub
End Class
