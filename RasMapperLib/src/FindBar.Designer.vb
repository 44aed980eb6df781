<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FindBar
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

    Private WithEvents lblInstructions As System.Windows.Forms.Label
    Private WithEvents tbExpression As System.Windows.Forms.TextBox
    Private WithEvents btnFind As System.Windows.Forms.Button

    Private WithEvents errorToolTip As System.Windows.Forms.ToolTip


    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FindBar))
        Me.lblInstructions = New System.Windows.Forms.Label()
        Me.tbExpression = New System.Windows.Forms.TextBox()
        Me.btnFind = New System.Windows.Forms.Button()
        Me.errorToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.SuspendLayout()
        '
        'lblInstructions
        '
        Me.lblInstructions.AutoSize = True
        Me.lblInstructions.Location = New System.Drawing.Point(7, 9)
        Me.lblInstructions.Name = "lblInstructions"
        Me.lblInstructions.Size = New System.Drawing.Size(61, 13)
        Me.lblInstructions.TabIndex = 2
        Me.lblInstructions.Text = "Instructions"
        '
        'tbExpression
        '
        Me.tbExpression.Location = New System.Drawing.Point(12, 28)
        Me.tbExpression.Name = "tbExpression"
        Me.tbExpression.Size = New System.Drawing.Size(156, 20)
        Me.tbExpression.TabIndex = 3
        '
        'btnFind
        '
        Me.btnFind.Image = CType(resources.GetObject("btnFind.Image"), System.Drawing.Image)
        Me.btnFind.Location = New System.Drawing.Point(174, 26)
        Me.btnFind.Name = "btnFind"
        Me.btnFind.Size = New System.Drawing.Size(29, 23)
        Me.btnFind.TabIndex = 4
        Me.btnFind.UseVisualStyleBackColor = True
        '
        'FindBar
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(213, 65)
        Me.Controls.Add(Me.btnFind)
        Me.Controls.Add(Me.tbExpression)
        Me.Controls.Add(Me.lblInstructions)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FindBar"
        Me.Text = "Find..."
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
