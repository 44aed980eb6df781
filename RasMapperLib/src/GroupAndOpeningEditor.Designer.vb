<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GroupAndOpeningEditor(Of OpeningLayer As {PolylineFeatureLayer, Structures.IOpeningLayer}, GroupLayer As {FeatureLayer, Structures.IGroupLayer})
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
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.gbGroupType = New System.Windows.Forms.GroupBox()
        Me.btnChangeStructure = New System.Windows.Forms.Button()
        Me.tbUSElev = New System.Windows.Forms.TextBox()
        Me.tbDSElev = New System.Windows.Forms.TextBox()
        Me.lblDSTerrain = New System.Windows.Forms.Label()
        Me.lblUSTerrain = New System.Windows.Forms.Label()
        Me.tbWidth = New System.Windows.Forms.TextBox()
        Me.lblWidth = New System.Windows.Forms.Label()
        Me.lblUSElev = New System.Windows.Forms.Label()
        Me.tbLength = New System.Windows.Forms.TextBox()
        Me.lblDSElev = New System.Windows.Forms.Label()
        Me.lblLength = New System.Windows.Forms.Label()
        Me.btnDeleteGroup = New System.Windows.Forms.Button()
        Me.gbLineType = New System.Windows.Forms.GroupBox()
        Me.btnCopy = New System.Windows.Forms.Button()
        Me.btnDelete = New System.Windows.Forms.Button()
        Me.btnChangeGroup = New System.Windows.Forms.Button()
        Me.dgvGrouped = New System.Windows.Forms.DataGridView()
        Me.colName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colUSTerrainElev = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colDSTerrainElev = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colEdit = New System.Windows.Forms.DataGridViewImageColumn()
        Me.lblNum = New System.Windows.Forms.Label()
        Me.btnNewGroup = New System.Windows.Forms.Button()
        Me.cbGroupName = New System.Windows.Forms.ComboBox()
        Me.lblGroupTypeGroup = New System.Windows.Forms.Label()
        Me.cbStructure = New System.Windows.Forms.ComboBox()
        Me.lblStructure = New System.Windows.Forms.Label()
        Me.btnApplyProperties = New System.Windows.Forms.Button()
        Me.gbGroupType.SuspendLayout()
        Me.gbLineType.SuspendLayout()
        CType(Me.dgvGrouped, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(187, 322)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 1
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOK.Location = New System.Drawing.Point(106, 322)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 0
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'gbGroupType
        '
        Me.gbGroupType.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gbGroupType.Controls.Add(Me.btnChangeStructure)
        Me.gbGroupType.Controls.Add(Me.tbUSElev)
        Me.gbGroupType.Controls.Add(Me.tbDSElev)
        Me.gbGroupType.Controls.Add(Me.lblDSTerrain)
        Me.gbGroupType.Controls.Add(Me.lblUSTerrain)
        Me.gbGroupType.Controls.Add(Me.tbWidth)
        Me.gbGroupType.Controls.Add(Me.lblWidth)
        Me.gbGroupType.Controls.Add(Me.lblUSElev)
        Me.gbGroupType.Controls.Add(Me.tbLength)
        Me.gbGroupType.Controls.Add(Me.lblDSElev)
        Me.gbGroupType.Controls.Add(Me.lblLength)
        Me.gbGroupType.Controls.Add(Me.btnDeleteGroup)
        Me.gbGroupType.Controls.Add(Me.gbLineType)
        Me.gbGroupType.Controls.Add(Me.btnNewGroup)
        Me.gbGroupType.Controls.Add(Me.cbGroupName)
        Me.gbGroupType.Controls.Add(Me.lblGroupTypeGroup)
        Me.gbGroupType.Location = New System.Drawing.Point(2, 36)
        Me.gbGroupType.Name = "gbGroupType"
        Me.gbGroupType.Size = New System.Drawing.Size(346, 280)
        Me.gbGroupType.TabIndex = 19
        Me.gbGroupType.TabStop = False
        Me.gbGroupType.Text = "Culvert Group"
        '
        'btnChangeStructure
        '
        Me.btnChangeStructure.Location = New System.Drawing.Point(293, 17)
        Me.btnChangeStructure.Name = "btnChangeStructure"
        Me.btnChangeStructure.Size = New System.Drawing.Size(21, 23)
        Me.btnChangeStructure.TabIndex = 34
        Me.btnChangeStructure.UseVisualStyleBackColor = True
        '
        'tbUSElev
        '
        Me.tbUSElev.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbUSElev.Location = New System.Drawing.Point(235, 51)
        Me.tbUSElev.Name = "tbUSElev"
        Me.tbUSElev.Size = New System.Drawing.Size(46, 20)
        Me.tbUSElev.TabIndex = 38
        Me.tbUSElev.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'tbDSElev
        '
        Me.tbDSElev.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbDSElev.Location = New System.Drawing.Point(235, 72)
        Me.tbDSElev.Name = "tbDSElev"
        Me.tbDSElev.Size = New System.Drawing.Size(46, 20)
        Me.tbDSElev.TabIndex = 39
        Me.tbDSElev.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lblDSTerrain
        '
        Me.lblDSTerrain.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblDSTerrain.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.lblDSTerrain.Location = New System.Drawing.Point(281, 74)
        Me.lblDSTerrain.Name = "lblDSTerrain"
        Me.lblDSTerrain.Size = New System.Drawing.Size(60, 16)
        Me.lblDSTerrain.TabIndex = 45
        '
        'lblUSTerrain
        '
        Me.lblUSTerrain.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblUSTerrain.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.lblUSTerrain.Location = New System.Drawing.Point(281, 53)
        Me.lblUSTerrain.Name = "lblUSTerrain"
        Me.lblUSTerrain.Size = New System.Drawing.Size(60, 16)
        Me.lblUSTerrain.TabIndex = 44
        '
        'tbWidth
        '
        Me.tbWidth.Location = New System.Drawing.Point(74, 50)
        Me.tbWidth.Name = "tbWidth"
        Me.tbWidth.Size = New System.Drawing.Size(46, 20)
        Me.tbWidth.TabIndex = 36
        Me.tbWidth.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lblWidth
        '
        Me.lblWidth.AutoSize = True
        Me.lblWidth.Location = New System.Drawing.Point(10, 51)
        Me.lblWidth.Name = "lblWidth"
        Me.lblWidth.Size = New System.Drawing.Size(53, 13)
        Me.lblWidth.TabIndex = 43
        Me.lblWidth.Text = "Width (ft):"
        '
        'lblUSElev
        '
        Me.lblUSElev.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblUSElev.AutoSize = True
        Me.lblUSElev.Location = New System.Drawing.Point(147, 53)
        Me.lblUSElev.Name = "lblUSElev"
        Me.lblUSElev.Size = New System.Drawing.Size(69, 13)
        Me.lblUSElev.TabIndex = 40
        Me.lblUSElev.Text = "Inlet Elev (ft):"
        '
        'tbLength
        '
        Me.tbLength.Location = New System.Drawing.Point(74, 72)
        Me.tbLength.Name = "tbLength"
        Me.tbLength.Size = New System.Drawing.Size(46, 20)
        Me.tbLength.TabIndex = 37
        Me.tbLength.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lblDSElev
        '
        Me.lblDSElev.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblDSElev.AutoSize = True
        Me.lblDSElev.Location = New System.Drawing.Point(147, 74)
        Me.lblDSElev.Name = "lblDSElev"
        Me.lblDSElev.Size = New System.Drawing.Size(77, 13)
        Me.lblDSElev.TabIndex = 41
        Me.lblDSElev.Text = "Outlet Elev (ft):"
        '
        'lblLength
        '
        Me.lblLength.AutoSize = True
        Me.lblLength.Location = New System.Drawing.Point(10, 73)
        Me.lblLength.Name = "lblLength"
        Me.lblLength.Size = New System.Drawing.Size(58, 13)
        Me.lblLength.TabIndex = 42
        Me.lblLength.Text = "Length (ft):"
        '
        'btnDeleteGroup
        '
        Me.btnDeleteGroup.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnDeleteGroup.Location = New System.Drawing.Point(266, 17)
        Me.btnDeleteGroup.Name = "btnDeleteGroup"
        Me.btnDeleteGroup.Size = New System.Drawing.Size(21, 23)
        Me.btnDeleteGroup.TabIndex = 5
        Me.btnDeleteGroup.UseVisualStyleBackColor = True
        '
        'gbLineType
        '
        Me.gbLineType.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gbLineType.Controls.Add(Me.btnCopy)
        Me.gbLineType.Controls.Add(Me.btnDelete)
        Me.gbLineType.Controls.Add(Me.btnChangeGroup)
        Me.gbLineType.Controls.Add(Me.dgvGrouped)
        Me.gbLineType.Controls.Add(Me.lblNum)
        Me.gbLineType.Location = New System.Drawing.Point(6, 98)
        Me.gbLineType.Name = "gbLineType"
        Me.gbLineType.Size = New System.Drawing.Size(334, 182)
        Me.gbLineType.TabIndex = 27
        Me.gbLineType.TabStop = False
        Me.gbLineType.Text = "Barrels"
        '
        'btnCopy
        '
        Me.btnCopy.Location = New System.Drawing.Point(31, 18)
        Me.btnCopy.Name = "btnCopy"
        Me.btnCopy.Size = New System.Drawing.Size(21, 23)
        Me.btnCopy.TabIndex = 7
        Me.btnCopy.UseVisualStyleBackColor = True
        '
        'btnDelete
        '
        Me.btnDelete.Location = New System.Drawing.Point(6, 18)
        Me.btnDelete.Name = "btnDelete"
        Me.btnDelete.Size = New System.Drawing.Size(21, 23)
        Me.btnDelete.TabIndex = 6
        Me.btnDelete.UseVisualStyleBackColor = True
        '
        'btnChangeGroup
        '
        Me.btnChangeGroup.Location = New System.Drawing.Point(58, 18)
        Me.btnChangeGroup.Name = "btnChangeGroup"
        Me.btnChangeGroup.Size = New System.Drawing.Size(21, 23)
        Me.btnChangeGroup.TabIndex = 8
        Me.btnChangeGroup.UseVisualStyleBackColor = True
        '
        'dgvGrouped
        '
        Me.dgvGrouped.AllowUserToDeleteRows = False
        Me.dgvGrouped.AllowUserToResizeColumns = False
        Me.dgvGrouped.AllowUserToResizeRows = False
        Me.dgvGrouped.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgvGrouped.ColumnHeadersHeight = 21
        Me.dgvGrouped.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.dgvGrouped.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colName, Me.colUSTerrainElev, Me.colDSTerrainElev, Me.colEdit})
        Me.dgvGrouped.Location = New System.Drawing.Point(6, 47)
        Me.dgvGrouped.Name = "dgvGrouped"
        Me.dgvGrouped.RowHeadersWidth = 30
        Me.dgvGrouped.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        Me.dgvGrouped.Size = New System.Drawing.Size(322, 128)
        Me.dgvGrouped.TabIndex = 9
        '
        'colName
        '
        Me.colName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.colName.HeaderText = "Name"
        Me.colName.MinimumWidth = 6
        Me.colName.Name = "colName"
        Me.colName.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        '
        'colUSTerrainElev
        '
        Me.colUSTerrainElev.HeaderText = "Terrain U.S. Elev"
        Me.colUSTerrainElev.MinimumWidth = 6
        Me.colUSTerrainElev.Name = "colUSTerrainElev"
        Me.colUSTerrainElev.ReadOnly = True
        Me.colUSTerrainElev.Visible = False
        Me.colUSTerrainElev.Width = 80
        '
        'colDSTerrainElev
        '
        Me.colDSTerrainElev.HeaderText = "Terrain D.S. Elev"
        Me.colDSTerrainElev.MinimumWidth = 6
        Me.colDSTerrainElev.Name = "colDSTerrainElev"
        Me.colDSTerrainElev.ReadOnly = True
        Me.colDSTerrainElev.Visible = False
        Me.colDSTerrainElev.Width = 80
        '
        'colEdit
        '
        Me.colEdit.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.ColumnHeader
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle1.NullValue = "Nothing"
        Me.colEdit.DefaultCellStyle = DataGridViewCellStyle1
        Me.colEdit.HeaderText = "X, Y Coords"
        Me.colEdit.MinimumWidth = 6
        Me.colEdit.Name = "colEdit"
        Me.colEdit.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.colEdit.ToolTipText = "Edit X, Y Coordinates"
        Me.colEdit.Width = 69
        '
        'lblNum
        '
        Me.lblNum.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblNum.AutoSize = True
        Me.lblNum.Location = New System.Drawing.Point(256, 20)
        Me.lblNum.Name = "lblNum"
        Me.lblNum.Size = New System.Drawing.Size(61, 13)
        Me.lblNum.TabIndex = 33
        Me.lblNum.Text = "# Barrels: 0"
        '
        'btnNewGroup
        '
        Me.btnNewGroup.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnNewGroup.Location = New System.Drawing.Point(239, 17)
        Me.btnNewGroup.Name = "btnNewGroup"
        Me.btnNewGroup.Size = New System.Drawing.Size(21, 23)
        Me.btnNewGroup.TabIndex = 4
        Me.btnNewGroup.UseVisualStyleBackColor = True
        '
        'cbGroupName
        '
        Me.cbGroupName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbGroupName.FormattingEnabled = True
        Me.cbGroupName.Location = New System.Drawing.Point(64, 17)
        Me.cbGroupName.Name = "cbGroupName"
        Me.cbGroupName.Size = New System.Drawing.Size(170, 21)
        Me.cbGroupName.TabIndex = 3
        '
        'lblGroupTypeGroup
        '
        Me.lblGroupTypeGroup.AutoSize = True
        Me.lblGroupTypeGroup.Location = New System.Drawing.Point(10, 22)
        Me.lblGroupTypeGroup.Name = "lblGroupTypeGroup"
        Me.lblGroupTypeGroup.Size = New System.Drawing.Size(38, 13)
        Me.lblGroupTypeGroup.TabIndex = 25
        Me.lblGroupTypeGroup.Text = "Name:"
        '
        'cbStructure
        '
        Me.cbStructure.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbStructure.FormattingEnabled = True
        Me.cbStructure.Location = New System.Drawing.Point(64, 6)
        Me.cbStructure.Name = "cbStructure"
        Me.cbStructure.Size = New System.Drawing.Size(170, 21)
        Me.cbStructure.TabIndex = 47
        '
        'lblStructure
        '
        Me.lblStructure.AutoSize = True
        Me.lblStructure.Location = New System.Drawing.Point(9, 9)
        Me.lblStructure.Name = "lblStructure"
        Me.lblStructure.Size = New System.Drawing.Size(56, 13)
        Me.lblStructure.TabIndex = 46
        Me.lblStructure.Text = "Structure: "
        '
        'btnApplyProperties
        '
        Me.btnApplyProperties.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnApplyProperties.Location = New System.Drawing.Point(267, 322)
        Me.btnApplyProperties.Name = "btnApplyProperties"
        Me.btnApplyProperties.Size = New System.Drawing.Size(75, 23)
        Me.btnApplyProperties.TabIndex = 2
        Me.btnApplyProperties.Text = "Apply"
        Me.btnApplyProperties.UseVisualStyleBackColor = True
        '
        'GroupAndOpeningEditor
        '
        Dim Resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(RASMapper))
        Me.Icon = CType(Resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(351, 355)
        Me.Controls.Add(Me.cbStructure)
        Me.Controls.Add(Me.btnApplyProperties)
        Me.Controls.Add(Me.lblStructure)
        Me.Controls.Add(Me.gbGroupType)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "GroupAndOpeningEditor"
        Me.Text = "New Culvert Barrel"
        Me.gbGroupType.ResumeLayout(False)
        Me.gbGroupType.PerformLayout()
        Me.gbLineType.ResumeLayout(False)
        Me.gbLineType.PerformLayout()
        CType(Me.dgvGrouped, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents gbGroupType As System.Windows.Forms.GroupBox
    Friend WithEvents btnNewGroup As System.Windows.Forms.Button
    Friend WithEvents cbGroupName As System.Windows.Forms.ComboBox
    Friend WithEvents lblGroupTypeGroup As System.Windows.Forms.Label
    Friend WithEvents btnApplyProperties As System.Windows.Forms.Button
    Friend WithEvents dgvGrouped As System.Windows.Forms.DataGridView
    Friend WithEvents Row As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents gbLineType As System.Windows.Forms.GroupBox
    Friend WithEvents lblNum As System.Windows.Forms.Label
    Friend WithEvents btnDelete As System.Windows.Forms.Button
    Friend WithEvents btnChangeGroup As System.Windows.Forms.Button
    Friend WithEvents btnDeleteGroup As System.Windows.Forms.Button
    Friend WithEvents btnCopy As System.Windows.Forms.Button
    Friend WithEvents tbWidth As System.Windows.Forms.TextBox
    Friend WithEvents lblWidth As System.Windows.Forms.Label
    Friend WithEvents lblUSElev As System.Windows.Forms.Label
    Friend WithEvents tbLength As System.Windows.Forms.TextBox
    Friend WithEvents lblDSElev As System.Windows.Forms.Label
    Friend WithEvents lblLength As System.Windows.Forms.Label
    Friend WithEvents tbUSElev As System.Windows.Forms.TextBox
    Friend WithEvents tbDSElev As System.Windows.Forms.TextBox
    Friend WithEvents lblDSTerrain As System.Windows.Forms.Label
    Friend WithEvents lblUSTerrain As System.Windows.Forms.Label
    Friend WithEvents cbStructure As System.Windows.Forms.ComboBox
    Friend WithEvents lblStructure As System.Windows.Forms.Label
    Friend WithEvents colName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colUSTerrainElev As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colDSTerrainElev As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colEdit As System.Windows.Forms.DataGridViewImageColumn
    Friend WithEvents btnChangeStructure As System.Windows.Forms.Button
End Class
