<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GroundLineEditor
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(GroundLineEditor))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.tbName = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cbElevationModificationType = New System.Windows.Forms.ComboBox()
        Me.tbWidth = New System.Windows.Forms.TextBox()
        Me.lblWidth = New System.Windows.Forms.Label()
        Me.tbLeftSlope = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.tbRightSlope = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.tbMaxReach = New System.Windows.Forms.TextBox()
        Me.lblLimits = New System.Windows.Forms.Label()
        Me.lblSnapTol = New System.Windows.Forms.Label()
        Me.tbElevPtTol = New System.Windows.Forms.TextBox()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.pnlXS = New System.Windows.Forms.Panel()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.dgvStaElev = New System.Windows.Forms.DataGridView()
        Me.pnlProfile = New System.Windows.Forms.Panel()
        Me.btnImport = New System.Windows.Forms.Button()
        Me.tabControlPoints = New System.Windows.Forms.TabControl()
        Me.tabStaElev = New System.Windows.Forms.TabPage()
        Me.btnImport2 = New System.Windows.Forms.Button()
        Me.btnSetDecimalStaElev = New System.Windows.Forms.Button()
        Me.btnPasteStaElev = New System.Windows.Forms.Button()
        Me.btnCopyStaElev = New System.Windows.Forms.Button()
        Me.tabXY = New System.Windows.Forms.TabPage()
        Me.btnSetDecimalXY = New System.Windows.Forms.Button()
        Me.btnPasteXY = New System.Windows.Forms.Button()
        Me.btnCopyXY = New System.Windows.Forms.Button()
        Me.dgvXY = New System.Windows.Forms.DataGridView()
        Me.lblLineLength = New System.Windows.Forms.Label()
        Me.cbComputeTin = New System.Windows.Forms.CheckBox()
        Me.chkPlotGround = New System.Windows.Forms.CheckBox()
        CType(Me.dgvStaElev, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tabControlPoints.SuspendLayout()
        Me.tabStaElev.SuspendLayout()
        Me.tabXY.SuspendLayout()
        CType(Me.dgvXY, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(10, 17)
        Me.Label1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(55, 20)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Name:"
        '
        'tbName
        '
        Me.tbName.Location = New System.Drawing.Point(189, 14)
        Me.tbName.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.tbName.Name = "tbName"
        Me.tbName.Size = New System.Drawing.Size(241, 26)
        Me.tbName.TabIndex = 1
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(10, 63)
        Me.Label2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(160, 20)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Modification Method: "
        '
        'cbElevationModificationType
        '
        Me.cbElevationModificationType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbElevationModificationType.FormattingEnabled = True
        Me.cbElevationModificationType.Location = New System.Drawing.Point(189, 54)
        Me.cbElevationModificationType.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.cbElevationModificationType.Name = "cbElevationModificationType"
        Me.cbElevationModificationType.Size = New System.Drawing.Size(241, 28)
        Me.cbElevationModificationType.TabIndex = 3
        '
        'tbWidth
        '
        Me.tbWidth.Location = New System.Drawing.Point(189, 94)
        Me.tbWidth.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.tbWidth.Name = "tbWidth"
        Me.tbWidth.Size = New System.Drawing.Size(67, 26)
        Me.tbWidth.TabIndex = 7
        '
        'lblWidth
        '
        Me.lblWidth.AutoSize = True
        Me.lblWidth.Location = New System.Drawing.Point(10, 100)
        Me.lblWidth.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblWidth.Name = "lblWidth"
        Me.lblWidth.Size = New System.Drawing.Size(89, 20)
        Me.lblWidth.TabIndex = 6
        Me.lblWidth.Text = "Top Width: "
        '
        'tbLeftSlope
        '
        Me.tbLeftSlope.Location = New System.Drawing.Point(189, 134)
        Me.tbLeftSlope.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.tbLeftSlope.Name = "tbLeftSlope"
        Me.tbLeftSlope.Size = New System.Drawing.Size(67, 26)
        Me.tbLeftSlope.TabIndex = 9
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(10, 137)
        Me.Label3.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(167, 20)
        Me.Label3.TabIndex = 8
        Me.Label3.Text = "Left Side Slope (H:V): "
        '
        'tbRightSlope
        '
        Me.tbRightSlope.Location = New System.Drawing.Point(189, 174)
        Me.tbRightSlope.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.tbRightSlope.Name = "tbRightSlope"
        Me.tbRightSlope.Size = New System.Drawing.Size(67, 26)
        Me.tbRightSlope.TabIndex = 11
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(10, 177)
        Me.Label4.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(177, 20)
        Me.Label4.TabIndex = 10
        Me.Label4.Text = "Right Side Slope (H:V): "
        '
        'tbMaxReach
        '
        Me.tbMaxReach.Location = New System.Drawing.Point(189, 214)
        Me.tbMaxReach.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.tbMaxReach.Name = "tbMaxReach"
        Me.tbMaxReach.Size = New System.Drawing.Size(67, 26)
        Me.tbMaxReach.TabIndex = 13
        '
        'lblLimits
        '
        Me.lblLimits.AutoSize = True
        Me.lblLimits.Location = New System.Drawing.Point(10, 220)
        Me.lblLimits.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblLimits.Name = "lblLimits"
        Me.lblLimits.Size = New System.Drawing.Size(137, 20)
        Me.lblLimits.TabIndex = 12
        Me.lblLimits.Text = "Max Extent Width:"
        '
        'lblSnapTol
        '
        Me.lblSnapTol.AutoSize = True
        Me.lblSnapTol.Location = New System.Drawing.Point(12, 303)
        Me.lblSnapTol.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblSnapTol.Name = "lblSnapTol"
        Me.lblSnapTol.Size = New System.Drawing.Size(247, 20)
        Me.lblSnapTol.TabIndex = 14
        Me.lblSnapTol.Text = "Control Point Snapping Distance: "
        '
        'tbElevPtTol
        '
        Me.tbElevPtTol.Location = New System.Drawing.Point(315, 298)
        Me.tbElevPtTol.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.tbElevPtTol.Name = "tbElevPtTol"
        Me.tbElevPtTol.Size = New System.Drawing.Size(67, 26)
        Me.tbElevPtTol.TabIndex = 15
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOK.Location = New System.Drawing.Point(762, 665)
        Me.btnOK.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(112, 35)
        Me.btnOK.TabIndex = 17
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'pnlXS
        '
        Me.pnlXS.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlXS.Location = New System.Drawing.Point(440, 18)
        Me.pnlXS.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.pnlXS.Name = "pnlXS"
        Me.pnlXS.Size = New System.Drawing.Size(556, 305)
        Me.pnlXS.TabIndex = 18
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.Location = New System.Drawing.Point(884, 665)
        Me.btnCancel.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(112, 35)
        Me.btnCancel.TabIndex = 19
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'dgvStaElev
        '
        Me.dgvStaElev.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgvStaElev.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvStaElev.Location = New System.Drawing.Point(0, 49)
        Me.dgvStaElev.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.dgvStaElev.Name = "dgvStaElev"
        Me.dgvStaElev.RowHeadersWidth = 51
        Me.dgvStaElev.Size = New System.Drawing.Size(412, 214)
        Me.dgvStaElev.TabIndex = 20
        '
        'pnlProfile
        '
        Me.pnlProfile.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlProfile.Location = New System.Drawing.Point(440, 334)
        Me.pnlProfile.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.pnlProfile.Name = "pnlProfile"
        Me.pnlProfile.Size = New System.Drawing.Size(556, 322)
        Me.pnlProfile.TabIndex = 19
        '
        'btnImport
        '
        Me.btnImport.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnImport.Location = New System.Drawing.Point(174, 12)
        Me.btnImport.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.btnImport.Name = "btnImport"
        Me.btnImport.Size = New System.Drawing.Size(234, 31)
        Me.btnImport.TabIndex = 21
        Me.btnImport.Text = "Import From ShapeFile"
        Me.btnImport.UseVisualStyleBackColor = True
        '
        'tabControlPoints
        '
        Me.tabControlPoints.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.tabControlPoints.Controls.Add(Me.tabStaElev)
        Me.tabControlPoints.Controls.Add(Me.tabXY)
        Me.tabControlPoints.Location = New System.Drawing.Point(14, 360)
        Me.tabControlPoints.Name = "tabControlPoints"
        Me.tabControlPoints.SelectedIndex = 0
        Me.tabControlPoints.Size = New System.Drawing.Size(422, 294)
        Me.tabControlPoints.TabIndex = 24
        '
        'tabStaElev
        '
        Me.tabStaElev.Controls.Add(Me.btnImport2)
        Me.tabStaElev.Controls.Add(Me.btnSetDecimalStaElev)
        Me.tabStaElev.Controls.Add(Me.btnPasteStaElev)
        Me.tabStaElev.Controls.Add(Me.btnCopyStaElev)
        Me.tabStaElev.Controls.Add(Me.dgvStaElev)
        Me.tabStaElev.Location = New System.Drawing.Point(4, 29)
        Me.tabStaElev.Name = "tabStaElev"
        Me.tabStaElev.Padding = New System.Windows.Forms.Padding(3, 3, 3, 3)
        Me.tabStaElev.Size = New System.Drawing.Size(414, 261)
        Me.tabStaElev.TabIndex = 0
        Me.tabStaElev.Text = "Station-Elevation"
        Me.tabStaElev.UseVisualStyleBackColor = True
        '
        'btnImport2
        '
        Me.btnImport2.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnImport2.Location = New System.Drawing.Point(174, 12)
        Me.btnImport2.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.btnImport2.Name = "btnImport2"
        Me.btnImport2.Size = New System.Drawing.Size(234, 31)
        Me.btnImport2.TabIndex = 63
        Me.btnImport2.Text = "Import From ShapeFile"
        Me.btnImport2.UseVisualStyleBackColor = True
        '
        'btnSetDecimalStaElev
        '
        Me.btnSetDecimalStaElev.Image = CType(resources.GetObject("btnSetDecimalStaElev.Image"), System.Drawing.Image)
        Me.btnSetDecimalStaElev.Location = New System.Drawing.Point(94, 9)
        Me.btnSetDecimalStaElev.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.btnSetDecimalStaElev.Name = "btnSetDecimalStaElev"
        Me.btnSetDecimalStaElev.Size = New System.Drawing.Size(34, 35)
        Me.btnSetDecimalStaElev.TabIndex = 62
        Me.btnSetDecimalStaElev.UseVisualStyleBackColor = True
        '
        'btnPasteStaElev
        '
        Me.btnPasteStaElev.Image = CType(resources.GetObject("btnPasteStaElev.Image"), System.Drawing.Image)
        Me.btnPasteStaElev.Location = New System.Drawing.Point(51, 9)
        Me.btnPasteStaElev.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.btnPasteStaElev.Name = "btnPasteStaElev"
        Me.btnPasteStaElev.Size = New System.Drawing.Size(34, 35)
        Me.btnPasteStaElev.TabIndex = 61
        Me.btnPasteStaElev.UseVisualStyleBackColor = True
        '
        'btnCopyStaElev
        '
        Me.btnCopyStaElev.Image = CType(resources.GetObject("btnCopyStaElev.Image"), System.Drawing.Image)
        Me.btnCopyStaElev.Location = New System.Drawing.Point(8, 9)
        Me.btnCopyStaElev.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.btnCopyStaElev.Name = "btnCopyStaElev"
        Me.btnCopyStaElev.Size = New System.Drawing.Size(34, 35)
        Me.btnCopyStaElev.TabIndex = 60
        Me.btnCopyStaElev.UseVisualStyleBackColor = True
        '
        'tabXY
        '
        Me.tabXY.Controls.Add(Me.btnSetDecimalXY)
        Me.tabXY.Controls.Add(Me.btnPasteXY)
        Me.tabXY.Controls.Add(Me.btnCopyXY)
        Me.tabXY.Controls.Add(Me.btnImport)
        Me.tabXY.Controls.Add(Me.dgvXY)
        Me.tabXY.Location = New System.Drawing.Point(4, 29)
        Me.tabXY.Name = "tabXY"
        Me.tabXY.Padding = New System.Windows.Forms.Padding(3, 3, 3, 3)
        Me.tabXY.Size = New System.Drawing.Size(414, 379)
        Me.tabXY.TabIndex = 1
        Me.tabXY.Text = "X,Y Data"
        Me.tabXY.UseVisualStyleBackColor = True
        '
        'btnSetDecimalXY
        '
        Me.btnSetDecimalXY.Image = CType(resources.GetObject("btnSetDecimalXY.Image"), System.Drawing.Image)
        Me.btnSetDecimalXY.Location = New System.Drawing.Point(94, 9)
        Me.btnSetDecimalXY.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.btnSetDecimalXY.Name = "btnSetDecimalXY"
        Me.btnSetDecimalXY.Size = New System.Drawing.Size(34, 35)
        Me.btnSetDecimalXY.TabIndex = 63
        Me.btnSetDecimalXY.UseVisualStyleBackColor = True
        '
        'btnPasteXY
        '
        Me.btnPasteXY.Image = CType(resources.GetObject("btnPasteXY.Image"), System.Drawing.Image)
        Me.btnPasteXY.Location = New System.Drawing.Point(51, 9)
        Me.btnPasteXY.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.btnPasteXY.Name = "btnPasteXY"
        Me.btnPasteXY.Size = New System.Drawing.Size(34, 35)
        Me.btnPasteXY.TabIndex = 61
        Me.btnPasteXY.UseVisualStyleBackColor = True
        '
        'btnCopyXY
        '
        Me.btnCopyXY.Image = CType(resources.GetObject("btnCopyXY.Image"), System.Drawing.Image)
        Me.btnCopyXY.Location = New System.Drawing.Point(8, 9)
        Me.btnCopyXY.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.btnCopyXY.Name = "btnCopyXY"
        Me.btnCopyXY.Size = New System.Drawing.Size(34, 35)
        Me.btnCopyXY.TabIndex = 60
        Me.btnCopyXY.UseVisualStyleBackColor = True
        '
        'dgvXY
        '
        Me.dgvXY.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgvXY.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvXY.Location = New System.Drawing.Point(0, 49)
        Me.dgvXY.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.dgvXY.Name = "dgvXY"
        Me.dgvXY.RowHeadersWidth = 51
        Me.dgvXY.Size = New System.Drawing.Size(412, 491)
        Me.dgvXY.TabIndex = 0
        '
        'lblLineLength
        '
        Me.lblLineLength.AutoSize = True
        Me.lblLineLength.Location = New System.Drawing.Point(15, 335)
        Me.lblLineLength.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblLineLength.Name = "lblLineLength"
        Me.lblLineLength.Size = New System.Drawing.Size(124, 20)
        Me.lblLineLength.TabIndex = 25
        Me.lblLineLength.Text = "Polyline Length: "
        '
        'cbComputeTin
        '
        Me.cbComputeTin.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cbComputeTin.AutoSize = True
        Me.cbComputeTin.Checked = True
        Me.cbComputeTin.CheckState = System.Windows.Forms.CheckState.Checked
        Me.cbComputeTin.Location = New System.Drawing.Point(15, 669)
        Me.cbComputeTin.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.cbComputeTin.Name = "cbComputeTin"
        Me.cbComputeTin.Size = New System.Drawing.Size(335, 24)
        Me.cbComputeTin.TabIndex = 0
        Me.cbComputeTin.Text = "Update Terrain and Plots On Data Change"
        Me.cbComputeTin.UseVisualStyleBackColor = True
        '
        'chkPlotGround
        '
        Me.chkPlotGround.AutoSize = True
        Me.chkPlotGround.Location = New System.Drawing.Point(315, 137)
        Me.chkPlotGround.Name = "chkPlotGround"
        Me.chkPlotGround.Size = New System.Drawing.Size(115, 24)
        Me.chkPlotGround.TabIndex = 0
        Me.chkPlotGround.Text = "Plot Terrain"
        Me.chkPlotGround.UseVisualStyleBackColor = True
        '
        'GroundLineEditor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 20.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1005, 710)
        Me.Controls.Add(Me.chkPlotGround)
        Me.Controls.Add(Me.cbComputeTin)
        Me.Controls.Add(Me.lblLineLength)
        Me.Controls.Add(Me.tabControlPoints)
        Me.Controls.Add(Me.pnlProfile)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.pnlXS)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.tbElevPtTol)
        Me.Controls.Add(Me.lblSnapTol)
        Me.Controls.Add(Me.tbMaxReach)
        Me.Controls.Add(Me.lblLimits)
        Me.Controls.Add(Me.tbRightSlope)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.tbLeftSlope)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.tbWidth)
        Me.Controls.Add(Me.lblWidth)
        Me.Controls.Add(Me.cbElevationModificationType)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.tbName)
        Me.Controls.Add(Me.Label1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "GroundLineEditor"
        Me.Text = "Ground Line Editor"
        CType(Me.dgvStaElev, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tabControlPoints.ResumeLayout(False)
        Me.tabStaElev.ResumeLayout(False)
        Me.tabXY.ResumeLayout(False)
        CType(Me.dgvXY, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Label1 As Label
    Friend WithEvents tbName As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents cbElevationModificationType As ComboBox
    Friend WithEvents tbWidth As TextBox
    Friend WithEvents lblWidth As Label
    Friend WithEvents tbLeftSlope As TextBox
    Friend WithEvents Label3 As Label
    Friend WithEvents tbRightSlope As TextBox
    Friend WithEvents Label4 As Label
    Friend WithEvents tbMaxReach As TextBox
    Friend WithEvents lblLimits As Label
    Friend WithEvents lblSnapTol As Label
    Friend WithEvents tbElevPtTol As TextBox
    Friend WithEvents btnOK As Button
    Friend WithEvents pnlXS As Panel
    Friend WithEvents btnCancel As Button
    Friend WithEvents dgvStaElev As DataGridView
    Friend WithEvents pnlProfile As Panel
    Friend WithEvents btnImport As Button
    Friend WithEvents tabControlPoints As TabControl
    Friend WithEvents tabStaElev As TabPage
    Friend WithEvents tabXY As TabPage
    Friend WithEvents btnPasteStaElev As Button
    Friend WithEvents btnCopyStaElev As Button
    Friend WithEvents dgvXY As DataGridView
    Friend WithEvents btnPasteXY As Button
    Friend WithEvents btnCopyXY As Button
    Friend WithEvents btnSetDecimalStaElev As Button
    Friend WithEvents lblLineLength As Label
    Friend WithEvents cbComputeTin As CheckBox
    Friend WithEvents btnSetDecimalXY As Button
    Friend WithEvents chkPlotGround As CheckBox
    Friend WithEvents btnImport2 As Button
End Class
