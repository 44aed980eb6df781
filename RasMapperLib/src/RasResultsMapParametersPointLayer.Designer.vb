<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class RasResultsMapParametersPointLayer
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(RasResultsMapParametersPointLayer))
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.lblLayer = New System.Windows.Forms.Label()
        Me.cboLayer = New System.Windows.Forms.ComboBox()
        Me.gbElevation = New System.Windows.Forms.GroupBox()
        Me.rbAttributeColumn = New System.Windows.Forms.RadioButton()
        Me.rbPointZ = New System.Windows.Forms.RadioButton()
        Me.rbTerrain = New System.Windows.Forms.RadioButton()
        Me.cboAttributeName = New System.Windows.Forms.ComboBox()
        Me.gbElevation.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOK.Location = New System.Drawing.Point(237, 155)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(66, 24)
        Me.btnOK.TabIndex = 0
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.Location = New System.Drawing.Point(309, 155)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(66, 24)
        Me.btnCancel.TabIndex = 1
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'lblLayer
        '
        Me.lblLayer.AutoSize = True
        Me.lblLayer.Location = New System.Drawing.Point(12, 21)
        Me.lblLayer.Name = "lblLayer"
        Me.lblLayer.Size = New System.Drawing.Size(63, 13)
        Me.lblLayer.TabIndex = 2
        Me.lblLayer.Text = "Point Layer:"
        '
        'cboLayer
        '
        Me.cboLayer.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboLayer.FormattingEnabled = True
        Me.cboLayer.Location = New System.Drawing.Point(107, 18)
        Me.cboLayer.Name = "cboLayer"
        Me.cboLayer.Size = New System.Drawing.Size(268, 21)
        Me.cboLayer.TabIndex = 3
        '
        'gbElevation
        '
        Me.gbElevation.Controls.Add(Me.rbAttributeColumn)
        Me.gbElevation.Controls.Add(Me.rbPointZ)
        Me.gbElevation.Controls.Add(Me.rbTerrain)
        Me.gbElevation.Controls.Add(Me.cboAttributeName)
        Me.gbElevation.Location = New System.Drawing.Point(15, 56)
        Me.gbElevation.Name = "gbElevation"
        Me.gbElevation.Size = New System.Drawing.Size(360, 93)
        Me.gbElevation.TabIndex = 6
        Me.gbElevation.TabStop = False
        Me.gbElevation.Text = "Base Elevation Source"
        '
        'rbAttributeColumn
        '
        Me.rbAttributeColumn.AutoSize = True
        Me.rbAttributeColumn.Location = New System.Drawing.Point(16, 66)
        Me.rbAttributeColumn.Name = "rbAttributeColumn"
        Me.rbAttributeColumn.Size = New System.Drawing.Size(105, 17)
        Me.rbAttributeColumn.TabIndex = 10
        Me.rbAttributeColumn.TabStop = True
        Me.rbAttributeColumn.Text = "Attribute Column:"
        Me.rbAttributeColumn.UseVisualStyleBackColor = True
        '
        'rbPointZ
        '
        Me.rbPointZ.AutoSize = True
        Me.rbPointZ.Location = New System.Drawing.Point(16, 42)
        Me.rbPointZ.Name = "rbPointZ"
        Me.rbPointZ.Size = New System.Drawing.Size(112, 17)
        Me.rbPointZ.TabIndex = 9
        Me.rbPointZ.TabStop = True
        Me.rbPointZ.Text = "Z values on points"
        Me.rbPointZ.UseVisualStyleBackColor = True
        '
        'rbTerrain
        '
        Me.rbTerrain.AutoSize = True
        Me.rbTerrain.Location = New System.Drawing.Point(16, 19)
        Me.rbTerrain.Name = "rbTerrain"
        Me.rbTerrain.Size = New System.Drawing.Size(87, 17)
        Me.rbTerrain.TabIndex = 8
        Me.rbTerrain.TabStop = True
        Me.rbTerrain.Text = "Terrain Layer"
        Me.rbTerrain.UseVisualStyleBackColor = True
        '
        'cboAttributeName
        '
        Me.cboAttributeName.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboAttributeName.FormattingEnabled = True
        Me.cboAttributeName.Location = New System.Drawing.Point(133, 65)
        Me.cboAttributeName.Name = "cboAttributeName"
        Me.cboAttributeName.Size = New System.Drawing.Size(221, 21)
        Me.cboAttributeName.TabIndex = 6
        '
        'RasResultsMapParametersPointLayer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(383, 188)
        Me.Controls.Add(Me.gbElevation)
        Me.Controls.Add(Me.cboLayer)
        Me.Controls.Add(Me.lblLayer)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "RasResultsMapParametersPointLayer"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Select Point Layer"
        Me.gbElevation.ResumeLayout(False)
        Me.gbElevation.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents lblLayer As System.Windows.Forms.Label
    Friend WithEvents cboLayer As System.Windows.Forms.ComboBox
    Friend WithEvents gbElevation As System.Windows.Forms.GroupBox
    Friend WithEvents rbAttributeColumn As System.Windows.Forms.RadioButton
    Friend WithEvents rbPointZ As System.Windows.Forms.RadioButton
    Friend WithEvents rbTerrain As System.Windows.Forms.RadioButton
    Friend WithEvents cboAttributeName As System.Windows.Forms.ComboBox
End Class
