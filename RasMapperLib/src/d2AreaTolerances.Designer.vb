<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class d2AreaTolerances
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
        Me.lbltolFaceConveyanceRatio = New System.Windows.Forms.Label()
        Me.txtTolFaceConveyanceRatio = New System.Windows.Forms.TextBox()
        Me.lbltolFaceElevArea = New System.Windows.Forms.Label()
        Me.txtTolFaceElevArea = New System.Windows.Forms.TextBox()
        Me.lblTolFaceProfile = New System.Windows.Forms.Label()
        Me.txtTolFaceProfileFilter = New System.Windows.Forms.TextBox()
        Me.lblTolCellVol = New System.Windows.Forms.Label()
        Me.txtTolCellVol = New System.Windows.Forms.TextBox()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.rtfMsg = New System.Windows.Forms.RichTextBox()
        Me.btnDefaults = New System.Windows.Forms.Button()
        Me.lblCellMinAreaFrac = New System.Windows.Forms.Label()
        Me.txtTolCellMinAreaFrac = New System.Windows.Forms.TextBox()
        Me.lblFaceLaminarDepth = New System.Windows.Forms.Label()
        Me.txtTolFaceLaminarDepth = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'lbltolFaceConveyanceRatio
        '
        Me.lbltolFaceConveyanceRatio.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lbltolFaceConveyanceRatio.AutoSize = True
        Me.lbltolFaceConveyanceRatio.Location = New System.Drawing.Point(12, 183)
        Me.lbltolFaceConveyanceRatio.Name = "lbltolFaceConveyanceRatio"
        Me.lbltolFaceConveyanceRatio.Size = New System.Drawing.Size(143, 13)
        Me.lbltolFaceConveyanceRatio.TabIndex = 101
        Me.lbltolFaceConveyanceRatio.Text = "Face Conveyance Tol Ratio:"
        '
        'txtTolFaceConveyanceRatio
        '
        Me.txtTolFaceConveyanceRatio.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtTolFaceConveyanceRatio.Location = New System.Drawing.Point(242, 180)
        Me.txtTolFaceConveyanceRatio.Name = "txtTolFaceConveyanceRatio"
        Me.txtTolFaceConveyanceRatio.Size = New System.Drawing.Size(46, 20)
        Me.txtTolFaceConveyanceRatio.TabIndex = 102
        Me.txtTolFaceConveyanceRatio.Text = "0.02"
        Me.txtTolFaceConveyanceRatio.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lbltolFaceElevArea
        '
        Me.lbltolFaceElevArea.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lbltolFaceElevArea.AutoSize = True
        Me.lbltolFaceElevArea.Location = New System.Drawing.Point(12, 162)
        Me.lbltolFaceElevArea.Name = "lbltolFaceElevArea"
        Me.lbltolFaceElevArea.Size = New System.Drawing.Size(124, 13)
        Me.lbltolFaceElevArea.TabIndex = 99
        Me.lbltolFaceElevArea.Text = "Face Elevation-Area Tol:"
        '
        'txtTolFaceElevArea
        '
        Me.txtTolFaceElevArea.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtTolFaceElevArea.Location = New System.Drawing.Point(242, 159)
        Me.txtTolFaceElevArea.Name = "txtTolFaceElevArea"
        Me.txtTolFaceElevArea.Size = New System.Drawing.Size(46, 20)
        Me.txtTolFaceElevArea.TabIndex = 100
        Me.txtTolFaceElevArea.Text = "0.01"
        Me.txtTolFaceElevArea.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lblTolFaceProfile
        '
        Me.lblTolFaceProfile.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblTolFaceProfile.AutoSize = True
        Me.lblTolFaceProfile.Location = New System.Drawing.Point(12, 140)
        Me.lblTolFaceProfile.Name = "lblTolFaceProfile"
        Me.lblTolFaceProfile.Size = New System.Drawing.Size(142, 13)
        Me.lblTolFaceProfile.TabIndex = 97
        Me.lblTolFaceProfile.Text = "Face Profile Filter Tolerance:"
        '
        'txtTolFaceProfileFilter
        '
        Me.txtTolFaceProfileFilter.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtTolFaceProfileFilter.Location = New System.Drawing.Point(242, 137)
        Me.txtTolFaceProfileFilter.Name = "txtTolFaceProfileFilter"
        Me.txtTolFaceProfileFilter.Size = New System.Drawing.Size(46, 20)
        Me.txtTolFaceProfileFilter.TabIndex = 98
        Me.txtTolFaceProfileFilter.Text = "0.01"
        Me.txtTolFaceProfileFilter.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lblTolCellVol
        '
        Me.lblTolCellVol.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblTolCellVol.AutoSize = True
        Me.lblTolCellVol.Location = New System.Drawing.Point(12, 87)
        Me.lblTolCellVol.Name = "lblTolCellVol"
        Me.lblTolCellVol.Size = New System.Drawing.Size(170, 13)
        Me.lblTolCellVol.TabIndex = 95
        Me.lblTolCellVol.Text = "Cell Elevation-Volume Filter Tol (ft):"
        '
        'txtTolCellVol
        '
        Me.txtTolCellVol.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtTolCellVol.Location = New System.Drawing.Point(242, 84)
        Me.txtTolCellVol.Name = "txtTolCellVol"
        Me.txtTolCellVol.Size = New System.Drawing.Size(46, 20)
        Me.txtTolCellVol.TabIndex = 96
        Me.txtTolCellVol.Text = "0.01"
        Me.txtTolCellVol.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.Location = New System.Drawing.Point(134, 246)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 104
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(215, 246)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 103
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'rtfMsg
        '
        Me.rtfMsg.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.rtfMsg.BackColor = System.Drawing.SystemColors.Control
        Me.rtfMsg.Location = New System.Drawing.Point(4, 2)
        Me.rtfMsg.Name = "rtfMsg"
        Me.rtfMsg.Size = New System.Drawing.Size(286, 76)
        Me.rtfMsg.TabIndex = 105
        Me.rtfMsg.Text = "Set the Cell and Face Filter Tolerances for Hydraulic Table Computation for 2D Ar" &
    "ea"
        '
        'btnDefaults
        '
        Me.btnDefaults.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnDefaults.Location = New System.Drawing.Point(15, 246)
        Me.btnDefaults.Name = "btnDefaults"
        Me.btnDefaults.Size = New System.Drawing.Size(75, 23)
        Me.btnDefaults.TabIndex = 106
        Me.btnDefaults.Text = "Defaults"
        Me.btnDefaults.UseVisualStyleBackColor = True
        '
        'lblCellMinAreaFrac
        '
        Me.lblCellMinAreaFrac.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblCellMinAreaFrac.AutoSize = True
        Me.lblCellMinAreaFrac.Location = New System.Drawing.Point(12, 110)
        Me.lblCellMinAreaFrac.Name = "lblCellMinAreaFrac"
        Me.lblCellMinAreaFrac.Size = New System.Drawing.Size(137, 13)
        Me.lblCellMinAreaFrac.TabIndex = 107
        Me.lblCellMinAreaFrac.Text = "Cell Minimum Area Fraction:"
        '
        'txtTolCellMinAreaFrac
        '
        Me.txtTolCellMinAreaFrac.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtTolCellMinAreaFrac.Location = New System.Drawing.Point(242, 107)
        Me.txtTolCellMinAreaFrac.Name = "txtTolCellMinAreaFrac"
        Me.txtTolCellMinAreaFrac.Size = New System.Drawing.Size(46, 20)
        Me.txtTolCellMinAreaFrac.TabIndex = 108
        Me.txtTolCellMinAreaFrac.Text = "0.001"
        Me.txtTolCellMinAreaFrac.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lblFaceLaminarDepth
        '
        Me.lblFaceLaminarDepth.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblFaceLaminarDepth.AutoSize = True
        Me.lblFaceLaminarDepth.Location = New System.Drawing.Point(12, 205)
        Me.lblFaceLaminarDepth.Name = "lblFaceLaminarDepth"
        Me.lblFaceLaminarDepth.Size = New System.Drawing.Size(106, 13)
        Me.lblFaceLaminarDepth.TabIndex = 109
        Me.lblFaceLaminarDepth.Text = "Face Laminar Depth:"
        '
        'txtTolFaceLaminarDepth
        '
        Me.txtTolFaceLaminarDepth.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtTolFaceLaminarDepth.Location = New System.Drawing.Point(242, 202)
        Me.txtTolFaceLaminarDepth.Name = "txtTolFaceLaminarDepth"
        Me.txtTolFaceLaminarDepth.Size = New System.Drawing.Size(46, 20)
        Me.txtTolFaceLaminarDepth.TabIndex = 110
        Me.txtTolFaceLaminarDepth.Text = "0.2"
        Me.txtTolFaceLaminarDepth.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'd2AreaTolerances
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(296, 281)
        Me.Controls.Add(Me.lblFaceLaminarDepth)
        Me.Controls.Add(Me.txtTolFaceLaminarDepth)
        Me.Controls.Add(Me.lblCellMinAreaFrac)
        Me.Controls.Add(Me.txtTolCellMinAreaFrac)
        Me.Controls.Add(Me.btnDefaults)
        Me.Controls.Add(Me.rtfMsg)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.lbltolFaceConveyanceRatio)
        Me.Controls.Add(Me.txtTolFaceConveyanceRatio)
        Me.Controls.Add(Me.lbltolFaceElevArea)
        Me.Controls.Add(Me.txtTolFaceElevArea)
        Me.Controls.Add(Me.lblTolFaceProfile)
        Me.Controls.Add(Me.txtTolFaceProfileFilter)
        Me.Controls.Add(Me.lblTolCellVol)
        Me.Controls.Add(Me.txtTolCellVol)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.MaximizeBox = False
        Me.Name = "d2AreaTolerances"
        Me.Text = "Hydraulic Property Table Tolerances"
        Me.TopMost = True
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lbltolFaceConveyanceRatio As Label
    Friend WithEvents txtTolFaceConveyanceRatio As TextBox
    Friend WithEvents lbltolFaceElevArea As Label
    Friend WithEvents txtTolFaceElevArea As TextBox
    Friend WithEvents lblTolFaceProfile As Label
    Friend WithEvents txtTolFaceProfileFilter As TextBox
    Friend WithEvents lblTolCellVol As Label
    Friend WithEvents txtTolCellVol As TextBox
    Friend WithEvents btnOK As Button
    Friend WithEvents btnCancel As Button
    Friend WithEvents rtfMsg As RichTextBox
    Friend WithEvents btnDefaults As Button
    Friend WithEvents lblCellMinAreaFrac As Label
    Friend WithEvents txtTolCellMinAreaFrac As TextBox
    Friend WithEvents lblFaceLaminarDepth As Label
    Friend WithEvents txtTolFaceLaminarDepth As TextBox
End Class
