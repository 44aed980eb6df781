Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.Collections.Concurrent
Imports System.Data.Odbc
Imports System.IO

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
<System.Runtime.InteropServices.ComVisible(False)>
Partial Class RASMapper
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' Managed components are released only on an explicit Dispose call, not from the
            ' finalizer path. The container stays Nothing when the form holds no designer
            ' components, so the check avoids a null reference.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' The Finally makes the base Form release its window handle and controls even if
            ' disposing the component container throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets handlers bind through Handles clauses. Assigning a different control to one
    ''' of these fields moves those handlers to the new control.
    ''' </summary>
    Friend WithEvents MenuStripRAS As System.Windows.Forms.MenuStrip
    Friend WithEvents FileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripMenuExit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuOpen As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents HelpToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RASMapperHelpToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents AboutToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents NewTerrainToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ProjectionFileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents NLDToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents WMSToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ResultsMappingToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents NewLandCoverToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuNewMapLayers As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents pnlNavigation As System.Windows.Forms.Panel
    Friend WithEvents cmdZoomDouble As Button
    Friend WithEvents cmdZoomHalve As Button
    Friend WithEvents cmdZoomFull As Button
    Friend WithEvents cmdZoomIn As RadioButton
    Friend WithEvents cmdPan As RadioButton
    Friend WithEvents cmdSelect As RadioButton
    Friend WithEvents cmdMeasure As RadioButton
    Friend WithEvents cmdZoomNext As Button
    Friend WithEvents cmdZoomPrevious As Button
    Friend WithEvents toolTip As ToolTip
    Friend WithEvents splitVertical As SplitContainer
    Friend WithEvents pic As PictureBox
    Friend WithEvents splitHorizontal As SplitContainer
    Friend WithEvents lblSelectedNode As Label
    Friend WithEvents lblMousePosition As Label
    Friend WithEvents lstStatus As ListBox
    Friend WithEvents tvw As TreeViewDoubleClick
    Friend WithEvents pnlVelocity As Panel
    Friend WithEvents btnVelocitySettings As Button
    Friend WithEvents pnlAnimate As Panel
    Friend WithEvents ckbParticleTracer As CheckBox
    Friend WithEvents ckbStaticArrow As CheckBox
    Friend WithEvents btnMin As Button
    Friend WithEvents btnMax As Button
    Friend WithEvents hsbAnimation As HScrollBar
    Friend WithEvents btnPlay As Button
    Friend WithEvents tbOptions As TabControl
    Friend WithEvents tbPageMessages As TabPage
    Friend WithEvents tbPageViews As TabPage
    Friend WithEvents tbPageLines As TabPage
    Friend WithEvents btnAddView As Button
    Friend WithEvents lstViews As ListBox
    Friend WithEvents btnAddProfileLine As Button
    Friend WithEvents lstProfileLines As ListBox
    Friend WithEvents btnRemoveView As Button
    Friend WithEvents btnRemoveProfileLine As Button
    Friend WithEvents btnProfilePlot As Button
    Friend WithEvents btnTimerDelay As Button
    Friend WithEvents ToggleLegendToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToggleProfileLineTicksToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents OptionsBetaToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents tbCOMMessengerVB6 As TextBox
    Friend WithEvents tbFeatureNames As TabPage
    Friend WithEvents lbFeatureNames As ListBox
    Friend WithEvents WPFSettingsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As ToolStripSeparator
    Friend WithEvents ToolStripSeparator2 As ToolStripSeparator
    Friend WithEvents tsmiSave As ToolStripMenuItem
    Friend WithEvents btnRenderMode As Button

#Region " Member Variables "

    Private Const NearDistancePixelTolerance As Integer = 5
    ''' <summary>
    ''' Graphics handle.
    ''' </summary>
    Private _gfx As Graphics
    ''' <summary>
    ''' The current Frame.  A frame is fed data, then can be drawn to the display, or sent to
    ''' other places. 
    ''' </summary>
    Private _frame1 As Frame
    ''' <summary>
    ''' The currently inactive Frame.  A frame is fed data, then can be drawn to the display,
    ''' or sent to other places. 
    ''' </summary>
    Private _frame2 As Frame
    Private Const DRAW_OVERLAY As Boolean = True
    Private Const RedrawDelayMS As Integer = 500
    Private Const MenuImageSize As Integer = 20
    Private Const ConvolveRadius As Integer = 5

    ''' <summary>
    ''' The group of features collected from ini files found on elevation filenames.
    ''' </summary>
    Private _featuresGroup As FeaturesGroup
    ''' <summary>
    ''' Geometries group of geometry templates (varies by geometry file - 2D cells, Base Level Engineering terrain pack, etc.) (_geometryTemplatesGroup)
    ''' Geometry groups of individual geometry files (.g01, ..., .g99, and the Geometries folder for HDF files) (_geometryGroups)
    ''' </summary>
    Private _geometriesGroup As GeometriesGroup
    Private _resultsGroup As ResultsGroup
    Private _mapLayersGroup As MapLayersGroup
    Private _terrainsGroup As TerrainsGroup

    Private _treeNodeToSelect As TreeNode
    Private _topTreeNode As TreeNode

    Private _dragCursor As Cursor

    Private _cursorPoint As PointM
    Private _extentFull As Extent
    Private _extentDesired As Extent
    Private _timingPopup As TimingInformation
    Private _measurePolyline As Polyline

    Private _selectionBox As Rectangle
    Private _profileLines As PolylineFeatureLayer
    Private _vel As VelocityController
    Private _editToolbar As FeatureEditorToolbar
    Private _activeEditor As EditLayers.FeatureEditor
    Private _animatingMaps As New Generic.List(Of RASResultsMap)
    Private _maxAnimationProfile As Integer

    ''' <summary>
    ''' The background thread that animates data.
    ''' </summary>
    Private _bwAnimation As BackgroundWorker
    ''' <summary>
    ''' Fires off when a new timestep is selected on the WPF Plotter.  It should be used
    ''' to update the UI when moving through timesteps.
    ''' </summary>
    Public Event AnimationTimestepChanged As EventHandler(Of EventArgs)
    ''' <summary>
    ''' FromArgb takes alpha first. An alpha of 0 gives fully transparent black, so clearing with it
    ''' leaves the underlying pixels showing.
    ''' </summary>
    Private Shared _clearColor As Color = Color.FromArgb(0, 0, 0, 0)
    ''' <summary>
    ''' Alpha 50 of 255 is about 20% opacity, so the dark blue selection fill tints the map without
    ''' hiding it. The brush is Shared, so every RASMapper instance uses this one object.
    ''' </summary>
    Private Shared _selectionBrush As New SolidBrush(Color.FromArgb(50, 0, 0, 128))
    ''' <summary>
    ''' Alpha 120 of 255 is about 47% opacity, giving a half-transparent white backing behind label
    ''' text. It is shared by all instances like the selection brush.
    ''' </summary>
    Private Shared _labelBrush As New SolidBrush(Color.FromArgb(120, 255, 255, 255))
    ''' <summary>
    ''' Rectangle is a structure, so each use of this zero-size box at the origin gets a copy.
    ''' </summary>
    Private Shared EmptyBox As New Rectangle(0, 0, 0, 0)

    Private _alreadyPainted As List(Of Layer)

    Private _cmsPlot As System.Windows.Forms.ContextMenuStrip

    Private _prevMouseMoveLoc As System.Drawing.Point

#End Region

End Class
