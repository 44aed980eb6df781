<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DataTableEditor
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DataTableEditor))
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.dgv = New System.Windows.Forms.DataGridView()
        Me.btnAddRow = New System.Windows.Forms.Button()
        Me.btnAddColumn = New System.Windows.Forms.Button()
        Me.gbSelectedAreaEdits = New System.Windows.Forms.GroupBox()
        Me.btnPaste = New System.Windows.Forms.Button()
        Me.btnCopy = New System.Windows.Forms.Button()
        Me.btnRound = New System.Windows.Forms.Button()
        Me.btnReplace = New System.Windows.Forms.Button()
        Me.btnSetValue = New System.Windows.Forms.Button()
        Me.btnAdd = New System.Windows.Forms.Button()
        Me.btnMultiply = New System.Windows.Forms.Button()
        Me.cbParameter = New System.Windows.Forms.ComboBox()
        Me.lblParameter = New System.Windows.Forms.Label()
        Me.chbBaseOverride = New System.Windows.Forms.CheckBox()
        Me.lblRegions = New System.Windows.Forms.Label()
        Me.cbRegions = New System.Windows.Forms.ComboBox()
        Me.tbSCSResetTime = New System.Windows.Forms.TextBox()
        Me.lblscs = New System.Windows.Forms.Label()
        CType(Me.dgv, System.ComponentModel.ISupportInitialize).BeginInit
        Me.gbSelectedAreaEdits.SuspendLayout
        Me.SuspendLayout
        '
        'OK_Button
        '
        Me.OK_Button.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.OK_Button.Location = New System.Drawing.Point(664, 528)
        Me.OK_Button.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(89, 28)
        Me.OK_Button.TabIndex = 0
        Me.OK_Button.Text = "OK"
        '
        'Cancel_Button
        '
        Me.Cancel_Button.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.Location = New System.Drawing.Point(761, 528)
        Me.Cancel_Button.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(89, 28)
        Me.Cancel_Button.TabIndex = 1
        Me.Cancel_Button.Text = "Cancel"
        '
        'dgv
        '
        Me.dgv.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.dgv.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgv.Location = New System.Drawing.Point(12, 82)
        Me.dgv.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.dgv.Name = "dgv"
        Me.dgv.RowHeadersWidth = 51
        Me.dgv.RowTemplate.Height = 24
        Me.dgv.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.CellSelect
        Me.dgv.Size = New System.Drawing.Size(837, 438)
        Me.dgv.TabIndex = 1
        '
        'btnAddRow
        '
        Me.btnAddRow.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left),System.Windows.Forms.AnchorStyles)
        Me.btnAddRow.Location = New System.Drawing.Point(447, 528)
        Me.btnAddRow.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.btnAddRow.Name = "btnAddRow"
        Me.btnAddRow.Size = New System.Drawing.Size(89, 28)
        Me.btnAddRow.TabIndex = 2
        Me.btnAddRow.Text = "Add Row"
        Me.btnAddRow.Visible = false
        '
        'btnAddColumn
        '
        Me.btnAddColumn.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left),System.Windows.Forms.AnchorStyles)
        Me.btnAddColumn.Location = New System.Drawing.Point(544, 528)
        Me.btnAddColumn.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.btnAddColumn.Name = "btnAddColumn"
        Me.btnAddColumn.Size = New System.Drawing.Size(89, 28)
        Me.btnAddColumn.TabIndex = 3
        Me.btnAddColumn.Text = "Add Col"
        Me.btnAddColumn.Visible = false
        '
        'gbSelectedAreaEdits
        '
        Me.gbSelectedAreaEdits.Controls.Add(Me.btnPaste)
        Me.gbSelectedAreaEdits.Controls.Add(Me.btnCopy)
        Me.gbSelectedAreaEdits.Controls.Add(Me.btnRound)
        Me.gbSelectedAreaEdits.Controls.Add(Me.btnReplace)
        Me.gbSelectedAreaEdits.Controls.Add(Me.btnSetValue)
        Me.gbSelectedAreaEdits.Controls.Add(Me.btnAdd)
        Me.gbSelectedAreaEdits.Controls.Add(Me.btnMultiply)
        Me.gbSelectedAreaEdits.Location = New System.Drawing.Point(16, 15)
        Me.gbSelectedAreaEdits.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.gbSelectedAreaEdits.Name = "gbSelectedAreaEdits"
        Me.gbSelectedAreaEdits.Padding = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.gbSelectedAreaEdits.Size = New System.Drawing.Size(289, 62)
        Me.gbSelectedAreaEdits.TabIndex = 59
        Me.gbSelectedAreaEdits.TabStop = false
        Me.gbSelectedAreaEdits.Text = "Selected Area Edits"
        '
        'btnPaste
        '
        Me.btnPaste.Image = CType(resources.GetObject("btnPaste.Image"),System.Drawing.Image)
        Me.btnPaste.Location = New System.Drawing.Point(47, 23)
        Me.btnPaste.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.btnPaste.Name = "btnPaste"
        Me.btnPaste.Size = New System.Drawing.Size(31, 28)
        Me.btnPaste.TabIndex = 59
        Me.btnPaste.UseVisualStyleBackColor = true
        '
        'btnCopy
        '
        Me.btnCopy.Image = CType(resources.GetObject("btnCopy.Image"),System.Drawing.Image)
        Me.btnCopy.Location = New System.Drawing.Point(8, 23)
        Me.btnCopy.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.btnCopy.Name = "btnCopy"
        Me.btnCopy.Size = New System.Drawing.Size(31, 28)
        Me.btnCopy.TabIndex = 58
        Me.btnCopy.UseVisualStyleBackColor = true
        '
        'btnRound
        '
        Me.btnRound.Image = CType(resources.GetObject("btnRound.Image"),System.Drawing.Image)
        Me.btnRound.Location = New System.Drawing.Point(252, 23)
        Me.btnRound.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.btnRound.Name = "btnRound"
        Me.btnRound.Size = New System.Drawing.Size(31, 28)
        Me.btnRound.TabIndex = 57
        Me.btnRound.UseVisualStyleBackColor = true
        '
        'btnReplace
        '
        Me.btnReplace.Image = CType(resources.GetObject("btnReplace.Image"),System.Drawing.Image)
        Me.btnReplace.Location = New System.Drawing.Point(213, 23)
        Me.btnReplace.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.btnReplace.Name = "btnReplace"
        Me.btnReplace.Size = New System.Drawing.Size(31, 28)
        Me.btnReplace.TabIndex = 56
        Me.btnReplace.UseVisualStyleBackColor = true
        '
        'btnSetValue
        '
        Me.btnSetValue.Image = CType(resources.GetObject("btnSetValue.Image"),System.Drawing.Image)
        Me.btnSetValue.Location = New System.Drawing.Point(173, 23)
        Me.btnSetValue.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.btnSetValue.Name = "btnSetValue"
        Me.btnSetValue.Size = New System.Drawing.Size(31, 28)
        Me.btnSetValue.TabIndex = 55
        Me.btnSetValue.UseVisualStyleBackColor = true
        '
        'btnAdd
        '
        Me.btnAdd.Image = CType(resources.GetObject("btnAdd.Image"),System.Drawing.Image)
        Me.btnAdd.Location = New System.Drawing.Point(97, 23)
        Me.btnAdd.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.btnAdd.Name = "btnAdd"
        Me.btnAdd.Size = New System.Drawing.Size(31, 28)
        Me.btnAdd.TabIndex = 54
        Me.btnAdd.UseVisualStyleBackColor = true
        '
        'btnMultiply
        '
        Me.btnMultiply.Image = CType(resources.GetObject("btnMultiply.Image"),System.Drawing.Image)
        Me.btnMultiply.Location = New System.Drawing.Point(136, 23)
        Me.btnMultiply.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.btnMultiply.Name = "btnMultiply"
        Me.btnMultiply.Size = New System.Drawing.Size(31, 28)
        Me.btnMultiply.TabIndex = 53
        Me.btnMultiply.UseVisualStyleBackColor = true
        '
        'cbParameter
        '
        Me.cbParameter.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.cbParameter.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbParameter.FormattingEnabled = true
        Me.cbParameter.Location = New System.Drawing.Point(641, 9)
        Me.cbParameter.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.cbParameter.Name = "cbParameter"
        Me.cbParameter.Size = New System.Drawing.Size(207, 24)
        Me.cbParameter.TabIndex = 60
        '
        'lblParameter
        '
        Me.lblParameter.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.lblParameter.AutoSize = true
        Me.lblParameter.Location = New System.Drawing.Point(555, 12)
        Me.lblParameter.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblParameter.Name = "lblParameter"
        Me.lblParameter.Size = New System.Drawing.Size(78, 17)
        Me.lblParameter.TabIndex = 61
        Me.lblParameter.Text = "Parameter:"
        '
        'chbBaseOverride
        '
        Me.chbBaseOverride.AutoSize = true
        Me.chbBaseOverride.Location = New System.Drawing.Point(313, 43)
        Me.chbBaseOverride.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.chbBaseOverride.Name = "chbBaseOverride"
        Me.chbBaseOverride.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chbBaseOverride.Size = New System.Drawing.Size(166, 21)
        Me.chbBaseOverride.TabIndex = 62
        Me.chbBaseOverride.Text = "Show Base Overrides"
        Me.chbBaseOverride.UseVisualStyleBackColor = true
        '
        'lblRegions
        '
        Me.lblRegions.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.lblRegions.AutoSize = true
        Me.lblRegions.Location = New System.Drawing.Point(572, 44)
        Me.lblRegions.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblRegions.Name = "lblRegions"
        Me.lblRegions.Size = New System.Drawing.Size(57, 17)
        Me.lblRegions.TabIndex = 64
        Me.lblRegions.Text = "Region:"
        '
        'cbRegions
        '
        Me.cbRegions.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.cbRegions.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbRegions.FormattingEnabled = true
        Me.cbRegions.Location = New System.Drawing.Point(641, 41)
        Me.cbRegions.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.cbRegions.Name = "cbRegions"
        Me.cbRegions.Size = New System.Drawing.Size(207, 24)
        Me.cbRegions.TabIndex = 63
        '
        'tbSCSResetTime
        '
        Me.tbSCSResetTime.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left),System.Windows.Forms.AnchorStyles)
        Me.tbSCSResetTime.Location = New System.Drawing.Point(205, 526)
        Me.tbSCSResetTime.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.tbSCSResetTime.Name = "tbSCSResetTime"
        Me.tbSCSResetTime.Size = New System.Drawing.Size(60, 22)
        Me.tbSCSResetTime.TabIndex = 65
        Me.tbSCSResetTime.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lblscs
        '
        Me.lblscs.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left),System.Windows.Forms.AnchorStyles)
        Me.lblscs.AutoSize = true
        Me.lblscs.Location = New System.Drawing.Point(13, 528)
        Me.lblscs.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblscs.Name = "lblscs"
        Me.lblscs.Size = New System.Drawing.Size(185, 17)
        Me.lblscs.TabIndex = 66
        Me.lblscs.Text = "SCS Initial Reset Time (hrs):"
        '
        'DataTableEditor
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8!, 16!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(857, 562)
        Me.Controls.Add(Me.lblscs)
        Me.Controls.Add(Me.tbSCSResetTime)
        Me.Controls.Add(Me.lblRegions)
        Me.Controls.Add(Me.cbRegions)
        Me.Controls.Add(Me.chbBaseOverride)
        Me.Controls.Add(Me.lblParameter)
        Me.Controls.Add(Me.cbParameter)
        Me.Controls.Add(Me.gbSelectedAreaEdits)
        Me.Controls.Add(Me.btnAddColumn)
        Me.Controls.Add(Me.btnAddRow)
        Me.Controls.Add(Me.Cancel_Button)
        Me.Controls.Add(Me.OK_Button)
        Me.Controls.Add(Me.dgv)
        Me.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.MaximizeBox = false
        Me.MinimizeBox = false
        Me.Name = "DataTableEditor"
        Me.ShowIcon = false
        Me.ShowInTaskbar = false
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Data Table"
        CType(Me.dgv,System.ComponentModel.ISupportInitialize).EndInit
        Me.gbSelectedAreaEdits.ResumeLayout(false)
        Me.ResumeLayout(false)
        Me.PerformLayout

End Sub
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents dgv As System.Windows.Forms.DataGridView
    Friend WithEvents btnAddRow As System.Windows.Forms.Button
    Friend WithEvents btnAddColumn As Button
    Friend WithEvents gbSelectedAreaEdits As GroupBox
    Friend WithEvents btnPaste As Button
    Friend WithEvents btnCopy As Button
    Friend WithEvents btnRound As Button
    Friend WithEvents btnReplace As Button
    Friend WithEvents btnSetValue As Button
    Friend WithEvents btnAdd As Button
    Friend WithEvents btnMultiply As Button
    Friend WithEvents cbParameter As ComboBox
    Friend WithEvents lblParameter As Label
    Friend WithEvents chbBaseOverride As CheckBox
    Friend WithEvents lblRegions As Label
    Friend WithEvents cbRegions As ComboBox
    Friend WithEvents tbSCSResetTime As TextBox
    Friend WithEvents lblscs As Label
End Class
