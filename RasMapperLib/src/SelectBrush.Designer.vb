<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SelectBrush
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
        Me.lblSolid = New System.Windows.Forms.Label()
        Me.tb = New System.Windows.Forms.TrackBar()
        Me.lblTransparency = New System.Windows.Forms.Label()
        Me.cboColor = New System.Windows.Forms.ComboBox()
        Me.lblColor = New System.Windows.Forms.Label()
        Me.pic = New System.Windows.Forms.PictureBox()
        CType(Me.tb, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pic, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(387, 183)
        Me.btnCancel.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(96, 26)
        Me.btnCancel.TabIndex = 28
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(283, 183)
        Me.btnOK.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(96, 26)
        Me.btnOK.TabIndex = 27
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'lblSolid
        '
        Me.lblSolid.AutoSize = True
        Me.lblSolid.Location = New System.Drawing.Point(449, 106)
        Me.lblSolid.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblSolid.Name = "lblSolid"
        Me.lblSolid.Size = New System.Drawing.Size(39, 17)
        Me.lblSolid.TabIndex = 26
        Me.lblSolid.Text = "Solid"
        '
        'tb
        '
        Me.tb.Location = New System.Drawing.Point(19, 48)
        Me.tb.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.tb.Maximum = 255
        Me.tb.Name = "tb"
        Me.tb.Size = New System.Drawing.Size(464, 56)
        Me.tb.TabIndex = 24
        Me.tb.TickFrequency = 5
        '
        'lblTransparency
        '
        Me.lblTransparency.AutoSize = True
        Me.lblTransparency.Location = New System.Drawing.Point(15, 106)
        Me.lblTransparency.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblTransparency.Name = "lblTransparency"
        Me.lblTransparency.Size = New System.Drawing.Size(86, 17)
        Me.lblTransparency.TabIndex = 23
        Me.lblTransparency.Text = "Transparent"
        '
        'cboColor
        '
        Me.cboColor.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cboColor.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboColor.FormattingEnabled = True
        Me.cboColor.Location = New System.Drawing.Point(67, 15)
        Me.cboColor.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.cboColor.Name = "cboColor"
        Me.cboColor.Size = New System.Drawing.Size(277, 23)
        Me.cboColor.TabIndex = 20
        '
        'lblColor
        '
        Me.lblColor.AutoSize = True
        Me.lblColor.Location = New System.Drawing.Point(13, 18)
        Me.lblColor.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblColor.Name = "lblColor"
        Me.lblColor.Size = New System.Drawing.Size(45, 17)
        Me.lblColor.TabIndex = 19
        Me.lblColor.Text = "Color:"
        '
        'pic
        '
        Me.pic.BackColor = System.Drawing.Color.White
        Me.pic.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.pic.Location = New System.Drawing.Point(20, 137)
        Me.pic.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.pic.Name = "pic"
        Me.pic.Size = New System.Drawing.Size(461, 41)
        Me.pic.TabIndex = 25
        Me.pic.TabStop = False
        '
        'SelectBrush
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(505, 222)
        Me.ControlBox = False
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.lblSolid)
        Me.Controls.Add(Me.pic)
        Me.Controls.Add(Me.tb)
        Me.Controls.Add(Me.lblTransparency)
        Me.Controls.Add(Me.cboColor)
        Me.Controls.Add(Me.lblColor)
        Me.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.Name = "SelectBrush"
        Me.Text = "BrushSelect"
        CType(Me.tb, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pic, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents lblSolid As System.Windows.Forms.Label
    Friend WithEvents pic As System.Windows.Forms.PictureBox
    Friend WithEvents tb As System.Windows.Forms.TrackBar
    Friend WithEvents lblTransparency As System.Windows.Forms.Label
    Friend WithEvents cboColor As System.Windows.Forms.ComboBox
    Friend WithEvents lblColor As System.Windows.Forms.Label
End Class
