<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ParticleTrackingParameters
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
        Me.rbComputationPoints = New System.Windows.Forms.RadioButton()
        Me.rbRegularInterval = New System.Windows.Forms.RadioButton()
        Me.lblPixels = New System.Windows.Forms.Label()
        Me.cboInterval = New System.Windows.Forms.ComboBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.cbStaticColor = New System.Windows.Forms.ComboBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.lSRTZ = New System.Windows.Forms.Label()
        Me.cbSpeedRelativeZoom = New System.Windows.Forms.CheckBox()
        Me.textBoxLifetime = New System.Windows.Forms.TextBox()
        Me.textBoxParticleWidth = New System.Windows.Forms.TextBox()
        Me.textBoxDensity = New System.Windows.Forms.TextBox()
        Me.textBoxTimestep = New System.Windows.Forms.TextBox()
        Me.tbB = New System.Windows.Forms.TextBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.tbG = New System.Windows.Forms.TextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.tbR = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.trackParticleWidth = New System.Windows.Forms.TrackBar()
        Me.trackTimestep = New System.Windows.Forms.TrackBar()
        Me.trackDensity = New System.Windows.Forms.TrackBar()
        Me.trackLifetime = New System.Windows.Forms.TrackBar()
        Me.cbVelocityMethod = New System.Windows.Forms.ComboBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        CType(Me.trackParticleWidth, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.trackTimestep, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.trackDensity, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.trackLifetime, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'rbComputationPoints
        '
        Me.rbComputationPoints.AutoSize = True
        Me.rbComputationPoints.Location = New System.Drawing.Point(15, 69)
        Me.rbComputationPoints.Name = "rbComputationPoints"
        Me.rbComputationPoints.Size = New System.Drawing.Size(116, 17)
        Me.rbComputationPoints.TabIndex = 4
        Me.rbComputationPoints.TabStop = True
        Me.rbComputationPoints.Text = "Computation Points"
        Me.rbComputationPoints.UseVisualStyleBackColor = True
        '
        'rbRegularInterval
        '
        Me.rbRegularInterval.AutoSize = True
        Me.rbRegularInterval.Location = New System.Drawing.Point(15, 19)
        Me.rbRegularInterval.Name = "rbRegularInterval"
        Me.rbRegularInterval.Size = New System.Drawing.Size(100, 17)
        Me.rbRegularInterval.TabIndex = 5
        Me.rbRegularInterval.TabStop = True
        Me.rbRegularInterval.Text = "Regular Interval"
        Me.rbRegularInterval.UseVisualStyleBackColor = True
        '
        'lblPixels
        '
        Me.lblPixels.AutoSize = True
        Me.lblPixels.Location = New System.Drawing.Point(30, 43)
        Me.lblPixels.Name = "lblPixels"
        Me.lblPixels.Size = New System.Drawing.Size(49, 13)
        Me.lblPixels.TabIndex = 7
        Me.lblPixels.Text = "Spacing:"
        '
        'cboInterval
        '
        Me.cboInterval.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboInterval.FormattingEnabled = True
        Me.cboInterval.Location = New System.Drawing.Point(81, 40)
        Me.cboInterval.Name = "cboInterval"
        Me.cboInterval.Size = New System.Drawing.Size(97, 21)
        Me.cboInterval.TabIndex = 10
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.cbStaticColor)
        Me.GroupBox1.Controls.Add(Me.Label6)
        Me.GroupBox1.Controls.Add(Me.cboInterval)
        Me.GroupBox1.Controls.Add(Me.lblPixels)
        Me.GroupBox1.Controls.Add(Me.rbRegularInterval)
        Me.GroupBox1.Controls.Add(Me.rbComputationPoints)
        Me.GroupBox1.Location = New System.Drawing.Point(9, 8)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(210, 129)
        Me.GroupBox1.TabIndex = 11
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Static Arrows"
        '
        'cbStaticColor
        '
        Me.cbStaticColor.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbStaticColor.FormattingEnabled = True
        Me.cbStaticColor.Location = New System.Drawing.Point(52, 99)
        Me.cbStaticColor.Name = "cbStaticColor"
        Me.cbStaticColor.Size = New System.Drawing.Size(97, 21)
        Me.cbStaticColor.TabIndex = 12
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(12, 102)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(34, 13)
        Me.Label6.TabIndex = 11
        Me.Label6.Text = "Color:"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.lSRTZ)
        Me.GroupBox2.Controls.Add(Me.cbSpeedRelativeZoom)
        Me.GroupBox2.Controls.Add(Me.textBoxLifetime)
        Me.GroupBox2.Controls.Add(Me.textBoxParticleWidth)
        Me.GroupBox2.Controls.Add(Me.textBoxDensity)
        Me.GroupBox2.Controls.Add(Me.textBoxTimestep)
        Me.GroupBox2.Controls.Add(Me.tbB)
        Me.GroupBox2.Controls.Add(Me.Label11)
        Me.GroupBox2.Controls.Add(Me.tbG)
        Me.GroupBox2.Controls.Add(Me.Label10)
        Me.GroupBox2.Controls.Add(Me.tbR)
        Me.GroupBox2.Controls.Add(Me.Label9)
        Me.GroupBox2.Controls.Add(Me.Label8)
        Me.GroupBox2.Controls.Add(Me.Label7)
        Me.GroupBox2.Controls.Add(Me.trackParticleWidth)
        Me.GroupBox2.Controls.Add(Me.trackTimestep)
        Me.GroupBox2.Controls.Add(Me.trackDensity)
        Me.GroupBox2.Controls.Add(Me.trackLifetime)
        Me.GroupBox2.Controls.Add(Me.cbVelocityMethod)
        Me.GroupBox2.Controls.Add(Me.Label4)
        Me.GroupBox2.Controls.Add(Me.Label5)
        Me.GroupBox2.Controls.Add(Me.Label3)
        Me.GroupBox2.Controls.Add(Me.Label2)
        Me.GroupBox2.Controls.Add(Me.Label1)
        Me.GroupBox2.Location = New System.Drawing.Point(9, 143)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(210, 299)
        Me.GroupBox2.TabIndex = 12
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Particle Tracing"
        '
        'lSRTZ
        '
        Me.lSRTZ.AutoSize = True
        Me.lSRTZ.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lSRTZ.Location = New System.Drawing.Point(147, 215)
        Me.lSRTZ.Name = "lSRTZ"
        Me.lSRTZ.Size = New System.Drawing.Size(15, 15)
        Me.lSRTZ.TabIndex = 13
        Me.lSRTZ.Text = "?"
        '
        'cbSpeedRelativeZoom
        '
        Me.cbSpeedRelativeZoom.AutoSize = True
        Me.cbSpeedRelativeZoom.Location = New System.Drawing.Point(6, 215)
        Me.cbSpeedRelativeZoom.Name = "cbSpeedRelativeZoom"
        Me.cbSpeedRelativeZoom.Size = New System.Drawing.Size(145, 17)
        Me.cbSpeedRelativeZoom.TabIndex = 34
        Me.cbSpeedRelativeZoom.Text = "Speed Relative To Zoom"
        Me.cbSpeedRelativeZoom.UseVisualStyleBackColor = True
        '
        'textBoxLifetime
        '
        Me.textBoxLifetime.Location = New System.Drawing.Point(44, 173)
        Me.textBoxLifetime.Name = "textBoxLifetime"
        Me.textBoxLifetime.Size = New System.Drawing.Size(27, 20)
        Me.textBoxLifetime.TabIndex = 33
        '
        'textBoxParticleWidth
        '
        Me.textBoxParticleWidth.Location = New System.Drawing.Point(44, 119)
        Me.textBoxParticleWidth.Name = "textBoxParticleWidth"
        Me.textBoxParticleWidth.Size = New System.Drawing.Size(27, 20)
        Me.textBoxParticleWidth.TabIndex = 32
        '
        'textBoxDensity
        '
        Me.textBoxDensity.Location = New System.Drawing.Point(44, 68)
        Me.textBoxDensity.Name = "textBoxDensity"
        Me.textBoxDensity.Size = New System.Drawing.Size(27, 20)
        Me.textBoxDensity.TabIndex = 31
        '
        'textBoxTimestep
        '
        Me.textBoxTimestep.Location = New System.Drawing.Point(44, 23)
        Me.textBoxTimestep.Name = "textBoxTimestep"
        Me.textBoxTimestep.Size = New System.Drawing.Size(27, 20)
        Me.textBoxTimestep.TabIndex = 30
        '
        'tbB
        '
        Me.tbB.Location = New System.Drawing.Point(160, 271)
        Me.tbB.Margin = New System.Windows.Forms.Padding(2)
        Me.tbB.Name = "tbB"
        Me.tbB.Size = New System.Drawing.Size(40, 20)
        Me.tbB.TabIndex = 29
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(144, 273)
        Me.Label11.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(14, 13)
        Me.Label11.TabIndex = 28
        Me.Label11.Text = "B"
        '
        'tbG
        '
        Me.tbG.Location = New System.Drawing.Point(89, 270)
        Me.tbG.Margin = New System.Windows.Forms.Padding(2)
        Me.tbG.Name = "tbG"
        Me.tbG.Size = New System.Drawing.Size(40, 20)
        Me.tbG.TabIndex = 27
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(74, 272)
        Me.Label10.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(15, 13)
        Me.Label10.TabIndex = 26
        Me.Label10.Text = "G"
        '
        'tbR
        '
        Me.tbR.Location = New System.Drawing.Point(22, 271)
        Me.tbR.Margin = New System.Windows.Forms.Padding(2)
        Me.tbR.Name = "tbR"
        Me.tbR.Size = New System.Drawing.Size(40, 20)
        Me.tbR.TabIndex = 25
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(6, 273)
        Me.Label9.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(15, 13)
        Me.Label9.TabIndex = 24
        Me.Label9.Text = "R"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Enabled = False
        Me.Label8.Location = New System.Drawing.Point(166, 65)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(44, 13)
        Me.Label8.TabIndex = 23
        Me.Label8.Text = "[ctrl +/-]"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Enabled = False
        Me.Label7.Location = New System.Drawing.Point(174, 20)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(27, 13)
        Me.Label7.TabIndex = 22
        Me.Label7.Text = "[+/-]"
        '
        'trackParticleWidth
        '
        Me.trackParticleWidth.Location = New System.Drawing.Point(69, 116)
        Me.trackParticleWidth.Maximum = 20
        Me.trackParticleWidth.Minimum = 5
        Me.trackParticleWidth.Name = "trackParticleWidth"
        Me.trackParticleWidth.Size = New System.Drawing.Size(104, 45)
        Me.trackParticleWidth.TabIndex = 21
        Me.trackParticleWidth.Value = 5
        '
        'trackTimestep
        '
        Me.trackTimestep.Location = New System.Drawing.Point(68, 20)
        Me.trackTimestep.Maximum = 100
        Me.trackTimestep.Minimum = 1
        Me.trackTimestep.Name = "trackTimestep"
        Me.trackTimestep.Size = New System.Drawing.Size(104, 45)
        Me.trackTimestep.TabIndex = 20
        Me.trackTimestep.TickFrequency = 10
        Me.trackTimestep.Value = 5
        '
        'trackDensity
        '
        Me.trackDensity.Location = New System.Drawing.Point(69, 65)
        Me.trackDensity.Maximum = 50
        Me.trackDensity.Minimum = 1
        Me.trackDensity.Name = "trackDensity"
        Me.trackDensity.Size = New System.Drawing.Size(104, 45)
        Me.trackDensity.TabIndex = 19
        Me.trackDensity.TickFrequency = 5
        Me.trackDensity.Value = 1
        '
        'trackLifetime
        '
        Me.trackLifetime.LargeChange = 10
        Me.trackLifetime.Location = New System.Drawing.Point(69, 167)
        Me.trackLifetime.Maximum = 160
        Me.trackLifetime.Minimum = 40
        Me.trackLifetime.Name = "trackLifetime"
        Me.trackLifetime.Size = New System.Drawing.Size(104, 45)
        Me.trackLifetime.SmallChange = 10
        Me.trackLifetime.TabIndex = 18
        Me.trackLifetime.TickFrequency = 10
        Me.trackLifetime.Value = 40
        '
        'cbVelocityMethod
        '
        Me.cbVelocityMethod.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbVelocityMethod.FormattingEnabled = True
        Me.cbVelocityMethod.Location = New System.Drawing.Point(77, 238)
        Me.cbVelocityMethod.Name = "cbVelocityMethod"
        Me.cbVelocityMethod.Size = New System.Drawing.Size(90, 21)
        Me.cbVelocityMethod.TabIndex = 13
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(4, 23)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(41, 13)
        Me.Label4.TabIndex = 11
        Me.Label4.Text = "Speed:"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(3, 68)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(45, 13)
        Me.Label5.TabIndex = 12
        Me.Label5.Text = "Density:"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(4, 119)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(38, 13)
        Me.Label3.TabIndex = 10
        Me.Label3.Text = "Width:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(8, 241)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(67, 13)
        Me.Label2.TabIndex = 9
        Me.Label2.Text = "Anti-Aliasing:"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(1, 173)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(46, 13)
        Me.Label1.TabIndex = 8
        Me.Label1.Text = "Lifetime:"
        '
        'ParticleTrackingParameters
        '
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(RASMapper))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(228, 452)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ParticleTrackingParameters"
        Me.Text = "Velocity Map Parameters"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        CType(Me.trackParticleWidth, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.trackTimestep, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.trackDensity, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.trackLifetime, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents rbComputationPoints As RadioButton
    Friend WithEvents rbRegularInterval As RadioButton
    Friend WithEvents lblPixels As Label
    Friend WithEvents cboInterval As ComboBox
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents Label5 As Label
    Friend WithEvents Label4 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents cbVelocityMethod As ComboBox
    Friend WithEvents trackLifetime As TrackBar
    Friend WithEvents trackDensity As TrackBar
    Friend WithEvents trackTimestep As TrackBar
    Friend WithEvents trackParticleWidth As TrackBar
    Friend WithEvents Label6 As Label
    Friend WithEvents cbStaticColor As ComboBox
    Friend WithEvents Label8 As Label
    Friend WithEvents Label7 As Label
    Friend WithEvents tbB As TextBox
    Friend WithEvents Label11 As Label
    Friend WithEvents tbG As TextBox
    Friend WithEvents Label10 As Label
    Friend WithEvents tbR As TextBox
    Friend WithEvents Label9 As Label
    Friend WithEvents textBoxLifetime As TextBox
    Friend WithEvents textBoxParticleWidth As TextBox
    Friend WithEvents textBoxDensity As TextBox
    Friend WithEvents textBoxTimestep As TextBox
    Friend WithEvents cbSpeedRelativeZoom As CheckBox
    Friend WithEvents lSRTZ As Label
End Class
