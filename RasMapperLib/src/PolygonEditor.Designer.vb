<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PolygonEditor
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
        Me.cbElevationModificationType = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.tbName = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.tbElevation = New System.Windows.Forms.TextBox()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.lblSnapTol = New System.Windows.Forms.Label()
        Me.tbElevPtTol = New System.Windows.Forms.TextBox()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnApply = New System.Windows.Forms.Button()
        Me.cbUseShapeZ = New System.Windows.Forms.CheckBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.Button2 = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.lblLengthUnits = New System.Windows.Forms.Label()
        Me.rbConstElev = New System.Windows.Forms.RadioButton()
        Me.rbTerrainOrCtrlPts = New System.Windows.Forms.RadioButton()
        Me.rbUseShapeZ = New System.Windows.Forms.RadioButton()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'cbElevationModificationType
        '
        Me.cbElevationModificationType.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbElevationModificationType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbElevationModificationType.FormattingEnabled = True
        Me.cbElevationModificationType.Location = New System.Drawing.Point(151, 32)
        Me.cbElevationModificationType.Name = "cbElevationModificationType"
        Me.cbElevationModificationType.Size = New System.Drawing.Size(170, 21)
        Me.cbElevationModificationType.TabIndex = 1
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(9, 34)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(106, 13)
        Me.Label2.TabIndex = 58
        Me.Label2.Text = "Modification Method:"
        '
        'tbName
        '
        Me.tbName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbName.Location = New System.Drawing.Point(151, 7)
        Me.tbName.Name = "tbName"
        Me.tbName.Size = New System.Drawing.Size(170, 20)
        Me.tbName.TabIndex = 0
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(9, 7)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(38, 13)
        Me.Label1.TabIndex = 56
        Me.Label1.Text = "Name:"
        '
        'tbElevation
        '
        Me.tbElevation.Location = New System.Drawing.Point(162, 64)
        Me.tbElevation.Name = "tbElevation"
        Me.tbElevation.Size = New System.Drawing.Size(46, 20)
        Me.tbElevation.TabIndex = 2
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOK.Location = New System.Drawing.Point(83, 202)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 3
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'lblSnapTol
        '
        Me.lblSnapTol.AutoSize = True
        Me.lblSnapTol.Location = New System.Drawing.Point(42, 175)
        Me.lblSnapTol.Name = "lblSnapTol"
        Me.lblSnapTol.Size = New System.Drawing.Size(100, 13)
        Me.lblSnapTol.TabIndex = 61
        Me.lblSnapTol.Text = "Snapping Distance:"
        '
        'tbElevPtTol
        '
        Me.tbElevPtTol.Location = New System.Drawing.Point(174, 173)
        Me.tbElevPtTol.Name = "tbElevPtTol"
        Me.tbElevPtTol.Size = New System.Drawing.Size(46, 20)
        Me.tbElevPtTol.TabIndex = 62
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(164, 202)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 63
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnApply
        '
        Me.btnApply.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnApply.Location = New System.Drawing.Point(245, 202)
        Me.btnApply.Name = "btnApply"
        Me.btnApply.Size = New System.Drawing.Size(75, 23)
        Me.btnApply.TabIndex = 64
        Me.btnApply.Text = "Apply"
        Me.btnApply.UseVisualStyleBackColor = True
        '
        'cbUseShapeZ
        '
        Me.cbUseShapeZ.Location = New System.Drawing.Point(0, 0)
        Me.cbUseShapeZ.Name = "cbUseShapeZ"
        Me.cbUseShapeZ.Size = New System.Drawing.Size(104, 24)
        Me.cbUseShapeZ.TabIndex = 0
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(30, 88)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(196, 13)
        Me.Label3.TabIndex = 70
        Me.Label3.Text = "* Perimeter control points have no effect"
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(0, 0)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(75, 23)
        Me.Button1.TabIndex = 0
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(226, 171)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(23, 23)
        Me.Button2.TabIndex = 68
        Me.Button2.Text = "?"
        Me.ToolTip1.SetToolTip(Me.Button2, "The distance a perimeter control point will snap to the polygon")
        Me.Button2.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.lblLengthUnits)
        Me.GroupBox1.Controls.Add(Me.rbConstElev)
        Me.GroupBox1.Controls.Add(Me.rbTerrainOrCtrlPts)
        Me.GroupBox1.Controls.Add(Me.rbUseShapeZ)
        Me.GroupBox1.Controls.Add(Me.tbElevation)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 59)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(303, 108)
        Me.GroupBox1.TabIndex = 69
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Perimeter Profile Mode"
        '
        'lblLengthUnits
        '
        Me.lblLengthUnits.AutoSize = True
        Me.lblLengthUnits.Location = New System.Drawing.Point(214, 69)
        Me.lblLengthUnits.Name = "lblLengthUnits"
        Me.lblLengthUnits.Size = New System.Drawing.Size(20, 13)
        Me.lblLengthUnits.TabIndex = 3
        Me.lblLengthUnits.Text = "ft *"
        '
        'rbConstElev
        '
        Me.rbConstElev.AutoSize = True
        Me.rbConstElev.Location = New System.Drawing.Point(13, 65)
        Me.rbConstElev.Name = "rbConstElev"
        Me.rbConstElev.Size = New System.Drawing.Size(139, 17)
        Me.rbConstElev.TabIndex = 2
        Me.rbConstElev.TabStop = True
        Me.rbConstElev.Text = "Use Constant Elevation:"
        Me.rbConstElev.UseVisualStyleBackColor = True
        '
        'rbTerrainOrCtrlPts
        '
        Me.rbTerrainOrCtrlPts.AutoSize = True
        Me.rbTerrainOrCtrlPts.Location = New System.Drawing.Point(13, 19)
        Me.rbTerrainOrCtrlPts.Name = "rbTerrainOrCtrlPts"
        Me.rbTerrainOrCtrlPts.Size = New System.Drawing.Size(262, 17)
        Me.rbTerrainOrCtrlPts.TabIndex = 1
        Me.rbTerrainOrCtrlPts.TabStop = True
        Me.rbTerrainOrCtrlPts.Text = "Use Terrain Elevations OR Control Points Override"
        Me.rbTerrainOrCtrlPts.UseVisualStyleBackColor = True
        '
        'rbUseShapeZ
        '
        Me.rbUseShapeZ.AutoSize = True
        Me.rbUseShapeZ.Location = New System.Drawing.Point(13, 41)
        Me.rbUseShapeZ.Name = "rbUseShapeZ"
        Me.rbUseShapeZ.Size = New System.Drawing.Size(186, 17)
        Me.rbUseShapeZ.TabIndex = 0
        Me.rbUseShapeZ.TabStop = True
        Me.rbUseShapeZ.Text = "Use Imported Shapefile Z values *"
        Me.rbUseShapeZ.UseVisualStyleBackColor = True
        '
        'PolygonEditor
        '
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(RASMapper))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(327, 236)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.btnApply)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.tbElevPtTol)
        Me.Controls.Add(Me.lblSnapTol)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.cbElevationModificationType)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.tbName)
        Me.Controls.Add(Me.Label1)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "PolygonEditor"
        Me.Text = "Polygon Editor"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cbElevationModificationType As ComboBox
    Friend WithEvents Label2 As Label
    Friend WithEvents tbName As TextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents tbElevation As TextBox
    Friend WithEvents btnOK As Button
    Friend WithEvents lblSnapTol As Label
    Friend WithEvents tbElevPtTol As TextBox
    Friend WithEvents btnCancel As Button
    Friend WithEvents btnApply As Button
    Friend WithEvents cbUseShapeZ As CheckBox
    Friend WithEvents Label3 As Label
    Friend WithEvents Button1 As Button
    Friend WithEvents ToolTip1 As ToolTip
    Friend WithEvents Button2 As Button
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents rbConstElev As RadioButton
    Friend WithEvents rbTerrainOrCtrlPts As RadioButton
    Friend WithEvents rbUseShapeZ As RadioButton
    Friend WithEvents lblLengthUnits As Label
End Class
