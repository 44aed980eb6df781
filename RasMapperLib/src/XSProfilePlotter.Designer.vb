Imports OxyPlot.WindowsForms
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class XSProfilePlotter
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
        Me._plt = New PlotView()
        Me.cbCenterlineTerrElevation = New System.Windows.Forms.CheckBox()
        Me.cbRivReach = New System.Windows.Forms.ComboBox()
        Me.cbCenterlineXSElevation = New System.Windows.Forms.CheckBox()
        Me.cbWSEL = New System.Windows.Forms.CheckBox()
        Me.cbInvertLine = New System.Windows.Forms.CheckBox()
        Me.CheckBox5 = New System.Windows.Forms.CheckBox()
        Me.CheckBox6 = New System.Windows.Forms.CheckBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.cbXS = New System.Windows.Forms.ComboBox()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        '_plt
        '
        Me._plt.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._plt.Location = New System.Drawing.Point(12, 12)
        Me._plt.Name = "_plt"
        Me._plt.PanCursor = System.Windows.Forms.Cursors.Hand
        Me._plt.Size = New System.Drawing.Size(766, 559)
        Me._plt.TabIndex = 0
        Me._plt.Text = "Plot1"
        Me._plt.ZoomHorizontalCursor = System.Windows.Forms.Cursors.SizeWE
        Me._plt.ZoomRectangleCursor = System.Windows.Forms.Cursors.SizeNWSE
        Me._plt.ZoomVerticalCursor = System.Windows.Forms.Cursors.SizeNS
        '
        'cbCenterlineTerrElevation
        '
        Me.cbCenterlineTerrElevation.AutoSize = True
        Me.cbCenterlineTerrElevation.Location = New System.Drawing.Point(12, 30)
        Me.cbCenterlineTerrElevation.Name = "cbCenterlineTerrElevation"
        Me.cbCenterlineTerrElevation.Size = New System.Drawing.Size(156, 17)
        Me.cbCenterlineTerrElevation.TabIndex = 1
        Me.cbCenterlineTerrElevation.Text = "Centerline Terrain Elevation"
        Me.cbCenterlineTerrElevation.UseVisualStyleBackColor = True
        '
        'cbRivReach
        '
        Me.cbRivReach.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbRivReach.FormattingEnabled = True
        Me.cbRivReach.Location = New System.Drawing.Point(784, 20)
        Me.cbRivReach.Name = "cbRivReach"
        Me.cbRivReach.Size = New System.Drawing.Size(180, 21)
        Me.cbRivReach.TabIndex = 2
        '
        'cbCenterlineXSElevation
        '
        Me.cbCenterlineXSElevation.AutoSize = True
        Me.cbCenterlineXSElevation.Location = New System.Drawing.Point(12, 53)
        Me.cbCenterlineXSElevation.Name = "cbCenterlineXSElevation"
        Me.cbCenterlineXSElevation.Size = New System.Drawing.Size(137, 17)
        Me.cbCenterlineXSElevation.TabIndex = 3
        Me.cbCenterlineXSElevation.Text = "Centerline XS Elevation"
        Me.cbCenterlineXSElevation.UseVisualStyleBackColor = True
        '
        'cbWSEL
        '
        Me.cbWSEL.AutoSize = True
        Me.cbWSEL.Location = New System.Drawing.Point(12, 76)
        Me.cbWSEL.Name = "cbWSEL"
        Me.cbWSEL.Size = New System.Drawing.Size(57, 17)
        Me.cbWSEL.TabIndex = 4
        Me.cbWSEL.Text = "WSEL"
        Me.cbWSEL.UseVisualStyleBackColor = True
        '
        'cbInvertLine
        '
        Me.cbInvertLine.AutoSize = True
        Me.cbInvertLine.Location = New System.Drawing.Point(12, 99)
        Me.cbInvertLine.Name = "cbInvertLine"
        Me.cbInvertLine.Size = New System.Drawing.Size(76, 17)
        Me.cbInvertLine.TabIndex = 5
        Me.cbInvertLine.Text = "Invert Line"
        Me.cbInvertLine.UseVisualStyleBackColor = True
        '
        'CheckBox5
        '
        Me.CheckBox5.AutoSize = True
        Me.CheckBox5.Location = New System.Drawing.Point(12, 122)
        Me.CheckBox5.Name = "CheckBox5"
        Me.CheckBox5.Size = New System.Drawing.Size(81, 17)
        Me.CheckBox5.TabIndex = 6
        Me.CheckBox5.Text = "CheckBox5"
        Me.CheckBox5.UseVisualStyleBackColor = True
        '
        'CheckBox6
        '
        Me.CheckBox6.AutoSize = True
        Me.CheckBox6.Location = New System.Drawing.Point(12, 145)
        Me.CheckBox6.Name = "CheckBox6"
        Me.CheckBox6.Size = New System.Drawing.Size(81, 17)
        Me.CheckBox6.TabIndex = 7
        Me.CheckBox6.Text = "CheckBox6"
        Me.CheckBox6.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.CheckBox5)
        Me.GroupBox1.Controls.Add(Me.CheckBox6)
        Me.GroupBox1.Controls.Add(Me.cbCenterlineTerrElevation)
        Me.GroupBox1.Controls.Add(Me.cbCenterlineXSElevation)
        Me.GroupBox1.Controls.Add(Me.cbInvertLine)
        Me.GroupBox1.Controls.Add(Me.cbWSEL)
        Me.GroupBox1.Location = New System.Drawing.Point(784, 85)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(178, 179)
        Me.GroupBox1.TabIndex = 8
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Plot Options"
        '
        'cbXS
        '
        Me.cbXS.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbXS.FormattingEnabled = True
        Me.cbXS.Location = New System.Drawing.Point(784, 47)
        Me.cbXS.Name = "cbXS"
        Me.cbXS.Size = New System.Drawing.Size(180, 21)
        Me.cbXS.TabIndex = 9
        '
        'XSProfilePlotter
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(974, 583)
        Me.Controls.Add(Me.cbXS)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.cbRivReach)
        Me.Controls.Add(Me._plt)
        Me.Name = "XSProfilePlotter"
        Me.Text = "RASMapper Plot"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents _plt As PlotView
    Friend WithEvents cbCenterlineTerrElevation As Windows.Forms.CheckBox
    Friend WithEvents cbRivReach As Windows.Forms.ComboBox
    Friend WithEvents cbCenterlineXSElevation As Windows.Forms.CheckBox
    Friend WithEvents cbWSEL As Windows.Forms.CheckBox
    Friend WithEvents cbInvertLine As Windows.Forms.CheckBox
    Friend WithEvents CheckBox5 As Windows.Forms.CheckBox
    Friend WithEvents CheckBox6 As Windows.Forms.CheckBox
    Friend WithEvents GroupBox1 As Windows.Forms.GroupBox
    Friend WithEvents cbXS As Windows.Forms.ComboBox
End Class
