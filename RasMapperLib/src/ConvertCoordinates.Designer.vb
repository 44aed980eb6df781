<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ConvertCoordinates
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
        Me.dgvFrom = New System.Windows.Forms.DataGridView()
        Me.dgvTo = New System.Windows.Forms.DataGridView()
        Me.lblFromSRSLabel = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtFromBrowse = New System.Windows.Forms.Button()
        Me.txtFromContents = New System.Windows.Forms.TextBox()
        Me.txtFromFilename = New System.Windows.Forms.TextBox()
        Me.txtToContents = New System.Windows.Forms.TextBox()
        Me.txtToFilename = New System.Windows.Forms.TextBox()
        Me.txtToBrowse = New System.Windows.Forms.Button()
        Me.btnConvert = New System.Windows.Forms.Button()
        CType(Me.dgvFrom, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dgvTo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'dgvFrom
        '
        Me.dgvFrom.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.dgvFrom.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvFrom.Location = New System.Drawing.Point(13, 209)
        Me.dgvFrom.Margin = New System.Windows.Forms.Padding(4)
        Me.dgvFrom.Name = "dgvFrom"
        Me.dgvFrom.Size = New System.Drawing.Size(434, 432)
        Me.dgvFrom.TabIndex = 48
        '
        'dgvTo
        '
        Me.dgvTo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.dgvTo.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvTo.Location = New System.Drawing.Point(470, 209)
        Me.dgvTo.Margin = New System.Windows.Forms.Padding(4)
        Me.dgvTo.Name = "dgvTo"
        Me.dgvTo.Size = New System.Drawing.Size(432, 432)
        Me.dgvTo.TabIndex = 49
        '
        'lblFromSRSLabel
        '
        Me.lblFromSRSLabel.AutoSize = True
        Me.lblFromSRSLabel.Location = New System.Drawing.Point(12, 9)
        Me.lblFromSRSLabel.Name = "lblFromSRSLabel"
        Me.lblFromSRSLabel.Size = New System.Drawing.Size(76, 17)
        Me.lblFromSRSLabel.TabIndex = 50
        Me.lblFromSRSLabel.Text = "From SRS:"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(467, 9)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(76, 17)
        Me.Label3.TabIndex = 54
        Me.Label3.Text = "From SRS:"
        '
        'txtFromBrowse
        '
        Me.txtFromBrowse.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtFromBrowse.Image = My.Resources.Resources.browse
        Me.txtFromBrowse.Location = New System.Drawing.Point(420, 7)
        Me.txtFromBrowse.Margin = New System.Windows.Forms.Padding(4)
        Me.txtFromBrowse.Name = "txtFromBrowse"
        Me.txtFromBrowse.Size = New System.Drawing.Size(27, 27)
        Me.txtFromBrowse.TabIndex = 58
        Me.txtFromBrowse.UseVisualStyleBackColor = True
        '
        'txtFromContents
        '
        Me.txtFromContents.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.txtFromContents.Location = New System.Drawing.Point(13, 38)
        Me.txtFromContents.Margin = New System.Windows.Forms.Padding(4)
        Me.txtFromContents.Multiline = True
        Me.txtFromContents.Name = "txtFromContents"
        Me.txtFromContents.ReadOnly = True
        Me.txtFromContents.Size = New System.Drawing.Size(434, 187)
        Me.txtFromContents.TabIndex = 60
        '
        'txtFromFilename
        '
        Me.txtFromFilename.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtFromFilename.Location = New System.Drawing.Point(95, 10)
        Me.txtFromFilename.Margin = New System.Windows.Forms.Padding(4)
        Me.txtFromFilename.Name = "txtFromFilename"
        Me.txtFromFilename.Size = New System.Drawing.Size(318, 22)
        Me.txtFromFilename.TabIndex = 59
        '
        'txtToContents
        '
        Me.txtToContents.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.txtToContents.Location = New System.Drawing.Point(470, 38)
        Me.txtToContents.Margin = New System.Windows.Forms.Padding(4)
        Me.txtToContents.Multiline = True
        Me.txtToContents.Name = "txtToContents"
        Me.txtToContents.ReadOnly = True
        Me.txtToContents.Size = New System.Drawing.Size(434, 187)
        Me.txtToContents.TabIndex = 63
        '
        'txtToFilename
        '
        Me.txtToFilename.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtToFilename.Location = New System.Drawing.Point(552, 10)
        Me.txtToFilename.Margin = New System.Windows.Forms.Padding(4)
        Me.txtToFilename.Name = "txtToFilename"
        Me.txtToFilename.Size = New System.Drawing.Size(318, 22)
        Me.txtToFilename.TabIndex = 62
        '
        'txtToBrowse
        '
        Me.txtToBrowse.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtToBrowse.Image = My.Resources.Resources.browse
        Me.txtToBrowse.Location = New System.Drawing.Point(878, 7)
        Me.txtToBrowse.Margin = New System.Windows.Forms.Padding(4)
        Me.txtToBrowse.Name = "txtToBrowse"
        Me.txtToBrowse.Size = New System.Drawing.Size(26, 27)
        Me.txtToBrowse.TabIndex = 61
        Me.txtToBrowse.UseVisualStyleBackColor = True
        '
        'btnConvert
        '
        Me.btnConvert.Location = New System.Drawing.Point(429, 355)
        Me.btnConvert.Name = "btnConvert"
        Me.btnConvert.Size = New System.Drawing.Size(55, 30)
        Me.btnConvert.TabIndex = 64
        Me.btnConvert.Text = ">"
        Me.btnConvert.UseVisualStyleBackColor = True
        '
        'ConvertCoordinates
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(909, 654)
        Me.Controls.Add(Me.btnConvert)
        Me.Controls.Add(Me.txtToContents)
        Me.Controls.Add(Me.txtToFilename)
        Me.Controls.Add(Me.txtToBrowse)
        Me.Controls.Add(Me.txtFromContents)
        Me.Controls.Add(Me.txtFromFilename)
        Me.Controls.Add(Me.txtFromBrowse)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.lblFromSRSLabel)
        Me.Controls.Add(Me.dgvTo)
        Me.Controls.Add(Me.dgvFrom)
        Me.Name = "ConvertCoordinates"
        Me.Text = "ConvertCoordinates"
        CType(Me.dgvFrom, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dgvTo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents dgvFrom As DataGridView
    Friend WithEvents dgvTo As DataGridView
    Friend WithEvents lblFromSRSLabel As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents txtFromBrowse As Button
    Friend WithEvents txtFromContents As TextBox
    Friend WithEvents txtFromFilename As TextBox
    Friend WithEvents txtToContents As TextBox
    Friend WithEvents txtToFilename As TextBox
    Friend WithEvents txtToBrowse As Button
    Friend WithEvents btnConvert As Button
End Class
