<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DiscreteByteProperty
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
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.dgv = New System.Windows.Forms.DataGridView()
        Me.gbTransparency = New System.Windows.Forms.GroupBox()
        Me.lblTransparency = New System.Windows.Forms.Label()
        Me.lblSolid = New System.Windows.Forms.Label()
        Me.tbAlpha = New System.Windows.Forms.TrackBar()
        CType(Me.dgv, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.gbTransparency.SuspendLayout()
        CType(Me.tbAlpha, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.Location = New System.Drawing.Point(441, 426)
        Me.btnOK.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(100, 28)
        Me.btnOK.TabIndex = 48
        Me.btnOK.Text = "OK"
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(549, 426)
        Me.btnCancel.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(100, 28)
        Me.btnCancel.TabIndex = 47
        Me.btnCancel.Text = "Close"
        '
        'dgv
        '
        Me.dgv.AllowUserToAddRows = False
        Me.dgv.AllowUserToDeleteRows = False
        Me.dgv.AllowUserToOrderColumns = True
        Me.dgv.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgv.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgv.Location = New System.Drawing.Point(36, 15)
        Me.dgv.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.dgv.Name = "dgv"
        Me.dgv.ReadOnly = True
        Me.dgv.Size = New System.Drawing.Size(592, 282)
        Me.dgv.TabIndex = 52
        '
        'gbTransparency
        '
        Me.gbTransparency.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gbTransparency.Controls.Add(Me.lblTransparency)
        Me.gbTransparency.Controls.Add(Me.lblSolid)
        Me.gbTransparency.Controls.Add(Me.tbAlpha)
        Me.gbTransparency.Location = New System.Drawing.Point(36, 304)
        Me.gbTransparency.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.gbTransparency.Name = "gbTransparency"
        Me.gbTransparency.Padding = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.gbTransparency.Size = New System.Drawing.Size(592, 102)
        Me.gbTransparency.TabIndex = 53
        Me.gbTransparency.TabStop = False
        Me.gbTransparency.Text = "Transparency"
        '
        'lblTransparency
        '
        Me.lblTransparency.AutoSize = True
        Me.lblTransparency.Location = New System.Drawing.Point(8, 76)
        Me.lblTransparency.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblTransparency.Name = "lblTransparency"
        Me.lblTransparency.Size = New System.Drawing.Size(86, 17)
        Me.lblTransparency.TabIndex = 30
        Me.lblTransparency.Text = "Transparent"
        '
        'lblSolid
        '
        Me.lblSolid.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblSolid.AutoSize = True
        Me.lblSolid.Location = New System.Drawing.Point(517, 76)
        Me.lblSolid.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblSolid.Name = "lblSolid"
        Me.lblSolid.Size = New System.Drawing.Size(39, 17)
        Me.lblSolid.TabIndex = 32
        Me.lblSolid.Text = "Solid"
        '
        'tbAlpha
        '
        Me.tbAlpha.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbAlpha.Location = New System.Drawing.Point(17, 34)
        Me.tbAlpha.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.tbAlpha.Maximum = 255
        Me.tbAlpha.Name = "tbAlpha"
        Me.tbAlpha.Size = New System.Drawing.Size(556, 56)
        Me.tbAlpha.TabIndex = 31
        Me.tbAlpha.TickFrequency = 5
        '
        'DiscreteByteProperty
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(665, 469)
        Me.ControlBox = False
        Me.Controls.Add(Me.gbTransparency)
        Me.Controls.Add(Me.dgv)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.Name = "DiscreteByteProperty"
        Me.Text = "DiscreteByteProperty"
        CType(Me.dgv, System.ComponentModel.ISupportInitialize).EndInit()
        Me.gbTransparency.ResumeLayout(False)
        Me.gbTransparency.PerformLayout()
        CType(Me.tbAlpha, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents btnOK As Button
    Friend WithEvents btnCancel As Button
    Friend WithEvents dgv As DataGridView
    Friend WithEvents gbTransparency As GroupBox
    Friend WithEvents lblTransparency As Label
    Friend WithEvents lblSolid As Label
    Friend WithEvents tbAlpha As TrackBar
End Class
