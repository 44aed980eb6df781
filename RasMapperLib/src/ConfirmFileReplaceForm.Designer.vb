<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ConfirmFileReplaceForm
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ConfirmFileReplaceForm))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.lblExistingFilename = New System.Windows.Forms.Label()
        Me.lblExistingFilesize = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.lblExistingLastModified = New System.Windows.Forms.Label()
        Me.pbExistingIcon = New System.Windows.Forms.PictureBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.pbNewIcon = New System.Windows.Forms.PictureBox()
        Me.lblNewFilesize = New System.Windows.Forms.Label()
        Me.lblNewFilename = New System.Windows.Forms.Label()
        Me.btnYes = New System.Windows.Forms.Button()
        Me.btnNo = New System.Windows.Forms.Button()
        Me.btnNoAll = New System.Windows.Forms.Button()
        Me.btnYesAll = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnAutoRename = New System.Windows.Forms.Button()
        CType(Me.pbExistingIcon, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pbNewIcon, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(240, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Destination folder already contains processed file."
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 42)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(199, 13)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Would you like to replace the existing file"
        '
        'lblExistingFilename
        '
        Me.lblExistingFilename.AutoEllipsis = True
        Me.lblExistingFilename.Location = New System.Drawing.Point(71, 66)
        Me.lblExistingFilename.Name = "lblExistingFilename"
        Me.lblExistingFilename.Size = New System.Drawing.Size(347, 30)
        Me.lblExistingFilename.TabIndex = 2
        Me.lblExistingFilename.Text = "C:\Users\sampleuser\Documents\devnull\delete\REAALLLLLLLYYYYLOONNGG\New Text Document.txt"
        '
        'lblExistingFilesize
        '
        Me.lblExistingFilesize.AutoSize = True
        Me.lblExistingFilesize.Location = New System.Drawing.Point(71, 96)
        Me.lblExistingFilesize.Name = "lblExistingFilesize"
        Me.lblExistingFilesize.Size = New System.Drawing.Size(23, 13)
        Me.lblExistingFilesize.TabIndex = 3
        Me.lblExistingFilesize.Text = "0 B"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(71, 109)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(53, 13)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "Modified: "
        '
        'lblExistingLastModified
        '
        Me.lblExistingLastModified.AutoSize = True
        Me.lblExistingLastModified.Location = New System.Drawing.Point(130, 109)
        Me.lblExistingLastModified.Name = "lblExistingLastModified"
        Me.lblExistingLastModified.Size = New System.Drawing.Size(106, 13)
        Me.lblExistingLastModified.TabIndex = 5
        Me.lblExistingLastModified.Text = "2022-01-20 11:37:22"
        '
        'pbExistingIcon
        '
        Me.pbExistingIcon.Location = New System.Drawing.Point(15, 66)
        Me.pbExistingIcon.Name = "pbExistingIcon"
        Me.pbExistingIcon.Size = New System.Drawing.Size(32, 32)
        Me.pbExistingIcon.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.pbExistingIcon.TabIndex = 6
        Me.pbExistingIcon.TabStop = False
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(12, 141)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(72, 13)
        Me.Label4.TabIndex = 7
        Me.Label4.Text = "with this one?"
        '
        'pbNewIcon
        '
        Me.pbNewIcon.Location = New System.Drawing.Point(12, 167)
        Me.pbNewIcon.Name = "pbNewIcon"
        Me.pbNewIcon.Size = New System.Drawing.Size(32, 32)
        Me.pbNewIcon.TabIndex = 12
        Me.pbNewIcon.TabStop = False
        '
        'lblNewFilesize
        '
        Me.lblNewFilesize.AutoSize = True
        Me.lblNewFilesize.Location = New System.Drawing.Point(68, 197)
        Me.lblNewFilesize.Name = "lblNewFilesize"
        Me.lblNewFilesize.Size = New System.Drawing.Size(23, 13)
        Me.lblNewFilesize.TabIndex = 9
        Me.lblNewFilesize.Text = "0 B"
        '
        'lblNewFilename
        '
        Me.lblNewFilename.AutoEllipsis = True
        Me.lblNewFilename.Location = New System.Drawing.Point(68, 167)
        Me.lblNewFilename.Name = "lblNewFilename"
        Me.lblNewFilename.Size = New System.Drawing.Size(347, 30)
        Me.lblNewFilename.TabIndex = 8
        Me.lblNewFilename.Text = "C:\Users\sampleuser\Documents\devnull\delete\REAALLLLLLLYYYYLOONNGG\New Text Document.txt"
        '
        'btnYes
        '
        Me.btnYes.Location = New System.Drawing.Point(71, 263)
        Me.btnYes.Name = "btnYes"
        Me.btnYes.Size = New System.Drawing.Size(94, 24)
        Me.btnYes.TabIndex = 13
        Me.btnYes.Text = "Yes"
        Me.btnYes.UseVisualStyleBackColor = True
        '
        'btnNo
        '
        Me.btnNo.Location = New System.Drawing.Point(71, 303)
        Me.btnNo.Name = "btnNo"
        Me.btnNo.Size = New System.Drawing.Size(94, 24)
        Me.btnNo.TabIndex = 14
        Me.btnNo.Text = "No"
        Me.btnNo.UseVisualStyleBackColor = True
        '
        'btnNoAll
        '
        Me.btnNoAll.Location = New System.Drawing.Point(181, 303)
        Me.btnNoAll.Name = "btnNoAll"
        Me.btnNoAll.Size = New System.Drawing.Size(94, 24)
        Me.btnNoAll.TabIndex = 16
        Me.btnNoAll.Text = "No to All"
        Me.btnNoAll.UseVisualStyleBackColor = True
        '
        'btnYesAll
        '
        Me.btnYesAll.Location = New System.Drawing.Point(181, 263)
        Me.btnYesAll.Name = "btnYesAll"
        Me.btnYesAll.Size = New System.Drawing.Size(94, 24)
        Me.btnYesAll.TabIndex = 15
        Me.btnYesAll.Text = "Yes to All"
        Me.btnYesAll.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(324, 303)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(94, 24)
        Me.btnCancel.TabIndex = 17
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnAutoRename
        '
        Me.btnAutoRename.Location = New System.Drawing.Point(291, 263)
        Me.btnAutoRename.Name = "btnAutoRename"
        Me.btnAutoRename.Size = New System.Drawing.Size(127, 24)
        Me.btnAutoRename.TabIndex = 18
        Me.btnAutoRename.Text = "Auto Rename"
        Me.btnAutoRename.UseVisualStyleBackColor = True
        '
        'ConfirmFileReplaceForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(430, 339)
        Me.Controls.Add(Me.btnAutoRename)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnNoAll)
        Me.Controls.Add(Me.btnYesAll)
        Me.Controls.Add(Me.btnNo)
        Me.Controls.Add(Me.btnYes)
        Me.Controls.Add(Me.pbNewIcon)
        Me.Controls.Add(Me.lblNewFilesize)
        Me.Controls.Add(Me.lblNewFilename)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.pbExistingIcon)
        Me.Controls.Add(Me.lblExistingLastModified)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.lblExistingFilesize)
        Me.Controls.Add(Me.lblExistingFilename)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ConfirmFileReplaceForm"
        Me.ShowIcon = False
        Me.Text = "Confirm File Replace"
        CType(Me.pbExistingIcon, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pbNewIcon, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents lblExistingFilename As Label
    Friend WithEvents lblExistingFilesize As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents lblExistingLastModified As Label
    Friend WithEvents pbExistingIcon As PictureBox
    Friend WithEvents Label4 As Label
    Friend WithEvents pbNewIcon As PictureBox
    Friend WithEvents lblNewFilesize As Label
    Friend WithEvents lblNewFilename As Label
    Friend WithEvents btnYes As Button
    Friend WithEvents btnNo As Button
    Friend WithEvents btnNoAll As Button
    Friend WithEvents btnYesAll As Button
    Friend WithEvents btnCancel As Button
    Friend WithEvents btnAutoRename As Button
End Class
