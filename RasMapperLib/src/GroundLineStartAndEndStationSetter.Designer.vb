<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GroundLineStartAndEndStationSetter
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(GroundLineStartAndEndStationSetter))
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.dgv = New System.Windows.Forms.DataGridView()
        Me.gbSelectedAreaEdits = New System.Windows.Forms.GroupBox()
        Me.btnPaste = New System.Windows.Forms.Button()
        Me.btnCopy = New System.Windows.Forms.Button()
        Me.btnRound = New System.Windows.Forms.Button()
        Me.btnReplace = New System.Windows.Forms.Button()
        Me.btnSetValue = New System.Windows.Forms.Button()
        Me.btnAdd = New System.Windows.Forms.Button()
        Me.btnMultiply = New System.Windows.Forms.Button()
        CType(Me.dgv, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.gbSelectedAreaEdits.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOK.Location = New System.Drawing.Point(200, 585)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 0
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.Location = New System.Drawing.Point(281, 585)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 1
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
        Me.dgv.Location = New System.Drawing.Point(12, 59)
        Me.dgv.Name = "dgv"
        Me.dgv.Size = New System.Drawing.Size(344, 520)
        Me.dgv.TabIndex = 2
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
        Me.gbSelectedAreaEdits.Location = New System.Drawing.Point(12, 3)
        Me.gbSelectedAreaEdits.Name = "gbSelectedAreaEdits"
        Me.gbSelectedAreaEdits.Size = New System.Drawing.Size(217, 50)
        Me.gbSelectedAreaEdits.TabIndex = 59
        Me.gbSelectedAreaEdits.TabStop = False
        Me.gbSelectedAreaEdits.Text = "Selected Area Edits"
        '
        'btnPaste
        '
        Me.btnPaste.Image = CType(resources.GetObject("btnPaste.Image"), System.Drawing.Image)
        Me.btnPaste.Location = New System.Drawing.Point(35, 19)
        Me.btnPaste.Name = "btnPaste"
        Me.btnPaste.Size = New System.Drawing.Size(23, 23)
        Me.btnPaste.TabIndex = 59
        Me.btnPaste.UseVisualStyleBackColor = True
        '
        'btnCopy
        '
        Me.btnCopy.Image = CType(resources.GetObject("btnCopy.Image"), System.Drawing.Image)
        Me.btnCopy.Location = New System.Drawing.Point(6, 19)
        Me.btnCopy.Name = "btnCopy"
        Me.btnCopy.Size = New System.Drawing.Size(23, 23)
        Me.btnCopy.TabIndex = 58
        Me.btnCopy.UseVisualStyleBackColor = True
        '
        'btnRound
        '
        Me.btnRound.Image = CType(resources.GetObject("btnRound.Image"), System.Drawing.Image)
        Me.btnRound.Location = New System.Drawing.Point(189, 19)
        Me.btnRound.Name = "btnRound"
        Me.btnRound.Size = New System.Drawing.Size(23, 23)
        Me.btnRound.TabIndex = 57
        Me.btnRound.UseVisualStyleBackColor = True
        '
        'btnReplace
        '
        Me.btnReplace.Image = CType(resources.GetObject("btnReplace.Image"), System.Drawing.Image)
        Me.btnReplace.Location = New System.Drawing.Point(160, 19)
        Me.btnReplace.Name = "btnReplace"
        Me.btnReplace.Size = New System.Drawing.Size(23, 23)
        Me.btnReplace.TabIndex = 56
        Me.btnReplace.UseVisualStyleBackColor = True
        '
        'btnSetValue
        '
        Me.btnSetValue.Image = CType(resources.GetObject("btnSetValue.Image"), System.Drawing.Image)
        Me.btnSetValue.Location = New System.Drawing.Point(130, 19)
        Me.btnSetValue.Name = "btnSetValue"
        Me.btnSetValue.Size = New System.Drawing.Size(23, 23)
        Me.btnSetValue.TabIndex = 55
        Me.btnSetValue.UseVisualStyleBackColor = True
        '
        'btnAdd
        '
        Me.btnAdd.Image = CType(resources.GetObject("btnAdd.Image"), System.Drawing.Image)
        Me.btnAdd.Location = New System.Drawing.Point(73, 19)
        Me.btnAdd.Name = "btnAdd"
        Me.btnAdd.Size = New System.Drawing.Size(23, 23)
        Me.btnAdd.TabIndex = 54
        Me.btnAdd.UseVisualStyleBackColor = True
        '
        'btnMultiply
        '
        Me.btnMultiply.Image = CType(resources.GetObject("btnMultiply.Image"), System.Drawing.Image)
        Me.btnMultiply.Location = New System.Drawing.Point(102, 19)
        Me.btnMultiply.Name = "btnMultiply"
        Me.btnMultiply.Size = New System.Drawing.Size(23, 23)
        Me.btnMultiply.TabIndex = 53
        Me.btnMultiply.UseVisualStyleBackColor = True
        '
        'GroundLineStartAndEndStationSetter
        '
        Dim resources2 As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(RASMapper))
        Me.Icon = CType(resources2.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(368, 620)
        Me.Controls.Add(Me.gbSelectedAreaEdits)
        Me.Controls.Add(Me.dgv)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Name = "GroundLineStartAndEndStationSetter"
        Me.Text = "Modify Profile Start and End Elevation"
        CType(Me.dgv, System.ComponentModel.ISupportInitialize).EndInit()
        Me.gbSelectedAreaEdits.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents btnOK As Button
    Friend WithEvents btnCancel As Button
    Friend WithEvents dgv As DataGridView
    Friend WithEvents gbSelectedAreaEdits As GroupBox
    Friend WithEvents btnPaste As Button
    Friend WithEvents btnCopy As Button
    Friend WithEvents btnRound As Button
    Friend WithEvents btnReplace As Button
    Friend WithEvents btnSetValue As Button
    Friend WithEvents btnAdd As Button
    Friend WithEvents btnMultiply As Button
End Class
