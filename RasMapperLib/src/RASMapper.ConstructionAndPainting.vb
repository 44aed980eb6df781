' Builds the main map form and draws its map with two Frame objects used as a double buffer. The
' constructor lays out the panels, wires toolbar, list and menu handlers, restores saved layout
' and adds the five top-level layer groups to the tree. PlotLayersInternal paints every checked
' tree layer into the offscreen frame, builds its second-level and overlay bitmaps, then swaps
' which frame is onscreen and invalidates the picture box. PaintPlot then composes that frame's
' snapshot with selections, hover highlights, the measuring line and overlays; while resizing,
' panning or wheel zooming it only stretches or shifts the last snapshot. Redraw requests are
' batched: tree nodes queue into a concurrent bag drained on Application.Idle, map replots restart
' a timer, and ConsolidatePlotLayers suppresses plotting across nested scopes.
Imports System.Drawing.Drawing2D
Imports System.ComponentModel
Imports System.Drawing.Imaging
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Configuration


Partial Public Class RASMapper
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Picks the displayed frame: True means _frame1 is onscreen and _frame2 is drawn into.
    ''' SwapDoubleBuffer flips it after each full plot.
    ''' </summary>
    Private _onscreenFrame As Boolean = True
    ''' <summary>
    ''' Set during PaintPlot when any active layer drew a hover highlight at the cursor.
    ''' </summary>
    Private _hightlightDrawn As Boolean = False
    ''' <summary>
    ''' While True, StretchCurrentBitmaps scales the existing bitmaps to the picture box instead of
    ''' drawing a full paint.
    ''' </summary>
    Private _formIsResizing As Boolean = False
    Private _mousewheelStretchRatio As Double = 1.0
    Private _closingProject As Boolean = False
    Private _wasParticleTracing As Boolean = False
    Private _measureCheat As Boolean = False
    Private _treeNodesToExpand As New Stack(Of TreeNode)()
    Private _insertHere As String = ""
    Private _ignoreNextTvwCheck As Boolean = False
    ''' <summary>
    ''' Layers whose tree node needs repainting. The bag is thread-safe so QueueRedrawTreeNode may
    ''' be called from any thread; RedrawModifiedNodes drains it on the UI idle event.
    ''' </summary>
    Private _nodesRequestingRedraw As New ConcurrentBag(Of Layer)()
    Private _graphicElements As New List(Of IGraphic)()
    ''' <summary>
    ''' Ticks to run the deferred replot; QueueReplot restarts it so a burst of requests produces
    ''' one plot.
    ''' </summary>
    Friend WithEvents tmrDelayedPlot As New System.Windows.Forms.Timer()
    Private _measurePoints As New PointMs()
    Private _refreshMeasureDrawLine As Boolean = False
    ''' <summary>
    ''' Sentinel for "no point", with Integer.MaxValue in both coordinates; _toolStart starts with
    ''' it.
    ''' </summary>
    Private _undefinedPoint As New System.Drawing.Point(Integer.MaxValue, Integer.MaxValue)
    ''' <summary>
    ''' Extent history for Zoom Previous. PlotLayersInternal pushes the current raster extent only
    ''' when it differs in XY from the top, so one plot never pushes a repeat.
    ''' </summary>
    Private _zoomPreviousStack As New Stack(Of Extent)()
    Private _zoomNextStack As New Stack(Of Extent)()
    Private _toolMode As ToolMode = ToolMode.Pan
    Private _actionMode As ActionMode = ActionMode.None
    Private _toolStart As System.Drawing.Point = _undefinedPoint
    ''' <summary>
    ''' Saved named views as name and extent pairs.
    ''' </summary>
    Private _views As New List(Of KeyValuePair(Of String, Extent))()
    Private _wasAnimating As Boolean = False
    Private _animationIsPlaying As Boolean = False
    Private _recordingVideo As Boolean = False
    Private _ffmpegEXE As String = "C:\Programs\ffmpeg\bin\ffmpeg.exe"
    Private _saveRecordedPNGTo As String = "C:\RASRecordedVideos\"
    Private _imgNum As Integer = 0
    ''' <summary>
    ''' Drawn in red at the lower left by PaintPlot when not empty. Each full plot clears it first
    ''' and sets it if base drawing throws.
    ''' </summary>
    Private _lowerLeftErrorMessage As String = ""
    Public OverlayBaseFont As New Font("Microsoft Sans Serif", 10.0F, FontStyle.Regular, GraphicsUnit.Point)
    ''' <summary>
    ''' The bold font is derived from the base font, so both share family and size.
    ''' </summary>
    Public OverlayBoldFont As New Font(OverlayBaseFont, FontStyle.Bold)
    Private _formClosed As Boolean = False
    Private _dpiAwareX As Integer = 0
    Private _dpiAwareY As Integer = 0
    Private _hotkeyLastPress As Date = DateTime.Now
    Private _rasmapFilenameLoaded As String = ""

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        'Pass handle of the form and the PictureBox control to the VB6 application so that it can enable closing, rendering and mouse events
        SharedData.TrySendMessageVB6("HWND" & vbCr & tbCOMMessengerVB6.Handle.ToString())
        'Hide the PictureBox control since it is only needed in VB6 to relay events to the .NET assembly
        tbCOMMessengerVB6.Visible = False

        'Add any initialization after the InitializeComponent() call.
        _frame1 = New Frame
        ' Both frames must exist before any paint, since OnscreenFrame and OffscreenFrame return
        ' one of them.
        _frame2 = New Frame

        ' Tree repainting stays suspended until EndUpdate, after the five group nodes have been
        ' added.
        tvw.BeginUpdate()

        ' ClientSize: under Mono a SplitterPanel's Width and Height read 0 until the form is shown.
        tvw.Width = splitHorizontal.Panel1.ClientSize.Width - tvw.Left
        tvw.Height = splitHorizontal.Panel1.ClientSize.Height - tvw.Top

        'Add event Delegates
        AddHandler Application.Idle, AddressOf RedrawModifiedNodes

        ' Owner-draw mode means the tab headers are painted by the form's DrawItem handling, not
        ' by the control.
        tbOptions.DrawMode = TabDrawMode.OwnerDrawFixed

        tbOptions.Top = 0
        tbOptions.Left = tvw.Left
        tbOptions.Width = tvw.Width
        ' Leaves room below the tabs for the mouse position label plus three 3-pixel gaps.
        tbOptions.Height = splitHorizontal.Panel2.ClientSize.Height - lblMousePosition.Height - 3 - 3 - 3

        lstStatus.Left = 0
        lstStatus.Top = 0
        ' The four lists fill the first tab page. The views and profile-line lists are narrowed by
        ' their add button's width plus 12 pixels so the button fits beside them.
        lstStatus.Width = tbOptions.TabPages.Item(0).Width - 2
        lstStatus.Height = tbOptions.TabPages.Item(0).Height - 3

        lstViews.Left = 0
        lstViews.Top = 0
        lstViews.Width = tbOptions.TabPages.Item(0).Width - btnAddView.Width - 12
        lstViews.Height = tbOptions.TabPages.Item(0).Height - 3

        lstProfileLines.Left = 0
        lstProfileLines.Top = 0
        lstProfileLines.Width = tbOptions.TabPages.Item(0).Width - btnAddProfileLine.Width - 12
        lstProfileLines.Height = tbOptions.TabPages.Item(0).Height - 3

        lbFeatureNames.Left = 0
        lbFeatureNames.Top = 0
        lbFeatureNames.Width = tbOptions.TabPages.Item(0).Width - 2
        lbFeatureNames.Height = tbOptions.TabPages.Item(0).Height - 3

        ' Variable-height owner drawing lets long status messages wrap. MeasureItem measures each
        ' item's text at the list width, and DrawItem draws the text into those bounds.
        lstStatus.DrawMode = DrawMode.OwnerDrawVariable
        AddHandler lstStatus.MeasureItem, Sub(ByVal o As Object, ByVal e As System.Windows.Forms.MeasureItemEventArgs)
                                              e.ItemHeight = CInt(e.Graphics.MeasureString(lstStatus.Items(e.Index).ToString, lstStatus.Font, lstStatus.Width).Height)
                                          End Sub
        AddHandler lstStatus.DrawItem, Sub(ByVal o As Object, ByVal e As System.Windows.Forms.DrawItemEventArgs)
                                           e.DrawBackground()
                                           e.DrawFocusRectangle()
                                           ' DrawItem can be raised with Index -1, for example on
                                           ' an empty list, so text is drawn only for a real item.
                                           If e.Index >= 0 Then
                                               Using br As New SolidBrush(e.ForeColor)
                                                   e.Graphics.DrawString(lstStatus.Items(e.Index).ToString, e.Font, br, e.Bounds)
                                               End Using
                                           End If
                                       End Sub

        ' The profile-line and feature-name lists each get their own context menu, with an Opening
        ' handler attached.
        Dim lstProfileLinesCMS As New System.Windows.Forms.ContextMenuStrip
        lstProfileLines.ContextMenuStrip = lstProfileLinesCMS
        AddHandler lstProfileLinesCMS.Opening, AddressOf lstProfileLines_CMS_Opening

        Dim lbFeatureNamesCMS As New System.Windows.Forms.ContextMenuStrip
        lbFeatureNames.ContextMenuStrip = lbFeatureNamesCMS
        AddHandler lbFeatureNamesCMS.Opening, AddressOf lbFeatureNames_CMS_Open

        _profileLines = New PolylineFeatureLayer

        ' The profile line layer gets an automatic name column as soon as it is created.
        _profileLines.AddAutoNameColumn()

        AddHandler lstProfileLinesCMS.Items.Add("Import").Click, Sub(ob, ev) MessageBox.Show("Import")

        _editToolbar = New FeatureEditorToolbar(Nothing)

        _editToolbar.toolStripEdit.Dock = DockStyle.None
        _editToolbar.btnEditFeature.Checked = True
        ' Graphics for the map picture box, kept in _gfx.
        _gfx = pic.CreateGraphics

        'Error handling for corrupt settings file
        Try
            ' Opening the per-user configuration parses the settings file, so a corrupt file fails
            ' here with ConfigurationErrorsException before My.Settings is read below. If the
            ' named file exists it is deleted and construction goes on. If it cannot be found, the
            ' user is told and the exception is rethrown, which ends construction.
            ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.PerUserRoamingAndLocal)
        Catch ex As ConfigurationErrorsException
            Dim configFile = ex.Filename
            If System.IO.File.Exists(configFile) Then
                File.Delete(configFile)
            Else
                MessageBox.Show("RASMapper has encountered an irrecoverable error that is likely due to a corrupt settings file. ")
                Throw
            End If
        End Try


        ' Restores the saved position and size, then maximizes if the window was saved as
        ' fullscreen.
        Utility.Form.PositionForm(Me, My.Settings.RasMapperPosition, My.Settings.RasMapperSize)
        If My.Settings.RasMapperIsFullscreen Then
            Me.WindowState = FormWindowState.Maximized
        End If

        ' Select, Pan, Zoom In and Measure are mode tools sharing Toolbar_CheckedChanged. The
        ' zoom-full, halve, double, previous, next and render-mode buttons only get their
        ' properties here.
        SetButtonToolProperties(cmdSelect, "Select features")
        AddHandler cmdSelect.CheckedChanged, AddressOf Toolbar_CheckedChanged

        SetButtonToolProperties(cmdPan, "Pan")
        AddHandler cmdPan.CheckedChanged, AddressOf Toolbar_CheckedChanged

        SetButtonToolProperties(cmdZoomFull, "Reset view to full data extent")

        SetButtonToolProperties(cmdZoomIn, "Select region to zoom into")
        AddHandler cmdZoomIn.CheckedChanged, AddressOf Toolbar_CheckedChanged

        SetButtonToolProperties(cmdZoomHalve, "Zoom in to half the current extents")

        SetButtonToolProperties(cmdZoomDouble, "Zoom out to double current extents")

        SetButtonToolProperties(cmdZoomPrevious, "Zoom to previous extent")
        SetButtonToolProperties(cmdZoomNext, "Zoom to next extent")

        SetButtonToolProperties(btnRenderMode, "Change Render Mode")

        SetButtonToolProperties(cmdMeasure, "Measure distance")
        AddHandler cmdMeasure.CheckedChanged, AddressOf Toolbar_CheckedChanged

        'restore left panel width, but not if it's too big, or too small
        Dim slider = My.Settings.RasMapperSlider
        ' The saved left panel width is kept only between 50 pixels and 80% of the client width.
        ' With a client width of 1000, up to 800 is accepted, so a saved 900 becomes 300.
        ' RASMapper_Load repeats this check against the client size at load.
        If slider < 50 Or slider > ClientRectangle.Width * 0.8 Then
            slider = 300
        End If
        _splitVertical.SplitterDistance = slider

        ' Status list menu with Copy and Clear items.
        Dim statusContextMenu = New System.Windows.Forms.ContextMenuStrip()
        lstStatus.ContextMenuStrip = statusContextMenu
        AddHandler statusContextMenu.Items.Add("Copy").Click, Sub(ob, ev) CopyStatus()
        AddHandler statusContextMenu.Items.Add("Clear").Click, Sub(ob, ev) ClearStatus()


        ' The groups are added in this order. PlotTreeNodes walks a collection from last to first,
        ' so terrains are painted first, at the bottom, and features last, on top.
        _featuresGroup = New FeaturesGroup
        _geometriesGroup = New GeometriesGroup
        _resultsGroup = New ResultsGroup
        _mapLayersGroup = New MapLayersGroup
        _terrainsGroup = New TerrainsGroup

        tvw.Nodes.Add(_featuresGroup)
        tvw.Nodes.Add(_geometriesGroup)
        tvw.Nodes.Add(_resultsGroup)
        tvw.Nodes.Add(_mapLayersGroup)
        tvw.Nodes.Add(_terrainsGroup)
        tvw.EndUpdate()

        ' Velocity controller used below for static arrows and animation state.
        _vel = New VelocityController

        ' Animation runs on a background worker through these two handlers.
        _bwAnimation = New BackgroundWorker
        AddHandler _bwAnimation.DoWork, AddressOf _bwAnimation_DoWork
        AddHandler _bwAnimation.RunWorkerCompleted, AddressOf _bwAnimation_Completed
        SetPlayButtonImage(True)

        ' Pan is the starting tool, matching _toolMode's initial value.
        cmdPan.Checked = True
        ' The picture box is sized from the form: height less 70 pixels, width less the splitter
        ' distance and 25 pixels.
        pic.Height = Me.Height - pic.Top - 70
        pic.Width = Me.Width - _splitVertical.SplitterDistance - 25

        ' Debug mode adds the timing, coordinate conversion and recording items to the Tools menu.
        ' Otherwise the feature names tab and the WPF settings item are hidden.
        If SharedData.DebugMode Then
            ToolsToolStripMenuItem.DropDownItems.Add("Timing Information", Nothing, Sub(ob, ev)
                                                                                        _timingPopup = New TimingInformation(Me)
                                                                                        _timingPopup.Show()
                                                                                    End Sub)

            ToolsToolStripMenuItem.DropDownItems.Add("Convert GIS Coordinates", Nothing, Sub(ob, ev)
                                                                                             Dim frm = New ConvertCoordinates
                                                                                             frm.Show()
                                                                                         End Sub)
            ToolsToolStripMenuItem.DropDownItems.Add("Start/Stop Recording", Nothing, Sub(ob, ev)
                                                                                          ' A single menu item toggles between starting and
                                                                                          ' stopping recording, based on _recordingVideo.
                                                                                          If _recordingVideo Then
                                                                                              StopRecordingVideo()
                                                                                          Else
                                                                                              StartRecordingVideo()
                                                                                          End If
                                                                                      End Sub)

        Else
            tbFeatureNames.Visible = False
            WPFSettingsToolStripMenuItem.Visible = False
        End If

        Dim iArr(1) As Integer
        Parallel.For(0, iArr.Length, Sub(i) iArr(i) = i Mod 1000000)
        SharedData.ZTrashValue = iArr.FirstOrDefault

        ' The form registers itself as the shared instance only after everything above is built.
        SharedData.RasMapper = Me
    End Sub

    Public Sub New(rasmapFile As String)
        ' Runs the full constructor first, then loads the file through SharedData.RasMapperCom
        ' only if it exists. A missing path leaves the map empty without a message.
        Me.New()
        If File.Exists(rasmapFile) Then
            SharedData.RasMapperCom.LoadRasMap(rasmapFile, "")
        End If
    End Sub

    Private Sub RASMapper_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        ' Same 50-pixel to 80% bounds check as in the constructor, against the client size at
        ' load.
        Dim slider = My.Settings.RasMapperSlider
        If slider < 50 Or slider > ClientRectangle.Width * 0.8 Then
            slider = 300
        End If
        _splitVertical.SplitterDistance = slider

        Dim treeSplit = My.Settings.RasMapperTreeSplit
        ' The saved tree splitter is used only if it is positive and less than the panel height.
        ' Otherwise it is 80% of the space below the tree's top; for a height of 500 and tvw.Top
        ' of 20, that gives 384.
        If treeSplit > 0 AndAlso treeSplit < splitHorizontal.Height Then
            splitHorizontal.SplitterDistance = treeSplit
        Else
            splitHorizontal.SplitterDistance = CInt(0.8 * (splitHorizontal.Height - tvw.Top))
        End If

    End Sub

    Private Sub PlotLayersInternal()
        ' Returns at once while plotting is disabled, for example inside a ConsolidatePlotLayers
        ' scope.
        If DisablePlotLayers Then
            Return
        End If

        _lowerLeftErrorMessage = ""

        'Figure out the requested extent
        Dim raster = Me.Raster
        ' The current extent is recorded only for a raster with positive rows and columns.
        ' Recording it enables the Previous button.
        If raster IsNot Nothing AndAlso raster.Rows > 0 AndAlso raster.Cols > 0 Then
            Dim extentCur = raster.ComputeExtent
            If _zoomPreviousStack.Count = 0 Then
                _zoomPreviousStack.Push(extentCur)
            ElseIf Not _zoomPreviousStack.Peek.EqualXY(extentCur) Then
                _zoomPreviousStack.Push(extentCur)
            End If
            cmdZoomPrevious.Enabled = True
        End If

        ' The drawing raster has one cell per picture pixel, rows by height and columns by width.
        Dim isotropicRaster = GetIsotropicRaster()

        ' The offscreen frame takes the new raster, so the onscreen frame keeps showing until the
        ' swap below.
        Dim frame = EnsureOffscreenFrame(isotropicRaster)

        Dim sw = Stopwatch.StartNew()

        Using g = Graphics.FromImage(frame.BitmapBase)
            ' The base bitmap is cleared to white and the layers are painted onto it.
            g.Clear(Color.White)
            Try
                Dim lytiTree = New TimingInformation.Layer("Root")
                Dim swUserLayers = Stopwatch.StartNew()

                ' Map layers marked PaintAtBottomHack that are checked all the way up are painted
                ' first, below everything in tree order. They are recorded so PlotTreeNodes does
                ' not paint them twice.
                _alreadyPainted = New List(Of Layer)

                For Each l In Me.MapLayersGroup.FindAllLayers
                    If l.PaintAtBottomHack AndAlso l.CheckedAllTheWayUp Then

                        l.PlotLayer(frame.Plot, g)
                        _alreadyPainted.Add(l)
                    End If
                Next
                ' The timing tree collects elapsed milliseconds per checked node during the walk.
                PlotTreeNodes(tvw.Nodes, frame.Plot, g, lytiTree)
                swUserLayers.Stop()
                lytiTree.SetElapsedTime(swUserLayers.ElapsedMilliseconds)

                ' Timing is pushed to the popup only while it is open.
                If _timingPopup IsNot Nothing AndAlso Not _timingPopup.IsClosed Then
                    _timingPopup.UpdateTimingInformation(lytiTree)
                End If

                ' Static velocity arrows are drawn over all layers, when enabled.
                If ShouldComputeStaticBitmap() Then
                    Dim bmpStaticArrows = _vel.GetStaticArrowBitmap(isotropicRaster)
                    If bmpStaticArrows IsNot Nothing Then
                        g.DrawImageUnscaled(bmpStaticArrows, 0, 0)
                    End If
                End If
            Catch ex As Exception
                ' A failure stops the rest of the base drawing, but the frame is still finished
                ' and swapped. The message shows at the lower left.
                _lowerLeftErrorMessage = "Error: " & ex.Message
            End Try
        End Using


        If _vel.IsAnimating Then
            _vel.RefreshParams()
        End If

        'we are about to replace pending graphic elements, clear the old stuff
        ClearGraphicElements()

        'and finally the 2nd level buffer and the overlay
        Compute2ndLevelBitmap(frame)
        ComputeOverlayBitmap(frame)

        ' Marks the snapshot stale; PaintPlot calls EnsureSnapshotValid before drawing it.
        frame.InvalidateSnapshot()

        ' The swap comes only after all bitmaps are built, so the onscreen frame is never
        ' half-drawn. Invalidate then makes PaintPlot show the new frame.
        SwapDoubleBuffer()
        pic.Invalidate()
        sw.Stop()

    End Sub

    Public Sub SetLowerErrorMessageOverlay(err As String)
        ' Shows the message without replotting; the next full plot clears it.
        _lowerLeftErrorMessage = err
        pic.Invalidate()
    End Sub

    ''' <summary>
    '''Worker sub to paint the back buffer to the screen
    '''</summary>
    ''' <param name="g">Graphics object of this form</param>
    Private Sub PaintPlot(g As System.Drawing.Graphics)

        Dim frame As Frame = Nothing
        ' Nothing is painted while the frame lacks size or a raster, or the picture has zero size.
        If Not IsOnscreenFrameValid(frame) Then
            Return
        End If
        Dim raster = frame.Raster
        Dim plot = frame.Plot
        frame.EnsureSnapshotValid()
        Try
            ' During resize, pan or wheel zoom, the stretched or shifted image is the whole paint.
            If StretchCurrentBitmaps(frame, g) Then
                Return
            End If

            'Test for bounds
            Dim cursorInBounds As Boolean = False
            ' Cursor in picture-box coordinates; cursorInBounds says whether it lies inside the
            ' picture.
            Dim p As System.Drawing.Point = CursorRelativePosition(pic, cursorInBounds)

            'Get the basic map stuff from the part not animated
            g.DrawImageUnscaled(frame.BitmapSnapshot, 0, 0)

            If _recordingVideo Then
                ' Recording saves the frame's base bitmap on each paint, not the composed image
                ' drawn here.
                SaveNextFrame(frame.BitmapBase)
            End If

            ' Checked nodes under the selected node, reversed. Each feature layer draws its
            ' selection, except the edited layer, which is drawn later by the editor.
            Dim allActiveLayers = GetCheckedSubNodes(tvw.SelectedNode)
            allActiveLayers.Reverse()

            Dim editLayer = If(IsEditing, Editor.ActiveLayer, Nothing)
            For Each node In allActiveLayers
                If node IsNot Nothing AndAlso TypeOf node Is FeatureLayer AndAlso node IsNot editLayer Then
                    DirectCast(node, FeatureLayer).PlotSelectedFeatures(plot, g)
                End If
            Next

            'Highest priority: draw the measuring line
            If _measurePoints.Count > 0 Then
                ' Rubber band from the last measure point to the cursor. Map coordinates are
                ' turned into pixel column and row through the frame's raster.
                Dim pm = _measurePoints.Last
                Dim col1 = raster.Col(pm.X)
                Dim row1 = raster.Row(pm.Y)
                g.DrawLine(SharedData.DrawLinePen, col1, row1, p.X, p.Y)
            End If


            _hightlightDrawn = False
            ' Hover highlighting runs only while the cursor is inside the picture. Each layer may
            ' draw a highlight and add to balloonMsg, and the balloon is shown only when not
            ' editing.
            If cursorInBounds Then

                Dim balloonMsg As String = ""

                For Each node In allActiveLayers
                    If TypeOf node Is Layer Then
                        Dim lyr = TryCast(node, Layer)
                        If lyr IsNot Nothing Then
                            _hightlightDrawn = _hightlightDrawn Or lyr.HighlightPaint(plot, g, p.Y, p.X, _cursorPoint, HitTestTolerance, balloonMsg)
                        End If
                    End If
                Next
                If Not IsEditing AndAlso balloonMsg <> "" Then
                    Layer.DrawBalloonText(g, p.Y, p.X, balloonMsg)
                End If

            End If

            'Draw the selection to the back buffer
            If IsEditing Then
                ' The edited layer's selection and the editor overlay come after the other layers,
                ' so they sit on top.
                Editor.ActiveLayer.PlotSelectedFeatures(plot, g)
                Editor.RenderOverlay(plot, g)
            End If

            'Draw the selection box used in zooming, selection, etc..
            If _selectionBox <> EmptyBox Then
                ' Selection mode uses the selected-feature styling and a label with the selected
                ' node's name above the box. Other modes, such as zooming, use the zoom styling.
                If ActionModeHas(ActionMode.Selection) Then
                    g.FillRectangle(SharedData.SelectedPolyFillBrush, _selectionBox)
                    g.DrawRectangle(SharedData.SelectedPen, _selectionBox)
                Else
                    g.FillRectangle(SharedData.ZoomFill, _selectionBox)
                    g.DrawRectangle(SharedData.ZoomPen, _selectionBox)
                End If

                If ActionModeHas(ActionMode.Selection) Then
                    Dim lblTxt As String = tvw.SelectedNode.Name & " layer"
                    Dim sz As SizeF = g.MeasureString(lblTxt, Me.Font)
                    g.FillRectangle(_labelBrush, New Rectangle(_selectionBox.Left, CInt(_selectionBox.Top - sz.Height - 2), CInt(sz.Width), CInt(sz.Height)))
                    g.DrawString(lblTxt, Me.Font, Brushes.Black, _selectionBox.Left, _selectionBox.Top - sz.Height - 2)
                End If
            End If

            If String.IsNullOrEmpty(_lowerLeftErrorMessage) = False Then
                ' The lower-left message sits 5 pixels up from the bottom edge with 7-pixel
                ' padding.
                DrawStandardTextOverlay(g, frame.BitmapSnapshot, _lowerLeftErrorMessage, RenderPosition.BottomLeft, 0, -5, 0, 0, 7, 7, SharedData.ItalicFont, Brushes.Red)
            End If


            'Add overlay stuff at priority
            g.DrawImageUnscaled(frame.BitmapOverlay, 0, 0)


        Catch ex As Exception
            ' Paint errors are shown as overlay text instead of leaving the paint handler.
            DrawStandardTextOverlay(g, frame.BitmapSnapshot, "Error: " & ex.Message, RenderPosition.BottomLeft, 0, -5, 0, 0, 7, 7, SharedData.ItalicFont, Brushes.Red)
        End Try
    End Sub


    ''' <summary>
    ''' Returns True when a cheap redraw replaces the full paint. On resize, the base, second-level
    ''' and overlay bitmaps are scaled to the picture size.
    ''' </summary>
    Private Function StretchCurrentBitmaps(frame As Frame, g As Graphics) As Boolean
        If _formIsResizing Then
            g.DrawImage(frame.BitmapBase, 0, 0, pic.Width, pic.Height)
            g.DrawImage(frame.Bitmap2ndLevel, 0, 0, pic.Width, pic.Height)
            g.DrawImage(frame.BitmapOverlay, 0, 0, pic.Width, pic.Height)
            Return True

        ElseIf frame.IsPanning Then
            ' Panning draws the snapshot shifted by the render offset. The profile, legend and
            ' selection overlays are given the negated offset.
            Dim dx = frame.RenderDX
            Dim dy = frame.RenderDY
            g.DrawImageUnscaled(frame.BitmapSnapshot, dx, dy)

            DrawStandardProfileOverlay(g, frame.BitmapSnapshot, RenderPosition.TopRight, -2, 0, 0 - dx, 0 - dy)
            DrawStandardLegendOverlay(g, frame.BitmapSnapshot, RenderPosition.BottomRight, -2, -2, 0 - dx, 0 - dy)
            DrawStandardSelectionOverlay(g, frame.BitmapSnapshot, RenderPosition.TopDeadCenter, -2, 0, 0 - dx, 0 - dy)

            Return True
        ElseIf frame.IsWheeling Then
            ' Wheel zooming copies the source rectangle of the snapshot into the destination
            ' rectangle, which scales it. The overlays get no offset.
            Dim src = frame.SourceRectangle
            Dim dest = frame.DestRectangle
            g.DrawImage(frame.BitmapSnapshot, dest, src.Left, src.Top, src.Width, src.Height, GraphicsUnit.Pixel)
            DrawStandardProfileOverlay(g, frame.BitmapSnapshot, RenderPosition.TopRight, -2, 0, 0, 0)
            DrawStandardLegendOverlay(g, frame.BitmapSnapshot, RenderPosition.BottomRight, -2, -2, 0, 0)
            DrawStandardSelectionOverlay(g, frame.BitmapSnapshot, RenderPosition.TopDeadCenter, -2, 0, 0, 0)


            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Same reverse-order checked walk as PlotTreeNodes, over an IList. It does not check
    ''' _alreadyPainted or PlotChildrenOverride, and it recurses through PlotTreeNodes.
    ''' </summary>
    Private Sub PlotNodes(nodes As IList(Of TreeNode), plot As Plot, g As Graphics, lyrTimeInfo As TimingInformation.Layer)
        For i = nodes.Count - 1 To 0 Step -1
            Dim node = nodes(i)
            'Plot it
            If node.Checked Then
                Dim lytSW = Stopwatch.StartNew
                Dim timeLayer = New TimingInformation.Layer(node.Name)

                ' The layer being edited is skipped here.
                If Not IsEditing OrElse Editor.ActiveLayer IsNot node Then 'if editing use different code
                    If TypeOf node Is Layer Then
                        TryCatchLayerPlot(DirectCast(node, Layer), plot, g)
                    End If
                End If

                'Recursive sub call
                If node.Nodes.Count <> 0 Then
                    PlotTreeNodes(node.Nodes, plot, g, timeLayer)
                End If


                ' A node's time includes its children, since the stopwatch starts before the
                ' recursion.
                timeLayer.SetElapsedTime(lytSW.ElapsedMilliseconds)
                lyrTimeInfo.Children.Add(timeLayer)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Walks from last to first, so nodes lower in the tree are painted first and end up
    ''' underneath. An unchecked node skips its whole subtree, and each checked node adds a timing
    ''' child to lyrTimeInfo.
    ''' </summary>
    Private Sub PlotTreeNodes(nodes As TreeNodeCollection, plot As Plot, g As Graphics, lyrTimeInfo As TimingInformation.Layer)
        For i = nodes.Count - 1 To 0 Step -1
            Dim node = nodes(i)
            'Plot it
            If node.Checked Then
                Dim lytSW = Stopwatch.StartNew
                Dim timeLayer = New TimingInformation.Layer(node.Name)

                If Not IsEditing OrElse Editor.ActiveLayer IsNot node Then 'if editing use different code
                    If TypeOf node Is Layer Then
                        Dim lyr = DirectCast(node, Layer)
                        ' Layers already painted at the bottom by PlotLayersInternal are skipped.
                        If _alreadyPainted Is Nothing OrElse Not _alreadyPainted.Contains(lyr) Then TryCatchLayerPlot(lyr, plot, g)
                    End If
                End If

                'Recursive sub call
                If node.Nodes.Count > 0 Then
                    ' When a layer's PlotChildrenOverride returns True, its children are not
                    ' walked here.
                    If Not (TypeOf node Is Layer AndAlso DirectCast(node, Layer).PlotChildrenOverride(plot, g)) Then
                        PlotTreeNodes(node.Nodes, plot, g, timeLayer)
                    End If
                End If


                timeLayer.SetElapsedTime(lytSW.ElapsedMilliseconds)
                lyrTimeInfo.Children.Add(timeLayer)
            End If
        Next

        'If we came here from the root node, draw the currently edited layer,
        'which by spec is above everything else
        If nodes Is tvw.Nodes AndAlso IsEditing Then
            ' Only on the root call is the edited layer painted, after everything else.
            TryCatchLayerPlot(Editor.ActiveLayer, plot, g)
        End If
    End Sub

    ''' <summary>
    ''' A null layer is ignored. A layer that throws keeps the error text, with any inner exception
    ''' message appended, in ErrorMessage, and the walk goes on with the other layers.
    ''' </summary>
    Private Sub TryCatchLayerPlot(lyr As Layer, plot As Plot, g As Graphics)
        If lyr Is Nothing Then
            Return
        End If

        Try
            lyr.PlotLayer(plot, g)
        Catch ex As Exception
            Dim msg = "Error: " & ex.Message
            If ex.InnerException IsNot Nothing Then msg &= " - " & ex.InnerException.Message
            lyr.ErrorMessage = msg
        End Try
    End Sub

    Private Function GetIsotropicRaster() As RasterM
        ' The desired extent is made valid, then fitted by IsotropicExtent to the picture's height
        ' and width.
        EnsureExtentDesiredValid()
        Dim isotropicExtent = ExtentDesired.IsotropicExtent(pic.Height, pic.Width)
        Return New RasterM(pic.Height, pic.Width, isotropicExtent)
    End Function

    ''' <summary>
    ''' Runs on Application.Idle. Distinct makes a layer queued several times redraw only once, and
    ''' the bag is replaced with an empty one before the queued layers are drawn.
    ''' </summary>
    Private Sub RedrawModifiedNodes(o As Object, e As EventArgs)
        If _nodesRequestingRedraw IsNot Nothing AndAlso Not _nodesRequestingRedraw.IsEmpty Then
            ' The atomic swap puts layers queued during this drawing into the new bag, to be drawn
            ' on a later idle. Null entries are skipped, and DrawNode gets no Graphics.
            Dim pending = System.Threading.Interlocked.Exchange(_nodesRequestingRedraw, New ConcurrentBag(Of Layer))
            For Each lyr In pending.Distinct
                If lyr IsNot Nothing Then
                    lyr.DrawNode(Nothing)
                End If
            Next
        End If

    End Sub

    Public Sub QueueRedrawTreeNode(node As Layer)
        ' May be called from any thread; the node repaints at the next idle.
        _nodesRequestingRedraw.Add(node)
    End Sub
    ''' <summary>
    ''' Asks for a redraw after the usual delay. Calls that come in quick succession restart the
    ''' wait, so the map is drawn once after the last of them.
    ''' </summary>
    Public Sub QueueReplot()
        ' Returns early once the timer is gone.
        If tmrDelayedPlot Is Nothing Then Return
        tmrDelayedPlot.Stop()
        ' The interval is set on each call, so a changed RedrawDelayMS takes effect on the next
        ' wait.
        tmrDelayedPlot.Interval = RedrawDelayMS
        tmrDelayedPlot.Start()
    End Sub

    ''' <summary>
    ''' Nesting depth of open consolidation scopes.
    ''' </summary>
    Private _plotLayerConsolidations As Integer
    ''' <summary>
    ''' DisablePlotLayers before the outermost scope opened; restored when it closes.
    ''' </summary>
    Private _disablePlotLayersBeforeConsolidation As Boolean

    ''' <summary>
    ''' True starts a scope in which the map is not redrawn while many layers change; False ends
    ''' it. Scopes nest, and the end of the outermost one redraws the map once.
    ''' </summary>
    Public Sub ConsolidatePlotLayers(consolidate As Boolean)
        ' Example: two True calls raise the count to 2, but only the first saves and disables
        ' plotting. The second False call restores the saved state and plots if plotting is
        ' enabled. A False call at depth 0 is ignored.
        If consolidate Then
            _plotLayerConsolidations += 1
            If _plotLayerConsolidations > 1 Then Return
            _disablePlotLayersBeforeConsolidation = DisablePlotLayers
            DisablePlotLayers = True
        Else
            If _plotLayerConsolidations = 0 Then Return
            _plotLayerConsolidations -= 1
            If _plotLayerConsolidations > 0 Then Return
            DisablePlotLayers = _disablePlotLayersBeforeConsolidation
            If Not DisablePlotLayers Then PlotLayers()
        End If
    End Sub

    ''' <summary>Shows text beside a point of the map (pixels of the map picture) for the given time.</summary>
    Public Sub DisplayToolTipAtLocation(location As System.Drawing.Point, text As String, durationMS As Integer)
        toolTip.Show(text, pic, location, durationMS)
    End Sub

    Public Sub RedrawAllTreeNodes()
        ' One Graphics from the tree serves all five groups and is disposed at the end.
        Using g = tvw.CreateGraphics
        Me.FeaturesGroup.DrawNode(g)
        Me.FeaturesGroup.DrawChildrenNodes(g)

        Me.GeometriesGroup.DrawNode(g)
        Me.GeometriesGroup.DrawChildrenNodes(g)

        Me.ResultsGroup.DrawNode(g)
        Me.ResultsGroup.DrawChildrenNodes(g)

        Me.MapLayersGroup.DrawNode(g)
        Me.MapLayersGroup.DrawChildrenNodes(g)

        Me.TerrainsGroup.DrawNode(g)
        Me.TerrainsGroup.DrawChildrenNodes(g)
        End Using
    End Sub


    ''' <summary>
    ''' Method to decide whether to compute the static arrow bitmap
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ShouldComputeStaticBitmap() As Boolean
        ' Static arrows are drawn only when the checkbox is enabled and checked and the velocity
        ' layer exists and is checked through all its ancestors.
        Return ckbStaticArrow.Enabled AndAlso
               ckbStaticArrow.Checked AndAlso
               _vel.ActiveLayer IsNot Nothing AndAlso
               _vel.ActiveLayer.CheckedAllTheWayUp
    End Function

    Public Function IsOnscreenFrameValid(ByRef frame As Frame) As Boolean
        ' frame is set to the onscreen frame even when False is returned.
        frame = OnscreenFrame()
        If frame Is Nothing OrElse frame.Width <= 0 OrElse frame.Height <= 0 OrElse Not frame.RasterSet OrElse pic Is Nothing OrElse pic.Width <= 0 OrElse pic.Height <= 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    Public Function OnscreenFrame() As Frame
        If _onscreenFrame Then Return _frame1
        Return _frame2
    End Function

    Private Function OffscreenFrame() As Frame
        If _onscreenFrame Then Return _frame2
        Return _frame1
    End Function

    ''' <summary>
    ''' Assigns the given raster to the offscreen frame and returns that frame
    ''' </summary>
    Private Function EnsureOffscreenFrame(raster As RasterM) As Frame
        ' The offscreen frame is never shown while being drawn; it becomes onscreen only after
        ' SwapDoubleBuffer.
        Dim frame = OffscreenFrame()
        frame.Assign(raster)

        Return frame
    End Function

    Private Sub SwapDoubleBuffer()
        ' Called once per full plot, after the offscreen frame is complete.
        _onscreenFrame = Not _onscreenFrame
    End Sub

    Private Function CursorRelativePosition(relativeTo As Control, Optional ByRef isInControlBounds As Boolean = False) As System.Drawing.Point
        ' The point is returned even when outside the control, where it may be negative or beyond
        ' its size.
        Dim p = relativeTo.PointToClient(Cursor.Position)
        If relativeTo.ClientRectangle.Contains(p) Then
            isInControlBounds = True
        Else
            isInControlBounds = False
        End If
        Return p
    End Function

End Class
