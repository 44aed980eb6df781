<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class EditPoints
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
		Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
		Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(EditPoints))
		Me.btnCancel = New System.Windows.Forms.Button()
		Me.btnOK = New System.Windows.Forms.Button()
		Me.dgv = New System.Windows.Forms.DataGridView()
		Me.gbSelectedAreaEdits = New System.Windows.Forms.GroupBox()
		Me.btnRound = New System.Windows.Forms.Button()
		Me.btnReplace = New System.Windows.Forms.Button()
		Me.btnSetValue = New System.Windows.Forms.Button()
		Me.btnAdd = New System.Windows.Forms.Button()
		Me.btnMultiply = New System.Windows.Forms.Button()
		Me.gbTools = New System.Windows.Forms.GroupBox()
		Me.btnReverse = New System.Windows.Forms.Button()
		Me.btnFilter = New System.Windows.Forms.Button()
		Me.lblName = New System.Windows.Forms.Label()
		CType(Me.dgv, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.gbSelectedAreaEdits.SuspendLayout()
		Me.gbTools.SuspendLayout()
		Me.SuspendLayout()
		'
		'btnCancel
		'
		Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.btnCancel.Location = New System.Drawing.Point(247, 570)
		Me.btnCancel.Name = "btnCancel"
		Me.btnCancel.Size = New System.Drawing.Size(81, 23)
		Me.btnCancel.TabIndex = 4
		Me.btnCancel.Text = "Cancel"
		Me.btnCancel.UseVisualStyleBackColor = True
		'
		'btnOK
		'
		Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.btnOK.Location = New System.Drawing.Point(160, 570)
		Me.btnOK.Name = "btnOK"
		Me.btnOK.Size = New System.Drawing.Size(81, 23)
		Me.btnOK.TabIndex = 3
		Me.btnOK.Text = "OK"
		Me.btnOK.UseVisualStyleBackColor = True
		'
		'dgv
		'
		Me.dgv.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom)  _
            Or System.Windows.Forms.AnchorStyles.Left)  _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
		DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Control
		DataGridViewCellStyle3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.WindowText
		DataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight
		DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText
		DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
		Me.dgv.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle3
		Me.dgv.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
		DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
		DataGridViewCellStyle4.BackColor = System.Drawing.SystemColors.Window
		DataGridViewCellStyle4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		DataGridViewCellStyle4.ForeColor = System.Drawing.SystemColors.ControlText
		DataGridViewCellStyle4.SelectionBackColor = System.Drawing.SystemColors.Highlight
		DataGridViewCellStyle4.SelectionForeColor = System.Drawing.SystemColors.HighlightText
		DataGridViewCellStyle4.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
		Me.dgv.DefaultCellStyle = DataGridViewCellStyle4
		Me.dgv.Location = New System.Drawing.Point(12, 94)
		Me.dgv.Name = "dgv"
		Me.dgv.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.CellSelect
		Me.dgv.Size = New System.Drawing.Size(316, 470)
		Me.dgv.TabIndex = 47
		'
		'gbSelectedAreaEdits
		'
		Me.gbSelectedAreaEdits.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left)  _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.gbSelectedAreaEdits.Controls.Add(Me.btnRound)
		Me.gbSelectedAreaEdits.Controls.Add(Me.btnReplace)
		Me.gbSelectedAreaEdits.Controls.Add(Me.btnSetValue)
		Me.gbSelectedAreaEdits.Controls.Add(Me.btnAdd)
		Me.gbSelectedAreaEdits.Controls.Add(Me.btnMultiply)
		Me.gbSelectedAreaEdits.Location = New System.Drawing.Point(12, 38)
		Me.gbSelectedAreaEdits.Name = "gbSelectedAreaEdits"
		Me.gbSelectedAreaEdits.Size = New System.Drawing.Size(157, 50)
		Me.gbSelectedAreaEdits.TabIndex = 48
		Me.gbSelectedAreaEdits.TabStop = False
		Me.gbSelectedAreaEdits.Text = "Selected Area Edits"
		'
		'btnRound
		'
		Me.btnRound.Image = My.Resources.Resources.Round_16b
		Me.btnRound.Location = New System.Drawing.Point(125, 19)
		Me.btnRound.Name = "btnRound"
		Me.btnRound.Size = New System.Drawing.Size(23, 23)
		Me.btnRound.TabIndex = 57
		Me.btnRound.UseVisualStyleBackColor = True
		'
		'btnReplace
		'
		Me.btnReplace.Image = My.Resources.Resources.Replace_16b
		Me.btnReplace.Location = New System.Drawing.Point(96, 19)
		Me.btnReplace.Name = "btnReplace"
		Me.btnReplace.Size = New System.Drawing.Size(23, 23)
		Me.btnReplace.TabIndex = 56
		Me.btnReplace.UseVisualStyleBackColor = True
		'
		'btnSetValue
		'
		Me.btnSetValue.Image = My.Resources.Resources.SetValue_16
		Me.btnSetValue.Location = New System.Drawing.Point(67, 19)
		Me.btnSetValue.Name = "btnSetValue"
		Me.btnSetValue.Size = New System.Drawing.Size(23, 23)
		Me.btnSetValue.TabIndex = 55
		Me.btnSetValue.UseVisualStyleBackColor = True
		'
		'btnAdd
		'
		Me.btnAdd.Image = My.Resources.Resources.Plus_16
		Me.btnAdd.Location = New System.Drawing.Point(9, 19)
		Me.btnAdd.Name = "btnAdd"
		Me.btnAdd.Size = New System.Drawing.Size(23, 23)
		Me.btnAdd.TabIndex = 54
		Me.btnAdd.UseVisualStyleBackColor = True
		'
		'btnMultiply
		'
		Me.btnMultiply.Image = My.Resources.Resources.Multiply_16
		Me.btnMultiply.Location = New System.Drawing.Point(38, 19)
		Me.btnMultiply.Name = "btnMultiply"
		Me.btnMultiply.Size = New System.Drawing.Size(23, 23)
		Me.btnMultiply.TabIndex = 53
		Me.btnMultiply.UseVisualStyleBackColor = True
		'
		'gbTools
		'
		Me.gbTools.Controls.Add(Me.btnReverse)
		Me.gbTools.Controls.Add(Me.btnFilter)
		Me.gbTools.Location = New System.Drawing.Point(175, 38)
		Me.gbTools.Name = "gbTools"
		Me.gbTools.Size = New System.Drawing.Size(153, 50)
		Me.gbTools.TabIndex = 58
		Me.gbTools.TabStop = False
		Me.gbTools.Text = "Table Tools"
		'
		'btnReverse
		'
		Me.btnReverse.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.btnReverse.Image = My.Resources.Resources.ReverseLine_16
		Me.btnReverse.Location = New System.Drawing.Point(35, 19)
		Me.btnReverse.Name = "btnReverse"
		Me.btnReverse.Size = New System.Drawing.Size(23, 23)
		Me.btnReverse.TabIndex = 56
		Me.btnReverse.UseVisualStyleBackColor = True
		'
		'btnFilter
		'
		Me.btnFilter.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.btnFilter.Image = My.Resources.Resources.Filter_16
		Me.btnFilter.Location = New System.Drawing.Point(6, 19)
		Me.btnFilter.Name = "btnFilter"
		Me.btnFilter.Size = New System.Drawing.Size(23, 23)
		Me.btnFilter.TabIndex = 55
		Me.btnFilter.UseVisualStyleBackColor = True
		'
		'lblName
		'
		Me.lblName.AutoSize = True
		Me.lblName.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblName.Location = New System.Drawing.Point(10, 11)
		Me.lblName.Name = "lblName"
		Me.lblName.Size = New System.Drawing.Size(94, 15)
		Me.lblName.TabIndex = 59
		Me.lblName.Text = "FeatureName"
		'
		'EditPoints
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.ClientSize = New System.Drawing.Size(340, 605)
		Me.Controls.Add(Me.lblName)
		Me.Controls.Add(Me.gbTools)
		Me.Controls.Add(Me.gbSelectedAreaEdits)
		Me.Controls.Add(Me.dgv)
		Me.Controls.Add(Me.btnCancel)
		Me.Controls.Add(Me.btnOK)
		Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.MinimumSize = New System.Drawing.Size(250, 200)
		Me.Name = "EditPoints"
		Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
		Me.Text = "View/Edit Points"
		CType(Me.dgv, System.ComponentModel.ISupportInitialize).EndInit()
		Me.gbSelectedAreaEdits.ResumeLayout(False)
		Me.gbTools.ResumeLayout(False)
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
	Friend WithEvents btnCancel As System.Windows.Forms.Button
	Friend WithEvents btnOK As System.Windows.Forms.Button
	Friend WithEvents dgv As System.Windows.Forms.DataGridView
	Friend WithEvents gbSelectedAreaEdits As System.Windows.Forms.GroupBox
	Friend WithEvents btnReplace As System.Windows.Forms.Button
	Friend WithEvents btnSetValue As System.Windows.Forms.Button
	Friend WithEvents btnAdd As System.Windows.Forms.Button
	Friend WithEvents btnMultiply As System.Windows.Forms.Button
	Friend WithEvents btnRound As System.Windows.Forms.Button
	Friend WithEvents btnFilter As System.Windows.Forms.Button
	Friend WithEvents gbTools As System.Windows.Forms.GroupBox
	Friend WithEvents btnReverse As System.Windows.Forms.Button
	Friend WithEvents lblName As System.Windows.Forms.Label
End Class
