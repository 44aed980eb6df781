<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MapperOptionGeneral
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
        Me.btnHighlightColor = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.btnSelectionColor = New System.Windows.Forms.Button()
        Me.lblSelectionColor = New System.Windows.Forms.Label()
        Me.lblGeneral = New System.Windows.Forms.Label()
        Me.btnZoomOutline = New System.Windows.Forms.Button()
        Me.lblZoomOutline = New System.Windows.Forms.Label()
        Me.btnZoomFill = New System.Windows.Forms.Button()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.btnDefaults = New System.Windows.Forms.Button()
        Me.lblDecimalplaces = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.numDecimalPlaces = New System.Windows.Forms.NumericUpDown()
        Me.lblMeasure = New System.Windows.Forms.Label()
        Me.btnMeasure = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        CType(Me.numDecimalPlaces, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnHighlightColor
        '
        Me.btnHighlightColor.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnHighlightColor.FlatAppearance.BorderSize = 0
        Me.btnHighlightColor.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.btnHighlightColor.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnHighlightColor.Location = New System.Drawing.Point(127, 72)
        Me.btnHighlightColor.Name = "btnHighlightColor"
        Me.btnHighlightColor.Size = New System.Drawing.Size(50, 23)
        Me.btnHighlightColor.TabIndex = 24
        Me.btnHighlightColor.TabStop = False
        Me.btnHighlightColor.UseVisualStyleBackColor = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(20, 77)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(78, 13)
        Me.Label1.TabIndex = 23
        Me.Label1.Text = "Highlight Color:"
        '
        'btnSelectionColor
        '
        Me.btnSelectionColor.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnSelectionColor.FlatAppearance.BorderSize = 0
        Me.btnSelectionColor.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnSelectionColor.Location = New System.Drawing.Point(127, 43)
        Me.btnSelectionColor.Name = "btnSelectionColor"
        Me.btnSelectionColor.Size = New System.Drawing.Size(50, 23)
        Me.btnSelectionColor.TabIndex = 22
        Me.btnSelectionColor.TabStop = False
        Me.btnSelectionColor.UseVisualStyleBackColor = False
        '
        'lblSelectionColor
        '
        Me.lblSelectionColor.AutoSize = True
        Me.lblSelectionColor.Location = New System.Drawing.Point(20, 48)
        Me.lblSelectionColor.Name = "lblSelectionColor"
        Me.lblSelectionColor.Size = New System.Drawing.Size(81, 13)
        Me.lblSelectionColor.TabIndex = 21
        Me.lblSelectionColor.Text = "Selection Color:"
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
        Me.lblGeneral.Size = New System.Drawing.Size(414, 24)
        Me.lblGeneral.TabIndex = 20
        Me.lblGeneral.Text = "Map Tools Symbology"
        Me.lblGeneral.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btnZoomOutline
        '
        Me.btnZoomOutline.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnZoomOutline.FlatAppearance.BorderSize = 0
        Me.btnZoomOutline.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnZoomOutline.Location = New System.Drawing.Point(309, 43)
        Me.btnZoomOutline.Name = "btnZoomOutline"
        Me.btnZoomOutline.Size = New System.Drawing.Size(50, 23)
        Me.btnZoomOutline.TabIndex = 26
        Me.btnZoomOutline.TabStop = False
        Me.btnZoomOutline.UseVisualStyleBackColor = False
        '
        'lblZoomOutline
        '
        Me.lblZoomOutline.AutoSize = True
        Me.lblZoomOutline.Location = New System.Drawing.Point(205, 48)
        Me.lblZoomOutline.Name = "lblZoomOutline"
        Me.lblZoomOutline.Size = New System.Drawing.Size(73, 13)
        Me.lblZoomOutline.TabIndex = 25
        Me.lblZoomOutline.Text = "Zoom Outline:"
        '
        'btnZoomFill
        '
        Me.btnZoomFill.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnZoomFill.FlatAppearance.BorderSize = 0
        Me.btnZoomFill.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnZoomFill.Location = New System.Drawing.Point(309, 72)
        Me.btnZoomFill.Name = "btnZoomFill"
        Me.btnZoomFill.Size = New System.Drawing.Size(50, 23)
        Me.btnZoomFill.TabIndex = 28
        Me.btnZoomFill.TabStop = False
        Me.btnZoomFill.UseVisualStyleBackColor = False
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(205, 77)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(52, 13)
        Me.Label3.TabIndex = 27
        Me.Label3.Text = "Zoom Fill:"
        '
        'btnDefaults
        '
        Me.btnDefaults.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnDefaults.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnDefaults.Location = New System.Drawing.Point(299, 314)
        Me.btnDefaults.Name = "btnDefaults"
        Me.btnDefaults.Size = New System.Drawing.Size(106, 23)
        Me.btnDefaults.TabIndex = 50
        Me.btnDefaults.Text = "Restore Defaults"
        Me.btnDefaults.UseVisualStyleBackColor = False
        '
        'lblDecimalplaces
        '
        Me.lblDecimalplaces.AutoSize = True
        Me.lblDecimalplaces.Location = New System.Drawing.Point(23, 193)
        Me.lblDecimalplaces.Name = "lblDecimalplaces"
        Me.lblDecimalplaces.Size = New System.Drawing.Size(89, 13)
        Me.lblDecimalplaces.TabIndex = 51
        Me.lblDecimalplaces.Text = "Display output to:"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(182, 193)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(77, 13)
        Me.Label6.TabIndex = 53
        Me.Label6.Text = "decimal places"
        '
        'numDecimalPlaces
        '
        Me.numDecimalPlaces.InterceptArrowKeys = False
        Me.numDecimalPlaces.Location = New System.Drawing.Point(139, 191)
        Me.numDecimalPlaces.Maximum = New Decimal(New Integer() {4, 0, 0, 0})
        Me.numDecimalPlaces.Name = "numDecimalPlaces"
        Me.numDecimalPlaces.Size = New System.Drawing.Size(40, 20)
        Me.numDecimalPlaces.TabIndex = 52
        Me.numDecimalPlaces.Value = New Decimal(New Integer() {2, 0, 0, 0})
        '
        'lblMeasure
        '
        Me.lblMeasure.AutoSize = True
        Me.lblMeasure.Location = New System.Drawing.Point(19, 106)
        Me.lblMeasure.Name = "lblMeasure"
        Me.lblMeasure.Size = New System.Drawing.Size(102, 13)
        Me.lblMeasure.TabIndex = 55
        Me.lblMeasure.Text = "Measure Tool Color:"
        '
        'btnMeasure
        '
        Me.btnMeasure.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnMeasure.Location = New System.Drawing.Point(127, 101)
        Me.btnMeasure.Name = "btnMeasure"
        Me.btnMeasure.Size = New System.Drawing.Size(50, 23)
        Me.btnMeasure.TabIndex = 54
        Me.btnMeasure.UseVisualStyleBackColor = False
        '
        'Label2
        '
        Me.Label2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label2.BackColor = System.Drawing.Color.Lavender
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.Color.DimGray
        Me.Label2.Location = New System.Drawing.Point(3, 156)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(414, 24)
        Me.Label2.TabIndex = 56
        Me.Label2.Text = "Map Display"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'MapperOptionGeneral
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.lblMeasure)
        Me.Controls.Add(Me.btnMeasure)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.numDecimalPlaces)
        Me.Controls.Add(Me.lblDecimalplaces)
        Me.Controls.Add(Me.btnDefaults)
        Me.Controls.Add(Me.btnZoomFill)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.btnZoomOutline)
        Me.Controls.Add(Me.lblZoomOutline)
        Me.Controls.Add(Me.btnHighlightColor)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnSelectionColor)
        Me.Controls.Add(Me.lblSelectionColor)
        Me.Controls.Add(Me.lblGeneral)
        Me.Name = "MapperOptionGeneral"
        Me.Size = New System.Drawing.Size(420, 350)
        CType(Me.numDecimalPlaces, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnHighlightColor As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents btnSelectionColor As System.Windows.Forms.Button
    Friend WithEvents lblSelectionColor As System.Windows.Forms.Label
    Friend WithEvents lblGeneral As System.Windows.Forms.Label
    Friend WithEvents btnZoomOutline As System.Windows.Forms.Button
    Friend WithEvents lblZoomOutline As System.Windows.Forms.Label
    Friend WithEvents btnZoomFill As System.Windows.Forms.Button
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents btnDefaults As System.Windows.Forms.Button
    Friend WithEvents lblDecimalplaces As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents numDecimalPlaces As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblMeasure As System.Windows.Forms.Label
    Friend WithEvents btnMeasure As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label


End Class
