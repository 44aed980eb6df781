<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class RasGeometryProperties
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(RasGeometryProperties))
        Me.lblTerrain = New System.Windows.Forms.Label()
        Me.lblManningsN = New System.Windows.Forms.Label()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.gbAssociatedLayers = New System.Windows.Forms.GroupBox()
        Me.btnManageAssociations = New System.Windows.Forms.Button()
        Me.lblLCLayerName = New System.Windows.Forms.Label()
        Me.lblTerrainLayerName = New System.Windows.Forms.Label()
        Me.lblFileLabel = New System.Windows.Forms.Label()
        Me.lblTitleLabel = New System.Windows.Forms.Label()
        Me.lblFilename = New System.Windows.Forms.Label()
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.chkPlot = New System.Windows.Forms.CheckBox()
        Me.btnDetailed = New System.Windows.Forms.Button()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabSummary = New System.Windows.Forms.TabPage()
        Me.tbGeometryInfo = New System.Windows.Forms.TextBox()
        Me.TabEditor = New System.Windows.Forms.TabPage()
        Me.btnHelp = New System.Windows.Forms.Button()
        Me.cbSAElevVol = New System.Windows.Forms.CheckBox()
        Me.cbReachLengths = New System.Windows.Forms.CheckBox()
        Me.cbBankStations = New System.Windows.Forms.CheckBox()
        Me.cbRiverStations = New System.Windows.Forms.CheckBox()
        Me.cbElevations = New System.Windows.Forms.CheckBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lblXS = New System.Windows.Forms.Label()
        Me.gbAssociatedLayers.SuspendLayout()
        Me.TabControl1.SuspendLayout()
        Me.TabSummary.SuspendLayout()
        Me.TabEditor.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblTerrain
        '
        Me.lblTerrain.AutoSize = True
        Me.lblTerrain.Location = New System.Drawing.Point(12, 27)
        Me.lblTerrain.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblTerrain.Name = "lblTerrain"
        Me.lblTerrain.Size = New System.Drawing.Size(58, 17)
        Me.lblTerrain.TabIndex = 0
        Me.lblTerrain.Text = "Terrain:"
        '
        'lblManningsN
        '
        Me.lblManningsN.AutoSize = True
        Me.lblManningsN.Location = New System.Drawing.Point(12, 60)
        Me.lblManningsN.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblManningsN.Name = "lblManningsN"
        Me.lblManningsN.Size = New System.Drawing.Size(88, 17)
        Me.lblManningsN.TabIndex = 3
        Me.lblManningsN.Text = "Manning's n:"
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(499, 491)
        Me.btnClose.Margin = New System.Windows.Forms.Padding(4)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(100, 28)
        Me.btnClose.TabIndex = 9
        Me.btnClose.Text = "Close"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'gbAssociatedLayers
        '
        Me.gbAssociatedLayers.Controls.Add(Me.btnManageAssociations)
        Me.gbAssociatedLayers.Controls.Add(Me.lblLCLayerName)
        Me.gbAssociatedLayers.Controls.Add(Me.lblTerrainLayerName)
        Me.gbAssociatedLayers.Controls.Add(Me.lblTerrain)
        Me.gbAssociatedLayers.Controls.Add(Me.lblManningsN)
        Me.gbAssociatedLayers.Location = New System.Drawing.Point(16, 73)
        Me.gbAssociatedLayers.Margin = New System.Windows.Forms.Padding(4)
        Me.gbAssociatedLayers.Name = "gbAssociatedLayers"
        Me.gbAssociatedLayers.Padding = New System.Windows.Forms.Padding(4)
        Me.gbAssociatedLayers.Size = New System.Drawing.Size(584, 97)
        Me.gbAssociatedLayers.TabIndex = 10
        Me.gbAssociatedLayers.TabStop = False
        Me.gbAssociatedLayers.Text = "Associated Layers"
        '
        'btnManageAssociations
        '
        Me.btnManageAssociations.Location = New System.Drawing.Point(394, 61)
        Me.btnManageAssociations.Margin = New System.Windows.Forms.Padding(4)
        Me.btnManageAssociations.Name = "btnManageAssociations"
        Me.btnManageAssociations.Size = New System.Drawing.Size(181, 28)
        Me.btnManageAssociations.TabIndex = 10
        Me.btnManageAssociations.Text = "Manage Associations"
        Me.btnManageAssociations.UseVisualStyleBackColor = True
        '
        'lblLCLayerName
        '
        Me.lblLCLayerName.AutoSize = True
        Me.lblLCLayerName.Location = New System.Drawing.Point(116, 60)
        Me.lblLCLayerName.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblLCLayerName.Name = "lblLCLayerName"
        Me.lblLCLayerName.Size = New System.Drawing.Size(60, 17)
        Me.lblLCLayerName.TabIndex = 5
        Me.lblLCLayerName.Text = "lyrName"
        '
        'lblTerrainLayerName
        '
        Me.lblTerrainLayerName.AutoSize = True
        Me.lblTerrainLayerName.Location = New System.Drawing.Point(116, 27)
        Me.lblTerrainLayerName.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblTerrainLayerName.Name = "lblTerrainLayerName"
        Me.lblTerrainLayerName.Size = New System.Drawing.Size(60, 17)
        Me.lblTerrainLayerName.TabIndex = 4
        Me.lblTerrainLayerName.Text = "lyrName"
        '
        'lblFileLabel
        '
        Me.lblFileLabel.AutoSize = True
        Me.lblFileLabel.Location = New System.Drawing.Point(16, 11)
        Me.lblFileLabel.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblFileLabel.Name = "lblFileLabel"
        Me.lblFileLabel.Size = New System.Drawing.Size(69, 17)
        Me.lblFileLabel.TabIndex = 11
        Me.lblFileLabel.Text = "Filename:"
        '
        'lblTitleLabel
        '
        Me.lblTitleLabel.AutoSize = True
        Me.lblTitleLabel.Location = New System.Drawing.Point(16, 41)
        Me.lblTitleLabel.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblTitleLabel.Name = "lblTitleLabel"
        Me.lblTitleLabel.Size = New System.Drawing.Size(39, 17)
        Me.lblTitleLabel.TabIndex = 12
        Me.lblTitleLabel.Text = "Title:"
        '
        'lblFilename
        '
        Me.lblFilename.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblFilename.Location = New System.Drawing.Point(93, 11)
        Me.lblFilename.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblFilename.Name = "lblFilename"
        Me.lblFilename.Size = New System.Drawing.Size(501, 16)
        Me.lblFilename.TabIndex = 13
        Me.lblFilename.Text = "lblFilename"
        '
        'lblTitle
        '
        Me.lblTitle.AutoSize = True
        Me.lblTitle.Location = New System.Drawing.Point(93, 41)
        Me.lblTitle.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(49, 17)
        Me.lblTitle.TabIndex = 14
        Me.lblTitle.Text = "lblTitle"
        '
        'chkPlot
        '
        Me.chkPlot.AutoSize = True
        Me.chkPlot.Location = New System.Drawing.Point(32, 491)
        Me.chkPlot.Margin = New System.Windows.Forms.Padding(4)
        Me.chkPlot.Name = "chkPlot"
        Me.chkPlot.Size = New System.Drawing.Size(263, 21)
        Me.chkPlot.TabIndex = 15
        Me.chkPlot.Text = "Highlight entire hydraulic model limits"
        Me.chkPlot.UseVisualStyleBackColor = True
        '
        'btnDetailed
        '
        Me.btnDetailed.Location = New System.Drawing.Point(319, 491)
        Me.btnDetailed.Margin = New System.Windows.Forms.Padding(4)
        Me.btnDetailed.Name = "btnDetailed"
        Me.btnDetailed.Size = New System.Drawing.Size(141, 28)
        Me.btnDetailed.TabIndex = 17
        Me.btnDetailed.Text = "Detailed (Debug)"
        Me.btnDetailed.UseVisualStyleBackColor = True
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabSummary)
        Me.TabControl1.Controls.Add(Me.TabEditor)
        Me.TabControl1.Location = New System.Drawing.Point(16, 177)
        Me.TabControl1.Margin = New System.Windows.Forms.Padding(4)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(579, 306)
        Me.TabControl1.TabIndex = 18
        '
        'TabSummary
        '
        Me.TabSummary.Controls.Add(Me.tbGeometryInfo)
        Me.TabSummary.Location = New System.Drawing.Point(4, 25)
        Me.TabSummary.Margin = New System.Windows.Forms.Padding(4)
        Me.TabSummary.Name = "TabSummary"
        Me.TabSummary.Padding = New System.Windows.Forms.Padding(4)
        Me.TabSummary.Size = New System.Drawing.Size(571, 277)
        Me.TabSummary.TabIndex = 0
        Me.TabSummary.Text = "Summary"
        Me.TabSummary.UseVisualStyleBackColor = True
        '
        'tbGeometryInfo
        '
        Me.tbGeometryInfo.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbGeometryInfo.Location = New System.Drawing.Point(-1, 0)
        Me.tbGeometryInfo.Margin = New System.Windows.Forms.Padding(4)
        Me.tbGeometryInfo.Multiline = True
        Me.tbGeometryInfo.Name = "tbGeometryInfo"
        Me.tbGeometryInfo.Size = New System.Drawing.Size(565, 270)
        Me.tbGeometryInfo.TabIndex = 17
        '
        'TabEditor
        '
        Me.TabEditor.BackColor = System.Drawing.SystemColors.Control
        Me.TabEditor.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TabEditor.Controls.Add(Me.btnHelp)
        Me.TabEditor.Controls.Add(Me.cbSAElevVol)
        Me.TabEditor.Controls.Add(Me.cbReachLengths)
        Me.TabEditor.Controls.Add(Me.cbBankStations)
        Me.TabEditor.Controls.Add(Me.cbRiverStations)
        Me.TabEditor.Controls.Add(Me.cbElevations)
        Me.TabEditor.Controls.Add(Me.Label2)
        Me.TabEditor.Controls.Add(Me.Label1)
        Me.TabEditor.Controls.Add(Me.lblXS)
        Me.TabEditor.Location = New System.Drawing.Point(4, 25)
        Me.TabEditor.Margin = New System.Windows.Forms.Padding(4)
        Me.TabEditor.Name = "TabEditor"
        Me.TabEditor.Padding = New System.Windows.Forms.Padding(4)
        Me.TabEditor.Size = New System.Drawing.Size(571, 277)
        Me.TabEditor.TabIndex = 1
        Me.TabEditor.Text = "Editor"
        '
        'btnHelp
        '
        Me.btnHelp.BackColor = System.Drawing.SystemColors.Control
        Me.btnHelp.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnHelp.Location = New System.Drawing.Point(521, 9)
        Me.btnHelp.Margin = New System.Windows.Forms.Padding(4)
        Me.btnHelp.Name = "btnHelp"
        Me.btnHelp.Size = New System.Drawing.Size(33, 28)
        Me.btnHelp.TabIndex = 30
        Me.btnHelp.Text = "?"
        Me.btnHelp.UseVisualStyleBackColor = False
        '
        'cbSAElevVol
        '
        Me.cbSAElevVol.AutoSize = True
        Me.cbSAElevVol.Location = New System.Drawing.Point(33, 223)
        Me.cbSAElevVol.Margin = New System.Windows.Forms.Padding(4)
        Me.cbSAElevVol.Name = "cbSAElevVol"
        Me.cbSAElevVol.Size = New System.Drawing.Size(171, 21)
        Me.cbSAElevVol.TabIndex = 29
        Me.cbSAElevVol.Text = "Elevation -Volume Info"
        Me.cbSAElevVol.UseVisualStyleBackColor = True
        '
        'cbReachLengths
        '
        Me.cbReachLengths.AutoSize = True
        Me.cbReachLengths.Location = New System.Drawing.Point(33, 123)
        Me.cbReachLengths.Margin = New System.Windows.Forms.Padding(4)
        Me.cbReachLengths.Name = "cbReachLengths"
        Me.cbReachLengths.Size = New System.Drawing.Size(126, 21)
        Me.cbReachLengths.TabIndex = 28
        Me.cbReachLengths.Text = "Reach Lengths"
        Me.cbReachLengths.UseVisualStyleBackColor = True
        '
        'cbBankStations
        '
        Me.cbBankStations.AutoSize = True
        Me.cbBankStations.Location = New System.Drawing.Point(33, 103)
        Me.cbBankStations.Margin = New System.Windows.Forms.Padding(4)
        Me.cbBankStations.Name = "cbBankStations"
        Me.cbBankStations.Size = New System.Drawing.Size(124, 21)
        Me.cbBankStations.TabIndex = 27
        Me.cbBankStations.Text = "Banks Stations"
        Me.cbBankStations.UseVisualStyleBackColor = True
        '
        'cbRiverStations
        '
        Me.cbRiverStations.AutoSize = True
        Me.cbRiverStations.Location = New System.Drawing.Point(33, 84)
        Me.cbRiverStations.Margin = New System.Windows.Forms.Padding(4)
        Me.cbRiverStations.Name = "cbRiverStations"
        Me.cbRiverStations.Size = New System.Drawing.Size(118, 21)
        Me.cbRiverStations.TabIndex = 26
        Me.cbRiverStations.Text = "River Stations"
        Me.cbRiverStations.UseVisualStyleBackColor = True
        '
        'cbElevations
        '
        Me.cbElevations.AutoSize = True
        Me.cbElevations.Location = New System.Drawing.Point(33, 64)
        Me.cbElevations.Margin = New System.Windows.Forms.Padding(4)
        Me.cbElevations.Name = "cbElevations"
        Me.cbElevations.Size = New System.Drawing.Size(95, 21)
        Me.cbElevations.TabIndex = 24
        Me.cbElevations.Text = "Elevations"
        Me.cbElevations.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(8, 15)
        Me.Label2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(449, 17)
        Me.Label2.TabIndex = 23
        Me.Label2.Text = "Automatically Update Geometric Data When Editing Features"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(19, 203)
        Me.Label1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(103, 17)
        Me.Label1.TabIndex = 21
        Me.Label1.Text = "Storage Areas:"
        '
        'lblXS
        '
        Me.lblXS.AutoSize = True
        Me.lblXS.Location = New System.Drawing.Point(19, 43)
        Me.lblXS.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblXS.Name = "lblXS"
        Me.lblXS.Size = New System.Drawing.Size(106, 17)
        Me.lblXS.TabIndex = 20
        Me.lblXS.Text = "Cross Sections:"
        '
        'RasGeometryProperties
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(611, 532)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.btnDetailed)
        Me.Controls.Add(Me.chkPlot)
        Me.Controls.Add(Me.lblTitle)
        Me.Controls.Add(Me.lblFilename)
        Me.Controls.Add(Me.lblTitleLabel)
        Me.Controls.Add(Me.lblFileLabel)
        Me.Controls.Add(Me.gbAssociatedLayers)
        Me.Controls.Add(Me.btnClose)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.Name = "RasGeometryProperties"
        Me.Text = "RAS Geometry Properties"
        Me.gbAssociatedLayers.ResumeLayout(False)
        Me.gbAssociatedLayers.PerformLayout()
        Me.TabControl1.ResumeLayout(False)
        Me.TabSummary.ResumeLayout(False)
        Me.TabSummary.PerformLayout()
        Me.TabEditor.ResumeLayout(False)
        Me.TabEditor.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblTerrain As Label
    Friend WithEvents lblManningsN As Label
    Friend WithEvents btnClose As Button
    Friend WithEvents gbAssociatedLayers As GroupBox
    Friend WithEvents lblFileLabel As Label
    Friend WithEvents lblTitleLabel As Label
    Friend WithEvents lblFilename As Label
    Friend WithEvents lblTitle As Label
    Friend WithEvents chkPlot As CheckBox
    Friend WithEvents tbGeometryInfo As TextBox
    Friend WithEvents btnDetailed As Button
    Friend WithEvents TabControl1 As TabControl
    Friend WithEvents TabSummary As TabPage
    Friend WithEvents TabEditor As TabPage
    Friend WithEvents lblXS As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents cbSAElevVol As CheckBox
    Friend WithEvents cbReachLengths As CheckBox
    Friend WithEvents cbBankStations As CheckBox
    Friend WithEvents cbRiverStations As CheckBox
    Friend WithEvents cbElevations As CheckBox
    Friend WithEvents btnHelp As Button
    Friend WithEvents btnManageAssociations As Button
    Friend WithEvents lblLCLayerName As Label
    Friend WithEvents lblTerrainLayerName As Label
End Class
