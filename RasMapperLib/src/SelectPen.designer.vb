<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SelectPen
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
        Me.lblTransparency = New System.Windows.Forms.Label()
        Me.cboWidth = New System.Windows.Forms.ComboBox()
        Me.lblWidth = New System.Windows.Forms.Label()
        Me.cboColor = New System.Windows.Forms.ComboBox()
        Me.lblColor = New System.Windows.Forms.Label()
        Me.tb = New System.Windows.Forms.TrackBar()
        Me.pic = New System.Windows.Forms.PictureBox()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.cboDash = New System.Windows.Forms.ComboBox()
        Me.lblDashes = New System.Windows.Forms.Label()
        CType(Me.tb, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pic, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblTransparency
        '
        Me.lblTransparency.AutoSize = True
        Me.lblTransparency.Location = New System.Drawing.Point(232, 15)
        Me.lblTransparency.Name = "lblTransparency"
        Me.lblTransparency.Size = New System.Drawing.Size(72, 13)
        Me.lblTransparency.TabIndex = 12
        Me.lblTransparency.Text = "Transparency"
        '
        'cboWidth
        '
        Me.cboWidth.FormattingEnabled = True
        Me.cboWidth.Location = New System.Drawing.Point(68, 64)
        Me.cboWidth.Name = "cboWidth"
        Me.cboWidth.Size = New System.Drawing.Size(52, 21)
        Me.cboWidth.TabIndex = 11
        '
        'lblWidth
        '
        Me.lblWidth.AutoSize = True
        Me.lblWidth.Location = New System.Drawing.Point(17, 67)
        Me.lblWidth.Name = "lblWidth"
        Me.lblWidth.Size = New System.Drawing.Size(38, 13)
        Me.lblWidth.TabIndex = 10
        Me.lblWidth.Text = "Width:"
        '
        'cboColor
        '
        Me.cboColor.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cboColor.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboColor.FormattingEnabled = True
        Me.cboColor.Location = New System.Drawing.Point(68, 37)
        Me.cboColor.Name = "cboColor"
        Me.cboColor.Size = New System.Drawing.Size(150, 21)
        Me.cboColor.TabIndex = 9
        '
        'lblColor
        '
        Me.lblColor.AutoSize = True
        Me.lblColor.Location = New System.Drawing.Point(17, 40)
        Me.lblColor.Name = "lblColor"
        Me.lblColor.Size = New System.Drawing.Size(34, 13)
        Me.lblColor.TabIndex = 8
        Me.lblColor.Text = "Color:"
        '
        'tb
        '
        Me.tb.Location = New System.Drawing.Point(247, 31)
        Me.tb.Maximum = 255
        Me.tb.Name = "tb"
        Me.tb.Orientation = System.Windows.Forms.Orientation.Vertical
        Me.tb.Size = New System.Drawing.Size(45, 132)
        Me.tb.TabIndex = 14
        Me.tb.TickFrequency = 10
        Me.tb.TickStyle = System.Windows.Forms.TickStyle.TopLeft
        Me.tb.Value = 255
        '
        'pic
        '
        Me.pic.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pic.BackColor = System.Drawing.Color.White
        Me.pic.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.pic.Location = New System.Drawing.Point(23, 180)
        Me.pic.Name = "pic"
        Me.pic.Size = New System.Drawing.Size(284, 34)
        Me.pic.TabIndex = 15
        Me.pic.TabStop = False
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOK.Location = New System.Drawing.Point(157, 218)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(72, 21)
        Me.btnOK.TabIndex = 17
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.Location = New System.Drawing.Point(235, 218)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(72, 21)
        Me.btnCancel.TabIndex = 18
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'cboDash
        '
        Me.cboDash.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cboDash.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboDash.FormattingEnabled = True
        Me.cboDash.Location = New System.Drawing.Point(68, 91)
        Me.cboDash.Name = "cboDash"
        Me.cboDash.Size = New System.Drawing.Size(86, 21)
        Me.cboDash.TabIndex = 20
        '
        'lblDashes
        '
        Me.lblDashes.AutoSize = True
        Me.lblDashes.Location = New System.Drawing.Point(17, 94)
        Me.lblDashes.Name = "lblDashes"
        Me.lblDashes.Size = New System.Drawing.Size(46, 13)
        Me.lblDashes.TabIndex = 19
        Me.lblDashes.Text = "Dashes:"
        '
        'SelectPen
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(323, 243)
        Me.ControlBox = False
        Me.Controls.Add(Me.cboDash)
        Me.Controls.Add(Me.lblDashes)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.pic)
        Me.Controls.Add(Me.tb)
        Me.Controls.Add(Me.lblTransparency)
        Me.Controls.Add(Me.cboWidth)
        Me.Controls.Add(Me.lblWidth)
        Me.Controls.Add(Me.cboColor)
        Me.Controls.Add(Me.lblColor)
        Me.Name = "SelectPen"
        Me.Text = "Line Symbol"
        CType(Me.tb, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pic, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblTransparency As System.Windows.Forms.Label
    Friend WithEvents cboWidth As System.Windows.Forms.ComboBox
    Friend WithEvents lblWidth As System.Windows.Forms.Label
    Friend WithEvents cboColor As System.Windows.Forms.ComboBox
    Friend WithEvents lblColor As System.Windows.Forms.Label
    Friend WithEvents tb As System.Windows.Forms.TrackBar
    Friend WithEvents pic As System.Windows.Forms.PictureBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents cboDash As System.Windows.Forms.ComboBox
    Friend WithEvents lblDashes As System.Windows.Forms.Label
End Class
