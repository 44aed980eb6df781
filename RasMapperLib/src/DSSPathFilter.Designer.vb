<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DSSPathFilter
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DSSPathFilter))
        Me.DGVPaths = New System.Windows.Forms.DataGridView()
        Me.APartCBox = New System.Windows.Forms.ComboBox()
        Me.BPartCBox = New System.Windows.Forms.ComboBox()
        Me.CPartCBox = New System.Windows.Forms.ComboBox()
        Me.DPartCBox = New System.Windows.Forms.ComboBox()
        Me.EPartCBox = New System.Windows.Forms.ComboBox()
        Me.FPartCBox = New System.Windows.Forms.ComboBox()
        Me.BtnSelectRows = New System.Windows.Forms.Button()
        Me.label1 = New System.Windows.Forms.Label()
        Me.label2 = New System.Windows.Forms.Label()
        Me.label3 = New System.Windows.Forms.Label()
        Me.label4 = New System.Windows.Forms.Label()
        Me.label5 = New System.Windows.Forms.Label()
        Me.label6 = New System.Windows.Forms.Label()
        Me.LBSelectedPaths = New System.Windows.Forms.ListBox()
        Me.BtnClear = New System.Windows.Forms.Button()
        Me.BtnSelectAll = New System.Windows.Forms.Button()
        Me.BtnDone = New System.Windows.Forms.Button()
        Me.CBBrowse = New System.Windows.Forms.ComboBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.BtnBrowse = New System.Windows.Forms.Button()
        CType(Me.DGVPaths, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'DGVPaths
        '
        Me.DGVPaths.AllowUserToAddRows = False
        Me.DGVPaths.AllowUserToDeleteRows = False
        Me.DGVPaths.AllowUserToResizeRows = False
        Me.DGVPaths.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.DGVPaths.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DGVPaths.Location = New System.Drawing.Point(16, 130)
        Me.DGVPaths.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.DGVPaths.Name = "DGVPaths"
        Me.DGVPaths.ReadOnly = True
        Me.DGVPaths.RowHeadersVisible = False
        Me.DGVPaths.RowHeadersWidth = 51
        Me.DGVPaths.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.DGVPaths.Size = New System.Drawing.Size(876, 528)
        Me.DGVPaths.TabIndex = 0
        '
        'APartCBox
        '
        Me.APartCBox.FormattingEnabled = True
        Me.APartCBox.Location = New System.Drawing.Point(37, 64)
        Me.APartCBox.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.APartCBox.Name = "APartCBox"
        Me.APartCBox.Size = New System.Drawing.Size(244, 24)
        Me.APartCBox.TabIndex = 1
        '
        'BPartCBox
        '
        Me.BPartCBox.FormattingEnabled = True
        Me.BPartCBox.Location = New System.Drawing.Point(37, 97)
        Me.BPartCBox.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.BPartCBox.Name = "BPartCBox"
        Me.BPartCBox.Size = New System.Drawing.Size(244, 24)
        Me.BPartCBox.TabIndex = 2
        '
        'CPartCBox
        '
        Me.CPartCBox.FormattingEnabled = True
        Me.CPartCBox.Location = New System.Drawing.Point(329, 64)
        Me.CPartCBox.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.CPartCBox.Name = "CPartCBox"
        Me.CPartCBox.Size = New System.Drawing.Size(244, 24)
        Me.CPartCBox.TabIndex = 3
        '
        'DPartCBox
        '
        Me.DPartCBox.FormattingEnabled = True
        Me.DPartCBox.Location = New System.Drawing.Point(329, 97)
        Me.DPartCBox.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.DPartCBox.Name = "DPartCBox"
        Me.DPartCBox.Size = New System.Drawing.Size(244, 24)
        Me.DPartCBox.TabIndex = 4
        '
        'EPartCBox
        '
        Me.EPartCBox.FormattingEnabled = True
        Me.EPartCBox.Location = New System.Drawing.Point(625, 64)
        Me.EPartCBox.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.EPartCBox.Name = "EPartCBox"
        Me.EPartCBox.Size = New System.Drawing.Size(244, 24)
        Me.EPartCBox.TabIndex = 5
        '
        'FPartCBox
        '
        Me.FPartCBox.FormattingEnabled = True
        Me.FPartCBox.Location = New System.Drawing.Point(625, 97)
        Me.FPartCBox.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.FPartCBox.Name = "FPartCBox"
        Me.FPartCBox.Size = New System.Drawing.Size(244, 24)
        Me.FPartCBox.TabIndex = 6
        '
        'BtnSelectRows
        '
        Me.BtnSelectRows.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.BtnSelectRows.Location = New System.Drawing.Point(16, 817)
        Me.BtnSelectRows.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.BtnSelectRows.Name = "BtnSelectRows"
        Me.BtnSelectRows.Size = New System.Drawing.Size(140, 36)
        Me.BtnSelectRows.TabIndex = 7
        Me.BtnSelectRows.Text = "Select Rows"
        Me.BtnSelectRows.UseVisualStyleBackColor = True
        '
        'label1
        '
        Me.label1.AutoSize = True
        Me.label1.Location = New System.Drawing.Point(12, 64)
        Me.label1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.label1.Name = "label1"
        Me.label1.Size = New System.Drawing.Size(21, 17)
        Me.label1.TabIndex = 8
        Me.label1.Text = "A:"
        '
        'label2
        '
        Me.label2.AutoSize = True
        Me.label2.Location = New System.Drawing.Point(12, 97)
        Me.label2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.label2.Name = "label2"
        Me.label2.Size = New System.Drawing.Size(21, 17)
        Me.label2.TabIndex = 9
        Me.label2.Text = "B:"
        '
        'label3
        '
        Me.label3.AutoSize = True
        Me.label3.Location = New System.Drawing.Point(299, 64)
        Me.label3.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.label3.Name = "label3"
        Me.label3.Size = New System.Drawing.Size(21, 17)
        Me.label3.TabIndex = 10
        Me.label3.Text = "C:"
        '
        'label4
        '
        Me.label4.AutoSize = True
        Me.label4.Location = New System.Drawing.Point(297, 97)
        Me.label4.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.label4.Name = "label4"
        Me.label4.Size = New System.Drawing.Size(22, 17)
        Me.label4.TabIndex = 11
        Me.label4.Text = "D:"
        '
        'label5
        '
        Me.label5.AutoSize = True
        Me.label5.Location = New System.Drawing.Point(595, 64)
        Me.label5.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.label5.Name = "label5"
        Me.label5.Size = New System.Drawing.Size(21, 17)
        Me.label5.TabIndex = 12
        Me.label5.Text = "E:"
        '
        'label6
        '
        Me.label6.AutoSize = True
        Me.label6.Location = New System.Drawing.Point(596, 97)
        Me.label6.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.label6.Name = "label6"
        Me.label6.Size = New System.Drawing.Size(20, 17)
        Me.label6.TabIndex = 13
        Me.label6.Text = "F:"
        '
        'LBSelectedPaths
        '
        Me.LBSelectedPaths.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LBSelectedPaths.FormattingEnabled = True
        Me.LBSelectedPaths.ItemHeight = 16
        Me.LBSelectedPaths.Location = New System.Drawing.Point(16, 695)
        Me.LBSelectedPaths.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.LBSelectedPaths.Name = "LBSelectedPaths"
        Me.LBSelectedPaths.Size = New System.Drawing.Size(875, 100)
        Me.LBSelectedPaths.TabIndex = 14
        '
        'BtnClear
        '
        Me.BtnClear.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.BtnClear.Location = New System.Drawing.Point(164, 817)
        Me.BtnClear.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.BtnClear.Name = "BtnClear"
        Me.BtnClear.Size = New System.Drawing.Size(140, 36)
        Me.BtnClear.TabIndex = 15
        Me.BtnClear.Text = "Clear Selections"
        Me.BtnClear.UseVisualStyleBackColor = True
        '
        'BtnSelectAll
        '
        Me.BtnSelectAll.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.BtnSelectAll.Location = New System.Drawing.Point(16, 666)
        Me.BtnSelectAll.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.BtnSelectAll.Name = "BtnSelectAll"
        Me.BtnSelectAll.Size = New System.Drawing.Size(216, 28)
        Me.BtnSelectAll.TabIndex = 16
        Me.BtnSelectAll.Text = "Select All"
        Me.BtnSelectAll.UseVisualStyleBackColor = True
        '
        'BtnDone
        '
        Me.BtnDone.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnDone.Location = New System.Drawing.Point(752, 817)
        Me.BtnDone.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.BtnDone.Name = "BtnDone"
        Me.BtnDone.Size = New System.Drawing.Size(140, 36)
        Me.BtnDone.TabIndex = 17
        Me.BtnDone.Text = "Done"
        Me.BtnDone.UseVisualStyleBackColor = True
        '
        'CBBrowse
        '
        Me.CBBrowse.FormattingEnabled = True
        Me.CBBrowse.Location = New System.Drawing.Point(111, 15)
        Me.CBBrowse.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.CBBrowse.Name = "CBBrowse"
        Me.CBBrowse.Size = New System.Drawing.Size(708, 24)
        Me.CBBrowse.TabIndex = 18
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(33, 18)
        Me.Label7.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(69, 17)
        Me.Label7.TabIndex = 19
        Me.Label7.Text = "Filename:"
        '
        'BtnBrowse
        '
        Me.BtnBrowse.Image = CType(resources.GetObject("BtnBrowse.Image"), System.Drawing.Image)
        Me.BtnBrowse.Location = New System.Drawing.Point(828, 14)
        Me.BtnBrowse.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.BtnBrowse.Name = "BtnBrowse"
        Me.BtnBrowse.Size = New System.Drawing.Size(43, 28)
        Me.BtnBrowse.TabIndex = 20
        Me.BtnBrowse.UseVisualStyleBackColor = True
        '
        'DSSPathFilter
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(913, 860)
        Me.Controls.Add(Me.BtnBrowse)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.CBBrowse)
        Me.Controls.Add(Me.BtnDone)
        Me.Controls.Add(Me.BtnSelectAll)
        Me.Controls.Add(Me.BtnClear)
        Me.Controls.Add(Me.LBSelectedPaths)
        Me.Controls.Add(Me.label6)
        Me.Controls.Add(Me.label5)
        Me.Controls.Add(Me.label4)
        Me.Controls.Add(Me.label3)
        Me.Controls.Add(Me.label2)
        Me.Controls.Add(Me.label1)
        Me.Controls.Add(Me.BtnSelectRows)
        Me.Controls.Add(Me.FPartCBox)
        Me.Controls.Add(Me.EPartCBox)
        Me.Controls.Add(Me.DPartCBox)
        Me.Controls.Add(Me.CPartCBox)
        Me.Controls.Add(Me.BPartCBox)
        Me.Controls.Add(Me.APartCBox)
        Me.Controls.Add(Me.DGVPaths)
        Me.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.Name = "DSSPathFilter"
        Me.ShowIcon = False
        Me.Text = "Select DSS Pathnames"
        CType(Me.DGVPaths, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents CBBrowse As ComboBox
    Friend WithEvents Label7 As Label
    Friend WithEvents BtnBrowse As Button
    Friend WithEvents DGVPaths As DataGridView
    Friend WithEvents APartCBox As ComboBox
    Friend WithEvents BPartCBox As ComboBox
    Friend WithEvents CPartCBox As ComboBox
    Friend WithEvents DPartCBox As ComboBox
    Friend WithEvents EPartCBox As ComboBox
    Friend WithEvents FPartCBox As ComboBox
    Friend WithEvents BtnSelectRows As Button
    Friend WithEvents label1 As Label
    Friend WithEvents label2 As Label
    Friend WithEvents label3 As Label
    Friend WithEvents label4 As Label
    Friend WithEvents label5 As Label
    Friend WithEvents label6 As Label
    Friend WithEvents LBSelectedPaths As ListBox
    Friend WithEvents BtnClear As Button
    Friend WithEvents BtnSelectAll As Button
    Friend WithEvents BtnDone As Button
End Class
