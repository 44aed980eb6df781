<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FloodplainMapping
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FloodplainMapping))
        Me.cboPlan = New System.Windows.Forms.ComboBox()
        Me.lblRASPlan = New System.Windows.Forms.Label()
        Me.gbHydraulicResults = New System.Windows.Forms.GroupBox()
        Me.btnBrowseOutputDirectory = New System.Windows.Forms.Button()
        Me.txtOutputDirectory = New System.Windows.Forms.TextBox()
        Me.lblOutput = New System.Windows.Forms.Label()
        Me.gbVariables = New System.Windows.Forms.GroupBox()
        Me.chkVariablesAll = New System.Windows.Forms.CheckBox()
        Me.lstVariables = New System.Windows.Forms.CheckedListBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.chkProfilesAll = New System.Windows.Forms.CheckBox()
        Me.lstProfiles = New System.Windows.Forms.CheckedListBox()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.btnGenerateLayers = New System.Windows.Forms.Button()
        Me.btnBrowsePlan = New System.Windows.Forms.Button()
        Me.lblFilename = New System.Windows.Forms.Label()
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.gbGeometry = New System.Windows.Forms.GroupBox()
        Me.cboLevee = New System.Windows.Forms.ComboBox()
        Me.lblLevee = New System.Windows.Forms.Label()
        Me.chkUseExisting = New System.Windows.Forms.CheckBox()
        Me.btnShowInterpolationSurface = New System.Windows.Forms.Button()
        Me.cboTransition = New System.Windows.Forms.ComboBox()
        Me.cboXS = New System.Windows.Forms.ComboBox()
        Me.lblXS = New System.Windows.Forms.Label()
        Me.cboRiver = New System.Windows.Forms.ComboBox()
        Me.lblStream = New System.Windows.Forms.Label()
        Me.cboSA = New System.Windows.Forms.ComboBox()
        Me.lblSA = New System.Windows.Forms.Label()
        Me.gBTerrain = New System.Windows.Forms.GroupBox()
        Me.btnTerrainAddFiles = New System.Windows.Forms.Button()
        Me.btnTerrainCreate = New System.Windows.Forms.Button()
        Me.cboTerrain = New System.Windows.Forms.ComboBox()
        Me.lblTerrain = New System.Windows.Forms.Label()
        Me.cmdDone = New System.Windows.Forms.Button()
        Me.gbHydraulicResults.SuspendLayout()
        Me.gbVariables.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.gbGeometry.SuspendLayout()
        Me.gBTerrain.SuspendLayout()
        Me.SuspendLayout()
        '
        'cboPlan
        '
        Me.cboPlan.FormattingEnabled = True
        Me.cboPlan.Location = New System.Drawing.Point(103, 12)
        Me.cboPlan.Name = "cboPlan"
        Me.cboPlan.Size = New System.Drawing.Size(164, 21)
        Me.cboPlan.TabIndex = 6
        '
        'lblRASPlan
        '
        Me.lblRASPlan.AutoSize = True
        Me.lblRASPlan.Location = New System.Drawing.Point(12, 15)
        Me.lblRASPlan.Name = "lblRASPlan"
        Me.lblRASPlan.Size = New System.Drawing.Size(81, 13)
        Me.lblRASPlan.TabIndex = 7
        Me.lblRASPlan.Text = "GARNEMEX-RAS Plan:"
        '
        'gbHydraulicResults
        '
        Me.gbHydraulicResults.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gbHydraulicResults.Controls.Add(Me.btnBrowseOutputDirectory)
        Me.gbHydraulicResults.Controls.Add(Me.txtOutputDirectory)
        Me.gbHydraulicResults.Controls.Add(Me.lblOutput)
        Me.gbHydraulicResults.Controls.Add(Me.gbVariables)
        Me.gbHydraulicResults.Controls.Add(Me.GroupBox1)
        Me.gbHydraulicResults.Location = New System.Drawing.Point(9, 272)
        Me.gbHydraulicResults.Name = "gbHydraulicResults"
        Me.gbHydraulicResults.Size = New System.Drawing.Size(483, 253)
        Me.gbHydraulicResults.TabIndex = 8
        Me.gbHydraulicResults.TabStop = False
        Me.gbHydraulicResults.Text = "Layers to Generate"
        '
        'btnBrowseOutputDirectory
        '
        Me.btnBrowseOutputDirectory.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnBrowseOutputDirectory.BackColor = System.Drawing.Color.Transparent
        Me.btnBrowseOutputDirectory.Image = CType(resources.GetObject("btnBrowseOutputDirectory.Image"), System.Drawing.Image)
        Me.btnBrowseOutputDirectory.Location = New System.Drawing.Point(452, 226)
        Me.btnBrowseOutputDirectory.Name = "btnBrowseOutputDirectory"
        Me.btnBrowseOutputDirectory.Size = New System.Drawing.Size(28, 23)
        Me.btnBrowseOutputDirectory.TabIndex = 18
        Me.btnBrowseOutputDirectory.UseVisualStyleBackColor = False
        '
        'txtOutputDirectory
        '
        Me.txtOutputDirectory.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtOutputDirectory.Location = New System.Drawing.Point(106, 227)
        Me.txtOutputDirectory.Name = "txtOutputDirectory"
        Me.txtOutputDirectory.Size = New System.Drawing.Size(340, 20)
        Me.txtOutputDirectory.TabIndex = 17
        '
        'lblOutput
        '
        Me.lblOutput.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblOutput.AutoSize = True
        Me.lblOutput.Location = New System.Drawing.Point(13, 230)
        Me.lblOutput.Name = "lblOutput"
        Me.lblOutput.Size = New System.Drawing.Size(87, 13)
        Me.lblOutput.TabIndex = 16
        Me.lblOutput.Text = "Output Directory:"
        '
        'gbVariables
        '
        Me.gbVariables.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gbVariables.Controls.Add(Me.chkVariablesAll)
        Me.gbVariables.Controls.Add(Me.lstVariables)
        Me.gbVariables.Location = New System.Drawing.Point(248, 18)
        Me.gbVariables.Name = "gbVariables"
        Me.gbVariables.Size = New System.Drawing.Size(229, 203)
        Me.gbVariables.TabIndex = 9
        Me.gbVariables.TabStop = False
        Me.gbVariables.Text = "Variables"
        '
        'chkVariablesAll
        '
        Me.chkVariablesAll.AutoSize = True
        Me.chkVariablesAll.BackColor = System.Drawing.SystemColors.Control
        Me.chkVariablesAll.Location = New System.Drawing.Point(9, 17)
        Me.chkVariablesAll.Name = "chkVariablesAll"
        Me.chkVariablesAll.Size = New System.Drawing.Size(37, 17)
        Me.chkVariablesAll.TabIndex = 10
        Me.chkVariablesAll.Text = "All"
        Me.chkVariablesAll.UseVisualStyleBackColor = False
        '
        'lstVariables
        '
        Me.lstVariables.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lstVariables.FormattingEnabled = True
        Me.lstVariables.IntegralHeight = False
        Me.lstVariables.Location = New System.Drawing.Point(6, 35)
        Me.lstVariables.MultiColumn = True
        Me.lstVariables.Name = "lstVariables"
        Me.lstVariables.Size = New System.Drawing.Size(217, 162)
        Me.lstVariables.TabIndex = 8
        '
        'GroupBox1
        '
        Me.GroupBox1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox1.Controls.Add(Me.chkProfilesAll)
        Me.GroupBox1.Controls.Add(Me.lstProfiles)
        Me.GroupBox1.Location = New System.Drawing.Point(9, 19)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(233, 202)
        Me.GroupBox1.TabIndex = 8
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Profiles"
        '
        'chkProfilesAll
        '
        Me.chkProfilesAll.AutoSize = True
        Me.chkProfilesAll.Location = New System.Drawing.Point(9, 17)
        Me.chkProfilesAll.Name = "chkProfilesAll"
        Me.chkProfilesAll.Size = New System.Drawing.Size(37, 17)
        Me.chkProfilesAll.TabIndex = 9
        Me.chkProfilesAll.Text = "All"
        Me.chkProfilesAll.UseVisualStyleBackColor = True
        '
        'lstProfiles
        '
        Me.lstProfiles.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lstProfiles.FormattingEnabled = True
        Me.lstProfiles.IntegralHeight = False
        Me.lstProfiles.Location = New System.Drawing.Point(6, 35)
        Me.lstProfiles.MultiColumn = True
        Me.lstProfiles.Name = "lstProfiles"
        Me.lstProfiles.Size = New System.Drawing.Size(221, 161)
        Me.lstProfiles.TabIndex = 8
        '
        'btnClose
        '
        Me.btnClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnClose.Location = New System.Drawing.Point(425, 531)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(67, 23)
        Me.btnClose.TabIndex = 11
        Me.btnClose.Text = "Close"
        '
        'btnGenerateLayers
        '
        Me.btnGenerateLayers.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnGenerateLayers.Location = New System.Drawing.Point(6, 531)
        Me.btnGenerateLayers.Name = "btnGenerateLayers"
        Me.btnGenerateLayers.Size = New System.Drawing.Size(413, 23)
        Me.btnGenerateLayers.TabIndex = 10
        Me.btnGenerateLayers.Text = "Generate Layers"
        '
        'btnBrowsePlan
        '
        Me.btnBrowsePlan.BackColor = System.Drawing.Color.Transparent
        Me.btnBrowsePlan.Image = CType(resources.GetObject("btnBrowsePlan.Image"), System.Drawing.Image)
        Me.btnBrowsePlan.Location = New System.Drawing.Point(273, 10)
        Me.btnBrowsePlan.Name = "btnBrowsePlan"
        Me.btnBrowsePlan.Size = New System.Drawing.Size(28, 23)
        Me.btnBrowsePlan.TabIndex = 12
        Me.btnBrowsePlan.UseVisualStyleBackColor = False
        '
        'lblFilename
        '
        Me.lblFilename.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblFilename.AutoSize = True
        Me.lblFilename.Location = New System.Drawing.Point(307, 15)
        Me.lblFilename.Name = "lblFilename"
        Me.lblFilename.Size = New System.Drawing.Size(120, 13)
        Me.lblFilename.TabIndex = 13
        Me.lblFilename.Text = "(selected xml output file)"
        '
        'gbGeometry
        '
        Me.gbGeometry.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gbGeometry.Controls.Add(Me.cboLevee)
        Me.gbGeometry.Controls.Add(Me.lblLevee)
        Me.gbGeometry.Controls.Add(Me.chkUseExisting)
        Me.gbGeometry.Controls.Add(Me.btnShowInterpolationSurface)
        Me.gbGeometry.Controls.Add(Me.cboTransition)
        Me.gbGeometry.Controls.Add(Me.cboXS)
        Me.gbGeometry.Controls.Add(Me.lblXS)
        Me.gbGeometry.Controls.Add(Me.cboRiver)
        Me.gbGeometry.Controls.Add(Me.lblStream)
        Me.gbGeometry.Controls.Add(Me.cboSA)
        Me.gbGeometry.Controls.Add(Me.lblSA)
        Me.gbGeometry.Location = New System.Drawing.Point(9, 39)
        Me.gbGeometry.Name = "gbGeometry"
        Me.gbGeometry.Size = New System.Drawing.Size(483, 179)
        Me.gbGeometry.TabIndex = 16
        Me.gbGeometry.TabStop = False
        Me.gbGeometry.Text = "GARNEMEX-RAS Geometry/Interpolation Surface"
        '
        'cboLevee
        '
        Me.cboLevee.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboLevee.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboLevee.FormattingEnabled = True
        Me.cboLevee.Location = New System.Drawing.Point(93, 100)
        Me.cboLevee.Name = "cboLevee"
        Me.cboLevee.Size = New System.Drawing.Size(382, 21)
        Me.cboLevee.TabIndex = 43
        '
        'lblLevee
        '
        Me.lblLevee.AutoSize = True
        Me.lblLevee.Location = New System.Drawing.Point(9, 103)
        Me.lblLevee.Name = "lblLevee"
        Me.lblLevee.Size = New System.Drawing.Size(69, 13)
        Me.lblLevee.TabIndex = 42
        Me.lblLevee.Text = "Levee Layer:"
        '
        'chkUseExisting
        '
        Me.chkUseExisting.AutoSize = True
        Me.chkUseExisting.Location = New System.Drawing.Point(12, 131)
        Me.chkUseExisting.Name = "chkUseExisting"
        Me.chkUseExisting.Size = New System.Drawing.Size(164, 17)
        Me.chkUseExisting.TabIndex = 41
        Me.chkUseExisting.Text = "Use Existing Transition Lines:"
        Me.chkUseExisting.UseVisualStyleBackColor = True
        '
        'btnShowInterpolationSurface
        '
        Me.btnShowInterpolationSurface.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnShowInterpolationSurface.Location = New System.Drawing.Point(187, 154)
        Me.btnShowInterpolationSurface.Name = "btnShowInterpolationSurface"
        Me.btnShowInterpolationSurface.Size = New System.Drawing.Size(287, 20)
        Me.btnShowInterpolationSurface.TabIndex = 40
        Me.btnShowInterpolationSurface.Text = "Compute Interpolation Surface"
        Me.btnShowInterpolationSurface.UseVisualStyleBackColor = True
        '
        'cboTransition
        '
        Me.cboTransition.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboTransition.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboTransition.FormattingEnabled = True
        Me.cboTransition.Location = New System.Drawing.Point(189, 127)
        Me.cboTransition.Name = "cboTransition"
        Me.cboTransition.Size = New System.Drawing.Size(286, 21)
        Me.cboTransition.TabIndex = 39
        '
        'cboXS
        '
        Me.cboXS.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboXS.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboXS.FormattingEnabled = True
        Me.cboXS.Location = New System.Drawing.Point(94, 46)
        Me.cboXS.Name = "cboXS"
        Me.cboXS.Size = New System.Drawing.Size(382, 21)
        Me.cboXS.TabIndex = 35
        '
        'lblXS
        '
        Me.lblXS.AutoSize = True
        Me.lblXS.Location = New System.Drawing.Point(10, 49)
        Me.lblXS.Name = "lblXS"
        Me.lblXS.Size = New System.Drawing.Size(53, 13)
        Me.lblXS.TabIndex = 34
        Me.lblXS.Text = "XS Layer:"
        '
        'cboRiver
        '
        Me.cboRiver.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboRiver.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboRiver.FormattingEnabled = True
        Me.cboRiver.Location = New System.Drawing.Point(94, 19)
        Me.cboRiver.Name = "cboRiver"
        Me.cboRiver.Size = New System.Drawing.Size(382, 21)
        Me.cboRiver.TabIndex = 33
        '
        'lblStream
        '
        Me.lblStream.AutoSize = True
        Me.lblStream.Location = New System.Drawing.Point(10, 22)
        Me.lblStream.Name = "lblStream"
        Me.lblStream.Size = New System.Drawing.Size(64, 13)
        Me.lblStream.TabIndex = 32
        Me.lblStream.Text = "River Layer:"
        '
        'cboSA
        '
        Me.cboSA.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboSA.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboSA.FormattingEnabled = True
        Me.cboSA.Location = New System.Drawing.Point(94, 73)
        Me.cboSA.Name = "cboSA"
        Me.cboSA.Size = New System.Drawing.Size(382, 21)
        Me.cboSA.TabIndex = 18
        '
        'lblSA
        '
        Me.lblSA.AutoSize = True
        Me.lblSA.Location = New System.Drawing.Point(10, 76)
        Me.lblSA.Name = "lblSA"
        Me.lblSA.Size = New System.Drawing.Size(53, 13)
        Me.lblSA.TabIndex = 17
        Me.lblSA.Text = "SA Layer:"
        '
        'gBTerrain
        '
        Me.gBTerrain.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gBTerrain.Controls.Add(Me.btnTerrainAddFiles)
        Me.gBTerrain.Controls.Add(Me.btnTerrainCreate)
        Me.gBTerrain.Controls.Add(Me.cboTerrain)
        Me.gBTerrain.Controls.Add(Me.lblTerrain)
        Me.gBTerrain.Location = New System.Drawing.Point(9, 224)
        Me.gBTerrain.Name = "gBTerrain"
        Me.gBTerrain.Size = New System.Drawing.Size(483, 42)
        Me.gBTerrain.TabIndex = 17
        Me.gBTerrain.TabStop = False
        Me.gBTerrain.Text = "Ground Surface"
        '
        'btnTerrainAddFiles
        '
        Me.btnTerrainAddFiles.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnTerrainAddFiles.Location = New System.Drawing.Point(393, 14)
        Me.btnTerrainAddFiles.Name = "btnTerrainAddFiles"
        Me.btnTerrainAddFiles.Size = New System.Drawing.Size(87, 23)
        Me.btnTerrainAddFiles.TabIndex = 12
        Me.btnTerrainAddFiles.Text = "Add Files ..."
        Me.btnTerrainAddFiles.UseVisualStyleBackColor = True
        '
        'btnTerrainCreate
        '
        Me.btnTerrainCreate.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnTerrainCreate.Location = New System.Drawing.Point(300, 14)
        Me.btnTerrainCreate.Name = "btnTerrainCreate"
        Me.btnTerrainCreate.Size = New System.Drawing.Size(87, 23)
        Me.btnTerrainCreate.TabIndex = 11
        Me.btnTerrainCreate.Text = "New Terrain ..."
        Me.btnTerrainCreate.UseVisualStyleBackColor = True
        '
        'cboTerrain
        '
        Me.cboTerrain.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboTerrain.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboTerrain.FormattingEnabled = True
        Me.cboTerrain.Location = New System.Drawing.Point(97, 14)
        Me.cboTerrain.Name = "cboTerrain"
        Me.cboTerrain.Size = New System.Drawing.Size(197, 21)
        Me.cboTerrain.TabIndex = 10
        '
        'lblTerrain
        '
        Me.lblTerrain.AutoSize = True
        Me.lblTerrain.Location = New System.Drawing.Point(6, 19)
        Me.lblTerrain.Name = "lblTerrain"
        Me.lblTerrain.Size = New System.Drawing.Size(72, 13)
        Me.lblTerrain.TabIndex = 2
        Me.lblTerrain.Text = "Terrain Layer:"
        '
        'cmdDone
        '
        Me.cmdDone.Enabled = False
        Me.cmdDone.Location = New System.Drawing.Point(433, 14)
        Me.cmdDone.Name = "cmdDone"
        Me.cmdDone.Size = New System.Drawing.Size(49, 19)
        Me.cmdDone.TabIndex = 18
        Me.cmdDone.Text = "done"
        Me.cmdDone.UseVisualStyleBackColor = True
        Me.cmdDone.Visible = False
        '
        'FloodplainMapping
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(496, 566)
        Me.Controls.Add(Me.cmdDone)
        Me.Controls.Add(Me.gBTerrain)
        Me.Controls.Add(Me.gbGeometry)
        Me.Controls.Add(Me.lblFilename)
        Me.Controls.Add(Me.btnBrowsePlan)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.btnGenerateLayers)
        Me.Controls.Add(Me.gbHydraulicResults)
        Me.Controls.Add(Me.lblRASPlan)
        Me.Controls.Add(Me.cboPlan)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FloodplainMapping"
        Me.Text = "Floodplain Mapping"
        Me.gbHydraulicResults.ResumeLayout(False)
        Me.gbHydraulicResults.PerformLayout()
        Me.gbVariables.ResumeLayout(False)
        Me.gbVariables.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.gbGeometry.ResumeLayout(False)
        Me.gbGeometry.PerformLayout()
        Me.gBTerrain.ResumeLayout(False)
        Me.gBTerrain.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents cboPlan As System.Windows.Forms.ComboBox
    Friend WithEvents lblRASPlan As System.Windows.Forms.Label
    Friend WithEvents gbHydraulicResults As System.Windows.Forms.GroupBox
    Friend WithEvents gbVariables As System.Windows.Forms.GroupBox
    Friend WithEvents chkVariablesAll As System.Windows.Forms.CheckBox
    Friend WithEvents lstVariables As System.Windows.Forms.CheckedListBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents chkProfilesAll As System.Windows.Forms.CheckBox
    Friend WithEvents lstProfiles As System.Windows.Forms.CheckedListBox
  Friend WithEvents btnClose As System.Windows.Forms.Button
  Friend WithEvents btnGenerateLayers As System.Windows.Forms.Button
    Friend WithEvents btnBrowsePlan As System.Windows.Forms.Button
    Friend WithEvents lblFilename As System.Windows.Forms.Label
    Friend WithEvents btnBrowseOutputDirectory As System.Windows.Forms.Button
    Friend WithEvents txtOutputDirectory As System.Windows.Forms.TextBox
    Friend WithEvents lblOutput As System.Windows.Forms.Label
    Friend WithEvents ToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents gbGeometry As System.Windows.Forms.GroupBox
  Friend WithEvents cboSA As System.Windows.Forms.ComboBox
  Friend WithEvents lblSA As System.Windows.Forms.Label
  Friend WithEvents gBTerrain As System.Windows.Forms.GroupBox
  Friend WithEvents btnTerrainAddFiles As System.Windows.Forms.Button
  Friend WithEvents btnTerrainCreate As System.Windows.Forms.Button
  Friend WithEvents cboTerrain As System.Windows.Forms.ComboBox
  Friend WithEvents lblTerrain As System.Windows.Forms.Label
    Friend WithEvents btnShowInterpolationSurface As System.Windows.Forms.Button
    Friend WithEvents cboTransition As System.Windows.Forms.ComboBox
    Friend WithEvents cboXS As System.Windows.Forms.ComboBox
    Friend WithEvents lblXS As System.Windows.Forms.Label
    Friend WithEvents cboRiver As System.Windows.Forms.ComboBox
    Friend WithEvents lblStream As System.Windows.Forms.Label
    Friend WithEvents chkUseExisting As System.Windows.Forms.CheckBox
    Friend WithEvents cboLevee As System.Windows.Forms.ComboBox
    Friend WithEvents lblLevee As System.Windows.Forms.Label
    Friend WithEvents cmdDone As System.Windows.Forms.Button
End Class
