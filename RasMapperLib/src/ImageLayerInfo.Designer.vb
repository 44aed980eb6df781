<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ImageLayerInfo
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
        Me.dgv = New System.Windows.Forms.DataGridView()
        Me.lblFilename = New System.Windows.Forms.Label()
        Me.lblFilenameLabel = New System.Windows.Forms.Label()
        Me.btnInfo = New System.Windows.Forms.Button()
        CType(Me.dgv, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'dgv
        '
        Me.dgv.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.dgv.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgv.Location = New System.Drawing.Point(12, 50)
        Me.dgv.Name = "dgv"
        Me.dgv.Size = New System.Drawing.Size(554, 287)
        Me.dgv.TabIndex = 3
        '
        'lblFilename
        '
        Me.lblFilename.AutoSize = True
        Me.lblFilename.Location = New System.Drawing.Point(73, 22)
        Me.lblFilename.Name = "lblFilename"
        Me.lblFilename.Size = New System.Drawing.Size(463, 13)
        Me.lblFilename.TabIndex = 5
        Me.lblFilename.Text = ".                                                                                                                                        (filename)"
        '
        'lblFilenameLabel
        '
        Me.lblFilenameLabel.AutoSize = True
        Me.lblFilenameLabel.Location = New System.Drawing.Point(15, 22)
        Me.lblFilenameLabel.Name = "lblFilenameLabel"
        Me.lblFilenameLabel.Size = New System.Drawing.Size(52, 13)
        Me.lblFilenameLabel.TabIndex = 4
        Me.lblFilenameLabel.Text = "Filename:"
        '
        'btnInfo
        '
        Me.btnInfo.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnInfo.Font = New System.Drawing.Font("Modern No. 20", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnInfo.Location = New System.Drawing.Point(542, 16)
        Me.btnInfo.Name = "btnInfo"
        Me.btnInfo.Size = New System.Drawing.Size(26, 24)
        Me.btnInfo.TabIndex = 23
        Me.btnInfo.Text = "i"
        Me.btnInfo.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.btnInfo.UseVisualStyleBackColor = True
        '
        'ImageLayerInfo
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(578, 349)
        Me.Controls.Add(Me.btnInfo)
        Me.Controls.Add(Me.lblFilename)
        Me.Controls.Add(Me.lblFilenameLabel)
        Me.Controls.Add(Me.dgv)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ImageLayerInfo"
        Me.Text = "Image Layer Info"
        CType(Me.dgv, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents dgv As System.Windows.Forms.DataGridView
    Friend WithEvents lblFilename As System.Windows.Forms.Label
    Friend WithEvents lblFilenameLabel As System.Windows.Forms.Label
    Friend WithEvents btnInfo As System.Windows.Forms.Button
End Class
