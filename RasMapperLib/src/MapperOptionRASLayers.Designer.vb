<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MapperOptionRASLayers
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.lblGeneral = New System.Windows.Forms.Label()
        Me.btnRiver = New System.Windows.Forms.Button()
        Me.lblRiver = New System.Windows.Forms.Label()
        Me.btnXS = New System.Windows.Forms.Button()
        Me.lblXS = New System.Windows.Forms.Label()
        Me.btnBanklines = New System.Windows.Forms.Button()
        Me.lblBankLines = New System.Windows.Forms.Label()
        Me.btnFlowLines = New System.Windows.Forms.Button()
        Me.lblFlowLines = New System.Windows.Forms.Label()
        Me.btnJunctions = New System.Windows.Forms.Button()
        Me.lblJunctions = New System.Windows.Forms.Label()
        Me.btnSA = New System.Windows.Forms.Button()
        Me.lblSA = New System.Windows.Forms.Label()
        Me.btnRiverStations = New System.Windows.Forms.Button()
        Me.lblRiverStations = New System.Windows.Forms.Label()
        Me.btnDefaults = New System.Windows.Forms.Button()
        Me.btn2DPoints = New System.Windows.Forms.Button()
        Me.lbl2D = New System.Windows.Forms.Label()
        Me.btn2DLine = New System.Windows.Forms.Button()
        Me.btn2DFill = New System.Windows.Forms.Button()
        Me.btnLevees = New System.Windows.Forms.Button()
        Me.lblLevees = New System.Windows.Forms.Label()
        Me.btnStructures = New System.Windows.Forms.Button()
        Me.lblStructures = New System.Windows.Forms.Label()
        Me.btnErrorsFill = New System.Windows.Forms.Button()
        Me.btnErrorsLine = New System.Windows.Forms.Button()
        Me.btnErrorsPoints = New System.Windows.Forms.Button()
        Me.lblErrors = New System.Windows.Forms.Label()
        Me.btnBreaklines = New System.Windows.Forms.Button()
        Me.lblBreaklines = New System.Windows.Forms.Label()
        Me.btnBankStations = New System.Windows.Forms.Button()
        Me.lblBankStations = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'lblGeneral
        '
        Me.lblGeneral.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblGeneral.BackColor = System.Drawing.Color.Lavender
        Me.lblGeneral.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblGeneral.ForeColor = System.Drawing.Color.DimGray
        Me.lblGeneral.Location = New System.Drawing.Point(3, 9)
        Me.lblGeneral.Name = "lblGeneral"
        Me.lblGeneral.Size = New System.Drawing.Size(415, 24)
        Me.lblGeneral.TabIndex = 26
        Me.lblGeneral.Text = "RAS Layer Symbology"
        Me.lblGeneral.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btnRiver
        '
        Me.btnRiver.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnRiver.Location = New System.Drawing.Point(120, 43)
        Me.btnRiver.Name = "btnRiver"
        Me.btnRiver.Size = New System.Drawing.Size(50, 23)
        Me.btnRiver.TabIndex = 36
        Me.btnRiver.UseVisualStyleBackColor = False
        '
        'lblRiver
        '
        Me.lblRiver.AutoSize = True
        Me.lblRiver.Location = New System.Drawing.Point(20, 48)
        Me.lblRiver.Name = "lblRiver"
        Me.lblRiver.Size = New System.Drawing.Size(40, 13)
        Me.lblRiver.TabIndex = 35
        Me.lblRiver.Text = "Rivers:"
        '
        'btnXS
        '
        Me.btnXS.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnXS.Location = New System.Drawing.Point(120, 72)
        Me.btnXS.Name = "btnXS"
        Me.btnXS.Size = New System.Drawing.Size(50, 23)
        Me.btnXS.TabIndex = 38
        Me.btnXS.UseVisualStyleBackColor = False
        '
        'lblXS
        '
        Me.lblXS.AutoSize = True
        Me.lblXS.Location = New System.Drawing.Point(20, 77)
        Me.lblXS.Name = "lblXS"
        Me.lblXS.Size = New System.Drawing.Size(80, 13)
        Me.lblXS.TabIndex = 37
        Me.lblXS.Text = "Cross Sections:"
        '
        'btnBanklines
        '
        Me.btnBanklines.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnBanklines.Location = New System.Drawing.Point(120, 101)
        Me.btnBanklines.Name = "btnBanklines"
        Me.btnBanklines.Size = New System.Drawing.Size(50, 23)
        Me.btnBanklines.TabIndex = 40
        Me.btnBanklines.UseVisualStyleBackColor = False
        '
        'lblBankLines
        '
        Me.lblBankLines.AutoSize = True
        Me.lblBankLines.Location = New System.Drawing.Point(20, 106)
        Me.lblBankLines.Name = "lblBankLines"
        Me.lblBankLines.Size = New System.Drawing.Size(63, 13)
        Me.lblBankLines.TabIndex = 39
        Me.lblBankLines.Text = "Bank Lines:"
        '
        'btnFlowLines
        '
        Me.btnFlowLines.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnFlowLines.Location = New System.Drawing.Point(120, 130)
        Me.btnFlowLines.Name = "btnFlowLines"
        Me.btnFlowLines.Size = New System.Drawing.Size(50, 23)
        Me.btnFlowLines.TabIndex = 42
        Me.btnFlowLines.UseVisualStyleBackColor = False
        '
        'lblFlowLines
        '
        Me.lblFlowLines.AutoSize = True
        Me.lblFlowLines.Location = New System.Drawing.Point(20, 135)
        Me.lblFlowLines.Name = "lblFlowLines"
        Me.lblFlowLines.Size = New System.Drawing.Size(85, 13)
        Me.lblFlowLines.TabIndex = 41
        Me.lblFlowLines.Text = "Flow Path Lines:"
        '
        'btnJunctions
        '
        Me.btnJunctions.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnJunctions.Location = New System.Drawing.Point(288, 43)
        Me.btnJunctions.Name = "btnJunctions"
        Me.btnJunctions.Size = New System.Drawing.Size(50, 23)
        Me.btnJunctions.TabIndex = 44
        Me.btnJunctions.UseVisualStyleBackColor = False
        '
        'lblJunctions
        '
        Me.lblJunctions.AutoSize = True
        Me.lblJunctions.Location = New System.Drawing.Point(176, 48)
        Me.lblJunctions.Name = "lblJunctions"
        Me.lblJunctions.Size = New System.Drawing.Size(55, 13)
        Me.lblJunctions.TabIndex = 43
        Me.lblJunctions.Text = "Junctions:"
        '
        'btnSA
        '
        Me.btnSA.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnSA.Location = New System.Drawing.Point(120, 188)
        Me.btnSA.Name = "btnSA"
        Me.btnSA.Size = New System.Drawing.Size(50, 23)
        Me.btnSA.TabIndex = 46
        Me.btnSA.UseVisualStyleBackColor = False
        '
        'lblSA
        '
        Me.lblSA.AutoSize = True
        Me.lblSA.Location = New System.Drawing.Point(20, 193)
        Me.lblSA.Name = "lblSA"
        Me.lblSA.Size = New System.Drawing.Size(77, 13)
        Me.lblSA.TabIndex = 45
        Me.lblSA.Text = "Storage Areas:"
        '
        'btnRiverStations
        '
        Me.btnRiverStations.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnRiverStations.Location = New System.Drawing.Point(288, 72)
        Me.btnRiverStations.Name = "btnRiverStations"
        Me.btnRiverStations.Size = New System.Drawing.Size(50, 23)
        Me.btnRiverStations.TabIndex = 48
        Me.btnRiverStations.UseVisualStyleBackColor = False
        '
        'lblRiverStations
        '
        Me.lblRiverStations.AutoSize = True
        Me.lblRiverStations.Location = New System.Drawing.Point(176, 77)
        Me.lblRiverStations.Name = "lblRiverStations"
        Me.lblRiverStations.Size = New System.Drawing.Size(76, 13)
        Me.lblRiverStations.TabIndex = 47
        Me.lblRiverStations.Text = "River Stations:"
        '
        'btnDefaults
        '
        Me.btnDefaults.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnDefaults.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnDefaults.Location = New System.Drawing.Point(288, 321)
        Me.btnDefaults.Name = "btnDefaults"
        Me.btnDefaults.Size = New System.Drawing.Size(106, 23)
        Me.btnDefaults.TabIndex = 49
        Me.btnDefaults.Text = "Restore Defaults"
        Me.btnDefaults.UseVisualStyleBackColor = False
        '
        'btn2DPoints
        '
        Me.btn2DPoints.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btn2DPoints.Location = New System.Drawing.Point(120, 217)
        Me.btn2DPoints.Name = "btn2DPoints"
        Me.btn2DPoints.Size = New System.Drawing.Size(50, 23)
        Me.btn2DPoints.TabIndex = 51
        Me.btn2DPoints.UseVisualStyleBackColor = False
        '
        'lbl2D
        '
        Me.lbl2D.AutoSize = True
        Me.lbl2D.Location = New System.Drawing.Point(20, 222)
        Me.lbl2D.Name = "lbl2D"
        Me.lbl2D.Size = New System.Drawing.Size(79, 13)
        Me.lbl2D.TabIndex = 50
        Me.lbl2D.Text = "2D Flow Areas:"
        '
        'btn2DLine
        '
        Me.btn2DLine.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btn2DLine.Location = New System.Drawing.Point(176, 217)
        Me.btn2DLine.Name = "btn2DLine"
        Me.btn2DLine.Size = New System.Drawing.Size(50, 23)
        Me.btn2DLine.TabIndex = 52
        Me.btn2DLine.UseVisualStyleBackColor = False
        '
        'btn2DFill
        '
        Me.btn2DFill.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btn2DFill.Location = New System.Drawing.Point(232, 217)
        Me.btn2DFill.Name = "btn2DFill"
        Me.btn2DFill.Size = New System.Drawing.Size(50, 23)
        Me.btn2DFill.TabIndex = 53
        Me.btn2DFill.UseVisualStyleBackColor = False
        '
        'btnLevees
        '
        Me.btnLevees.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnLevees.Location = New System.Drawing.Point(120, 159)
        Me.btnLevees.Name = "btnLevees"
        Me.btnLevees.Size = New System.Drawing.Size(50, 23)
        Me.btnLevees.TabIndex = 55
        Me.btnLevees.UseVisualStyleBackColor = False
        '
        'lblLevees
        '
        Me.lblLevees.AutoSize = True
        Me.lblLevees.Location = New System.Drawing.Point(20, 164)
        Me.lblLevees.Name = "lblLevees"
        Me.lblLevees.Size = New System.Drawing.Size(45, 13)
        Me.lblLevees.TabIndex = 54
        Me.lblLevees.Text = "Levees:"
        '
        'btnStructures
        '
        Me.btnStructures.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnStructures.Location = New System.Drawing.Point(289, 159)
        Me.btnStructures.Name = "btnStructures"
        Me.btnStructures.Size = New System.Drawing.Size(50, 23)
        Me.btnStructures.TabIndex = 57
        Me.btnStructures.UseVisualStyleBackColor = False
        '
        'lblStructures
        '
        Me.lblStructures.AutoSize = True
        Me.lblStructures.Location = New System.Drawing.Point(177, 164)
        Me.lblStructures.Name = "lblStructures"
        Me.lblStructures.Size = New System.Drawing.Size(105, 13)
        Me.lblStructures.TabIndex = 56
        Me.lblStructures.Text = "Hydraulic Structures:"
        '
        'btnErrorsFill
        '
        Me.btnErrorsFill.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnErrorsFill.Location = New System.Drawing.Point(232, 275)
        Me.btnErrorsFill.Name = "btnErrorsFill"
        Me.btnErrorsFill.Size = New System.Drawing.Size(50, 23)
        Me.btnErrorsFill.TabIndex = 62
        Me.btnErrorsFill.UseVisualStyleBackColor = False
        '
        'btnErrorsLine
        '
        Me.btnErrorsLine.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnErrorsLine.Location = New System.Drawing.Point(176, 275)
        Me.btnErrorsLine.Name = "btnErrorsLine"
        Me.btnErrorsLine.Size = New System.Drawing.Size(50, 23)
        Me.btnErrorsLine.TabIndex = 61
        Me.btnErrorsLine.UseVisualStyleBackColor = False
        '
        'btnErrorsPoints
        '
        Me.btnErrorsPoints.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnErrorsPoints.Location = New System.Drawing.Point(120, 275)
        Me.btnErrorsPoints.Name = "btnErrorsPoints"
        Me.btnErrorsPoints.Size = New System.Drawing.Size(50, 23)
        Me.btnErrorsPoints.TabIndex = 60
        Me.btnErrorsPoints.UseVisualStyleBackColor = False
        '
        'lblErrors
        '
        Me.lblErrors.AutoSize = True
        Me.lblErrors.Location = New System.Drawing.Point(20, 280)
        Me.lblErrors.Name = "lblErrors"
        Me.lblErrors.Size = New System.Drawing.Size(61, 13)
        Me.lblErrors.TabIndex = 59
        Me.lblErrors.Text = "Error Layer:"
        '
        'btnBreaklines
        '
        Me.btnBreaklines.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnBreaklines.Location = New System.Drawing.Point(120, 243)
        Me.btnBreaklines.Name = "btnBreaklines"
        Me.btnBreaklines.Size = New System.Drawing.Size(50, 23)
        Me.btnBreaklines.TabIndex = 64
        Me.btnBreaklines.UseVisualStyleBackColor = False
        '
        'lblBreaklines
        '
        Me.lblBreaklines.AutoSize = True
        Me.lblBreaklines.Location = New System.Drawing.Point(20, 248)
        Me.lblBreaklines.Name = "lblBreaklines"
        Me.lblBreaklines.Size = New System.Drawing.Size(59, 13)
        Me.lblBreaklines.TabIndex = 63
        Me.lblBreaklines.Text = "Breaklines:"
        '
        'btnBankStations
        '
        Me.btnBankStations.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnBankStations.Location = New System.Drawing.Point(288, 101)
        Me.btnBankStations.Name = "btnBankStations"
        Me.btnBankStations.Size = New System.Drawing.Size(50, 23)
        Me.btnBankStations.TabIndex = 66
        Me.btnBankStations.UseVisualStyleBackColor = False
        '
        'lblBankStations
        '
        Me.lblBankStations.AutoSize = True
        Me.lblBankStations.Location = New System.Drawing.Point(177, 106)
        Me.lblBankStations.Name = "lblBankStations"
        Me.lblBankStations.Size = New System.Drawing.Size(76, 13)
        Me.lblBankStations.TabIndex = 65
        Me.lblBankStations.Text = "Bank Stations:"
        '
        'MapperOptionRASLayers
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.btnBankStations)
        Me.Controls.Add(Me.lblBankStations)
        Me.Controls.Add(Me.btnBreaklines)
        Me.Controls.Add(Me.lblBreaklines)
        Me.Controls.Add(Me.btnErrorsFill)
        Me.Controls.Add(Me.btnErrorsLine)
        Me.Controls.Add(Me.btnErrorsPoints)
        Me.Controls.Add(Me.lblErrors)
        Me.Controls.Add(Me.btnStructures)
        Me.Controls.Add(Me.lblStructures)
        Me.Controls.Add(Me.btnLevees)
        Me.Controls.Add(Me.lblLevees)
        Me.Controls.Add(Me.btn2DFill)
        Me.Controls.Add(Me.btn2DLine)
        Me.Controls.Add(Me.btn2DPoints)
        Me.Controls.Add(Me.lbl2D)
        Me.Controls.Add(Me.btnDefaults)
        Me.Controls.Add(Me.btnRiverStations)
        Me.Controls.Add(Me.lblRiverStations)
        Me.Controls.Add(Me.btnSA)
        Me.Controls.Add(Me.lblSA)
        Me.Controls.Add(Me.btnJunctions)
        Me.Controls.Add(Me.lblJunctions)
        Me.Controls.Add(Me.btnFlowLines)
        Me.Controls.Add(Me.lblFlowLines)
        Me.Controls.Add(Me.btnBanklines)
        Me.Controls.Add(Me.lblBankLines)
        Me.Controls.Add(Me.btnXS)
        Me.Controls.Add(Me.lblXS)
        Me.Controls.Add(Me.btnRiver)
        Me.Controls.Add(Me.lblRiver)
        Me.Controls.Add(Me.lblGeneral)
        Me.Name = "MapperOptionRASLayers"
        Me.Size = New System.Drawing.Size(420, 357)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblGeneral As System.Windows.Forms.Label
    Friend WithEvents btnRiver As System.Windows.Forms.Button
    Friend WithEvents lblRiver As System.Windows.Forms.Label
    Friend WithEvents btnXS As System.Windows.Forms.Button
    Friend WithEvents lblXS As System.Windows.Forms.Label
    Friend WithEvents btnBanklines As System.Windows.Forms.Button
    Friend WithEvents lblBankLines As System.Windows.Forms.Label
    Friend WithEvents btnFlowLines As System.Windows.Forms.Button
    Friend WithEvents lblFlowLines As System.Windows.Forms.Label
    Friend WithEvents btnJunctions As System.Windows.Forms.Button
    Friend WithEvents lblJunctions As System.Windows.Forms.Label
    Friend WithEvents btnSA As System.Windows.Forms.Button
    Friend WithEvents lblSA As System.Windows.Forms.Label
    Friend WithEvents btnRiverStations As System.Windows.Forms.Button
    Friend WithEvents lblRiverStations As System.Windows.Forms.Label
    Friend WithEvents btnDefaults As System.Windows.Forms.Button
    Friend WithEvents btn2DPoints As System.Windows.Forms.Button
    Friend WithEvents lbl2D As System.Windows.Forms.Label
    Friend WithEvents btn2DLine As System.Windows.Forms.Button
    Friend WithEvents btn2DFill As System.Windows.Forms.Button
    Friend WithEvents btnLevees As System.Windows.Forms.Button
    Friend WithEvents lblLevees As System.Windows.Forms.Label
    Friend WithEvents btnStructures As System.Windows.Forms.Button
    Friend WithEvents lblStructures As System.Windows.Forms.Label
    Friend WithEvents btnErrorsFill As System.Windows.Forms.Button
    Friend WithEvents btnErrorsLine As System.Windows.Forms.Button
    Friend WithEvents btnErrorsPoints As System.Windows.Forms.Button
    Friend WithEvents lblErrors As System.Windows.Forms.Label
    Friend WithEvents btnBreaklines As System.Windows.Forms.Button
    Friend WithEvents lblBreaklines As System.Windows.Forms.Label
    Friend WithEvents btnBankStations As System.Windows.Forms.Button
    Friend WithEvents lblBankStations As System.Windows.Forms.Label

End Class
