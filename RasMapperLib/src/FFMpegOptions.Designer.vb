<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FFMpegOptions
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.lblParams = New System.Windows.Forms.Label()
        Me.cbCodecQuality = New System.Windows.Forms.ComboBox()
        Me.cbCodecName = New System.Windows.Forms.ComboBox()
        Me.tbSlowdownFactor = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lblParams
        '
        Me.lblParams.AutoSize = True
        Me.lblParams.Location = New System.Drawing.Point(12, 21)
        Me.lblParams.Name = "lblParams"
        Me.lblParams.Size = New System.Drawing.Size(127, 17)
        Me.lblParams.TabIndex = 0
        Me.lblParams.Text = "ffmpeg parameters"
        '
        'cbCodecQuality
        '
        Me.cbCodecQuality.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbCodecQuality.FormattingEnabled = True
        Me.cbCodecQuality.Location = New System.Drawing.Point(107, 86)
        Me.cbCodecQuality.Name = "cbCodecQuality"
        Me.cbCodecQuality.Size = New System.Drawing.Size(121, 24)
        Me.cbCodecQuality.TabIndex = 1
        '
        'cbCodecName
        '
        Me.cbCodecName.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbCodecName.FormattingEnabled = True
        Me.cbCodecName.Location = New System.Drawing.Point(107, 53)
        Me.cbCodecName.Name = "cbCodecName"
        Me.cbCodecName.Size = New System.Drawing.Size(121, 24)
        Me.cbCodecName.TabIndex = 2
        '
        'tbSlowdownFactor
        '
        Me.tbSlowdownFactor.Location = New System.Drawing.Point(341, 53)
        Me.tbSlowdownFactor.Name = "tbSlowdownFactor"
        Me.tbSlowdownFactor.Size = New System.Drawing.Size(121, 22)
        Me.tbSlowdownFactor.TabIndex = 3
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 56)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(52, 17)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "Codec:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 89)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(52, 17)
        Me.Label2.TabIndex = 5
        Me.Label2.Text = "Quality"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(246, 56)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(85, 17)
        Me.Label3.TabIndex = 6
        Me.Label3.Text = "Slow Factor:"
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(152, 138)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 30)
        Me.btnOK.TabIndex = 7
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(256, 138)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 30)
        Me.btnCancel.TabIndex = 8
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'FFMpegOptions
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(479, 177)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.tbSlowdownFactor)
        Me.Controls.Add(Me.cbCodecName)
        Me.Controls.Add(Me.cbCodecQuality)
        Me.Controls.Add(Me.lblParams)
        Me.Name = "FFMpegOptions"
        Me.Text = "FFMpegOptions"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblParams As System.Windows.Forms.Label
    Friend WithEvents cbCodecQuality As System.Windows.Forms.ComboBox
    Friend WithEvents cbCodecName As System.Windows.Forms.ComboBox
    Friend WithEvents tbSlowdownFactor As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
End Class
