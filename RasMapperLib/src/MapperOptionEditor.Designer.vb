<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MapperOptionEditor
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
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.numNearPoint = New System.Windows.Forms.NumericUpDown()
        Me.numNearLine = New System.Windows.Forms.NumericUpDown()
        Me.btnActionColor = New System.Windows.Forms.Button()
        Me.lblActionColor = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.lblFill = New System.Windows.Forms.Label()
        Me.lblLine = New System.Windows.Forms.Label()
        Me.lblPoint = New System.Windows.Forms.Label()
        Me.btnEditBrush = New System.Windows.Forms.Button()
        Me.btnEditPen = New System.Windows.Forms.Button()
        Me.btnEditPointSymbol = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.btnDefaults = New System.Windows.Forms.Button()
        CType(Me.numNearPoint, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numNearLine, System.ComponentModel.ISupportInitialize).BeginInit()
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
        Me.lblGeneral.TabIndex = 25
        Me.lblGeneral.Text = "Symbology"
        Me.lblGeneral.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(20, 171)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(60, 13)
        Me.Label2.TabIndex = 30
        Me.Label2.Text = "Near Point:"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(196, 171)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(56, 13)
        Me.Label3.TabIndex = 31
        Me.Label3.Text = "Near Line:"
        '
        'numNearPoint
        '
        Me.numNearPoint.InterceptArrowKeys = False
        Me.numNearPoint.Location = New System.Drawing.Point(90, 169)
        Me.numNearPoint.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.numNearPoint.Name = "numNearPoint"
        Me.numNearPoint.Size = New System.Drawing.Size(50, 20)
        Me.numNearPoint.TabIndex = 3
        Me.numNearPoint.Value = New Decimal(New Integer() {5, 0, 0, 0})
        '
        'numNearLine
        '
        Me.numNearLine.InterceptArrowKeys = False
        Me.numNearLine.Location = New System.Drawing.Point(288, 169)
        Me.numNearLine.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.numNearLine.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.numNearLine.Name = "numNearLine"
        Me.numNearLine.Size = New System.Drawing.Size(50, 20)
        Me.numNearLine.TabIndex = 32
        Me.numNearLine.Value = New Decimal(New Integer() {15, 0, 0, 0})
        '
        'btnActionColor
        '
        Me.btnActionColor.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnActionColor.Location = New System.Drawing.Point(288, 43)
        Me.btnActionColor.Name = "btnActionColor"
        Me.btnActionColor.Size = New System.Drawing.Size(50, 23)
        Me.btnActionColor.TabIndex = 34
        Me.btnActionColor.UseVisualStyleBackColor = False
        '
        'lblActionColor
        '
        Me.lblActionColor.AutoSize = True
        Me.lblActionColor.Location = New System.Drawing.Point(196, 48)
        Me.lblActionColor.Name = "lblActionColor"
        Me.lblActionColor.Size = New System.Drawing.Size(67, 13)
        Me.lblActionColor.TabIndex = 33
        Me.lblActionColor.Text = "Action Color:"
        '
        'Label5
        '
        Me.Label5.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label5.BackColor = System.Drawing.Color.Lavender
        Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.ForeColor = System.Drawing.Color.DimGray
        Me.Label5.Location = New System.Drawing.Point(3, 135)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(415, 24)
        Me.Label5.TabIndex = 35
        Me.Label5.Text = "Tolerances"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblFill
        '
        Me.lblFill.AutoSize = True
        Me.lblFill.Location = New System.Drawing.Point(20, 106)
        Me.lblFill.Name = "lblFill"
        Me.lblFill.Size = New System.Drawing.Size(22, 13)
        Me.lblFill.TabIndex = 43
        Me.lblFill.Text = "Fill:"
        '
        'lblLine
        '
        Me.lblLine.AutoSize = True
        Me.lblLine.Location = New System.Drawing.Point(20, 77)
        Me.lblLine.Name = "lblLine"
        Me.lblLine.Size = New System.Drawing.Size(30, 13)
        Me.lblLine.TabIndex = 42
        Me.lblLine.Text = "Line:"
        '
        'lblPoint
        '
        Me.lblPoint.AutoSize = True
        Me.lblPoint.Location = New System.Drawing.Point(20, 48)
        Me.lblPoint.Name = "lblPoint"
        Me.lblPoint.Size = New System.Drawing.Size(34, 13)
        Me.lblPoint.TabIndex = 41
        Me.lblPoint.Text = "Point:"
        '
        'btnEditBrush
        '
        Me.btnEditBrush.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnEditBrush.Location = New System.Drawing.Point(90, 101)
        Me.btnEditBrush.Name = "btnEditBrush"
        Me.btnEditBrush.Size = New System.Drawing.Size(50, 23)
        Me.btnEditBrush.TabIndex = 40
        Me.btnEditBrush.UseVisualStyleBackColor = False
        '
        'btnEditPen
        '
        Me.btnEditPen.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnEditPen.Location = New System.Drawing.Point(90, 72)
        Me.btnEditPen.Name = "btnEditPen"
        Me.btnEditPen.Size = New System.Drawing.Size(50, 23)
        Me.btnEditPen.TabIndex = 39
        Me.btnEditPen.UseVisualStyleBackColor = False
        '
        'btnEditPointSymbol
        '
        Me.btnEditPointSymbol.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnEditPointSymbol.Location = New System.Drawing.Point(90, 43)
        Me.btnEditPointSymbol.Name = "btnEditPointSymbol"
        Me.btnEditPointSymbol.Size = New System.Drawing.Size(50, 23)
        Me.btnEditPointSymbol.TabIndex = 38
        Me.btnEditPointSymbol.UseVisualStyleBackColor = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(140, 171)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(34, 13)
        Me.Label1.TabIndex = 44
        Me.Label1.Text = "Pixels"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(338, 171)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(34, 13)
        Me.Label6.TabIndex = 45
        Me.Label6.Text = "Pixels"
        '
        'btnDefaults
        '
        Me.btnDefaults.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnDefaults.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnDefaults.Location = New System.Drawing.Point(303, 345)
        Me.btnDefaults.Name = "btnDefaults"
        Me.btnDefaults.Size = New System.Drawing.Size(106, 23)
        Me.btnDefaults.TabIndex = 51
        Me.btnDefaults.Text = "Restore Defaults"
        Me.btnDefaults.UseVisualStyleBackColor = False
        '
        'MapperOptionEditor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.btnDefaults)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.lblFill)
        Me.Controls.Add(Me.lblLine)
        Me.Controls.Add(Me.lblPoint)
        Me.Controls.Add(Me.btnEditBrush)
        Me.Controls.Add(Me.btnEditPen)
        Me.Controls.Add(Me.btnEditPointSymbol)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.btnActionColor)
        Me.Controls.Add(Me.lblActionColor)
        Me.Controls.Add(Me.numNearLine)
        Me.Controls.Add(Me.numNearPoint)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.lblGeneral)
        Me.Name = "MapperOptionEditor"
        Me.Size = New System.Drawing.Size(421, 380)
        CType(Me.numNearPoint, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numNearLine, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblGeneral As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents numNearPoint As NumericUpDown
    Friend WithEvents numNearLine As NumericUpDown
    Friend WithEvents btnActionColor As Button
    Friend WithEvents lblActionColor As Label
    Friend WithEvents Label5 As Label
    Friend WithEvents lblFill As Label
    Friend WithEvents lblLine As Label
    Friend WithEvents lblPoint As Label
    Friend WithEvents btnEditBrush As Button
    Friend WithEvents btnEditPen As Button
    Friend WithEvents btnEditPointSymbol As Button
    Friend WithEvents Label1 As Label
    Friend WithEvents Label6 As Label
    Friend WithEvents btnDefaults As Button
End Class
