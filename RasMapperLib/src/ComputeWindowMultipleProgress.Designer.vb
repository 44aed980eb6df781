<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ComputeWindowMultipleProgress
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ComputeWindowMultipleProgress))
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.lblOverall = New System.Windows.Forms.Label()
        Me.lblSeparator = New System.Windows.Forms.Label()
        Me.btnExpander = New System.Windows.Forms.Button()
        Me.panelSubTasks = New System.Windows.Forms.Panel()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.progBar = New RasMapperLib.ProgressBarText()
        Me.lblCount = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.Location = New System.Drawing.Point(275, 26)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(56, 24)
        Me.btnCancel.TabIndex = 3
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'lblOverall
        '
        Me.lblOverall.AutoSize = True
        Me.lblOverall.Location = New System.Drawing.Point(12, 9)
        Me.lblOverall.Name = "lblOverall"
        Me.lblOverall.Size = New System.Drawing.Size(46, 13)
        Me.lblOverall.TabIndex = 4
        Me.lblOverall.Text = "All Items"
        '
        'lblSeparator
        '
        Me.lblSeparator.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblSeparator.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblSeparator.Location = New System.Drawing.Point(5, 67)
        Me.lblSeparator.Name = "lblSeparator"
        Me.lblSeparator.Size = New System.Drawing.Size(303, 2)
        Me.lblSeparator.TabIndex = 5
        '
        'btnExpander
        '
        Me.btnExpander.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnExpander.Image = CType(resources.GetObject("btnExpander.Image"), System.Drawing.Image)
        Me.btnExpander.Location = New System.Drawing.Point(310, 56)
        Me.btnExpander.Name = "btnExpander"
        Me.btnExpander.Size = New System.Drawing.Size(23, 23)
        Me.btnExpander.TabIndex = 6
        Me.ToolTip1.SetToolTip(Me.btnExpander, "Show/Hide individual progress")
        Me.btnExpander.UseVisualStyleBackColor = True
        '
        'panelSubTasks
        '
        Me.panelSubTasks.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.panelSubTasks.AutoScroll = True
        Me.panelSubTasks.Location = New System.Drawing.Point(0, 84)
        Me.panelSubTasks.Name = "panelSubTasks"
        Me.panelSubTasks.Size = New System.Drawing.Size(333, 197)
        Me.panelSubTasks.TabIndex = 7
        '
        'progBar
        '
        Me.progBar.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.progBar.Location = New System.Drawing.Point(15, 27)
        Me.progBar.Name = "progBar"
        Me.progBar.Size = New System.Drawing.Size(255, 23)
        Me.progBar.Status = Nothing
        Me.progBar.TabIndex = 2
        '
        'lblCount
        '
        Me.lblCount.AutoSize = True
        Me.lblCount.Location = New System.Drawing.Point(64, 9)
        Me.lblCount.Name = "lblCount"
        Me.lblCount.Size = New System.Drawing.Size(47, 13)
        Me.lblCount.TabIndex = 8
        Me.lblCount.Text = "( Count )"
        '
        'ComputeWindowMultipleProgress
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(340, 281)
        Me.ControlBox = False
        Me.Controls.Add(Me.lblCount)
        Me.Controls.Add(Me.panelSubTasks)
        Me.Controls.Add(Me.btnExpander)
        Me.Controls.Add(Me.lblSeparator)
        Me.Controls.Add(Me.lblOverall)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.progBar)
        Me.Name = "ComputeWindowMultipleProgress"
        Me.Text = "ComputeWindowMultipleProgress"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents progBar As ProgressBarText
    Friend WithEvents lblOverall As System.Windows.Forms.Label
    Friend WithEvents lblSeparator As System.Windows.Forms.Label
    Friend WithEvents btnExpander As System.Windows.Forms.Button
    Friend WithEvents panelSubTasks As System.Windows.Forms.Panel
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents lblCount As System.Windows.Forms.Label
End Class
