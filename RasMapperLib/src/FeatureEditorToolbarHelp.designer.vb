<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FeatureEditorToolbarHelp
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
        Me.toolStripHelp = New System.Windows.Forms.ToolStrip()
        Me.tsbAddNew = New System.Windows.Forms.ToolStripButton()
        Me.tsbEdit = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.tsbUndo = New System.Windows.Forms.ToolStripButton()
        Me.tsbRedo = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.tsbPlot = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.tsbTools = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.tsbRASCompute = New System.Windows.Forms.ToolStripButton()
        Me.rtfHelp = New System.Windows.Forms.RichTextBox()
        Me.toolStripHelp.SuspendLayout()
        Me.SuspendLayout()
        '
        'toolStripHelp
        '
        Me.toolStripHelp.Dock = System.Windows.Forms.DockStyle.None
        Me.toolStripHelp.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.toolStripHelp.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsbAddNew, Me.tsbEdit, Me.ToolStripSeparator3, Me.tsbUndo, Me.tsbRedo, Me.ToolStripSeparator2, Me.tsbPlot, Me.ToolStripSeparator4, Me.tsbTools, Me.ToolStripSeparator1, Me.tsbRASCompute})
        Me.toolStripHelp.Location = New System.Drawing.Point(4, 9)
        Me.toolStripHelp.Name = "toolStripHelp"
        Me.toolStripHelp.Size = New System.Drawing.Size(321, 25)
        Me.toolStripHelp.TabIndex = 6
        Me.toolStripHelp.Text = "toolStripEdit"
        '
        'tsbAddNew
        '
        Me.tsbAddNew.CheckOnClick = True
        Me.tsbAddNew.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsbAddNew.Image = My.Resources.Resources.Edit_AddNew
        Me.tsbAddNew.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbAddNew.Name = "tsbAddNew"
        Me.tsbAddNew.Size = New System.Drawing.Size(23, 22)
        Me.tsbAddNew.Tag = "Add New"
        Me.tsbAddNew.Text = "Add New Feature"
        '
        'tsbEdit
        '
        Me.tsbEdit.CheckOnClick = True
        Me.tsbEdit.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsbEdit.Image = My.Resources.Resources.Edit_editFeature
        Me.tsbEdit.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbEdit.Name = "tsbEdit"
        Me.tsbEdit.Size = New System.Drawing.Size(23, 22)
        Me.tsbEdit.Tag = "Edit"
        Me.tsbEdit.Text = "Edit Feature"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(6, 25)
        '
        'tsbUndo
        '
        Me.tsbUndo.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsbUndo.Image = My.Resources.Resources.edit_undo
        Me.tsbUndo.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbUndo.Name = "tsbUndo"
        Me.tsbUndo.Size = New System.Drawing.Size(23, 22)
        Me.tsbUndo.Tag = "Undo"
        Me.tsbUndo.Text = "Undo"
        '
        'tsbRedo
        '
        Me.tsbRedo.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsbRedo.Image = My.Resources.Resources.edit_redo
        Me.tsbRedo.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbRedo.Name = "tsbRedo"
        Me.tsbRedo.Size = New System.Drawing.Size(23, 22)
        Me.tsbRedo.Tag = "Redo"
        Me.tsbRedo.Text = "Redo"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(6, 25)
        '
        'tsbPlot
        '
        Me.tsbPlot.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsbPlot.Image = My.Resources.Resources.edit_plotXS
        Me.tsbPlot.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbPlot.Name = "tsbPlot"
        Me.tsbPlot.Size = New System.Drawing.Size(23, 22)
        Me.tsbPlot.Tag = "Plot"
        Me.tsbPlot.Text = "Plot Terrain Profile"
        Me.tsbPlot.ToolTipText = "Plot Terrain Profile"
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(6, 25)
        '
        'tsbTools
        '
        Me.tsbTools.Image = My.Resources.Resources.Toolbox_16x
        Me.tsbTools.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.tsbTools.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.tsbTools.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbTools.Name = "tsbTools"
        Me.tsbTools.Size = New System.Drawing.Size(55, 22)
        Me.tsbTools.Text = "Tools"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(6, 25)
        '
        'tsbRASCompute
        '
        Me.tsbRASCompute.Image = My.Resources.Resources.Process_16x
        Me.tsbRASCompute.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.tsbRASCompute.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.tsbRASCompute.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbRASCompute.Name = "tsbRASCompute"
        Me.tsbRASCompute.Size = New System.Drawing.Size(93, 22)
        Me.tsbRASCompute.Text = "RAS Options"
        '
        'rtfHelp
        '
        Me.rtfHelp.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.rtfHelp.BackColor = System.Drawing.SystemColors.Control
        Me.rtfHelp.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.rtfHelp.Cursor = System.Windows.Forms.Cursors.Default
        Me.rtfHelp.Location = New System.Drawing.Point(4, 41)
        Me.rtfHelp.Name = "rtfHelp"
        Me.rtfHelp.ReadOnly = True
        Me.rtfHelp.Size = New System.Drawing.Size(477, 276)
        Me.rtfHelp.TabIndex = 5
        Me.rtfHelp.Text = ""
        '
        'FeatureEditorToolbarHelp
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(484, 322)
        Me.Controls.Add(Me.toolStripHelp)
        Me.Controls.Add(Me.rtfHelp)
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(600, 600)
        Me.MinimumSize = New System.Drawing.Size(300, 200)
        Me.Name = "FeatureEditorToolbarHelp"
        Me.Text = "Editing Help"
        Me.TopMost = True
        Me.toolStripHelp.ResumeLayout(False)
        Me.toolStripHelp.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents toolStripHelp As System.Windows.Forms.ToolStrip
    Friend WithEvents tsbAddNew As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsbEdit As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsbUndo As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsbRedo As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsbPlot As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents rtfHelp As System.Windows.Forms.RichTextBox
    Friend WithEvents ToolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents tsbTools As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents tsbRASCompute As System.Windows.Forms.ToolStripButton
End Class
