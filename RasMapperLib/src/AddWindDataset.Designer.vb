<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AddWindDataset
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
        Me.lblSpeedDescription = New System.Windows.Forms.Label()
        Me.cbSpeedSubDatasets = New System.Windows.Forms.ComboBox()
        Me.lblDirectionDescription = New System.Windows.Forms.Label()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.cbDirectionSubDatasets = New System.Windows.Forms.ComboBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.lblA = New System.Windows.Forms.Label()
        Me.btnBrowseFile = New System.Windows.Forms.Button()
        Me.tbWindFilename = New System.Windows.Forms.TextBox()
        Me.rbNCFFile = New System.Windows.Forms.RadioButton()
        Me.rbConstVecField = New System.Windows.Forms.RadioButton()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.tbVX = New System.Windows.Forms.TextBox()
        Me.tbVY = New System.Windows.Forms.TextBox()
        Me.lblXYUnits = New System.Windows.Forms.Label()
        Me.tbLayerName = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'lblSpeedDescription
        '
        Me.lblSpeedDescription.AutoSize = True
        Me.lblSpeedDescription.Location = New System.Drawing.Point(83, 76)
        Me.lblSpeedDescription.Name = "lblSpeedDescription"
        Me.lblSpeedDescription.Size = New System.Drawing.Size(83, 17)
        Me.lblSpeedDescription.TabIndex = 7
        Me.lblSpeedDescription.Text = "Description:"
        '
        'cbSpeedSubDatasets
        '
        Me.cbSpeedSubDatasets.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbSpeedSubDatasets.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbSpeedSubDatasets.FormattingEnabled = True
        Me.cbSpeedSubDatasets.Location = New System.Drawing.Point(148, 49)
        Me.cbSpeedSubDatasets.Name = "cbSpeedSubDatasets"
        Me.cbSpeedSubDatasets.Size = New System.Drawing.Size(429, 24)
        Me.cbSpeedSubDatasets.TabIndex = 4
        '
        'lblDirectionDescription
        '
        Me.lblDirectionDescription.AutoSize = True
        Me.lblDirectionDescription.Location = New System.Drawing.Point(83, 143)
        Me.lblDirectionDescription.Name = "lblDirectionDescription"
        Me.lblDirectionDescription.Size = New System.Drawing.Size(83, 17)
        Me.lblDirectionDescription.TabIndex = 11
        Me.lblDirectionDescription.Text = "Description:"
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(510, 245)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 26)
        Me.btnCancel.TabIndex = 10
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(429, 245)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 26)
        Me.btnOK.TabIndex = 9
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'cbDirectionSubDatasets
        '
        Me.cbDirectionSubDatasets.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbDirectionSubDatasets.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbDirectionSubDatasets.FormattingEnabled = True
        Me.cbDirectionSubDatasets.Location = New System.Drawing.Point(148, 114)
        Me.cbDirectionSubDatasets.Name = "cbDirectionSubDatasets"
        Me.cbDirectionSubDatasets.Size = New System.Drawing.Size(429, 24)
        Me.cbDirectionSubDatasets.TabIndex = 8
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(29, 52)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(106, 17)
        Me.Label3.TabIndex = 12
        Me.Label3.Text = "Speed Dataset:"
        '
        'lblA
        '
        Me.lblA.AutoSize = True
        Me.lblA.Location = New System.Drawing.Point(24, 117)
        Me.lblA.Name = "lblA"
        Me.lblA.Size = New System.Drawing.Size(121, 17)
        Me.lblA.TabIndex = 13
        Me.lblA.Text = "Direction Dataset:"
        '
        'btnBrowseFile
        '
        Me.btnBrowseFile.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnBrowseFile.Image = Global.RasMapperLib.My.Resources.Resources.browse
        Me.btnBrowseFile.Location = New System.Drawing.Point(547, 11)
        Me.btnBrowseFile.Margin = New System.Windows.Forms.Padding(4)
        Me.btnBrowseFile.Name = "btnBrowseFile"
        Me.btnBrowseFile.Size = New System.Drawing.Size(32, 27)
        Me.btnBrowseFile.TabIndex = 65
        Me.btnBrowseFile.UseVisualStyleBackColor = True
        '
        'tbWindFilename
        '
        Me.tbWindFilename.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbWindFilename.Location = New System.Drawing.Point(148, 13)
        Me.tbWindFilename.Margin = New System.Windows.Forms.Padding(4)
        Me.tbWindFilename.Name = "tbWindFilename"
        Me.tbWindFilename.ReadOnly = True
        Me.tbWindFilename.Size = New System.Drawing.Size(391, 22)
        Me.tbWindFilename.TabIndex = 64
        '
        'rbNCFFile
        '
        Me.rbNCFFile.AutoSize = True
        Me.rbNCFFile.Location = New System.Drawing.Point(12, 12)
        Me.rbNCFFile.Name = "rbNCFFile"
        Me.rbNCFFile.Size = New System.Drawing.Size(107, 21)
        Me.rbNCFFile.TabIndex = 66
        Me.rbNCFFile.TabStop = True
        Me.rbNCFFile.Text = "Wind Raster"
        Me.rbNCFFile.UseVisualStyleBackColor = True
        '
        'rbConstVecField
        '
        Me.rbConstVecField.AutoSize = True
        Me.rbConstVecField.Location = New System.Drawing.Point(12, 191)
        Me.rbConstVecField.Name = "rbConstVecField"
        Me.rbConstVecField.Size = New System.Drawing.Size(164, 21)
        Me.rbConstVecField.TabIndex = 67
        Me.rbConstVecField.TabStop = True
        Me.rbConstVecField.Text = "Constant Vector Field"
        Me.rbConstVecField.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(205, 194)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(30, 17)
        Me.Label1.TabIndex = 68
        Me.Label1.Text = "VX:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(300, 194)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(30, 17)
        Me.Label2.TabIndex = 69
        Me.Label2.Text = "VY:"
        '
        'tbVX
        '
        Me.tbVX.Location = New System.Drawing.Point(238, 192)
        Me.tbVX.Name = "tbVX"
        Me.tbVX.Size = New System.Drawing.Size(53, 22)
        Me.tbVX.TabIndex = 70
        Me.tbVX.Text = "0"
        '
        'tbVY
        '
        Me.tbVY.Location = New System.Drawing.Point(333, 192)
        Me.tbVY.Name = "tbVY"
        Me.tbVY.Size = New System.Drawing.Size(53, 22)
        Me.tbVY.TabIndex = 71
        Me.tbVY.Text = "0"
        '
        'lblXYUnits
        '
        Me.lblXYUnits.AutoSize = True
        Me.lblXYUnits.Location = New System.Drawing.Point(392, 193)
        Me.lblXYUnits.Name = "lblXYUnits"
        Me.lblXYUnits.Size = New System.Drawing.Size(63, 17)
        Me.lblXYUnits.TabIndex = 72
        Me.lblXYUnits.Text = "(Units/S)"
        '
        'tbLayerName
        '
        Me.tbLayerName.Location = New System.Drawing.Point(182, 247)
        Me.tbLayerName.Name = "tbLayerName"
        Me.tbLayerName.Size = New System.Drawing.Size(213, 22)
        Me.tbLayerName.TabIndex = 73
        Me.tbLayerName.Text = "Wind Field"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(87, 250)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(89, 17)
        Me.Label4.TabIndex = 74
        Me.Label4.Text = "Layer Name:"
        '
        'AddWindDataset
        '
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(RASMapper))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(592, 280)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.tbLayerName)
        Me.Controls.Add(Me.lblXYUnits)
        Me.Controls.Add(Me.tbVY)
        Me.Controls.Add(Me.tbVX)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.rbConstVecField)
        Me.Controls.Add(Me.rbNCFFile)
        Me.Controls.Add(Me.btnBrowseFile)
        Me.Controls.Add(Me.tbWindFilename)
        Me.Controls.Add(Me.lblA)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.lblDirectionDescription)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.cbDirectionSubDatasets)
        Me.Controls.Add(Me.lblSpeedDescription)
        Me.Controls.Add(Me.cbSpeedSubDatasets)
        Me.Name = "AddWindDataset"
        Me.Text = "Create New Wind Layer"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblSpeedDescription As Label
    Friend WithEvents cbSpeedSubDatasets As ComboBox
    Friend WithEvents lblDirectionDescription As Label
    Friend WithEvents btnCancel As Button
    Friend WithEvents btnOK As Button
    Friend WithEvents cbDirectionSubDatasets As ComboBox
    Friend WithEvents Label3 As Label
    Friend WithEvents lblA As Label
    Friend WithEvents btnBrowseFile As Button
    Friend WithEvents tbWindFilename As TextBox
    Friend WithEvents rbNCFFile As RadioButton
    Friend WithEvents rbConstVecField As RadioButton
    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents tbVX As TextBox
    Friend WithEvents tbVY As TextBox
    Friend WithEvents lblXYUnits As Label
    Friend WithEvents tbLayerName As TextBox
    Friend WithEvents Label4 As Label
End Class
