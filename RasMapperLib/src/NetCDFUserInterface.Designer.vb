<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class NetCDFUserInterface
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.BtnBrowse = New System.Windows.Forms.Button()
        Me.TBBrowse = New System.Windows.Forms.TextBox()
        Me.TBFatalError = New System.Windows.Forms.TextBox()
        Me.TBData = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.TBNoData = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.TBOffset = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.TBScaleFactor = New System.Windows.Forms.TextBox()
        Me.DataGridView1 = New System.Windows.Forms.DataGridView()
        Me.BtnCancel = New System.Windows.Forms.Button()
        Me.BtnOK = New System.Windows.Forms.Button()
        Me.RBWKT = New System.Windows.Forms.RadioButton()
        Me.TBWKT = New System.Windows.Forms.TextBox()
        Me.TBPRJ = New System.Windows.Forms.TextBox()
        Me.RBPRJ = New System.Windows.Forms.RadioButton()
        Me.TBEPSG = New System.Windows.Forms.TextBox()
        Me.RBEPSG = New System.Windows.Forms.RadioButton()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.LVProfiles = New System.Windows.Forms.ListView()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.BtnBrowsePRJ = New System.Windows.Forms.Button()
        Me.DateTimes = New System.Windows.Forms.ColumnHeader()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.TBDimensions = New System.Windows.Forms.TextBox()
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'BtnBrowse
        '
        Me.BtnBrowse.Location = New System.Drawing.Point(12, 12)
        Me.BtnBrowse.Name = "BtnBrowse"
        Me.BtnBrowse.Size = New System.Drawing.Size(75, 23)
        Me.BtnBrowse.TabIndex = 0
        Me.BtnBrowse.Text = "Browse"
        Me.BtnBrowse.UseVisualStyleBackColor = True
        '
        'TBBrowse
        '
        Me.TBBrowse.Location = New System.Drawing.Point(93, 14)
        Me.TBBrowse.Name = "TBBrowse"
        Me.TBBrowse.Size = New System.Drawing.Size(473, 20)
        Me.TBBrowse.TabIndex = 1
        '
        'TBFatalError
        '
        Me.TBFatalError.Location = New System.Drawing.Point(12, 54)
        Me.TBFatalError.Name = "TBFatalError"
        Me.TBFatalError.ReadOnly = True
        Me.TBFatalError.Size = New System.Drawing.Size(100, 20)
        Me.TBFatalError.TabIndex = 2
        '
        'TBData
        '
        Me.TBData.Location = New System.Drawing.Point(12, 106)
        Me.TBData.Name = "TBData"
        Me.TBData.ReadOnly = True
        Me.TBData.Size = New System.Drawing.Size(59, 20)
        Me.TBData.TabIndex = 3
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(118, 57)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(37, 13)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "Status"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(77, 109)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(54, 13)
        Me.Label2.TabIndex = 5
        Me.Label2.Text = "DataType"
        '
        'TBNoData
        '
        Me.TBNoData.Location = New System.Drawing.Point(12, 132)
        Me.TBNoData.Name = "TBNoData"
        Me.TBNoData.Size = New System.Drawing.Size(59, 20)
        Me.TBNoData.TabIndex = 6
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(77, 135)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(77, 13)
        Me.Label3.TabIndex = 7
        Me.Label3.Text = "No Data Value"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(77, 161)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(65, 13)
        Me.Label4.TabIndex = 9
        Me.Label4.Text = "Offset Value"
        '
        'TBOffset
        '
        Me.TBOffset.Location = New System.Drawing.Point(12, 158)
        Me.TBOffset.Name = "TBOffset"
        Me.TBOffset.Size = New System.Drawing.Size(59, 20)
        Me.TBOffset.TabIndex = 8
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(77, 187)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(67, 13)
        Me.Label5.TabIndex = 11
        Me.Label5.Text = "Scale Factor"
        '
        'TBScaleFactor
        '
        Me.TBScaleFactor.Location = New System.Drawing.Point(12, 184)
        Me.TBScaleFactor.Name = "TBScaleFactor"
        Me.TBScaleFactor.Size = New System.Drawing.Size(59, 20)
        Me.TBScaleFactor.TabIndex = 10
        '
        'DataGridView1
        '
        Me.DataGridView1.AllowUserToAddRows = False
        Me.DataGridView1.AllowUserToDeleteRows = False
        Me.DataGridView1.AllowUserToOrderColumns = True
        Me.DataGridView1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridView1.Location = New System.Drawing.Point(12, 210)
        Me.DataGridView1.Name = "DataGridView1"
        Me.DataGridView1.ReadOnly = True
        Me.DataGridView1.Size = New System.Drawing.Size(343, 307)
        Me.DataGridView1.TabIndex = 12
        '
        'BtnCancel
        '
        Me.BtnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnCancel.Location = New System.Drawing.Point(553, 494)
        Me.BtnCancel.Name = "BtnCancel"
        Me.BtnCancel.Size = New System.Drawing.Size(75, 23)
        Me.BtnCancel.TabIndex = 13
        Me.BtnCancel.Text = "Cancel"
        Me.BtnCancel.UseVisualStyleBackColor = True
        '
        'BtnOK
        '
        Me.BtnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnOK.Location = New System.Drawing.Point(472, 494)
        Me.BtnOK.Name = "BtnOK"
        Me.BtnOK.Size = New System.Drawing.Size(75, 23)
        Me.BtnOK.TabIndex = 14
        Me.BtnOK.Text = "Ok"
        Me.BtnOK.UseVisualStyleBackColor = True
        '
        'RBWKT
        '
        Me.RBWKT.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.RBWKT.AutoSize = True
        Me.RBWKT.Location = New System.Drawing.Point(399, 410)
        Me.RBWKT.Name = "RBWKT"
        Me.RBWKT.Size = New System.Drawing.Size(50, 17)
        Me.RBWKT.TabIndex = 15
        Me.RBWKT.TabStop = True
        Me.RBWKT.Text = "WKT"
        Me.RBWKT.UseVisualStyleBackColor = True
        '
        'TBWKT
        '
        Me.TBWKT.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TBWKT.Location = New System.Drawing.Point(457, 410)
        Me.TBWKT.Name = "TBWKT"
        Me.TBWKT.ReadOnly = True
        Me.TBWKT.Size = New System.Drawing.Size(127, 20)
        Me.TBWKT.TabIndex = 18
        '
        'TBPRJ
        '
        Me.TBPRJ.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TBPRJ.Location = New System.Drawing.Point(457, 433)
        Me.TBPRJ.Name = "TBPRJ"
        Me.TBPRJ.ReadOnly = True
        Me.TBPRJ.Size = New System.Drawing.Size(127, 20)
        Me.TBPRJ.TabIndex = 20
        '
        'RBPRJ
        '
        Me.RBPRJ.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.RBPRJ.AutoSize = True
        Me.RBPRJ.Location = New System.Drawing.Point(399, 433)
        Me.RBPRJ.Name = "RBPRJ"
        Me.RBPRJ.Size = New System.Drawing.Size(45, 17)
        Me.RBPRJ.TabIndex = 19
        Me.RBPRJ.TabStop = True
        Me.RBPRJ.Text = "PRJ"
        Me.RBPRJ.UseVisualStyleBackColor = True
        '
        'TBEPSG
        '
        Me.TBEPSG.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TBEPSG.Location = New System.Drawing.Point(457, 456)
        Me.TBEPSG.Name = "TBEPSG"
        Me.TBEPSG.ReadOnly = True
        Me.TBEPSG.Size = New System.Drawing.Size(127, 20)
        Me.TBEPSG.TabIndex = 22
        '
        'RBEPSG
        '
        Me.RBEPSG.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.RBEPSG.AutoSize = True
        Me.RBEPSG.Location = New System.Drawing.Point(399, 456)
        Me.RBEPSG.Name = "RBEPSG"
        Me.RBEPSG.Size = New System.Drawing.Size(54, 17)
        Me.RBEPSG.TabIndex = 21
        Me.RBEPSG.TabStop = True
        Me.RBEPSG.Text = "EPSG"
        Me.RBEPSG.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox1.Location = New System.Drawing.Point(392, 400)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(63, 76)
        Me.GroupBox1.TabIndex = 23
        Me.GroupBox1.TabStop = False
        '
        'Label6
        '
        Me.Label6.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(396, 384)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(175, 13)
        Me.Label6.TabIndex = 24
        Me.Label6.Text = "How Do You Have The Projection?"
        '
        'LVProfiles
        '
        Me.LVProfiles.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LVProfiles.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.DateTimes})
        Me.LVProfiles.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
        Me.LVProfiles.Location = New System.Drawing.Point(416, 72)
        Me.LVProfiles.Name = "LVProfiles"
        Me.LVProfiles.Size = New System.Drawing.Size(168, 281)
        Me.LVProfiles.TabIndex = 25
        Me.LVProfiles.UseCompatibleStateImageBehavior = False
        Me.LVProfiles.View = System.Windows.Forms.View.Details
        '
        'Label7
        '
        Me.Label7.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(482, 56)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(41, 13)
        Me.Label7.TabIndex = 27
        Me.Label7.Text = "Profiles"
        Me.Label7.TextAlign = System.Drawing.ContentAlignment.BottomRight
        '
        'BtnBrowsePRJ
        '
        Me.BtnBrowsePRJ.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnBrowsePRJ.Image = My.Resources.Resources.browse
        Me.BtnBrowsePRJ.Location = New System.Drawing.Point(590, 433)
        Me.BtnBrowsePRJ.Name = "BtnBrowsePRJ"
        Me.BtnBrowsePRJ.Size = New System.Drawing.Size(24, 22)
        Me.BtnBrowsePRJ.TabIndex = 63
        Me.BtnBrowsePRJ.UseVisualStyleBackColor = True
        '
        'DateTimes
        '
        Me.DateTimes.Width = 168
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(93, 83)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(61, 13)
        Me.Label8.TabIndex = 65
        Me.Label8.Text = "Dimensions"
        '
        'TBDimensions
        '
        Me.TBDimensions.Location = New System.Drawing.Point(12, 80)
        Me.TBDimensions.Name = "TBDimensions"
        Me.TBDimensions.ReadOnly = True
        Me.TBDimensions.Size = New System.Drawing.Size(75, 20)
        Me.TBDimensions.TabIndex = 64
        '
        'NetCDFUserInterface
        '
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(RASMapper))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(640, 529)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.TBDimensions)
        Me.Controls.Add(Me.BtnBrowsePRJ)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.LVProfiles)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.TBEPSG)
        Me.Controls.Add(Me.RBEPSG)
        Me.Controls.Add(Me.TBPRJ)
        Me.Controls.Add(Me.RBPRJ)
        Me.Controls.Add(Me.TBWKT)
        Me.Controls.Add(Me.RBWKT)
        Me.Controls.Add(Me.BtnOK)
        Me.Controls.Add(Me.BtnCancel)
        Me.Controls.Add(Me.DataGridView1)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.TBScaleFactor)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.TBOffset)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.TBNoData)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.TBData)
        Me.Controls.Add(Me.TBFatalError)
        Me.Controls.Add(Me.TBBrowse)
        Me.Controls.Add(Me.BtnBrowse)
        Me.Controls.Add(Me.GroupBox1)
        Me.Name = "NetCDFUserInterface"
        Me.Text = "NetCDF"
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents BtnBrowse As System.Windows.Forms.Button
    Friend WithEvents TBBrowse As System.Windows.Forms.TextBox
    Friend WithEvents TBFatalError As System.Windows.Forms.TextBox
    Friend WithEvents TBData As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents TBNoData As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents TBOffset As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents TBScaleFactor As System.Windows.Forms.TextBox
    Friend WithEvents DataGridView1 As System.Windows.Forms.DataGridView
    Friend WithEvents BtnCancel As System.Windows.Forms.Button
    Friend WithEvents BtnOK As System.Windows.Forms.Button
    Friend WithEvents RBWKT As System.Windows.Forms.RadioButton
    Friend WithEvents TBWKT As System.Windows.Forms.TextBox
    Friend WithEvents TBPRJ As System.Windows.Forms.TextBox
    Friend WithEvents RBPRJ As System.Windows.Forms.RadioButton
    Friend WithEvents TBEPSG As System.Windows.Forms.TextBox
    Friend WithEvents RBEPSG As System.Windows.Forms.RadioButton
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents LVProfiles As System.Windows.Forms.ListView
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents BtnBrowsePRJ As System.Windows.Forms.Button
    Friend WithEvents DateTimes As System.Windows.Forms.ColumnHeader
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents TBDimensions As System.Windows.Forms.TextBox
End Class
