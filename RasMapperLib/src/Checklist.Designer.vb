<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Checklist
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
        Me.lbChecklist = New System.Windows.Forms.CheckedListBox()
        Me.SuspendLayout()
        '
        'lbChecklist
        '
        Me.lbChecklist.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbChecklist.CheckOnClick = True
        Me.lbChecklist.FormattingEnabled = True
        Me.lbChecklist.Location = New System.Drawing.Point(12, 12)
        Me.lbChecklist.Name = "lbChecklist"
        Me.lbChecklist.Size = New System.Drawing.Size(313, 378)
        Me.lbChecklist.TabIndex = 1
        '
        'Checklist
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(337, 411)
        Me.Controls.Add(Me.lbChecklist)
        Me.Name = "Checklist"
        Me.Text = "Checklist"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lbChecklist As CheckedListBox
End Class
