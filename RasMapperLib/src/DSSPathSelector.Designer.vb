<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DSSPathSelector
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
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.dgv = New System.Windows.Forms.DataGridView()
        Me.lblGeneralFilter = New System.Windows.Forms.Label()
        Me.lblFilters = New System.Windows.Forms.Label()
        Me.txtFilter = New System.Windows.Forms.TextBox()
        Me.cboPathType = New System.Windows.Forms.ComboBox()
        Me.cboA = New System.Windows.Forms.ComboBox()
        Me.cboB = New System.Windows.Forms.ComboBox()
        Me.cboC = New System.Windows.Forms.ComboBox()
        Me.cboD = New System.Windows.Forms.ComboBox()
        Me.cboE = New System.Windows.Forms.ComboBox()
        Me.cboF = New System.Windows.Forms.ComboBox()
        Me.cboDataType = New System.Windows.Forms.ComboBox()
        Me.cboDataUnits = New System.Windows.Forms.ComboBox()
        Me.lblPathCount = New System.Windows.Forms.Label()
        CType(Me.dgv, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOK.Location = New System.Drawing.Point(860, 332)
        Me.btnOK.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(69, 27)
        Me.btnOK.TabIndex = 0
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.Location = New System.Drawing.Point(940, 332)
        Me.btnCancel.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(69, 27)
        Me.btnCancel.TabIndex = 1
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'dgv
        '
        Me.dgv.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgv.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgv.Location = New System.Drawing.Point(9, 60)
        Me.dgv.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.dgv.Name = "dgv"
        Me.dgv.RowHeadersWidth = 51
        Me.dgv.RowTemplate.Height = 24
        Me.dgv.Size = New System.Drawing.Size(1000, 259)
        Me.dgv.TabIndex = 2
        '
        'lblGeneralFilter
        '
        Me.lblGeneralFilter.AutoSize = True
        Me.lblGeneralFilter.Location = New System.Drawing.Point(9, 7)
        Me.lblGeneralFilter.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblGeneralFilter.Name = "lblGeneralFilter"
        Me.lblGeneralFilter.Size = New System.Drawing.Size(72, 13)
        Me.lblGeneralFilter.TabIndex = 3
        Me.lblGeneralFilter.Text = "General Filter:"
        '
        'lblFilters
        '
        Me.lblFilters.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblFilters.AutoSize = True
        Me.lblFilters.Location = New System.Drawing.Point(8, 38)
        Me.lblFilters.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblFilters.Name = "lblFilters"
        Me.lblFilters.Size = New System.Drawing.Size(37, 13)
        Me.lblFilters.TabIndex = 5
        Me.lblFilters.Text = "Filters:"
        '
        'txtFilter
        '
        Me.txtFilter.Location = New System.Drawing.Point(97, 5)
        Me.txtFilter.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.txtFilter.Name = "txtFilter"
        Me.txtFilter.Size = New System.Drawing.Size(284, 20)
        Me.txtFilter.TabIndex = 6
        '
        'cboPathType
        '
        Me.cboPathType.Location = New System.Drawing.Point(50, 36)
        Me.cboPathType.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.cboPathType.Name = "cboPathType"
        Me.cboPathType.Size = New System.Drawing.Size(44, 21)
        Me.cboPathType.TabIndex = 18
        '
        'cboA
        '
        Me.cboA.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboA.FormattingEnabled = True
        Me.cboA.Location = New System.Drawing.Point(97, 36)
        Me.cboA.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.cboA.Name = "cboA"
        Me.cboA.Size = New System.Drawing.Size(60, 21)
        Me.cboA.TabIndex = 4
        '
        'cboB
        '
        Me.cboB.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboB.FormattingEnabled = True
        Me.cboB.Location = New System.Drawing.Point(160, 36)
        Me.cboB.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.cboB.Name = "cboB"
        Me.cboB.Size = New System.Drawing.Size(60, 21)
        Me.cboB.TabIndex = 7
        '
        'cboC
        '
        Me.cboC.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboC.FormattingEnabled = True
        Me.cboC.Location = New System.Drawing.Point(223, 36)
        Me.cboC.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.cboC.Name = "cboC"
        Me.cboC.Size = New System.Drawing.Size(60, 21)
        Me.cboC.TabIndex = 9
        '
        'cboD
        '
        Me.cboD.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboD.FormattingEnabled = True
        Me.cboD.Location = New System.Drawing.Point(286, 36)
        Me.cboD.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.cboD.Name = "cboD"
        Me.cboD.Size = New System.Drawing.Size(60, 21)
        Me.cboD.TabIndex = 11
        '
        'cboE
        '
        Me.cboE.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboE.FormattingEnabled = True
        Me.cboE.Location = New System.Drawing.Point(349, 36)
        Me.cboE.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.cboE.Name = "cboE"
        Me.cboE.Size = New System.Drawing.Size(60, 21)
        Me.cboE.TabIndex = 13
        '
        'cboF
        '
        Me.cboF.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboF.FormattingEnabled = True
        Me.cboF.Location = New System.Drawing.Point(412, 36)
        Me.cboF.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.cboF.Name = "cboF"
        Me.cboF.Size = New System.Drawing.Size(60, 21)
        Me.cboF.TabIndex = 15
        '
        'cboDataType
        '
        Me.cboDataType.Location = New System.Drawing.Point(475, 36)
        Me.cboDataType.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.cboDataType.Name = "cboDataType"
        Me.cboDataType.Size = New System.Drawing.Size(92, 21)
        Me.cboDataType.TabIndex = 19
        '
        'cboDataUnits
        '
        Me.cboDataUnits.Location = New System.Drawing.Point(570, 36)
        Me.cboDataUnits.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.cboDataUnits.Name = "cboDataUnits"
        Me.cboDataUnits.Size = New System.Drawing.Size(92, 21)
        Me.cboDataUnits.TabIndex = 18
        '
        'lblPathCount
        '
        Me.lblPathCount.AutoSize = True
        Me.lblPathCount.Location = New System.Drawing.Point(385, 9)
        Me.lblPathCount.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblPathCount.Name = "lblPathCount"
        Me.lblPathCount.Size = New System.Drawing.Size(67, 13)
        Me.lblPathCount.TabIndex = 17
        Me.lblPathCount.Text = "lblPathCount"
        '
        'DSSPathSelector
        '
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(RASMapper))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1018, 368)
        Me.Controls.Add(Me.lblPathCount)
        Me.Controls.Add(Me.cboDataUnits)
        Me.Controls.Add(Me.cboDataType)
        Me.Controls.Add(Me.cboF)
        Me.Controls.Add(Me.cboE)
        Me.Controls.Add(Me.cboD)
        Me.Controls.Add(Me.cboC)
        Me.Controls.Add(Me.cboB)
        Me.Controls.Add(Me.cboA)
        Me.Controls.Add(Me.cboPathType)
        Me.Controls.Add(Me.txtFilter)
        Me.Controls.Add(Me.lblFilters)
        Me.Controls.Add(Me.lblGeneralFilter)
        Me.Controls.Add(Me.dgv)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "DSSPathSelector"
        Me.Text = "DSS Pathname Selector"
        CType(Me.dgv, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents btnOK As Button
    Friend WithEvents btnCancel As Button
    Friend WithEvents dgv As DataGridView
    Friend WithEvents lblGeneralFilter As Label
    Friend WithEvents lblFilters As Label
    Friend WithEvents txtFilter As TextBox
    Friend WithEvents cboPathType As ComboBox
    Friend WithEvents cboA As ComboBox
    Friend WithEvents cboB As ComboBox
    Friend WithEvents cboC As ComboBox
    Friend WithEvents cboD As ComboBox
    Friend WithEvents cboE As ComboBox
    Friend WithEvents cboF As ComboBox
    Friend WithEvents cboDataType As ComboBox
    Friend WithEvents cboDataUnits As ComboBox
    Friend WithEvents lblPathCount As Label
End Class
