<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class RiverStationNamesByRiver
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(RiverStationNamesByRiver))
        Me.dgvRivers = New System.Windows.Forms.DataGridView()
        Me.dgvRS = New System.Windows.Forms.DataGridView()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnResetRS = New System.Windows.Forms.Button()
        Me.btnCreateRS = New System.Windows.Forms.Button()
        Me.gbSelectedAreaEdits = New System.Windows.Forms.GroupBox()
        Me.btnRound = New System.Windows.Forms.Button()
        Me.btnAdd = New System.Windows.Forms.Button()
        Me.btnMultiply = New System.Windows.Forms.Button()
        Me.cboUnits = New System.Windows.Forms.ComboBox()
        Me.numRSDecimalPlaces = New System.Windows.Forms.NumericUpDown()
        Me.lblRSDecimals = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.Label1 = New System.Windows.Forms.Label()
        CType(Me.dgvRivers, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dgvRS, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.gbSelectedAreaEdits.SuspendLayout()
        CType(Me.numRSDecimalPlaces, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'dgvRivers
        '
        Me.dgvRivers.AllowUserToAddRows = False
        Me.dgvRivers.AllowUserToDeleteRows = False
        Me.dgvRivers.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgvRivers.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvRivers.Location = New System.Drawing.Point(9, 48)
        Me.dgvRivers.Name = "dgvRivers"
        Me.dgvRivers.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.dgvRivers.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.CellSelect
        Me.dgvRivers.Size = New System.Drawing.Size(263, 116)
        Me.dgvRivers.TabIndex = 50
        '
        'dgvRS
        '
        Me.dgvRS.AllowUserToAddRows = False
        Me.dgvRS.AllowUserToDeleteRows = False
        Me.dgvRS.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgvRS.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvRS.Location = New System.Drawing.Point(6, 48)
        Me.dgvRS.Name = "dgvRS"
        Me.dgvRS.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.dgvRS.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.CellSelect
        Me.dgvRS.Size = New System.Drawing.Size(229, 377)
        Me.dgvRS.TabIndex = 51
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.Location = New System.Drawing.Point(452, 453)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(81, 23)
        Me.btnCancel.TabIndex = 53
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOK.Location = New System.Drawing.Point(365, 453)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(81, 23)
        Me.btnOK.TabIndex = 1
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnResetRS
        '
        Me.btnResetRS.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnResetRS.Location = New System.Drawing.Point(154, 19)
        Me.btnResetRS.Name = "btnResetRS"
        Me.btnResetRS.Size = New System.Drawing.Size(81, 23)
        Me.btnResetRS.TabIndex = 54
        Me.btnResetRS.Text = "Reset RS"
        Me.btnResetRS.UseVisualStyleBackColor = True
        '
        'btnCreateRS
        '
        Me.btnCreateRS.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCreateRS.Location = New System.Drawing.Point(104, 19)
        Me.btnCreateRS.Name = "btnCreateRS"
        Me.btnCreateRS.Size = New System.Drawing.Size(168, 23)
        Me.btnCreateRS.TabIndex = 0
        Me.btnCreateRS.Text = "Create New River Stations"
        Me.btnCreateRS.UseVisualStyleBackColor = True
        '
        'gbSelectedAreaEdits
        '
        Me.gbSelectedAreaEdits.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gbSelectedAreaEdits.Controls.Add(Me.btnRound)
        Me.gbSelectedAreaEdits.Controls.Add(Me.btnResetRS)
        Me.gbSelectedAreaEdits.Controls.Add(Me.btnAdd)
        Me.gbSelectedAreaEdits.Controls.Add(Me.btnMultiply)
        Me.gbSelectedAreaEdits.Controls.Add(Me.dgvRS)
        Me.gbSelectedAreaEdits.Location = New System.Drawing.Point(290, 12)
        Me.gbSelectedAreaEdits.Name = "gbSelectedAreaEdits"
        Me.gbSelectedAreaEdits.Size = New System.Drawing.Size(243, 431)
        Me.gbSelectedAreaEdits.TabIndex = 56
        Me.gbSelectedAreaEdits.TabStop = False
        Me.gbSelectedAreaEdits.Text = "River Stations"
        '
        'btnRound
        '
        Me.btnRound.Image = My.Resources.Resources.Round_16b
        Me.btnRound.Location = New System.Drawing.Point(67, 19)
        Me.btnRound.Name = "btnRound"
        Me.btnRound.Size = New System.Drawing.Size(23, 23)
        Me.btnRound.TabIndex = 57
        Me.btnRound.UseVisualStyleBackColor = True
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
        'cboUnits
        '
        Me.cboUnits.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboUnits.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboUnits.FormattingEnabled = True
        Me.cboUnits.Location = New System.Drawing.Point(57, 183)
        Me.cboUnits.Name = "cboUnits"
        Me.cboUnits.Size = New System.Drawing.Size(80, 21)
        Me.cboUnits.TabIndex = 72
        '
        'numRSDecimalPlaces
        '
        Me.numRSDecimalPlaces.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.numRSDecimalPlaces.InterceptArrowKeys = False
        Me.numRSDecimalPlaces.Location = New System.Drawing.Point(212, 184)
        Me.numRSDecimalPlaces.Maximum = New Decimal(New Integer() {5, 0, 0, 0})
        Me.numRSDecimalPlaces.Name = "numRSDecimalPlaces"
        Me.numRSDecimalPlaces.Size = New System.Drawing.Size(40, 20)
        Me.numRSDecimalPlaces.TabIndex = 75
        '
        'lblRSDecimals
        '
        Me.lblRSDecimals.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblRSDecimals.AutoSize = True
        Me.lblRSDecimals.Location = New System.Drawing.Point(153, 186)
        Me.lblRSDecimals.Name = "lblRSDecimals"
        Me.lblRSDecimals.Size = New System.Drawing.Size(53, 13)
        Me.lblRSDecimals.TabIndex = 76
        Me.lblRSDecimals.Text = "Decimals:"
        '
        'GroupBox1
        '
        Me.GroupBox1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.numRSDecimalPlaces)
        Me.GroupBox1.Controls.Add(Me.cboUnits)
        Me.GroupBox1.Controls.Add(Me.btnCreateRS)
        Me.GroupBox1.Controls.Add(Me.lblRSDecimals)
        Me.GroupBox1.Controls.Add(Me.dgvRivers)
        Me.GroupBox1.Location = New System.Drawing.Point(6, 12)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(278, 226)
        Me.GroupBox1.TabIndex = 77
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Rivers"
        '
        'Label1
        '
        Me.Label1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(17, 186)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(34, 13)
        Me.Label1.TabIndex = 77
        Me.Label1.Text = "Units:"
        '
        'RiverStationNamesByRiver
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(545, 488)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.gbSelectedAreaEdits)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "RiverStationNamesByRiver"
        Me.Text = "Rename River Stations"
        CType(Me.dgvRivers, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dgvRS, System.ComponentModel.ISupportInitialize).EndInit()
        Me.gbSelectedAreaEdits.ResumeLayout(False)
        CType(Me.numRSDecimalPlaces, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents dgvRivers As System.Windows.Forms.DataGridView
    Friend WithEvents dgvRS As System.Windows.Forms.DataGridView
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnResetRS As System.Windows.Forms.Button
    Friend WithEvents btnCreateRS As System.Windows.Forms.Button
    Friend WithEvents gbSelectedAreaEdits As System.Windows.Forms.GroupBox
    Friend WithEvents btnRound As System.Windows.Forms.Button
    Friend WithEvents btnAdd As System.Windows.Forms.Button
    Friend WithEvents btnMultiply As System.Windows.Forms.Button
    Friend WithEvents cboUnits As System.Windows.Forms.ComboBox
    Friend WithEvents numRSDecimalPlaces As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblRSDecimals As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
End Class
