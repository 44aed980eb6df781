<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ImportShapefileFeatures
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ImportShapefileFeatures))
        Me.cmdBrowseFile = New System.Windows.Forms.Button()
        Me.tbShapefileFilename = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.btnImport = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.PBMap = New System.Windows.Forms.PictureBox()
        Me.btnSelectAll = New System.Windows.Forms.Button()
        Me.btnClearSelection = New System.Windows.Forms.Button()
        Me.chbZoomtoFeature = New System.Windows.Forms.CheckBox()
        Me.btnZoomToLayer = New System.Windows.Forms.Button()
        Me.cbDisplayColumn = New System.Windows.Forms.ComboBox()
        Me.LBFeatures = New System.Windows.Forms.ListBox()
        Me.lblOmit = New System.Windows.Forms.Label()
        Me.cbTerrain = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.dgv = New System.Windows.Forms.DataGridView()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.btnZoomTerrain = New System.Windows.Forms.Button()
        Me.btnOmittedFeatures = New System.Windows.Forms.Button()
        CType(Me.PBMap, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dgv, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cmdBrowseFile
        '
        Me.cmdBrowseFile.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdBrowseFile.Image = CType(resources.GetObject("cmdBrowseFile.Image"), System.Drawing.Image)
        Me.cmdBrowseFile.Location = New System.Drawing.Point(652, 10)
        Me.cmdBrowseFile.Name = "cmdBrowseFile"
        Me.cmdBrowseFile.Size = New System.Drawing.Size(22, 22)
        Me.cmdBrowseFile.TabIndex = 1
        Me.cmdBrowseFile.UseVisualStyleBackColor = True
        '
        'tbShapefileFilename
        '
        Me.tbShapefileFilename.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbShapefileFilename.Location = New System.Drawing.Point(68, 11)
        Me.tbShapefileFilename.Name = "tbShapefileFilename"
        Me.tbShapefileFilename.ReadOnly = True
        Me.tbShapefileFilename.Size = New System.Drawing.Size(580, 20)
        Me.tbShapefileFilename.TabIndex = 0
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(10, 14)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(52, 13)
        Me.Label1.TabIndex = 63
        Me.Label1.Text = "Filename:"
        '
        'btnImport
        '
        Me.btnImport.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnImport.Location = New System.Drawing.Point(520, 530)
        Me.btnImport.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.btnImport.Name = "btnImport"
        Me.btnImport.Size = New System.Drawing.Size(75, 24)
        Me.btnImport.TabIndex = 10
        Me.btnImport.Text = "Import"
        Me.btnImport.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.Location = New System.Drawing.Point(600, 530)
        Me.btnCancel.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 24)
        Me.btnCancel.TabIndex = 11
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'PBMap
        '
        Me.PBMap.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PBMap.Location = New System.Drawing.Point(164, 100)
        Me.PBMap.Name = "PBMap"
        Me.PBMap.Size = New System.Drawing.Size(510, 295)
        Me.PBMap.TabIndex = 68
        Me.PBMap.TabStop = False
        '
        'btnSelectAll
        '
        Me.btnSelectAll.Enabled = False
        Me.btnSelectAll.Location = New System.Drawing.Point(2, 45)
        Me.btnSelectAll.Name = "btnSelectAll"
        Me.btnSelectAll.Size = New System.Drawing.Size(75, 23)
        Me.btnSelectAll.TabIndex = 2
        Me.btnSelectAll.Text = "Select All"
        Me.btnSelectAll.UseVisualStyleBackColor = True
        '
        'btnClearSelection
        '
        Me.btnClearSelection.Enabled = False
        Me.btnClearSelection.Location = New System.Drawing.Point(83, 45)
        Me.btnClearSelection.Name = "btnClearSelection"
        Me.btnClearSelection.Size = New System.Drawing.Size(75, 23)
        Me.btnClearSelection.TabIndex = 3
        Me.btnClearSelection.Text = "Clear All"
        Me.btnClearSelection.UseVisualStyleBackColor = True
        '
        'chbZoomtoFeature
        '
        Me.chbZoomtoFeature.AutoSize = True
        Me.chbZoomtoFeature.Checked = True
        Me.chbZoomtoFeature.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chbZoomtoFeature.Location = New System.Drawing.Point(167, 51)
        Me.chbZoomtoFeature.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.chbZoomtoFeature.Name = "chbZoomtoFeature"
        Me.chbZoomtoFeature.Size = New System.Drawing.Size(154, 17)
        Me.chbZoomtoFeature.TabIndex = 4
        Me.chbZoomtoFeature.Text = "Zoom to Selected Features"
        Me.chbZoomtoFeature.UseVisualStyleBackColor = True
        '
        'btnZoomToLayer
        '
        Me.btnZoomToLayer.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnZoomToLayer.Location = New System.Drawing.Point(466, 47)
        Me.btnZoomToLayer.Name = "btnZoomToLayer"
        Me.btnZoomToLayer.Size = New System.Drawing.Size(101, 23)
        Me.btnZoomToLayer.TabIndex = 5
        Me.btnZoomToLayer.Text = "Zoom To Layer"
        Me.btnZoomToLayer.UseVisualStyleBackColor = True
        '
        'cbDisplayColumn
        '
        Me.cbDisplayColumn.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbDisplayColumn.FormattingEnabled = True
        Me.cbDisplayColumn.Location = New System.Drawing.Point(3, 74)
        Me.cbDisplayColumn.Name = "cbDisplayColumn"
        Me.cbDisplayColumn.Size = New System.Drawing.Size(155, 21)
        Me.cbDisplayColumn.TabIndex = 7
        '
        'LBFeatures
        '
        Me.LBFeatures.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.LBFeatures.FormattingEnabled = True
        Me.LBFeatures.Location = New System.Drawing.Point(2, 100)
        Me.LBFeatures.Name = "LBFeatures"
        Me.LBFeatures.Size = New System.Drawing.Size(157, 290)
        Me.LBFeatures.TabIndex = 9
        '
        'lblOmit
        '
        Me.lblOmit.AutoSize = True
        Me.lblOmit.Location = New System.Drawing.Point(164, 77)
        Me.lblOmit.Name = "lblOmit"
        Me.lblOmit.Size = New System.Drawing.Size(160, 13)
        Me.lblOmit.TabIndex = 79
        Me.lblOmit.Text = "Omitted X Incompatible Features"
        '
        'cbTerrain
        '
        Me.cbTerrain.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbTerrain.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbTerrain.FormattingEnabled = True
        Me.cbTerrain.Location = New System.Drawing.Point(466, 73)
        Me.cbTerrain.Name = "cbTerrain"
        Me.cbTerrain.Size = New System.Drawing.Size(210, 21)
        Me.cbTerrain.TabIndex = 8
        '
        'Label2
        '
        Me.Label2.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(358, 76)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(103, 13)
        Me.Label2.TabIndex = 81
        Me.Label2.Text = "Terrain background:"
        '
        'dgv
        '
        Me.dgv.AllowUserToAddRows = False
        Me.dgv.AllowUserToDeleteRows = False
        Me.dgv.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgv.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgv.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.dgv.Location = New System.Drawing.Point(6, 440)
        Me.dgv.Name = "dgv"
        Me.dgv.RowHeadersWidth = 51
        Me.dgv.Size = New System.Drawing.Size(669, 85)
        Me.dgv.TabIndex = 84
        '
        'Label3
        '
        Me.Label3.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 400)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(363, 13)
        Me.Label3.TabIndex = 85
        Me.Label3.Text = "Each column header represents a column in the layer you are importing into."
        '
        'Label4
        '
        Me.Label4.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(12, 417)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(445, 13)
        Me.Label4.TabIndex = 86
        Me.Label4.Text = "Select the corresponding shapefile column in the dropdown (some have been auto-ma" & _
            "tched)."
        '
        'btnZoomTerrain
        '
        Me.btnZoomTerrain.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnZoomTerrain.Location = New System.Drawing.Point(574, 47)
        Me.btnZoomTerrain.Name = "btnZoomTerrain"
        Me.btnZoomTerrain.Size = New System.Drawing.Size(101, 23)
        Me.btnZoomTerrain.TabIndex = 87
        Me.btnZoomTerrain.Text = "Zoom To Terrain"
        Me.btnZoomTerrain.UseVisualStyleBackColor = True
        '
        'btnOmittedFeatures
        '
        Me.btnOmittedFeatures.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOmittedFeatures.Location = New System.Drawing.Point(359, 46)
        Me.btnOmittedFeatures.Name = "btnOmittedFeatures"
        Me.btnOmittedFeatures.Size = New System.Drawing.Size(101, 23)
        Me.btnOmittedFeatures.TabIndex = 88
        Me.btnOmittedFeatures.Text = "Omitted Features"
        Me.btnOmittedFeatures.UseVisualStyleBackColor = True
        Me.btnOmittedFeatures.Visible = False
        '
        'ImportShapefileFeatures
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(684, 563)
        Me.Controls.Add(Me.btnOmittedFeatures)
        Me.Controls.Add(Me.btnZoomTerrain)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.dgv)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.cbTerrain)
        Me.Controls.Add(Me.lblOmit)
        Me.Controls.Add(Me.cbDisplayColumn)
        Me.Controls.Add(Me.btnZoomToLayer)
        Me.Controls.Add(Me.chbZoomtoFeature)
        Me.Controls.Add(Me.btnClearSelection)
        Me.Controls.Add(Me.btnSelectAll)
        Me.Controls.Add(Me.LBFeatures)
        Me.Controls.Add(Me.PBMap)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnImport)
        Me.Controls.Add(Me.cmdBrowseFile)
        Me.Controls.Add(Me.tbShapefileFilename)
        Me.Controls.Add(Me.Label1)
        Me.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.Name = "ImportShapefileFeatures"
        Me.ShowIcon = False
        Me.Text = "Shapefile Feature Import"
        CType(Me.PBMap, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dgv, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cmdBrowseFile As System.Windows.Forms.Button
    Friend WithEvents tbShapefileFilename As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents btnImport As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Private WithEvents PBMap As System.Windows.Forms.PictureBox
    Friend WithEvents btnSelectAll As System.Windows.Forms.Button
    Friend WithEvents btnClearSelection As System.Windows.Forms.Button
    Friend WithEvents chbZoomtoFeature As System.Windows.Forms.CheckBox
    Friend WithEvents btnZoomToLayer As System.Windows.Forms.Button
    Friend WithEvents cbDisplayColumn As System.Windows.Forms.ComboBox
    Private WithEvents LBFeatures As System.Windows.Forms.ListBox
    Friend WithEvents lblOmit As System.Windows.Forms.Label
    Friend WithEvents cbTerrain As System.Windows.Forms.ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents dgv As System.Windows.Forms.DataGridView
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents btnZoomTerrain As System.Windows.Forms.Button
    Friend WithEvents btnOmittedFeatures As System.Windows.Forms.Button
End Class
