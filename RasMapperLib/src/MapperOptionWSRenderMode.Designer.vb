<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MapperOptionWSRenderMode
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
    Friend WithEvents lblGeneral As System.Windows.Forms.Label
    Friend WithEvents cbUseNewWarp As System.Windows.Forms.CheckBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents lblUnits As System.Windows.Forms.Label
    Friend WithEvents tbPlotTol As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents rbHybrid As System.Windows.Forms.RadioButton
    Friend WithEvents rbPretty As System.Windows.Forms.RadioButton
    Friend WithEvents cbFaceCentroidAdj As System.Windows.Forms.CheckBox
    Friend WithEvents rbAsComputed As System.Windows.Forms.RadioButton

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblGeneral = New System.Windows.Forms.Label()
        Me.cbUseNewWarp = New System.Windows.Forms.CheckBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.lblUnits = New System.Windows.Forms.Label()
        Me.tbPlotTol = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.rbHybrid = New System.Windows.Forms.RadioButton()
        Me.rbPretty = New System.Windows.Forms.RadioButton()
        Me.cbFaceCentroidAdj = New System.Windows.Forms.CheckBox()
        Me.rbAsComputed = New System.Windows.Forms.RadioButton()
        Me.SuspendLayout()
        '
        'lblGeneral
        '
        Me.lblGeneral.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblGeneral.BackColor = System.Drawing.Color.Lavender
        Me.lblGeneral.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblGeneral.ForeColor = System.Drawing.Color.DimGray
        Me.lblGeneral.Location = New System.Drawing.Point(3, 9)
        Me.lblGeneral.Name = "lblGeneral"
        Me.lblGeneral.Size = New System.Drawing.Size(394, 24)
        Me.lblGeneral.TabIndex = 26
        Me.lblGeneral.Text = "Water Surface Rendering Mode"
        Me.lblGeneral.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'cbUseNewWarp
        '
        Me.cbUseNewWarp.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cbUseNewWarp.AutoSize = True
        Me.cbUseNewWarp.Location = New System.Drawing.Point(19, 224)
        Me.cbUseNewWarp.Name = "cbUseNewWarp"
        Me.cbUseNewWarp.Size = New System.Drawing.Size(319, 17)
        Me.cbUseNewWarp.TabIndex = 35
        Me.cbUseNewWarp.Text = "Use Alternate Warping Method for Raster Data (Web Imagery)"
        Me.cbUseNewWarp.UseVisualStyleBackColor = True
        Me.cbUseNewWarp.Visible = False
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(16, 175)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(205, 13)
        Me.Label10.TabIndex = 34
        Me.Label10.Text = "Plot all map values at depths greater than:"
        '
        'lblUnits
        '
        Me.lblUnits.AutoSize = True
        Me.lblUnits.Location = New System.Drawing.Point(280, 175)
        Me.lblUnits.Name = "lblUnits"
        Me.lblUnits.Size = New System.Drawing.Size(29, 13)
        Me.lblUnits.TabIndex = 33
        Me.lblUnits.Text = "units"
        '
        'tbPlotTol
        '
        Me.tbPlotTol.BackColor = System.Drawing.Color.White
        Me.tbPlotTol.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.tbPlotTol.Location = New System.Drawing.Point(237, 173)
        Me.tbPlotTol.Name = "tbPlotTol"
        Me.tbPlotTol.Size = New System.Drawing.Size(37, 20)
        Me.tbPlotTol.TabIndex = 32
        Me.tbPlotTol.WordWrap = False
        '
        'Label7
        '
        Me.Label7.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label7.BackColor = System.Drawing.Color.Lavender
        Me.Label7.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.ForeColor = System.Drawing.Color.DimGray
        Me.Label7.Location = New System.Drawing.Point(3, 142)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(394, 24)
        Me.Label7.TabIndex = 31
        Me.Label7.Text = "Plot Tolerance"
        Me.Label7.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'rbHybrid
        '
        Me.rbHybrid.AutoSize = True
        Me.rbHybrid.Location = New System.Drawing.Point(19, 39)
        Me.rbHybrid.Name = "rbHybrid"
        Me.rbHybrid.Size = New System.Drawing.Size(151, 17)
        Me.rbHybrid.TabIndex = 30
        Me.rbHybrid.TabStop = True
        Me.rbHybrid.Text = "Hybrid (Sloping/Horizontal)"
        Me.rbHybrid.UseVisualStyleBackColor = True
        '
        'rbPretty
        '
        Me.rbPretty.AutoSize = True
        Me.rbPretty.Location = New System.Drawing.Point(19, 63)
        Me.rbPretty.Name = "rbPretty"
        Me.rbPretty.Size = New System.Drawing.Size(160, 17)
        Me.rbPretty.TabIndex = 29
        Me.rbPretty.TabStop = True
        Me.rbPretty.Text = "Sloping (Interpolated Values)"
        Me.rbPretty.UseVisualStyleBackColor = True
        '
        'cbFaceCentroidAdj
        '
        Me.cbFaceCentroidAdj.AutoSize = True
        Me.cbFaceCentroidAdj.Location = New System.Drawing.Point(37, 110)
        Me.cbFaceCentroidAdj.Name = "cbFaceCentroidAdj"
        Me.cbFaceCentroidAdj.Size = New System.Drawing.Size(191, 17)
        Me.cbFaceCentroidAdj.TabIndex = 28
        Me.cbFaceCentroidAdj.Text = "Face-Centroid Adjustment (Sloping)"
        Me.cbFaceCentroidAdj.UseVisualStyleBackColor = True
        '
        'rbAsComputed
        '
        Me.rbAsComputed.AutoSize = True
        Me.rbAsComputed.Location = New System.Drawing.Point(19, 87)
        Me.rbAsComputed.Name = "rbAsComputed"
        Me.rbAsComputed.Size = New System.Drawing.Size(72, 17)
        Me.rbAsComputed.TabIndex = 27
        Me.rbAsComputed.TabStop = True
        Me.rbAsComputed.Text = "Horizontal"
        Me.rbAsComputed.UseVisualStyleBackColor = True
        '
        'MapperOptionWSRenderMode
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.cbUseNewWarp)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.lblUnits)
        Me.Controls.Add(Me.tbPlotTol)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.rbHybrid)
        Me.Controls.Add(Me.rbPretty)
        Me.Controls.Add(Me.cbFaceCentroidAdj)
        Me.Controls.Add(Me.rbAsComputed)
        Me.Controls.Add(Me.lblGeneral)
        Me.Name = "MapperOptionWSRenderMode"
        Me.Size = New System.Drawing.Size(400, 250)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
