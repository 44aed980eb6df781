<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MapperOptionsMapSurfaceFill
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblGeneral = New System.Windows.Forms.Label()
        Me.btnDefaults = New System.Windows.Forms.Button()
        Me.btnApplyAll = New System.Windows.Forms.Button()
        Me.tvMapType = New System.Windows.Forms.TreeView()
        Me.chbNoOverrideSym = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'lblGeneral
        '
        Me.lblGeneral.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblGeneral.BackColor = System.Drawing.Color.Lavender
        Me.lblGeneral.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblGeneral.ForeColor = System.Drawing.Color.DimGray
        Me.lblGeneral.Location = New System.Drawing.Point(4, 11)
        Me.lblGeneral.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblGeneral.Name = "lblGeneral"
        Me.lblGeneral.Size = New System.Drawing.Size(754, 30)
        Me.lblGeneral.TabIndex = 26
        Me.lblGeneral.Text = "Map Type Symbology"
        Me.lblGeneral.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btnDefaults
        '
        Me.btnDefaults.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnDefaults.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnDefaults.Location = New System.Drawing.Point(617, 702)
        Me.btnDefaults.Margin = New System.Windows.Forms.Padding(4)
        Me.btnDefaults.Name = "btnDefaults"
        Me.btnDefaults.Size = New System.Drawing.Size(141, 28)
        Me.btnDefaults.TabIndex = 3
        Me.btnDefaults.Text = "Restore Defaults"
        Me.btnDefaults.UseVisualStyleBackColor = False
        '
        'btnApplyAll
        '
        Me.btnApplyAll.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnApplyAll.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnApplyAll.Location = New System.Drawing.Point(27, 702)
        Me.btnApplyAll.Margin = New System.Windows.Forms.Padding(4)
        Me.btnApplyAll.Name = "btnApplyAll"
        Me.btnApplyAll.Size = New System.Drawing.Size(141, 28)
        Me.btnApplyAll.TabIndex = 85
        Me.btnApplyAll.Text = "Apply to All Layers"
        Me.btnApplyAll.UseVisualStyleBackColor = False
        Me.btnApplyAll.Visible = False
        '
        'chbNoOverrideSym
        '
        Me.chbNoOverrideSym.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chbNoOverrideSym.AutoSize = True
        Me.chbNoOverrideSym.Location = New System.Drawing.Point(27, 702)
        Me.chbNoOverrideSym.Name = "chbNoOverrideSym"
        Me.chbNoOverrideSym.Checked = True
        Me.chbNoOverrideSym.Size = New System.Drawing.Size(188, 17)
        Me.chbNoOverrideSym.TabIndex = 1
        Me.chbNoOverrideSym.Text = "Do not override custom symbology"
        Me.chbNoOverrideSym.UseVisualStyleBackColor = True
        '
        'tvMapType
        '
        Me.tvMapType.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tvMapType.DrawMode = System.Windows.Forms.TreeViewDrawMode.OwnerDrawText
        Me.tvMapType.Location = New System.Drawing.Point(27, 48)
        Me.tvMapType.Name = "tvMapType"
        Me.tvMapType.Size = New System.Drawing.Size(728, 644)
        Me.tvMapType.TabIndex = 0
        '
        'MapperOptionsMapSurfaceFill
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoScroll = True
        Me.AutoSize = True
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.tvMapType)
        Me.Controls.Add(Me.btnApplyAll)
        Me.Controls.Add(Me.btnDefaults)
        Me.Controls.Add(Me.lblGeneral)
        Me.Controls.Add(Me.chbNoOverrideSym)
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.Name = "MapperOptionsMapSurfaceFill"
        Me.Size = New System.Drawing.Size(781, 745)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents lblGeneral As Label
    Friend WithEvents btnDefaults As Button
    Friend WithEvents btnApplyAll As Button
    Friend WithEvents tvMapType As TreeView
    Friend WithEvents chbNoOverrideSym As CheckBox
End Class
