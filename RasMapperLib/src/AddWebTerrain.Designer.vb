Partial Class AddWebTerrain
    Inherits System.Windows.Forms.Form
    Implements IWebPolygonLayerController

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AddWebTerrain))
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.cbExtentSource = New System.Windows.Forms.ComboBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.btnSetLatLong = New System.Windows.Forms.Button()
        Me.tbBottomRight = New System.Windows.Forms.TextBox()
        Me.lblBottomRight = New System.Windows.Forms.Label()
        Me.tbTopLeft = New System.Windows.Forms.TextBox()
        Me.lblTopLeft = New System.Windows.Forms.Label()
        Me.btnBrowseShp = New System.Windows.Forms.Button()
        Me.tbShpfile = New System.Windows.Forms.TextBox()
        Me.cbGeometry = New System.Windows.Forms.ComboBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.btnBrowseTiff = New System.Windows.Forms.Button()
        Me.tbDownloadDir = New System.Windows.Forms.TextBox()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnQueryProducts = New System.Windows.Forms.Button()
        Me.gbAvailableDataProducts = New System.Windows.Forms.GroupBox()
        Me.btnApplyFilter = New System.Windows.Forms.Button()
        Me.lblFilter = New System.Windows.Forms.Label()
        Me.lblTotalProducts = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.chbShowSelectedLast = New System.Windows.Forms.CheckBox()
        Me.lblTotalSize = New System.Windows.Forms.Label()
        Me.btnUncheckSelectedRows = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.btnCheckSelectedRows = New System.Windows.Forms.Button()
        Me.chbOnlyShowSelected = New System.Windows.Forms.CheckBox()
        Me.chbG = New System.Windows.Forms.CheckBox()
        Me.chbOther = New System.Windows.Forms.CheckBox()
        Me.tbCustom = New System.Windows.Forms.TextBox()
        Me.dgv = New System.Windows.Forms.DataGridView()
        Me.chbF = New System.Windows.Forms.CheckBox()
        Me.chbA = New System.Windows.Forms.CheckBox()
        Me.chbE = New System.Windows.Forms.CheckBox()
        Me.chbB = New System.Windows.Forms.CheckBox()
        Me.chbD = New System.Windows.Forms.CheckBox()
        Me.chbC = New System.Windows.Forms.CheckBox()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.cbDataType = New System.Windows.Forms.ComboBox()
        Me.pbStatus = New System.Windows.Forms.PictureBox()
        Me.pingTimer = New System.Windows.Forms.Timer(Me.components)
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.chbOpenFolderAfterDownload = New System.Windows.Forms.CheckBox()
        Me.gpQuery = New System.Windows.Forms.GroupBox()
        Me.pbQueryProducts = New RasMapperLib.ProgressBarText()
        Me.GroupBox1.SuspendLayout()
        Me.gbAvailableDataProducts.SuspendLayout()
        CType(Me.dgv, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pbStatus, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.gpQuery.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox1.Controls.Add(Me.cbExtentSource)
        Me.GroupBox1.Controls.Add(Me.Label4)
        Me.GroupBox1.Controls.Add(Me.btnSetLatLong)
        Me.GroupBox1.Controls.Add(Me.tbBottomRight)
        Me.GroupBox1.Controls.Add(Me.lblBottomRight)
        Me.GroupBox1.Controls.Add(Me.tbTopLeft)
        Me.GroupBox1.Controls.Add(Me.lblTopLeft)
        Me.GroupBox1.Controls.Add(Me.btnBrowseShp)
        Me.GroupBox1.Controls.Add(Me.tbShpfile)
        Me.GroupBox1.Controls.Add(Me.cbGeometry)
        Me.GroupBox1.Location = New System.Drawing.Point(16, 14)
        Me.GroupBox1.Margin = New System.Windows.Forms.Padding(4)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Padding = New System.Windows.Forms.Padding(4)
        Me.GroupBox1.Size = New System.Drawing.Size(1016, 64)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Import Extents"
        '
        'cbExtentSource
        '
        Me.cbExtentSource.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbExtentSource.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbExtentSource.DropDownWidth = 200
        Me.cbExtentSource.FormattingEnabled = True
        Me.cbExtentSource.Location = New System.Drawing.Point(131, 28)
        Me.cbExtentSource.Margin = New System.Windows.Forms.Padding(4)
        Me.cbExtentSource.Name = "cbExtentSource"
        Me.cbExtentSource.Size = New System.Drawing.Size(200, 24)
        Me.cbExtentSource.TabIndex = 1
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(12, 31)
        Me.Label4.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(92, 16)
        Me.Label4.TabIndex = 0
        Me.Label4.Text = "Extent Source:"
        '
        'btnSetLatLong
        '
        Me.btnSetLatLong.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSetLatLong.Image = CType(resources.GetObject("btnSetLatLong.Image"), System.Drawing.Image)
        Me.btnSetLatLong.Location = New System.Drawing.Point(977, 26)
        Me.btnSetLatLong.Margin = New System.Windows.Forms.Padding(4)
        Me.btnSetLatLong.Name = "btnSetLatLong"
        Me.btnSetLatLong.Size = New System.Drawing.Size(31, 28)
        Me.btnSetLatLong.TabIndex = 10
        Me.btnSetLatLong.UseVisualStyleBackColor = True
        '
        'tbBottomRight
        '
        Me.tbBottomRight.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbBottomRight.Location = New System.Drawing.Point(760, 28)
        Me.tbBottomRight.Margin = New System.Windows.Forms.Padding(4)
        Me.tbBottomRight.Name = "tbBottomRight"
        Me.tbBottomRight.ReadOnly = True
        Me.tbBottomRight.Size = New System.Drawing.Size(200, 22)
        Me.tbBottomRight.TabIndex = 9
        '
        'lblBottomRight
        '
        Me.lblBottomRight.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblBottomRight.AutoSize = True
        Me.lblBottomRight.Location = New System.Drawing.Point(667, 31)
        Me.lblBottomRight.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblBottomRight.Name = "lblBottomRight"
        Me.lblBottomRight.Size = New System.Drawing.Size(86, 16)
        Me.lblBottomRight.TabIndex = 8
        Me.lblBottomRight.Text = "Bottom Right:"
        '
        'tbTopLeft
        '
        Me.tbTopLeft.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbTopLeft.Location = New System.Drawing.Point(415, 28)
        Me.tbTopLeft.Margin = New System.Windows.Forms.Padding(4)
        Me.tbTopLeft.Name = "tbTopLeft"
        Me.tbTopLeft.ReadOnly = True
        Me.tbTopLeft.Size = New System.Drawing.Size(200, 22)
        Me.tbTopLeft.TabIndex = 7
        '
        'lblTopLeft
        '
        Me.lblTopLeft.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblTopLeft.AutoSize = True
        Me.lblTopLeft.Location = New System.Drawing.Point(348, 31)
        Me.lblTopLeft.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblTopLeft.Name = "lblTopLeft"
        Me.lblTopLeft.Size = New System.Drawing.Size(59, 16)
        Me.lblTopLeft.TabIndex = 6
        Me.lblTopLeft.Text = "Top Left:"
        '
        'btnBrowseShp
        '
        Me.btnBrowseShp.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnBrowseShp.Image = CType(resources.GetObject("btnBrowseShp.Image"), System.Drawing.Image)
        Me.btnBrowseShp.Location = New System.Drawing.Point(977, 25)
        Me.btnBrowseShp.Margin = New System.Windows.Forms.Padding(4)
        Me.btnBrowseShp.Name = "btnBrowseShp"
        Me.btnBrowseShp.Size = New System.Drawing.Size(31, 28)
        Me.btnBrowseShp.TabIndex = 3
        Me.btnBrowseShp.UseVisualStyleBackColor = True
        '
        'tbShpfile
        '
        Me.tbShpfile.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbShpfile.Location = New System.Drawing.Point(339, 28)
        Me.tbShpfile.Margin = New System.Windows.Forms.Padding(4)
        Me.tbShpfile.Name = "tbShpfile"
        Me.tbShpfile.ReadOnly = True
        Me.tbShpfile.Size = New System.Drawing.Size(631, 22)
        Me.tbShpfile.TabIndex = 2
        '
        'cbGeometry
        '
        Me.cbGeometry.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbGeometry.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbGeometry.FormattingEnabled = True
        Me.cbGeometry.Location = New System.Drawing.Point(339, 28)
        Me.cbGeometry.Margin = New System.Windows.Forms.Padding(4)
        Me.cbGeometry.Name = "cbGeometry"
        Me.cbGeometry.Size = New System.Drawing.Size(250, 24)
        Me.cbGeometry.TabIndex = 5
        '
        'Label3
        '
        Me.Label3.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(21, 569)
        Me.Label3.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(128, 16)
        Me.Label3.TabIndex = 3
        Me.Label3.Text = "Download Directory:"
        '
        'btnBrowseTiff
        '
        Me.btnBrowseTiff.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnBrowseTiff.Image = CType(resources.GetObject("btnBrowseTiff.Image"), System.Drawing.Image)
        Me.btnBrowseTiff.Location = New System.Drawing.Point(991, 562)
        Me.btnBrowseTiff.Margin = New System.Windows.Forms.Padding(4)
        Me.btnBrowseTiff.Name = "btnBrowseTiff"
        Me.btnBrowseTiff.Size = New System.Drawing.Size(31, 28)
        Me.btnBrowseTiff.TabIndex = 5
        Me.btnBrowseTiff.UseVisualStyleBackColor = True
        '
        'tbDownloadDir
        '
        Me.tbDownloadDir.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbDownloadDir.Enabled = False
        Me.tbDownloadDir.Location = New System.Drawing.Point(191, 565)
        Me.tbDownloadDir.Margin = New System.Windows.Forms.Padding(4)
        Me.tbDownloadDir.Name = "tbDownloadDir"
        Me.tbDownloadDir.ReadOnly = True
        Me.tbDownloadDir.Size = New System.Drawing.Size(791, 22)
        Me.tbDownloadDir.TabIndex = 4
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(932, 597)
        Me.btnCancel.Margin = New System.Windows.Forms.Padding(4)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(100, 28)
        Me.btnCancel.TabIndex = 8
        Me.btnCancel.Text = "Close"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnQueryProducts
        '
        Me.btnQueryProducts.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnQueryProducts.Location = New System.Drawing.Point(339, 21)
        Me.btnQueryProducts.Margin = New System.Windows.Forms.Padding(4)
        Me.btnQueryProducts.Name = "btnQueryProducts"
        Me.btnQueryProducts.Size = New System.Drawing.Size(167, 28)
        Me.btnQueryProducts.TabIndex = 2
        Me.btnQueryProducts.Text = "Query Products"
        Me.btnQueryProducts.UseVisualStyleBackColor = True
        '
        'gbAvailableDataProducts
        '
        Me.gbAvailableDataProducts.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gbAvailableDataProducts.Controls.Add(Me.btnApplyFilter)
        Me.gbAvailableDataProducts.Controls.Add(Me.lblFilter)
        Me.gbAvailableDataProducts.Controls.Add(Me.lblTotalProducts)
        Me.gbAvailableDataProducts.Controls.Add(Me.Label5)
        Me.gbAvailableDataProducts.Controls.Add(Me.chbShowSelectedLast)
        Me.gbAvailableDataProducts.Controls.Add(Me.lblTotalSize)
        Me.gbAvailableDataProducts.Controls.Add(Me.btnUncheckSelectedRows)
        Me.gbAvailableDataProducts.Controls.Add(Me.Label1)
        Me.gbAvailableDataProducts.Controls.Add(Me.btnCheckSelectedRows)
        Me.gbAvailableDataProducts.Controls.Add(Me.chbOnlyShowSelected)
        Me.gbAvailableDataProducts.Controls.Add(Me.chbG)
        Me.gbAvailableDataProducts.Controls.Add(Me.chbOther)
        Me.gbAvailableDataProducts.Controls.Add(Me.tbCustom)
        Me.gbAvailableDataProducts.Controls.Add(Me.dgv)
        Me.gbAvailableDataProducts.Controls.Add(Me.chbF)
        Me.gbAvailableDataProducts.Controls.Add(Me.chbA)
        Me.gbAvailableDataProducts.Controls.Add(Me.chbE)
        Me.gbAvailableDataProducts.Controls.Add(Me.chbB)
        Me.gbAvailableDataProducts.Controls.Add(Me.chbD)
        Me.gbAvailableDataProducts.Controls.Add(Me.chbC)
        Me.gbAvailableDataProducts.Location = New System.Drawing.Point(16, 148)
        Me.gbAvailableDataProducts.Margin = New System.Windows.Forms.Padding(4)
        Me.gbAvailableDataProducts.Name = "gbAvailableDataProducts"
        Me.gbAvailableDataProducts.Padding = New System.Windows.Forms.Padding(4)
        Me.gbAvailableDataProducts.Size = New System.Drawing.Size(1016, 409)
        Me.gbAvailableDataProducts.TabIndex = 2
        Me.gbAvailableDataProducts.TabStop = False
        Me.gbAvailableDataProducts.Text = "Available Data Products"
        '
        'btnApplyFilter
        '
        Me.btnApplyFilter.Location = New System.Drawing.Point(656, 18)
        Me.btnApplyFilter.Margin = New System.Windows.Forms.Padding(4)
        Me.btnApplyFilter.Name = "btnApplyFilter"
        Me.btnApplyFilter.Size = New System.Drawing.Size(63, 28)
        Me.btnApplyFilter.TabIndex = 9
        Me.btnApplyFilter.Text = "Apply"
        Me.btnApplyFilter.UseVisualStyleBackColor = True
        Me.btnApplyFilter.Visible = False
        '
        'lblFilter
        '
        Me.lblFilter.AutoSize = True
        Me.lblFilter.Location = New System.Drawing.Point(468, 26)
        Me.lblFilter.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblFilter.Name = "lblFilter"
        Me.lblFilter.Size = New System.Drawing.Size(39, 16)
        Me.lblFilter.TabIndex = 7
        Me.lblFilter.Text = "Filter:"
        Me.lblFilter.Visible = False
        '
        'lblTotalProducts
        '
        Me.lblTotalProducts.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblTotalProducts.AutoSize = True
        Me.lblTotalProducts.Location = New System.Drawing.Point(630, 378)
        Me.lblTotalProducts.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblTotalProducts.Name = "lblTotalProducts"
        Me.lblTotalProducts.Size = New System.Drawing.Size(0, 16)
        Me.lblTotalProducts.TabIndex = 16
        '
        'Label5
        '
        Me.Label5.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(468, 379)
        Me.Label5.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(148, 16)
        Me.Label5.TabIndex = 15
        Me.Label5.Text = "Products for Download: "
        '
        'chbShowSelectedLast
        '
        Me.chbShowSelectedLast.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chbShowSelectedLast.AutoSize = True
        Me.chbShowSelectedLast.Location = New System.Drawing.Point(696, 23)
        Me.chbShowSelectedLast.Margin = New System.Windows.Forms.Padding(4)
        Me.chbShowSelectedLast.Name = "chbShowSelectedLast"
        Me.chbShowSelectedLast.Size = New System.Drawing.Size(144, 20)
        Me.chbShowSelectedLast.TabIndex = 10
        Me.chbShowSelectedLast.Text = "Show Selected Last"
        Me.chbShowSelectedLast.UseVisualStyleBackColor = True
        Me.chbShowSelectedLast.Visible = False
        '
        'lblTotalSize
        '
        Me.lblTotalSize.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblTotalSize.AutoSize = True
        Me.lblTotalSize.Location = New System.Drawing.Point(940, 379)
        Me.lblTotalSize.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblTotalSize.Name = "lblTotalSize"
        Me.lblTotalSize.Size = New System.Drawing.Size(62, 16)
        Me.lblTotalSize.TabIndex = 18
        Me.lblTotalSize.Text = "Unknown"
        Me.lblTotalSize.TextAlign = System.Drawing.ContentAlignment.TopRight
        Me.ToolTip1.SetToolTip(Me.lblTotalSize, "Estimated file size based on product metadata.  May be incorrect.")
        '
        'btnUncheckSelectedRows
        '
        Me.btnUncheckSelectedRows.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnUncheckSelectedRows.Image = My.Resources.Resources.download_remove_16
        Me.btnUncheckSelectedRows.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnUncheckSelectedRows.Location = New System.Drawing.Point(216, 372)
        Me.btnUncheckSelectedRows.Margin = New System.Windows.Forms.Padding(4)
        Me.btnUncheckSelectedRows.Name = "btnUncheckSelectedRows"
        Me.btnUncheckSelectedRows.Size = New System.Drawing.Size(200, 28)
        Me.btnUncheckSelectedRows.TabIndex = 14
        Me.btnUncheckSelectedRows.Text = "Remove Selected"
        Me.ToolTip1.SetToolTip(Me.btnUncheckSelectedRows, "Remove selected Product from Downloads list")
        Me.btnUncheckSelectedRows.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(766, 378)
        Me.Label1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(166, 16)
        Me.Label1.TabIndex = 17
        Me.Label1.Text = "Estimated Download Size: "
        Me.ToolTip1.SetToolTip(Me.Label1, "Estimated file size based on product metadata.  May be incorrect.")
        '
        'btnCheckSelectedRows
        '
        Me.btnCheckSelectedRows.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnCheckSelectedRows.Image = My.Resources.Resources.download_add_16
        Me.btnCheckSelectedRows.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnCheckSelectedRows.Location = New System.Drawing.Point(8, 372)
        Me.btnCheckSelectedRows.Margin = New System.Windows.Forms.Padding(4)
        Me.btnCheckSelectedRows.Name = "btnCheckSelectedRows"
        Me.btnCheckSelectedRows.Size = New System.Drawing.Size(200, 28)
        Me.btnCheckSelectedRows.TabIndex = 13
        Me.btnCheckSelectedRows.Text = "Add Selected"
        Me.ToolTip1.SetToolTip(Me.btnCheckSelectedRows, "Add selected Product to Downloads list")
        Me.btnCheckSelectedRows.UseVisualStyleBackColor = True
        '
        'chbOnlyShowSelected
        '
        Me.chbOnlyShowSelected.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chbOnlyShowSelected.AutoSize = True
        Me.chbOnlyShowSelected.Image = CType(resources.GetObject("chbOnlyShowSelected.Image"), System.Drawing.Image)
        Me.chbOnlyShowSelected.ImageAlign = System.Drawing.ContentAlignment.TopRight
        Me.chbOnlyShowSelected.Location = New System.Drawing.Point(894, 21)
        Me.chbOnlyShowSelected.Margin = New System.Windows.Forms.Padding(4)
        Me.chbOnlyShowSelected.Name = "chbOnlyShowSelected"
        Me.chbOnlyShowSelected.Size = New System.Drawing.Size(108, 20)
        Me.chbOnlyShowSelected.TabIndex = 11
        Me.chbOnlyShowSelected.Text = "Only Show "
        Me.chbOnlyShowSelected.TextImageRelation = System.Windows.Forms.TextImageRelation.TextBeforeImage
        Me.chbOnlyShowSelected.UseVisualStyleBackColor = True
        Me.chbOnlyShowSelected.Visible = False
        '
        'chbG
        '
        Me.chbG.AutoSize = True
        Me.chbG.Location = New System.Drawing.Point(403, 23)
        Me.chbG.Margin = New System.Windows.Forms.Padding(4)
        Me.chbG.Name = "chbG"
        Me.chbG.Size = New System.Drawing.Size(48, 20)
        Me.chbG.TabIndex = 6
        Me.chbG.Text = "g m"
        Me.chbG.UseVisualStyleBackColor = True
        Me.chbG.Visible = False
        '
        'chbOther
        '
        Me.chbOther.AutoSize = True
        Me.chbOther.Location = New System.Drawing.Point(923, 23)
        Me.chbOther.Margin = New System.Windows.Forms.Padding(4)
        Me.chbOther.Name = "chbOther"
        Me.chbOther.Size = New System.Drawing.Size(58, 20)
        Me.chbOther.TabIndex = 8
        Me.chbOther.Text = "Other"
        Me.chbOther.UseVisualStyleBackColor = True
        Me.chbOther.Visible = False
        '
        'tbCustom
        '
        Me.tbCustom.Location = New System.Drawing.Point(515, 21)
        Me.tbCustom.Margin = New System.Windows.Forms.Padding(4)
        Me.tbCustom.Name = "tbCustom"
        Me.tbCustom.Size = New System.Drawing.Size(132, 22)
        Me.tbCustom.TabIndex = 8
        Me.tbCustom.Visible = False
        '
        'dgv
        '
        Me.dgv.AllowUserToAddRows = False
        Me.dgv.AllowUserToDeleteRows = False
        Me.dgv.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgv.ColumnHeadersHeight = 29
        Me.dgv.Location = New System.Drawing.Point(4, 50)
        Me.dgv.Margin = New System.Windows.Forms.Padding(4)
        Me.dgv.Name = "dgv"
        Me.dgv.ReadOnly = True
        Me.dgv.RowHeadersWidth = 51
        Me.dgv.Size = New System.Drawing.Size(999, 314)
        Me.dgv.TabIndex = 12
        '
        'chbF
        '
        Me.chbF.AutoSize = True
        Me.chbF.Location = New System.Drawing.Point(341, 23)
        Me.chbF.Margin = New System.Windows.Forms.Padding(4)
        Me.chbF.Name = "chbF"
        Me.chbF.Size = New System.Drawing.Size(43, 20)
        Me.chbF.TabIndex = 5
        Me.chbF.Text = "f m"
        Me.chbF.UseVisualStyleBackColor = True
        Me.chbF.Visible = False
        '
        'chbA
        '
        Me.chbA.AutoSize = True
        Me.chbA.Location = New System.Drawing.Point(15, 23)
        Me.chbA.Margin = New System.Windows.Forms.Padding(4)
        Me.chbA.Name = "chbA"
        Me.chbA.Size = New System.Drawing.Size(48, 20)
        Me.chbA.TabIndex = 0
        Me.chbA.Text = "a m"
        Me.chbA.UseVisualStyleBackColor = True
        Me.chbA.Visible = False
        '
        'chbE
        '
        Me.chbE.AutoSize = True
        Me.chbE.Location = New System.Drawing.Point(276, 23)
        Me.chbE.Margin = New System.Windows.Forms.Padding(4)
        Me.chbE.Name = "chbE"
        Me.chbE.Size = New System.Drawing.Size(48, 20)
        Me.chbE.TabIndex = 4
        Me.chbE.Text = "e m"
        Me.chbE.UseVisualStyleBackColor = True
        Me.chbE.Visible = False
        '
        'chbB
        '
        Me.chbB.AutoSize = True
        Me.chbB.Location = New System.Drawing.Point(80, 23)
        Me.chbB.Margin = New System.Windows.Forms.Padding(4)
        Me.chbB.Name = "chbB"
        Me.chbB.Size = New System.Drawing.Size(48, 20)
        Me.chbB.TabIndex = 1
        Me.chbB.Text = "b m"
        Me.chbB.UseVisualStyleBackColor = True
        Me.chbB.Visible = False
        '
        'chbD
        '
        Me.chbD.AutoSize = True
        Me.chbD.Location = New System.Drawing.Point(211, 23)
        Me.chbD.Margin = New System.Windows.Forms.Padding(4)
        Me.chbD.Name = "chbD"
        Me.chbD.Size = New System.Drawing.Size(48, 20)
        Me.chbD.TabIndex = 3
        Me.chbD.Text = "d m"
        Me.chbD.UseVisualStyleBackColor = True
        Me.chbD.Visible = False
        '
        'chbC
        '
        Me.chbC.AutoSize = True
        Me.chbC.Location = New System.Drawing.Point(145, 23)
        Me.chbC.Margin = New System.Windows.Forms.Padding(4)
        Me.chbC.Name = "chbC"
        Me.chbC.Size = New System.Drawing.Size(47, 20)
        Me.chbC.TabIndex = 2
        Me.chbC.Text = "c m"
        Me.chbC.UseVisualStyleBackColor = True
        Me.chbC.Visible = False
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOK.Location = New System.Drawing.Point(724, 597)
        Me.btnOK.Margin = New System.Windows.Forms.Padding(4)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(200, 28)
        Me.btnOK.TabIndex = 7
        Me.btnOK.Text = "Start Download"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(13, 25)
        Me.Label6.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(77, 16)
        Me.Label6.TabIndex = 0
        Me.Label6.Text = "Data Type: "
        '
        'cbDataType
        '
        Me.cbDataType.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbDataType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbDataType.FormattingEnabled = True
        Me.cbDataType.Location = New System.Drawing.Point(131, 22)
        Me.cbDataType.Margin = New System.Windows.Forms.Padding(4)
        Me.cbDataType.Name = "cbDataType"
        Me.cbDataType.Size = New System.Drawing.Size(200, 24)
        Me.cbDataType.TabIndex = 1
        '
        'pbStatus
        '
        Me.pbStatus.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pbStatus.Image = CType(resources.GetObject("pbStatus.Image"), System.Drawing.Image)
        Me.pbStatus.Location = New System.Drawing.Point(500, 20)
        Me.pbStatus.Margin = New System.Windows.Forms.Padding(4)
        Me.pbStatus.Name = "pbStatus"
        Me.pbStatus.Size = New System.Drawing.Size(31, 28)
        Me.pbStatus.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.pbStatus.TabIndex = 25
        Me.pbStatus.TabStop = False
        Me.pbStatus.Visible = False
        '
        'pingTimer
        '
        Me.pingTimer.Interval = 300000
        '
        'chbOpenFolderAfterDownload
        '
        Me.chbOpenFolderAfterDownload.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chbOpenFolderAfterDownload.AutoSize = True
        Me.chbOpenFolderAfterDownload.Checked = True
        Me.chbOpenFolderAfterDownload.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chbOpenFolderAfterDownload.Location = New System.Drawing.Point(25, 603)
        Me.chbOpenFolderAfterDownload.Margin = New System.Windows.Forms.Padding(4)
        Me.chbOpenFolderAfterDownload.Name = "chbOpenFolderAfterDownload"
        Me.chbOpenFolderAfterDownload.Size = New System.Drawing.Size(283, 20)
        Me.chbOpenFolderAfterDownload.TabIndex = 6
        Me.chbOpenFolderAfterDownload.Text = "Open Folder After Files Finish Downloading"
        Me.chbOpenFolderAfterDownload.UseVisualStyleBackColor = True
        '
        'gpQuery
        '
        Me.gpQuery.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gpQuery.Controls.Add(Me.cbDataType)
        Me.gpQuery.Controls.Add(Me.pbQueryProducts)
        Me.gpQuery.Controls.Add(Me.btnQueryProducts)
        Me.gpQuery.Controls.Add(Me.pbStatus)
        Me.gpQuery.Controls.Add(Me.Label6)
        Me.gpQuery.Location = New System.Drawing.Point(16, 86)
        Me.gpQuery.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.gpQuery.Name = "gpQuery"
        Me.gpQuery.Padding = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.gpQuery.Size = New System.Drawing.Size(1016, 55)
        Me.gpQuery.TabIndex = 1
        Me.gpQuery.TabStop = False
        Me.gpQuery.Text = "Product Query"
        '
        'pbQueryProducts
        '
        Me.pbQueryProducts.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pbQueryProducts.Location = New System.Drawing.Point(539, 20)
        Me.pbQueryProducts.Margin = New System.Windows.Forms.Padding(4)
        Me.pbQueryProducts.Name = "pbQueryProducts"
        Me.pbQueryProducts.Size = New System.Drawing.Size(465, 28)
        Me.pbQueryProducts.Status = "Querying products, one moment please."
        Me.pbQueryProducts.Style = System.Windows.Forms.ProgressBarStyle.Marquee
        Me.pbQueryProducts.TabIndex = 3
        Me.pbQueryProducts.Visible = False
        '
        'AddWebTerrain
        '
        Me.AcceptButton = Me.btnApplyFilter
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(1045, 641)
        Me.Controls.Add(Me.gpQuery)
        Me.Controls.Add(Me.chbOpenFolderAfterDownload)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.gbAvailableDataProducts)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnBrowseTiff)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.tbDownloadDir)
        Me.Controls.Add(Me.GroupBox1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.Name = "AddWebTerrain"
        Me.Text = "Add Web Terrain"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.gbAvailableDataProducts.ResumeLayout(False)
        Me.gbAvailableDataProducts.PerformLayout()
        CType(Me.dgv, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pbStatus, System.ComponentModel.ISupportInitialize).EndInit()
        Me.gpQuery.ResumeLayout(False)
        Me.gpQuery.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
