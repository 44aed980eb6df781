Imports System.Reflection

''' <summary>
''' The main window's project jobs, each started the way the programs start the window
''' (RASMapperCom.ShowRasMapper, as PipeServer Mapper does, or FiaTools' map verb) and run
''' through the window's own menus and handlers.
''' </summary>
<Collection("Window")>
Public Class MainWindowTests

    ''' <summary>
    ''' Two GeoTIFFs are written beside a project that lists them as "a" then "b". WriteRasmap
    ''' stores each Filename as ".\name.tif", relative to the project, so the rasters must sit in
    ''' the same folder as the project.
    ''' </summary>
    <Fact>
    Public Sub StartWithProjectFileRebuildsItsLayers()
        Dim dir = NewFolder()
        WriteTiff(dir, "a")
        WriteTiff(dir, "b")
        Dim rasmap = WriteRasmap(dir, "p", "a", "b")
        Window.Run(Sub()
                       Dim com As New RASMapperCom()
                       com.ShowRasMapper(rasmap, "")
                       Dim form = SharedData.RasMapper
                       Assert.True(form.Visible)
                       ' Assert.Equal on arrays compares order as well as content, so this also
                       ' checks that the layers are rebuilt in the order the project lists them.
                       Assert.Equal({"a", "b"}, LayerNames(form.MapLayersGroup))
                       Assert.Equal(rasmap, form.RasmapFilenameLoaded)
                   End Sub)
    End Sub

    ''' <summary>
    ''' The window starts on "first", which has only layer "a". File &gt; Open is then answered with
    ''' "second", and both the shared filename and the form's loaded filename must follow it.
    ''' </summary>
    <Fact>
    Public Sub FileOpenSwitchesToTheChosenProject()
        Dim dir = NewFolder()
        WriteTiff(dir, "a")
        WriteTiff(dir, "b")
        Dim first = WriteRasmap(dir, "first", "a")
        Dim second = WriteRasmap(dir, "second", "b")
        Window.Run(Sub()
                       Dim com As New RASMapperCom()
                       com.ShowRasMapper(first, "")
                       Dim form = SharedData.RasMapper
                       ' The answer is arranged before the click because PerformClick raises the
                       ' menu handler synchronously. Any file dialog the handler opens is met
                       ' while the click is still running.
                       AnswerFileDialog(form, second)
                       MenuItem(form, "File", "Open ...").PerformClick()
                       Assert.Equal(second, SharedData.RasMapFilename)
                       Assert.Equal(second, form.RasmapFilenameLoaded)
                       ' Contains is used rather than Equal, so the check holds whether or not "a"
                       ' stays in the tree after the switch.
                       Assert.Contains("b", LayerNames(form.MapLayersGroup))
                   End Sub)
    End Sub

    ''' <summary>
    ''' ShowRasMapper is given a project path that has never been written. The exact {"added"} check
    ''' therefore needs the window to start with an empty group, so the name can come only from the
    ''' menu.
    ''' </summary>
    <Fact>
    Public Sub ToolsAddMapLayersAddsTheChosenFile()
        Dim dir = NewFolder()
        Dim tif = WriteTiff(dir, "added")
        Window.Run(Sub()
                       Dim com As New RASMapperCom()
                       com.ShowRasMapper(Path.Combine(dir, "new.rasmap"), "")
                       Dim form = SharedData.RasMapper
                       AnswerFileDialog(form, tif)
                       MenuItem(form, "Tools", "Add Map Layers ...").PerformClick()
                       Assert.Equal({"added"}, LayerNames(form.MapLayersGroup))
                       ' The new node's Checked flag must be set on the layer the menu adds.
                       Assert.True(form.MapLayersGroup.Nodes(0).Checked)
                   End Sub)
    End Sub

    ''' <summary>
    ''' The group's context menu holds "Add Existing Layer" one level down, in the drop-down of one
    ''' of its top items. The SelectMany looks only at that second level.
    ''' </summary>
    <Fact>
    Public Sub GroupAddExistingLayerAddsUnderThatGroup()
        Dim dir = NewFolder()
        Dim tif = WriteTiff(dir, "grouped")
        Window.Run(Sub()
                       Dim com As New RASMapperCom()
                       com.ShowRasMapper(Path.Combine(dir, "new.rasmap"), "")
                       Dim form = SharedData.RasMapper
                       Dim group As TreeNode = form.MapLayersGroup
                       Dim cms = group.ContextMenuStrip
                       ' The item is found while the strip is shown, at (5, 5) of the tree view.
                       ' It is clicked only after Close, so its handler runs with no menu open.
                       cms.Show(group.TreeView, New System.Drawing.Point(5, 5))
                       Dim add = cms.Items.OfType(Of ToolStripMenuItem)().
                           SelectMany(Function(m) m.DropDownItems.OfType(Of ToolStripMenuItem)()).
                           First(Function(i) i.Text = "Add Existing Layer")
                       cms.Close()
                       AnswerFileDialog(form, tif)
                       add.PerformClick()
                       Assert.Equal({"grouped"}, LayerNames(group))
                   End Sub)
    End Sub

    <Fact>
    Public Sub DroppedFilesBecomeLayers()
        Dim dir = NewFolder()
        Dim tif = WriteTiff(dir, "dropped")
        Window.Run(Sub()
                       Dim com As New RASMapperCom()
                       com.ShowRasMapper(Path.Combine(dir, "new.rasmap"), "")
                       Dim form = SharedData.RasMapper
                       ' OnDragEnter and OnDragDrop are Protected on Control, so they are reached
                       ' by reflection. Invoke on the base-declared MethodInfo dispatches
                       ' virtually to whatever the form overrides.
                       Dim onDragEnter = GetType(Control).GetMethod("OnDragEnter", BindingFlags.NonPublic Or BindingFlags.Instance)
                       Dim onDragDrop = GetType(Control).GetMethod("OnDragDrop", BindingFlags.NonPublic Or BindingFlags.Instance)

                       ' Anything other than files is refused on entry.
                       Dim text As New DragEventArgs(New DataObject(DataFormats.Text, "a.tif"), 0, 10, 10, DragDropEffects.All, DragDropEffects.Copy)
                       ' This args object's Effect starts as Copy (the last constructor argument).
                       ' Reading None afterwards shows that the handler cleared it for text data.
                       onDragEnter.Invoke(form, {text})
                       Assert.Equal(DragDropEffects.None, text.Effect)

                       ' Here Effect starts as None, so reading Copy afterwards proves that the
                       ' handler accepted the FileDrop data, a string array of paths.
                       Dim files As New DragEventArgs(New DataObject(DataFormats.FileDrop, {tif}), 0, 10, 10, DragDropEffects.All, DragDropEffects.None)
                       onDragEnter.Invoke(form, {files})
                       Assert.Equal(DragDropEffects.Copy, files.Effect)
                       ' The same args object goes to the drop as to the entry, as in a real drag.
                       onDragDrop.Invoke(form, {files})
                       Assert.Equal({"dropped"}, LayerNames(form.MapLayersGroup))
                   End Sub)
    End Sub

    <Fact>
    Public Sub DeleteInTheLayerTreeWithNoNodeSelectedRemovesNothing()
        Dim dir = NewFolder()
        Dim tif = WriteTiff(dir, "kept")
        Window.Run(Sub()
                       Dim com As New RASMapperCom()
                       com.ShowRasMapper(Path.Combine(dir, "new.rasmap"), "")
                       Dim form = SharedData.RasMapper
                       form.AddFiles({tif})
                       ' Find searches every nested control for the name "tvw". Single throws on
                       ' zero matches or on more than one.
                       Dim tvw = DirectCast(form.Controls.Find("tvw", True).Single(), TreeView)
                       ' The layer was added first, so the Delete key has something it could
                       ' wrongly remove. An empty selection is the case under test.
                       tvw.SelectedNode = Nothing
                       Dim onKeyDown = GetType(Control).GetMethod("OnKeyDown", BindingFlags.NonPublic Or BindingFlags.Instance)
                       ' The key goes to the tree view itself, not the form, so the tree's own key
                       ' handling receives it.
                       onKeyDown.Invoke(tvw, {New KeyEventArgs(Keys.Delete)})
                       Assert.Equal({"kept"}, LayerNames(form.MapLayersGroup))
                   End Sub)
    End Sub

    <Fact>
    Public Sub FileSaveWritesProjectAndKeepsTheOldOneAsBackup()
        Dim dir = NewFolder()
        Dim a = WriteTiff(dir, "a")
        Dim b = WriteTiff(dir, "b")
        Dim rasmap = Path.Combine(dir, "saved.rasmap")
        Window.Run(Sub()
                       Dim com As New RASMapperCom()
                       com.ShowRasMapper(rasmap, "")
                       Dim form = SharedData.RasMapper
                       form.AddFiles({a})
                       MenuItem(form, "File", "Save").PerformClick()
                       ' After the first save of a project that did not exist, the layer path is
                       ' expected to be written relative, starting with a dot. No ".backup" exists
                       ' yet.
                       Assert.Contains("Filename="".", File.ReadAllText(rasmap))
                       Assert.False(File.Exists(rasmap & ".backup"))

                       form.AddFiles({b})
                       MenuItem(form, "File", "Save").PerformClick()
                       Dim saved As New Xml.XmlDocument()
                       saved.Load(rasmap)
                       ' The path matches the layout WriteRasmap writes (RASMapper, then
                       ' MapLayers, then Layer). The second save must list "a" then "b".
                       Assert.Equal({"a", "b"}, saved.SelectNodes("RASMapper/MapLayers/Layer").Cast(Of Xml.XmlElement)().Select(Function(l) l.GetAttribute("Name")).ToArray())
                       Dim backup As New Xml.XmlDocument()
                       backup.Load(rasmap & ".backup")
                       ' The backup holds the one-layer file written by the first save. It is the
                       ' project as it stood before being overwritten.
                       Assert.Equal(1, backup.SelectNodes("RASMapper/MapLayers/Layer").Count)
                   End Sub)
    End Sub

    <Fact>
    Public Sub FileExitClosesTheWindowAndSavesTheProject()
        Dim dir = NewFolder()
        Dim a = WriteTiff(dir, "a")
        ' An empty ParamArray writes a project with no layers. The "a" read from the file at the
        ' end can therefore come only from the save that happens on exit.
        Dim rasmap = WriteRasmap(dir, "closing")
        Window.Run(Sub()
                       Dim com As New RASMapperCom()
                       com.ShowRasMapper(rasmap, "")
                       Dim form = SharedData.RasMapper
                       form.AddFiles({a})
                       ' Exit is clicked from a timer tick because Application.Run blocks until
                       ' the form closes, and the tick fires inside that loop. The timer is
                       ' stopped first so Exit is clicked once.
                       Dim exitTimer As New System.Windows.Forms.Timer With {.Interval = 100}
                       AddHandler exitTimer.Tick, Sub()
                                                      exitTimer.Stop()
                                                      MenuItem(form, "File", "Exit").PerformClick()
                                                  End Sub
                       exitTimer.Start()
                       ' Runs the message loop on the window, as PipeServer and FiaTools do; it ends when the window closes.
                       Application.Run(form)
                       Assert.True(form.IsDisposed)
                       Assert.Null(SharedData.RasMapper)
                       Assert.Equal("", SharedData.RasMapFilename)
                   End Sub)
        ' The file is read after Window.Run has returned, once the window's run has ended.
        Dim saved As New Xml.XmlDocument()
        saved.Load(rasmap)
        Assert.Equal("a", DirectCast(saved.SelectSingleNode("RASMapper/MapLayers/Layer"), Xml.XmlElement).GetAttribute("Name"))
    End Sub

    <Fact>
    Public Sub FiaToolsMapShowsTheListedFiles()
        Dim dir = NewFolder()
        Dim a = WriteTiff(dir, "a")
        Dim b = WriteTiff(dir, "b")
        ' If the tick never runs, shown stays Nothing and the final Assert.Equal fails.
        Dim shown As String() = Nothing
        Window.Run(Sub()
                       ' The timer starts before Execute, so its tick runs inside whatever message
                       ' loop Execute runs. The tick records the layer names and then clicks Exit
                       ' to end that loop.
                       Dim look As New System.Windows.Forms.Timer With {.Interval = 100}
                       AddHandler look.Tick, Sub()
                                                 look.Stop()
                                                 shown = LayerNames(SharedData.RasMapper.MapLayersGroup)
                                                 MenuItem(SharedData.RasMapper, "File", "Exit").PerformClick()
                                             End Sub
                       look.Start()
                       ' The paths are joined by a comma and a space. The expected names follow
                       ' the order of the list.
                       Dim verb As New FiaTools.LaunchMapper With {.MapList = a & ", " & b}
                       Assert.Equal(0, verb.Execute())
                   End Sub)
        ' shown is checked outside Window.Run, after Execute has returned 0.
        Assert.Equal({"a", "b"}, shown)
    End Sub

    <Fact>
    Public Sub ToolsShowLegendAndProfileLineDistanceToggle()
        Window.Run(Sub()
                       Dim com As New RASMapperCom()
                       ' Empty arguments start the window with no project file.
                       com.ShowRasMapper("", "")
                       Dim form = SharedData.RasMapper
                       ' Each item must start checked. Each click flips Checked, so two clicks
                       ' bring it back to checked.
                       For Each itemText In {"Show Legend", "Show Profile Line Distance"}
                           Dim item = MenuItem(form, "Tools", itemText)
                           Assert.True(item.Checked)
                           item.PerformClick()
                           Assert.False(item.Checked)
                           item.PerformClick()
                           Assert.True(item.Checked)
                       Next
                   End Sub)
    End Sub
End Class
