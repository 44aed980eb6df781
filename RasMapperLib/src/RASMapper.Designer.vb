Partial Class RASMapper
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(RASMapper))
        Me.MenuStripRAS = New System.Windows.Forms.MenuStrip()
        Me.FileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuOpen = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsmiSave = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem2 = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripMenuExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ProjectionFileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.NewTerrainToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.NewLandCoverToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.WMSToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuNewMapLayers = New System.Windows.Forms.ToolStripMenuItem()
        Me.NLDToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ResultsMappingToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.OptionsBetaToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToggleLegendToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToggleProfileLineTicksToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.WPFSettingsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.HelpToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RASMapperHelpToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem3 = New System.Windows.Forms.ToolStripSeparator()
        Me.AboutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.pnlNavigation = New System.Windows.Forms.Panel()
        Me.cmdMeasure = New System.Windows.Forms.RadioButton()
        Me.cmdZoomNext = New System.Windows.Forms.Button()
        Me.cmdZoomPrevious = New System.Windows.Forms.Button()
        Me.cmdZoomDouble = New System.Windows.Forms.Button()
        Me.cmdZoomHalve = New System.Windows.Forms.Button()
        Me.cmdZoomFull = New System.Windows.Forms.Button()
        Me.cmdZoomIn = New System.Windows.Forms.RadioButton()
        Me.cmdPan = New System.Windows.Forms.RadioButton()
        Me.cmdSelect = New System.Windows.Forms.RadioButton()
        Me.lblMousePosition = New System.Windows.Forms.Label()
        Me.toolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.btnMin = New System.Windows.Forms.Button()
        Me.btnMax = New System.Windows.Forms.Button()
        Me.btnRemoveView = New System.Windows.Forms.Button()
        Me.btnAddView = New System.Windows.Forms.Button()
        Me.btnRemoveProfileLine = New System.Windows.Forms.Button()
        Me.btnAddProfileLine = New System.Windows.Forms.Button()
        Me.ckbStaticArrow = New System.Windows.Forms.CheckBox()
        Me.ckbParticleTracer = New System.Windows.Forms.CheckBox()
        Me.btnVelocitySettings = New System.Windows.Forms.Button()
        Me.btnTimerDelay = New System.Windows.Forms.Button()
        Me.btnPlay = New System.Windows.Forms.Button()
        Me.splitVertical = New System.Windows.Forms.SplitContainer()
        Me.splitHorizontal = New System.Windows.Forms.SplitContainer()
        Me.tvw = New TreeViewDoubleClick()
        Me.lblSelectedNode = New System.Windows.Forms.Label()
        Me.tbOptions = New System.Windows.Forms.TabControl()
        Me.tbPageMessages = New System.Windows.Forms.TabPage()
        Me.lstStatus = New System.Windows.Forms.ListBox()
        Me.tbPageViews = New System.Windows.Forms.TabPage()
        Me.lstViews = New System.Windows.Forms.ListBox()
        Me.tbPageLines = New System.Windows.Forms.TabPage()
        Me.btnProfilePlot = New System.Windows.Forms.Button()
        Me.lstProfileLines = New System.Windows.Forms.ListBox()
        Me.tbFeatureNames = New System.Windows.Forms.TabPage()
        Me.lbFeatureNames = New System.Windows.Forms.ListBox()
        Me.tbCOMMessengerVB6 = New System.Windows.Forms.TextBox()
        Me.pnlAnimate = New System.Windows.Forms.Panel()
        Me.hsbAnimation = New System.Windows.Forms.HScrollBar()
        Me.pnlVelocity = New System.Windows.Forms.Panel()
        Me.pic = New System.Windows.Forms.PictureBox()
        Me.btnRenderMode = New System.Windows.Forms.Button()
        Me.MenuStripRAS.SuspendLayout()
        Me.pnlNavigation.SuspendLayout()
        CType(Me.splitVertical, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.splitVertical.Panel1.SuspendLayout()
        Me.splitVertical.Panel2.SuspendLayout()
        Me.splitVertical.SuspendLayout()
        CType(Me.splitHorizontal, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.splitHorizontal.Panel1.SuspendLayout()
        Me.splitHorizontal.Panel2.SuspendLayout()
        Me.splitHorizontal.SuspendLayout()
        Me.tbOptions.SuspendLayout()
        Me.tbPageMessages.SuspendLayout()
        Me.tbPageViews.SuspendLayout()
        Me.tbPageLines.SuspendLayout()
        Me.tbFeatureNames.SuspendLayout()
        Me.pnlAnimate.SuspendLayout()
        Me.pnlVelocity.SuspendLayout()
        CType(Me.pic, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'MenuStripRAS
        '
        Me.MenuStripRAS.ImageScalingSize = New System.Drawing.Size(MenuImageSize, MenuImageSize)
        Me.MenuStripRAS.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileToolStripMenuItem, Me.ToolsToolStripMenuItem, Me.HelpToolStripMenuItem})
        Me.MenuStripRAS.Location = New System.Drawing.Point(0, 0)
        Me.MenuStripRAS.Name = "MenuStripRAS"
        Me.MenuStripRAS.Padding = New System.Windows.Forms.Padding(8, 2, 0, 2)
        Me.MenuStripRAS.Size = New System.Drawing.Size(1528, 28)
        Me.MenuStripRAS.TabIndex = 1
        Me.MenuStripRAS.Text = "MenuStrip1"
        '
        'FileToolStripMenuItem
        '
        Me.FileToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripMenuOpen, Me.tsmiSave, Me.ToolStripMenuItem2, Me.ToolStripMenuExit})
        Me.FileToolStripMenuItem.Name = "FileToolStripMenuItem"
        Me.FileToolStripMenuItem.Size = New System.Drawing.Size(44, 24)
        Me.FileToolStripMenuItem.Text = "File"
        '
        'ToolStripMenuOpen
        '
        Me.ToolStripMenuOpen.Name = "ToolStripMenuOpen"
        Me.ToolStripMenuOpen.Size = New System.Drawing.Size(133, 26)
        Me.ToolStripMenuOpen.Text = "Open ..."
        '
        'tsmiSave
        '
        Me.tsmiSave.Image = My.Resources.Resources.save
        Me.tsmiSave.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.tsmiSave.Name = "tsmiSave"
        Me.tsmiSave.Size = New System.Drawing.Size(133, 26)
        Me.tsmiSave.Text = "Save"
        '
        'ToolStripMenuItem2
        '
        Me.ToolStripMenuItem2.Name = "ToolStripMenuItem2"
        Me.ToolStripMenuItem2.Size = New System.Drawing.Size(130, 6)
        '
        'ToolStripMenuExit
        '
        Me.ToolStripMenuExit.Name = "ToolStripMenuExit"
        Me.ToolStripMenuExit.Size = New System.Drawing.Size(133, 26)
        Me.ToolStripMenuExit.Text = "Exit"
        '
        'ToolsToolStripMenuItem
        '
        Me.ToolsToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ProjectionFileToolStripMenuItem, Me.ToolStripSeparator1, Me.NewTerrainToolStripMenuItem, Me.NewLandCoverToolStripMenuItem, Me.WMSToolStripMenuItem, Me.mnuNewMapLayers, Me.NLDToolStripMenuItem, Me.ResultsMappingToolStripMenuItem, Me.ToolStripSeparator2, Me.OptionsBetaToolStripMenuItem, Me.ToggleLegendToolStripMenuItem, Me.ToggleProfileLineTicksToolStripMenuItem, Me.WPFSettingsToolStripMenuItem})
        Me.ToolsToolStripMenuItem.Name = "ToolsToolStripMenuItem"
        Me.ToolsToolStripMenuItem.Size = New System.Drawing.Size(56, 24)
        Me.ToolsToolStripMenuItem.Text = "Tools"
        '
        'ProjectionFileToolStripMenuItem
        '
        Me.ProjectionFileToolStripMenuItem.Name = "ProjectionFileToolStripMenuItem"
        Me.ProjectionFileToolStripMenuItem.Size = New System.Drawing.Size(262, 26)
        Me.ProjectionFileToolStripMenuItem.Text = "Set Projection for Project ..."
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(259, 6)
        '
        'NewTerrainToolStripMenuItem
        '
        Me.NewTerrainToolStripMenuItem.Name = "NewTerrainToolStripMenuItem"
        Me.NewTerrainToolStripMenuItem.Size = New System.Drawing.Size(262, 26)
        Me.NewTerrainToolStripMenuItem.Text = "New Terrain ..."
        '
        'NewLandCoverToolStripMenuItem
        '
        Me.NewLandCoverToolStripMenuItem.Name = "NewLandCoverToolStripMenuItem"
        Me.NewLandCoverToolStripMenuItem.Size = New System.Drawing.Size(262, 26)
        Me.NewLandCoverToolStripMenuItem.Text = "New Land Cover ..."
        '
        'WMSToolStripMenuItem
        '
        Me.WMSToolStripMenuItem.Name = "WMSToolStripMenuItem"
        Me.WMSToolStripMenuItem.Size = New System.Drawing.Size(262, 26)
        Me.WMSToolStripMenuItem.Text = "Add Web Imagery ..."
        '
        'mnuNewMapLayers
        '
        Me.mnuNewMapLayers.Name = "mnuNewMapLayers"
        Me.mnuNewMapLayers.Size = New System.Drawing.Size(262, 26)
        Me.mnuNewMapLayers.Text = "Add Map Layers ..."
        '
        'NLDToolStripMenuItem
        '
        Me.NLDToolStripMenuItem.Name = "NLDToolStripMenuItem"
        Me.NLDToolStripMenuItem.Size = New System.Drawing.Size(262, 26)
        Me.NLDToolStripMenuItem.Text = "Import NLD ..."
        '
        'ResultsMappingToolStripMenuItem
        '
        Me.ResultsMappingToolStripMenuItem.Name = "ResultsMappingToolStripMenuItem"
        Me.ResultsMappingToolStripMenuItem.Size = New System.Drawing.Size(262, 26)
        Me.ResultsMappingToolStripMenuItem.Text = "Manage Results Maps ..."
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(259, 6)
        '
        'OptionsBetaToolStripMenuItem
        '
        Me.OptionsBetaToolStripMenuItem.Image = My.Resources.Resources.gear
        Me.OptionsBetaToolStripMenuItem.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.OptionsBetaToolStripMenuItem.Name = "OptionsBetaToolStripMenuItem"
        Me.OptionsBetaToolStripMenuItem.Size = New System.Drawing.Size(262, 26)
        Me.OptionsBetaToolStripMenuItem.Text = "Options ..."
        '
        'ToggleLegendToolStripMenuItem
        '
        Me.ToggleLegendToolStripMenuItem.Checked = True
        Me.ToggleLegendToolStripMenuItem.CheckState = System.Windows.Forms.CheckState.Checked
        Me.ToggleLegendToolStripMenuItem.Name = "ToggleLegendToolStripMenuItem"
        Me.ToggleLegendToolStripMenuItem.Size = New System.Drawing.Size(262, 26)
        Me.ToggleLegendToolStripMenuItem.Text = "Show Legend"
        '
        'ToggleProfileLineTicksToolStripMenuItem
        '
        Me.ToggleProfileLineTicksToolStripMenuItem.Checked = True
        Me.ToggleProfileLineTicksToolStripMenuItem.CheckState = System.Windows.Forms.CheckState.Checked
        Me.ToggleProfileLineTicksToolStripMenuItem.Name = "ToggleProfileLineTicksToolStripMenuItem"
        Me.ToggleProfileLineTicksToolStripMenuItem.Size = New System.Drawing.Size(262, 26)
        Me.ToggleProfileLineTicksToolStripMenuItem.Text = "Show Profile Line Distance"
        '
        'WPFSettingsToolStripMenuItem
        '
        Me.WPFSettingsToolStripMenuItem.Name = "WPFSettingsToolStripMenuItem"
        Me.WPFSettingsToolStripMenuItem.Size = New System.Drawing.Size(262, 26)
        Me.WPFSettingsToolStripMenuItem.Text = "WPF Settings"
        '
        'HelpToolStripMenuItem
        '
        Me.HelpToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.RASMapperHelpToolStripMenuItem, Me.ToolStripMenuItem3, Me.AboutToolStripMenuItem})
        Me.HelpToolStripMenuItem.Name = "HelpToolStripMenuItem"
        Me.HelpToolStripMenuItem.Size = New System.Drawing.Size(53, 24)
        Me.HelpToolStripMenuItem.Text = "Help"
        '
        'RASMapperHelpToolStripMenuItem
        '
        Me.RASMapperHelpToolStripMenuItem.Name = "RASMapperHelpToolStripMenuItem"
        Me.RASMapperHelpToolStripMenuItem.Size = New System.Drawing.Size(216, 26)
        Me.RASMapperHelpToolStripMenuItem.Text = "RAS Mapper Help ..."
        '
        'ToolStripMenuItem3
        '
        Me.ToolStripMenuItem3.Name = "ToolStripMenuItem3"
        Me.ToolStripMenuItem3.Size = New System.Drawing.Size(213, 6)
        '
        'AboutToolStripMenuItem
        '
        Me.AboutToolStripMenuItem.Name = "AboutToolStripMenuItem"
        Me.AboutToolStripMenuItem.Size = New System.Drawing.Size(216, 26)
        Me.AboutToolStripMenuItem.Text = "About ..."
        '
        'pnlNavigation
        '
        Me.pnlNavigation.Controls.Add(Me.cmdMeasure)
        Me.pnlNavigation.Controls.Add(Me.cmdZoomNext)
        Me.pnlNavigation.Controls.Add(Me.cmdZoomPrevious)
        Me.pnlNavigation.Controls.Add(Me.cmdZoomDouble)
        Me.pnlNavigation.Controls.Add(Me.cmdZoomHalve)
        Me.pnlNavigation.Controls.Add(Me.cmdZoomFull)
        Me.pnlNavigation.Controls.Add(Me.cmdZoomIn)
        Me.pnlNavigation.Controls.Add(Me.cmdPan)
        Me.pnlNavigation.Controls.Add(Me.cmdSelect)
        Me.pnlNavigation.Location = New System.Drawing.Point(4, 4)
        Me.pnlNavigation.Margin = New System.Windows.Forms.Padding(4)
        Me.pnlNavigation.Name = "pnlNavigation"
        Me.pnlNavigation.Size = New System.Drawing.Size(293, 32)
        Me.pnlNavigation.TabIndex = 0
        '
        'cmdMeasure
        '
        Me.cmdMeasure.Appearance = System.Windows.Forms.Appearance.Button
        Me.cmdMeasure.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.cmdMeasure.FlatAppearance.BorderSize = 0
        Me.cmdMeasure.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdMeasure.Image = My.Resources.Resources.measure
        Me.cmdMeasure.Location = New System.Drawing.Point(259, 1)
        Me.cmdMeasure.Margin = New System.Windows.Forms.Padding(4)
        Me.cmdMeasure.Name = "cmdMeasure"
        Me.cmdMeasure.Padding = New System.Windows.Forms.Padding(0, 0, 1, 1)
        Me.cmdMeasure.Size = New System.Drawing.Size(29, 27)
        Me.cmdMeasure.TabIndex = 8
        Me.cmdMeasure.TabStop = True
        Me.cmdMeasure.UseVisualStyleBackColor = True
        '
        'cmdZoomNext
        '
        Me.cmdZoomNext.FlatAppearance.BorderSize = 0
        Me.cmdZoomNext.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdZoomNext.Image = My.Resources.Resources.arrow_forward
        Me.cmdZoomNext.Location = New System.Drawing.Point(227, 1)
        Me.cmdZoomNext.Margin = New System.Windows.Forms.Padding(4)
        Me.cmdZoomNext.Name = "cmdZoomNext"
        Me.cmdZoomNext.Padding = New System.Windows.Forms.Padding(0, 0, 1, 1)
        Me.cmdZoomNext.Size = New System.Drawing.Size(29, 27)
        Me.cmdZoomNext.TabIndex = 7
        Me.cmdZoomNext.UseVisualStyleBackColor = True
        '
        'cmdZoomPrevious
        '
        Me.cmdZoomPrevious.FlatAppearance.BorderSize = 0
        Me.cmdZoomPrevious.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdZoomPrevious.Image = My.Resources.Resources.arrow_back
        Me.cmdZoomPrevious.Location = New System.Drawing.Point(195, 1)
        Me.cmdZoomPrevious.Margin = New System.Windows.Forms.Padding(4)
        Me.cmdZoomPrevious.Name = "cmdZoomPrevious"
        Me.cmdZoomPrevious.Padding = New System.Windows.Forms.Padding(0, 0, 1, 1)
        Me.cmdZoomPrevious.Size = New System.Drawing.Size(29, 27)
        Me.cmdZoomPrevious.TabIndex = 6
        Me.cmdZoomPrevious.UseVisualStyleBackColor = True
        '
        'cmdZoomDouble
        '
        Me.cmdZoomDouble.FlatAppearance.BorderSize = 0
        Me.cmdZoomDouble.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdZoomDouble.Image = My.Resources.Resources.ZoomOutDouble
        Me.cmdZoomDouble.Location = New System.Drawing.Point(163, 1)
        Me.cmdZoomDouble.Margin = New System.Windows.Forms.Padding(4)
        Me.cmdZoomDouble.Name = "cmdZoomDouble"
        Me.cmdZoomDouble.Padding = New System.Windows.Forms.Padding(0, 0, 1, 1)
        Me.cmdZoomDouble.Size = New System.Drawing.Size(29, 27)
        Me.cmdZoomDouble.TabIndex = 5
        Me.cmdZoomDouble.UseVisualStyleBackColor = True
        '
        'cmdZoomHalve
        '
        Me.cmdZoomHalve.FlatAppearance.BorderSize = 0
        Me.cmdZoomHalve.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdZoomHalve.Image = My.Resources.Resources.ZoomInHalf
        Me.cmdZoomHalve.Location = New System.Drawing.Point(131, 1)
        Me.cmdZoomHalve.Margin = New System.Windows.Forms.Padding(4)
        Me.cmdZoomHalve.Name = "cmdZoomHalve"
        Me.cmdZoomHalve.Padding = New System.Windows.Forms.Padding(0, 0, 1, 1)
        Me.cmdZoomHalve.Size = New System.Drawing.Size(29, 27)
        Me.cmdZoomHalve.TabIndex = 4
        Me.cmdZoomHalve.UseVisualStyleBackColor = True
        '
        'cmdZoomFull
        '
        Me.cmdZoomFull.FlatAppearance.BorderSize = 0
        Me.cmdZoomFull.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdZoomFull.Image = My.Resources.Resources.world
        Me.cmdZoomFull.Location = New System.Drawing.Point(67, 1)
        Me.cmdZoomFull.Margin = New System.Windows.Forms.Padding(4)
        Me.cmdZoomFull.Name = "cmdZoomFull"
        Me.cmdZoomFull.Padding = New System.Windows.Forms.Padding(0, 0, 1, 1)
        Me.cmdZoomFull.Size = New System.Drawing.Size(29, 27)
        Me.cmdZoomFull.TabIndex = 3
        Me.cmdZoomFull.UseVisualStyleBackColor = True
        '
        'cmdZoomIn
        '
        Me.cmdZoomIn.Appearance = System.Windows.Forms.Appearance.Button
        Me.cmdZoomIn.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.cmdZoomIn.FlatAppearance.BorderSize = 0
        Me.cmdZoomIn.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdZoomIn.Image = My.Resources.Resources.zoom
        Me.cmdZoomIn.Location = New System.Drawing.Point(99, 1)
        Me.cmdZoomIn.Margin = New System.Windows.Forms.Padding(4)
        Me.cmdZoomIn.Name = "cmdZoomIn"
        Me.cmdZoomIn.Padding = New System.Windows.Forms.Padding(0, 0, 1, 1)
        Me.cmdZoomIn.Size = New System.Drawing.Size(29, 27)
        Me.cmdZoomIn.TabIndex = 2
        Me.cmdZoomIn.TabStop = True
        Me.cmdZoomIn.UseVisualStyleBackColor = True
        '
        'cmdPan
        '
        Me.cmdPan.Appearance = System.Windows.Forms.Appearance.Button
        Me.cmdPan.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.cmdPan.FlatAppearance.BorderSize = 0
        Me.cmdPan.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdPan.Image = My.Resources.Resources.hand
        Me.cmdPan.Location = New System.Drawing.Point(35, 1)
        Me.cmdPan.Margin = New System.Windows.Forms.Padding(4)
        Me.cmdPan.Name = "cmdPan"
        Me.cmdPan.Padding = New System.Windows.Forms.Padding(0, 0, 1, 1)
        Me.cmdPan.Size = New System.Drawing.Size(29, 27)
        Me.cmdPan.TabIndex = 1
        Me.cmdPan.TabStop = True
        Me.cmdPan.UseVisualStyleBackColor = True
        '
        'cmdSelect
        '
        Me.cmdSelect.Appearance = System.Windows.Forms.Appearance.Button
        Me.cmdSelect.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.cmdSelect.FlatAppearance.BorderSize = 0
        Me.cmdSelect.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdSelect.Image = My.Resources.Resources.pointer
        Me.cmdSelect.Location = New System.Drawing.Point(3, 1)
        Me.cmdSelect.Margin = New System.Windows.Forms.Padding(4)
        Me.cmdSelect.Name = "cmdSelect"
        Me.cmdSelect.Padding = New System.Windows.Forms.Padding(0, 0, 1, 1)
        Me.cmdSelect.Size = New System.Drawing.Size(29, 27)
        Me.cmdSelect.TabIndex = 0
        Me.cmdSelect.TabStop = True
        Me.cmdSelect.UseVisualStyleBackColor = True
        '
        'lblMousePosition
        '
        Me.lblMousePosition.BackColor = System.Drawing.SystemColors.Control
        Me.lblMousePosition.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblMousePosition.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lblMousePosition.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.lblMousePosition.Location = New System.Drawing.Point(0, 138)
        Me.lblMousePosition.Margin = New System.Windows.Forms.Padding(4)
        Me.lblMousePosition.Name = "lblMousePosition"
        Me.lblMousePosition.Size = New System.Drawing.Size(336, 25)
        Me.lblMousePosition.TabIndex = 9
        '
        'btnMin
        '
        Me.btnMin.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnMin.Location = New System.Drawing.Point(56, 1)
        Me.btnMin.Margin = New System.Windows.Forms.Padding(4)
        Me.btnMin.Name = "btnMin"
        Me.btnMin.Size = New System.Drawing.Size(48, 26)
        Me.btnMin.TabIndex = 12
        Me.btnMin.Tag = ""
        Me.btnMin.Text = "Min"
        Me.toolTip.SetToolTip(Me.btnMin, "Set to simulation minimum")
        Me.btnMin.UseVisualStyleBackColor = True
        '
        'btnMax
        '
        Me.btnMax.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnMax.Location = New System.Drawing.Point(7, 1)
        Me.btnMax.Margin = New System.Windows.Forms.Padding(4)
        Me.btnMax.Name = "btnMax"
        Me.btnMax.Size = New System.Drawing.Size(48, 26)
        Me.btnMax.TabIndex = 11
        Me.btnMax.Tag = ""
        Me.btnMax.Text = "Max"
        Me.toolTip.SetToolTip(Me.btnMax, "Set to simulation maximum")
        Me.btnMax.UseVisualStyleBackColor = True
        '
        'btnRemoveView
        '
        Me.btnRemoveView.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnRemoveView.Image = My.Resources.Resources.Delete
        Me.btnRemoveView.Location = New System.Drawing.Point(251, 38)
        Me.btnRemoveView.Margin = New System.Windows.Forms.Padding(4)
        Me.btnRemoveView.Name = "btnRemoveView"
        Me.btnRemoveView.Padding = New System.Windows.Forms.Padding(0, 1, 0, 0)
        Me.btnRemoveView.Size = New System.Drawing.Size(32, 30)
        Me.btnRemoveView.TabIndex = 2
        Me.toolTip.SetToolTip(Me.btnRemoveView, "Remove currently selected named view")
        Me.btnRemoveView.UseVisualStyleBackColor = True
        '
        'btnAddView
        '
        Me.btnAddView.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnAddView.Image = My.Resources.Resources.Add
        Me.btnAddView.Location = New System.Drawing.Point(251, 4)
        Me.btnAddView.Margin = New System.Windows.Forms.Padding(4)
        Me.btnAddView.Name = "btnAddView"
        Me.btnAddView.Size = New System.Drawing.Size(32, 30)
        Me.btnAddView.TabIndex = 1
        Me.toolTip.SetToolTip(Me.btnAddView, "Add current view extents as named view")
        Me.btnAddView.UseVisualStyleBackColor = True
        '
        'btnRemoveProfileLine
        '
        Me.btnRemoveProfileLine.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnRemoveProfileLine.Image = My.Resources.Resources.Delete
        Me.btnRemoveProfileLine.Location = New System.Drawing.Point(251, 38)
        Me.btnRemoveProfileLine.Margin = New System.Windows.Forms.Padding(4)
        Me.btnRemoveProfileLine.Name = "btnRemoveProfileLine"
        Me.btnRemoveProfileLine.Padding = New System.Windows.Forms.Padding(0, 1, 0, 0)
        Me.btnRemoveProfileLine.Size = New System.Drawing.Size(32, 30)
        Me.btnRemoveProfileLine.TabIndex = 3
        Me.toolTip.SetToolTip(Me.btnRemoveProfileLine, "Remove currently selected profile line")
        Me.btnRemoveProfileLine.UseVisualStyleBackColor = True
        '
        'btnAddProfileLine
        '
        Me.btnAddProfileLine.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnAddProfileLine.Image = My.Resources.Resources.Add
        Me.btnAddProfileLine.Location = New System.Drawing.Point(251, 4)
        Me.btnAddProfileLine.Margin = New System.Windows.Forms.Padding(4)
        Me.btnAddProfileLine.Name = "btnAddProfileLine"
        Me.btnAddProfileLine.Size = New System.Drawing.Size(32, 30)
        Me.btnAddProfileLine.TabIndex = 2
        Me.toolTip.SetToolTip(Me.btnAddProfileLine, "Draw measure line to add to list of profile lines")
        Me.btnAddProfileLine.UseVisualStyleBackColor = True
        '
        'ckbStaticArrow
        '
        Me.ckbStaticArrow.Appearance = System.Windows.Forms.Appearance.Button
        Me.ckbStaticArrow.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.ckbStaticArrow.FlatAppearance.BorderSize = 0
        Me.ckbStaticArrow.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.ckbStaticArrow.Image = My.Resources.Resources.velocity_arrow
        Me.ckbStaticArrow.Location = New System.Drawing.Point(3, 1)
        Me.ckbStaticArrow.Margin = New System.Windows.Forms.Padding(4)
        Me.ckbStaticArrow.Name = "ckbStaticArrow"
        Me.ckbStaticArrow.Padding = New System.Windows.Forms.Padding(0, 0, 1, 1)
        Me.ckbStaticArrow.Size = New System.Drawing.Size(29, 27)
        Me.ckbStaticArrow.TabIndex = 4
        Me.toolTip.SetToolTip(Me.ckbStaticArrow, "Static Velocity Arrows")
        Me.ckbStaticArrow.UseVisualStyleBackColor = True
        '
        'ckbParticleTracer
        '
        Me.ckbParticleTracer.Appearance = System.Windows.Forms.Appearance.Button
        Me.ckbParticleTracer.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.ckbParticleTracer.FlatAppearance.BorderSize = 0
        Me.ckbParticleTracer.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.ckbParticleTracer.Image = My.Resources.Resources.velocity_trace
        Me.ckbParticleTracer.Location = New System.Drawing.Point(35, 1)
        Me.ckbParticleTracer.Margin = New System.Windows.Forms.Padding(4)
        Me.ckbParticleTracer.Name = "ckbParticleTracer"
        Me.ckbParticleTracer.Padding = New System.Windows.Forms.Padding(0, 0, 1, 1)
        Me.ckbParticleTracer.Size = New System.Drawing.Size(29, 27)
        Me.ckbParticleTracer.TabIndex = 0
        Me.toolTip.SetToolTip(Me.ckbParticleTracer, "Particle Tracing")
        Me.ckbParticleTracer.UseVisualStyleBackColor = True
        '
        'btnVelocitySettings
        '
        Me.btnVelocitySettings.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.btnVelocitySettings.FlatAppearance.BorderSize = 0
        Me.btnVelocitySettings.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnVelocitySettings.Image = My.Resources.Resources.velocity_settings
        Me.btnVelocitySettings.Location = New System.Drawing.Point(67, 1)
        Me.btnVelocitySettings.Margin = New System.Windows.Forms.Padding(4)
        Me.btnVelocitySettings.Name = "btnVelocitySettings"
        Me.btnVelocitySettings.Padding = New System.Windows.Forms.Padding(0, 0, 1, 1)
        Me.btnVelocitySettings.Size = New System.Drawing.Size(29, 27)
        Me.btnVelocitySettings.TabIndex = 8
        Me.toolTip.SetToolTip(Me.btnVelocitySettings, "Velocity Settings")
        Me.btnVelocitySettings.UseVisualStyleBackColor = True
        '
        'btnTimerDelay
        '
        Me.btnTimerDelay.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnTimerDelay.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.btnTimerDelay.FlatAppearance.BorderSize = 0
        Me.btnTimerDelay.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnTimerDelay.Image = My.Resources.Resources.tortoise16
        Me.btnTimerDelay.Location = New System.Drawing.Point(699, 2)
        Me.btnTimerDelay.Margin = New System.Windows.Forms.Padding(4)
        Me.btnTimerDelay.Name = "btnTimerDelay"
        Me.btnTimerDelay.Padding = New System.Windows.Forms.Padding(0, 0, 1, 1)
        Me.btnTimerDelay.Size = New System.Drawing.Size(29, 27)
        Me.btnTimerDelay.TabIndex = 14
        Me.btnTimerDelay.Tag = ""
        Me.toolTip.SetToolTip(Me.btnTimerDelay, "Animation Delay")
        Me.btnTimerDelay.UseVisualStyleBackColor = True
        '
        'btnPlay
        '
        Me.btnPlay.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnPlay.FlatAppearance.BorderSize = 0
        Me.btnPlay.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnPlay.Image = My.Resources.Resources.play
        Me.btnPlay.Location = New System.Drawing.Point(669, 2)
        Me.btnPlay.Margin = New System.Windows.Forms.Padding(4)
        Me.btnPlay.Name = "btnPlay"
        Me.btnPlay.Padding = New System.Windows.Forms.Padding(0, 0, 1, 1)
        Me.btnPlay.Size = New System.Drawing.Size(29, 27)
        Me.btnPlay.TabIndex = 13
        Me.btnPlay.Tag = ""
        Me.toolTip.SetToolTip(Me.btnPlay, "Play the Animation")
        Me.btnPlay.UseVisualStyleBackColor = True
        '
        'splitVertical
        '
        Me.splitVertical.Dock = System.Windows.Forms.DockStyle.Fill
        Me.splitVertical.Location = New System.Drawing.Point(0, 28)
        Me.splitVertical.Margin = New System.Windows.Forms.Padding(4)
        Me.splitVertical.Name = "splitVertical"
        '
        'splitVertical.Panel1
        '
        Me.splitVertical.Panel1.Controls.Add(Me.splitHorizontal)
        '
        'splitVertical.Panel2
        '
        Me.splitVertical.Panel2.Controls.Add(Me.btnRenderMode)
        Me.splitVertical.Panel2.Controls.Add(Me.tbCOMMessengerVB6)
        Me.splitVertical.Panel2.Controls.Add(Me.pnlAnimate)
        Me.splitVertical.Panel2.Controls.Add(Me.pnlVelocity)
        Me.splitVertical.Panel2.Controls.Add(Me.pic)
        Me.splitVertical.Panel2.Controls.Add(Me.pnlNavigation)
        Me.splitVertical.Size = New System.Drawing.Size(1528, 730)
        Me.splitVertical.SplitterDistance = 336
        Me.splitVertical.SplitterWidth = 5
        Me.splitVertical.TabIndex = 2
        '
        'splitHorizontal
        '
        Me.splitHorizontal.Dock = System.Windows.Forms.DockStyle.Fill
        Me.splitHorizontal.Location = New System.Drawing.Point(0, 0)
        Me.splitHorizontal.Margin = New System.Windows.Forms.Padding(4)
        Me.splitHorizontal.Name = "splitHorizontal"
        Me.splitHorizontal.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'splitHorizontal.Panel1
        '
        Me.splitHorizontal.Panel1.Controls.Add(Me.tvw)
        Me.splitHorizontal.Panel1.Controls.Add(Me.lblSelectedNode)
        '
        'splitHorizontal.Panel2
        '
        Me.splitHorizontal.Panel2.Controls.Add(Me.lblMousePosition)
        Me.splitHorizontal.Panel2.Controls.Add(Me.tbOptions)
        Me.splitHorizontal.Size = New System.Drawing.Size(336, 730)
        Me.splitHorizontal.SplitterDistance = 562
        Me.splitHorizontal.SplitterWidth = 5
        Me.splitHorizontal.TabIndex = 2
        '
        'tvw
        '
        Me.tvw.AllowDrop = True
        Me.tvw.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tvw.CheckBoxes = True
        Me.tvw.DrawMode = System.Windows.Forms.TreeViewDrawMode.OwnerDrawText
        Me.tvw.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tvw.LabelEdit = True
        Me.tvw.Location = New System.Drawing.Point(4, 36)
        Me.tvw.Margin = New System.Windows.Forms.Padding(4)
        Me.tvw.Name = "tvw"
        Me.tvw.ShowNodeToolTips = True
        Me.tvw.Size = New System.Drawing.Size(325, 522)
        Me.tvw.TabIndex = 3
        '
        'lblSelectedNode
        '
        Me.lblSelectedNode.AutoSize = True
        Me.lblSelectedNode.Location = New System.Drawing.Point(4, 11)
        Me.lblSelectedNode.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblSelectedNode.Name = "lblSelectedNode"
        Me.lblSelectedNode.Size = New System.Drawing.Size(105, 17)
        Me.lblSelectedNode.TabIndex = 2
        Me.lblSelectedNode.Text = "Selected Node:"
        '
        'tbOptions
        '
        Me.tbOptions.Alignment = System.Windows.Forms.TabAlignment.Bottom
        Me.tbOptions.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbOptions.Controls.Add(Me.tbPageMessages)
        Me.tbOptions.Controls.Add(Me.tbPageViews)
        Me.tbOptions.Controls.Add(Me.tbPageLines)
        Me.tbOptions.Controls.Add(Me.tbFeatureNames)
        Me.tbOptions.Location = New System.Drawing.Point(16, 15)
        Me.tbOptions.Margin = New System.Windows.Forms.Padding(4)
        Me.tbOptions.Name = "tbOptions"
        Me.tbOptions.SelectedIndex = 0
        Me.tbOptions.Size = New System.Drawing.Size(297, 103)
        Me.tbOptions.TabIndex = 4
        '
        'tbPageMessages
        '
        Me.tbPageMessages.Controls.Add(Me.lstStatus)
        Me.tbPageMessages.Location = New System.Drawing.Point(4, 4)
        Me.tbPageMessages.Margin = New System.Windows.Forms.Padding(4)
        Me.tbPageMessages.Name = "tbPageMessages"
        Me.tbPageMessages.Padding = New System.Windows.Forms.Padding(4)
        Me.tbPageMessages.Size = New System.Drawing.Size(289, 74)
        Me.tbPageMessages.TabIndex = 0
        Me.tbPageMessages.Text = "Messages"
        Me.tbPageMessages.UseVisualStyleBackColor = True
        '
        'lstStatus
        '
        Me.lstStatus.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lstStatus.FormattingEnabled = True
        Me.lstStatus.IntegralHeight = False
        Me.lstStatus.ItemHeight = 16
        Me.lstStatus.Location = New System.Drawing.Point(8, 7)
        Me.lstStatus.Margin = New System.Windows.Forms.Padding(4)
        Me.lstStatus.Name = "lstStatus"
        Me.lstStatus.Size = New System.Drawing.Size(188, 31)
        Me.lstStatus.TabIndex = 2
        '
        'tbPageViews
        '
        Me.tbPageViews.Controls.Add(Me.btnRemoveView)
        Me.tbPageViews.Controls.Add(Me.btnAddView)
        Me.tbPageViews.Controls.Add(Me.lstViews)
        Me.tbPageViews.Location = New System.Drawing.Point(4, 4)
        Me.tbPageViews.Margin = New System.Windows.Forms.Padding(4)
        Me.tbPageViews.Name = "tbPageViews"
        Me.tbPageViews.Padding = New System.Windows.Forms.Padding(4)
        Me.tbPageViews.Size = New System.Drawing.Size(289, 74)
        Me.tbPageViews.TabIndex = 1
        Me.tbPageViews.Text = "Views"
        Me.tbPageViews.UseVisualStyleBackColor = True
        '
        'lstViews
        '
        Me.lstViews.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lstViews.FormattingEnabled = True
        Me.lstViews.ItemHeight = 16
        Me.lstViews.Location = New System.Drawing.Point(4, 4)
        Me.lstViews.Margin = New System.Windows.Forms.Padding(4)
        Me.lstViews.Name = "lstViews"
        Me.lstViews.Size = New System.Drawing.Size(237, 4)
        Me.lstViews.TabIndex = 0
        '
        'tbPageLines
        '
        Me.tbPageLines.Controls.Add(Me.btnProfilePlot)
        Me.tbPageLines.Controls.Add(Me.btnRemoveProfileLine)
        Me.tbPageLines.Controls.Add(Me.btnAddProfileLine)
        Me.tbPageLines.Controls.Add(Me.lstProfileLines)
        Me.tbPageLines.Location = New System.Drawing.Point(4, 4)
        Me.tbPageLines.Margin = New System.Windows.Forms.Padding(4)
        Me.tbPageLines.Name = "tbPageLines"
        Me.tbPageLines.Size = New System.Drawing.Size(289, 74)
        Me.tbPageLines.TabIndex = 2
        Me.tbPageLines.Text = "Profile Lines"
        Me.tbPageLines.UseVisualStyleBackColor = True
        '
        'btnProfilePlot
        '
        Me.btnProfilePlot.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnProfilePlot.Image = CType(resources.GetObject("btnProfilePlot.Image"), System.Drawing.Image)
        Me.btnProfilePlot.Location = New System.Drawing.Point(251, 73)
        Me.btnProfilePlot.Margin = New System.Windows.Forms.Padding(4)
        Me.btnProfilePlot.Name = "btnProfilePlot"
        Me.btnProfilePlot.Size = New System.Drawing.Size(32, 30)
        Me.btnProfilePlot.TabIndex = 4
        Me.btnProfilePlot.TabStop = False
        Me.btnProfilePlot.UseVisualStyleBackColor = True
        Me.btnProfilePlot.Visible = False
        '
        'lstProfileLines
        '
        Me.lstProfileLines.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lstProfileLines.FormattingEnabled = True
        Me.lstProfileLines.ItemHeight = 16
        Me.lstProfileLines.Location = New System.Drawing.Point(4, 4)
        Me.lstProfileLines.Margin = New System.Windows.Forms.Padding(4)
        Me.lstProfileLines.Name = "lstProfileLines"
        Me.lstProfileLines.Size = New System.Drawing.Size(237, 4)
        Me.lstProfileLines.TabIndex = 1
        '
        'tbFeatureNames
        '
        Me.tbFeatureNames.Controls.Add(Me.lbFeatureNames)
        Me.tbFeatureNames.Location = New System.Drawing.Point(4, 4)
        Me.tbFeatureNames.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.tbFeatureNames.Name = "tbFeatureNames"
        Me.tbFeatureNames.Size = New System.Drawing.Size(289, 74)
        Me.tbFeatureNames.TabIndex = 3
        Me.tbFeatureNames.Text = "Active Features"
        Me.tbFeatureNames.UseVisualStyleBackColor = True
        '
        'lbFeatureNames
        '
        Me.lbFeatureNames.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbFeatureNames.FormattingEnabled = True
        Me.lbFeatureNames.ItemHeight = 16
        Me.lbFeatureNames.Location = New System.Drawing.Point(3, 7)
        Me.lbFeatureNames.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.lbFeatureNames.Name = "lbFeatureNames"
        Me.lbFeatureNames.Size = New System.Drawing.Size(240, 4)
        Me.lbFeatureNames.TabIndex = 0
        '
        'tbCOMMessengerVB6
        '
        Me.tbCOMMessengerVB6.Location = New System.Drawing.Point(7, 43)
        Me.tbCOMMessengerVB6.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.tbCOMMessengerVB6.Name = "tbCOMMessengerVB6"
        Me.tbCOMMessengerVB6.Size = New System.Drawing.Size(100, 22)
        Me.tbCOMMessengerVB6.TabIndex = 10
        '
        'pnlAnimate
        '
        Me.pnlAnimate.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlAnimate.Controls.Add(Me.btnTimerDelay)
        Me.pnlAnimate.Controls.Add(Me.btnPlay)
        Me.pnlAnimate.Controls.Add(Me.btnMin)
        Me.pnlAnimate.Controls.Add(Me.btnMax)
        Me.pnlAnimate.Controls.Add(Me.hsbAnimation)
        Me.pnlAnimate.Location = New System.Drawing.Point(430, 4)
        Me.pnlAnimate.Margin = New System.Windows.Forms.Padding(4)
        Me.pnlAnimate.Name = "pnlAnimate"
        Me.pnlAnimate.Size = New System.Drawing.Size(727, 32)
        Me.pnlAnimate.TabIndex = 3
        '
        'hsbAnimation
        '
        Me.hsbAnimation.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.hsbAnimation.Location = New System.Drawing.Point(108, 2)
        Me.hsbAnimation.Name = "hsbAnimation"
        Me.hsbAnimation.Size = New System.Drawing.Size(557, 19)
        Me.hsbAnimation.TabIndex = 10
        '
        'pnlVelocity
        '
        Me.pnlVelocity.Controls.Add(Me.ckbStaticArrow)
        Me.pnlVelocity.Controls.Add(Me.ckbParticleTracer)
        Me.pnlVelocity.Controls.Add(Me.btnVelocitySettings)
        Me.pnlVelocity.Location = New System.Drawing.Point(301, 4)
        Me.pnlVelocity.Margin = New System.Windows.Forms.Padding(4)
        Me.pnlVelocity.Name = "pnlVelocity"
        Me.pnlVelocity.Size = New System.Drawing.Size(99, 32)
        Me.pnlVelocity.TabIndex = 2
        '
        'pic
        '
        Me.pic.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pic.BackColor = System.Drawing.Color.White
        Me.pic.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.pic.Location = New System.Drawing.Point(0, 36)
        Me.pic.Margin = New System.Windows.Forms.Padding(4)
        Me.pic.Name = "pic"
        Me.pic.Size = New System.Drawing.Size(1156, 689)
        Me.pic.TabIndex = 1
        Me.pic.TabStop = False
        '
        'btnRenderMode
        '
        Me.btnRenderMode.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.btnRenderMode.FlatAppearance.BorderSize = 0
        Me.btnRenderMode.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnRenderMode.Image = My.Resources.Resources.RenderMode_24
        Me.btnRenderMode.Location = New System.Drawing.Point(400, 5)
        Me.btnRenderMode.Margin = New System.Windows.Forms.Padding(4)
        Me.btnRenderMode.Name = "btnRenderMode"
        Me.btnRenderMode.Padding = New System.Windows.Forms.Padding(0, 0, 1, 1)
        Me.btnRenderMode.Size = New System.Drawing.Size(29, 27)
        Me.btnRenderMode.TabIndex = 9
        Me.toolTip.SetToolTip(Me.btnRenderMode, "Change Render Mode")
        Me.btnRenderMode.UseVisualStyleBackColor = True
        '
        'RASMapper
        '
        Me.AllowDrop = True
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1528, 758)
        Me.Controls.Add(Me.splitVertical)
        Me.Controls.Add(Me.MenuStripRAS)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.MainMenuStrip = Me.MenuStripRAS
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.Name = "RASMapper"
        Me.Text = "RAS Mapper"
        Me.MenuStripRAS.ResumeLayout(False)
        Me.MenuStripRAS.PerformLayout()
        Me.pnlNavigation.ResumeLayout(False)
        Me.splitVertical.Panel1.ResumeLayout(False)
        Me.splitVertical.Panel2.ResumeLayout(False)
        Me.splitVertical.Panel2.PerformLayout()
        CType(Me.splitVertical, System.ComponentModel.ISupportInitialize).EndInit()
        Me.splitVertical.ResumeLayout(False)
        Me.splitHorizontal.Panel1.ResumeLayout(False)
        Me.splitHorizontal.Panel1.PerformLayout()
        Me.splitHorizontal.Panel2.ResumeLayout(False)
        CType(Me.splitHorizontal, System.ComponentModel.ISupportInitialize).EndInit()
        Me.splitHorizontal.ResumeLayout(False)
        Me.tbOptions.ResumeLayout(False)
        Me.tbPageMessages.ResumeLayout(False)
        Me.tbPageViews.ResumeLayout(False)
        Me.tbPageLines.ResumeLayout(False)
        Me.tbFeatureNames.ResumeLayout(False)
        Me.pnlAnimate.ResumeLayout(False)
        Me.pnlVelocity.ResumeLayout(False)
        CType(Me.pic, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
