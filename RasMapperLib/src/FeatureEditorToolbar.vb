' Drives one feature editor from a floating toolbar form. The form switches between add-new and
' edit modes, keeps the undo/redo buttons in step with the editor, and sends tool-menu commands to
' the editor, its active layer or that layer's geometry. The constructor builds the designer
' controls, applies the editor through SetEditor, and then resets the tools menu. The menu is
' rebuilt each time the mouse enters the tool strip, so its labels and enabled states follow the
' current selection and the shared clipboard. On load the form takes the shared map window as
' owner and places itself over the map picture. The terrain-plot button opens a live profile plot
' that follows tree selection and feature edits until the plot closes.
Imports RasMapperLib.Utilities
Imports RasMapperLib.Mapping
Imports RasMapperLib.EditLayers.EditOperations

Public Class FeatureEditorToolbar

    ''' <summary>
    ''' Editor whose active layer every command acts on; it is set only through SetEditor and may be
    ''' Nothing there, in which case the controls keep their previous state.
    ''' </summary>
    Private _editor As EditLayers.FeatureEditor
    ''' <summary>
    ''' Map picture cursor saved on MouseEnter so MouseLeave can put it back after the strip shows
    ''' an arrow.
    ''' </summary>
    Private _cursorEnterAndLeave As Cursor
    ''' <summary>
    ''' Backing field for CanUndo; the setter also keeps btnUndo.Enabled in step with it.
    ''' </summary>
    Private _canUndo As Boolean = False
    Private _canRedo As Boolean = False

    ''' <summary>
    ''' One help window, reused while it is still open and undisposed; a new one is created only
    ''' after it has been closed.
    ''' </summary>
    Private _helpMenu As FeatureEditorToolbarHelp

    ''' <summary>
    ''' Buttons created for the current editor's custom actions, kept so the next
    ''' AddCustomEditActions call can take them off the strip before adding new ones.
    ''' </summary>
    Private _customActionButtons As List(Of ToolStripButton) = New List(Of ToolStripButton)

    Public Sub New(ByVal editor As EditLayers.FeatureEditor)

        ' This call is required by the designer.
        InitializeComponent()
        ' SetEditor must run after InitializeComponent because it sets Enabled on designer
        ' buttons. The tools menu is set up afterwards so that it sees the assigned editor.
        SetEditor(editor)
        SetupEditToolsMenu()

        ' Add any initialization after the InitializeComponent() call.

    End Sub


    Public Sub FormLoad(sender As Object, e As EventArgs) Handles Me.Load
        ' The shared main window becomes the owner here, and SetMeUp needs Owner because
        ' FindControlPosition converts coordinates through it.
        SetMeUp(SharedData.RasMapper)
    End Sub
#Region "External Calls"
    ''' <summary>
    ''' Applies an editor to the toolbar. The add and edit buttons follow the editor's capabilities,
    ''' the undo and redo buttons follow its current stacks, and the custom action buttons are
    ''' rebuilt. Passing Nothing only stores Nothing and leaves every control as it was.
    ''' </summary>
    Public Sub SetEditor(ByVal featureEditor As EditLayers.FeatureEditor)

        _editor = featureEditor
        If _editor IsNot Nothing Then
            If _editor.CanAddNewFeatures Then
                btnAddNew.Enabled = True
            Else
                btnAddNew.Enabled = False
            End If

            If _editor.CanEditExistingFeatures Then
                btnEditFeature.Enabled = True
            Else
                btnEditFeature.Enabled = False
            End If

            ' A layer with no features has nothing to edit, so the toolbar switches to add mode,
            ' which also clears the selection and sets the map's action mode.
            If _editor.ActiveLayer.FeatureCount <= 0 Then
                SetToAddMode()
            End If

            ' Assigning through the properties, not the fields, is what enables or disables the
            ' undo and redo buttons.
            CanUndo = _editor.CanUndo()
            CanRedo = _editor.CanRedo()

            AddCustomEditActions()
        End If

    End Sub


    ''' <summary>
    ''' The toolbar's position always comes from the shared map picture, whatever form is passed;
    ''' ownerForm only sets Owner, and only when it is not Nothing.
    ''' </summary>
    Public Sub SetMeUp(ByVal ownerForm As System.Windows.Forms.Form)
        If ownerForm IsNot Nothing Then
            Owner = ownerForm
        End If

        Me.Location = FindControlPosition(SharedData.RasMapper.pic)
    End Sub

    ''' <summary>
    ''' Screen position of control c. The loop adds the Location of each ancestor between c and its
    ''' form to x and y. Owner.PointToScreen then turns c's own Location into screen coordinates,
    ''' and the summed offsets are added. Example: c at (5,10) inside a panel at (100,40), and the
    ''' owner's client origin on screen at (300,200), gives (305,210) offset by (100,40), which is
    ''' (405,250). Callers can pass starting x and y to add an extra offset.
    ''' </summary>
    Private Function FindControlPosition(ByRef c As Control, Optional ByVal x As Integer = 0, Optional ByVal y As Integer = 0) As System.Drawing.Point
        Dim position As System.Drawing.Point
        Dim parentControl As Control = c.Parent
        ' The loop stops at the containing form, so the form's own location is left out here;
        ' PointToScreen accounts for it.
        While parentControl IsNot c.FindForm
            x += parentControl.Location.X
            y += parentControl.Location.Y
            parentControl = parentControl.Parent
        End While
        position = Owner.PointToScreen(c.Location)
        position.Offset(x, y)
        Return position
    End Function
#End Region

#Region "Editor Mode Toggle"
    ''' <summary>
    ''' The mode is read straight from the button's check state, so the buttons are the only record
    ''' of which mode is active.
    ''' </summary>
    Public ReadOnly Property IsAddNewFeatureMode As Boolean
        Get
            Return btnAddNew.Checked
        End Get
    End Property
    Public ReadOnly Property IsEditFeatureMode As Boolean
        Get
            Return btnEditFeature.Checked
        End Get
    End Property

    Private Sub btnAddNew_Click(sender As Object, e As EventArgs) Handles btnAddNew.Click
        SetToAddMode()
    End Sub

    ''' <summary>
    ''' Enters add-new mode. If the active layer has an open selected feature, only that feature's
    ''' selection is cleared; otherwise the editor's whole selection is cleared. The map is then put
    ''' back into selection mode for the editor, and the EditorControlsAddNew action mode is set
    ''' last.
    ''' </summary>
    Public Sub SetToAddMode()

        btnAddNew.Checked = True
        ' This unchecks every other ToolStripButton on the strip, including undo, redo and the
        ' custom action buttons, not only the edit button.
        UnCheckOthers(btnAddNew)

        Dim fl = _editor.ActiveLayer

        Dim first As SelectedFeature = fl.
            SelectedFeatures.
            GetFirstOpenFeature

        If first Is Nothing Then
            _editor.ClearSelection()
        Else
            first.ClearSelection()
        End If

        SharedData.RasMapper.SetToSelectModeForEditorStart()

        SharedData.RASMapper.ActionModeSet(RASMapper.ActionMode.EditorControlsAddNew)

    End Sub

    Private Sub btnEditFeature_Click(sender As Object, e As EventArgs) Handles btnEditFeature.Click
        SetToEditMode()
    End Sub

    ''' <summary>
    ''' Unlike add mode, edit mode always clears the whole selection and sets no action mode of its
    ''' own.
    ''' </summary>
    Public Sub SetToEditMode()

        btnEditFeature.Checked = True
        UnCheckOthers(btnEditFeature)

        _editor.ClearSelection()
        SharedData.RasMapper.SetToSelectModeForEditorStart()
    End Sub

    ''' <summary>
    ''' sender is converted to ToolStripButton. Strip items that are not ToolStripButtons, such as
    ''' separators and drop-down buttons, are skipped.
    ''' </summary>
    Private Sub UnCheckOthers(ByVal sender As Object)

        Dim sendingButton As ToolStripButton = sender

        For Each tsi As ToolStripItem In toolStripEdit.Items
            If TypeOf tsi Is ToolStripButton AndAlso tsi IsNot sendingButton Then
                DirectCast(tsi, ToolStripButton).Checked = False
            End If
        Next

    End Sub
#End Region

#Region "Undo Redo"
    ''' <summary>
    ''' The setter stores the value and changes btnUndo.Enabled only when it differs from the value.
    ''' Undo and redo clicks do not update this property themselves.
    ''' </summary>
    Property CanUndo As Boolean
        Get
            Return _canUndo
        End Get
        Set(value As Boolean)
            _canUndo = value

            ' Enabled changes only when it differs from the new value, so repeated assignments of
            ' the same value leave the button alone.
            If _canUndo AndAlso btnUndo.Enabled = False Then
                btnUndo.Enabled = True
            ElseIf _canUndo = False AndAlso btnUndo.Enabled = True Then
                btnUndo.Enabled = False
            End If

        End Set
    End Property

    ''' <summary>
    ''' Mirrors CanUndo for the redo button.
    ''' </summary>
    Property CanRedo As Boolean
        Get
            Return _canRedo
        End Get
        Set(value As Boolean)
            _canRedo = value

            If _canRedo AndAlso btnRedo.Enabled = False Then
                btnRedo.Enabled = True
            ElseIf _canRedo = False AndAlso btnRedo.Enabled = True Then
                btnRedo.Enabled = False
            End If

        End Set
    End Property

    Private Sub btnUndo_Click(sender As Object, e As EventArgs) Handles btnUndo.Click
        ' The map is replotted only when TryUndo reports that something was undone.
        If _editor IsNot Nothing Then
            If _editor.TryUndo Then
                SharedData.RASMapperReplot()
            End If
        End If
    End Sub


    Private Sub btnRedo_Click(sender As Object, e As EventArgs) Handles btnRedo.Click
        If _editor IsNot Nothing Then
            ' The map is replotted only when TryRedo reports success.
            If _editor.TryRedo() Then
                SharedData.RASMapperReplot()
            End If
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Opens an updatable plot titled "Active Feature Tracker" that redraws whenever the tree
    ''' selection moves to another feature layer, the tracked layer's selection changes, or one of
    ''' its features changes. The wait cursor covers only the setup; the plot window and its
    ''' handlers outlive this method.
    ''' </summary>
    Private Sub btnPlotTerrain_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnPlotTerrain.Click

        Using New WaitCursor(Me)
            ' Called by the plotter on every refresh, so it reads the editor's OriginalLayer
            ' afresh each time. It returns Nothing when there is no editor, the layer is not a
            ' FeatureLayer, nothing is selected, or the layer can hold neither polylines nor
            ' polygons.
            Dim mfun As Func(Of PlotDataPayload) =
                    Function()

                        Dim edit As EditLayers.FeatureEditor = SharedData.RASMapper.Editor

                        If edit Is Nothing Then Return Nothing

                        Dim fl As FeatureLayer = TryCast(edit.OriginalLayer, FeatureLayer)

                        If fl Is Nothing Then Return Nothing
                        If fl.SelectedFeatures.Count < 1 Then Return Nothing
                        If Not fl.AvailablefeatureTypes.Contains(GetType(Polyline)) AndAlso
                            Not fl.AvailablefeatureTypes.Contains(GetType(Polygon)) Then Return Nothing


                        Dim profiles As List(Of KeyValuePair(Of String, Profile))
                        Dim pointGroups As List(Of KeyValuePair(Of String, List(Of PointM)))

                        Dim terrain As TerrainLayer = Nothing

                        ' Geometry layers use their geometry's terrain. Other layers fall back to
                        ' the first terrain in the terrains group, which may be Nothing; then no
                        ' terrain profiles are added.
                        If TypeOf fl Is IGeometryLayer Then
                            terrain = (CType(fl, IGeometryLayer)).Geometry.Terrain
                        Else
                            terrain = SharedData.RasMapper.TerrainsGroup.FindAllTerrains.FirstOrDefault
                        End If

                        Dim sw = Stopwatch.StartNew

                        Dim selfeatures As SelectedFeatureCollection = fl.SelectedFeatures

                        profiles = New List(Of KeyValuePair(Of String, Profile))
                        pointGroups = New List(Of KeyValuePair(Of String, List(Of PointM)))

                        Dim nameColumnIdx As Integer = fl.FeatureTable.Columns.IndexOf("River Station")

                        ' At most the first 10 selected features are plotted. Only valid polylines
                        ' yield terrain profiles, each labelled with the feature label followed by
                        ' the terrain name in parentheses. Polygons pass the earlier type check
                        ' but add no profile here.
                        For Each fid In selfeatures.FIDs().Take(10)
                            Dim featureLabel As String = fl.GetFeatureDisplayLabel(fid)
                            Dim feat = fl.Feature(fid)
                            If TypeOf feat Is Polyline Then
                                Dim line = DirectCast(feat, Polyline)
                                If Polyline.IsValidPolyline(line) AndAlso terrain IsNot Nothing Then
                                    profiles.Add(
                                        New KeyValuePair(Of String, Profile)(
                                            featureLabel & " " & terrain.Name.InParentheses,
                                            terrain.ComputeProfile(line)))

                                End If
                            End If
                        Next

                        ' Cross-section layers also get each feature's stored profile, labelled
                        ' "(Profile)", within the same 10-feature limit, and its bank stations are
                        ' collected as plot points.
                        If TypeOf fl Is RASXS Then
                            Dim banks As New List(Of PointM)
                            Dim xs = CType(fl, RASXS)

                            ' Profiles 
                            For Each fid In selfeatures.FIDs.Take(10)
                                Dim featureLabel As String = fl.GetFeatureDisplayLabel(fid)
                                Dim profval As Profile = xs.GetProfile(fid)

                                If Not profval.IsNullOrEmpty Then
                                    profiles.Add(
                                            New KeyValuePair(Of String, Profile)(
                                                featureLabel & " (Profile)", profval))

                                End If


                                Dim leftBank = xs.GetLeftBankStation(fid)
                                Dim rightBank = xs.GetRightBankStation(fid)

                                ' A bank station is kept when it is a number and lies within the
                                ' profile's X range widened by 1 on each side. For a profile
                                ' spanning 0 to 500, a station of 500.8 is kept and 501.5 is
                                ' dropped. Its Y value is interpolated from the profile.
                                If Not Single.IsNaN(leftBank) AndAlso leftBank >= profval.MinX - 1 AndAlso
                                    leftBank <= profval.MaxX + 1 Then
                                    banks.Add(New PointM(leftBank, profval.InterpolateY(leftBank)))

                                End If

                                If Not Single.IsNaN(rightBank) AndAlso rightBank >= profval.MinX - 1 AndAlso
                                    rightBank <= profval.MaxX + 1 Then
                                    banks.Add(New PointM(rightBank, profval.InterpolateY(rightBank)))
                                End If

                            Next

                            ' Bank points from all plotted cross sections go into one point group
                            ' named "Bank Points".
                            If banks.Count > 0 Then
                                pointGroups.Add(New KeyValuePair(Of String, List(Of PointM))("Bank Points", banks))
                            End If

                        End If

                        sw.Stop()

                        Return New PlotDataPayload(Nothing, profiles, pointGroups)

                    End Function

            ' The handlers below invoke updatePlot, so they rely on LaunchUpdateablePlotter to
            ' have assigned the refresh action to it.
            Dim updatePlot As Action = Nothing

            Dim ts As PlotTimeSeries = RasMapperLib.Oxy.LinePlotter.LaunchUpdateablePlotter(
                  mfun, "Active Feature Tracker", updatePlot, Nothing, {OxyPlot.OxyColors.Red}.ToList
              )

            ' Both handlers ignore their arguments and just refresh. Each is created once so
            ' RemoveHandler can later detach the very same delegate instance.
            Dim plotter As EventHandler(Of SelectionChangedEventArgs) = Sub(ob, ev) updatePlot.Invoke()
            Dim featureChanged As EventHandler(Of FeatureChangedEventArgs) = Sub(ob, ev) updatePlot.Invoke()


            ' add and remove hook and unhook the same two delegates on a layer, keeping each hook
            ' and its unhook paired.
            Dim add As Action(Of FeatureLayer) = Sub(fl)
                                                     AddHandler fl.SelectedFeatures.SelectionChanged, plotter
                                                     AddHandler fl.FeatureChanged, featureChanged
                                                 End Sub

            Dim remove As Action(Of FeatureLayer) = Sub(fl)
                                                        RemoveHandler fl.SelectedFeatures.SelectionChanged, plotter
                                                        RemoveHandler fl.FeatureChanged, featureChanged
                                                    End Sub

            ' BeforeSelect fires while tvw.SelectedNode is still the old node. The old layer is
            ' therefore unhooked, the node about to be selected (ev.Node) is hooked, and the plot
            ' is refreshed.
            Dim cb As New TreeViewCancelEventHandler(
               Sub(ob, ev)
                   Dim trackedLayer As FeatureLayer = TryCast(SharedData.RasMapper.tvw.SelectedNode, FeatureLayer)

                   If trackedLayer IsNot Nothing Then remove(trackedLayer)

                   Dim fl As FeatureLayer = TryCast(ev.Node, FeatureLayer)

                   If fl IsNot Nothing Then add(fl)

                   updatePlot.Invoke()

               End Sub)

            AddHandler SharedData.RasMapper.tvw.BeforeSelect, cb

            ' On form close, unhook event handlers
            AddHandler ts.FormClosing,
               Sub(ob, ev)
                   ' At close, the currently selected layer is the one hooked last, either by the
                   ' BeforeSelect handler or by the initial hook below, so unhooking it detaches
                   ' the plot from every layer it followed.
                   Dim trackedLayer As FeatureLayer = TryCast(SharedData.RasMapper.tvw.SelectedNode, FeatureLayer)
                   If trackedLayer IsNot Nothing Then remove(trackedLayer)
                   RemoveHandler SharedData.RasMapper.tvw.BeforeSelect, cb
               End Sub

            ' Hooks the layer already selected when the plot opens; without this the plot would
            ' ignore selection and feature edits until the tree selection changed.
            Dim selectedlayer As FeatureLayer = TryCast(SharedData.RasMapper.tvw.SelectedNode, FeatureLayer)

            If selectedlayer IsNot Nothing Then
                add.Invoke(selectedlayer)
            End If

        End Using

    End Sub

    Private Sub btnHelp_Click(sender As Object, e As EventArgs) Handles btnHelp.Click

        ' The topic is AddNew unless the edit button is checked. It only affects a newly created
        ' window; an open window keeps its original topic and position.
        Dim topic As FeatureEditorToolbarHelp.HelpTopic = FeatureEditorToolbarHelp.HelpTopic.AddNew

        If btnEditFeature.Checked = True Then
            topic = FeatureEditorToolbarHelp.HelpTopic.Edit
        End If

        If _helpMenu Is Nothing OrElse _helpMenu.IsDisposed Then
            _helpMenu = New FeatureEditorToolbarHelp(Me, topic)
            _helpMenu.StartPosition = FormStartPosition.Manual
            _helpMenu.Location = Cursor.Position
        End If

        _helpMenu.Show()
        ' Restores a minimized help window to normal after showing it.
        _helpMenu.WindowState = FormWindowState.Normal
    End Sub

    ''' <summary>
    ''' While the mouse is over the strip, the map shows an arrow cursor. The tools menu is rebuilt
    ''' here so its labels and enabled states match the current selection and clipboard.
    ''' </summary>
    Private Sub toolStripEdit_MouseEnter(sender As Object, e As EventArgs) Handles toolStripEdit.MouseEnter
        _cursorEnterAndLeave = SharedData.RasMapper.pic.Cursor
        SharedData.RasMapper.pic.Cursor = Cursors.Arrow
        SharedData.RasMapper.pic.Invalidate()
        SetupEditToolsMenu()
    End Sub

    Private Sub toolStripEdit_MouseLeave(sender As Object, e As EventArgs) Handles toolStripEdit.MouseLeave
        ' Restores the cursor saved by MouseEnter; the picture is invalidated so it repaints.
        SharedData.RasMapper.pic.Cursor = _cursorEnterAndLeave
        SharedData.RasMapper.pic.Invalidate()
    End Sub

    Private Sub RenameRiverReachToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RenameRiverReachToolStripMenuItem.Click
        ' Acts only on a river layer with exactly one selected reach. The editor is then taken as
        ' a RiverEditor to prompt for the reach's name.
        If TypeOf _editor.ActiveLayer Is RASRiver AndAlso _editor.ActiveLayer.SelectedFeatures.FIDs.Count = 1 Then
            Dim fid = _editor.ActiveLayer.SelectedFeatures.FIDs.First
            Dim rfe = TryCast(_editor, EditLayers.RiverEditor)
            rfe.NameRiverReachPrompt(fid)
        End If
    End Sub

    Private Sub SetUpRiverStationUnitsToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles SetUpRiverStationUnitsToolStripMenuItem.Click
        ' Opens the mapper options on the Editor category as a modeless window.
        Dim optionsForm As New MapperOptions(SharedData.RasMapper, MapperOptions.OptionCategory.Editor)
        optionsForm.Show()
    End Sub


    Private Sub RiverStationsToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles RiverStationsToolStripMenuItem.Click
        ' Works on the cross sections of the active layer's geometry, not on the active layer
        ' itself. It recomputes all of them when none is selected, otherwise each selected one.
        ' The message reports the count, for example "Updated River Stations for 3 of 40 Cross
        ' Sections."
        Dim geom As RASGeometry = CType(_editor.ActiveLayer, IGeometryLayer).Geometry
        Dim xs As RASXS = Nothing
        xs = geom.XS
        If xs.SelectedFeatures.Count = 0 Then
            xs.ComputeSetRRRSAll()
            Dim msg As New ShowMessage("Updated River Stations for All Cross Sections.")
            msg.ShowDialog()
        Else
            Dim recomputed As New List(Of Integer)
            For Each fid In xs.SelectedFeatures.FIDs()
                xs.ComputeSetRRRS(fid)
                recomputed.Add(fid)
            Next
            Dim msg As New ShowMessage("Updated River Stations for " & recomputed.Count.ToString & " of " & xs.FeatureCount().ToString & " Cross Sections.")
            msg.ShowDialog()

        End If

        SharedData.RasMapper.PlotLayers()

    End Sub

    Private Sub BankStationsToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BankStationsToolStripMenuItem.Click
        ' Same all-or-selected rule as river stations: bank lines are enforced on every cross
        ' section or on each selected one, and no message is shown.
        Dim geom As RASGeometry = CType(_editor.ActiveLayer, IGeometryLayer).Geometry
        Dim xs As RASXS = Nothing

        xs = geom.XS
        If xs.SelectedFeatures.Count = 0 Then
            geom.EnforceBanklinesOnCrossSections()
        Else
            Dim recomputed As New List(Of Integer)
            For Each fid In xs.SelectedFeatures.FIDs()
                geom.EnforceBanklinesOnCrossSection(fid)
                recomputed.Add(fid)
            Next
        End If

        SharedData.RasMapper.PlotLayers()
    End Sub

    Private Sub ReachLengthsToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ReachLengthsToolStripMenuItem.Click
        ' With no cross section selected, every junction length is recomputed. Otherwise one river
        ' map is built and each selected cross section's reach length is computed from its entry
        ' in that map.
        Dim geom As RASGeometry = CType(_editor.ActiveLayer, IGeometryLayer).Geometry
        Dim xs As RASXS = Nothing
        xs = geom.XS
        If xs.SelectedFeatures.Count = 0 Then
            geom.ComputeAllJunctionLengths()
        Else
            Dim rm As RiverMap = geom.CreateRiverMap(False)
            Dim xsi As RiverMap.CrossSection = Nothing
            Dim recomputed As New List(Of Integer)
            For Each fid In xs.SelectedFeatures.FIDs()
                xsi = rm.GetCrossSection(fid)
                geom.ComputeReachLengthOnXS(xsi)
                recomputed.Add(fid)
            Next
        End If

        SharedData.RasMapper.PlotLayers()
    End Sub

    ''' <summary>
    ''' Sets the cross sections to cut their profiles from the geometry's terrain: all of them when
    ''' none is selected, otherwise the selected ones. Nothing is cut without a terrain whose files
    ''' exist.
    ''' </summary>
    Private Sub ElevationProfileToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ElevationProfileToolStripMenuItem.Click
        Dim geom As RASGeometry = CType(_editor.ActiveLayer, IGeometryLayer).Geometry
        Dim xs As RASXS = geom.XS
        Dim terrain As TerrainLayer = geom.Terrain
        If terrain Is Nothing OrElse Not terrain.AllSourceFilesExist Then
            ' The method returns after reporting the error, so no profile is changed and the
            ' layers are not replotted.
            SharedData.ReportMessage("Error cutting from terrain - check Geometry/Terrain association, and make sure the terrain files exist.", False, False)
            Return
        End If
        If xs.SelectedFeatures.Count = 0 Then
            xs.SetAllProfilesTrackTerrain()
        Else
            xs.SetProfileTrackTerrain(xs.SelectedFeatures.CopyFIDs())
        End If

        SharedData.RasMapper.PlotLayers()
    End Sub

    Private Sub tsiGenerateBankLines_Click(sender As Object, e As EventArgs) Handles tsiGenerateBankLines.Click

        ' Recomputes the geometry's bank lines; no replot follows here.
        Dim geom As RASGeometry = CType(_editor.ActiveLayer, IGeometryLayer).Geometry
        geom.BankLines.ComputeBankLines()

    End Sub

    Private Sub PullBankLineToBankStationsToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles PullBankLineToBankStationsToolStripMenuItem.Click

        ' Uses the bank-line layer's own editor, not this toolbar's editor, and does nothing if
        ' that editor is not a BanklineEditor.
        Dim banks As RASBankLines = CType(_editor.ActiveLayer, IGeometryLayer).Geometry.BankLines
        Dim bankEditor = TryCast(banks.FeatureEditor, EditLayers.BanklineEditor)
        If bankEditor Is Nothing Then Return

        bankEditor.AdjustToXSBankStations()

    End Sub

    Private Sub RiverEdgeLinesFromXSToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles tsiComputeRiverEdgeLinesFromXS.Click
        Dim edge As RASEdgeLines = CType(_editor.ActiveLayer, IGeometryLayer).Geometry.EdgeLines
        ' Recomputes the geometry's edge lines from its cross sections, with no replot here.
        edge.ComputeEdgeLines()
    End Sub

    Private Sub XSInterpolationSurfaceToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles tsiComputeXSInterpolationSurface.Click
        ' Recomputes the geometry's cross-section interpolation surface, with no replot here.
        Dim XSInterp As RASXSInterpolationSurface = CType(_editor.ActiveLayer, IGeometryLayer).Geometry.XSInterpolationSurface
        XSInterp.ComputeInterpolationSurface()
    End Sub

    ''' <summary>
    ''' With no storage area selected, the elevation-volume curve of every storage area is taken
    ''' from the terrain; otherwise only those of the selected ones.
    ''' </summary>
    Private Sub ExtractElevationVolumeCurveToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ExtractElevationVolumeCurveToolStripMenuItem.Click
        Dim sa As RASStorageArea = CType(_editor.ActiveLayer, IGeometryLayer).Geometry.StorageArea
        If sa.SelectedFeatures.Count = 0 Then
            ' Uses indices 0 to FeatureCount - 1 as feature ids; with no storage areas the loop
            ' does not run.
            For fid As Integer = 0 To sa.FeatureCount - 1
                sa.SetVolumeElevationCurveTrackTerrain(fid)
            Next
        Else
            For Each fid In sa.SelectedFeatures.FIDs()
                sa.SetVolumeElevationCurveTrackTerrain(fid)
            Next
        End If
    End Sub

    Private Sub RecomputeConnectionsToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles RecomputeConnectionsToolStripMenuItem.Click
        ' Recomputes boundary-condition line connectivity under a wait cursor, reporting progress
        ' through DebugPrint. The replot runs after the cursor is restored.
        Dim bc As RASBoundaryConditionLines = CType(_editor.ActiveLayer, IGeometryLayer).Geometry.BoundaryConditionLines
        Using New WaitCursor(Me)
            bc.ComputeConnectivity(Global.Utility.Progress.ProgressReporter.DebugPrint)
        End Using
        SharedData.RASMapperReplot()
    End Sub

    Private Sub ValidateGeometryToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ValidateGeometryToolStripMenuItem.Click
        Dim geom As RASGeometry = CType(_editor.ActiveLayer, IGeometryLayer).Geometry
        ' Runs geometry validation, passing True.
        geom.ValidateGeometry(True)
    End Sub

    ''' <summary>
    ''' Rebuilds the edit tools drop-down from scratch. Every menu item starts disabled with its
    ''' base text. Visibility then follows the editor type, items are enabled by selection count,
    ''' and Paste is enabled by the shared clipboard. With no editor, everything stays disabled.
    ''' </summary>
    Private Sub SetupEditToolsMenu()

        ' Every menu item in the drop-down starts disabled, so only the items re-enabled below are
        ' usable for the current selection.
        For Each tsmi In tsbEditTools.DropDownItems.OfType(Of ToolStripMenuItem)
            tsmi.Enabled = False
        Next

        ' Texts are reset on every call because later branches append to them. Without the reset,
        ' repeated mouse-enters would stack suffixes, as in "Copy Features (3)s (3)".
        tsmiCopyFeatures.Text = "Copy Feature"
        tsmiCopyFeatures.ShortcutKeyDisplayString = "Ctrl+C"

        tsmiPasteFeatures.Text = "Paste Feature"
        tsmiPasteFeatures.ShortcutKeyDisplayString = "Ctrl+V"


        tsmiDeleteFeatures.Text = "Delete Feature"
        tsmiDeleteFeatures.ShortcutKeyDisplayString = "Del, D"

        tsmiReverse.Text = "Reverse Feature"

        tsmiMerge.Text = "Merge Features"

        tsmiClipDiscard.Text = "Clip - Discard"

        tsmiClipPreserve.Text = "Clip - Preserve"

        tsmiFilter.Text = "Filter Feature"

        tsmiEditPoints.Text = "View/Edit Points"


        If _editor IsNot Nothing Then

            ' Copy, Paste and Delete are shown for every editor type. The remaining items depend
            ' on whether the editor handles polylines, polygons or both.
            tsmiCopyFeatures.Visible = True
            tsmiPasteFeatures.Visible = True
            tsmiDeleteFeatures.Visible = True

            ' Reverse is shown only for polyline editors, although its click handler also handles
            ' polygon editors.
            tsmiReverse.Visible = TypeOf Me._editor Is EditLayers.PolylineFeatureEditor
            tsmiMerge.Visible = TypeOf Me._editor Is EditLayers.PolylineFeatureEditor OrElse
                TypeOf Me._editor Is EditLayers.PolygonFeatureEditor
            tsmiClipDiscard.Visible = TypeOf Me._editor Is EditLayers.PolygonFeatureEditor
            tsmiClipPreserve.Visible = TypeOf Me._editor Is EditLayers.PolygonFeatureEditor

            tsmiSeparatorAfterDelete.Visible = TypeOf Me._editor Is EditLayers.PolylineFeatureEditor OrElse
                TypeOf Me._editor Is EditLayers.PolygonFeatureEditor
            tsmiSeparatorAboveFilter.Visible = TypeOf Me._editor Is EditLayers.PolylineFeatureEditor OrElse
                TypeOf Me._editor Is EditLayers.PolygonFeatureEditor

            tsmiFilter.Visible = TypeOf Me._editor Is EditLayers.PolylineFeatureEditor OrElse
                TypeOf Me._editor Is EditLayers.PolygonFeatureEditor
            tsmiEditPoints.Visible = TypeOf Me._editor Is EditLayers.PolylineFeatureEditor OrElse
                TypeOf Me._editor Is EditLayers.PolygonFeatureEditor

            Dim selCount = _editor.ActiveLayer.SelectedFeatures.FIDs.Count
            ' With nothing selected only Copy is enabled, labelled "(All)" to match the copy
            ' handler, which then copies every feature.
            If selCount = 0 Then
                tsmiCopyFeatures.Enabled = True
                tsmiCopyFeatures.Text += " (All)"

            ElseIf selCount = 1 Then
                ' One selection enables single-feature commands, including clip and buffer; Merge
                ' stays disabled because it needs at least two features.
                tsmiCopyFeatures.Enabled = True
                tsmiDeleteFeatures.Enabled = True
                tsmiFilter.Enabled = True
                tsmiEditPoints.Enabled = True
                tsmiReverse.Enabled = True
                tsmiClipDiscard.Enabled = True
                tsmiClipPreserve.Enabled = True
                tsmiBufferPolygon.Enabled = True

            ElseIf selCount > 1 Then
                ' Suffix for several features. With 3 selected, Copy becomes "Copy Features (3)"
                ' and Delete becomes "Delete Features (3)".
                Dim s = "s (" & selCount.ToString & ")"

                tsmiCopyFeatures.Text += s
                tsmiCopyFeatures.Enabled = True

                tsmiDeleteFeatures.Text += s
                tsmiDeleteFeatures.Enabled = True

                tsmiReverse.Text += s
                tsmiReverse.Enabled = True

                tsmiFilter.Text += s
                tsmiFilter.Enabled = True

                ' Polygon merge is enabled only if some pair of selected polygons intersects.
                ' Polyline merge is always enabled and gets the count in parentheses, for example
                ' "Merge Features (3)".
                If TypeOf _editor Is EditLayers.PolygonFeatureEditor Then
                    tsmiMerge.Enabled = CheckIfAnyPolygonsIntersect()
                ElseIf TypeOf _editor Is EditLayers.PolylineFeatureEditor Then
                    tsmiMerge.Enabled = True
                    tsmiMerge.Text &= " " & selCount.ToString.InParentheses
                End If


            End If

            ' Paste is enabled only if at least one copied feature's runtime type equals the
            ' editor's Type. The label counts all copied features, for example "Paste Features
            ' (4)".
            If SharedData.CopiedFeatures.Count > 0 AndAlso
                SharedData.CopiedFeatures.
                    Where(Function(ft) ft.GetType Is _editor.Type).Count > 0 Then

                tsmiPasteFeatures.Enabled = True
                tsmiPasteFeatures.Text += "s " & SharedData.CopiedFeatures.Count.ToString.InParentheses

            End If

        End If
    End Sub

    Private Sub tsmiCopyFeatures_Click(sender As Object, e As EventArgs) Handles tsmiCopyFeatures.Click

        ' Mirrors the "(All)" label: no selection copies every feature of the layer to the shared
        ' clipboard.
        If _editor.ActiveLayer.SelectedFeatures.Count = 0 Then
            _editor.ActiveLayer.CopyAllFeaturesToSharedDataClipboard()
        Else
            _editor.ActiveLayer.CopySelectedFeaturesToSharedDataClipboard()
        End If


    End Sub

    Private Sub tsmiDeleteFeatures_Click(sender As Object, e As EventArgs) Handles tsmiDeleteFeatures.Click

        ' Deleting with nothing selected is ignored. Otherwise the deletion is wrapped in a
        ' DeleteFeatures operation and run through ExecutePushUndo, so it goes on the editor's
        ' undo stack.
        If _editor.ActiveLayer.SelectedFeatures.Count < 1 Then Return

        _editor.ExecutePushUndo(New DeleteFeatures(_editor, _editor.ActiveLayer.SelectedFeatures))

        SharedData.RASMapperReplot()

    End Sub


    Private Sub tsmiPasteFeatures_Click(sender As Object, e As EventArgs) Handles tsmiPasteFeatures.Click

        ' Returns when the clipboard is empty; otherwise the editor pastes from shared data, with
        ' no replot here.
        If SharedData.CopiedFeatures.Count < 1 Then Return
        _editor.PasteFeaturesFromSharedData()

    End Sub

    Private Sub tsmiReverse_Click(sender As Object, e As EventArgs) Handles tsmiReverse.Click

        ' Needs a selection. Polygon editors reverse polygons, polyline editors reverse lines,
        ' other editors do nothing, and the map is replotted in every case that gets past the
        ' check.
        If _editor.ActiveLayer.SelectedFeatures.Count < 1 Then Return

        If TypeOf _editor Is EditLayers.PolygonFeatureEditor Then
            DirectCast(_editor, EditLayers.PolygonFeatureEditor).ReversePolygons(_editor.ActiveLayer.SelectedFeatures.FIDs)
        ElseIf TypeOf Me._editor Is EditLayers.PolylineFeatureEditor Then
            DirectCast(_editor, EditLayers.PolylineFeatureEditor).ReverseLines(_editor.ActiveLayer.SelectedFeatures.FIDs)
        End If

        SharedData.RASMapperReplot()

    End Sub

    Private Sub tsmiMerge_Click(sender As Object, e As EventArgs) Handles tsmiMerge.Click

        ' Merging needs at least two selected features; the method is chosen by the editor type,
        ' as in reverse.
        If _editor.ActiveLayer.SelectedFeatures.Count < 2 Then Return

        If TypeOf _editor Is EditLayers.PolygonFeatureEditor Then
            DirectCast(_editor, EditLayers.PolygonFeatureEditor).MergePolygons(_editor.ActiveLayer.SelectedFeatures.FIDs)
        ElseIf TypeOf _editor Is EditLayers.PolylineFeatureEditor Then
            DirectCast(_editor, EditLayers.PolylineFeatureEditor).MergeLines(_editor.ActiveLayer.SelectedFeatures.FIDs)
        End If

        SharedData.RasMapper.PlotLayers()

    End Sub

    ''' <summary>
    ''' Checks every unordered pair of selected features once, with k starting after i. With three
    ''' selected, the pairs are (0,1), (0,2) and (1,2). Each feature is cast to Polyline and tested
    ''' with Intersects. It returns True at the first intersecting pair and False when fewer than
    ''' two are selected or no pair intersects.
    ''' </summary>
    Private Function CheckIfAnyPolygonsIntersect() As Boolean

        If _editor.ActiveLayer.SelectedFeatures.Count < 2 Then Return False

        Dim fids As List(Of Integer) = _editor.ActiveLayer.SelectedFeatures.FIDs.ToList
        Dim p0 As Polyline = Nothing
        Dim p1 As Polyline = Nothing
        Dim ints As Boolean = False

        For i As Integer = 0 To fids.Count - 2
            p0 = DirectCast(_editor.ActiveLayer.Feature(fids(i)), Polyline)
            For k As Integer = i + 1 To fids.Count - 1
                If k <> i Then
                    p1 = DirectCast(_editor.ActiveLayer.Feature(fids(k)), Polyline)
                    ints = p0.Intersects(p1)

                End If

                If ints Then Return True
            Next
        Next

        Return False

    End Function

    Private Sub tsmiClipPreserve_Click(sender As Object, e As EventArgs) Handles tsmiClipPreserve.Click

        ' Returns when several features are selected or the editor is not a polygon editor; the
        ' first selected polygon then clips the other polygons. The menu enables this only at
        ' exactly one selection.
        If _editor.ActiveLayer.SelectedFeatures.Count > 1 Then Return
        If Not TypeOf _editor Is EditLayers.PolygonFeatureEditor Then Return

        DirectCast(_editor,
                   EditLayers.PolygonFeatureEditor).ClipOtherPolygons(_editor.ActiveLayer.SelectedFeatures.FIDs(0))

        SharedData.RASMapperReplot()

    End Sub

    Private Sub tsmiClipDiscard_Click(sender As Object, e As EventArgs) Handles tsmiClipDiscard.Click

        ' Same guards as clip-preserve, but the selected polygon clips itself through ClipSelf.
        If _editor.ActiveLayer.SelectedFeatures.Count > 1 Then Return
        If Not TypeOf _editor Is EditLayers.PolygonFeatureEditor Then Return

        DirectCast(_editor,
                   EditLayers.PolygonFeatureEditor).ClipSelf(_editor.ActiveLayer.SelectedFeatures.FIDs(0))

        SharedData.RASMapperReplot()

    End Sub

    Private Sub tsmiBufferPolygon_Click(sender As Object, e As EventArgs) Handles tsmiBufferPolygon.Click

        ' Applies only to a single polygon selection in a polygon editor.
        If _editor.ActiveLayer.SelectedFeatures.Count > 1 Then Return
        If Not TypeOf _editor Is EditLayers.PolygonFeatureEditor Then Return

        Dim pge = TryCast(_editor, EditLayers.PolygonFeatureEditor)

        Dim bufferDistance As Double

        Dim message As String = "Enter a Buffer Distance for the polygon (a negative value will shrink)."
        Dim title As String = "Distance"
        Dim defaultvalue As String = "0"
        ' Passing -1 for both positions leaves the input box at its default placement.
        Dim xpos As Integer = -1
        Dim ypos As Integer = -1

        ' Only text that parses as a Double is applied; for example "25" grows the polygon by 25
        ' and "-10" shrinks it. Empty input, a cancelled box or "abc" changes nothing, but the map
        ' is still replotted.
        If Double.TryParse(InputBox(message, title, defaultvalue, xpos, ypos), bufferDistance) Then
            pge.BufferSelf(_editor.ActiveLayer.SelectedFeatures.FIDs(0), bufferDistance)
        End If




        SharedData.RASMapperReplot()

    End Sub

    Private Sub tsmiFilter_Click(sender As Object, e As EventArgs) Handles tsmiFilter.Click

        If _editor.ActiveLayer.SelectedFeatures.Count < 1 Then Return

        ' Polygon editors filter through ExportFilteredPolygons, which receives the editor rather
        ' than the selected ids. Polyline editors filter the selected lines directly.
        If TypeOf Me._editor Is EditLayers.PolygonFeatureEditor Then
            Dim fe = TryCast(_editor, EditLayers.PolygonFeatureEditor)
            ExportFilteredPolygons.FilterPrompt(fe)
        ElseIf TypeOf Me._editor Is EditLayers.PolylineFeatureEditor Then
            Dim fe = TryCast(_editor, EditLayers.PolylineFeatureEditor)
            fe.FilterLinesPrompt(_editor.ActiveLayer.SelectedFeatures.FIDs)
        End If


        SharedData.RASMapperReplot()

    End Sub

    ''' <summary>
    ''' Polygon and polyline editors replace the first selected feature's geometry through a prompt.
    ''' Point editors instead edit every point of the layer at once, after a Yes/No warning.
    ''' </summary>
    Private Sub tsmiEditPoints_Click(sender As Object, e As EventArgs) Handles tsmiEditPoints.Click

        If TypeOf Me._editor Is EditLayers.PolygonFeatureEditor Then
            If _editor.ActiveLayer.SelectedFeatures.Count < 1 Then Return
            Dim fid = _editor.ActiveLayer.SelectedFeatures.FIDs.First
            DirectCast(_editor, EditLayers.PolygonFeatureEditor).ReplacePolygonPrompt(fid)
        ElseIf TypeOf Me._editor Is EditLayers.PolylineFeatureEditor Then
            If _editor.ActiveLayer.SelectedFeatures.Count < 1 Then Return
            Dim fid = _editor.ActiveLayer.SelectedFeatures.FIDs.First
            DirectCast(_editor, EditLayers.PolylineFeatureEditor).ReplaceLinePrompt(fid)
        ElseIf TypeOf Me._editor Is EditLayers.PointFeatureEditor Then

            Dim message As String =
                    "You are about to EDIT X,Y point data - ALL Attribute information will be LOST!!" & vbCrLf &
                    "Do you wish to continue, anyway?"

            Dim caption As String = "Edit Points"

            Dim okayToContinue = MessageBox.Show(message, caption, MessageBoxButtons.YesNo)

            If okayToContinue = DialogResult.No Then Return

            Dim Pts As New PointMs

            ' Gathers every point of the layer by index 0 to FeatureCount - 1, so the table edits
            ' the whole layer, not the selection.
            For i = 0 To _editor.ActiveLayer.FeatureCount - 1

                Dim pointFeature As Point = _editor.ActiveLayer.Feature(i)
                Pts.Add(pointFeature.PointM)

            Next

            Dim PointEditor As New EditPoints(Nothing, False)

            If PointEditor.Edit(Pts) Then

                ' The feature table is reset and each edited point is added back as a new feature.
                ' This rebuild is why the warning says all attribute information is lost.
                _editor.ActiveLayer.ResetFeatureTable()
                For ptIdx = 0 To Pts.Count - 1
                    Dim pt As New Point(Pts(ptIdx))
                    _editor.ActiveLayer.AddFeature(pt)
                Next
            Else
                ' A cancelled point edit returns before the replot, as does answering No to the
                ' warning.
                Return
            End If

        End If

        SharedData.RASMapper.PlotLayers()

    End Sub

    Private Sub RecomputeMeshToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles RecomputeMeshToolStripMenuItem.Click
        ' With no mesh perimeter selected, Nothing is passed for all meshes; otherwise the
        ' selected perimeters' ids are passed. This path does not pass the showProgress flag.
        Dim geom As RASGeometry = CType(_editor.ActiveLayer, IGeometryLayer).Geometry
        Dim d2fa As RASD2FlowArea = geom.D2FlowArea
        Dim meshPerimeters As MeshPerimeterLayer = geom.MeshPerimeters
        If meshPerimeters.SelectedFeatures.Count = 0 Then
            d2fa.ComputeMeshesFromInputs(Nothing)
        Else
            d2fa.ComputeMeshesFromInputs(meshPerimeters.SelectedFeatures.FIDs)
        End If
    End Sub

    Private Sub EnforceBreaklinesToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles EnforceBreaklinesToolStripMenuItem.Click
        ' Runs with the defaults, Nothing for meshIdxs and showProgress True, which recomputes
        ' every mesh. The computation-points handler below makes the same call.
        ComputeMeshesFromInputs()

    End Sub
    Private Sub RegenerateComputationPointsToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles RegenerateComputationPointsToolStripMenuItem.Click
        ComputeMeshesFromInputs()
    End Sub

    ''' <summary>
    ''' Recomputes 2D flow area meshes from the active layer's geometry. meshIdxs of Nothing is what
    ''' the recompute handler passes when no perimeter is selected.
    ''' </summary>
    Public Sub ComputeMeshesFromInputs(Optional ByVal meshIdxs As IEnumerable(Of Integer) = Nothing, Optional ByVal showProgress As Boolean = True)
        Dim geom As RASGeometry = TryCast(_editor.ActiveLayer, IGeometryLayer).Geometry
        If geom IsNot Nothing Then
            geom.D2FlowArea.ComputeMeshesFromInputs(meshIdxs, showProgress)
        End If
    End Sub

    ''' <summary>
    ''' Replaces the strip's custom action buttons with one image button per action of the current
    ''' editor. The old buttons are removed first, so repeated SetEditor calls do not pile up
    ''' buttons.
    ''' </summary>
    Private Sub AddCustomEditActions()

        For Each existingButton In _customActionButtons
            toolStripEdit.Items.Remove(existingButton)
        Next

        _customActionButtons.Clear()

        ' With no editor the old buttons are still removed, and none are added.
        If _editor Is Nothing Then Return

        Dim actions As List(Of EditLayers.FeatureEditor.CustomEditAction) = _editor.GetCustomActions()


        For Each customAction In actions

            Dim actionButton = New ToolStripButton

            ' Image-only 23x22 button; Magenta is drawn as transparent and the image is left
            ' unscaled.
            actionButton.DisplayStyle = ToolStripItemDisplayStyle.Image
            actionButton.Image = customAction.Image
            actionButton.ImageScaling = ToolStripItemImageScaling.None
            actionButton.ImageTransparentColor = Color.Magenta
            actionButton.Size = New Size(23, 22)
            actionButton.ToolTipText = customAction.ToolTipText

            ' Each For Each iteration captures its own customAction, so each button invokes its
            ' own action's callback.
            AddHandler actionButton.Click, Sub() customAction.Callback.Invoke()

            _customActionButtons.Add(actionButton)

            ' The separator's index is looked up again for each button, so every button goes just
            ' before it and the actions keep their order. With the separator at 5, action A goes
            ' to 5, the separator moves to 6, and B goes to 6.
            Dim idx = toolStripEdit.Items.IndexOf(ToolStripSeparatorInjector)

            toolStripEdit.Items.Insert(idx, actionButton)

        Next


    End Sub

End Class
