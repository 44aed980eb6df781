<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SRSDialog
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SRSDialog))
        Me.lblSRS = New System.Windows.Forms.Label
        Me.txtSRSFilename = New System.Windows.Forms.TextBox
        Me.btnBrowsePlan = New System.Windows.Forms.Button
        Me.lblSRSData = New System.Windows.Forms.Label
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'lblSRS
        '
        Me.lblSRS.AutoSize = True
        Me.lblSRS.Location = New System.Drawing.Point(12, 15)
        Me.lblSRS.Name = "lblSRS"
        Me.lblSRS.Size = New System.Drawing.Size(132, 13)
        Me.lblSRS.TabIndex = 0
        Me.lblSRS.Text = "Spatial Reference System:"
        '
        'txtSRSFilename
        '
        Me.txtSRSFilename.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSRSFilename.Location = New System.Drawing.Point(150, 12)
        Me.txtSRSFilename.Name = "txtSRSFilename"
        Me.txtSRSFilename.Size = New System.Drawing.Size(483, 20)
        Me.txtSRSFilename.TabIndex = 1
        '
        'btnBrowsePlan
        '
        Me.btnBrowsePlan.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnBrowsePlan.BackColor = System.Drawing.Color.Transparent
        Me.btnBrowsePlan.Image = CType(resources.GetObject("btnBrowsePlan.Image"), System.Drawing.Image)
        Me.btnBrowsePlan.Location = New System.Drawing.Point(637, 10)
        Me.btnBrowsePlan.Name = "btnBrowsePlan"
        Me.btnBrowsePlan.Size = New System.Drawing.Size(28, 23)
        Me.btnBrowsePlan.TabIndex = 13
        Me.btnBrowsePlan.UseVisualStyleBackColor = False
        '
        'lblSRSData
        '
        Me.lblSRSData.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblSRSData.Location = New System.Drawing.Point(15, 47)
        Me.lblSRSData.Name = "lblSRSData"
        Me.lblSRSData.Size = New System.Drawing.Size(650, 180)
        Me.lblSRSData.TabIndex = 14
        Me.lblSRSData.Text = "   Undefined"
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOK.Location = New System.Drawing.Point(539, 230)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(60, 22)
        Me.btnOK.TabIndex = 15
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.Location = New System.Drawing.Point(605, 230)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(60, 22)
        Me.btnCancel.TabIndex = 16
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'SRSDialog
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(677, 258)
        Me.ControlBox = False
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.lblSRSData)
        Me.Controls.Add(Me.btnBrowsePlan)
        Me.Controls.Add(Me.txtSRSFilename)
        Me.Controls.Add(Me.lblSRS)
        Me.Name = "SRSDialog"
        Me.Text = "RASMapper Spatial Reference System"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblSRS As System.Windows.Forms.Label
    Friend WithEvents txtSRSFilename As System.Windows.Forms.TextBox
    Friend WithEvents btnBrowsePlan As System.Windows.Forms.Button
    Friend WithEvents lblSRSData As System.Windows.Forms.Label
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
End Class
