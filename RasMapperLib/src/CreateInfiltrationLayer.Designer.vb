<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class CreateInfiltrationLayer
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(CreateInfiltrationLayer))
        Me.cbInfiltrationMethod = New System.Windows.Forms.ComboBox()
        Me.lblMethod = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cbLandCoverLayers = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cbSoilsLayers = New System.Windows.Forms.ComboBox()
        Me.lblSCSResetTime = New System.Windows.Forms.Label()
        Me.tbSCSResetTime = New System.Windows.Forms.TextBox()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnCreate = New System.Windows.Forms.Button()
        Me.lblLayerName = New System.Windows.Forms.Label()
        Me.tbFileName = New System.Windows.Forms.TextBox()
        Me.cmdBrowseFile = New System.Windows.Forms.Button()
        Me.lblProblem = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'cbInfiltrationMethod
        '
        Me.cbInfiltrationMethod.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbInfiltrationMethod.FormattingEnabled = True
        Me.cbInfiltrationMethod.Location = New System.Drawing.Point(130, 20)
        Me.cbInfiltrationMethod.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.cbInfiltrationMethod.Name = "cbInfiltrationMethod"
        Me.cbInfiltrationMethod.Size = New System.Drawing.Size(151, 21)
        Me.cbInfiltrationMethod.TabIndex = 0
        '
        'lblMethod
        '
        Me.lblMethod.AutoSize = True
        Me.lblMethod.Location = New System.Drawing.Point(9, 23)
        Me.lblMethod.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblMethod.Name = "lblMethod"
        Me.lblMethod.Size = New System.Drawing.Size(94, 13)
        Me.lblMethod.TabIndex = 1
        Me.lblMethod.Text = "Infiltration Method:"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(8, 60)
        Me.Label1.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(94, 13)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Land Cover Layer:"
        '
        'cbLandCoverLayers
        '
        Me.cbLandCoverLayers.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbLandCoverLayers.FormattingEnabled = True
        Me.cbLandCoverLayers.Location = New System.Drawing.Point(130, 58)
        Me.cbLandCoverLayers.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.cbLandCoverLayers.Name = "cbLandCoverLayers"
        Me.cbLandCoverLayers.Size = New System.Drawing.Size(151, 21)
        Me.cbLandCoverLayers.TabIndex = 3
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(310, 60)
        Me.Label2.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(61, 13)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "Soils Layer:"
        '
        'cbSoilsLayers
        '
        Me.cbSoilsLayers.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbSoilsLayers.FormattingEnabled = True
        Me.cbSoilsLayers.Location = New System.Drawing.Point(476, 58)
        Me.cbSoilsLayers.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.cbSoilsLayers.Name = "cbSoilsLayers"
        Me.cbSoilsLayers.Size = New System.Drawing.Size(151, 21)
        Me.cbSoilsLayers.TabIndex = 5
        '
        'lblSCSResetTime
        '
        Me.lblSCSResetTime.AutoSize = True
        Me.lblSCSResetTime.Location = New System.Drawing.Point(10, 91)
        Me.lblSCSResetTime.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblSCSResetTime.Name = "lblSCSResetTime"
        Me.lblSCSResetTime.Size = New System.Drawing.Size(361, 13)
        Me.lblSCSResetTime.TabIndex = 7
        Me.lblSCSResetTime.Text = "Time between rainfall events to reestablish initial loss and soil moisture (hrs):"
        Me.lblSCSResetTime.Visible = False
        '
        'tbSCSResetTime
        '
        Me.tbSCSResetTime.Location = New System.Drawing.Point(414, 89)
        Me.tbSCSResetTime.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.tbSCSResetTime.Name = "tbSCSResetTime"
        Me.tbSCSResetTime.Size = New System.Drawing.Size(46, 20)
        Me.tbSCSResetTime.TabIndex = 9
        Me.tbSCSResetTime.Visible = False
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(552, 162)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 61
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnCreate
        '
        Me.btnCreate.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCreate.Location = New System.Drawing.Point(470, 162)
        Me.btnCreate.Name = "btnCreate"
        Me.btnCreate.Size = New System.Drawing.Size(75, 23)
        Me.btnCreate.TabIndex = 60
        Me.btnCreate.Text = "Create"
        '
        'lblLayerName
        '
        Me.lblLayerName.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblLayerName.AutoSize = True
        Me.lblLayerName.Location = New System.Drawing.Point(10, 136)
        Me.lblLayerName.Name = "lblLayerName"
        Me.lblLayerName.Size = New System.Drawing.Size(115, 13)
        Me.lblLayerName.TabIndex = 62
        Me.lblLayerName.Text = "Infiltration Layer Name:"
        '
        'tbFileName
        '
        Me.tbFileName.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbFileName.Location = New System.Drawing.Point(130, 134)
        Me.tbFileName.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.tbFileName.Name = "tbFileName"
        Me.tbFileName.ReadOnly = True
        Me.tbFileName.Size = New System.Drawing.Size(467, 20)
        Me.tbFileName.TabIndex = 63
        '
        'cmdBrowseFile
        '
        Me.cmdBrowseFile.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdBrowseFile.Image = CType(resources.GetObject("cmdBrowseFile.Image"), System.Drawing.Image)
        Me.cmdBrowseFile.Location = New System.Drawing.Point(602, 132)
        Me.cmdBrowseFile.Name = "cmdBrowseFile"
        Me.cmdBrowseFile.Size = New System.Drawing.Size(24, 22)
        Me.cmdBrowseFile.TabIndex = 64
        Me.cmdBrowseFile.UseVisualStyleBackColor = True
        '
        'lblProblem
        '
        Me.lblProblem.AutoSize = True
        Me.lblProblem.Location = New System.Drawing.Point(12, 114)
        Me.lblProblem.Name = "lblProblem"
        Me.lblProblem.Size = New System.Drawing.Size(394, 13)
        Me.lblProblem.TabIndex = 66
        Me.lblProblem.Text = "Some layers cannot be selected at this time because they have invalid characters." &
    ""
        Me.lblProblem.Visible = False
        '
        'CreateInfiltrationLayer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(636, 195)
        Me.Controls.Add(Me.lblProblem)
        Me.Controls.Add(Me.cmdBrowseFile)
        Me.Controls.Add(Me.tbFileName)
        Me.Controls.Add(Me.lblLayerName)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnCreate)
        Me.Controls.Add(Me.tbSCSResetTime)
        Me.Controls.Add(Me.lblSCSResetTime)
        Me.Controls.Add(Me.cbSoilsLayers)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.cbLandCoverLayers)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.lblMethod)
        Me.Controls.Add(Me.cbInfiltrationMethod)
        Me.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.Name = "CreateInfiltrationLayer"
        Me.ShowIcon = False
        Me.Text = "Infiltration Layer"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents cbInfiltrationMethod As ComboBox
    Friend WithEvents lblMethod As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents cbLandCoverLayers As ComboBox
    Friend WithEvents Label2 As Label
    Friend WithEvents cbSoilsLayers As ComboBox
    Friend WithEvents lblSCSResetTime As Label
    Friend WithEvents tbSCSResetTime As TextBox
    Friend WithEvents btnCancel As Button
    Friend WithEvents btnCreate As Button
    Friend WithEvents lblLayerName As Label
    Friend WithEvents tbFileName As TextBox
    Friend WithEvents cmdBrowseFile As Button
    Friend WithEvents lblProblem As Label
End Class
