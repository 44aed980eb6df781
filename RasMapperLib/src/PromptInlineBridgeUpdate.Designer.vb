<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PromptInlineBridgeUpdate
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(PromptInlineBridgeUpdate))
        Me.tbNewRS = New System.Windows.Forms.TextBox()
        Me.gbRS = New System.Windows.Forms.GroupBox()
        Me.rbNewRS = New System.Windows.Forms.RadioButton()
        Me.rbOldRS = New System.Windows.Forms.RadioButton()
        Me.tbCurRS = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.gbProfile = New System.Windows.Forms.GroupBox()
        Me.rbNewProfile = New System.Windows.Forms.RadioButton()
        Me.rbOldProfile = New System.Windows.Forms.RadioButton()
        Me.gbUSDis = New System.Windows.Forms.GroupBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.rbNewUSDis = New System.Windows.Forms.RadioButton()
        Me.rbOldUSDis = New System.Windows.Forms.RadioButton()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.tbCurUSDis = New System.Windows.Forms.TextBox()
        Me.tbNewUSDist = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.gbRS.SuspendLayout()
        Me.gbProfile.SuspendLayout()
        Me.gbUSDis.SuspendLayout()
        Me.SuspendLayout()
        '
        'tbNewRS
        '
        Me.tbNewRS.Enabled = False
        Me.tbNewRS.Location = New System.Drawing.Point(359, 22)
        Me.tbNewRS.Name = "tbNewRS"
        Me.tbNewRS.Size = New System.Drawing.Size(100, 20)
        Me.tbNewRS.TabIndex = 0
        '
        'gbRS
        '
        Me.gbRS.Controls.Add(Me.Label2)
        Me.gbRS.Controls.Add(Me.rbNewRS)
        Me.gbRS.Controls.Add(Me.rbOldRS)
        Me.gbRS.Controls.Add(Me.Label1)
        Me.gbRS.Controls.Add(Me.tbCurRS)
        Me.gbRS.Controls.Add(Me.tbNewRS)
        Me.gbRS.Location = New System.Drawing.Point(12, 122)
        Me.gbRS.Name = "gbRS"
        Me.gbRS.Size = New System.Drawing.Size(706, 49)
        Me.gbRS.TabIndex = 1
        Me.gbRS.TabStop = False
        Me.gbRS.Text = "Riverstationing"
        '
        'rbNewRS
        '
        Me.rbNewRS.AutoSize = True
        Me.rbNewRS.Location = New System.Drawing.Point(20, 23)
        Me.rbNewRS.Name = "rbNewRS"
        Me.rbNewRS.Size = New System.Drawing.Size(119, 17)
        Me.rbNewRS.TabIndex = 0
        Me.rbNewRS.Text = "Update Riverstation"
        Me.rbNewRS.UseVisualStyleBackColor = True
        '
        'rbOldRS
        '
        Me.rbOldRS.AutoSize = True
        Me.rbOldRS.Checked = True
        Me.rbOldRS.Location = New System.Drawing.Point(145, 23)
        Me.rbOldRS.Name = "rbOldRS"
        Me.rbOldRS.Size = New System.Drawing.Size(109, 17)
        Me.rbOldRS.TabIndex = 1
        Me.rbOldRS.TabStop = True
        Me.rbOldRS.Text = "Keep Riverstation"
        Me.rbOldRS.UseVisualStyleBackColor = True
        '
        'tbCurRS
        '
        Me.tbCurRS.Enabled = False
        Me.tbCurRS.Location = New System.Drawing.Point(570, 22)
        Me.tbCurRS.Name = "tbCurRS"
        Me.tbCurRS.Size = New System.Drawing.Size(100, 20)
        Me.tbCurRS.TabIndex = 2
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(262, 25)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(91, 13)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "New Riverstation:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(461, 25)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(103, 13)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "Current Riverstation:"
        '
        'gbProfile
        '
        Me.gbProfile.Controls.Add(Me.Label5)
        Me.gbProfile.Controls.Add(Me.rbNewProfile)
        Me.gbProfile.Controls.Add(Me.rbOldProfile)
        Me.gbProfile.Location = New System.Drawing.Point(12, 67)
        Me.gbProfile.Name = "gbProfile"
        Me.gbProfile.Size = New System.Drawing.Size(706, 49)
        Me.gbProfile.TabIndex = 5
        Me.gbProfile.TabStop = False
        Me.gbProfile.Text = "Profile"
        '
        'rbNewProfile
        '
        Me.rbNewProfile.AutoSize = True
        Me.rbNewProfile.Location = New System.Drawing.Point(20, 23)
        Me.rbNewProfile.Name = "rbNewProfile"
        Me.rbNewProfile.Size = New System.Drawing.Size(92, 17)
        Me.rbNewProfile.TabIndex = 0
        Me.rbNewProfile.Text = "Update Profile"
        Me.rbNewProfile.UseVisualStyleBackColor = True
        '
        'rbOldProfile
        '
        Me.rbOldProfile.AutoSize = True
        Me.rbOldProfile.Checked = True
        Me.rbOldProfile.Location = New System.Drawing.Point(145, 23)
        Me.rbOldProfile.Name = "rbOldProfile"
        Me.rbOldProfile.Size = New System.Drawing.Size(82, 17)
        Me.rbOldProfile.TabIndex = 1
        Me.rbOldProfile.TabStop = True
        Me.rbOldProfile.Text = "Keep Profile"
        Me.rbOldProfile.UseVisualStyleBackColor = True
        '
        'gbUSDis
        '
        Me.gbUSDis.Controls.Add(Me.Label3)
        Me.gbUSDis.Controls.Add(Me.rbNewUSDis)
        Me.gbUSDis.Controls.Add(Me.rbOldUSDis)
        Me.gbUSDis.Controls.Add(Me.Label4)
        Me.gbUSDis.Controls.Add(Me.tbCurUSDis)
        Me.gbUSDis.Controls.Add(Me.tbNewUSDist)
        Me.gbUSDis.Location = New System.Drawing.Point(12, 12)
        Me.gbUSDis.Name = "gbUSDis"
        Me.gbUSDis.Size = New System.Drawing.Size(706, 49)
        Me.gbUSDis.TabIndex = 6
        Me.gbUSDis.TabStop = False
        Me.gbUSDis.Text = "US XS Distance"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(461, 25)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(107, 13)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "Current US Distance:"
        '
        'rbNewUSDis
        '
        Me.rbNewUSDis.AutoSize = True
        Me.rbNewUSDis.Checked = True
        Me.rbNewUSDis.Location = New System.Drawing.Point(20, 23)
        Me.rbNewUSDis.Name = "rbNewUSDis"
        Me.rbNewUSDis.Size = New System.Drawing.Size(123, 17)
        Me.rbNewUSDis.TabIndex = 0
        Me.rbNewUSDis.TabStop = True
        Me.rbNewUSDis.Text = "Update US Distance"
        Me.rbNewUSDis.UseVisualStyleBackColor = True
        '
        'rbOldUSDis
        '
        Me.rbOldUSDis.AutoSize = True
        Me.rbOldUSDis.Location = New System.Drawing.Point(145, 23)
        Me.rbOldUSDis.Name = "rbOldUSDis"
        Me.rbOldUSDis.Size = New System.Drawing.Size(113, 17)
        Me.rbOldUSDis.TabIndex = 1
        Me.rbOldUSDis.Text = "Keep US Distance"
        Me.rbOldUSDis.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(262, 25)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(95, 13)
        Me.Label4.TabIndex = 3
        Me.Label4.Text = "New US Distance:"
        '
        'tbCurUSDis
        '
        Me.tbCurUSDis.Enabled = False
        Me.tbCurUSDis.Location = New System.Drawing.Point(570, 22)
        Me.tbCurUSDis.Name = "tbCurUSDis"
        Me.tbCurUSDis.Size = New System.Drawing.Size(100, 20)
        Me.tbCurUSDis.TabIndex = 2
        '
        'tbNewUSDist
        '
        Me.tbNewUSDist.Enabled = False
        Me.tbNewUSDist.Location = New System.Drawing.Point(359, 22)
        Me.tbNewUSDist.Name = "tbNewUSDist"
        Me.tbNewUSDist.Size = New System.Drawing.Size(100, 20)
        Me.tbNewUSDist.TabIndex = 0
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(333, 25)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(235, 13)
        Me.Label5.TabIndex = 5
        Me.Label5.Text = "(Updating profile will cut a profile from the terrain)"
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(562, 177)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 7
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(643, 177)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 8
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'PromptInlineBridgeUpdate
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(730, 206)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.gbUSDis)
        Me.Controls.Add(Me.gbProfile)
        Me.Controls.Add(Me.gbRS)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "PromptInlineBridgeUpdate"
        Me.Text = "Update Weir"
        Me.gbRS.ResumeLayout(False)
        Me.gbRS.PerformLayout()
        Me.gbProfile.ResumeLayout(False)
        Me.gbProfile.PerformLayout()
        Me.gbUSDis.ResumeLayout(False)
        Me.gbUSDis.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents tbNewRS As TextBox
    Friend WithEvents gbRS As GroupBox
    Friend WithEvents Label2 As Label
    Friend WithEvents rbNewRS As RadioButton
    Friend WithEvents rbOldRS As RadioButton
    Friend WithEvents Label1 As Label
    Friend WithEvents tbCurRS As TextBox
    Friend WithEvents gbProfile As GroupBox
    Friend WithEvents Label5 As Label
    Friend WithEvents rbNewProfile As RadioButton
    Friend WithEvents rbOldProfile As RadioButton
    Friend WithEvents gbUSDis As GroupBox
    Friend WithEvents Label3 As Label
    Friend WithEvents rbNewUSDis As RadioButton
    Friend WithEvents rbOldUSDis As RadioButton
    Friend WithEvents Label4 As Label
    Friend WithEvents tbCurUSDis As TextBox
    Friend WithEvents tbNewUSDist As TextBox
    Friend WithEvents btnOK As Button
    Friend WithEvents btnCancel As Button
End Class
