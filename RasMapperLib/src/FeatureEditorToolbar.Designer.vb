<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FeatureEditorToolbar
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FeatureEditorToolbar))
        Me.toolStripEdit = New System.Windows.Forms.ToolStrip()
        Me.btnAddNew = New System.Windows.Forms.ToolStripButton()
        Me.btnEditFeature = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnUndo = New System.Windows.Forms.ToolStripButton()
        Me.btnRedo = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnPlotTerrain = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.tsbEditTools = New System.Windows.Forms.ToolStripSplitButton()
        Me.tsmiCopyFeatures = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsmiPasteFeatures = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsmiDeleteFeatures = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsmiSeparatorAfterDelete = New System.Windows.Forms.ToolStripSeparator()
        Me.tsmiReverse = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsmiMerge = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsmiClipPreserve = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsmiClipDiscard = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsmiBufferPolygon = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsmiSeparatorAboveFilter = New System.Windows.Forms.ToolStripSeparator()
        Me.tsmiFilter = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsmiEditPoints = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparatorInjector = New System.Windows.Forms.ToolStripSeparator()
        Me.tsmbRASWorks = New System.Windows.Forms.ToolStripSplitButton()
        Me.RenameToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RenameRiverReachToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator8 = New System.Windows.Forms.ToolStripSeparator()
        Me.SetUpRiverStationUnitsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ComputeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RiverStationsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.BankStationsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ReachLengthsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ElevationProfileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator6 = New System.Windows.Forms.ToolStripSeparator()
        Me.tsiGenerateBankLines = New System.Windows.Forms.ToolStripMenuItem()
        Me.PullBankLineToBankStationsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator13 = New System.Windows.Forms.ToolStripSeparator()
        Me.tsiComputeRiverEdgeLinesFromXS = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator14 = New System.Windows.Forms.ToolStripSeparator()
        Me.tsiComputeXSInterpolationSurface = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExtractElevationVolumeCurveToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator9 = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripMenuItem4 = New System.Windows.Forms.ToolStripMenuItem()
        Me.RegenerateComputationPointsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.EnforceBreaklinesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RecomputeMeshToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator10 = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripMenuItem5 = New System.Windows.Forms.ToolStripMenuItem()
        Me.RecomputeConnectionsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator7 = New System.Windows.Forms.ToolStripSeparator()
        Me.ValidateGeometryToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnHelp = New System.Windows.Forms.ToolStripButton()
        Me.toolStripEdit.SuspendLayout()
        Me.SuspendLayout()
        '
        'toolStripEdit
        '
        Me.toolStripEdit.Dock = System.Windows.Forms.DockStyle.None
        Me.toolStripEdit.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.toolStripEdit.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.toolStripEdit.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnAddNew, Me.btnEditFeature, Me.ToolStripSeparator3, Me.btnUndo, Me.btnRedo, Me.ToolStripSeparator2, Me.btnPlotTerrain, Me.ToolStripSeparator1, Me.tsbEditTools, Me.ToolStripSeparatorInjector, Me.tsmbRASWorks, Me.ToolStripSeparator5, Me.btnHelp})
        Me.toolStripEdit.Location = New System.Drawing.Point(0, 0)
        Me.toolStripEdit.Name = "toolStripEdit"
        Me.toolStripEdit.Size = New System.Drawing.Size(395, 28)
        Me.toolStripEdit.TabIndex = 5
        Me.toolStripEdit.Text = "toolStripEdit"
        '
        'btnAddNew
        '
        Me.btnAddNew.CheckOnClick = True
        Me.btnAddNew.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnAddNew.Image = My.Resources.Resources.Edit_AddNew
        Me.btnAddNew.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.btnAddNew.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnAddNew.Name = "btnAddNew"
        Me.btnAddNew.Size = New System.Drawing.Size(23, 25)
        Me.btnAddNew.Text = "Add New Feature"
        '
        'btnEditFeature
        '
        Me.btnEditFeature.CheckOnClick = True
        Me.btnEditFeature.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnEditFeature.Image = My.Resources.Resources.Edit_editFeature
        Me.btnEditFeature.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.btnEditFeature.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnEditFeature.Name = "btnEditFeature"
        Me.btnEditFeature.Size = New System.Drawing.Size(23, 25)
        Me.btnEditFeature.Text = "Edit Feature"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(6, 28)
        '
        'btnUndo
        '
        Me.btnUndo.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnUndo.Image = My.Resources.Resources.edit_undo
        Me.btnUndo.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.btnUndo.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnUndo.Name = "btnUndo"
        Me.btnUndo.Size = New System.Drawing.Size(23, 25)
        Me.btnUndo.Text = "Undo"
        '
        'btnRedo
        '
        Me.btnRedo.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnRedo.Image = My.Resources.Resources.edit_redo
        Me.btnRedo.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.btnRedo.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnRedo.Name = "btnRedo"
        Me.btnRedo.Size = New System.Drawing.Size(23, 25)
        Me.btnRedo.Text = "Redo"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(6, 28)
        '
        'btnPlotTerrain
        '
        Me.btnPlotTerrain.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnPlotTerrain.Image = My.Resources.Resources.edit_plotXS
        Me.btnPlotTerrain.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.btnPlotTerrain.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnPlotTerrain.Name = "btnPlotTerrain"
        Me.btnPlotTerrain.Size = New System.Drawing.Size(23, 25)
        Me.btnPlotTerrain.Text = "Plot Terrain Profile"
        Me.btnPlotTerrain.ToolTipText = "Plot Terrain Profile"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(6, 28)
        '
        'tsbEditTools
        '
        Me.tsbEditTools.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsmiCopyFeatures, Me.tsmiPasteFeatures, Me.tsmiDeleteFeatures, Me.tsmiSeparatorAfterDelete, Me.tsmiReverse, Me.tsmiMerge, Me.tsmiClipPreserve, Me.tsmiClipDiscard, Me.tsmiBufferPolygon, Me.tsmiSeparatorAboveFilter, Me.tsmiFilter, Me.tsmiEditPoints})
        Me.tsbEditTools.Image = My.Resources.Resources.Toolbox_16x
        Me.tsbEditTools.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.tsbEditTools.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbEditTools.Name = "tsbEditTools"
        Me.tsbEditTools.Size = New System.Drawing.Size(79, 25)
        Me.tsbEditTools.Text = "Tools"
        '
        'tsmiCopyFeatures
        '
        Me.tsmiCopyFeatures.Image = My.Resources.Resources.Copy_16
        Me.tsmiCopyFeatures.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.tsmiCopyFeatures.Name = "tsmiCopyFeatures"
        Me.tsmiCopyFeatures.Size = New System.Drawing.Size(191, 26)
        Me.tsmiCopyFeatures.Text = "Copy Features"
        '
        'tsmiPasteFeatures
        '
        Me.tsmiPasteFeatures.Image = My.Resources.Resources.Paste_16
        Me.tsmiPasteFeatures.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.tsmiPasteFeatures.Name = "tsmiPasteFeatures"
        Me.tsmiPasteFeatures.Size = New System.Drawing.Size(191, 26)
        Me.tsmiPasteFeatures.Text = "Paste Features"
        '
        'tsmiDeleteFeatures
        '
        Me.tsmiDeleteFeatures.Image = My.Resources.Resources.Delete
        Me.tsmiDeleteFeatures.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.tsmiDeleteFeatures.Name = "tsmiDeleteFeatures"
        Me.tsmiDeleteFeatures.Size = New System.Drawing.Size(191, 26)
        Me.tsmiDeleteFeatures.Text = "Delete Features"
        '
        'tsmiSeparatorAfterDelete
        '
        Me.tsmiSeparatorAfterDelete.Name = "tsmiSeparatorAfterDelete"
        Me.tsmiSeparatorAfterDelete.Size = New System.Drawing.Size(188, 6)
        '
        'tsmiReverse
        '
        Me.tsmiReverse.Image = My.Resources.Resources.ReverseLine_161
        Me.tsmiReverse.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.tsmiReverse.Name = "tsmiReverse"
        Me.tsmiReverse.Size = New System.Drawing.Size(191, 26)
        Me.tsmiReverse.Text = "Reverse Feature"
        '
        'tsmiMerge
        '
        Me.tsmiMerge.Image = My.Resources.Resources.MergeFeatures_16
        Me.tsmiMerge.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.tsmiMerge.Name = "tsmiMerge"
        Me.tsmiMerge.Size = New System.Drawing.Size(191, 26)
        Me.tsmiMerge.Text = "Merge Features"
        '
        'tsmiClipPreserve
        '
        Me.tsmiClipPreserve.Image = My.Resources.Resources.Clip_PreserveSelf_16
        Me.tsmiClipPreserve.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.tsmiClipPreserve.Name = "tsmiClipPreserve"
        Me.tsmiClipPreserve.Size = New System.Drawing.Size(191, 26)
        Me.tsmiClipPreserve.Text = "Clip - Preserve"
        '
        'tsmiClipDiscard
        '
        Me.tsmiClipDiscard.Image = My.Resources.Resources.Clip_DiscardSelf_16
        Me.tsmiClipDiscard.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.tsmiClipDiscard.Name = "tsmiClipDiscard"
        Me.tsmiClipDiscard.Size = New System.Drawing.Size(191, 26)
        Me.tsmiClipDiscard.Text = "Clip - Discard"
        '
        'tsmiBufferPolygon
        '
        Me.tsmiBufferPolygon.Image = My.Resources.Resources.ZoomOutDouble
        Me.tsmiBufferPolygon.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.tsmiBufferPolygon.Name = "tsmiBufferPolygon"
        Me.tsmiBufferPolygon.Size = New System.Drawing.Size(191, 26)
        Me.tsmiBufferPolygon.Text = "Buffer Polygon"
        '
        'tsmiSeparatorAboveFilter
        '
        Me.tsmiSeparatorAboveFilter.Name = "tsmiSeparatorAboveFilter"
        Me.tsmiSeparatorAboveFilter.Size = New System.Drawing.Size(188, 6)
        '
        'tsmiFilter
        '
        Me.tsmiFilter.Image = My.Resources.Resources.Filter_16
        Me.tsmiFilter.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.tsmiFilter.Name = "tsmiFilter"
        Me.tsmiFilter.Size = New System.Drawing.Size(191, 26)
        Me.tsmiFilter.Text = "Filter Feature"
        '
        'tsmiEditPoints
        '
        Me.tsmiEditPoints.Image = My.Resources.Resources.edit_xy
        Me.tsmiEditPoints.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.tsmiEditPoints.Name = "tsmiEditPoints"
        Me.tsmiEditPoints.Size = New System.Drawing.Size(191, 26)
        Me.tsmiEditPoints.Text = "View/Edit Points"
        '
        'ToolStripSeparatorInjector
        '
        Me.ToolStripSeparatorInjector.Name = "ToolStripSeparatorInjector"
        Me.ToolStripSeparatorInjector.Size = New System.Drawing.Size(6, 28)
        '
        'tsmbRASWorks
        '
        Me.tsmbRASWorks.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.RenameToolStripMenuItem, Me.ComputeToolStripMenuItem, Me.ToolStripMenuItem1, Me.ToolStripSeparator9, Me.ToolStripMenuItem4, Me.ToolStripSeparator10, Me.ToolStripMenuItem5, Me.ToolStripSeparator7, Me.ValidateGeometryToolStripMenuItem})
        Me.tsmbRASWorks.Image = My.Resources.Resources.Process_16x
        Me.tsmbRASWorks.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.tsmbRASWorks.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsmbRASWorks.Name = "tsmbRASWorks"
        Me.tsmbRASWorks.Size = New System.Drawing.Size(105, 25)
        Me.tsmbRASWorks.Text = "Compute"
        Me.tsmbRASWorks.Visible = False
        '
        'RenameToolStripMenuItem
        '
        Me.RenameToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.RenameRiverReachToolStripMenuItem, Me.ToolStripSeparator8, Me.SetUpRiverStationUnitsToolStripMenuItem})
        Me.RenameToolStripMenuItem.Image = My.Resources.Resources.River_16
        Me.RenameToolStripMenuItem.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.RenameToolStripMenuItem.Name = "RenameToolStripMenuItem"
        Me.RenameToolStripMenuItem.Size = New System.Drawing.Size(222, 26)
        Me.RenameToolStripMenuItem.Text = "River"
        '
        'RenameRiverReachToolStripMenuItem
        '
        Me.RenameRiverReachToolStripMenuItem.Image = My.Resources.Resources.Rename_16
        Me.RenameRiverReachToolStripMenuItem.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.RenameRiverReachToolStripMenuItem.Name = "RenameRiverReachToolStripMenuItem"
        Me.RenameRiverReachToolStripMenuItem.Size = New System.Drawing.Size(247, 26)
        Me.RenameRiverReachToolStripMenuItem.Text = "Rename River / Reach"
        '
        'ToolStripSeparator8
        '
        Me.ToolStripSeparator8.Name = "ToolStripSeparator8"
        Me.ToolStripSeparator8.Size = New System.Drawing.Size(244, 6)
        '
        'SetUpRiverStationUnitsToolStripMenuItem
        '
        Me.SetUpRiverStationUnitsToolStripMenuItem.Image = My.Resources.Resources.settings_16_sm
        Me.SetUpRiverStationUnitsToolStripMenuItem.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.SetUpRiverStationUnitsToolStripMenuItem.Name = "SetUpRiverStationUnitsToolStripMenuItem"
        Me.SetUpRiverStationUnitsToolStripMenuItem.Size = New System.Drawing.Size(247, 26)
        Me.SetUpRiverStationUnitsToolStripMenuItem.Text = "River Station Units Setup"
        '
        'ComputeToolStripMenuItem
        '
        Me.ComputeToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.RiverStationsToolStripMenuItem, Me.BankStationsToolStripMenuItem, Me.ReachLengthsToolStripMenuItem, Me.ElevationProfileToolStripMenuItem, Me.ToolStripSeparator6, Me.tsiGenerateBankLines, Me.PullBankLineToBankStationsToolStripMenuItem, Me.ToolStripSeparator13, Me.tsiComputeRiverEdgeLinesFromXS, Me.ToolStripSeparator14, Me.tsiComputeXSInterpolationSurface})
        Me.ComputeToolStripMenuItem.Image = My.Resources.Resources.XS_16
        Me.ComputeToolStripMenuItem.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ComputeToolStripMenuItem.Name = "ComputeToolStripMenuItem"
        Me.ComputeToolStripMenuItem.Size = New System.Drawing.Size(222, 26)
        Me.ComputeToolStripMenuItem.Text = "XS"
        '
        'RiverStationsToolStripMenuItem
        '
        Me.RiverStationsToolStripMenuItem.Image = My.Resources.Resources.RiverStation_16
        Me.RiverStationsToolStripMenuItem.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.RiverStationsToolStripMenuItem.Name = "RiverStationsToolStripMenuItem"
        Me.RiverStationsToolStripMenuItem.Size = New System.Drawing.Size(346, 26)
        Me.RiverStationsToolStripMenuItem.Text = "Compute River Stations"
        '
        'BankStationsToolStripMenuItem
        '
        Me.BankStationsToolStripMenuItem.Image = My.Resources.Resources.BankSta_16
        Me.BankStationsToolStripMenuItem.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.BankStationsToolStripMenuItem.Name = "BankStationsToolStripMenuItem"
        Me.BankStationsToolStripMenuItem.Size = New System.Drawing.Size(346, 26)
        Me.BankStationsToolStripMenuItem.Text = "Compute Bank Stations"
        '
        'ReachLengthsToolStripMenuItem
        '
        Me.ReachLengthsToolStripMenuItem.Image = My.Resources.Resources.ReachLength_16
        Me.ReachLengthsToolStripMenuItem.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ReachLengthsToolStripMenuItem.Name = "ReachLengthsToolStripMenuItem"
        Me.ReachLengthsToolStripMenuItem.Size = New System.Drawing.Size(346, 26)
        Me.ReachLengthsToolStripMenuItem.Text = "Compute Reach Lengths"
        '
        'ElevationProfileToolStripMenuItem
        '
        Me.ElevationProfileToolStripMenuItem.Image = My.Resources.Resources.XS_StaElev_16
        Me.ElevationProfileToolStripMenuItem.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ElevationProfileToolStripMenuItem.Name = "ElevationProfileToolStripMenuItem"
        Me.ElevationProfileToolStripMenuItem.Size = New System.Drawing.Size(346, 26)
        Me.ElevationProfileToolStripMenuItem.Text = "Extract Elevation Profile from Terrain"
        '
        'ToolStripSeparator6
        '
        Me.ToolStripSeparator6.Name = "ToolStripSeparator6"
        Me.ToolStripSeparator6.Size = New System.Drawing.Size(343, 6)
        '
        'tsiGenerateBankLines
        '
        Me.tsiGenerateBankLines.Name = "tsiGenerateBankLines"
        Me.tsiGenerateBankLines.Size = New System.Drawing.Size(346, 26)
        Me.tsiGenerateBankLines.Text = "Generate Bank Lines from Bank Stations"
        '
        'PullBankLineToBankStationsToolStripMenuItem
        '
        Me.PullBankLineToBankStationsToolStripMenuItem.Name = "PullBankLineToBankStationsToolStripMenuItem"
        Me.PullBankLineToBankStationsToolStripMenuItem.Size = New System.Drawing.Size(346, 26)
        Me.PullBankLineToBankStationsToolStripMenuItem.Text = "Pull Bank Lines to Bank Stations"
        '
        'ToolStripSeparator13
        '
        Me.ToolStripSeparator13.Name = "ToolStripSeparator13"
        Me.ToolStripSeparator13.Size = New System.Drawing.Size(343, 6)
        '
        'tsiComputeRiverEdgeLinesFromXS
        '
        Me.tsiComputeRiverEdgeLinesFromXS.Name = "tsiComputeRiverEdgeLinesFromXS"
        Me.tsiComputeRiverEdgeLinesFromXS.Size = New System.Drawing.Size(346, 26)
        Me.tsiComputeRiverEdgeLinesFromXS.Text = "Compute Edge Lines"
        '
        'ToolStripSeparator14
        '
        Me.ToolStripSeparator14.Name = "ToolStripSeparator14"
        Me.ToolStripSeparator14.Size = New System.Drawing.Size(343, 6)
        '
        'tsiComputeXSInterpolationSurface
        '
        Me.tsiComputeXSInterpolationSurface.Name = "tsiComputeXSInterpolationSurface"
        Me.tsiComputeXSInterpolationSurface.Size = New System.Drawing.Size(346, 26)
        Me.tsiComputeXSInterpolationSurface.Text = "Compute XS Interpolation Surface"
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ExtractElevationVolumeCurveToolStripMenuItem})
        Me.ToolStripMenuItem1.Image = My.Resources.Resources.StorageArea_16
        Me.ToolStripMenuItem1.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(222, 26)
        Me.ToolStripMenuItem1.Text = "Storage Areas"
        '
        'ExtractElevationVolumeCurveToolStripMenuItem
        '
        Me.ExtractElevationVolumeCurveToolStripMenuItem.Name = "ExtractElevationVolumeCurveToolStripMenuItem"
        Me.ExtractElevationVolumeCurveToolStripMenuItem.Size = New System.Drawing.Size(291, 26)
        Me.ExtractElevationVolumeCurveToolStripMenuItem.Text = "Extract Elevation-Volume Curve"
        '
        'ToolStripSeparator9
        '
        Me.ToolStripSeparator9.Name = "ToolStripSeparator9"
        Me.ToolStripSeparator9.Size = New System.Drawing.Size(219, 6)
        '
        'ToolStripMenuItem4
        '
        Me.ToolStripMenuItem4.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.RegenerateComputationPointsToolStripMenuItem, Me.EnforceBreaklinesToolStripMenuItem, Me.RecomputeMeshToolStripMenuItem})
        Me.ToolStripMenuItem4.Image = My.Resources.Resources.D2Area_16
        Me.ToolStripMenuItem4.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripMenuItem4.Name = "ToolStripMenuItem4"
        Me.ToolStripMenuItem4.Size = New System.Drawing.Size(222, 26)
        Me.ToolStripMenuItem4.Text = "2D Flow Areas"
        '
        'RegenerateComputationPointsToolStripMenuItem
        '
        Me.RegenerateComputationPointsToolStripMenuItem.Image = My.Resources.Resources.MeshPoints_16
        Me.RegenerateComputationPointsToolStripMenuItem.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.RegenerateComputationPointsToolStripMenuItem.Name = "RegenerateComputationPointsToolStripMenuItem"
        Me.RegenerateComputationPointsToolStripMenuItem.Size = New System.Drawing.Size(294, 26)
        Me.RegenerateComputationPointsToolStripMenuItem.Text = "Regenerate Computation Points"
        '
        'EnforceBreaklinesToolStripMenuItem
        '
        Me.EnforceBreaklinesToolStripMenuItem.Image = My.Resources.Resources.MeshBreakline_16
        Me.EnforceBreaklinesToolStripMenuItem.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.EnforceBreaklinesToolStripMenuItem.Name = "EnforceBreaklinesToolStripMenuItem"
        Me.EnforceBreaklinesToolStripMenuItem.Size = New System.Drawing.Size(294, 26)
        Me.EnforceBreaklinesToolStripMenuItem.Text = "Enforce Breaklines"
        '
        'RecomputeMeshToolStripMenuItem
        '
        Me.RecomputeMeshToolStripMenuItem.Image = My.Resources.Resources.MeshRecompute_16
        Me.RecomputeMeshToolStripMenuItem.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.RecomputeMeshToolStripMenuItem.Name = "RecomputeMeshToolStripMenuItem"
        Me.RecomputeMeshToolStripMenuItem.Size = New System.Drawing.Size(294, 26)
        Me.RecomputeMeshToolStripMenuItem.Text = "Recompute Mesh"
        '
        'ToolStripSeparator10
        '
        Me.ToolStripSeparator10.Name = "ToolStripSeparator10"
        Me.ToolStripSeparator10.Size = New System.Drawing.Size(219, 6)
        '
        'ToolStripMenuItem5
        '
        Me.ToolStripMenuItem5.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.RecomputeConnectionsToolStripMenuItem})
        Me.ToolStripMenuItem5.Name = "ToolStripMenuItem5"
        Me.ToolStripMenuItem5.Size = New System.Drawing.Size(222, 26)
        Me.ToolStripMenuItem5.Text = "Boundary Conditions"
        '
        'RecomputeConnectionsToolStripMenuItem
        '
        Me.RecomputeConnectionsToolStripMenuItem.Name = "RecomputeConnectionsToolStripMenuItem"
        Me.RecomputeConnectionsToolStripMenuItem.Size = New System.Drawing.Size(245, 26)
        Me.RecomputeConnectionsToolStripMenuItem.Text = "Recompute Connections"
        '
        'ToolStripSeparator7
        '
        Me.ToolStripSeparator7.Name = "ToolStripSeparator7"
        Me.ToolStripSeparator7.Size = New System.Drawing.Size(219, 6)
        '
        'ValidateGeometryToolStripMenuItem
        '
        Me.ValidateGeometryToolStripMenuItem.Image = My.Resources.Resources.Validate_16
        Me.ValidateGeometryToolStripMenuItem.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ValidateGeometryToolStripMenuItem.Name = "ValidateGeometryToolStripMenuItem"
        Me.ValidateGeometryToolStripMenuItem.Size = New System.Drawing.Size(222, 26)
        Me.ValidateGeometryToolStripMenuItem.Text = "Validate Geometry"
        '
        'ToolStripSeparator5
        '
        Me.ToolStripSeparator5.Name = "ToolStripSeparator5"
        Me.ToolStripSeparator5.Size = New System.Drawing.Size(6, 28)
        Me.ToolStripSeparator5.Visible = False
        '
        'btnHelp
        '
        Me.btnHelp.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.btnHelp.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnHelp.Image = CType(resources.GetObject("btnHelp.Image"), System.Drawing.Image)
        Me.btnHelp.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.btnHelp.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnHelp.Name = "btnHelp"
        Me.btnHelp.Size = New System.Drawing.Size(24, 25)
        Me.btnHelp.Text = "?"
        Me.btnHelp.ToolTipText = "Help"
        '
        'FeatureEditorToolbar
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.ClientSize = New System.Drawing.Size(533, 36)
        Me.ControlBox = False
        Me.Controls.Add(Me.toolStripEdit)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FeatureEditorToolbar"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Feature Editor"
        Me.toolStripEdit.ResumeLayout(False)
        Me.toolStripEdit.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents toolStripEdit As ToolStrip
    Friend WithEvents btnAddNew As ToolStripButton
    Friend WithEvents btnEditFeature As ToolStripButton
    Friend WithEvents btnUndo As ToolStripButton
    Friend WithEvents btnRedo As ToolStripButton
    Friend WithEvents ToolStripSeparator2 As ToolStripSeparator
    Friend WithEvents btnPlotTerrain As ToolStripButton
    Friend WithEvents ToolStripSeparator3 As ToolStripSeparator
    Friend WithEvents ToolStripSeparator1 As ToolStripSeparator
    Friend WithEvents btnHelp As ToolStripButton
    Friend WithEvents ToolStripSeparatorInjector As ToolStripSeparator
    Friend WithEvents tsbEditTools As ToolStripSplitButton
    Friend WithEvents tsmiReverse As ToolStripMenuItem
    Friend WithEvents tsmiMerge As ToolStripMenuItem
    Friend WithEvents tsmiClipPreserve As ToolStripMenuItem
    Friend WithEvents tsmiClipDiscard As ToolStripMenuItem
    Friend WithEvents tsmbRASWorks As ToolStripSplitButton
    Friend WithEvents tsmiCopyFeatures As ToolStripMenuItem
    Friend WithEvents tsmiDeleteFeatures As ToolStripMenuItem
    Friend WithEvents RenameToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator5 As ToolStripSeparator
    Friend WithEvents ComputeToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents RiverStationsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents BankStationsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ReachLengthsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ElevationProfileToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ValidateGeometryToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents tsmiFilter As ToolStripMenuItem
    Friend WithEvents tsmiEditPoints As ToolStripMenuItem
    Friend WithEvents RenameRiverReachToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator8 As ToolStripSeparator
    Friend WithEvents SetUpRiverStationUnitsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator6 As ToolStripSeparator
    Friend WithEvents PullBankLineToBankStationsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents ExtractElevationVolumeCurveToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator9 As ToolStripSeparator
    Friend WithEvents ToolStripMenuItem4 As ToolStripMenuItem
    Friend WithEvents RegenerateComputationPointsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents EnforceBreaklinesToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents RecomputeMeshToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator10 As ToolStripSeparator
    Friend WithEvents ToolStripMenuItem5 As ToolStripMenuItem
    Friend WithEvents RecomputeConnectionsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator7 As ToolStripSeparator
    Friend WithEvents tsmiSeparatorAfterDelete As ToolStripSeparator
    Friend WithEvents tsmiSeparatorAboveFilter As ToolStripSeparator
    Friend WithEvents tsmiPasteFeatures As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator13 As ToolStripSeparator
    Friend WithEvents tsiComputeRiverEdgeLinesFromXS As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator14 As ToolStripSeparator
    Friend WithEvents tsiComputeXSInterpolationSurface As ToolStripMenuItem
    Friend WithEvents tsiGenerateBankLines As ToolStripMenuItem
    Friend WithEvents tsmiBufferPolygon As ToolStripMenuItem
End Class
