<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AttributeLabelProperties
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
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.gbTextPosition = New System.Windows.Forms.GroupBox()
        Me.rbBR = New System.Windows.Forms.RadioButton()
        Me.rbBL = New System.Windows.Forms.RadioButton()
        Me.rbB = New System.Windows.Forms.RadioButton()
        Me.rbAR = New System.Windows.Forms.RadioButton()
        Me.rbL = New System.Windows.Forms.RadioButton()
        Me.rbAL = New System.Windows.Forms.RadioButton()
        Me.rbA = New System.Windows.Forms.RadioButton()
        Me.rbR = New System.Windows.Forms.RadioButton()
        Me.rbC = New System.Windows.Forms.RadioButton()
        Me.gbAttributeCols = New System.Windows.Forms.GroupBox()
        Me.cboCol22 = New System.Windows.Forms.ComboBox()
        Me.cboCol21 = New System.Windows.Forms.ComboBox()
        Me.cboCol20 = New System.Windows.Forms.ComboBox()
        Me.cboCol12 = New System.Windows.Forms.ComboBox()
        Me.cboCol11 = New System.Windows.Forms.ComboBox()
        Me.cboCol10 = New System.Windows.Forms.ComboBox()
        Me.cboCol02 = New System.Windows.Forms.ComboBox()
        Me.cboCol01 = New System.Windows.Forms.ComboBox()
        Me.cboCol00 = New System.Windows.Forms.ComboBox()
        Me.gbColor = New System.Windows.Forms.GroupBox()
        Me.cboColor = New System.Windows.Forms.ComboBox()
        Me.cbLabelCenter = New System.Windows.Forms.CheckBox()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.gbTextPosition.SuspendLayout()
        Me.gbAttributeCols.SuspendLayout()
        Me.gbColor.SuspendLayout()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.OK_Button, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Cancel_Button, 1, 0)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(292, 405)
        Me.TableLayoutPanel1.Margin = New System.Windows.Forms.Padding(4)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(195, 36)
        Me.TableLayoutPanel1.TabIndex = 0
        '
        'OK_Button
        '
        Me.OK_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.OK_Button.Location = New System.Drawing.Point(4, 4)
        Me.OK_Button.Margin = New System.Windows.Forms.Padding(4)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(89, 28)
        Me.OK_Button.TabIndex = 0
        Me.OK_Button.Text = "OK"
        '
        'Cancel_Button
        '
        Me.Cancel_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.Location = New System.Drawing.Point(101, 4)
        Me.Cancel_Button.Margin = New System.Windows.Forms.Padding(4)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(89, 28)
        Me.Cancel_Button.TabIndex = 1
        Me.Cancel_Button.Text = "Cancel"
        '
        'gbTextPosition
        '
        Me.gbTextPosition.Controls.Add(Me.rbBR)
        Me.gbTextPosition.Controls.Add(Me.rbBL)
        Me.gbTextPosition.Controls.Add(Me.rbB)
        Me.gbTextPosition.Controls.Add(Me.rbAR)
        Me.gbTextPosition.Controls.Add(Me.rbL)
        Me.gbTextPosition.Controls.Add(Me.rbAL)
        Me.gbTextPosition.Controls.Add(Me.rbA)
        Me.gbTextPosition.Controls.Add(Me.rbR)
        Me.gbTextPosition.Controls.Add(Me.rbC)
        Me.gbTextPosition.Location = New System.Drawing.Point(16, 153)
        Me.gbTextPosition.Margin = New System.Windows.Forms.Padding(4)
        Me.gbTextPosition.Name = "gbTextPosition"
        Me.gbTextPosition.Padding = New System.Windows.Forms.Padding(4)
        Me.gbTextPosition.Size = New System.Drawing.Size(476, 169)
        Me.gbTextPosition.TabIndex = 1
        Me.gbTextPosition.TabStop = False
        Me.gbTextPosition.Text = "Text Position"
        '
        'rbBR
        '
        Me.rbBR.AutoSize = True
        Me.rbBR.Location = New System.Drawing.Point(331, 122)
        Me.rbBR.Margin = New System.Windows.Forms.Padding(4)
        Me.rbBR.Name = "rbBR"
        Me.rbBR.Size = New System.Drawing.Size(103, 21)
        Me.rbBR.TabIndex = 10
        Me.rbBR.TabStop = True
        Me.rbBR.Text = "Below Right"
        Me.rbBR.UseVisualStyleBackColor = True
        '
        'rbBL
        '
        Me.rbBL.AutoSize = True
        Me.rbBL.Location = New System.Drawing.Point(20, 122)
        Me.rbBL.Margin = New System.Windows.Forms.Padding(4)
        Me.rbBL.Name = "rbBL"
        Me.rbBL.Size = New System.Drawing.Size(94, 21)
        Me.rbBL.TabIndex = 9
        Me.rbBL.TabStop = True
        Me.rbBL.Text = "Below Left"
        Me.rbBL.UseVisualStyleBackColor = True
        '
        'rbB
        '
        Me.rbB.AutoSize = True
        Me.rbB.Location = New System.Drawing.Point(191, 122)
        Me.rbB.Margin = New System.Windows.Forms.Padding(4)
        Me.rbB.Name = "rbB"
        Me.rbB.Size = New System.Drawing.Size(66, 21)
        Me.rbB.TabIndex = 8
        Me.rbB.TabStop = True
        Me.rbB.Text = "Below"
        Me.rbB.UseVisualStyleBackColor = True
        '
        'rbAR
        '
        Me.rbAR.AutoSize = True
        Me.rbAR.Location = New System.Drawing.Point(331, 23)
        Me.rbAR.Margin = New System.Windows.Forms.Padding(4)
        Me.rbAR.Name = "rbAR"
        Me.rbAR.Size = New System.Drawing.Size(106, 21)
        Me.rbAR.TabIndex = 7
        Me.rbAR.TabStop = True
        Me.rbAR.Text = "Above Right"
        Me.rbAR.UseVisualStyleBackColor = True
        '
        'rbL
        '
        Me.rbL.AutoSize = True
        Me.rbL.Location = New System.Drawing.Point(20, 75)
        Me.rbL.Margin = New System.Windows.Forms.Padding(4)
        Me.rbL.Name = "rbL"
        Me.rbL.Size = New System.Drawing.Size(53, 21)
        Me.rbL.TabIndex = 6
        Me.rbL.TabStop = True
        Me.rbL.Text = "Left"
        Me.rbL.UseVisualStyleBackColor = True
        '
        'rbAL
        '
        Me.rbAL.AutoSize = True
        Me.rbAL.Location = New System.Drawing.Point(20, 23)
        Me.rbAL.Margin = New System.Windows.Forms.Padding(4)
        Me.rbAL.Name = "rbAL"
        Me.rbAL.Size = New System.Drawing.Size(97, 21)
        Me.rbAL.TabIndex = 5
        Me.rbAL.TabStop = True
        Me.rbAL.Text = "Above Left"
        Me.rbAL.UseVisualStyleBackColor = True
        '
        'rbA
        '
        Me.rbA.AutoSize = True
        Me.rbA.Location = New System.Drawing.Point(191, 23)
        Me.rbA.Margin = New System.Windows.Forms.Padding(4)
        Me.rbA.Name = "rbA"
        Me.rbA.Size = New System.Drawing.Size(69, 21)
        Me.rbA.TabIndex = 4
        Me.rbA.TabStop = True
        Me.rbA.Text = "Above"
        Me.rbA.UseVisualStyleBackColor = True
        '
        'rbR
        '
        Me.rbR.AutoSize = True
        Me.rbR.Location = New System.Drawing.Point(331, 75)
        Me.rbR.Margin = New System.Windows.Forms.Padding(4)
        Me.rbR.Name = "rbR"
        Me.rbR.Size = New System.Drawing.Size(62, 21)
        Me.rbR.TabIndex = 3
        Me.rbR.TabStop = True
        Me.rbR.Text = "Right"
        Me.rbR.UseVisualStyleBackColor = True
        '
        'rbC
        '
        Me.rbC.AutoSize = True
        Me.rbC.Location = New System.Drawing.Point(191, 75)
        Me.rbC.Margin = New System.Windows.Forms.Padding(4)
        Me.rbC.Name = "rbC"
        Me.rbC.Size = New System.Drawing.Size(87, 21)
        Me.rbC.TabIndex = 2
        Me.rbC.TabStop = True
        Me.rbC.Text = "Centered"
        Me.rbC.UseVisualStyleBackColor = True
        '
        'gbAttributeCols
        '
        Me.gbAttributeCols.Controls.Add(Me.cboCol22)
        Me.gbAttributeCols.Controls.Add(Me.cboCol21)
        Me.gbAttributeCols.Controls.Add(Me.cboCol20)
        Me.gbAttributeCols.Controls.Add(Me.cboCol12)
        Me.gbAttributeCols.Controls.Add(Me.cboCol11)
        Me.gbAttributeCols.Controls.Add(Me.cboCol10)
        Me.gbAttributeCols.Controls.Add(Me.cboCol02)
        Me.gbAttributeCols.Controls.Add(Me.cboCol01)
        Me.gbAttributeCols.Controls.Add(Me.cboCol00)
        Me.gbAttributeCols.Location = New System.Drawing.Point(16, 15)
        Me.gbAttributeCols.Margin = New System.Windows.Forms.Padding(4)
        Me.gbAttributeCols.Name = "gbAttributeCols"
        Me.gbAttributeCols.Padding = New System.Windows.Forms.Padding(4)
        Me.gbAttributeCols.Size = New System.Drawing.Size(476, 130)
        Me.gbAttributeCols.TabIndex = 2
        Me.gbAttributeCols.TabStop = False
        Me.gbAttributeCols.Text = "Attribute Text"
        '
        'cboCol22
        '
        Me.cboCol22.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboCol22.FormattingEnabled = True
        Me.cboCol22.Location = New System.Drawing.Point(319, 91)
        Me.cboCol22.Margin = New System.Windows.Forms.Padding(4)
        Me.cboCol22.Name = "cboCol22"
        Me.cboCol22.Size = New System.Drawing.Size(145, 24)
        Me.cboCol22.TabIndex = 8
        '
        'cboCol21
        '
        Me.cboCol21.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboCol21.FormattingEnabled = True
        Me.cboCol21.Location = New System.Drawing.Point(164, 91)
        Me.cboCol21.Margin = New System.Windows.Forms.Padding(4)
        Me.cboCol21.Name = "cboCol21"
        Me.cboCol21.Size = New System.Drawing.Size(145, 24)
        Me.cboCol21.TabIndex = 7
        '
        'cboCol20
        '
        Me.cboCol20.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboCol20.FormattingEnabled = True
        Me.cboCol20.Location = New System.Drawing.Point(9, 91)
        Me.cboCol20.Margin = New System.Windows.Forms.Padding(4)
        Me.cboCol20.Name = "cboCol20"
        Me.cboCol20.Size = New System.Drawing.Size(145, 24)
        Me.cboCol20.TabIndex = 6
        '
        'cboCol12
        '
        Me.cboCol12.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboCol12.FormattingEnabled = True
        Me.cboCol12.Location = New System.Drawing.Point(319, 58)
        Me.cboCol12.Margin = New System.Windows.Forms.Padding(4)
        Me.cboCol12.Name = "cboCol12"
        Me.cboCol12.Size = New System.Drawing.Size(145, 24)
        Me.cboCol12.TabIndex = 5
        '
        'cboCol11
        '
        Me.cboCol11.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboCol11.FormattingEnabled = True
        Me.cboCol11.Location = New System.Drawing.Point(164, 58)
        Me.cboCol11.Margin = New System.Windows.Forms.Padding(4)
        Me.cboCol11.Name = "cboCol11"
        Me.cboCol11.Size = New System.Drawing.Size(145, 24)
        Me.cboCol11.TabIndex = 4
        '
        'cboCol10
        '
        Me.cboCol10.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboCol10.FormattingEnabled = True
        Me.cboCol10.Location = New System.Drawing.Point(9, 58)
        Me.cboCol10.Margin = New System.Windows.Forms.Padding(4)
        Me.cboCol10.Name = "cboCol10"
        Me.cboCol10.Size = New System.Drawing.Size(145, 24)
        Me.cboCol10.TabIndex = 3
        '
        'cboCol02
        '
        Me.cboCol02.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboCol02.FormattingEnabled = True
        Me.cboCol02.Location = New System.Drawing.Point(317, 23)
        Me.cboCol02.Margin = New System.Windows.Forms.Padding(4)
        Me.cboCol02.Name = "cboCol02"
        Me.cboCol02.Size = New System.Drawing.Size(145, 24)
        Me.cboCol02.TabIndex = 2
        '
        'cboCol01
        '
        Me.cboCol01.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboCol01.FormattingEnabled = True
        Me.cboCol01.Location = New System.Drawing.Point(163, 23)
        Me.cboCol01.Margin = New System.Windows.Forms.Padding(4)
        Me.cboCol01.Name = "cboCol01"
        Me.cboCol01.Size = New System.Drawing.Size(145, 24)
        Me.cboCol01.TabIndex = 1
        '
        'cboCol00
        '
        Me.cboCol00.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboCol00.FormattingEnabled = True
        Me.cboCol00.Location = New System.Drawing.Point(8, 23)
        Me.cboCol00.Margin = New System.Windows.Forms.Padding(4)
        Me.cboCol00.Name = "cboCol00"
        Me.cboCol00.Size = New System.Drawing.Size(145, 24)
        Me.cboCol00.TabIndex = 0
        '
        'gbColor
        '
        Me.gbColor.Controls.Add(Me.cboColor)
        Me.gbColor.Location = New System.Drawing.Point(11, 329)
        Me.gbColor.Margin = New System.Windows.Forms.Padding(4)
        Me.gbColor.Name = "gbColor"
        Me.gbColor.Padding = New System.Windows.Forms.Padding(4)
        Me.gbColor.Size = New System.Drawing.Size(481, 64)
        Me.gbColor.TabIndex = 3
        Me.gbColor.TabStop = False
        Me.gbColor.Text = "Text Color"
        '
        'cboColor
        '
        Me.cboColor.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cboColor.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboColor.FormattingEnabled = True
        Me.cboColor.Location = New System.Drawing.Point(17, 23)
        Me.cboColor.Margin = New System.Windows.Forms.Padding(4)
        Me.cboColor.Name = "cboColor"
        Me.cboColor.Size = New System.Drawing.Size(453, 23)
        Me.cboColor.TabIndex = 10
        '
        'cbLabelCenter
        '
        Me.cbLabelCenter.AutoSize = True
        Me.cbLabelCenter.Location = New System.Drawing.Point(22, 409)
        Me.cbLabelCenter.Name = "cbLabelCenter"
        Me.cbLabelCenter.Size = New System.Drawing.Size(164, 21)
        Me.cbLabelCenter.TabIndex = 4
        Me.cbLabelCenter.Text = "Label Feature Center"
        Me.cbLabelCenter.UseVisualStyleBackColor = True
        '
        'AttributeLabelProperties
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(503, 455)
        Me.Controls.Add(Me.cbLabelCenter)
        Me.Controls.Add(Me.gbColor)
        Me.Controls.Add(Me.gbAttributeCols)
        Me.Controls.Add(Me.gbTextPosition)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "AttributeLabelProperties"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Attribute Label Properties"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.gbTextPosition.ResumeLayout(False)
        Me.gbTextPosition.PerformLayout()
        Me.gbAttributeCols.ResumeLayout(False)
        Me.gbColor.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents gbTextPosition As System.Windows.Forms.GroupBox
    Friend WithEvents rbC As System.Windows.Forms.RadioButton
    Friend WithEvents rbBR As System.Windows.Forms.RadioButton
    Friend WithEvents rbBL As System.Windows.Forms.RadioButton
    Friend WithEvents rbB As System.Windows.Forms.RadioButton
    Friend WithEvents rbAR As System.Windows.Forms.RadioButton
    Friend WithEvents rbL As System.Windows.Forms.RadioButton
    Friend WithEvents rbAL As System.Windows.Forms.RadioButton
    Friend WithEvents rbA As System.Windows.Forms.RadioButton
    Friend WithEvents rbR As System.Windows.Forms.RadioButton
    Friend WithEvents gbAttributeCols As System.Windows.Forms.GroupBox
    Friend WithEvents gbColor As System.Windows.Forms.GroupBox
    Friend WithEvents cboColor As System.Windows.Forms.ComboBox
    Friend WithEvents cboCol12 As System.Windows.Forms.ComboBox
    Friend WithEvents cboCol11 As System.Windows.Forms.ComboBox
    Friend WithEvents cboCol10 As System.Windows.Forms.ComboBox
    Friend WithEvents cboCol02 As System.Windows.Forms.ComboBox
    Friend WithEvents cboCol01 As System.Windows.Forms.ComboBox
    Friend WithEvents cboCol00 As System.Windows.Forms.ComboBox
    Friend WithEvents cboCol22 As System.Windows.Forms.ComboBox
    Friend WithEvents cboCol21 As System.Windows.Forms.ComboBox
    Friend WithEvents cboCol20 As System.Windows.Forms.ComboBox
    Friend WithEvents cbLabelCenter As CheckBox
End Class
