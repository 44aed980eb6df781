<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CreateLandCoverLayerPayloadColumns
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
        Me.cbPayload = New System.Windows.Forms.ComboBox()
        Me.lblPayLoad = New System.Windows.Forms.Label()
        Me.lblField = New System.Windows.Forms.Label()
        Me.cbFields = New System.Windows.Forms.ComboBox()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'cbPayload
        '
        Me.cbPayload.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbPayload.FormattingEnabled = True
        Me.cbPayload.Location = New System.Drawing.Point(101, 7)
        Me.cbPayload.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.cbPayload.Name = "cbPayload"
        Me.cbPayload.Size = New System.Drawing.Size(240, 24)
        Me.cbPayload.TabIndex = 0
        '
        'lblPayLoad
        '
        Me.lblPayLoad.AutoSize = True
        Me.lblPayLoad.Location = New System.Drawing.Point(5, 11)
        Me.lblPayLoad.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblPayLoad.Name = "lblPayLoad"
        Me.lblPayLoad.Size = New System.Drawing.Size(78, 17)
        Me.lblPayLoad.TabIndex = 1
        Me.lblPayLoad.Text = "Data Type:"
        '
        'lblField
        '
        Me.lblField.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.lblField.AutoSize = True
        Me.lblField.Location = New System.Drawing.Point(395, 11)
        Me.lblField.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblField.Name = "lblField"
        Me.lblField.Size = New System.Drawing.Size(42, 17)
        Me.lblField.TabIndex = 2
        Me.lblField.Text = "Field:"
        '
        'cbFields
        '
        Me.cbFields.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.cbFields.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbFields.FormattingEnabled = True
        Me.cbFields.Location = New System.Drawing.Point(446, 7)
        Me.cbFields.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.cbFields.Name = "cbFields"
        Me.cbFields.Size = New System.Drawing.Size(240, 24)
        Me.cbFields.TabIndex = 3
        '
        'btnOK
        '
        Me.btnOK.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.btnOK.Location = New System.Drawing.Point(729, 5)
        Me.btnOK.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(100, 28)
        Me.btnOK.TabIndex = 4
        Me.btnOK.Text = "Add"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnClose
        '
        Me.btnClose.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.btnClose.Location = New System.Drawing.Point(837, 5)
        Me.btnClose.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(100, 28)
        Me.btnClose.TabIndex = 5
        Me.btnClose.Text = "Close"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'CreateLandCoverLayerPayloadColumns
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(943, 42)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.cbFields)
        Me.Controls.Add(Me.lblField)
        Me.Controls.Add(Me.lblPayLoad)
        Me.Controls.Add(Me.cbPayload)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "CreateLandCoverLayerPayloadColumns"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Select Data to Import"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cbPayload As System.Windows.Forms.ComboBox
    Friend WithEvents lblField As System.Windows.Forms.Label
    Friend WithEvents cbFields As System.Windows.Forms.ComboBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents lblPayLoad As System.Windows.Forms.Label
End Class
