' Composites particle-tracing frames onto the map and handles the form's velocity toggles, file
' drag-and-drop, closing and teardown, and a text-box command channel. It also covers debug export
' of shapes into feature layers, adding files and new layers to the layer tree, edit-session
' switching, and the measure-line tools. Most members share the tree groups, the two frames,
' _activeEditor with _editToolbar, and flags such as DisablePlotLayers and _closingProject.
' AddFiles holds plotting off while it inserts and checks nodes, then plots once. FormClosing
' stops editing, saves settings and the map file, closes owned forms, and only then tears
' everything down. Edit-session notifications both pass through RefreshActiveEditor into
' SetActiveEditor.
Imports System.IO
Imports RasMapperLib.Utility
Imports System.Threading
Imports RasMapperLib.Utility.ShpTools
Imports RasMapperLib.Oxy
Imports System.Drawing.Drawing2D
Imports RasMapperLib.EditLayers
Imports System.Windows.Forms
Imports System.Xml

Partial Public Class RASMapper
    Inherits System.Windows.Forms.Form
    Implements IRASMapper

    ''' <summary>
    ''' Builds each frame in the plot's buffer bitmap: white background, map snapshot, particles,
    ''' then the profile, legend and selection overlays. It optionally saves the frame for video and
    ''' then draws it to the screen. Any exception is swallowed into a status message, so a bad
    ''' frame is simply skipped.
    ''' </summary>
    Public Sub RenderParticleOverlay(particleBitmap As Bitmap)
        Try 'for some reason this bitmap render can throw during some of the properties here while hovering
            Dim fm As Frame = OnscreenFrame()
            ' This must run before BitmapSnapshot is read below, because the snapshot is drawn
            ' unscaled at 0,0 as the base of the frame.
            fm.EnsureSnapshotValid() 'so worldfile info is available
            Dim SourceBitmap As Bitmap = fm.Plot.BufferBitmap()
            Using g As Graphics = Graphics.FromImage(SourceBitmap)
                ' Clearing first gives a white background under any part of the buffer that the
                ' snapshot does not cover.
                g.Clear(Color.White)
                g.DrawImageUnscaled(fm.BitmapSnapshot, 0, 0)
                ' A Nothing particle bitmap still yields a frame of the map plus overlays.
                If particleBitmap IsNot Nothing Then g.DrawImageUnscaled(particleBitmap, 0, 0)
                'layers need to be on-top of particle picbox
                DrawStandardProfileOverlay(g, SourceBitmap, RenderPosition.TopRight, -2, 0, 0, 0)

                '============ DISPLAY STANDARD LEGEND +TITLE ON SCREEN DURING AUTOMATED RENDER TO SCREEN
                DrawStandardLegendOverlay(g, SourceBitmap, RenderPosition.BottomRight, -2, -2, 0, 0)
                ' All three overlays come after the particles so they sit on top of them; each is
                ' placed by a RenderPosition plus small pixel offsets.
                DrawStandardSelectionOverlay(g, SourceBitmap, RenderPosition.TopDeadCenter, -2, 0, 0, 0)
                ' Saving inside the Using block captures the finished composite, overlays
                ' included, exactly as it will appear on screen.
                If _recordingVideo Then
                    SaveNextFrame(SourceBitmap)
                End If
            End Using

            ' The screen draw happens only after the Using block has closed the bitmap's Graphics,
            ' so every overlay is already on the bitmap.
            _gfx.DrawImageUnscaled(SourceBitmap, 0, 0)

        Catch ex As Exception
            ' The exception itself is not reported; only this fixed text reaches the status bar.
            StatusMessageAdd("An unknown error occurred with particle tracing.")
        End Try

    End Sub

    '==============================================================================
    '   MISC EVENTS
    '==============================================================================

    Private Sub ckbStaticArrow_CheckedChanged(sender As Object, e As EventArgs) Handles ckbStaticArrow.CheckedChanged
        'Catch condition where arrow legend is checked but profile is Max or Min- show error message and return without updating layer legends
        If ckbStaticArrow.Checked Then
            ' Max and Min profiles are marked by ProfileIndex values of Int32.MaxValue and
            ' Int32.MinValue. When arrows are turned on for such a profile, the user is warned and
            ' the box is unchecked again.
            Dim velo As RASResultsMap = TryGetVelocityLayer()
            If velo IsNot Nothing Then
                If velo.ProfileIndex = Int32.MaxValue OrElse velo.ProfileIndex = Int32.MinValue Then
                    ErrorMaxVelocityAnimationRequest()
                    ' Unchecking fires this handler again with Checked False, which skips the
                    ' guard and reaches PlotLayers, so the map is still replotted even though this
                    ' pass exits early.
                    ckbStaticArrow.Checked = False
                    Exit Sub
                End If
            End If
        End If

        ' Reached both when arrows are turned on for a normal profile and when they are turned
        ' off.
        PlotLayers(Nothing)
    End Sub

    Private Sub ckbParticleTracer_CheckedChanged(sender As Object, e As EventArgs) Handles ckbParticleTracer.CheckedChanged
        If ckbParticleTracer.Checked Then
            ' Tracing starts and stops purely from the checkbox state, so code that sets Checked
            ' also drives tracing.
            StartParticleTracing()
        Else
            StopParticleTracing()
        End If
    End Sub

    Private Sub btnVelocitySettings_Click(sender As Object, e As EventArgs) Handles btnVelocitySettings.Click
        ' Settings live on the velocity helper object, not on this form.
        _vel.LaunchOrShowVelocitySettingsMenu()
    End Sub

    ''' <summary>
    ''' Shown by the static-arrow handler before it reverts the checkbox.
    ''' </summary>
    Private Sub ErrorMaxVelocityAnimationRequest()
        MessageBox.Show("Particle tracing and static velocity arrows have been disabled for " & _
                        "the Maximum/Minimum profiles. They show adjacent velocities that didn't occur " & _
                        "at the same time, which creates an unrealistic view of the system. The resulting " & _
                        "interpolated velocities can create magnitudes and directions that didn't actually " & _
                        "occur in the simulation.", "CAUTION")
    End Sub

    '==============================================================================
    '       DRAG-O-LICIOUS!
    '==============================================================================

    Private Sub RASMapper_DragEnter(sender As System.Object,
                                e As System.Windows.Forms.DragEventArgs) Handles Me.DragEnter
        ' Only file-list drags are accepted. Any other payload gets None, so dropping it raises no
        ' DragDrop.
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effect = DragDropEffects.Copy
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub

    Private Sub RASMapper_DragDrop(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles Me.DragDrop
        ' GetData returns Object, which is converted to a string array. Passing Nothing lets
        ' AddFiles place each layer in its own base group.
        Dim filenames() As String = e.Data.GetData(DataFormats.FileDrop)
        AddFiles(filenames, Nothing)
    End Sub

    '==============================================================================
    '       FORM CLOSE - EVENTS-RESIZING
    '==============================================================================

    Private Sub RASMapper_ResizeBegin(sender As Object, e As EventArgs) Handles Me.ResizeBegin
        ' _formIsResizing is True only between ResizeBegin and ResizeEnd, which covers the user
        ' dragging the border.
        _formIsResizing = True
    End Sub

    Private Sub RASMapper_ResizeEnd(sender As Object, e As EventArgs) Handles Me.ResizeEnd
        _formIsResizing = False
    End Sub

    Public Sub ForceCloseProject()
        ' Setting this before Close makes FormClosing treat the close as a full project close.
        _closingProject = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' Releases the tree, groups, frames, timers, stacks and helpers and sets their fields to
    ''' Nothing, so the form cannot draw or edit afterwards.
    ''' </summary>
    Private Sub ObliterateEverything()
        _rasmapFilenameLoaded = ""
        ' Handlers are detached before the tree is cleared and set to Nothing, so idle redraws and
        ' owner-draw callbacks cannot run against the emptied tree.
        RemoveHandler Application.Idle, AddressOf RedrawModifiedNodes

        '2018 PLEASE do not remove this event call for Draw Node.  
        '2018 If you think you need to remove this call, and troubleshoot it a little more before doing so.

        RemoveHandler tvw.DrawNode, AddressOf Me.tvw_DrawNode

        tvw.Nodes.Clear()

        tvw = Nothing

        _featuresGroup.Nodes.Clear()
        _geometriesGroup.Nodes.Clear()
        _resultsGroup.Nodes.Clear()
        _mapLayersGroup.Nodes.Clear()
        'mostly the memory here is in the Bitmap Snapshot caches - .Dispose() releases all this memory to the OS
        'also GC.Collect() will force it which I don't always like to do (not really the best idea, but good enough here)
        _terrainsGroup.Nodes.Clear()

        _featuresGroup = Nothing
        _geometriesGroup = Nothing
        _resultsGroup = Nothing
        _mapLayersGroup = Nothing
        _terrainsGroup = Nothing

        ' Each disposable field goes through a local IDisposable, because TryDispose resets its
        ' ByRef argument. DirectCast of that Nothing then writes Nothing back into the typed
        ' field.
        Dim obj As IDisposable

        obj = _gfx : TryDispose(obj) : _gfx = DirectCast(obj, Graphics)
        obj = _frame1 : TryDispose(obj) : _frame1 = DirectCast(obj, Frame)
        obj = _frame2 : TryDispose(obj) : _frame2 = DirectCast(obj, Frame)

        obj = tmrDelayedPlot : TryDispose(obj) : tmrDelayedPlot = DirectCast(obj, System.Windows.Forms.Timer)

        ' Collections are cleared before being set to Nothing, so other holders of the same list
        ' also see it empty.
        _treeNodesToExpand.Clear() : _treeNodesToExpand = Nothing
        _treeNodeToSelect = Nothing
        _topTreeNode = Nothing

        _nodesRequestingRedraw = Nothing

        _graphicElements.Clear()
        _graphicElements = Nothing

        _zoomPreviousStack.Clear()
        _zoomPreviousStack = Nothing
        _zoomNextStack.Clear()
        _zoomNextStack = Nothing
        _views.Clear()
        _views = Nothing

        _profileLines = Nothing

        _vel = Nothing

        _animatingMaps.Clear() : _animatingMaps = Nothing

        _bwAnimation.Dispose() : _bwAnimation = Nothing

        If _cmsPlot IsNot Nothing Then _cmsPlot.Dispose()
        _cmsPlot = Nothing

        GC.Collect()
    End Sub

    ''' <summary>
    ''' Exceptions from Dispose are ignored. The Finally sets the caller's variable to Nothing
    ''' whether Dispose ran, threw, or obj was already Nothing.
    ''' </summary>
    Private Sub TryDispose(ByRef obj As IDisposable)
        Try
            If obj IsNot Nothing Then obj.Dispose()
        Catch ex As Exception
            'do nothing
        Finally
            obj = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Order matters here: editing layers are prompted first, and the close is cancelled if any
    ''' still edit. Only then are animation and the velocity window stopped, settings and the map
    ''' file saved, and owned forms closed, before teardown.
    ''' </summary>
    Private Sub RASMapper_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        'If something is still editing, prompt to stop editing.
        Dim editing As List(Of Layer) = FindAllActivelyEditingLayers()
        For Each lyr In editing
            lyr.StopEditingPrompt()
        Next

        ' The list is queried again because the user may decline to stop editing in the prompt.
        ' Any layer still editing cancels the close before anything is saved or torn down.
        editing = FindAllActivelyEditingLayers()
        If editing.Count > 0 Then
            e.Cancel = True
            Exit Sub
        End If

        _closingProject = True
        _vel.ExitRequst()
        _vel.Close()
        TryPauseAnimation()

        'save RAS Mapper form size, location etc.
        If Me.WindowState = FormWindowState.Normal Then
            My.Settings.RasMapperPosition = Me.Location
            My.Settings.RasMapperSize = Me.Size
            My.Settings.RasMapperIsFullscreen = False
        ElseIf Me.WindowState = FormWindowState.Maximized Then
            My.Settings.RasMapperIsFullscreen = True
        End If
        My.Settings.RasMapperSlider = splitVertical.SplitterDistance
        My.Settings.RasMapperTreeSplit = splitHorizontal.SplitterDistance
        My.Settings.Save()

        ' An empty map file name means there is no project to save.
        If SharedData.RasMapFilename <> "" Then
            SaveRASMapFile()
        End If

        'Close all open forms of this RASMapper
        For Each frm In Me.OwnedForms
            frm.Close()
        Next

        ' Teardown runs after settings, the map file and owned forms are handled, so those earlier
        ' steps still see a live tree and frames.
        If _closingProject Then
            ObliterateEverything()
        ElseIf SharedData.StandAloneMode = False Then
            e.Cancel = True
            Me.Hide()
        End If

        ' The shared project state is reset on every close that gets past the editing check.
        SharedData.RasMapper = Nothing
        SharedData.RasMapFilename = ""
        SharedData.ResetParameters()
        If SharedData.RasMapperCom IsNot Nothing Then SharedData.RasMapperCom.ValidateWritersDisposed()

        SharedData.NotifyRasmapperClosing()
    End Sub

    ''' <summary>
    ''' graphical interface: the vb6 puts any callbacks into this textbox, and we monitor the textchanged event
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub VB6Callback(sender As Object, e As EventArgs) Handles tbCOMMessengerVB6.TextChanged
        ' The text box acts as a command channel. Its text is split on carriage returns with empty
        ' lines dropped; the first line is the command, lower-cased and trimmed, and the remaining
        ' lines are its arguments.
        If String.IsNullOrWhiteSpace(tbCOMMessengerVB6.Text) Then Exit Sub

        ' For example, "GeometrySaved" & vbCr & "x.g01" gives s = {"GeometrySaved", "x.g01"}, so
        ' the command is "geometrysaved" and s.Length is 2.
        Dim s() As String = tbCOMMessengerVB6.Text.Split(vbCr.ToCharArray, StringSplitOptions.RemoveEmptyEntries)
        If s.Count = 0 Then Exit Sub
        Dim command As String = s.First.ToLowerInvariant().Trim
        Select Case command
            ' Both commands need exactly two arguments; any other line count is ignored without a
            ' message.
            Case "addnewgeometry" : If s.Length = 3 Then GeometriesGroup.AddNewGeometry(s(1), s(2))
            Case "geometrysaveas" : If s.Length = 3 Then GeometriesGroup.AddNewGeometry(s(1), s(2))
            Case "geometrysaved"
                If s.Length = 2 Then
                    Dim geomFile As String = s(1)
                    If IO.File.Exists(geomFile) Then
                        GeometriesGroup.EnsureGeometry(geomFile)
                    End If
                End If
            Case "saveproject" : SaveRASMapFile()
            ' At least one argument is needed, and extra lines are ignored. An existing file at
            ' that path is deleted first and then replaced by the current map XML.
            Case "saverasmapbackup"
                If s.Count >= 2 Then
                    Dim FileName As String = s(1)
                    Dim RasMapFile As XmlDocument = GetRasMapFileDoc()
                    If File.Exists(FileName) Then
                        File.Delete(FileName)
                    End If
                    RasMapFile.Save(FileName)
                End If
            ' All three commands close the project through the shared COM object.
            Case "closingprogram", "closingproject", "closeproject" : SharedData.RasMapperCom.CloseProject()
            Case "simulationcomplete"
                If s.Length = 2 Then
                    Dim filename As String = s(1)
                    If IO.File.Exists(filename) Then
                        ' The result is added only if the named file exists, so a missing output
                        ' is ignored silently.
                        ResultsGroup.EnsureResult(filename)
                    End If
                End If
        End Select
    End Sub

    ''' <summary>
    ''' For debugging, pass a polygon and optional name, it will be added to the debug reference layer
    ''' </summary>
    ''' <param name="pgon">The <see cref="Polygon"></see> to export</param>
    ''' <param name="pgonName">Name to give to the export (the attributes file will name it this), optional</param>
    ''' <remarks></remarks>
    Public Sub DebugExport(pgon As Polygon, pgonName As String)
        ' Does nothing unless debug mode is on. It finds the debug polygon layer by type and exact
        ' name, creates it on first use, then appends the polygon and names it.
        If Not SharedData.DebugMode Then Exit Sub

        Dim dbgLyr As PolygonFeatureLayer = Nothing
        For Each t As TreeNode In FeaturesGroup.Nodes
            If TypeOf (t) Is PolygonFeatureLayer AndAlso t.Name = "Debug Polygon Layer" Then
                dbgLyr = DirectCast(t, PolygonFeatureLayer)
                Exit For
            End If
        Next
        If dbgLyr Is Nothing Then
            dbgLyr = New PolygonFeatureLayer("Debug Polygon Layer")
            dbgLyr.AddAutoNameColumn()
            dbgLyr.IsDebugLayer = True
            ' Invoke waits for the UI thread to add the layer node, so the layer is in the tree
            ' before the feature is added.
            Me.Invoke(Sub() _featuresGroup.Nodes.Add(dbgLyr))
        End If

        dbgLyr.AddFeature(pgon)
        ' AddFeature appends, so the new feature is the last one: with three existing features,
        ' the count becomes 4 and pIndex is 3.
        Dim pIndex As Int32 = dbgLyr.FeatureCount - 1
        dbgLyr.SetFeatureName(pIndex, pgonName)
    End Sub

    ''' <summary>
    ''' For debugging, pass a feature layer, a clone of it will be added to the map
    ''' </summary>
    ''' <param name="dbgLyr">The <see cref="FeatureLayer"></see> to export</param>
    ''' <remarks></remarks>
    Public Sub DebugExport(dbgLyr As FeatureLayer)
        If Not SharedData.DebugMode Then Exit Sub
        ' BeginInvoke returns at once, so the copy is taken later on the UI thread and reflects
        ' the layer's state at that moment, not at this call.
        Me.BeginInvoke(Sub()
                           Me.AddCloneLayer(dbgLyr)
                       End Sub)
    End Sub

    ''' <summary>Adds a copy of the layer's features and attributes to the features group as a debug layer.</summary>
    Private Sub AddCloneLayer(lyr As FeatureLayer)
        ' The clone is a plain FeatureLayer named with a "Debug " prefix and flagged as a debug
        ' layer.
        Dim cloneLyr As New FeatureLayer("Debug " & lyr.Name)
        cloneLyr.CopyFeaturesAndAttributes(lyr)
        cloneLyr.IsDebugLayer = True
        _featuresGroup.Nodes.Add(cloneLyr)
    End Sub

    ''' <summary>
    ''' For debugging, pass a tin and optional name, it will be added to the debug reference layer
    ''' </summary>
    ''' <param name="tin">The <see cref="Tin"></see> to export</param>
    ''' <param name="tinName">Name to give to the export (the attributes file will name it this), optional</param>
    ''' <remarks></remarks>
    Public Sub DebugExport(tin As Tin, tinName As String)
        If Not SharedData.DebugMode Then Exit Sub

        Dim dbgLyr As TinFeatureLayer = Nothing
        For Each t As TreeNode In FeaturesGroup.Nodes
            If TypeOf (t) Is TinFeatureLayer AndAlso t.Name = "Debug TIN Layer" Then
                dbgLyr = DirectCast(t, TinFeatureLayer)
                Exit For
            End If
        Next
        If dbgLyr Is Nothing Then
            dbgLyr = New TinFeatureLayer("Debug TIN Layer")
            dbgLyr.AddAutoNameColumn()
            dbgLyr.IsDebugLayer = True
            ' BeginInvoke does not wait, so the AddFeature below may run before the layer appears
            ' in FeaturesGroup.
            Me.BeginInvoke(Sub() _featuresGroup.Nodes.Add(dbgLyr))
        End If

        dbgLyr.AddFeature(tin)
        Dim pIndex As Int32 = dbgLyr.FeatureCount - 1
        dbgLyr.SetFeatureName(pIndex, tinName)
    End Sub

    ''' <summary>
    ''' For debugging, pass a pline and optional name, it will be added to the debug reference layer
    ''' </summary>
    ''' <param name="pline">The <see cref="Polyline"></see> to export</param>
    ''' <param name="plineLayer">Name to give to the export (the attributes file will name it this), optional</param>
    ''' <remarks></remarks>
    Public Sub DebugExport(pline As Polyline, plineLayer As String)
        If Not SharedData.DebugMode Then Exit Sub

        Dim dbgLyr As PolylineFeatureLayer = Nothing
        For Each t As TreeNode In FeaturesGroup.Nodes
            If TypeOf (t) Is PolylineFeatureLayer AndAlso t.Name = "Debug Polyline Layer" Then
                dbgLyr = DirectCast(t, PolylineFeatureLayer)
                Exit For
            End If
        Next
        If dbgLyr Is Nothing Then
            dbgLyr = New PolylineFeatureLayer("Debug Polyline Layer")
            dbgLyr.AddAutoNameColumn()
            dbgLyr.IsDebugLayer = True
            Me.Invoke(Sub() _featuresGroup.Nodes.Add(dbgLyr))
        End If

        ' The search keys on both type and name, so debug polylines collect in a single layer
        ' across calls.
        dbgLyr.AddFeature(pline)
        Dim pIndex As Int32 = dbgLyr.FeatureCount - 1
        dbgLyr.SetFeatureName(pIndex, plineLayer)
    End Sub

#Region "Add To Map Layers Tree"

    ''' <summary>
    ''' Filters are description|pattern pairs; FilterIndex 1 makes the first pair the default.
    ''' </summary>
    Public Sub AddExistingRasterOrVectorLayerPopup(Optional addToNode As TreeNode = Nothing)
        ' Prompts a select file dialog and adds all files as layers that are of known types
        AddFileToRasMapperPopup("Common GIS Files (*.gml;*.shp;*.vrt) |*.gml;*.shp;*.vrt|" &
                                "Common Raster Files (*.tif;*.flt;*.vrt;*.img) |*.tif;*.flt;*.vrt;*.img|" &
                                "Other|*.*", addToNode)
    End Sub

    Public Sub AddExistingVectorLayerPopup(Optional addToNode As TreeNode = Nothing)
        AddFileToRasMapperPopup("GIS Files (*.gml;*.shp;*.vrt) |*.gml;*.shp;*.vrt|" &
                                "Other|*.*", addToNode)

    End Sub

    Public Sub AddExistingRasterLayerPopup(Optional addToNode As TreeNode = Nothing)
        AddFileToRasMapperPopup("Raster Files (*.tif;*.flt;*.vrt;*.img) |*.tif;*.flt;*.vrt;*.img|" &
                                "Other|*.*", addToNode)
    End Sub

    ''' <summary>
    ''' The dialog opens in the last add-data folder if it still exists. Otherwise it uses the
    ''' project file's folder, and if that lookup throws, it falls back to My Documents.
    ''' </summary>
    Private Sub AddFileToRasMapperPopup(filter As String, Optional addToNode As TreeNode = Nothing)

        'Select Data File source(s)
        Dim ofDataFile As New OpenFileDialog()
        With ofDataFile
            .Title = "Browse for files"
            If Directory.Exists(SharedData.AddDataFolder) Then .InitialDirectory = SharedData.AddDataFolder
            If .InitialDirectory = "" Then
                Try
                    .InitialDirectory = Path.GetDirectoryName(SharedData.RasMapFilename)
                Catch ex As Exception
                    .InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyDocuments
                End Try
            End If
            .Filter = filter
            .Multiselect = True
            .FilterIndex = 1
            .RestoreDirectory = False
        End With

        If ofDataFile.ShowDialog = Windows.Forms.DialogResult.OK Then
            ' AddFiles stores the chosen folder, so the next dialog opens there.
            AddFiles(ofDataFile.FileNames, addToNode)
        End If
    End Sub

    ''' <summary>
    ''' Returns at once for an empty list. Otherwise it records the first file's folder and builds
    ''' layers from the files. Each non-null layer goes under addToNode, or under the group matching
    ''' its BaseGroupType, and is checked with its parent expanded and checked.
    ''' </summary>
    Public Sub AddFiles(filenames As IEnumerable(Of String), Optional addToNode As TreeNode = Nothing)
        If filenames.Count = 0 Then Exit Sub

        Try
            SharedData.AddDataFolder = Path.GetDirectoryName(filenames.First)

            ' DisablePlotLayers stays True while layers are added and checked, and is cleared
            ' before the single PlotLayers and legend replot at the end.
            DisablePlotLayers = True

            Dim added As List(Of Layer) = Layer.FromFiles(filenames)
            ' This early exit must clear the flag itself, because it skips the lines after the
            ' Try.
            If added Is Nothing Then DisablePlotLayers = False : Exit Sub
            For Each lyr In added
                If lyr Is Nothing Then Continue For
                If addToNode Is Nothing Then
                    ' A layer whose BaseGroupType matches none of these four groups is not
                    ' inserted, but it is still checked below.
                    If lyr.BaseGroupType Is GetType(GeometriesGroup) Then
                        GeometriesGroup.Nodes.Add(lyr)
                    ElseIf lyr.BaseGroupType Is GetType(ResultsGroup) Then
                        ResultsGroup.Nodes.Add(lyr)
                    ElseIf lyr.BaseGroupType Is GetType(MapLayersGroup) Then
                        MapLayersGroup.Nodes.Add(lyr)
                    ElseIf lyr.BaseGroupType Is GetType(TerrainsGroup) Then
                        TerrainsGroup.Nodes.Add(lyr)
                    End If
                Else
                    addToNode.Nodes.Add(lyr)
                End If
                If lyr.Parent IsNot Nothing AndAlso Not lyr.Parent.IsExpanded Then lyr.Parent.Expand()
                lyr.Checked = True
                If lyr.Parent IsNot Nothing AndAlso lyr.Parent.Checked = False Then
                    lyr.Parent.Checked = True
                End If
            Next

        Catch ex As Exception

        End Try
        ' Runs after success or after a swallowed exception, so plotting is never left disabled.
        DisablePlotLayers = False
        PlotLayers(Nothing)
        ReplotLegend()
    End Sub

#End Region


#Region "Add New Things"

    Public Function AddNewFeatureLayerPromptName(Of T As Feature)(Optional rootFolderBeneathRM As String = "") As FeatureLayer
        ' InputBox returns an empty string on Cancel, which yields Nothing instead of a layer.
        Dim namestr As String = InputBox("Name?", "Name?", "New Layer")
        If String.IsNullOrEmpty(namestr) Then Return Nothing
        Return AddNewFeatureLayer(Of T)(namestr, False, rootFolderBeneathRM)
    End Function

    ''' <summary>
    ''' Creates a polygon layer with a unique shapefile path, labels features by Name, adds a Single
    ''' n_Value column, and starts editing. Adding it to the tree is left to the caller.
    ''' </summary>
    Public Function AddNewManningsLayer(Optional rootFolderBeneathRM As String = "") As FeatureLayer
        Dim namestr As String = InputBox("New Manning's n Value Layer", "Provide a name for the Manning's n Value Layer:", "Base n Values")
        If String.IsNullOrEmpty(namestr) Then Return Nothing
        Dim mLayer As New ManningsNPolygonLayer(namestr)

        mLayer.SourceFilename = SharedData.GetUniqueFilename(namestr, "shp", rootFolderBeneathRM)

        mLayer.SetLabelFeatures("Name")
        mLayer.AddAttributeColumn("n_Value", GetType(Single), Nothing, DataColumnViewState.FreeRange)

        mLayer.StartEditing()
        Return mLayer
    End Function

    ''' <summary>
    ''' Only Polygon, Polyline and Point map to layer classes; any other Feature type throws. The
    ''' returned layer is already editing but is not in the tree.
    ''' </summary>
    Public Function AddNewFeatureLayer(Of T As Feature)(name As String, addAutoNameColumn As Boolean, Optional rootFolderBeneathRM As String = "") As FeatureLayer
        Dim layer As FeatureLayer
        If GetType(T) Is GetType(Polygon) Then
            layer = New PolygonFeatureLayer(name)
        ElseIf GetType(T) Is GetType(Polyline) Then
            layer = New PolylineFeatureLayer(name)
        ElseIf GetType(T) Is GetType(Point) Then
            layer = New PointFeatureLayer(name)
        Else
            Throw New NotImplementedException
        End If
        ' The file name comes from the layer name with a shp extension, made unique under
        ' rootFolderBeneathRM.
        layer.SourceFilename = SharedData.GetUniqueFilename(name, "shp", rootFolderBeneathRM)

        If addAutoNameColumn Then
            layer.AddAutoNameColumn()
            layer.SetLabelFeatures("Name")
        End If

        layer.StartEditing()

        Return layer
    End Function

    Public Sub CreateNewTerrainLayer()

        EnsureProjection()
        'Calls the terrain creation dialog and will build terrain
        Dim TerrainCreationForm = New TerrainLayerCreate()
        ' Show is non-modal, so this returns while the dialog stays open; the land cover dialog
        ' below is modal instead.
        TerrainCreationForm.Show()
    End Sub

    Public Sub CreateNewLandCover(Optional startingFile As String = "")
        EnsureProjection()
        Dim CreateLC As New CreateLandCoverLayer(startingFile)
        CreateLC.ShowDialog()
    End Sub

    Public Sub AddExistingLandCover()

        ' The .hdf needs a .tif with the same base name beside it. For example, base.hdf needs
        ' base.tif, and the layer is named "base".
        Dim BrowseResult As String = Utility.Form.BrowseForFile("Land Cover Layer", "Manning's n (*.hdf)|*.hdf")

        If BrowseResult <> "" Then
            Dim HDFName As String = BrowseResult
            Dim TifName As String = Path.ChangeExtension(HDFName, "tif")
            If File.Exists(TifName) = False Then
                MessageBox.Show("Error - unable to find corresponding geo-tif file: '" & TifName & "'")
                Exit Sub
            End If
            Dim LC As New LandCover(Path.GetFileNameWithoutExtension(HDFName), TifName)
            MapLayersGroup.Nodes.Add(LC)
        End If

    End Sub

    Public Sub AddWebImageryLayer()
        Dim WMSForm = New GDALWMS()
        WMSForm.ShowDialog()
    End Sub

    ''' <summary>
    ''' Prompts only when no projection is set. Answering No, or closing the options dialog without
    ''' setting one, still lets the caller continue.
    ''' </summary>
    Public Sub EnsureProjection()

        If SharedData.SRSProjection Is Nothing Then
            If System.Windows.Forms.DialogResult.Yes = MessageBox.Show("It is recommended that the Project Spatial Reference System (SRS) be set before creating GIS data. Would you like to set the SRS now?" & vbCr & vbCr & "Click 'Yes' to jump to the dialog where the ESRI Projection file (*.prj) file is set, or 'no' to go directly to the terrain creation dialog.", "HEC-RAS Spatial Reference System", MessageBoxButtons.YesNo, MessageBoxIcon.Information) Then
                Dim PO As New MapperOptions(SharedData.RasMapper, MapperOptions.OptionCategory.ProjectGeneral)
                PO.ShowDialog()
            End If
        End If

    End Sub

#End Region

    Public Sub NotifyStartEditSession() Implements IRASMapper.NotifyStartEditSession
        RefreshActiveEditor()
        cmdSelect.Checked = True

        ' Animation and particle tracing are paused, so frames do not redraw over the map while
        ' features are edited.
        TryPauseAnimation()
        TryPauseParticleTracing()
    End Sub

    Public Sub NotifyStopEditSession() Implements IRASMapper.NotifyStopEditSession
        RefreshActiveEditor()
        cmdPan.Checked = True
        ' Replots after the session so the map shows the edited data.
        PlotLayers(Nothing)
    End Sub

    Private Sub RefreshActiveEditor()
        ' A selected node that is not a FeatureLayer yields Nothing, which clears the active
        ' editor.
        Dim layer As FeatureLayer = TryCast(tvw.SelectedNode, FeatureLayer)
        SetActiveEditor(layer?.FeatureEditor)
    End Sub

    Private Sub SetActiveEditor(editor As FeatureEditor)
        ' Selecting the same editor again changes nothing, but Nothing always passes. The old
        ' editor is told it is deactivated before the switch, and a new editor's layer and every
        ' node above it are checked so the edits are visible.
        If editor Is Nothing OrElse Not editor.Equals(_activeEditor) Then
            _activeEditor?.NotifyDeactivated()
            _activeEditor = editor
            _editToolbar.SetEditor(_activeEditor)
            If editor IsNot Nothing Then
                editor.NotifyActivated()
                editor.ActiveLayer.Checked = True
                CheckAllNodesAbove(editor.ActiveLayer)
            End If

            If _activeEditor Is Nothing Then
                ' The toolbar control is removed or added only when needed, so pic never holds it
                ' twice.
                If pic.Controls.Contains(_editToolbar.toolStripEdit) Then pic.Controls.Remove(_editToolbar.toolStripEdit)
                ActionModeUnset(ActionMode.EditorControlsEdit)
                ActionModeUnset(ActionMode.EditorControlsAddNew)
            Else
                If Not pic.Controls.Contains(_editToolbar.toolStripEdit) Then pic.Controls.Add(_editToolbar.toolStripEdit)
            End If
        End If
    End Sub


    '********************************************************************************
    '
    ' EDIT TOOBAR
    '
    '********************************************************************************


    ''' <summary>
    ''' Returns the edit toolbar
    ''' </summary>
    ''' <returns></returns>
    Public Function GetActiveEditorToolbar() As FeatureEditorToolbar Implements IRASMapper.GetActiveEditorToolbar
        Return _editToolbar
    End Function

    ''' <summary>
    ''' Returns all layers that are actively editing
    ''' </summary>
    ''' <returns></returns>
    Public Function FindAllActivelyEditingLayers() As List(Of Layer)
        ' Only the direct children of the geometry, feature and map layer groups are checked;
        ' terrains, results and nested nodes are not searched.
        Dim result As New List(Of Layer)
        For Each nd As Layer In GeometriesGroup.Nodes
            If nd IsNot Nothing AndAlso nd.IsEditingData Then result.Add(nd)
        Next

        For Each nd As Layer In FeaturesGroup.Nodes
            If nd IsNot Nothing AndAlso nd.IsEditingData Then result.Add(nd)
        Next
        For Each nd As Layer In MapLayersGroup.Nodes
            If nd IsNot Nothing AndAlso nd.IsEditingData Then result.Add(nd)
        Next
        Return result
    End Function

    Private Sub CoordinatesToClipboard(sender As Object, e As EventArgs)
        ' The clipboard receives the measure line's text form.
        Clipboard.SetText(_measurePolyline.ToTabSString)
    End Sub

    Private Sub AddMeasurePolylineToProfileLines(sender As Object, e As EventArgs)
        AddProfileLinePrompt(_measurePolyline, "")
    End Sub

    ''' <summary>
    ''' Computes a profile along the measure line for each checked terrain. Empty profiles are
    ''' skipped, so titles and series stay paired by index, and a plot opens only if at least one
    ''' profile has points.
    ''' </summary>
    Private Sub PlotSurfaceProfile(sender As Object, e As EventArgs)
        Dim titles As New List(Of String)
        Dim stationElevs As New List(Of Point2DCollection)
        For Each tnd As TerrainLayer In TerrainsGroup.FindAllTerrains
            If tnd.Checked Then
                Dim stationElev As Profile = tnd.ComputeProfile(_measurePolyline, 0.001F)
                ' The count is used as a Boolean, so any nonzero point count passes.
                If stationElev.Count Then
                    titles.Add(tnd.Name)
                    stationElevs.Add(stationElev)
                End If
            End If
        Next
        If stationElevs.Count Then
            Dim pf As New PlotTimeSeries("Terrain Profile Plot", Me)
            pf.SetMultiProfileSeries(titles, "Station", SharedData.LengthUnits, "Elevation", SharedData.LengthUnits, stationElevs, Nothing)
            pf.Show()
        End If
    End Sub

    ''' <summary>
    ''' NaN, the default, shows the pixel size; any other value shows a measured length instead.
    ''' </summary>
    Private Sub SetCursorPositionStatusBar(Optional length As Single = Single.NaN)
        Dim fmtStr As String = "0.00"
        'if we do not have a map loaded, we get a math error

        Dim distStr As String = ""
        If Single.IsNaN(length) Then
            Dim fm As Frame = OnscreenFrame()
            ' Without a raster, the distance text stays empty and only the coordinates show.
            If fm.RasterSet Then
                ' The format also applies to the cursor coordinates. With DeltaXY 1000 and a cell
                ' size of 2, the label reads "(1234.57, 98.10  1 pixel = 2.00" followed by the
                ' units; below 400 it uses four decimals.
                If ExtentUsed.DeltaXY < 400 Then fmtStr = "0.0000"
                distStr = "1 pixel = " & Format(fm.Raster.CellSize, fmtStr) & " " & SharedData.LengthUnits
            End If
        Else
            distStr = "Length = " & length.ToString() & " " & SharedData.LengthUnits
        End If

        lblMousePosition.Text = "(" & Format(_cursorPoint.X, fmtStr) & _
                           ", " & Format(_cursorPoint.Y, fmtStr) & _
                           "  " & distStr & ")"
    End Sub

End Class
