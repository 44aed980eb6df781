<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class RTFMessages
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
        Me.rtb = New System.Windows.Forms.RichTextBox()
        Me.lblResultsFile = New System.Windows.Forms.Label()
        Me.lstFiles = New System.Windows.Forms.ListBox()
        Me.SuspendLayout()
        '
        'rtb
        '
        Me.rtb.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.rtb.Location = New System.Drawing.Point(285, 25)
        Me.rtb.Name = "rtb"
        Me.rtb.Size = New System.Drawing.Size(762, 483)
        Me.rtb.TabIndex = 0
        Me.rtb.Text = ""
        '
        'lblResultsFile
        '
        Me.lblResultsFile.AutoSize = True
        Me.lblResultsFile.Location = New System.Drawing.Point(12, 9)
        Me.lblResultsFile.Name = "lblResultsFile"
        Me.lblResultsFile.Size = New System.Drawing.Size(66, 13)
        Me.lblResultsFile.TabIndex = 1
        Me.lblResultsFile.Text = "Results Files"
        '
        'lstFiles
        '
        Me.lstFiles.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lstFiles.FormattingEnabled = True
        Me.lstFiles.IntegralHeight = False
        Me.lstFiles.Location = New System.Drawing.Point(12, 25)
        Me.lstFiles.Name = "lstFiles"
        Me.lstFiles.Size = New System.Drawing.Size(267, 483)
        Me.lstFiles.TabIndex = 2
        '
        'RTFMessages
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1059, 520)
        Me.Controls.Add(Me.lstFiles)
        Me.Controls.Add(Me.lblResultsFile)
        Me.Controls.Add(Me.rtb)
        Me.Name = "RTFMessages"
        Me.Text = "RTFMessages"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents rtb As System.Windows.Forms.RichTextBox
    Friend WithEvents lblResultsFile As System.Windows.Forms.Label
    Friend WithEvents lstFiles As System.Windows.Forms.ListBox
End Class
