<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MapperOptionsMeshTolerances
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.lblMeshTolerances = New System.Windows.Forms.Label()
        Me.lblDecimalplaces = New System.Windows.Forms.Label()
        Me.cbEnsureCellCenter = New System.Windows.Forms.CheckBox()
        Me.numFaceLengthTol = New System.Windows.Forms.NumericUpDown()
        Me.btnDefaults = New System.Windows.Forms.Button()
        CType(Me.numFaceLengthTol, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblMeshTolerances
        '
        Me.lblMeshTolerances.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblMeshTolerances.BackColor = System.Drawing.Color.Lavender
        Me.lblMeshTolerances.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMeshTolerances.ForeColor = System.Drawing.Color.DimGray
        Me.lblMeshTolerances.Location = New System.Drawing.Point(4, 10)
        Me.lblMeshTolerances.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblMeshTolerances.Name = "lblMeshTolerances"
        Me.lblMeshTolerances.Size = New System.Drawing.Size(552, 30)
        Me.lblMeshTolerances.TabIndex = 21
        Me.lblMeshTolerances.Text = "Mesh Tolerances"
        Me.lblMeshTolerances.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblDecimalplaces
        '
        Me.lblDecimalplaces.AutoSize = True
        Me.lblDecimalplaces.Location = New System.Drawing.Point(30, 60)
        Me.lblDecimalplaces.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblDecimalplaces.Name = "lblDecimalplaces"
        Me.lblDecimalplaces.Size = New System.Drawing.Size(281, 17)
        Me.lblDecimalplaces.TabIndex = 52
        Me.lblDecimalplaces.Text = "Minimum Face Length Tolerance (Percent):"
        '
        'cbEnsureCellCenter
        '
        Me.cbEnsureCellCenter.AutoSize = True
        Me.cbEnsureCellCenter.Location = New System.Drawing.Point(33, 101)
        Me.cbEnsureCellCenter.Name = "cbEnsureCellCenter"
        Me.cbEnsureCellCenter.Size = New System.Drawing.Size(354, 21)
        Me.cbEnsureCellCenter.TabIndex = 53
        Me.cbEnsureCellCenter.Text = "Verify Computation Point is within the Cell Boundary"
        Me.cbEnsureCellCenter.UseVisualStyleBackColor = True
        '
        'numFaceLengthTol
        '
        Me.numFaceLengthTol.Location = New System.Drawing.Point(324, 58)
        Me.numFaceLengthTol.Name = "numFaceLengthTol"
        Me.numFaceLengthTol.Size = New System.Drawing.Size(47, 22)
        Me.numFaceLengthTol.TabIndex = 55
        Me.numFaceLengthTol.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.numFaceLengthTol.Value = New Decimal(New Integer() {5, 0, 0, 0})
        '
        'btnDefaults
        '
        Me.btnDefaults.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnDefaults.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnDefaults.Location = New System.Drawing.Point(399, 386)
        Me.btnDefaults.Margin = New System.Windows.Forms.Padding(4)
        Me.btnDefaults.Name = "btnDefaults"
        Me.btnDefaults.Size = New System.Drawing.Size(141, 28)
        Me.btnDefaults.TabIndex = 56
        Me.btnDefaults.Text = "Restore Defaults"
        Me.btnDefaults.UseVisualStyleBackColor = False
        '
        'MapperOptionsMeshTolerances
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.btnDefaults)
        Me.Controls.Add(Me.numFaceLengthTol)
        Me.Controls.Add(Me.cbEnsureCellCenter)
        Me.Controls.Add(Me.lblDecimalplaces)
        Me.Controls.Add(Me.lblMeshTolerances)
        Me.Name = "MapperOptionsMeshTolerances"
        Me.Size = New System.Drawing.Size(560, 431)
        CType(Me.numFaceLengthTol, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblMeshTolerances As Label
    Friend WithEvents lblDecimalplaces As Label
    Friend WithEvents cbEnsureCellCenter As CheckBox
    Friend WithEvents numFaceLengthTol As NumericUpDown
    Friend WithEvents btnDefaults As Button
End Class
