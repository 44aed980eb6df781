<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TerrainRename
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
        Me.lblCurrentTerrain = New System.Windows.Forms.Label()
        Me.lblNewTerrain = New System.Windows.Forms.Label()
        Me.tbNewTerrainName = New System.Windows.Forms.TextBox()
        Me.tbCurrentName = New System.Windows.Forms.TextBox()
        CType(Me.dgv, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOK.Location = New System.Drawing.Point(433, 224)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(64, 24)
        Me.btnOK.TabIndex = 7
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.Location = New System.Drawing.Point(503, 224)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(64, 24)
        Me.btnCancel.TabIndex = 6
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'dgv
        '
        Me.dgv.AllowUserToAddRows = False
        Me.dgv.AllowUserToDeleteRows = False
        Me.dgv.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgv.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgv.Location = New System.Drawing.Point(3, 74)
        Me.dgv.Name = "dgv"
        Me.dgv.Size = New System.Drawing.Size(564, 141)
        Me.dgv.TabIndex = 47
        '
        'lblCurrentTerrain
        '
        Me.lblCurrentTerrain.AutoSize = True
        Me.lblCurrentTerrain.Location = New System.Drawing.Point(13, 12)
        Me.lblCurrentTerrain.Name = "lblCurrentTerrain"
        Me.lblCurrentTerrain.Size = New System.Drawing.Size(111, 13)
        Me.lblCurrentTerrain.TabIndex = 48
        Me.lblCurrentTerrain.Text = "Current Terrain Name:"
        '
        'lblNewTerrain
        '
        Me.lblNewTerrain.AutoSize = True
        Me.lblNewTerrain.Location = New System.Drawing.Point(12, 35)
        Me.lblNewTerrain.Name = "lblNewTerrain"
        Me.lblNewTerrain.Size = New System.Drawing.Size(99, 13)
        Me.lblNewTerrain.TabIndex = 49
        Me.lblNewTerrain.Text = "New Terrain Name:"
        '
        'tbNewTerrainName
        '
        Me.tbNewTerrainName.Location = New System.Drawing.Point(130, 32)
        Me.tbNewTerrainName.Name = "tbNewTerrainName"
        Me.tbNewTerrainName.Size = New System.Drawing.Size(130, 20)
        Me.tbNewTerrainName.TabIndex = 50
        Me.tbNewTerrainName.WordWrap = False
        '
        'tbCurrentName
        '
        Me.tbCurrentName.Cursor = System.Windows.Forms.Cursors.No
        Me.tbCurrentName.Enabled = False
        Me.tbCurrentName.Location = New System.Drawing.Point(130, 9)
        Me.tbCurrentName.Name = "tbCurrentName"
        Me.tbCurrentName.Size = New System.Drawing.Size(130, 20)
        Me.tbCurrentName.TabIndex = 51
        Me.tbCurrentName.WordWrap = False
        '
        'TerrainRename
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(574, 251)
        Me.Controls.Add(Me.tbCurrentName)
        Me.Controls.Add(Me.tbNewTerrainName)
        Me.Controls.Add(Me.lblNewTerrain)
        Me.Controls.Add(Me.lblCurrentTerrain)
        Me.Controls.Add(Me.dgv)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.Name = "TerrainRename"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Rename Terrain Files"
        CType(Me.dgv, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnOK As Button
    Friend WithEvents btnCancel As Button
    Friend WithEvents dgv As DataGridView
    Friend WithEvents lblCurrentTerrain As Label
    Friend WithEvents lblNewTerrain As Label
    Friend WithEvents tbNewTerrainName As TextBox
    Friend WithEvents tbCurrentName As TextBox
End Class
