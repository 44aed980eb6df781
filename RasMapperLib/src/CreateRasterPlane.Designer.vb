<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CreateRasterPlane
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
        Me.Label1 = New System.Windows.Forms.Label()
        Me.tbA = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.tbB = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.tbC = New System.Windows.Forms.TextBox()
        Me.tbLeft = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.lblTop = New System.Windows.Forms.Label()
        Me.tbTop = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.tbCellSize = New System.Windows.Forms.TextBox()
        Me.cmdBrowseFile = New System.Windows.Forms.Button()
        Me.tbFilename = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.btnCreate = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.tbWidthPx = New System.Windows.Forms.TextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.tbHeightPx = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(12, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(220, 25)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Elevation = Ax + By + C"
        '
        'tbA
        '
        Me.tbA.Location = New System.Drawing.Point(55, 53)
        Me.tbA.Name = "tbA"
        Me.tbA.Size = New System.Drawing.Size(177, 22)
        Me.tbA.TabIndex = 1
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(12, 54)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(34, 18)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "A = "
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(12, 94)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(35, 18)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "B = "
        '
        'tbB
        '
        Me.tbB.Location = New System.Drawing.Point(55, 93)
        Me.tbB.Name = "tbB"
        Me.tbB.Size = New System.Drawing.Size(177, 22)
        Me.tbB.TabIndex = 3
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(12, 135)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(36, 18)
        Me.Label4.TabIndex = 6
        Me.Label4.Text = "C = "
        '
        'tbC
        '
        Me.tbC.Location = New System.Drawing.Point(55, 134)
        Me.tbC.Name = "tbC"
        Me.tbC.Size = New System.Drawing.Size(177, 22)
        Me.tbC.TabIndex = 5
        '
        'tbLeft
        '
        Me.tbLeft.Location = New System.Drawing.Point(408, 50)
        Me.tbLeft.Name = "tbLeft"
        Me.tbLeft.Size = New System.Drawing.Size(177, 22)
        Me.tbLeft.TabIndex = 7
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(355, 50)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(49, 18)
        Me.Label5.TabIndex = 8
        Me.Label5.Text = "Left = "
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.Location = New System.Drawing.Point(440, 9)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(81, 25)
        Me.Label6.TabIndex = 9
        Me.Label6.Text = "Position"
        '
        'lblTop
        '
        Me.lblTop.AutoSize = True
        Me.lblTop.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTop.Location = New System.Drawing.Point(353, 94)
        Me.lblTop.Name = "lblTop"
        Me.lblTop.Size = New System.Drawing.Size(51, 18)
        Me.lblTop.TabIndex = 11
        Me.lblTop.Text = "Top = "
        '
        'tbTop
        '
        Me.tbTop.Location = New System.Drawing.Point(408, 93)
        Me.tbTop.Name = "tbTop"
        Me.tbTop.Size = New System.Drawing.Size(177, 22)
        Me.tbTop.TabIndex = 10
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.Location = New System.Drawing.Point(660, 132)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(83, 18)
        Me.Label8.TabIndex = 13
        Me.Label8.Text = "Cell SIze = "
        '
        'tbCellSize
        '
        Me.tbCellSize.Location = New System.Drawing.Point(749, 131)
        Me.tbCellSize.Name = "tbCellSize"
        Me.tbCellSize.Size = New System.Drawing.Size(177, 22)
        Me.tbCellSize.TabIndex = 12
        '
        'cmdBrowseFile
        '
        Me.cmdBrowseFile.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdBrowseFile.Image = My.Resources.Resources.browse
        Me.cmdBrowseFile.Location = New System.Drawing.Point(910, 215)
        Me.cmdBrowseFile.Margin = New System.Windows.Forms.Padding(4)
        Me.cmdBrowseFile.Name = "cmdBrowseFile"
        Me.cmdBrowseFile.Size = New System.Drawing.Size(32, 27)
        Me.cmdBrowseFile.TabIndex = 63
        Me.cmdBrowseFile.UseVisualStyleBackColor = True
        '
        'tbFilename
        '
        Me.tbFilename.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbFilename.Location = New System.Drawing.Point(103, 215)
        Me.tbFilename.Margin = New System.Windows.Forms.Padding(4)
        Me.tbFilename.Name = "tbFilename"
        Me.tbFilename.ReadOnly = True
        Me.tbFilename.Size = New System.Drawing.Size(788, 22)
        Me.tbFilename.TabIndex = 65
        '
        'Label7
        '
        Me.Label7.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(17, 219)
        Me.Label7.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(69, 17)
        Me.Label7.TabIndex = 64
        Me.Label7.Text = "Filename:"
        '
        'btnCreate
        '
        Me.btnCreate.Location = New System.Drawing.Point(400, 260)
        Me.btnCreate.Name = "btnCreate"
        Me.btnCreate.Size = New System.Drawing.Size(75, 32)
        Me.btnCreate.TabIndex = 66
        Me.btnCreate.Text = "Create"
        Me.btnCreate.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(495, 260)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 32)
        Me.btnCancel.TabIndex = 67
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label9.Location = New System.Drawing.Point(754, 9)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(51, 25)
        Me.Label9.TabIndex = 68
        Me.Label9.Text = "Size"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label11.Location = New System.Drawing.Point(651, 49)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(92, 18)
        Me.Label11.TabIndex = 70
        Me.Label11.Text = "Width (px) = "
        '
        'tbWidthPx
        '
        Me.tbWidthPx.Location = New System.Drawing.Point(749, 49)
        Me.tbWidthPx.Name = "tbWidthPx"
        Me.tbWidthPx.Size = New System.Drawing.Size(177, 22)
        Me.tbWidthPx.TabIndex = 69
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label10.Location = New System.Drawing.Point(647, 91)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(96, 18)
        Me.Label10.TabIndex = 72
        Me.Label10.Text = "Height (px) = "
        '
        'tbHeightPx
        '
        Me.tbHeightPx.Location = New System.Drawing.Point(749, 90)
        Me.tbHeightPx.Name = "tbHeightPx"
        Me.tbHeightPx.Size = New System.Drawing.Size(177, 22)
        Me.tbHeightPx.TabIndex = 71
        '
        'CreateRasterPlane
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(956, 304)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.tbHeightPx)
        Me.Controls.Add(Me.Label11)
        Me.Controls.Add(Me.tbWidthPx)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnCreate)
        Me.Controls.Add(Me.tbFilename)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.cmdBrowseFile)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.tbCellSize)
        Me.Controls.Add(Me.lblTop)
        Me.Controls.Add(Me.tbTop)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.tbLeft)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.tbC)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.tbB)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.tbA)
        Me.Controls.Add(Me.Label1)
        Me.Name = "CreateRasterPlane"
        Me.Text = "CreateRasterPlane"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Label1 As Label
    Friend WithEvents tbA As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents tbB As TextBox
    Friend WithEvents Label4 As Label
    Friend WithEvents tbC As TextBox
    Friend WithEvents tbLeft As TextBox
    Friend WithEvents Label5 As Label
    Friend WithEvents Label6 As Label
    Friend WithEvents lblTop As Label
    Friend WithEvents tbTop As TextBox
    Friend WithEvents Label8 As Label
    Friend WithEvents tbCellSize As TextBox
    Friend WithEvents cmdBrowseFile As Button
    Friend WithEvents tbFilename As TextBox
    Friend WithEvents Label7 As Label
    Friend WithEvents btnCreate As Button
    Friend WithEvents btnCancel As Button
    Friend WithEvents Label9 As Label
    Friend WithEvents Label11 As Label
    Friend WithEvents tbWidthPx As TextBox
    Friend WithEvents Label10 As Label
    Friend WithEvents tbHeightPx As TextBox
End Class
