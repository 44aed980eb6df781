<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Hillshade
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
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.btnResetHillshade = New System.Windows.Forms.Button()
        Me.lblPolar = New System.Windows.Forms.Label()
        Me.lblCompass = New System.Windows.Forms.Label()
        Me.pbPolar = New System.Windows.Forms.PictureBox()
        Me.pbCompassRose = New System.Windows.Forms.PictureBox()
        Me.btnClose = New System.Windows.Forms.Button()
        CType(Me.pbPolar, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pbCompassRose, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(147, 126)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(44, 16)
        Me.Label2.TabIndex = 11
        Me.Label2.Text = "Zenith"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(36, 126)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(54, 16)
        Me.Label1.TabIndex = 10
        Me.Label1.Text = "Azimuth"
        '
        'btnResetHillshade
        '
        Me.btnResetHillshade.Location = New System.Drawing.Point(13, 169)
        Me.btnResetHillshade.Name = "btnResetHillshade"
        Me.btnResetHillshade.Size = New System.Drawing.Size(100, 23)
        Me.btnResetHillshade.TabIndex = 9
        Me.btnResetHillshade.Text = "Reset Defaults"
        Me.btnResetHillshade.UseVisualStyleBackColor = True
        '
        'lblPolar
        '
        Me.lblPolar.AutoSize = True
        Me.lblPolar.Location = New System.Drawing.Point(147, 9)
        Me.lblPolar.Name = "lblPolar"
        Me.lblPolar.Size = New System.Drawing.Size(41, 13)
        Me.lblPolar.TabIndex = 7
        Me.lblPolar.Text = "lblPolar"
        Me.lblPolar.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        '
        'lblCompass
        '
        Me.lblCompass.AutoSize = True
        Me.lblCompass.Location = New System.Drawing.Point(36, 9)
        Me.lblCompass.Name = "lblCompass"
        Me.lblCompass.Size = New System.Drawing.Size(60, 13)
        Me.lblCompass.TabIndex = 6
        Me.lblCompass.Text = "lblCompass"
        Me.lblCompass.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        '
        'pbPolar
        '
        Me.pbPolar.Image = Global.RasMapperLib.My.Resources.Resources.Zenith
        Me.pbPolar.Location = New System.Drawing.Point(119, 25)
        Me.pbPolar.Name = "pbPolar"
        Me.pbPolar.Size = New System.Drawing.Size(100, 100)
        Me.pbPolar.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.pbPolar.TabIndex = 3
        Me.pbPolar.TabStop = False
        '
        'pbCompassRose
        '
        Me.pbCompassRose.Image = Global.RasMapperLib.My.Resources.Resources.Windrose
        Me.pbCompassRose.Location = New System.Drawing.Point(13, 25)
        Me.pbCompassRose.Name = "pbCompassRose"
        Me.pbCompassRose.Size = New System.Drawing.Size(100, 100)
        Me.pbCompassRose.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.pbCompassRose.TabIndex = 2
        Me.pbCompassRose.TabStop = False
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(138, 169)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(75, 23)
        Me.btnClose.TabIndex = 12
        Me.btnClose.Text = "Close"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'Hillshade
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(225, 198)
        Me.ControlBox = False
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.btnResetHillshade)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.pbPolar)
        Me.Controls.Add(Me.pbCompassRose)
        Me.Controls.Add(Me.lblPolar)
        Me.Controls.Add(Me.lblCompass)
        Me.Name = "Hillshade"
        Me.Text = "Hillshade"
        CType(Me.pbPolar, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pbCompassRose, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Label2 As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents btnResetHillshade As Button
    Friend WithEvents lblPolar As Label
    Friend WithEvents lblCompass As Label
    Friend WithEvents pbPolar As PictureBox
    Friend WithEvents pbCompassRose As PictureBox
    Friend WithEvents btnClose As Button
End Class
