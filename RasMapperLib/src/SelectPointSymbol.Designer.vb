<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SelectPointSymbol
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
        Me.cboSize = New System.Windows.Forms.ComboBox()
        Me.lblSize = New System.Windows.Forms.Label()
        Me.cboPenColor = New System.Windows.Forms.ComboBox()
        Me.lblPenColor = New System.Windows.Forms.Label()
        Me.pic = New System.Windows.Forms.PictureBox()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.cboBrushColor = New System.Windows.Forms.ComboBox()
        Me.lblBrushColor = New System.Windows.Forms.Label()
        Me.cboType = New System.Windows.Forms.ComboBox()
        Me.lblType = New System.Windows.Forms.Label()
        CType(Me.pic, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cboSize
        '
        Me.cboSize.FormattingEnabled = True
        Me.cboSize.Location = New System.Drawing.Point(317, 15)
        Me.cboSize.Name = "cboSize"
        Me.cboSize.Size = New System.Drawing.Size(58, 21)
        Me.cboSize.TabIndex = 11
        '
        'lblSize
        '
        Me.lblSize.AutoSize = True
        Me.lblSize.Location = New System.Drawing.Point(273, 18)
        Me.lblSize.Name = "lblSize"
        Me.lblSize.Size = New System.Drawing.Size(30, 13)
        Me.lblSize.TabIndex = 10
        Me.lblSize.Text = "Size:"
        '
        'cboPenColor
        '
        Me.cboPenColor.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cboPenColor.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboPenColor.FormattingEnabled = True
        Me.cboPenColor.Location = New System.Drawing.Point(83, 63)
        Me.cboPenColor.Name = "cboPenColor"
        Me.cboPenColor.Size = New System.Drawing.Size(209, 21)
        Me.cboPenColor.TabIndex = 9
        '
        'lblPenColor
        '
        Me.lblPenColor.AutoSize = True
        Me.lblPenColor.Location = New System.Drawing.Point(12, 66)
        Me.lblPenColor.Name = "lblPenColor"
        Me.lblPenColor.Size = New System.Drawing.Size(70, 13)
        Me.lblPenColor.TabIndex = 8
        Me.lblPenColor.Text = "Outline Color:"
        '
        'pic
        '
        Me.pic.BackColor = System.Drawing.Color.White
        Me.pic.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.pic.Location = New System.Drawing.Point(303, 63)
        Me.pic.Name = "pic"
        Me.pic.Size = New System.Drawing.Size(72, 51)
        Me.pic.TabIndex = 15
        Me.pic.TabStop = False
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(225, 120)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(72, 21)
        Me.btnOK.TabIndex = 17
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(303, 120)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(72, 21)
        Me.btnCancel.TabIndex = 18
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'cboBrushColor
        '
        Me.cboBrushColor.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cboBrushColor.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboBrushColor.FormattingEnabled = True
        Me.cboBrushColor.Location = New System.Drawing.Point(83, 93)
        Me.cboBrushColor.Name = "cboBrushColor"
        Me.cboBrushColor.Size = New System.Drawing.Size(209, 21)
        Me.cboBrushColor.TabIndex = 20
        '
        'lblBrushColor
        '
        Me.lblBrushColor.AutoSize = True
        Me.lblBrushColor.Location = New System.Drawing.Point(12, 93)
        Me.lblBrushColor.Name = "lblBrushColor"
        Me.lblBrushColor.Size = New System.Drawing.Size(49, 13)
        Me.lblBrushColor.TabIndex = 19
        Me.lblBrushColor.Text = "Fill Color:"
        '
        'cboType
        '
        Me.cboType.FormattingEnabled = True
        Me.cboType.Location = New System.Drawing.Point(83, 18)
        Me.cboType.Name = "cboType"
        Me.cboType.Size = New System.Drawing.Size(173, 21)
        Me.cboType.TabIndex = 22
        '
        'lblType
        '
        Me.lblType.AutoSize = True
        Me.lblType.Location = New System.Drawing.Point(12, 21)
        Me.lblType.Name = "lblType"
        Me.lblType.Size = New System.Drawing.Size(71, 13)
        Me.lblType.TabIndex = 21
        Me.lblType.Text = "Symbol Type:"
        '
        'SelectPointSymbol
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(386, 148)
        Me.ControlBox = False
        Me.Controls.Add(Me.cboType)
        Me.Controls.Add(Me.lblType)
        Me.Controls.Add(Me.cboBrushColor)
        Me.Controls.Add(Me.lblBrushColor)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.pic)
        Me.Controls.Add(Me.cboSize)
        Me.Controls.Add(Me.lblSize)
        Me.Controls.Add(Me.cboPenColor)
        Me.Controls.Add(Me.lblPenColor)
        Me.Name = "SelectPointSymbol"
        Me.Text = "Point Symbol"
        CType(Me.pic, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cboSize As System.Windows.Forms.ComboBox
    Friend WithEvents lblSize As System.Windows.Forms.Label
    Friend WithEvents cboPenColor As System.Windows.Forms.ComboBox
    Friend WithEvents lblPenColor As System.Windows.Forms.Label
    Friend WithEvents pic As System.Windows.Forms.PictureBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents cboBrushColor As System.Windows.Forms.ComboBox
    Friend WithEvents lblBrushColor As System.Windows.Forms.Label
    Friend WithEvents cboType As System.Windows.Forms.ComboBox
    Friend WithEvents lblType As System.Windows.Forms.Label
End Class
