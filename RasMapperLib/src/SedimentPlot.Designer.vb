<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SedimentPlot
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
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.tvwVariables = New System.Windows.Forms.TreeView()
        Me.tvwGeometry = New System.Windows.Forms.TreeView()
        Me.rbTimeSeries = New System.Windows.Forms.RadioButton()
        Me.rbProfile = New System.Windows.Forms.RadioButton()
        Me.scTop = New System.Windows.Forms.SplitContainer()
        Me.lstStationsPlotXS = New System.Windows.Forms.ListView()
        Me.rbXS = New System.Windows.Forms.RadioButton()
        Me.scBottom = New System.Windows.Forms.SplitContainer()
        Me.lstRSandProfiles = New System.Windows.Forms.ListView()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.lstSeries = New System.Windows.Forms.ListBox()
        Me.dgv = New System.Windows.Forms.DataGridView()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.ckMBLimits = New System.Windows.Forms.CheckBox()
        Me.ckWSE = New System.Windows.Forms.CheckBox()
        Me.plt = New RasMapperLib.OxyPlotHEC()
        Me.tabcntrl = New System.Windows.Forms.TabControl()
        Me.cmdAddFavorite = New System.Windows.Forms.Button()
        Me.cboSedPlotFavorites = New System.Windows.Forms.ComboBox()
        Me.cmdClearFavorites = New System.Windows.Forms.Button()
        Me.CmdPlay = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtPlayRate = New System.Windows.Forms.TextBox()
        CType(Me.scTop, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.scTop.Panel1.SuspendLayout()
        Me.scTop.Panel2.SuspendLayout()
        Me.scTop.SuspendLayout()
        CType(Me.scBottom, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.scBottom.Panel1.SuspendLayout()
        Me.scBottom.Panel2.SuspendLayout()
        Me.scBottom.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        CType(Me.dgv, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage1.SuspendLayout()
        Me.tabcntrl.SuspendLayout()
        Me.SuspendLayout()
        '
        'tvwVariables
        '
        Me.tvwVariables.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.tvwVariables.Location = New System.Drawing.Point(3, 3)
        Me.tvwVariables.Name = "tvwVariables"
        Me.tvwVariables.Size = New System.Drawing.Size(234, 187)
        Me.tvwVariables.TabIndex = 0
        '
        'tvwGeometry
        '
        Me.tvwGeometry.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.tvwGeometry.Location = New System.Drawing.Point(0, 0)
        Me.tvwGeometry.Name = "tvwGeometry"
        Me.tvwGeometry.Size = New System.Drawing.Size(234, 154)
        Me.tvwGeometry.TabIndex = 1
        '
        'rbTimeSeries
        '
        Me.rbTimeSeries.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.rbTimeSeries.AutoSize = True
        Me.rbTimeSeries.Location = New System.Drawing.Point(8, 196)
        Me.rbTimeSeries.Name = "rbTimeSeries"
        Me.rbTimeSeries.Size = New System.Drawing.Size(80, 17)
        Me.rbTimeSeries.TabIndex = 4
        Me.rbTimeSeries.TabStop = True
        Me.rbTimeSeries.Text = "Time Series"
        Me.rbTimeSeries.UseVisualStyleBackColor = True
        '
        'rbProfile
        '
        Me.rbProfile.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.rbProfile.AutoSize = True
        Me.rbProfile.Location = New System.Drawing.Point(94, 196)
        Me.rbProfile.Name = "rbProfile"
        Me.rbProfile.Size = New System.Drawing.Size(54, 17)
        Me.rbProfile.TabIndex = 5
        Me.rbProfile.TabStop = True
        Me.rbProfile.Text = "Profile"
        Me.rbProfile.UseVisualStyleBackColor = True
        '
        'scTop
        '
        Me.scTop.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.scTop.Location = New System.Drawing.Point(2, 3)
        Me.scTop.Name = "scTop"
        Me.scTop.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'scTop.Panel1
        '
        Me.scTop.Panel1.Controls.Add(Me.lstStationsPlotXS)
        Me.scTop.Panel1.Controls.Add(Me.rbXS)
        Me.scTop.Panel1.Controls.Add(Me.tvwVariables)
        Me.scTop.Panel1.Controls.Add(Me.rbProfile)
        Me.scTop.Panel1.Controls.Add(Me.rbTimeSeries)
        '
        'scTop.Panel2
        '
        Me.scTop.Panel2.Controls.Add(Me.scBottom)
        Me.scTop.Size = New System.Drawing.Size(241, 516)
        Me.scTop.SplitterDistance = 222
        Me.scTop.TabIndex = 7
        '
        'lstStationsPlotXS
        '
        Me.lstStationsPlotXS.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.lstStationsPlotXS.Location = New System.Drawing.Point(3, 3)
        Me.lstStationsPlotXS.Name = "lstStationsPlotXS"
        Me.lstStationsPlotXS.Size = New System.Drawing.Size(234, 186)
        Me.lstStationsPlotXS.TabIndex = 7
        Me.lstStationsPlotXS.UseCompatibleStateImageBehavior = False
        '
        'rbXS
        '
        Me.rbXS.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.rbXS.AutoSize = True
        Me.rbXS.Location = New System.Drawing.Point(154, 196)
        Me.rbXS.Name = "rbXS"
        Me.rbXS.Size = New System.Drawing.Size(39, 17)
        Me.rbXS.TabIndex = 6
        Me.rbXS.TabStop = True
        Me.rbXS.Text = "XS"
        Me.rbXS.UseVisualStyleBackColor = True
        '
        'scBottom
        '
        Me.scBottom.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.scBottom.Location = New System.Drawing.Point(3, 3)
        Me.scBottom.Name = "scBottom"
        Me.scBottom.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'scBottom.Panel1
        '
        Me.scBottom.Panel1.Controls.Add(Me.tvwGeometry)
        '
        'scBottom.Panel2
        '
        Me.scBottom.Panel2.Controls.Add(Me.lstRSandProfiles)
        Me.scBottom.Size = New System.Drawing.Size(238, 287)
        Me.scBottom.SplitterDistance = 153
        Me.scBottom.TabIndex = 8
        '
        'lstRSandProfiles
        '
        Me.lstRSandProfiles.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.lstRSandProfiles.Location = New System.Drawing.Point(0, 3)
        Me.lstRSandProfiles.Name = "lstRSandProfiles"
        Me.lstRSandProfiles.Size = New System.Drawing.Size(234, 108)
        Me.lstRSandProfiles.TabIndex = 0
        Me.lstRSandProfiles.UseCompatibleStateImageBehavior = False
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.lstSeries)
        Me.TabPage2.Controls.Add(Me.dgv)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(845, 481)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Table"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'lstSeries
        '
        Me.lstSeries.FormattingEnabled = True
        Me.lstSeries.Location = New System.Drawing.Point(0, 14)
        Me.lstSeries.Name = "lstSeries"
        Me.lstSeries.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.lstSeries.Size = New System.Drawing.Size(203, 459)
        Me.lstSeries.TabIndex = 1
        '
        'dgv
        '
        Me.dgv.AllowUserToAddRows = False
        Me.dgv.AllowUserToDeleteRows = False
        Me.dgv.AllowUserToResizeRows = False
        Me.dgv.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.dgv.CausesValidation = False
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgv.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.dgv.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgv.DefaultCellStyle = DataGridViewCellStyle2
        Me.dgv.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.dgv.Location = New System.Drawing.Point(209, 14)
        Me.dgv.Name = "dgv"
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgv.RowHeadersDefaultCellStyle = DataGridViewCellStyle3
        Me.dgv.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.dgv.Size = New System.Drawing.Size(568, 367)
        Me.dgv.TabIndex = 0
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.ckMBLimits)
        Me.TabPage1.Controls.Add(Me.ckWSE)
        Me.TabPage1.Controls.Add(Me.plt)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(845, 481)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Plot"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'ckMBLimits
        '
        Me.ckMBLimits.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ckMBLimits.AutoSize = True
        Me.ckMBLimits.Location = New System.Drawing.Point(747, 458)
        Me.ckMBLimits.Name = "ckMBLimits"
        Me.ckMBLimits.Size = New System.Drawing.Size(92, 17)
        Me.ckMBLimits.TabIndex = 2
        Me.ckMBLimits.Text = "Plot MB Limits"
        Me.ckMBLimits.UseVisualStyleBackColor = True
        '
        'ckWSE
        '
        Me.ckWSE.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ckWSE.AutoSize = True
        Me.ckWSE.Location = New System.Drawing.Point(669, 458)
        Me.ckWSE.Name = "ckWSE"
        Me.ckWSE.Size = New System.Drawing.Size(72, 17)
        Me.ckWSE.TabIndex = 1
        Me.ckWSE.Text = "Plot WSE"
        Me.ckWSE.UseVisualStyleBackColor = True
        '
        'plt
        '
        Me.plt.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.plt.Location = New System.Drawing.Point(6, 6)
        Me.plt.Name = "plt"
        Me.plt.PanCursor = System.Windows.Forms.Cursors.Hand
        Me.plt.Size = New System.Drawing.Size(833, 469)
        Me.plt.TabIndex = 0
        Me.plt.Text = "OxyPlotHEC1"
        Me.plt.ZoomHorizontalCursor = System.Windows.Forms.Cursors.SizeWE
        Me.plt.ZoomRectangleCursor = System.Windows.Forms.Cursors.SizeNWSE
        Me.plt.ZoomVerticalCursor = System.Windows.Forms.Cursors.SizeNS
        '
        'tabcntrl
        '
        Me.tabcntrl.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tabcntrl.Controls.Add(Me.TabPage1)
        Me.tabcntrl.Controls.Add(Me.TabPage2)
        Me.tabcntrl.Location = New System.Drawing.Point(249, 12)
        Me.tabcntrl.Name = "tabcntrl"
        Me.tabcntrl.SelectedIndex = 0
        Me.tabcntrl.Size = New System.Drawing.Size(853, 507)
        Me.tabcntrl.TabIndex = 3
        '
        'cmdAddFavorite
        '
        Me.cmdAddFavorite.Location = New System.Drawing.Point(778, 6)
        Me.cmdAddFavorite.Name = "cmdAddFavorite"
        Me.cmdAddFavorite.Size = New System.Drawing.Size(84, 22)
        Me.cmdAddFavorite.TabIndex = 10
        Me.cmdAddFavorite.Text = "Add Favorite"
        Me.cmdAddFavorite.UseVisualStyleBackColor = True
        '
        'cboSedPlotFavorites
        '
        Me.cboSedPlotFavorites.FormattingEnabled = True
        Me.cboSedPlotFavorites.Location = New System.Drawing.Point(967, 3)
        Me.cboSedPlotFavorites.Name = "cboSedPlotFavorites"
        Me.cboSedPlotFavorites.Size = New System.Drawing.Size(126, 21)
        Me.cboSedPlotFavorites.TabIndex = 11
        '
        'cmdClearFavorites
        '
        Me.cmdClearFavorites.Location = New System.Drawing.Point(868, 6)
        Me.cmdClearFavorites.Name = "cmdClearFavorites"
        Me.cmdClearFavorites.Size = New System.Drawing.Size(91, 22)
        Me.cmdClearFavorites.TabIndex = 12
        Me.cmdClearFavorites.Text = "Clear Favorites"
        Me.cmdClearFavorites.UseVisualStyleBackColor = True
        '
        'CmdPlay
        '
        Me.CmdPlay.Location = New System.Drawing.Point(582, 6)
        Me.CmdPlay.Name = "CmdPlay"
        Me.CmdPlay.Size = New System.Drawing.Size(44, 22)
        Me.CmdPlay.TabIndex = 13
        Me.CmdPlay.Text = "Play"
        Me.CmdPlay.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(531, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(45, 13)
        Me.Label1.TabIndex = 14
        Me.Label1.Text = "Animate"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(632, 11)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(50, 13)
        Me.Label2.TabIndex = 15
        Me.Label2.Text = "Prof/Sec"
        '
        'txtPlayRate
        '
        Me.txtPlayRate.Location = New System.Drawing.Point(687, 8)
        Me.txtPlayRate.Name = "txtPlayRate"
        Me.txtPlayRate.Size = New System.Drawing.Size(42, 20)
        Me.txtPlayRate.TabIndex = 16
        '
        'SedimentPlot
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1105, 524)
        Me.Controls.Add(Me.txtPlayRate)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.CmdPlay)
        Me.Controls.Add(Me.cmdClearFavorites)
        Me.Controls.Add(Me.cboSedPlotFavorites)
        Me.Controls.Add(Me.cmdAddFavorite)
        Me.Controls.Add(Me.scTop)
        Me.Controls.Add(Me.tabcntrl)
        Me.Name = "SedimentPlot"
        Me.Text = "SedimentPlot"
        Me.scTop.Panel1.ResumeLayout(False)
        Me.scTop.Panel1.PerformLayout()
        Me.scTop.Panel2.ResumeLayout(False)
        CType(Me.scTop, System.ComponentModel.ISupportInitialize).EndInit()
        Me.scTop.ResumeLayout(False)
        Me.scBottom.Panel1.ResumeLayout(False)
        Me.scBottom.Panel2.ResumeLayout(False)
        CType(Me.scBottom, System.ComponentModel.ISupportInitialize).EndInit()
        Me.scBottom.ResumeLayout(False)
        Me.TabPage2.ResumeLayout(False)
        CType(Me.dgv, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.tabcntrl.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents tvwVariables As System.Windows.Forms.TreeView
    Friend WithEvents tvwGeometry As System.Windows.Forms.TreeView
    Friend WithEvents rbTimeSeries As System.Windows.Forms.RadioButton
    Friend WithEvents rbProfile As System.Windows.Forms.RadioButton
    Friend WithEvents scTop As System.Windows.Forms.SplitContainer
    Friend WithEvents scBottom As System.Windows.Forms.SplitContainer
    Friend WithEvents lstRSandProfiles As System.Windows.Forms.ListView
    Friend WithEvents rbXS As System.Windows.Forms.RadioButton
    Friend WithEvents lstStationsPlotXS As System.Windows.Forms.ListView
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents lstSeries As System.Windows.Forms.ListBox
    Friend WithEvents dgv As System.Windows.Forms.DataGridView
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents plt As RasMapperLib.OxyPlotHEC
    Friend WithEvents tabcntrl As System.Windows.Forms.TabControl
    Friend WithEvents cmdAddFavorite As System.Windows.Forms.Button
    Friend WithEvents cboSedPlotFavorites As System.Windows.Forms.ComboBox
    Friend WithEvents cmdClearFavorites As System.Windows.Forms.Button
    Friend WithEvents CmdPlay As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtPlayRate As System.Windows.Forms.TextBox
    Friend WithEvents ckWSE As System.Windows.Forms.CheckBox
    Friend WithEvents ckMBLimits As System.Windows.Forms.CheckBox
End Class
