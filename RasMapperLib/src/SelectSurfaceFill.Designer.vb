<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SelectSurfaceFill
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
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.tb = New System.Windows.Forms.TrackBar()
        Me.lblTransparency = New System.Windows.Forms.Label()
        Me.cboColor = New System.Windows.Forms.ComboBox()
        Me.lblPenColor = New System.Windows.Forms.Label()
        Me.pic = New System.Windows.Forms.PictureBox()
        Me.lblSolid = New System.Windows.Forms.Label()
        CType(Me.tb, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pic, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(399, 228)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(72, 21)
        Me.btnCancel.TabIndex = 27
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(321, 228)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(72, 21)
        Me.btnOK.TabIndex = 26
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'tb
        '
        Me.tb.Location = New System.Drawing.Point(28, 77)
        Me.tb.Maximum = 255
        Me.tb.Name = "tb"
        Me.tb.Size = New System.Drawing.Size(443, 45)
        Me.tb.TabIndex = 24
        Me.tb.TickFrequency = 5
        '
        'lblTransparency
        '
        Me.lblTransparency.AutoSize = True
        Me.lblTransparency.Location = New System.Drawing.Point(3, 125)
        Me.lblTransparency.Name = "lblTransparency"
        Me.lblTransparency.Size = New System.Drawing.Size(64, 13)
        Me.lblTransparency.TabIndex = 23
        Me.lblTransparency.Text = "Transparent"
        '
        'cboColor
        '
        Me.cboColor.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cboColor.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboColor.FormattingEnabled = True
        Me.cboColor.Location = New System.Drawing.Point(82, 27)
        Me.cboColor.Name = "cboColor"
        Me.cboColor.Size = New System.Drawing.Size(392, 21)
        Me.cboColor.TabIndex = 20
        '
        'lblPenColor
        '
        Me.lblPenColor.AutoSize = True
        Me.lblPenColor.Location = New System.Drawing.Point(16, 30)
        Me.lblPenColor.Name = "lblPenColor"
        Me.lblPenColor.Size = New System.Drawing.Size(64, 13)
        Me.lblPenColor.TabIndex = 19
        Me.lblPenColor.Text = "Color Scale:"
        '
        'pic
        '
        Me.pic.BackColor = System.Drawing.Color.White
        Me.pic.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.pic.Location = New System.Drawing.Point(28, 149)
        Me.pic.Name = "pic"
        Me.pic.Size = New System.Drawing.Size(443, 73)
        Me.pic.TabIndex = 28
        Me.pic.TabStop = False
        '
        'lblSolid
        '
        Me.lblSolid.AutoSize = True
        Me.lblSolid.Location = New System.Drawing.Point(441, 125)
        Me.lblSolid.Name = "lblSolid"
        Me.lblSolid.Size = New System.Drawing.Size(30, 13)
        Me.lblSolid.TabIndex = 29
        Me.lblSolid.Text = "Solid"
        '
        'SelectSurfaceFill
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(485, 257)
        Me.ControlBox = False
        Me.Controls.Add(Me.lblSolid)
        Me.Controls.Add(Me.pic)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.tb)
        Me.Controls.Add(Me.lblTransparency)
        Me.Controls.Add(Me.cboColor)
        Me.Controls.Add(Me.lblPenColor)
        Me.Name = "SelectSurfaceFill"
        Me.Text = "SelectSurfaceFill"
        CType(Me.tb, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pic, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents tb As System.Windows.Forms.TrackBar
    Friend WithEvents lblTransparency As System.Windows.Forms.Label
    Friend WithEvents cboColor As System.Windows.Forms.ComboBox
    Friend WithEvents lblPenColor As System.Windows.Forms.Label
    Friend WithEvents pic As System.Windows.Forms.PictureBox
    Friend WithEvents lblSolid As System.Windows.Forms.Label
End Class
