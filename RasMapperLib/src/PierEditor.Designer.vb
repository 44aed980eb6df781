Imports System.ComponentModel
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PierEditor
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
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents tbWidth As System.Windows.Forms.TextBox
    Friend WithEvents lblWidth As Label
    Friend WithEvents cbElevationModificationType As System.Windows.Forms.ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents tbName As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents tbElevation As System.Windows.Forms.TextBox
    Friend WithEvents lblElevation As Label
    Friend WithEvents tbRotation As System.Windows.Forms.TextBox
    Friend WithEvents lblRotation As System.Windows.Forms.Label
    Friend WithEvents tbLength As TextBox
    Friend WithEvents lblLength As Label
    Private WithEvents chbBody As CheckBox
    Friend WithEvents tbTCRadiusY As TextBox
    Friend WithEvents lblTCRadiusY As Label
    Friend WithEvents tbBCRadiusY As TextBox
    Friend WithEvents lblBCRadiusY As Label
    Friend WithEvents cbBotCap As ComboBox
    Friend WithEvents cbTopCap As ComboBox
    Private WithEvents chbTopCap As CheckBox
    Private WithEvents chbBotCap As CheckBox

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.tbWidth = New System.Windows.Forms.TextBox()
        Me.lblWidth = New System.Windows.Forms.Label()
        Me.cbElevationModificationType = New System.Windows.Forms.ComboBox()
        Me.cbBotCap = New System.Windows.Forms.ComboBox()
        Me.cbTopCap = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.tbName = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.tbElevation = New System.Windows.Forms.TextBox()
        Me.lblElevation = New System.Windows.Forms.Label()
        Me.tbRotation = New System.Windows.Forms.TextBox()
        Me.lblRotation = New System.Windows.Forms.Label()
        Me.tbLength = New System.Windows.Forms.TextBox()
        Me.lblLength = New System.Windows.Forms.Label()
        Me.chbBody = New System.Windows.Forms.CheckBox()
        Me.tbTCRadiusY = New System.Windows.Forms.TextBox()
        Me.lblTCRadiusY = New System.Windows.Forms.Label()
        Me.tbBCRadiusY = New System.Windows.Forms.TextBox()
        Me.lblBCRadiusY = New System.Windows.Forms.Label()
        Me.chbTopCap = New System.Windows.Forms.CheckBox()
        Me.chbBotCap = New System.Windows.Forms.CheckBox()
        Me.gbPierShape = New System.Windows.Forms.GroupBox()
        Me.btnApply = New System.Windows.Forms.Button()
        Me.gbPierShape.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(396, 327)
        Me.btnCancel.Margin = New System.Windows.Forms.Padding(4)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(100, 28)
        Me.btnCancel.TabIndex = 13
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOK.Location = New System.Drawing.Point(288, 327)
        Me.btnOK.Margin = New System.Windows.Forms.Padding(4)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(100, 28)
        Me.btnOK.TabIndex = 12
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'tbWidth
        '
        Me.tbWidth.Location = New System.Drawing.Point(197, 133)
        Me.tbWidth.Margin = New System.Windows.Forms.Padding(4)
        Me.tbWidth.Name = "tbWidth"
        Me.tbWidth.Size = New System.Drawing.Size(60, 22)
        Me.tbWidth.TabIndex = 5
        '
        'lblWidth
        '
        Me.lblWidth.AutoSize = True
        Me.lblWidth.Location = New System.Drawing.Point(16, 138)
        Me.lblWidth.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblWidth.Name = "lblWidth"
        Me.lblWidth.Size = New System.Drawing.Size(48, 17)
        Me.lblWidth.TabIndex = 65
        Me.lblWidth.Text = "Width:"
        '
        'cbElevationModificationType
        '
        Me.cbElevationModificationType.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbElevationModificationType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbElevationModificationType.FormattingEnabled = True
        Me.cbElevationModificationType.Location = New System.Drawing.Point(197, 39)
        Me.cbElevationModificationType.Margin = New System.Windows.Forms.Padding(4)
        Me.cbElevationModificationType.Name = "cbElevationModificationType"
        Me.cbElevationModificationType.Size = New System.Drawing.Size(193, 24)
        Me.cbElevationModificationType.TabIndex = 2
        '
        'cbBotCap
        '
        Me.cbBotCap.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbBotCap.Location = New System.Drawing.Point(421, 63)
        Me.cbBotCap.Margin = New System.Windows.Forms.Padding(4)
        Me.cbBotCap.Name = "cbBotCap"
        Me.cbBotCap.Size = New System.Drawing.Size(160, 24)
        Me.cbBotCap.TabIndex = 87
        '
        'cbTopCap
        '
        Me.cbTopCap.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbTopCap.Location = New System.Drawing.Point(217, 63)
        Me.cbTopCap.Margin = New System.Windows.Forms.Padding(4)
        Me.cbTopCap.Name = "cbTopCap"
        Me.cbTopCap.Size = New System.Drawing.Size(160, 24)
        Me.cbTopCap.TabIndex = 88
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(15, 47)
        Me.Label2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(138, 17)
        Me.Label2.TabIndex = 64
        Me.Label2.Text = "Modification Method:"
        '
        'tbName
        '
        Me.tbName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbName.Location = New System.Drawing.Point(197, 10)
        Me.tbName.Margin = New System.Windows.Forms.Padding(4)
        Me.tbName.Name = "tbName"
        Me.tbName.Size = New System.Drawing.Size(193, 22)
        Me.tbName.TabIndex = 1
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(15, 12)
        Me.Label1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(49, 17)
        Me.Label1.TabIndex = 63
        Me.Label1.Text = "Name:"
        '
        'tbElevation
        '
        Me.tbElevation.Location = New System.Drawing.Point(197, 71)
        Me.tbElevation.Margin = New System.Windows.Forms.Padding(4)
        Me.tbElevation.Name = "tbElevation"
        Me.tbElevation.Size = New System.Drawing.Size(60, 22)
        Me.tbElevation.TabIndex = 3
        '
        'lblElevation
        '
        Me.lblElevation.AutoSize = True
        Me.lblElevation.Location = New System.Drawing.Point(16, 76)
        Me.lblElevation.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblElevation.Name = "lblElevation"
        Me.lblElevation.Size = New System.Drawing.Size(70, 17)
        Me.lblElevation.TabIndex = 69
        Me.lblElevation.Text = "Elevation:"
        '
        'tbRotation
        '
        Me.tbRotation.Location = New System.Drawing.Point(197, 102)
        Me.tbRotation.Margin = New System.Windows.Forms.Padding(4)
        Me.tbRotation.Name = "tbRotation"
        Me.tbRotation.Size = New System.Drawing.Size(60, 22)
        Me.tbRotation.TabIndex = 4
        '
        'lblRotation
        '
        Me.lblRotation.AutoSize = True
        Me.lblRotation.Location = New System.Drawing.Point(16, 107)
        Me.lblRotation.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblRotation.Name = "lblRotation"
        Me.lblRotation.Size = New System.Drawing.Size(173, 17)
        Me.lblRotation.TabIndex = 68
        Me.lblRotation.Text = "Rotation Angle (Degrees):"
        '
        'tbLength
        '
        Me.tbLength.Location = New System.Drawing.Point(111, 105)
        Me.tbLength.Margin = New System.Windows.Forms.Padding(4)
        Me.tbLength.Name = "tbLength"
        Me.tbLength.Size = New System.Drawing.Size(60, 22)
        Me.tbLength.TabIndex = 7
        '
        'lblLength
        '
        Me.lblLength.AutoSize = True
        Me.lblLength.Location = New System.Drawing.Point(5, 105)
        Me.lblLength.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblLength.Name = "lblLength"
        Me.lblLength.Size = New System.Drawing.Size(56, 17)
        Me.lblLength.TabIndex = 67
        Me.lblLength.Text = "Length:"
        '
        'chbBody
        '
        Me.chbBody.AutoSize = True
        Me.chbBody.Checked = True
        Me.chbBody.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chbBody.Location = New System.Drawing.Point(9, 36)
        Me.chbBody.Margin = New System.Windows.Forms.Padding(4)
        Me.chbBody.Name = "chbBody"
        Me.chbBody.Size = New System.Drawing.Size(172, 21)
        Me.chbBody.TabIndex = 6
        Me.chbBody.Text = "Use Rectangular Body"
        Me.chbBody.UseVisualStyleBackColor = True
        '
        'tbTCRadiusY
        '
        Me.tbTCRadiusY.Location = New System.Drawing.Point(317, 103)
        Me.tbTCRadiusY.Margin = New System.Windows.Forms.Padding(4)
        Me.tbTCRadiusY.Name = "tbTCRadiusY"
        Me.tbTCRadiusY.Size = New System.Drawing.Size(60, 22)
        Me.tbTCRadiusY.TabIndex = 9
        '
        'lblTCRadiusY
        '
        Me.lblTCRadiusY.AutoSize = True
        Me.lblTCRadiusY.Location = New System.Drawing.Point(213, 106)
        Me.lblTCRadiusY.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblTCRadiusY.Name = "lblTCRadiusY"
        Me.lblTCRadiusY.Size = New System.Drawing.Size(56, 17)
        Me.lblTCRadiusY.TabIndex = 76
        Me.lblTCRadiusY.Text = "Radius:"
        '
        'tbBCRadiusY
        '
        Me.tbBCRadiusY.Location = New System.Drawing.Point(523, 103)
        Me.tbBCRadiusY.Margin = New System.Windows.Forms.Padding(4)
        Me.tbBCRadiusY.Name = "tbBCRadiusY"
        Me.tbBCRadiusY.Size = New System.Drawing.Size(60, 22)
        Me.tbBCRadiusY.TabIndex = 11
        '
        'lblBCRadiusY
        '
        Me.lblBCRadiusY.AutoSize = True
        Me.lblBCRadiusY.Location = New System.Drawing.Point(419, 107)
        Me.lblBCRadiusY.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblBCRadiusY.Name = "lblBCRadiusY"
        Me.lblBCRadiusY.Size = New System.Drawing.Size(56, 17)
        Me.lblBCRadiusY.TabIndex = 81
        Me.lblBCRadiusY.Text = "Radius:"
        '
        'chbTopCap
        '
        Me.chbTopCap.AutoSize = True
        Me.chbTopCap.Checked = True
        Me.chbTopCap.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chbTopCap.Location = New System.Drawing.Point(219, 34)
        Me.chbTopCap.Margin = New System.Windows.Forms.Padding(4)
        Me.chbTopCap.Name = "chbTopCap"
        Me.chbTopCap.Size = New System.Drawing.Size(121, 21)
        Me.chbTopCap.TabIndex = 8
        Me.chbTopCap.Text = "Use Pier Nose"
        Me.chbTopCap.UseVisualStyleBackColor = True
        '
        'chbBotCap
        '
        Me.chbBotCap.AutoSize = True
        Me.chbBotCap.Checked = True
        Me.chbBotCap.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chbBotCap.Location = New System.Drawing.Point(421, 34)
        Me.chbBotCap.Margin = New System.Windows.Forms.Padding(4)
        Me.chbBotCap.Name = "chbBotCap"
        Me.chbBotCap.Size = New System.Drawing.Size(121, 21)
        Me.chbBotCap.TabIndex = 10
        Me.chbBotCap.Text = "Use Pier Nose"
        Me.chbBotCap.UseVisualStyleBackColor = True
        '
        'gbPierShape
        '
        Me.gbPierShape.Controls.Add(Me.cbTopCap)
        Me.gbPierShape.Controls.Add(Me.cbBotCap)
        Me.gbPierShape.Controls.Add(Me.tbLength)
        Me.gbPierShape.Controls.Add(Me.chbBotCap)
        Me.gbPierShape.Controls.Add(Me.lblLength)
        Me.gbPierShape.Controls.Add(Me.lblBCRadiusY)
        Me.gbPierShape.Controls.Add(Me.tbTCRadiusY)
        Me.gbPierShape.Controls.Add(Me.chbTopCap)
        Me.gbPierShape.Controls.Add(Me.lblTCRadiusY)
        Me.gbPierShape.Controls.Add(Me.tbBCRadiusY)
        Me.gbPierShape.Controls.Add(Me.chbBody)
        Me.gbPierShape.Location = New System.Drawing.Point(12, 177)
        Me.gbPierShape.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.gbPierShape.Name = "gbPierShape"
        Me.gbPierShape.Padding = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.gbPierShape.Size = New System.Drawing.Size(592, 144)
        Me.gbPierShape.TabIndex = 89
        Me.gbPierShape.TabStop = False
        Me.gbPierShape.Text = "Pier Shape"
        '
        'btnApply
        '
        Me.btnApply.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnApply.Location = New System.Drawing.Point(504, 327)
        Me.btnApply.Margin = New System.Windows.Forms.Padding(4)
        Me.btnApply.Name = "btnApply"
        Me.btnApply.Size = New System.Drawing.Size(100, 28)
        Me.btnApply.TabIndex = 90
        Me.btnApply.Text = "Apply"
        Me.btnApply.UseVisualStyleBackColor = True
        '
        'PierEditor
        '
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(RASMapper))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(611, 363)
        Me.Controls.Add(Me.btnApply)
        Me.Controls.Add(Me.gbPierShape)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.tbWidth)
        Me.Controls.Add(Me.lblWidth)
        Me.Controls.Add(Me.cbElevationModificationType)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.tbName)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.tbElevation)
        Me.Controls.Add(Me.lblElevation)
        Me.Controls.Add(Me.tbRotation)
        Me.Controls.Add(Me.lblRotation)
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "PierEditor"
        Me.Text = "Pier Editor"
        Me.gbPierShape.ResumeLayout(False)
        Me.gbPierShape.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents gbPierShape As GroupBox
    Friend WithEvents btnApply As Button
End Class
