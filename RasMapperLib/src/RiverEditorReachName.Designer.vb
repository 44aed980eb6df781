<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class RiverEditorReachName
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
        Me.cboRiverName = New System.Windows.Forms.ComboBox()
        Me.lblRiver = New System.Windows.Forms.Label()
        Me.lblReach = New System.Windows.Forms.Label()
        Me.txtReachName = New System.Windows.Forms.TextBox()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnOk = New System.Windows.Forms.Button()
        Me.cbRenameEntireRiver = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'cboRiverName
        '
        Me.cboRiverName.FormattingEnabled = True
        Me.cboRiverName.Location = New System.Drawing.Point(129, 15)
        Me.cboRiverName.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.cboRiverName.Name = "cboRiverName"
        Me.cboRiverName.Size = New System.Drawing.Size(207, 24)
        Me.cboRiverName.TabIndex = 0
        '
        'lblRiver
        '
        Me.lblRiver.AutoSize = True
        Me.lblRiver.Location = New System.Drawing.Point(3, 18)
        Me.lblRiver.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblRiver.Name = "lblRiver"
        Me.lblRiver.Size = New System.Drawing.Size(86, 17)
        Me.lblRiver.TabIndex = 1
        Me.lblRiver.Text = "River Name:"
        '
        'lblReach
        '
        Me.lblReach.AutoSize = True
        Me.lblReach.Location = New System.Drawing.Point(3, 63)
        Me.lblReach.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblReach.Name = "lblReach"
        Me.lblReach.Size = New System.Drawing.Size(94, 17)
        Me.lblReach.TabIndex = 2
        Me.lblReach.Text = "Reach Name:"
        '
        'txtReachName
        '
        Me.txtReachName.Location = New System.Drawing.Point(129, 54)
        Me.txtReachName.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.txtReachName.Name = "txtReachName"
        Me.txtReachName.Size = New System.Drawing.Size(207, 22)
        Me.txtReachName.TabIndex = 1
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(237, 126)
        Me.btnCancel.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(100, 28)
        Me.btnCancel.TabIndex = 3
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnOk
        '
        Me.btnOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOk.Location = New System.Drawing.Point(129, 126)
        Me.btnOk.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(100, 28)
        Me.btnOk.TabIndex = 2
        Me.btnOk.Text = "OK"
        Me.btnOk.UseVisualStyleBackColor = True
        '
        'cbRenameEntireRiver
        '
        Me.cbRenameEntireRiver.AutoSize = True
        Me.cbRenameEntireRiver.Location = New System.Drawing.Point(6, 93)
        Me.cbRenameEntireRiver.Name = "cbRenameEntireRiver"
        Me.cbRenameEntireRiver.Size = New System.Drawing.Size(286, 21)
        Me.cbRenameEntireRiver.TabIndex = 4
        Me.cbRenameEntireRiver.Text = "Rename entire River (All other Reaches)"
        Me.cbRenameEntireRiver.UseVisualStyleBackColor = True
        '
        'RiverEditorReachName
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(347, 163)
        Me.Controls.Add(Me.cbRenameEntireRiver)
        Me.Controls.Add(Me.btnOk)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.txtReachName)
        Me.Controls.Add(Me.lblReach)
        Me.Controls.Add(Me.lblRiver)
        Me.Controls.Add(Me.cboRiverName)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "RiverEditorReachName"
        Me.Text = "River Reach Name"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cboRiverName As System.Windows.Forms.ComboBox
    Friend WithEvents lblRiver As System.Windows.Forms.Label
    Friend WithEvents lblReach As System.Windows.Forms.Label
    Friend WithEvents txtReachName As System.Windows.Forms.TextBox
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnOk As System.Windows.Forms.Button
    Friend WithEvents cbRenameEntireRiver As System.Windows.Forms.CheckBox
End Class
