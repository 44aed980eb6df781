<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class RasterCalculator_Help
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
        Me.rtfHelp = New System.Windows.Forms.RichTextBox()
        Me.panelButtons = New System.Windows.Forms.Panel()
        Me.btnSaveLoad = New System.Windows.Forms.Button()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.btnCompareWSE = New System.Windows.Forms.Button()
        Me.btnDeltaWSE = New System.Windows.Forms.Button()
        Me.btnHazard = New System.Windows.Forms.Button()
        Me.btnLogic = New System.Windows.Forms.Button()
        Me.btnAdd = New System.Windows.Forms.Button()
        Me.btnMath = New System.Windows.Forms.Button()
        Me.btnIfThenElse = New System.Windows.Forms.Button()
        Me.btnNoData = New System.Windows.Forms.Button()
        Me.btnOverview = New System.Windows.Forms.Button()
        Me.panelButtons.SuspendLayout()
        Me.SuspendLayout()
        '
        'rtfHelp
        '
        Me.rtfHelp.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.rtfHelp.BackColor = System.Drawing.SystemColors.Window
        Me.rtfHelp.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.rtfHelp.Cursor = System.Windows.Forms.Cursors.Default
        Me.rtfHelp.Font = New System.Drawing.Font("Consolas", 7.8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rtfHelp.Location = New System.Drawing.Point(207, 0)
        Me.rtfHelp.Margin = New System.Windows.Forms.Padding(4)
        Me.rtfHelp.Name = "rtfHelp"
        Me.rtfHelp.ReadOnly = True
        Me.rtfHelp.Size = New System.Drawing.Size(647, 450)
        Me.rtfHelp.TabIndex = 6
        Me.rtfHelp.Text = ""
        '
        'panelButtons
        '
        Me.panelButtons.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.panelButtons.BackColor = System.Drawing.Color.White
        Me.panelButtons.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.panelButtons.Controls.Add(Me.btnSaveLoad)
        Me.panelButtons.Controls.Add(Me.Label3)
        Me.panelButtons.Controls.Add(Me.btnCompareWSE)
        Me.panelButtons.Controls.Add(Me.btnDeltaWSE)
        Me.panelButtons.Controls.Add(Me.btnHazard)
        Me.panelButtons.Controls.Add(Me.btnLogic)
        Me.panelButtons.Controls.Add(Me.btnAdd)
        Me.panelButtons.Controls.Add(Me.btnMath)
        Me.panelButtons.Controls.Add(Me.btnIfThenElse)
        Me.panelButtons.Controls.Add(Me.btnNoData)
        Me.panelButtons.Controls.Add(Me.btnOverview)
        Me.panelButtons.Location = New System.Drawing.Point(2, 0)
        Me.panelButtons.Margin = New System.Windows.Forms.Padding(4)
        Me.panelButtons.Name = "panelButtons"
        Me.panelButtons.Size = New System.Drawing.Size(199, 450)
        Me.panelButtons.TabIndex = 7
        '
        'btnSaveLoad
        '
        Me.btnSaveLoad.FlatAppearance.BorderColor = System.Drawing.Color.White
        Me.btnSaveLoad.FlatAppearance.BorderSize = 0
        Me.btnSaveLoad.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.btnSaveLoad.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnSaveLoad.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSaveLoad.Location = New System.Drawing.Point(0, 206)
        Me.btnSaveLoad.Margin = New System.Windows.Forms.Padding(4)
        Me.btnSaveLoad.Name = "btnSaveLoad"
        Me.btnSaveLoad.Size = New System.Drawing.Size(197, 34)
        Me.btnSaveLoad.TabIndex = 16
        Me.btnSaveLoad.Text = "  Save, Load"
        Me.btnSaveLoad.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnSaveLoad.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.Label3.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Label3.Location = New System.Drawing.Point(-2, 254)
        Me.Label3.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(197, 4)
        Me.Label3.TabIndex = 14
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'btnCompareWSE
        '
        Me.btnCompareWSE.FlatAppearance.BorderColor = System.Drawing.Color.White
        Me.btnCompareWSE.FlatAppearance.BorderSize = 0
        Me.btnCompareWSE.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.btnCompareWSE.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnCompareWSE.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCompareWSE.Location = New System.Drawing.Point(0, 271)
        Me.btnCompareWSE.Margin = New System.Windows.Forms.Padding(4)
        Me.btnCompareWSE.Name = "btnCompareWSE"
        Me.btnCompareWSE.Size = New System.Drawing.Size(197, 34)
        Me.btnCompareWSE.TabIndex = 13
        Me.btnCompareWSE.Text = "  Compare WSE Example"
        Me.btnCompareWSE.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnCompareWSE.UseVisualStyleBackColor = True
        '
        'btnDeltaWSE
        '
        Me.btnDeltaWSE.FlatAppearance.BorderColor = System.Drawing.Color.White
        Me.btnDeltaWSE.FlatAppearance.BorderSize = 0
        Me.btnDeltaWSE.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.btnDeltaWSE.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnDeltaWSE.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnDeltaWSE.Location = New System.Drawing.Point(0, 341)
        Me.btnDeltaWSE.Margin = New System.Windows.Forms.Padding(4)
        Me.btnDeltaWSE.Name = "btnDeltaWSE"
        Me.btnDeltaWSE.Size = New System.Drawing.Size(197, 34)
        Me.btnDeltaWSE.TabIndex = 12
        Me.btnDeltaWSE.Text = "  Delta WSE Example"
        Me.btnDeltaWSE.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnDeltaWSE.UseVisualStyleBackColor = True
        '
        'btnHazard
        '
        Me.btnHazard.FlatAppearance.BorderColor = System.Drawing.Color.White
        Me.btnHazard.FlatAppearance.BorderSize = 0
        Me.btnHazard.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.btnHazard.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnHazard.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnHazard.Location = New System.Drawing.Point(0, 306)
        Me.btnHazard.Margin = New System.Windows.Forms.Padding(4)
        Me.btnHazard.Name = "btnHazard"
        Me.btnHazard.Size = New System.Drawing.Size(197, 34)
        Me.btnHazard.TabIndex = 11
        Me.btnHazard.Text = "  Hazard Example"
        Me.btnHazard.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnHazard.UseVisualStyleBackColor = True
        '
        'btnLogic
        '
        Me.btnLogic.FlatAppearance.BorderColor = System.Drawing.Color.White
        Me.btnLogic.FlatAppearance.BorderSize = 0
        Me.btnLogic.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.btnLogic.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnLogic.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnLogic.Location = New System.Drawing.Point(0, 136)
        Me.btnLogic.Margin = New System.Windows.Forms.Padding(4)
        Me.btnLogic.Name = "btnLogic"
        Me.btnLogic.Size = New System.Drawing.Size(197, 34)
        Me.btnLogic.TabIndex = 10
        Me.btnLogic.Text = "  Logical Operators"
        Me.btnLogic.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnLogic.UseVisualStyleBackColor = True
        '
        'btnAdd
        '
        Me.btnAdd.FlatAppearance.BorderColor = System.Drawing.Color.White
        Me.btnAdd.FlatAppearance.BorderSize = 0
        Me.btnAdd.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.btnAdd.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnAdd.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnAdd.Location = New System.Drawing.Point(0, 34)
        Me.btnAdd.Margin = New System.Windows.Forms.Padding(4)
        Me.btnAdd.Name = "btnAdd"
        Me.btnAdd.Size = New System.Drawing.Size(197, 34)
        Me.btnAdd.TabIndex = 9
        Me.btnAdd.Text = "  + , - , * ,  /"
        Me.btnAdd.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnAdd.UseVisualStyleBackColor = True
        '
        'btnMath
        '
        Me.btnMath.FlatAppearance.BorderColor = System.Drawing.Color.White
        Me.btnMath.FlatAppearance.BorderSize = 0
        Me.btnMath.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.btnMath.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnMath.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnMath.Location = New System.Drawing.Point(0, 102)
        Me.btnMath.Margin = New System.Windows.Forms.Padding(4)
        Me.btnMath.Name = "btnMath"
        Me.btnMath.Size = New System.Drawing.Size(197, 34)
        Me.btnMath.TabIndex = 8
        Me.btnMath.Text = "  Math Functions"
        Me.btnMath.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnMath.UseVisualStyleBackColor = True
        '
        'btnIfThenElse
        '
        Me.btnIfThenElse.FlatAppearance.BorderColor = System.Drawing.Color.White
        Me.btnIfThenElse.FlatAppearance.BorderSize = 0
        Me.btnIfThenElse.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.btnIfThenElse.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnIfThenElse.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnIfThenElse.Location = New System.Drawing.Point(0, 68)
        Me.btnIfThenElse.Margin = New System.Windows.Forms.Padding(4)
        Me.btnIfThenElse.Name = "btnIfThenElse"
        Me.btnIfThenElse.Size = New System.Drawing.Size(197, 34)
        Me.btnIfThenElse.TabIndex = 7
        Me.btnIfThenElse.Text = "  If ... Then ... Else"
        Me.btnIfThenElse.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnIfThenElse.UseVisualStyleBackColor = True
        '
        'btnNoData
        '
        Me.btnNoData.FlatAppearance.BorderColor = System.Drawing.Color.White
        Me.btnNoData.FlatAppearance.BorderSize = 0
        Me.btnNoData.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.btnNoData.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnNoData.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnNoData.Location = New System.Drawing.Point(0, 171)
        Me.btnNoData.Margin = New System.Windows.Forms.Padding(4)
        Me.btnNoData.Name = "btnNoData"
        Me.btnNoData.Size = New System.Drawing.Size(197, 34)
        Me.btnNoData.TabIndex = 4
        Me.btnNoData.Text = "  NoData"
        Me.btnNoData.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnNoData.UseVisualStyleBackColor = True
        '
        'btnOverview
        '
        Me.btnOverview.FlatAppearance.BorderColor = System.Drawing.Color.White
        Me.btnOverview.FlatAppearance.BorderSize = 0
        Me.btnOverview.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.btnOverview.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnOverview.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.8!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnOverview.Location = New System.Drawing.Point(0, -1)
        Me.btnOverview.Margin = New System.Windows.Forms.Padding(4)
        Me.btnOverview.Name = "btnOverview"
        Me.btnOverview.Size = New System.Drawing.Size(197, 34)
        Me.btnOverview.TabIndex = 3
        Me.btnOverview.Text = "  Overview"
        Me.btnOverview.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnOverview.UseVisualStyleBackColor = True
        '
        'RasterCalculator_Help
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(854, 450)
        Me.Controls.Add(Me.panelButtons)
        Me.Controls.Add(Me.rtfHelp)
        Me.Name = "RasterCalculator_Help"
        Me.ShowIcon = False
        Me.Text = "RASter Calculator Help"
        Me.panelButtons.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents rtfHelp As System.Windows.Forms.RichTextBox
    Friend WithEvents panelButtons As System.Windows.Forms.Panel
    Friend WithEvents btnAdd As System.Windows.Forms.Button
    Friend WithEvents btnMath As System.Windows.Forms.Button
    Friend WithEvents btnIfThenElse As System.Windows.Forms.Button
    Friend WithEvents btnNoData As System.Windows.Forms.Button
    Friend WithEvents btnOverview As System.Windows.Forms.Button
    Friend WithEvents btnLogic As System.Windows.Forms.Button
    Friend WithEvents btnHazard As System.Windows.Forms.Button
    Friend WithEvents btnDeltaWSE As System.Windows.Forms.Button
    Friend WithEvents btnCompareWSE As System.Windows.Forms.Button
    Friend WithEvents Label3 As Label
    Friend WithEvents btnSaveLoad As Button
End Class
