<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class EllipseEditor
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
        Me.tbRadius = New System.Windows.Forms.TextBox()
        Me.lblRadius = New System.Windows.Forms.Label()
        Me.cbElevationModificationType = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.tbName = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.rbEllipse = New System.Windows.Forms.RadioButton()
        Me.rbCircle = New System.Windows.Forms.RadioButton()
        Me.lblRadiusY = New System.Windows.Forms.Label()
        Me.tbRadiusY = New System.Windows.Forms.TextBox()
        Me.lblRotation = New System.Windows.Forms.Label()
        Me.tbRotation = New System.Windows.Forms.TextBox()
        Me.lblElevation = New System.Windows.Forms.Label()
        Me.tbElevation = New System.Windows.Forms.TextBox()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnApply = New System.Windows.Forms.Button()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOK.Location = New System.Drawing.Point(69, 209)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 8
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'tbRadius
        '
        Me.tbRadius.Location = New System.Drawing.Point(145, 119)
        Me.tbRadius.Name = "tbRadius"
        Me.tbRadius.Size = New System.Drawing.Size(46, 20)
        Me.tbRadius.TabIndex = 5
        '
        'lblRadius
        '
        Me.lblRadius.AutoSize = True
        Me.lblRadius.Location = New System.Drawing.Point(10, 123)
        Me.lblRadius.Name = "lblRadius"
        Me.lblRadius.Size = New System.Drawing.Size(43, 13)
        Me.lblRadius.TabIndex = 22
        Me.lblRadius.Text = "Radius:"
        '
        'cbElevationModificationType
        '
        Me.cbElevationModificationType.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbElevationModificationType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbElevationModificationType.FormattingEnabled = True
        Me.cbElevationModificationType.Location = New System.Drawing.Point(145, 68)
        Me.cbElevationModificationType.Name = "cbElevationModificationType"
        Me.cbElevationModificationType.Size = New System.Drawing.Size(162, 21)
        Me.cbElevationModificationType.TabIndex = 3
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(9, 74)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(106, 13)
        Me.Label2.TabIndex = 20
        Me.Label2.Text = "Modification Method:"
        '
        'tbName
        '
        Me.tbName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbName.Location = New System.Drawing.Point(145, 44)
        Me.tbName.Name = "tbName"
        Me.tbName.Size = New System.Drawing.Size(162, 20)
        Me.tbName.TabIndex = 2
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(9, 46)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(38, 13)
        Me.Label1.TabIndex = 18
        Me.Label1.Text = "Name:"
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.rbEllipse)
        Me.Panel1.Controls.Add(Me.rbCircle)
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(173, 37)
        Me.Panel1.TabIndex = 35
        '
        'rbEllipse
        '
        Me.rbEllipse.AutoSize = True
        Me.rbEllipse.Location = New System.Drawing.Point(98, 12)
        Me.rbEllipse.Name = "rbEllipse"
        Me.rbEllipse.Size = New System.Drawing.Size(55, 17)
        Me.rbEllipse.TabIndex = 1
        Me.rbEllipse.TabStop = True
        Me.rbEllipse.Text = "Ellipse"
        Me.rbEllipse.UseVisualStyleBackColor = True
        '
        'rbCircle
        '
        Me.rbCircle.AutoSize = True
        Me.rbCircle.Location = New System.Drawing.Point(12, 12)
        Me.rbCircle.Name = "rbCircle"
        Me.rbCircle.Size = New System.Drawing.Size(51, 17)
        Me.rbCircle.TabIndex = 0
        Me.rbCircle.TabStop = True
        Me.rbCircle.Text = "Circle"
        Me.rbCircle.UseVisualStyleBackColor = True
        '
        'lblRadiusY
        '
        Me.lblRadiusY.AutoSize = True
        Me.lblRadiusY.Location = New System.Drawing.Point(10, 147)
        Me.lblRadiusY.Name = "lblRadiusY"
        Me.lblRadiusY.Size = New System.Drawing.Size(50, 13)
        Me.lblRadiusY.TabIndex = 36
        Me.lblRadiusY.Text = "RadiusY:"
        '
        'tbRadiusY
        '
        Me.tbRadiusY.Location = New System.Drawing.Point(145, 143)
        Me.tbRadiusY.Name = "tbRadiusY"
        Me.tbRadiusY.Size = New System.Drawing.Size(46, 20)
        Me.tbRadiusY.TabIndex = 6
        '
        'lblRotation
        '
        Me.lblRotation.AutoSize = True
        Me.lblRotation.Location = New System.Drawing.Point(9, 171)
        Me.lblRotation.Name = "lblRotation"
        Me.lblRotation.Size = New System.Drawing.Size(129, 13)
        Me.lblRotation.TabIndex = 38
        Me.lblRotation.Text = "Rotation Angle (Degrees):"
        '
        'tbRotation
        '
        Me.tbRotation.Location = New System.Drawing.Point(145, 167)
        Me.tbRotation.Name = "tbRotation"
        Me.tbRotation.Size = New System.Drawing.Size(46, 20)
        Me.tbRotation.TabIndex = 7
        '
        'lblElevation
        '
        Me.lblElevation.AutoSize = True
        Me.lblElevation.Location = New System.Drawing.Point(10, 101)
        Me.lblElevation.Name = "lblElevation"
        Me.lblElevation.Size = New System.Drawing.Size(54, 13)
        Me.lblElevation.TabIndex = 40
        Me.lblElevation.Text = "Elevation:"
        '
        'tbElevation
        '
        Me.tbElevation.Location = New System.Drawing.Point(145, 94)
        Me.tbElevation.Name = "tbElevation"
        Me.tbElevation.Size = New System.Drawing.Size(46, 20)
        Me.tbElevation.TabIndex = 4
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(150, 209)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 41
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnApply
        '
        Me.btnApply.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnApply.Location = New System.Drawing.Point(231, 209)
        Me.btnApply.Name = "btnApply"
        Me.btnApply.Size = New System.Drawing.Size(75, 23)
        Me.btnApply.TabIndex = 42
        Me.btnApply.Text = "Apply"
        Me.btnApply.UseVisualStyleBackColor = True
        '
        'EllipseEditor
        '
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(RASMapper))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(312, 242)
        Me.Controls.Add(Me.btnApply)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.tbElevation)
        Me.Controls.Add(Me.lblElevation)
        Me.Controls.Add(Me.tbRotation)
        Me.Controls.Add(Me.lblRotation)
        Me.Controls.Add(Me.tbRadiusY)
        Me.Controls.Add(Me.lblRadiusY)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.tbRadius)
        Me.Controls.Add(Me.lblRadius)
        Me.Controls.Add(Me.cbElevationModificationType)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.tbName)
        Me.Controls.Add(Me.Label1)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "EllipseEditor"
        Me.Text = "Ellipse Editor"
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents tbRadius As System.Windows.Forms.TextBox
    Friend WithEvents lblRadius As System.Windows.Forms.Label
    Friend WithEvents cbElevationModificationType As System.Windows.Forms.ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents tbName As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents rbEllipse As System.Windows.Forms.RadioButton
    Friend WithEvents rbCircle As System.Windows.Forms.RadioButton
    Friend WithEvents lblRadiusY As Label
    Friend WithEvents tbRadiusY As TextBox
    Friend WithEvents tbRotation As TextBox
    Friend WithEvents lblElevation As Label
    Friend WithEvents tbElevation As TextBox
    Friend WithEvents lblRotation As Label
    Friend WithEvents btnCancel As Button
    Friend WithEvents btnApply As Button
End Class
