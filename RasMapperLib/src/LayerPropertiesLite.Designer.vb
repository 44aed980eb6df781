<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class LayerPropertiesLite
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(LayerPropertiesLite))
        Me.btnResetSymbology = New System.Windows.Forms.Button()
        Me.btnPasteSymbology = New System.Windows.Forms.Button()
        Me.btnCopySymbology = New System.Windows.Forms.Button()
        Me.lblErrorMessage = New System.Windows.Forms.Label()
        Me.gbSurfaceFill = New System.Windows.Forms.GroupBox()
        Me.lblTransparencyValue = New System.Windows.Forms.Label()
        Me.cbScreenHistogram = New System.Windows.Forms.CheckBox()
        Me.chkSurface = New System.Windows.Forms.CheckBox()
        Me.cboStretch = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.picSurfaceFill = New System.Windows.Forms.PictureBox()
        Me.btnSelectSurfaceFill = New System.Windows.Forms.Button()
        Me.tbTransparency = New System.Windows.Forms.TrackBar()
        Me.gbSurfaceFill.SuspendLayout()
        CType(Me.picSurfaceFill, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.tbTransparency, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnResetSymbology
        '
        Me.btnResetSymbology.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnResetSymbology.Location = New System.Drawing.Point(237, 239)
        Me.btnResetSymbology.Name = "btnResetSymbology"
        Me.btnResetSymbology.Size = New System.Drawing.Size(106, 23)
        Me.btnResetSymbology.TabIndex = 29
        Me.btnResetSymbology.Text = "Reset Symbology"
        Me.btnResetSymbology.UseVisualStyleBackColor = True
        '
        'btnPasteSymbology
        '
        Me.btnPasteSymbology.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnPasteSymbology.Location = New System.Drawing.Point(123, 239)
        Me.btnPasteSymbology.Name = "btnPasteSymbology"
        Me.btnPasteSymbology.Size = New System.Drawing.Size(109, 23)
        Me.btnPasteSymbology.TabIndex = 28
        Me.btnPasteSymbology.Text = "Paste Symbology"
        Me.btnPasteSymbology.UseVisualStyleBackColor = True
        '
        'btnCopySymbology
        '
        Me.btnCopySymbology.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnCopySymbology.Location = New System.Drawing.Point(11, 239)
        Me.btnCopySymbology.Name = "btnCopySymbology"
        Me.btnCopySymbology.Size = New System.Drawing.Size(106, 23)
        Me.btnCopySymbology.TabIndex = 26
        Me.btnCopySymbology.Text = "Copy Symbology"
        Me.btnCopySymbology.UseVisualStyleBackColor = True
        '
        'lblErrorMessage
        '
        Me.lblErrorMessage.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblErrorMessage.AutoSize = True
        Me.lblErrorMessage.Location = New System.Drawing.Point(11, 210)
        Me.lblErrorMessage.MaximumSize = New System.Drawing.Size(750, 0)
        Me.lblErrorMessage.Name = "lblErrorMessage"
        Me.lblErrorMessage.Size = New System.Drawing.Size(79, 13)
        Me.lblErrorMessage.TabIndex = 27
        Me.lblErrorMessage.Text = "(error message)"
        '
        'gbSurfaceFill
        '
        Me.gbSurfaceFill.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.gbSurfaceFill.Controls.Add(Me.lblTransparencyValue)
        Me.gbSurfaceFill.Controls.Add(Me.cbScreenHistogram)
        Me.gbSurfaceFill.Controls.Add(Me.chkSurface)
        Me.gbSurfaceFill.Controls.Add(Me.cboStretch)
        Me.gbSurfaceFill.Controls.Add(Me.Label1)
        Me.gbSurfaceFill.Controls.Add(Me.picSurfaceFill)
        Me.gbSurfaceFill.Controls.Add(Me.btnSelectSurfaceFill)
        Me.gbSurfaceFill.Controls.Add(Me.tbTransparency)
        Me.gbSurfaceFill.Location = New System.Drawing.Point(12, 12)
        Me.gbSurfaceFill.Name = "gbSurfaceFill"
        Me.gbSurfaceFill.Size = New System.Drawing.Size(350, 187)
        Me.gbSurfaceFill.TabIndex = 25
        Me.gbSurfaceFill.TabStop = False
        Me.gbSurfaceFill.Text = "Surface"
        '
        'lblTransparencyValue
        '
        Me.lblTransparencyValue.Location = New System.Drawing.Point(299, 91)
        Me.lblTransparencyValue.Name = "lblTransparencyValue"
        Me.lblTransparencyValue.Size = New System.Drawing.Size(33, 17)
        Me.lblTransparencyValue.TabIndex = 100
        Me.lblTransparencyValue.Text = "100%"
        Me.lblTransparencyValue.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'cbScreenHistogram
        '
        Me.cbScreenHistogram.AutoSize = True
        Me.cbScreenHistogram.Location = New System.Drawing.Point(110, 19)
        Me.cbScreenHistogram.Name = "cbScreenHistogram"
        Me.cbScreenHistogram.Size = New System.Drawing.Size(148, 17)
        Me.cbScreenHistogram.TabIndex = 22
        Me.cbScreenHistogram.Text = "Update Legend with View"
        Me.cbScreenHistogram.UseVisualStyleBackColor = True
        '
        'chkSurface
        '
        Me.chkSurface.AutoSize = True
        Me.chkSurface.Location = New System.Drawing.Point(10, 19)
        Me.chkSurface.Name = "chkSurface"
        Me.chkSurface.Size = New System.Drawing.Size(84, 17)
        Me.chkSurface.TabIndex = 14
        Me.chkSurface.Text = "Plot Surface"
        Me.chkSurface.UseVisualStyleBackColor = True
        '
        'cboStretch
        '
        Me.cboStretch.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboStretch.FormattingEnabled = True
        Me.cboStretch.Location = New System.Drawing.Point(110, 44)
        Me.cboStretch.Name = "cboStretch"
        Me.cboStretch.Size = New System.Drawing.Size(132, 21)
        Me.cboStretch.TabIndex = 12
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(107, 91)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(46, 13)
        Me.Label1.TabIndex = 99
        Me.Label1.Text = "Opacity:"
        '
        'picSurfaceFill
        '
        Me.picSurfaceFill.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.picSurfaceFill.BackColor = System.Drawing.Color.White
        Me.picSurfaceFill.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.picSurfaceFill.Location = New System.Drawing.Point(10, 44)
        Me.picSurfaceFill.Name = "picSurfaceFill"
        Me.picSurfaceFill.Size = New System.Drawing.Size(88, 136)
        Me.picSurfaceFill.TabIndex = 5
        Me.picSurfaceFill.TabStop = False
        '
        'btnSelectSurfaceFill
        '
        Me.btnSelectSurfaceFill.Location = New System.Drawing.Point(268, 41)
        Me.btnSelectSurfaceFill.Name = "btnSelectSurfaceFill"
        Me.btnSelectSurfaceFill.Size = New System.Drawing.Size(75, 23)
        Me.btnSelectSurfaceFill.TabIndex = 3
        Me.btnSelectSurfaceFill.Text = "Edit"
        Me.btnSelectSurfaceFill.UseVisualStyleBackColor = True
        '
        'tbTransparency
        '
        Me.tbTransparency.BackColor = System.Drawing.SystemColors.Control
        Me.tbTransparency.Location = New System.Drawing.Point(158, 80)
        Me.tbTransparency.Maximum = 100
        Me.tbTransparency.Name = "tbTransparency"
        Me.tbTransparency.Size = New System.Drawing.Size(145, 45)
        Me.tbTransparency.TabIndex = 99
        Me.tbTransparency.TickFrequency = 5
        Me.tbTransparency.TickStyle = System.Windows.Forms.TickStyle.TopLeft
        Me.tbTransparency.Value = 100
        '
        'LayerPropertiesLite
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(380, 272)
        Me.Controls.Add(Me.btnResetSymbology)
        Me.Controls.Add(Me.btnPasteSymbology)
        Me.Controls.Add(Me.btnCopySymbology)
        Me.Controls.Add(Me.lblErrorMessage)
        Me.Controls.Add(Me.gbSurfaceFill)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(379, 292)
        Me.Name = "LayerPropertiesLite"
        Me.Text = "Surface Fill Properties"
        Me.gbSurfaceFill.ResumeLayout(False)
        Me.gbSurfaceFill.PerformLayout()
        CType(Me.picSurfaceFill, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.tbTransparency, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnResetSymbology As Button
    Friend WithEvents btnPasteSymbology As Button
    Friend WithEvents btnCopySymbology As Button
    Friend WithEvents lblErrorMessage As Label
    Friend WithEvents gbSurfaceFill As GroupBox
    Friend WithEvents lblTransparencyValue As Label
    Friend WithEvents cbScreenHistogram As CheckBox
    Friend WithEvents chkSurface As CheckBox
    Friend WithEvents cboStretch As ComboBox
    Friend WithEvents Label1 As Label
    Friend WithEvents picSurfaceFill As PictureBox
    Friend WithEvents btnSelectSurfaceFill As Button
    Friend WithEvents tbTransparency As TrackBar
End Class
