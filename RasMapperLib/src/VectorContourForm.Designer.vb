<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class VectorContourForm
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(VectorContourForm))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cbExtent = New System.Windows.Forms.ComboBox()
        Me.lblInterval = New System.Windows.Forms.Label()
        Me.tbInterval = New System.Windows.Forms.TextBox()
        Me.tbFilterTol = New System.Windows.Forms.TextBox()
        Me.lblFilterTol = New System.Windows.Forms.Label()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(40, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Extent:"
        '
        'cbExtent
        '
        Me.cbExtent.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbExtent.FormattingEnabled = True
        Me.cbExtent.Items.AddRange(New Object() {"Model Domain", "Current View"})
        Me.cbExtent.Location = New System.Drawing.Point(117, 6)
        Me.cbExtent.Name = "cbExtent"
        Me.cbExtent.Size = New System.Drawing.Size(146, 21)
        Me.cbExtent.TabIndex = 1
        '
        'lblInterval
        '
        Me.lblInterval.AutoSize = True
        Me.lblInterval.Location = New System.Drawing.Point(12, 37)
        Me.lblInterval.Name = "lblInterval"
        Me.lblInterval.Size = New System.Drawing.Size(45, 13)
        Me.lblInterval.TabIndex = 6
        Me.lblInterval.Text = "Interval:"
        '
        'tbInterval
        '
        Me.tbInterval.Location = New System.Drawing.Point(117, 34)
        Me.tbInterval.Name = "tbInterval"
        Me.tbInterval.Size = New System.Drawing.Size(60, 20)
        Me.tbInterval.TabIndex = 7
        Me.tbInterval.Text = "1"
        '
        'tbFilterTol
        '
        Me.tbFilterTol.Location = New System.Drawing.Point(117, 60)
        Me.tbFilterTol.Name = "tbFilterTol"
        Me.tbFilterTol.Size = New System.Drawing.Size(60, 20)
        Me.tbFilterTol.TabIndex = 9
        Me.tbFilterTol.Text = "0"
        '
        'lblFilterTol
        '
        Me.lblFilterTol.AutoSize = True
        Me.lblFilterTol.Location = New System.Drawing.Point(12, 63)
        Me.lblFilterTol.Name = "lblFilterTol"
        Me.lblFilterTol.Size = New System.Drawing.Size(83, 13)
        Me.lblFilterTol.TabIndex = 8
        Me.lblFilterTol.Text = "Filter Tolerance:"
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.Location = New System.Drawing.Point(198, 85)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 11
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOK.Location = New System.Drawing.Point(117, 85)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 10
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'VectorContourForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(285, 120)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.tbFilterTol)
        Me.Controls.Add(Me.lblFilterTol)
        Me.Controls.Add(Me.tbInterval)
        Me.Controls.Add(Me.lblInterval)
        Me.Controls.Add(Me.cbExtent)
        Me.Controls.Add(Me.Label1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "VectorContourForm"
        Me.Text = "Create Vector Contours"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Label1 As Windows.Forms.Label
    Friend WithEvents cbExtent As Windows.Forms.ComboBox
    Friend WithEvents lblInterval As Windows.Forms.Label
    Friend WithEvents tbInterval As Windows.Forms.TextBox
    Friend WithEvents tbFilterTol As Windows.Forms.TextBox
    Friend WithEvents lblFilterTol As Windows.Forms.Label
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnOK As System.Windows.Forms.Button
End Class
