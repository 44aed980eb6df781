' Pump stations, pump groups and pumps on a geometry edited from the main window (Edit Geometry):
' a station point and a pump line added with the toolbar's Add New on their layers, the group and
' opening editor that the new pump opens (Copy, New Group, Delete Group, OK), then Stop Editing, and
' the geometry read back. This part of FeatureEditorToolbarTests uses its project window, toolbar
' clicks, mouse and prompt answers.
Partial Public Class FeatureEditorToolbarTests

    ''' <summary>Runs the action once on the first visible window that fits, as a user answers it.</summary>
    Friend Shared Sub WhenShown(fits As Func(Of System.Windows.Forms.Form, Boolean), act As Action(Of System.Windows.Forms.Form))
        Dim t As New System.Windows.Forms.Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               Dim f = System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form)().LastOrDefault(Function(x) x.Visible AndAlso fits(x))
                               If f Is Nothing Then Return
                               t.Stop()
                               t.Dispose()
                               act(f)
                           End Sub
        t.Start()
    End Sub

    ''' <summary>Acknowledges, until stopped, the untitled notices that no host program is there to tell of the edits.</summary>
    Private Shared Function AcknowledgeHostNotices() As System.Windows.Forms.Timer
        Dim t As New System.Windows.Forms.Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               For Each box In System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form)().Where(Function(f) f.Visible AndAlso f.GetType().Name = "MessageBoxForm" AndAlso f.Text = "").ToList()
                                   box.Controls.OfType(Of System.Windows.Forms.Button)().Single().PerformClick()
                               Next
                           End Sub
        t.Start()
        Return t
    End Function

    ''' <summary>Clicks the window's button, which must be enabled.</summary>
    Private Shared Sub Press(f As System.Windows.Forms.Form, name As String)
        Dim b = DirectCast(f.Controls.Find(name, True).Single(), System.Windows.Forms.Button)
        Assert.True(b.Enabled, name & " is not enabled")
        b.PerformClick()
    End Sub

    Private Shared Sub ClickAt(mapper As RasMapperLib.RASMapper, p As System.Drawing.Point)
        Mouse(mapper, "Move", p)
        Mouse(mapper, "Down", p)
        Mouse(mapper, "Up", p)
    End Sub

    <Fact>
    Public Sub PumpStationGroupsAndPumpsAreEditedFromTheMapAndSaved()
        WithMapper(Sub(mapper)
                       Dim geom = NewGeometry(mapper)
                       Dim notices = AcknowledgeHostNotices()
                       GeometryFeatureSetTests.ClickLayerMenu(geom, "Edit Geometry (BETA)")
                       Dim station As New System.Drawing.Point(150, 150)

                       ' A pump station point, named in the prompt that follows the click.
                       geom.PumpStations.TreeView.SelectedNode = geom.PumpStations
                       Click(mapper, "btnAddNew")
                       AnswerInputBox("Lift")
                       ClickAt(mapper, station)
                       Assert.Equal("Lift", geom.PumpStations.GetFeatureName(0))

                       ' A pump line from the station: the editor opens with the pump in a new group.
                       Dim rows As New List(Of Integer)
                       WhenShown(Function(f) TypeOf f Is RasMapperLib.GroupAndOpeningEditor(Of RasMapperLib.PumpLayer, RasMapperLib.PumpGroupLayer),
                                 Sub(editor)
                                     Dim grid = DirectCast(editor.Controls.Find("dgvGrouped", True).Single(), System.Windows.Forms.DataGridView)
                                     rows.Add(grid.Rows.Count - 1)
                                     grid.Rows(0).Selected = True
                                     Press(editor, "btnCopy")
                                     rows.Add(grid.Rows.Count - 1)
                                     Press(editor, "btnNewGroup")
                                     rows.Add(grid.Rows.Count - 1)
                                     ' Delete Group asks where its pumps go: the one other group.
                                     WhenShown(Function(f) TypeOf f Is RasMapperLib.SelectFromDropdown(Of String),
                                               Sub(d) DirectCast(d, RasMapperLib.SelectFromDropdown(Of String)).btnOK.PerformClick())
                                     Press(editor, "btnDeleteGroup")
                                     rows.Add(grid.Rows.Count - 1)
                                     Press(editor, "btnOK")
                                 End Sub)
                       geom.Pumps.TreeView.SelectedNode = geom.Pumps
                       Click(mapper, "btnAddNew")
                       Dim pumpEnd As New System.Drawing.Point(250, 150)
                       ClickAt(mapper, station)
                       ClickAt(mapper, pumpEnd)
                       Mouse(mapper, "Down", pumpEnd, 2)
                       Mouse(mapper, "DoubleClick", pumpEnd, 2)
                       Mouse(mapper, "Up", pumpEnd, 2)
                       ' One pump; two after Copy; the new pump alone in the new group; both together after Delete Group.
                       Assert.Equal({1, 2, 1, 2}, rows)

                       WhenShown(Function(f) f.Text = "Stop Editing", Sub(box) box.Controls.OfType(Of System.Windows.Forms.Button)().First(Function(b) b.Text.Replace("&", "") = "Yes").PerformClick())
                       GeometryFeatureSetTests.ClickLayerMenu(geom, "Stop Editing")
                       notices.Stop()
                       Threading.Thread.Sleep(800)

                       Dim back As New RasMapperLib.RASGeometry(geom.SourceFilename)
                       Assert.Equal("Lift", back.PumpStations.GetFeatureName(0))
                       Assert.Equal(1, back.PumpGroups.FeatureCount())
                       Assert.Equal(0, back.PumpGroups.TryGetStructureIndex(0))
                       Assert.Equal(2, back.Pumps.FeatureCount())
                       Assert.Equal({0, 0}, {back.Pumps.TryGetGroupIndex(0), back.Pumps.TryGetGroupIndex(1)})
                       Assert.NotEqual(back.Pumps.GetFeatureName(0), back.Pumps.GetFeatureName(1))
                       Assert.Equal(back.Pumps.GetPolyline(0).Length, back.Pumps.GetPolyline(1).Length, 6)
                   End Sub)
    End Sub
End Class
