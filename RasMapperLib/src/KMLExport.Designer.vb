<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class KMLExport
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(KMLExport))
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.tbCellSize = New System.Windows.Forms.TextBox()
        Me.lblCellSize = New System.Windows.Forms.Label()
        Me.tbFilterTol = New System.Windows.Forms.TextBox()
        Me.lblFilterTol = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lblWSEValuesMethod = New System.Windows.Forms.Label()
        Me.cboWSEMethod = New System.Windows.Forms.ComboBox()
        Me.lblElevationPlottingMethod = New System.Windows.Forms.Label()
        Me.cboElevationMode = New System.Windows.Forms.ComboBox()
        Me.btnBrowse = New System.Windows.Forms.Button()
        Me.tbFilename = New System.Windows.Forms.TextBox()
        Me.lblFilename = New System.Windows.Forms.Label()
        Me.cbShapefile = New System.Windows.Forms.CheckBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.numUpDown = New System.Windows.Forms.NumericUpDown()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.btnHelpCalc = New System.Windows.Forms.Button()
        Me.GroupBox1.SuspendLayout()
        CType(Me.numUpDown, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOK.Location = New System.Drawing.Point(260, 264)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 5
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.Location = New System.Drawing.Point(341, 264)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 6
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'tbCellSize
        '
        Me.tbCellSize.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbCellSize.Location = New System.Drawing.Point(375, 45)
        Me.tbCellSize.Name = "tbCellSize"
        Me.tbCellSize.Size = New System.Drawing.Size(38, 20)
        Me.tbCellSize.TabIndex = 13
        Me.tbCellSize.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lblCellSize
        '
        Me.lblCellSize.Location = New System.Drawing.Point(18, 47)
        Me.lblCellSize.Name = "lblCellSize"
        Me.lblCellSize.Size = New System.Drawing.Size(281, 24)
        Me.lblCellSize.TabIndex = 15
        Me.lblCellSize.Text = "Interior Polygon (Cell) Size :"
        '
        'tbFilterTol
        '
        Me.tbFilterTol.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbFilterTol.Location = New System.Drawing.Point(375, 20)
        Me.tbFilterTol.Name = "tbFilterTol"
        Me.tbFilterTol.Size = New System.Drawing.Size(38, 20)
        Me.tbFilterTol.TabIndex = 12
        Me.tbFilterTol.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lblFilterTol
        '
        Me.lblFilterTol.Location = New System.Drawing.Point(18, 23)
        Me.lblFilterTol.Name = "lblFilterTol"
        Me.lblFilterTol.Size = New System.Drawing.Size(268, 21)
        Me.lblFilterTol.TabIndex = 14
        Me.lblFilterTol.Text = "Boundary Polygon Filter Tolerance:"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(18, 72)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(268, 20)
        Me.Label1.TabIndex = 17
        Me.Label1.Text = "Number of Decimal Places:"
        '
        'lblWSEValuesMethod
        '
        Me.lblWSEValuesMethod.Location = New System.Drawing.Point(18, 23)
        Me.lblWSEValuesMethod.Name = "lblWSEValuesMethod"
        Me.lblWSEValuesMethod.Size = New System.Drawing.Size(233, 17)
        Me.lblWSEValuesMethod.TabIndex = 18
        Me.lblWSEValuesMethod.Text = "Interior Polygon Values:"
        '
        'cboWSEMethod
        '
        Me.cboWSEMethod.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboWSEMethod.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboWSEMethod.FormattingEnabled = True
        Me.cboWSEMethod.Items.AddRange(New Object() {"Horizontal WSE", "Sloping WSE"})
        Me.cboWSEMethod.Location = New System.Drawing.Point(256, 20)
        Me.cboWSEMethod.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.cboWSEMethod.Name = "cboWSEMethod"
        Me.cboWSEMethod.Size = New System.Drawing.Size(156, 21)
        Me.cboWSEMethod.TabIndex = 19
        '
        'lblElevationPlottingMethod
        '
        Me.lblElevationPlottingMethod.Location = New System.Drawing.Point(18, 48)
        Me.lblElevationPlottingMethod.Name = "lblElevationPlottingMethod"
        Me.lblElevationPlottingMethod.Size = New System.Drawing.Size(233, 20)
        Me.lblElevationPlottingMethod.TabIndex = 20
        Me.lblElevationPlottingMethod.Text = "Water Surface Plotting Method:"
        '
        'cboElevationMode
        '
        Me.cboElevationMode.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboElevationMode.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboElevationMode.FormattingEnabled = True
        Me.cboElevationMode.Items.AddRange(New Object() {"Absolute", "Relative"})
        Me.cboElevationMode.Location = New System.Drawing.Point(256, 48)
        Me.cboElevationMode.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.cboElevationMode.Name = "cboElevationMode"
        Me.cboElevationMode.Size = New System.Drawing.Size(156, 21)
        Me.cboElevationMode.TabIndex = 21
        '
        'btnBrowse
        '
        Me.btnBrowse.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnBrowse.Image = CType(resources.GetObject("btnBrowse.Image"), System.Drawing.Image)
        Me.btnBrowse.Location = New System.Drawing.Point(398, 9)
        Me.btnBrowse.Name = "btnBrowse"
        Me.btnBrowse.Size = New System.Drawing.Size(24, 22)
        Me.btnBrowse.TabIndex = 68
        Me.btnBrowse.UseVisualStyleBackColor = True
        '
        'tbFilename
        '
        Me.tbFilename.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbFilename.Location = New System.Drawing.Point(68, 11)
        Me.tbFilename.Name = "tbFilename"
        Me.tbFilename.ReadOnly = True
        Me.tbFilename.Size = New System.Drawing.Size(325, 20)
        Me.tbFilename.TabIndex = 67
        Me.tbFilename.WordWrap = False
        '
        'lblFilename
        '
        Me.lblFilename.AutoSize = True
        Me.lblFilename.Location = New System.Drawing.Point(10, 13)
        Me.lblFilename.Name = "lblFilename"
        Me.lblFilename.Size = New System.Drawing.Size(52, 13)
        Me.lblFilename.TabIndex = 66
        Me.lblFilename.Text = "Filename:"
        '
        'cbShapefile
        '
        Me.cbShapefile.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cbShapefile.AutoSize = True
        Me.cbShapefile.Location = New System.Drawing.Point(12, 240)
        Me.cbShapefile.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.cbShapefile.Name = "cbShapefile"
        Me.cbShapefile.Size = New System.Drawing.Size(159, 17)
        Me.cbShapefile.TabIndex = 69
        Me.cbShapefile.Text = "Keep Intermediate Shapefile"
        Me.cbShapefile.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox1.Controls.Add(Me.numUpDown)
        Me.GroupBox1.Controls.Add(Me.lblFilterTol)
        Me.GroupBox1.Controls.Add(Me.tbFilterTol)
        Me.GroupBox1.Controls.Add(Me.lblCellSize)
        Me.GroupBox1.Controls.Add(Me.tbCellSize)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Location = New System.Drawing.Point(4, 44)
        Me.GroupBox1.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Padding = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.GroupBox1.Size = New System.Drawing.Size(418, 94)
        Me.GroupBox1.TabIndex = 70
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Inundation Polygon Options"
        '
        'numUpDown
        '
        Me.numUpDown.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.numUpDown.Location = New System.Drawing.Point(375, 68)
        Me.numUpDown.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.numUpDown.Maximum = New Decimal(New Integer() {3, 0, 0, 0})
        Me.numUpDown.Name = "numUpDown"
        Me.numUpDown.ReadOnly = True
        Me.numUpDown.Size = New System.Drawing.Size(37, 20)
        Me.numUpDown.TabIndex = 72
        Me.numUpDown.TabStop = False
        Me.numUpDown.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.numUpDown.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'GroupBox2
        '
        Me.GroupBox2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox2.Controls.Add(Me.cboElevationMode)
        Me.GroupBox2.Controls.Add(Me.lblWSEValuesMethod)
        Me.GroupBox2.Controls.Add(Me.cboWSEMethod)
        Me.GroupBox2.Controls.Add(Me.lblElevationPlottingMethod)
        Me.GroupBox2.Location = New System.Drawing.Point(4, 153)
        Me.GroupBox2.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Padding = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.GroupBox2.Size = New System.Drawing.Size(418, 75)
        Me.GroupBox2.TabIndex = 71
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Google Earth Options"
        '
        'btnHelpCalc
        '
        Me.btnHelpCalc.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnHelpCalc.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Bold)
        Me.btnHelpCalc.Location = New System.Drawing.Point(10, 264)
        Me.btnHelpCalc.Name = "btnHelpCalc"
        Me.btnHelpCalc.Size = New System.Drawing.Size(21, 23)
        Me.btnHelpCalc.TabIndex = 72
        Me.btnHelpCalc.Text = "?"
        Me.btnHelpCalc.UseVisualStyleBackColor = True
        '
        'KMLExport
        '
        Dim resources_rm As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(RASMapper))
        Me.Icon = CType(resources_rm.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(426, 297)
        Me.Controls.Add(Me.btnHelpCalc)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.cbShapefile)
        Me.Controls.Add(Me.btnBrowse)
        Me.Controls.Add(Me.tbFilename)
        Me.Controls.Add(Me.lblFilename)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "KMLExport"
        Me.Text = "3D KML Export"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        CType(Me.numUpDown, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox2.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents tbCellSize As System.Windows.Forms.TextBox
    Friend WithEvents lblCellSize As System.Windows.Forms.Label
    Friend WithEvents tbFilterTol As System.Windows.Forms.TextBox
    Friend WithEvents lblFilterTol As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lblWSEValuesMethod As System.Windows.Forms.Label
    Friend WithEvents cboWSEMethod As System.Windows.Forms.ComboBox
    Friend WithEvents lblElevationPlottingMethod As System.Windows.Forms.Label
    Friend WithEvents cboElevationMode As System.Windows.Forms.ComboBox
    Friend WithEvents btnBrowse As System.Windows.Forms.Button
    Friend WithEvents tbFilename As System.Windows.Forms.TextBox
    Friend WithEvents lblFilename As System.Windows.Forms.Label
    Friend WithEvents cbShapefile As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents numUpDown As System.Windows.Forms.NumericUpDown
    Friend WithEvents btnHelpCalc As System.Windows.Forms.Button
End Class
