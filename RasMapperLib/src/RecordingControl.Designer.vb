<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class RecordingControl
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
        Me.BtnOptions = New System.Windows.Forms.Button()
        Me.BtnRecord = New System.Windows.Forms.Button()
        Me.BtnPause = New System.Windows.Forms.Button()
        Me.LElapsedTime = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'BtnOptions
        '
        Me.BtnOptions.Location = New System.Drawing.Point(12, 9)
        Me.BtnOptions.Name = "BtnOptions"
        Me.BtnOptions.Size = New System.Drawing.Size(75, 23)
        Me.BtnOptions.TabIndex = 20
        Me.BtnOptions.Text = "Options"
        Me.BtnOptions.UseVisualStyleBackColor = True
        '
        'BtnRecord
        '
        Me.BtnRecord.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnRecord.Image = Global.RasMapperLib.My.Resources.Resources.record
        Me.BtnRecord.Location = New System.Drawing.Point(56, 38)
        Me.BtnRecord.Name = "BtnRecord"
        Me.BtnRecord.Size = New System.Drawing.Size(75, 23)
        Me.BtnRecord.TabIndex = 21
        Me.BtnRecord.UseVisualStyleBackColor = True
        '
        'BtnPause
        '
        Me.BtnPause.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnPause.Image = Global.RasMapperLib.My.Resources.Resources.pause
        Me.BtnPause.Location = New System.Drawing.Point(137, 38)
        Me.BtnPause.Name = "BtnPause"
        Me.BtnPause.Size = New System.Drawing.Size(75, 23)
        Me.BtnPause.TabIndex = 22
        Me.BtnPause.UseVisualStyleBackColor = True
        '
        'LElapsedTime
        '
        Me.LElapsedTime.AutoSize = True
        Me.LElapsedTime.Location = New System.Drawing.Point(163, 14)
        Me.LElapsedTime.Name = "LElapsedTime"
        Me.LElapsedTime.Size = New System.Drawing.Size(55, 13)
        Me.LElapsedTime.TabIndex = 23
        Me.LElapsedTime.Text = "00:00:000"
        '
        'RecordingControl
        '
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(RASMapper))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(269, 73)
        Me.Controls.Add(Me.LElapsedTime)
        Me.Controls.Add(Me.BtnPause)
        Me.Controls.Add(Me.BtnRecord)
        Me.Controls.Add(Me.BtnOptions)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "RecordingControl"
        Me.Text = "Recording Tools"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents BtnOptions As System.Windows.Forms.Button
    Friend WithEvents BtnRecord As System.Windows.Forms.Button
    Friend WithEvents BtnPause As System.Windows.Forms.Button
    Friend WithEvents LElapsedTime As System.Windows.Forms.Label
End Class
