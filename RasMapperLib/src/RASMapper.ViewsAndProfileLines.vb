' Hosts the map window's project loading and saving, named views, profile lines, the status list,
' main-menu handlers and the extent properties. XMLLoad restores a project node: the five layer
' groups, then the named views, the profile lines, velocity and animation settings, units and
' render mode, then one redraw. SaveGroup/LoadGroup and SaveLayers turn each group's tree nodes
' into XML elements named by the group's XMLNodeName and back. Named views and profile lines each
' live in a backing collection and a list box that are kept in step by index, so the handlers can
' use the list box's SelectedIndex as the collection index. ExtentDesired, ExtentFull and
' ExtentUsed feed the plotting, with EnsureExtentDesiredValid falling back from one to the next.
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Xml
Imports XML = RasMapperLib.Utilities.XML
Imports RasMapperLib.Utility.Form
Imports RasMapperLib.Utility.Drawing
Imports System.IO

Partial Public Class RASMapper
    Inherits Form

#Region " Member Variables "

#End Region

#Region " Interface coordination "
    ''' <summary>
    ''' Restores the whole map state from a project XML node. Plotting stays off until every part
    ''' has loaded, so the many property changes cause one PlotLayers call at the end instead of one
    ''' redraw each.
    ''' </summary>
    Private Sub XMLLoad(node As XmlNode)

        'Controls cascade updating when HasActiveResults is set
        DisablePlotLayers = True

        'Make sure we've loaded global items before continuing
        SharedData.LoadGlobalSettings()

        'Clear out tracking variables
        _treeNodesToExpand.Clear()
        ' The expand list and the select target are reset here and read again after the group
        ' loads, so they hold only what those loads put into them.
        _treeNodeToSelect = Nothing
        _topTreeNode = Nothing

        'Load each group at a time
        LoadGroup(_featuresGroup, node)
        ' Groups load in this fixed order: features, geometries, results, map layers, terrains. A
        ' missing group element still gets LoadCompleted through LoadGroup.
        LoadGroup(_geometriesGroup, node)
        LoadGroup(_resultsGroup, node)
        LoadGroup(_mapLayersGroup, node)
        LoadGroup(_terrainsGroup, node)

        'Expand parent nodes of selected nodes and best layer to preview
        For Each pn In _treeNodesToExpand
            ' Parents are expanded only after all groups exist, so nodes that the loads marked are
            ' opened in one pass. The list is then cleared so later loads start empty.
            pn.Expand()
        Next
        _treeNodesToExpand.Clear()
        If _treeNodeToSelect IsNot Nothing Then
            tvw.SelectedNode = _treeNodeToSelect
        End If
        _treeNodeToSelect = Nothing

        'For now show the features group by default
        tvw.TopNode = _featuresGroup

        ' A saved CurrentView goes through the ExtentDesired setter, which drops extents narrower
        ' or shorter than 0.0001.
        Dim currentViewNode As XmlNode = node.SelectSingleNode("CurrentView")
        If currentViewNode IsNot Nothing Then
            ExtentDesired = New Extent(currentViewNode)
        End If

        'Saved Views
        Dim namedViewNodes As XmlNodeList = node.SelectNodes("NamedViews/NamedView")
        Dim viewName As String
        Dim viewXmin As Double
        Dim viewXmax As Double
        Dim viewYmin As Double
        Dim viewYmax As Double
        ' Each NamedView needs MinX, MaxX, MinY and MaxY. A missing Name becomes "View".
        For Each viewNode As XmlNode In namedViewNodes
            viewName = XML.StringAttribute(viewNode, "Name", "View")
            viewXmin = XML.DoubleAttribute(viewNode, "MinX")
            viewXmax = XML.DoubleAttribute(viewNode, "MaxX")
            viewYmin = XML.DoubleAttribute(viewNode, "MinY")
            viewYmax = XML.DoubleAttribute(viewNode, "MaxY")

            ' Only views with strictly positive width and height are kept. MinX=10 and MaxX=10
            ' gives zero width, so that view is skipped. The Extent constructor takes its values
            ' in the order maxX, minX, maxY, minY.
            If viewXmax > viewXmin And viewYmax > viewYmin Then
                Me.AddView(viewName, New Extent(viewXmax, viewXmin, viewYmax, viewYmin))
            End If
        Next

        'Load any profile line features
        Dim profileNodes As XmlNodeList = node.SelectNodes("ProfileLines/ProfileLine")
        Dim profileName As String
        Dim pline As XmlNode
        ' Each ProfileLine's posList text is parsed into points. Lines with no posList element, or
        ' with no points after parsing, are skipped, so an empty polyline is never added.
        For Each profile As XmlNode In profileNodes
            profileName = XML.StringAttribute(profile, "Name", "Profile Line")
            pline = profile.SelectSingleNode("posList")
            If pline IsNot Nothing Then
                Dim pm As New PointMs()
                pm.AddRange(pline.InnerText)
                If pm.Count <> 0 Then
                    AddProfileLine(profileName, New Polyline(pm))
                End If
            End If
        Next

        'Migrate profile lines to the project data file if it doesn't exist yet
        If _profileLines.FeatureCount > 0 AndAlso FeaturesGroup.ProfileLineLayer IsNot Nothing AndAlso Not FeaturesGroup.ProfileLineLayer.SourceFileExists Then
            ' Copies every in-memory profile line into the features group's profile line layer
            ' when that layer has no source file yet. Each name is set at the same index i as its
            ' line, and the table is saved once after the loop.
            For i As Integer = 0 To _profileLines.FeatureCount - 1
                FeaturesGroup.ProfileLineLayer.AddFeature(_profileLines.GetPolyline(i))
                FeaturesGroup.ProfileLineLayer.SetFeatureName(i, _profileLines.GetFeatureName(i))
            Next
            FeaturesGroup.ProfileLineLayer.SaveFeatureTable()
            SharedData.ReportMessageGreen(_profileLines.FeatureCount.ToString() & " Profile Lines migrated to " & FeaturesGroup.ProfileLineLayer.SourceFilename.InSingleQuotes, False, False)
        End If

        ' Each velocity setting is read and applied on its own. A missing element or text that
        ' fails to parse leaves that particle setting as it was, and the others still load.
        Dim velNode As XmlNode = node.SelectSingleNode("VelocitySettings")
        If velNode IsNot Nothing Then
            Dim value As String = XML.StringTextElement(velNode, "Density")
            Dim densVal As Single
            If Not String.IsNullOrEmpty(value) AndAlso Single.TryParse(value, densVal) Then
                _vel.SetParticleDensity(densVal)
            End If
            value = XML.StringTextElement(velNode, "Lifetime")
            Dim lifeVal As Integer
            If Not String.IsNullOrEmpty(value) AndAlso Integer.TryParse(value, lifeVal) Then
                _vel.SetParticleLifetime(lifeVal)
            End If
            value = XML.StringTextElement(velNode, "Method")
            Dim methadVal As Integer
            If Not String.IsNullOrEmpty(value) AndAlso Integer.TryParse(value, methadVal) Then
                _vel.SetParticleMethodology(methadVal)
            End If
            value = XML.StringTextElement(velNode, "Radius")
            Dim radVal As Single
            If Not String.IsNullOrEmpty(value) AndAlso Single.TryParse(value, radVal) Then
                _vel.SetParticleWidth(radVal)
            End If
            value = XML.StringTextElement(velNode, "Timestep")
            Dim stepVal As Single
            If Not String.IsNullOrEmpty(value) AndAlso Single.TryParse(value, stepVal) Then
                _vel.SetParticleTimestep(stepVal)
            End If
            ' StaticColor holds a color name that is matched exactly against NameColors' Name. An
            ' unknown name leaves the arrow color as it was.
            value = XML.StringTextElement(velNode, "StaticColor")
            If Not String.IsNullOrEmpty(value) Then
                Dim idx As Integer = NameColors.IndexOf(Function(nc) nc.Name = value)
                If idx <> -1 Then _vel.SetArrowColor(NameColors(idx).Color)
            End If
        End If

        Dim animNode As XmlNode = node.SelectSingleNode("AnimationSettings")
        If animNode IsNot Nothing Then
            ' DelayTimer must parse as a whole number; otherwise AnimationDelayMS keeps its
            ' current value.
            Dim nodevalue As String = XML.StringTextElement(animNode, "DelayTimer")
            Dim delayVal As Integer
            If Not String.IsNullOrEmpty(nodevalue) AndAlso Integer.TryParse(nodevalue, delayVal) Then
                AnimationDelayMS = delayVal
            End If
        End If

        Dim units As String = XML.StringTextElement(node, "Units")
        If Not String.IsNullOrEmpty(units) Then
            SharedData.SetUnitsSystem(units)
        End If

        ' Only the exact lowercase words "horizontal" and "sloping" pick those modes. Anything
        ' else, including a missing element, selects hybrid rendering.
        Dim renderMode As String = XML.StringTextElement(node, "RenderMode")
        If renderMode = "horizontal" Then
            SharedData.SetHorizontalRenderingMode()
        ElseIf renderMode = "sloping" Then
            SharedData.SetSlopingRenderingMode()
        Else
            SharedData.SetHybridRenderingMode()
        End If

        ' The text is lowercased first, so "True" and "TRUE" also turn the new warp method on. Any
        ' other value turns it off.
        Select Case (XML.StringTextElement(node, "MarksWarpMethod").ToLowerInvariant())
            Case "true"
                SharedData.UseMarksNewWarpMethod = True
            Case Else
                SharedData.UseMarksNewWarpMethod = False
        End Select

        ' Load all "global" settings. 
        SharedData.LoadSettingsFromXML(node)

        ' The global settings load last, so values they hold are applied after the per-project
        ' elements above. Plotting is then turned back on, and one PlotLayers(Nothing) call draws
        ' the restored state.
        DisablePlotLayers = False

        PlotLayers(Nothing)

    End Sub

    ''' <summary>
    ''' Writes one group as a child element named by group.XMLNodeName. LoadGroup looks for that
    ''' same name, so the two must stay in agreement. The group element is appended before its
    ''' layers are added, and the tree node state goes on as attributes of that element.
    ''' </summary>
    Private Sub SaveGroup(group As BaseGroup, doc As XmlDocument, xmlnode As XmlNode)

        Dim groupNode As XmlNode = doc.CreateElement(group.XMLNodeName)
        xmlnode.AppendChild(groupNode)

        'Add any treenode attributes
        group.SaveTreeNodeState(groupNode)

        'Loop through children and add them
        For Each lyr As Layer In group.Nodes
            ' A layer whose XMLSave returns Nothing is left out, and its siblings are still saved.
            Dim layerNode As XmlElement = lyr.XMLSave(doc, True)
            If layerNode IsNot Nothing Then
                groupNode.AppendChild(layerNode)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Reverse of SaveGroup. It finds the element named by the group, restores the tree node state,
    ''' then adds the layers built from the child elements.
    ''' </summary>
    Private Sub LoadGroup(group As BaseGroup, xmlnode As XmlNode)

        Dim groupNode As XmlNode = xmlnode.SelectSingleNode(group.XMLNodeName)
        If groupNode IsNot Nothing Then

            'set global manager attributes
            group.LoadTreeNodeState(groupNode)

            'Load layers
            group.Nodes.AddRange(Layer.LoadLayersNew(groupNode).ToArray())

        End If

        ' Runs whether or not the group element was found, so a group that is missing from the
        ' file still completes its load.
        group.LoadCompleted()

    End Sub

    ''' <summary>
    ''' Saves a tree of layers recursively, with each layer's children nested under that layer's own
    ''' element. A layer with an empty name is skipped together with its whole subtree, because the
    ''' Continue For also skips the recursive call.
    ''' </summary>
    Private Sub SaveLayers(parentNode As TreeNode, doc As XmlDocument, xmlnode As XmlNode)

        For Each lyr As Layer In parentNode.Nodes
            If String.IsNullOrEmpty(lyr.Name) Then Continue For

            Dim layerNode As XmlElement = lyr.XMLSave(doc, True)
            If layerNode IsNot Nothing Then
                xmlnode.AppendChild(layerNode)
            End If

            SaveLayers(lyr, doc, layerNode)
        Next

    End Sub
#End Region

#Region "Script calls to hardcode views or lines"

    'Adds a named view to the collection and the list
    Public Sub AddView(ByVal name As String, ByVal extent As Extent)
        ' _views and lstViews get the same entry at the same position. RemoveView and the
        ' double-click handler rely on the list box index matching the _views index.
        _views.Add(New KeyValuePair(Of String, Extent)(name, extent))
        lstViews.Items.Add(name)
    End Sub

    Public Sub ClearViews()
        _views.Clear()
        lstViews.Items.Clear()
    End Sub

    ''' <summary>
    ''' Indices outside the collection, including -1 when nothing is selected, are ignored. The user
    ''' must confirm with Yes before both parallel entries are removed at the same index.
    ''' </summary>
    Private Sub RemoveView(ByVal index As Integer)
        If index >= 0 And index < _views.Count Then
            If DialogResult.Yes = MessageBox.Show("Delete named view '" & _views(index).Key & "'?", "Manage Named Views", MessageBoxButtons.YesNo) Then
                _views.RemoveAt(index)
                lstViews.Items.RemoveAt(index)
            End If
        End If
    End Sub

    'Animates the view from the current extent to the requested extent
    Private Sub TransitionViewExtent(ByVal toExtent As Extent, Optional ByVal steps As Integer = 32)
        ' Null, NaN-bearing or nearly zero-sized targets are refused before anything is drawn. The
        ' view then stays where it is.
        If toExtent Is Nothing OrElse toExtent.HasNullValues() Then Exit Sub
        If toExtent.Width < 0.000001F OrElse toExtent.Height < 0.000001F Then Exit Sub

        ' The start is the extent actually shown now. The frame snapshot is made valid here so
        ' each step can redraw the old image scaled, instead of re-rendering layers.
        Dim fromExtent As Extent = ExtentUsed
        Dim f As Frame = OnscreenFrame()
        f.EnsureSnapshotValid()

        ' The centre moves along a straight segment while width and height change linearly. Going
        ' from a width of 1000 to 200 in 32 steps, step 16 has frac 0.5 and a width of 1000 - 800
        ' * 0.5 = 600.
        Dim dx As Double = toExtent.DeltaX - fromExtent.DeltaX
        Dim dy As Double = toExtent.DeltaY - fromExtent.DeltaY
        Dim rm As New RasterM(f.Raster)
        Dim seg As New SegmentM(fromExtent.CenterPointM(), toExtent.CenterPointM())
        Dim outlinePen As New Pen(Brushes.DarkRed, 2.0F)

        For i As Integer = 1 To steps
            ' VB's / always gives a Double, so frac runs 1/32, 2/32, … up to exactly 1, and the
            ' last step equals the target extent.
            Dim frac As Double = i / steps
            Dim center As PointM = seg.PointAtFraction(frac)
            Dim wd As Double = fromExtent.DeltaX + dx * frac
            Dim ht As Double = fromExtent.DeltaY + dy * frac
            Dim stepExtent As New Extent(center, wd, ht)
            ' The raster is laid out as rows by columns from the picture's height and width. This
            ' sets the cell size used below to place and scale the snapshot.
            rm.Assign(pic.Height, pic.Width, stepExtent)

            Dim bmp As Bitmap = f.Plot.BufferBitmap()
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(Color.White)
                ' The old snapshot is drawn only while the old extent still overlaps the step's
                ' view. Its pixel rectangle comes from the old extent's corner and size divided by
                ' the step's cell size. Both extents are then outlined in dark red.
                If rm.Overlaps(fromExtent) Then
                    Dim x As Integer = rm.Col(fromExtent.MinX)
                    Dim y As Integer = rm.Row(fromExtent.MaxY)
                    Dim w As Integer = CInt(fromExtent.DeltaX / rm.CellSize)
                    Dim h As Integer = CInt(fromExtent.DeltaY / rm.CellSize)
                    g.DrawImage(f.BitmapSnapshot, x, y, w, h)
                End If
                fromExtent.PlotGraphic(rm, g, outlinePen)
                toExtent.PlotGraphic(rm, g, outlinePen)
            End Using

            ' While a video is being recorded, every intermediate frame is saved as well as shown.
            If _recordingVideo Then
                SaveNextFrame(bmp)
            End If
            _gfx.DrawImageUnscaled(bmp, 0, 0)
        Next

        ' After the animation, the layers are drawn for real at the target extent.
        PlotLayers(toExtent)
    End Sub

    'creates a profile line from one of the various input sources
    Public Sub AddProfileLinePromptNewWorld(ByVal pline As Polyline, Optional suggestedName As String = "")
        ' An empty name means the prompt was cancelled, and nothing is added.
        Dim name As String = GetUniqueProfileNamePromptNewWorld(suggestedName)
        If Not String.IsNullOrEmpty(name) Then
            AddProfileLineNewWorld(name, pline)
        End If
    End Sub

    ''' <summary>
    ''' Adds the line to the features group's profile line layer and names the new last feature.
    ''' While that layer is being edited, its undo/redo stack is cleared instead of saving.
    ''' Otherwise the feature table is saved at once.
    ''' </summary>
    Public Sub AddProfileLineNewWorld(ByVal name As String, ByVal pline As Polyline)
        Dim profSet As PolylineFeatureLayer = FeaturesGroup.ProfileLineLayer
        profSet.AddFeature(pline)
        profSet.SetFeatureName(profSet.FeatureCount - 1, name)
        If profSet.IsEditingData Then
            profSet.FeatureEditor?.ClearUndoRedoStack()
        Else
            profSet.SaveFeatureTable()
        End If

        PlotLayers(Nothing)
    End Sub

    ''' <summary>
    ''' Returns the text box contents only when the dialog's _result is set. Otherwise it returns an
    ''' empty string, which callers treat as cancel.
    ''' </summary>
    Private Function GetUniqueProfileNamePromptNewWorld(suggestedName As String) As String
        Dim msg1 As String = "Provide a unique name for the Profile Line"
        Dim d1 As New ShowGetInput()
        d1.Text = "Profile Line Name?"
        d1.lblMessage.Text = msg1
        d1.txtInput.Text = suggestedName
        d1.ShowDialog()
        If d1._result Then
            Return d1.txtInput.Text
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Empties both the feature set and the list box, so their indices stay matched.
    ''' </summary>
    Public Sub ClearProfileLines()
        _profileLines.DeleteAllFeatures()
        lstProfileLines.Items.Clear()
    End Sub

    'Creates a profile from the plotted points for use later. this prompts the user to name it. 
    Public Sub AddProfileLinePrompt(ByVal pline As Polyline, Optional suggestedName As String = "")
        Dim msg1 As String = "Enter a name for this profile line."
        Dim name As String = GetUniqueProfileNamePrompt(msg1, suggestedName)
        If Not String.IsNullOrEmpty(name) Then
            AddProfileLine(name, pline)
        End If
    End Sub

    'Creates a profile line
    Public Sub AddProfileLine(ByVal name As String, ByVal pline As Polyline)
        'Add the profile to the group
        _profileLines.AddFeature(pline)
        ' The new feature is named at FeatureCount - 1, the index just appended, which is also its
        ' index in lstProfileLines.
        _profileLines.SetFeatureName(_profileLines.FeatureCount - 1, name)
        lstProfileLines.Items.Add(name)
    End Sub

    'Renames a profile line when the user chooses. 
    Private Sub RenameProfileLinePrompt(ByVal index As Integer)
        'get the name of the profile line the user selected, rename it if the new name is not a duplicate
        Dim oldName As String = _profileLines.GetFeatureName(index)
        ' The old name is passed as the prompt's second argument, which GetUniqueProfileNamePrompt
        ' hands to InputBox as the title. The current name is already in the list, so typing it
        ' again is treated as a duplicate and the prompt repeats.
        Dim msg1 As String = "Enter a new name for " + oldName.InSingleQuotes()
        Dim newName As String = GetUniqueProfileNamePrompt(msg1, oldName)

        If Not String.IsNullOrEmpty(newName) Then
            _profileLines.SetFeatureName(index, newName)
            lstProfileLines.Items(index) = newName
        End If
    End Sub

    ''' <summary>
    ''' Prompts until the text is empty or is not already in lstProfileLines. An empty result, which
    ''' InputBox also returns on Cancel, ends the prompt with "". After a duplicate, the header
    ''' names the clash and the rejected text is offered again. defaultResp is passed as the dialog
    ''' title.
    ''' </summary>
    Private Function GetUniqueProfileNamePrompt(ByVal headerMsg As String, Optional ByVal defaultResp As String = "") As String
        Dim nextGuess As String = ""
        Do
            nextGuess = InputBox(headerMsg, defaultResp, nextGuess)
            If nextGuess = "" Then
                Return nextGuess
            ElseIf Not lstProfileLines.Items.Contains(nextGuess) Then
                Exit Do
            Else
                headerMsg = "Please enter a new name: '" & nextGuess & "' already exists."
            End If
        Loop
        Return nextGuess
    End Function

    'the user chooses to remove a profile line from the list, which deletes it from memory, too. 
    Private Sub RemoveProfileLinePrompt(ByVal index As Integer)
        ' Out-of-range indices, such as -1 with no selection, are ignored. After a Yes, the
        ' feature and the list entry at the same index are removed and the picture is repainted.
        If index >= 0 AndAlso index < _profileLines.FeatureCount Then
            Dim name As String = _profileLines.GetFeatureName(index)
            If DialogResult.Yes = MessageBox.Show("Delete profile line named " & name.InSingleQuotes() & "?", "Manage Profile Lines", MessageBoxButtons.YesNo) Then
                _profileLines.DeleteFeature(index)
                lstProfileLines.Items.RemoveAt(index)
                pic.Invalidate()
            End If
        End If
    End Sub
#End Region

#Region "List boxes on the left"

    Private Sub btnAddView_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAddView.Click
        'Prompt for information 
        Dim name As String = InputBox("Enter name for current view")
        ' An empty name, which also covers Cancel, saves no view. Otherwise the view stored is the
        ' extent actually shown, not the desired one.
        If name = "" Then
            Exit Sub
        End If
        AddView(name, ExtentUsed)
    End Sub

    Private Sub btnRemoveView_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnRemoveView.Click
        'remove the currently selected view from collection and combobox
        RemoveView(lstViews.SelectedIndex)
    End Sub

    Private Sub lstViews_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles lstViews.KeyDown
        If e.KeyCode = Keys.Delete Then
            RemoveView(lstViews.SelectedIndex)
        End If
    End Sub

    Private Sub lstViews_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstViews.DoubleClick
        If lstViews.SelectedIndex = -1 Then
            Exit Sub
        End If

        ' The stored view is made isotropic for the picture's height and width before the animated
        ' pan and zoom.
        Dim selectedExtent As KeyValuePair(Of String, Extent) = _views.Item(lstViews.SelectedIndex)
        Dim isoExtent As Extent = selectedExtent.Value.IsotropicExtent(pic.Height, pic.Width)
        TransitionViewExtent(isoExtent)
    End Sub

    Private Sub lstViews_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstViews.SelectedIndexChanged
        If lstViews.SelectedIndex = -1 Then Exit Sub
        ' A selection only highlights the view's isotropic extent. Moving the map needs a
        ' double-click.
        SharedData.RASMapperHighlight(_views.Item(lstViews.SelectedIndex).Value.IsotropicExtent(pic.Height, pic.Width))
    End Sub

#Region "hardcode profile lines"

    Private Sub btnAddProfileLine_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAddProfileLine.Click
        'set the state to measure
        'we'll cheat and not hook into the radio buttons existing code.. we just set its state
        cmdMeasure.Checked = True
        ' Checks the measure tool and raises _measureCheat together. The context menu's "Add New
        ' Profile" item sets the same pair.
        _measureCheat = True
    End Sub

    Private Sub btnRemoveProfileLine_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnRemoveProfileLine.Click
        RemoveProfileLinePrompt(lstProfileLines.SelectedIndex)
    End Sub

    Private Sub lstProfileLines_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles lstProfileLines.KeyDown
        If e.KeyCode = Keys.Delete Then
            RemoveProfileLinePrompt(lstProfileLines.SelectedIndex)
        End If
    End Sub

    Private Sub lstProfileLines_DblClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstProfileLines.DoubleClick
        Dim idx As Integer = lstProfileLines.SelectedIndex
        If idx = -1 Then Exit Sub

        'Figure out extent, ratio, and initiate pan/zoom
        Dim pline As Polyline = _profileLines.GetPolyline(idx)
        ' The line's own extent is passed through Ratio(1.5) and then made isotropic for the
        ' picture before the animated transition.
        Dim dashext As Extent = pline.ComputeExtent.Ratio(1.5)
        Dim isextent As Extent = dashext.IsotropicExtent(pic.Height, pic.Width)
        TransitionViewExtent(isextent)
    End Sub

    Private Sub lstProfileLines_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstProfileLines.SelectedIndexChanged
        If lstProfileLines.SelectedIndex = -1 Then Exit Sub

        ' The second-level bitmap is recomputed for the on-screen frame before the repaint.
        Compute2ndLevelBitmap(OnscreenFrame)
        pic.Invalidate()
    End Sub

    ''' <summary>Offers the selected profile line's plots, the same ones as its context menu.</summary>
    Private Sub btnProfilePlot_Click(sender As Object, e As EventArgs) Handles btnProfilePlot.Click
        Dim idx As Integer = lstProfileLines.SelectedIndex
        If idx = -1 Then Exit Sub
        ' A fresh menu is built on each click and shown just under the button, at its left edge
        ' and at a y offset equal to its height.
        Dim cms As New ContextMenuStrip
        AddPolylineContextMenu(_profileLines.GetPolyline(idx), _profileLines.GetFeatureName(idx), cms, Nothing)
        cms.Show(btnProfilePlot, New System.Drawing.Point(0, btnProfilePlot.Height))
    End Sub

    Private Sub ToggleOverlayMenuItem_Click(sender As Object, e As EventArgs) Handles ToggleLegendToolStripMenuItem.Click, ToggleProfileLineTicksToolStripMenuItem.Click
        ' One handler serves two menu items. It flips the clicked item's check mark and replots,
        ' so the new Checked state is what the next drawing sees.
        Dim item As ToolStripMenuItem = CType(sender, ToolStripMenuItem)
        item.Checked = Not item.Checked
        PlotLayers()
    End Sub

    ''' <summary>
    ''' Rebuilds the menu every time it opens. The row comes from the cursor position, not from the
    ''' current selection, and IndexFromPoint gives a negative value over empty space, so the
    ''' row-specific items are left out there.
    ''' </summary>
    Private Sub lstProfileLines_CMS_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        If (sender Is Nothing) Then Exit Sub
        Dim cms As ContextMenuStrip = DirectCast(sender, ContextMenuStrip)
        cms.Items.Clear()

        Dim cpt As System.Drawing.Point = lstProfileLines.PointToClient(Cursor.Position)
        Dim idx As Integer = lstProfileLines.IndexFromPoint(cpt)

        If (idx >= 0) Then
            AddPolylineContextMenu(_profileLines.GetPolyline(idx), _profileLines.GetFeatureName(idx), cms, Nothing)
            cms.Items.Add(New ToolStripSeparator)
        End If
        AddHandler cms.Items.Add("Add New Profile").Click, Sub(ob As Object, ev As EventArgs)
                                                               cmdMeasure.Checked = True
                                                               _measureCheat = True
                                                           End Sub
        If (idx >= 0) Then
            ' Selects the row that was right-clicked. Rename and Delete capture idx, so they act
            ' on that row even if the selection changes later.
            lstProfileLines.SelectedIndex = idx
            AddHandler cms.Items.Add("Rename").Click, Sub(ob As Object, ev As EventArgs) RenameProfileLinePrompt(idx)
            AddHandler cms.Items.Add("Delete").Click, Sub(ob As Object, ev As EventArgs) RemoveProfileLinePrompt(idx)
            cms.Items.Add(New ToolStripSeparator)
        End If
        AddHandler cms.Items.Add("Import from Polyline Shapefile").Click, Sub(ob As Object, ev As EventArgs)
                                                                              ImportProfileLinePrompt()
                                                                          End Sub
        ' Export is offered only when at least one profile line exists.
        If (_profileLines.FeatureCount > 0) Then
            AddHandler cms.Items.Add("Export Profiles to Shapefile").Click, Sub(ob As Object, ev As EventArgs)
                                                                                ExportProfileLinePrompt()
                                                                            End Sub
        End If
    End Sub

    ''' <summary>
    ''' An empty file name means the save dialog was cancelled. All in-memory profile lines and
    ''' their attributes are copied into a new layer at that path, and the result of Save decides
    ''' which message is shown.
    ''' </summary>
    Private Sub ExportProfileLinePrompt()
        Dim filename As String = Layer.GetExportFilename("Export Profile Lines", "Shapefile (*.shp)|*.shp")

        If Not String.IsNullOrEmpty(filename) Then
            Dim pfl As New PolylineFeatureLayer("ProfileLineExport", filename)
            pfl.CopyFeaturesAndAttributes(_profileLines)
            If pfl.Save Then
                MessageBox.Show("Profile lines exported to '" & IO.Path.GetFileName(filename) & "'")
            Else
                MessageBox.Show("Profile lines failed to export to '" & IO.Path.GetFileName(filename) & "'")
            End If
        End If
    End Sub

    ''' <summary>
    ''' A null FeatureLayer after the dialog means nothing was chosen, and nothing is imported.
    ''' </summary>
    Private Sub ImportProfileLinePrompt()
        'The modeler wants to load in extra profile lines as polyline shapefiles
        Dim imp As New ImportShapefile()
        imp.ShowDialog()
        Dim pfl As FeatureLayer = imp.FeatureLayer
        If pfl IsNot Nothing Then
            Dim name As String = imp.NameColumn
            Dim nameIdx As Integer = -1
            If Not String.IsNullOrEmpty(name) Then
                ' A name column that is not in the table gives -1, so it falls back to generated
                ' names just as when no column is given.
                nameIdx = pfl.FeatureTable.Columns.IndexOf(name)
            End If
            Dim initialCount As Integer = _profileLines.FeatureCount
            For i As Integer = 0 To pfl.FeatureCount - 1
                Dim ft As Feature = pfl.Feature(i)
                Dim rv As DataRow = pfl.FeatureRow(i)
                ' Non-polyline features are skipped, but i still counts them. The generated name
                ' uses the 1-based source position: the third source feature becomes "Profile 3"
                ' even if an earlier one was skipped.
                If TypeOf ft Is Polyline Then
                    Dim nm As String = ""
                    If nameIdx >= 0 Then
                        nm = CStr(rv(nameIdx))
                    Else
                        nm = "Profile " & (i + 1).ToString()
                    End If
                    AddProfileLine(nm, DirectCast(ft, Polyline))
                End If
            Next
            ' The reported count is the growth of _profileLines, which counts only the polylines
            ' actually added.
            Dim count As Integer = _profileLines.FeatureCount - initialCount
            MessageBox.Show(count.ToString() & " profile lines imported.")
        End If

    End Sub

#End Region

    Private Sub tbOptions_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tbOptions.SelectedIndexChanged
        ' No redraw is done while velocity particles or the animation are playing.
        If _vel.IsAnimating Then Exit Sub
        If _animationIsPlaying Then Exit Sub
        Compute2ndLevelBitmap(OnscreenFrame)
        pic.Invalidate()
    End Sub

#End Region

    ''' <summary>
    ''' Each message is passed on with the same ReplacePrevious flag. With True, each one replaces
    ''' the last line. Three messages sent to a list whose last line is X leave only the third
    ''' message in X's place.
    ''' </summary>
    Public Sub StatusMessageAdd(ByVal list As List(Of String), ByVal ReplacePrevious As Boolean)
        For Each msg As String In list
            StatusMessageAdd(msg, ReplacePrevious)
        Next
    End Sub

    Public Sub StatusMessageAdd(ByVal msg As String)
        StatusMessageAdd(msg, False)
    End Sub

    Public Sub StatusMessageAdd(ByVal msg As String, ByVal ReplacePrevious As Boolean)
        ' Calls from other threads are marshalled onto the list box's thread with a blocking
        ' Invoke, so the list is only changed on its own thread.
        If (lstStatus.InvokeRequired) Then
            lstStatus.Invoke(New MethodInvoker(Sub() StatusMessageAddInternal(msg, ReplacePrevious)))
        Else
            StatusMessageAddInternal(msg, ReplacePrevious)
        End If
    End Sub

    Public Sub StatusMessageAddNewBlank()
        ' A blank separator is added only when the list is not empty and its last line is not
        ' already blank. This avoids a leading blank and repeated blanks.
        If lstStatus.Items.Count <> 0 AndAlso lstStatus.Items.Item(lstStatus.Items.Count - 1).ToString() <> "" Then
            StatusMessageAdd("")
        End If
    End Sub

    ''' <summary>
    ''' With ReplacePrevious set on an empty list, nothing is removed and the message is just added.
    ''' </summary>
    Private Sub StatusMessageAddInternal(ByVal msg As String, ByVal ReplacePrevious As Boolean)
        'Remove previous
        If ReplacePrevious And lstStatus.Items.Count > 0 Then
            lstStatus.Items.RemoveAt(lstStatus.Items.Count - 1)
        End If

        'Add the current message
        lstStatus.Items.Add(msg)

        'Force view to the end of the listbox
        lstStatus.TopIndex = lstStatus.Items.Count - 1
        ' Scrolls to the newest line and refreshes now, so the message shows even while a long
        ' task keeps the UI thread busy.
        lstStatus.Refresh()

    End Sub

    Private Sub CopyStatus()
        'put the contents of the lstStatus to the clipboard
        Dim cs As New System.Text.StringBuilder

        ' Each status line is followed by a line break in the copied text.
        For i As Integer = 0 To lstStatus.Items.Count - 1
            cs.AppendLine(lstStatus.Items.Item(i).ToString()) 'add the item to the list
        Next

        SendTextToClipboard(cs.ToString())
    End Sub

    Private Sub ClearStatus()
        lstStatus.Items.Clear()
    End Sub


#Region " Event Handlers for Main Menu "

    Private Sub mnuNewMapLayers_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuNewMapLayers.Click
        'Let the modeler choose what layer he wants to open (shapefile, raster, etc..)
        'Load a selected new over a null underlying
        AddExistingVectorLayerPopup(Nothing)
    End Sub

    Private Sub ToolStripMenuOpen_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ToolStripMenuOpen.Click
        'Load in a project file
        Dim loadFile As New OpenFileDialog
        loadFile.Title = "Select Existing RasMap project file"
        loadFile.Filter = "RASMap Projects (*.rasmap)|*.rasmap"
        loadFile.FilterIndex = 1

        ' The project filename is set before LoadRASMapFile runs, and the map is replotted
        ' afterwards.
        If (loadFile.ShowDialog() = DialogResult.OK) Then
            SharedData.RasMapFilename = loadFile.FileName  'save the new project filename for future saves
            LoadRASMapFile()
            PlotLayers(Nothing)
        End If

    End Sub

    Private Sub tsmiSave_Click(sender As Object, e As EventArgs) Handles tsmiSave.Click
        Call SaveRASMapFile()
    End Sub

    Private Sub ToolStripMenuLoadLayer_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        'allow all files, layers, data tables, indexed files, shapefiles, etc...
        Dim loadFiles As New OpenFileDialog
        loadFiles.Title = "Layer files"
        loadFiles.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyDocuments
        loadFiles.Filter = "all files (*.*)|*.*"
        loadFiles.FilterIndex = 1
        loadFiles.RestoreDirectory = False
        loadFiles.Multiselect = True

        If (loadFiles.ShowDialog() = DialogResult.OK) Then
            Dim filenames As String() = loadFiles.FileNames
        End If
    End Sub

    Private Sub ToolStripMenuExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripMenuExit.Click
        'close the window
        ForceCloseProject()
    End Sub

    Private Sub RASMapperHelpToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RASMapperHelpToolStripMenuItem.Click
        SharedData.GetHelp()
    End Sub

    Private Sub AboutToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AboutToolStripMenuItem.Click

        'Draw over the background with a strong dim filter 0-20
        DrawBoxFilterOverlay(_gfx, OnscreenFrame.BitmapBase, 15, 1, 0)

        ' The "Compiled" time is the last-write time of this assembly's DLL in the application
        ' folder. It stays empty if that file is not found.
        Dim fn As String = My.Application.Info.DirectoryPath & "\" & My.Application.Info.AssemblyName & ".dll"
        Dim comTime As String = ""
        If IO.File.Exists(fn) Then
            comTime = New IO.FileInfo(fn).LastWriteTime.ToString()
        End If

        Dim ver As String = My.Application.Info.Version.ToString()
        MessageBox.Show("HEC-RAS Mapper  Version " & ver & ControlChars.Cr & "Compiled: " & comTime.ToString, "About RAS Mapper", MessageBoxButtons.OK, MessageBoxIcon.Information)

        ' Repaints to remove the dimmed overlay drawn before the message box.
        pic.Invalidate()
    End Sub

    Private Sub ProjectionFileToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ProjectionFileToolStripMenuItem.Click
        Dim dlg As New MapperOptions(SharedData.RasMapper, MapperOptions.OptionCategory.ProjectGeneral)
        dlg.ShowDialog()
    End Sub

    Private Sub NewTerrainToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles NewTerrainToolStripMenuItem.Click
        CreateNewTerrainLayer()
    End Sub

    Private Sub NewLandCoverToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles NewLandCoverToolStripMenuItem.Click
        CreateNewLandCover("")
    End Sub

    Public Sub mnuResultsMapping(sender As Object, e As EventArgs) Handles ResultsMappingToolStripMenuItem.Click
        Dim manr As New ManageResultsMaps()
        manr.ShowManageResults()
    End Sub

    Private Sub NLDToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles NLDToolStripMenuItem.Click
        ' The NLD options window opens only when SRSFilenameShowStatus(True) returns True. It is
        ' shown modeless.
        If SharedData.SRSFilenameShowStatus(True) Then
            Dim nldo As New NLDOptions(SharedData.RasMapper)
            nldo.Show()
        End If

    End Sub

    Private Sub WMSToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles WMSToolStripMenuItem.Click
        AddWebImageryLayer()
    End Sub


#End Region

    ''' <summary>
    ''' Nothing when there is no on-screen frame. ExtentUsed, HitTestTolerance and
    ''' TransitionViewExtent use this raster.
    ''' </summary>
    Public ReadOnly Property Raster() As RasterM
        Get
            Dim f As Frame = OnscreenFrame()
            If f Is Nothing Then Return Nothing
            Return f.Raster
        End Get
    End Property
#Region "Extents"

    'PURPOSE: View Desired may be inappropriate for the current view, so "ExtentUsed" makes sure we don't get a bad location.
    'So here, ExtentUsed is the extent of the Rasterm that is returned from slicing x layers into the current view. This may be inappropriate, so modify it and remove any snags in it
    Private Property ExtentDesired() As Extent
        Get
            Return _extentDesired
        End Get
        Set(ByVal value As Extent)

            ' Nothing is stored to reset the value. A width or height below 0.0001 is ignored
            ' without notice, and the previous value is kept.
            If value Is Nothing Then
                'We only enter nothings in when we want to clean it up
                _extentDesired = value
            ElseIf value.Width < 0.0001 Then
                'Width is too small
            ElseIf value.Height < 0.0001 Then
                'Height is too small
            Else
                _extentDesired = value
            End If

        End Set
    End Property

    'PURPOSE: ExtentFULL is the combined shared extent for both geometry and terrain layers. 
    'Extent.Null is checked from this point forward to ensure it isnt used.
    Public ReadOnly Property ExtentFull() As Extent
        Get
            ' Computed on first use under a wait cursor and then cached. ClearExtents sets it back
            ' to Nothing so it is computed again.
            If _extentFull Is Nothing Then
                Using New WaitCursor(Me)
                    _extentFull = Me.FullTreeNodesExtent()
                End Using
            End If

            'Return it
            Return _extentFull
        End Get
    End Property

    'PURPOSE: This combines all checked treenodes into one extent.
    'It also includes the terrain.
    Public ReadOnly Property ExtentLoaded() As Extent
        Get
            ' Recomputed from the checked tree nodes on every call, with no caching.
            Return CheckedTreeNodesExtent(tvw.Nodes)
        End Get
    End Property

    'The extent actually shown, taken from the current raster.
    'Always use this instead of ExtentDesired, it fixes problems with bad zooms.
    Public ReadOnly Property ExtentUsed() As Extent
        Get
            ' Nothing when no raster exists yet. Otherwise it is the raster's own extent, which
            ' can differ from ExtentDesired.
            Dim mapRaster As RasterM = Raster
            If mapRaster Is Nothing Then
                Return Nothing
            End If
            Return mapRaster.ComputeExtent()
        End Get
    End Property

    ''' <summary>
    ''' Drops both cached extents and unassigns the first frame, so the next ExtentFull read
    ''' recomputes and a fresh desired extent is needed.
    ''' </summary>
    Public Sub ClearExtents()
        _extentFull = Nothing
        _extentDesired = Nothing
        _frame1.Unassign()
    End Sub
    'if full extent is null, set the desired view to the obvious answer
    'if desired is too far gone, set the desired view to the obvious answer
    Private Sub EnsureExtentDesiredValid()
        'Make sure we have a valid _extentDesired when doing .Plot
        If IsNullOrNaN(ExtentDesired) Then
            ' First fallback is the full extent. If that is also null or NaN, or too small for the
            ' setter to accept, the fixed extent below is used: 0 to 100000 on both axes, in the
            ' constructor's max-then-min order.
            ExtentDesired = ExtentFull
        End If

        If IsNullOrNaN(ExtentDesired) Then
            ExtentDesired = New Extent(100000, 0, 100000, 0)
        End If
    End Sub
    'PURPOSE: Any extent that extends out of the real number limits. 
    Private Function IsNullOrNaN(ByVal ext As Extent) As Boolean
        ' The empty branches fall through to Return True, so Nothing or a NaN in any of the four
        ' bounds counts as invalid. Infinite values are not NaN and give False.
        If ext Is Nothing Then
        ElseIf Double.IsNaN(ext.MinX) Then
        ElseIf Double.IsNaN(ext.MaxX) Then
        ElseIf Double.IsNaN(ext.MinY) Then
        ElseIf Double.IsNaN(ext.MaxY) Then
        Else
            Return False
        End If
        Return True
    End Function

#End Region

#Region "Groups"


    ''' <summary>
    ''' Unlike ExtentLoaded, this includes every node in the geometries group whether or not it is
    ''' checked.
    ''' </summary>
    Public ReadOnly Property GeometriesExtent() As Extent
        Get
            Return Me.FullTreeNodesExtent(_geometriesGroup.Nodes)
        End Get
    End Property

    Public ReadOnly Property TerrainsExtent() As Extent
        Get
            Return FullTreeNodesExtent(_terrainsGroup.Nodes)
        End Get
    End Property

    Public ReadOnly Property MinZoomToWdHt() As Double
        Get
            ' With nothing loaded, the minimum is 1. When the larger side of the loaded extent is
            ' above 10, the minimum is fixed at 0.01. Otherwise it is that side times 0.00001, so
            ' a side of 5 gives 0.00005.
            Dim wthgt As Extent = ExtentLoaded
            If wthgt Is Nothing Then Return 1

            Dim res As Double = wthgt.MaxDeltaXY
            If res > 10 Then
                Return 0.01
            Else
                Return res * 0.00001
            End If
        End Get
    End Property

    ''' <summary>
    ''' Group accessors return the fields that XMLLoad fills through LoadGroup.
    ''' </summary>
    Public ReadOnly Property FeaturesGroup() As FeaturesGroup
        Get
            Return _featuresGroup
        End Get
    End Property

    Public ReadOnly Property GeometriesGroup() As GeometriesGroup
        Get
            Return _geometriesGroup
        End Get
    End Property

    Public ReadOnly Property ResultsGroup() As ResultsGroup
        Get
            Return _resultsGroup
        End Get
    End Property

    Public ReadOnly Property MapLayersGroup() As MapLayersGroup
        Get
            Return _mapLayersGroup
        End Get
    End Property

    Public ReadOnly Property TerrainsGroup() As TerrainsGroup
        Get
            Return _terrainsGroup
        End Get
    End Property

#End Region

#Region "Profile Lines"

#End Region

    Public ReadOnly Property HitTestTolerance() As Double
        Get
            ' Turns a pixel tolerance into map units: the raster's cell size times
            ' NearDistancePixelTolerance. A cell size of 2.5 with a tolerance of 5 pixels gives
            ' 12.5. Without a raster it is 0.
            Dim rm As RasterM = Raster
            If rm Is Nothing Then Return 0
            Return rm.CellSize * NearDistancePixelTolerance
        End Get
    End Property

    Public Function ScreenResolution() As Integer
        ' Reads the horizontal DPI from a Graphics made on the on-screen frame's base bitmap,
        ' converted to Integer with CInt's rounding.
        Using g As Graphics = Graphics.FromImage(OnscreenFrame().BitmapBase)
            Return CInt(g.DpiX)
        End Using
    End Function

End Class
