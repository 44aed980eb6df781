<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class LayerProperties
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
    Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
    Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
    Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
    Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(LayerProperties))
    Me.tabFeatures = New System.Windows.Forms.TabPage()
    Me.btnSelectColumnGroups = New System.Windows.Forms.Button()
    Me.btnImportFeatures = New System.Windows.Forms.Button()
    Me.btnInfo = New System.Windows.Forms.Button()
    Me.lblSourceLabel = New System.Windows.Forms.Label()
    Me.lblSource = New System.Windows.Forms.Label()
    Me.chkShowSelected = New System.Windows.Forms.CheckBox()
    Me.btnZoomToSelected = New System.Windows.Forms.Button()
    Me.dgvFeature = New System.Windows.Forms.DataGridView()
    Me.btnSource = New System.Windows.Forms.Button()
    Me.tabSymbology = New System.Windows.Forms.TabPage()
    Me.btnResetSymbology = New System.Windows.Forms.Button()
    Me.btnPasteSymbology = New System.Windows.Forms.Button()
    Me.btnCopySymbology = New System.Windows.Forms.Button()
    Me.lblErrorMessage = New System.Windows.Forms.Label()
    Me.gbOptions = New System.Windows.Forms.GroupBox()
    Me.cklstPlotOptions = New System.Windows.Forms.CheckedListBox()
    Me.gbVector = New System.Windows.Forms.GroupBox()
    Me.btnLabelFeatures = New System.Windows.Forms.Button()
    Me.lblFill = New System.Windows.Forms.Label()
    Me.chkLabelFeatures = New System.Windows.Forms.CheckBox()
    Me.lblLine = New System.Windows.Forms.Label()
    Me.lblPoint = New System.Windows.Forms.Label()
    Me.btnSelectBrush = New System.Windows.Forms.Button()
    Me.btnSelectPen = New System.Windows.Forms.Button()
    Me.btnSelectPointSymbol = New System.Windows.Forms.Button()
    Me.gbSurfaceFill = New System.Windows.Forms.GroupBox()
    Me.cbScreenHistogram = New System.Windows.Forms.CheckBox()
    Me.btnHillshade = New System.Windows.Forms.Button()
    Me.cboZFactor = New System.Windows.Forms.ComboBox()
    Me.lblZFactor = New System.Windows.Forms.Label()
    Me.chkHillShade = New System.Windows.Forms.CheckBox()
    Me.lblContourColor = New System.Windows.Forms.Label()
    Me.chkSurface = New System.Windows.Forms.CheckBox()
    Me.btnContour = New System.Windows.Forms.Button()
    Me.cboContourInterval = New System.Windows.Forms.ComboBox()
    Me.cboStretch = New System.Windows.Forms.ComboBox()
    Me.lblInterval = New System.Windows.Forms.Label()
    Me.Label1 = New System.Windows.Forms.Label()
    Me.chkContours = New System.Windows.Forms.CheckBox()
    Me.picSurfaceFill = New System.Windows.Forms.PictureBox()
    Me.btnSelectSurfaceFill = New System.Windows.Forms.Button()
    Me.tbTransparency = New System.Windows.Forms.TrackBar()
    Me.tabControl = New System.Windows.Forms.TabControl()
    Me.tabRasterSources = New System.Windows.Forms.TabPage()
    Me.lblHdfFilename = New System.Windows.Forms.Label()
    Me.lblHdfFilenameLabel = New System.Windows.Forms.Label()
    Me.dgvSources = New System.Windows.Forms.DataGridView()
    Me.tabFeatures.SuspendLayout()
    CType(Me.dgvFeature, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.tabSymbology.SuspendLayout()
    Me.gbOptions.SuspendLayout()
    Me.gbVector.SuspendLayout()
    Me.gbSurfaceFill.SuspendLayout()
    CType(Me.picSurfaceFill, System.ComponentModel.ISupportInitialize).BeginInit()
    CType(Me.tbTransparency, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.tabControl.SuspendLayout()
    Me.tabRasterSources.SuspendLayout()
    CType(Me.dgvSources, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.SuspendLayout()
    '
    'tabFeatures
    '
    Me.tabFeatures.BackColor = System.Drawing.SystemColors.Control
    Me.tabFeatures.Controls.Add(Me.btnSelectColumnGroups)
    Me.tabFeatures.Controls.Add(Me.btnImportFeatures)
    Me.tabFeatures.Controls.Add(Me.btnInfo)
    Me.tabFeatures.Controls.Add(Me.lblSourceLabel)
    Me.tabFeatures.Controls.Add(Me.lblSource)
    Me.tabFeatures.Controls.Add(Me.chkShowSelected)
    Me.tabFeatures.Controls.Add(Me.btnZoomToSelected)
    Me.tabFeatures.Controls.Add(Me.dgvFeature)
    Me.tabFeatures.Controls.Add(Me.btnSource)
    Me.tabFeatures.Location = New System.Drawing.Point(4, 25)
    Me.tabFeatures.Margin = New System.Windows.Forms.Padding(5)
    Me.tabFeatures.Name = "tabFeatures"
    Me.tabFeatures.Padding = New System.Windows.Forms.Padding(4)
    Me.tabFeatures.Size = New System.Drawing.Size(901, 513)
    Me.tabFeatures.TabIndex = 1
    Me.tabFeatures.Text = "Features"
    '
    'btnSelectColumnGroups
    '
    Me.btnSelectColumnGroups.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.btnSelectColumnGroups.Location = New System.Drawing.Point(751, 12)
    Me.btnSelectColumnGroups.Margin = New System.Windows.Forms.Padding(4, 2, 4, 2)
    Me.btnSelectColumnGroups.Name = "btnSelectColumnGroups"
    Me.btnSelectColumnGroups.Size = New System.Drawing.Size(143, 25)
    Me.btnSelectColumnGroups.TabIndex = 98
    Me.btnSelectColumnGroups.Text = "Select Columns"
    Me.btnSelectColumnGroups.UseVisualStyleBackColor = True
    '
    'btnImportFeatures
    '
    Me.btnImportFeatures.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.btnImportFeatures.Location = New System.Drawing.Point(747, 480)
    Me.btnImportFeatures.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
    Me.btnImportFeatures.Name = "btnImportFeatures"
    Me.btnImportFeatures.Size = New System.Drawing.Size(147, 25)
    Me.btnImportFeatures.TabIndex = 97
    Me.btnImportFeatures.Text = "Import Features"
    Me.btnImportFeatures.UseVisualStyleBackColor = True
    '
    'btnInfo
    '
    Me.btnInfo.Font = New System.Drawing.Font("Modern No. 20", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.btnInfo.Location = New System.Drawing.Point(8, 7)
    Me.btnInfo.Margin = New System.Windows.Forms.Padding(4)
    Me.btnInfo.Name = "btnInfo"
    Me.btnInfo.Size = New System.Drawing.Size(32, 30)
    Me.btnInfo.TabIndex = 95
    Me.btnInfo.Text = "i"
    Me.btnInfo.TextAlign = System.Drawing.ContentAlignment.TopCenter
    Me.btnInfo.UseVisualStyleBackColor = True
    '
    'lblSourceLabel
    '
    Me.lblSourceLabel.AutoSize = True
    Me.lblSourceLabel.Location = New System.Drawing.Point(49, 15)
    Me.lblSourceLabel.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
    Me.lblSourceLabel.Name = "lblSourceLabel"
    Me.lblSourceLabel.Size = New System.Drawing.Size(57, 17)
    Me.lblSourceLabel.TabIndex = 6
    Me.lblSourceLabel.Text = "Source:"
    '
    'lblSource
    '
    Me.lblSource.AutoSize = True
    Me.lblSource.Location = New System.Drawing.Point(116, 15)
    Me.lblSource.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
    Me.lblSource.Name = "lblSource"
    Me.lblSource.Size = New System.Drawing.Size(635, 17)
    Me.lblSource.TabIndex = 5
    Me.lblSource.Text = ".                                                                                                                                         (source file)"
    '
    'chkShowSelected
    '
    Me.chkShowSelected.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
    Me.chkShowSelected.AutoSize = True
    Me.chkShowSelected.Location = New System.Drawing.Point(8, 630)
    Me.chkShowSelected.Margin = New System.Windows.Forms.Padding(4)
    Me.chkShowSelected.Name = "chkShowSelected"
    Me.chkShowSelected.Size = New System.Drawing.Size(156, 21)
    Me.chkShowSelected.TabIndex = 4
    Me.chkShowSelected.Text = "Only Show Selected"
    Me.chkShowSelected.UseVisualStyleBackColor = True
    '
    'btnZoomToSelected
    '
    Me.btnZoomToSelected.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
    Me.btnZoomToSelected.Location = New System.Drawing.Point(8, 479)
    Me.btnZoomToSelected.Margin = New System.Windows.Forms.Padding(4)
    Me.btnZoomToSelected.Name = "btnZoomToSelected"
    Me.btnZoomToSelected.Size = New System.Drawing.Size(167, 25)
    Me.btnZoomToSelected.TabIndex = 1
    Me.btnZoomToSelected.Text = "Zoom to Selected"
    Me.btnZoomToSelected.UseVisualStyleBackColor = True
    '
    'dgvFeature
    '
    Me.dgvFeature.AllowUserToAddRows = False
    Me.dgvFeature.AllowUserToDeleteRows = False
    Me.dgvFeature.AllowUserToOrderColumns = True
    Me.dgvFeature.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.dgvFeature.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
    Me.dgvFeature.Location = New System.Drawing.Point(8, 46)
    Me.dgvFeature.Margin = New System.Windows.Forms.Padding(4)
    Me.dgvFeature.Name = "dgvFeature"
    Me.dgvFeature.ReadOnly = True
    Me.dgvFeature.Size = New System.Drawing.Size(884, 427)
    Me.dgvFeature.TabIndex = 0
    '
    'btnSource
    '
    Me.btnSource.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.btnSource.Location = New System.Drawing.Point(908, 7)
    Me.btnSource.Margin = New System.Windows.Forms.Padding(4)
    Me.btnSource.Name = "btnSource"
    Me.btnSource.Size = New System.Drawing.Size(32, 30)
    Me.btnSource.TabIndex = 7
    Me.btnSource.UseVisualStyleBackColor = True
    '
    'tabSymbology
    '
    Me.tabSymbology.BackColor = System.Drawing.SystemColors.Control
    Me.tabSymbology.Controls.Add(Me.btnResetSymbology)
    Me.tabSymbology.Controls.Add(Me.btnPasteSymbology)
    Me.tabSymbology.Controls.Add(Me.btnCopySymbology)
    Me.tabSymbology.Controls.Add(Me.lblErrorMessage)
    Me.tabSymbology.Controls.Add(Me.gbOptions)
    Me.tabSymbology.Controls.Add(Me.gbVector)
    Me.tabSymbology.Controls.Add(Me.gbSurfaceFill)
    Me.tabSymbology.Location = New System.Drawing.Point(4, 25)
    Me.tabSymbology.Margin = New System.Windows.Forms.Padding(5)
    Me.tabSymbology.Name = "tabSymbology"
    Me.tabSymbology.Padding = New System.Windows.Forms.Padding(4)
    Me.tabSymbology.Size = New System.Drawing.Size(901, 513)
    Me.tabSymbology.TabIndex = 0
    Me.tabSymbology.Text = "Visualization and Information"
    '
    'btnResetSymbology
    '
    Me.btnResetSymbology.Location = New System.Drawing.Point(322, 478)
    Me.btnResetSymbology.Margin = New System.Windows.Forms.Padding(4)
    Me.btnResetSymbology.Name = "btnResetSymbology"
    Me.btnResetSymbology.Size = New System.Drawing.Size(141, 28)
    Me.btnResetSymbology.TabIndex = 24
    Me.btnResetSymbology.Text = "Reset Symbology"
    Me.btnResetSymbology.UseVisualStyleBackColor = True
    '
    'btnPasteSymbology
    '
    Me.btnPasteSymbology.Location = New System.Drawing.Point(165, 478)
    Me.btnPasteSymbology.Margin = New System.Windows.Forms.Padding(4)
    Me.btnPasteSymbology.Name = "btnPasteSymbology"
    Me.btnPasteSymbology.Size = New System.Drawing.Size(145, 28)
    Me.btnPasteSymbology.TabIndex = 23
    Me.btnPasteSymbology.Text = "Paste Symbology"
    Me.btnPasteSymbology.UseVisualStyleBackColor = True
    '
    'btnCopySymbology
    '
    Me.btnCopySymbology.Location = New System.Drawing.Point(8, 478)
    Me.btnCopySymbology.Margin = New System.Windows.Forms.Padding(4)
    Me.btnCopySymbology.Name = "btnCopySymbology"
    Me.btnCopySymbology.Size = New System.Drawing.Size(141, 28)
    Me.btnCopySymbology.TabIndex = 22
    Me.btnCopySymbology.Text = "Copy Symbology"
    Me.btnCopySymbology.UseVisualStyleBackColor = True
    '
    'lblErrorMessage
    '
    Me.lblErrorMessage.AutoSize = True
    Me.lblErrorMessage.Location = New System.Drawing.Point(8, 447)
    Me.lblErrorMessage.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
    Me.lblErrorMessage.MaximumSize = New System.Drawing.Size(1000, 0)
    Me.lblErrorMessage.Name = "lblErrorMessage"
    Me.lblErrorMessage.Size = New System.Drawing.Size(110, 17)
    Me.lblErrorMessage.TabIndex = 22
    Me.lblErrorMessage.Text = "(error message)"
    '
    'gbOptions
    '
    Me.gbOptions.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.gbOptions.Controls.Add(Me.cklstPlotOptions)
    Me.gbOptions.Location = New System.Drawing.Point(509, 7)
    Me.gbOptions.Margin = New System.Windows.Forms.Padding(4)
    Me.gbOptions.Name = "gbOptions"
    Me.gbOptions.Padding = New System.Windows.Forms.Padding(4)
    Me.gbOptions.Size = New System.Drawing.Size(387, 240)
    Me.gbOptions.TabIndex = 13
    Me.gbOptions.TabStop = False
    Me.gbOptions.Text = "Addtional Options"
    '
    'cklstPlotOptions
    '
    Me.cklstPlotOptions.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.cklstPlotOptions.CheckOnClick = True
    Me.cklstPlotOptions.Location = New System.Drawing.Point(8, 20)
    Me.cklstPlotOptions.Margin = New System.Windows.Forms.Padding(4)
    Me.cklstPlotOptions.Name = "cklstPlotOptions"
    Me.cklstPlotOptions.Size = New System.Drawing.Size(369, 208)
    Me.cklstPlotOptions.TabIndex = 1
    Me.cklstPlotOptions.UseTabStops = False
    '
    'gbVector
    '
    Me.gbVector.Controls.Add(Me.btnLabelFeatures)
    Me.gbVector.Controls.Add(Me.lblFill)
    Me.gbVector.Controls.Add(Me.chkLabelFeatures)
    Me.gbVector.Controls.Add(Me.lblLine)
    Me.gbVector.Controls.Add(Me.lblPoint)
    Me.gbVector.Controls.Add(Me.btnSelectBrush)
    Me.gbVector.Controls.Add(Me.btnSelectPen)
    Me.gbVector.Controls.Add(Me.btnSelectPointSymbol)
    Me.gbVector.Location = New System.Drawing.Point(8, 7)
    Me.gbVector.Margin = New System.Windows.Forms.Padding(4)
    Me.gbVector.Name = "gbVector"
    Me.gbVector.Padding = New System.Windows.Forms.Padding(4)
    Me.gbVector.Size = New System.Drawing.Size(503, 100)
    Me.gbVector.TabIndex = 9
    Me.gbVector.TabStop = False
    Me.gbVector.Text = "Vector"
    '
    'btnLabelFeatures
    '
    Me.btnLabelFeatures.Location = New System.Drawing.Point(393, 65)
    Me.btnLabelFeatures.Margin = New System.Windows.Forms.Padding(4)
    Me.btnLabelFeatures.Name = "btnLabelFeatures"
    Me.btnLabelFeatures.Size = New System.Drawing.Size(100, 28)
    Me.btnLabelFeatures.TabIndex = 4
    Me.btnLabelFeatures.Text = "Edit"
    Me.btnLabelFeatures.UseVisualStyleBackColor = True
    '
    'lblFill
    '
    Me.lblFill.AutoSize = True
    Me.lblFill.Location = New System.Drawing.Point(352, 30)
    Me.lblFill.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
    Me.lblFill.Name = "lblFill"
    Me.lblFill.Size = New System.Drawing.Size(29, 17)
    Me.lblFill.TabIndex = 6
    Me.lblFill.Text = "Fill:"
    '
    'chkLabelFeatures
    '
    Me.chkLabelFeatures.AutoSize = True
    Me.chkLabelFeatures.Location = New System.Drawing.Point(15, 70)
    Me.chkLabelFeatures.Margin = New System.Windows.Forms.Padding(4)
    Me.chkLabelFeatures.Name = "chkLabelFeatures"
    Me.chkLabelFeatures.Size = New System.Drawing.Size(278, 21)
    Me.chkLabelFeatures.TabIndex = 0
    Me.chkLabelFeatures.Text = "Label Features with Attribute Column(s)"
    Me.chkLabelFeatures.UseVisualStyleBackColor = True
    '
    'lblLine
    '
    Me.lblLine.AutoSize = True
    Me.lblLine.Location = New System.Drawing.Point(180, 27)
    Me.lblLine.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
    Me.lblLine.Name = "lblLine"
    Me.lblLine.Size = New System.Drawing.Size(39, 17)
    Me.lblLine.TabIndex = 5
    Me.lblLine.Text = "Line:"
    '
    'lblPoint
    '
    Me.lblPoint.AutoSize = True
    Me.lblPoint.Location = New System.Drawing.Point(8, 27)
    Me.lblPoint.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
    Me.lblPoint.Name = "lblPoint"
    Me.lblPoint.Size = New System.Drawing.Size(44, 17)
    Me.lblPoint.TabIndex = 4
    Me.lblPoint.Text = "Point:"
    '
    'btnSelectBrush
    '
    Me.btnSelectBrush.Location = New System.Drawing.Point(395, 23)
    Me.btnSelectBrush.Margin = New System.Windows.Forms.Padding(4)
    Me.btnSelectBrush.Name = "btnSelectBrush"
    Me.btnSelectBrush.Size = New System.Drawing.Size(100, 28)
    Me.btnSelectBrush.TabIndex = 3
    Me.btnSelectBrush.UseVisualStyleBackColor = True
    '
    'btnSelectPen
    '
    Me.btnSelectPen.Location = New System.Drawing.Point(228, 21)
    Me.btnSelectPen.Margin = New System.Windows.Forms.Padding(4)
    Me.btnSelectPen.Name = "btnSelectPen"
    Me.btnSelectPen.Size = New System.Drawing.Size(100, 28)
    Me.btnSelectPen.TabIndex = 1
    Me.btnSelectPen.UseVisualStyleBackColor = True
    '
    'btnSelectPointSymbol
    '
    Me.btnSelectPointSymbol.Location = New System.Drawing.Point(61, 21)
    Me.btnSelectPointSymbol.Margin = New System.Windows.Forms.Padding(4)
    Me.btnSelectPointSymbol.Name = "btnSelectPointSymbol"
    Me.btnSelectPointSymbol.Size = New System.Drawing.Size(100, 28)
    Me.btnSelectPointSymbol.TabIndex = 0
    Me.btnSelectPointSymbol.UseVisualStyleBackColor = True
    '
    'gbSurfaceFill
    '
    Me.gbSurfaceFill.Controls.Add(Me.cbScreenHistogram)
    Me.gbSurfaceFill.Controls.Add(Me.btnHillshade)
    Me.gbSurfaceFill.Controls.Add(Me.cboZFactor)
    Me.gbSurfaceFill.Controls.Add(Me.lblZFactor)
    Me.gbSurfaceFill.Controls.Add(Me.chkHillShade)
    Me.gbSurfaceFill.Controls.Add(Me.lblContourColor)
    Me.gbSurfaceFill.Controls.Add(Me.chkSurface)
    Me.gbSurfaceFill.Controls.Add(Me.btnContour)
    Me.gbSurfaceFill.Controls.Add(Me.cboContourInterval)
    Me.gbSurfaceFill.Controls.Add(Me.cboStretch)
    Me.gbSurfaceFill.Controls.Add(Me.lblInterval)
    Me.gbSurfaceFill.Controls.Add(Me.Label1)
    Me.gbSurfaceFill.Controls.Add(Me.chkContours)
    Me.gbSurfaceFill.Controls.Add(Me.picSurfaceFill)
    Me.gbSurfaceFill.Controls.Add(Me.btnSelectSurfaceFill)
    Me.gbSurfaceFill.Controls.Add(Me.tbTransparency)
    Me.gbSurfaceFill.Location = New System.Drawing.Point(9, 114)
    Me.gbSurfaceFill.Margin = New System.Windows.Forms.Padding(4)
    Me.gbSurfaceFill.Name = "gbSurfaceFill"
    Me.gbSurfaceFill.Padding = New System.Windows.Forms.Padding(4)
    Me.gbSurfaceFill.Size = New System.Drawing.Size(501, 329)
    Me.gbSurfaceFill.TabIndex = 8
    Me.gbSurfaceFill.TabStop = False
    Me.gbSurfaceFill.Text = "Surface"
    '
    'cbScreenHistogram
    '
    Me.cbScreenHistogram.AutoSize = True
    Me.cbScreenHistogram.Location = New System.Drawing.Point(342, 54)
    Me.cbScreenHistogram.Margin = New System.Windows.Forms.Padding(4)
    Me.cbScreenHistogram.Name = "cbScreenHistogram"
    Me.cbScreenHistogram.Size = New System.Drawing.Size(150, 21)
    Me.cbScreenHistogram.TabIndex = 22
    Me.cbScreenHistogram.Text = "Update per Screen"
    Me.cbScreenHistogram.UseVisualStyleBackColor = True
    '
    'btnHillshade
    '
    Me.btnHillshade.Location = New System.Drawing.Point(392, 287)
    Me.btnHillshade.Margin = New System.Windows.Forms.Padding(4)
    Me.btnHillshade.Name = "btnHillshade"
    Me.btnHillshade.Size = New System.Drawing.Size(100, 28)
    Me.btnHillshade.TabIndex = 21
    Me.btnHillshade.Text = "Edit"
    Me.btnHillshade.UseVisualStyleBackColor = True
    '
    'cboZFactor
    '
    Me.cboZFactor.FormattingEnabled = True
    Me.cboZFactor.Items.AddRange(New Object() {"0.1", "0.5", "1", "2", "3", "5", "10"})
    Me.cboZFactor.Location = New System.Drawing.Point(228, 290)
    Me.cboZFactor.Margin = New System.Windows.Forms.Padding(4)
    Me.cboZFactor.Name = "cboZFactor"
    Me.cboZFactor.Size = New System.Drawing.Size(65, 24)
    Me.cboZFactor.TabIndex = 20
    '
    'lblZFactor
    '
    Me.lblZFactor.AutoSize = True
    Me.lblZFactor.Location = New System.Drawing.Point(153, 295)
    Me.lblZFactor.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
    Me.lblZFactor.Name = "lblZFactor"
    Me.lblZFactor.Size = New System.Drawing.Size(65, 17)
    Me.lblZFactor.TabIndex = 19
    Me.lblZFactor.Text = "Z Factor:"
    '
    'chkHillShade
    '
    Me.chkHillShade.AutoSize = True
    Me.chkHillShade.Location = New System.Drawing.Point(11, 294)
    Me.chkHillShade.Margin = New System.Windows.Forms.Padding(4)
    Me.chkHillShade.Name = "chkHillShade"
    Me.chkHillShade.Size = New System.Drawing.Size(116, 21)
    Me.chkHillShade.TabIndex = 18
    Me.chkHillShade.Text = "Plot Hillshade"
    Me.chkHillShade.UseVisualStyleBackColor = True
    '
    'lblContourColor
    '
    Me.lblContourColor.AutoSize = True
    Me.lblContourColor.Location = New System.Drawing.Point(340, 258)
    Me.lblContourColor.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
    Me.lblContourColor.Name = "lblContourColor"
    Me.lblContourColor.Size = New System.Drawing.Size(45, 17)
    Me.lblContourColor.TabIndex = 17
    Me.lblContourColor.Text = "Color:"
    '
    'chkSurface
    '
    Me.chkSurface.AutoSize = True
    Me.chkSurface.Location = New System.Drawing.Point(8, 23)
    Me.chkSurface.Margin = New System.Windows.Forms.Padding(4)
    Me.chkSurface.Name = "chkSurface"
    Me.chkSurface.Size = New System.Drawing.Size(107, 21)
    Me.chkSurface.TabIndex = 14
    Me.chkSurface.Text = "Plot Surface"
    Me.chkSurface.UseVisualStyleBackColor = True
    '
    'btnContour
    '
    Me.btnContour.Location = New System.Drawing.Point(392, 254)
    Me.btnContour.Margin = New System.Windows.Forms.Padding(4)
    Me.btnContour.Name = "btnContour"
    Me.btnContour.Size = New System.Drawing.Size(100, 28)
    Me.btnContour.TabIndex = 16
    Me.btnContour.UseVisualStyleBackColor = True
    '
    'cboContourInterval
    '
    Me.cboContourInterval.FormatString = "N1"
    Me.cboContourInterval.FormattingEnabled = True
    Me.cboContourInterval.Items.AddRange(New Object() {"0.1", "0.5", "1", "2", "4", "5", "10", "20", "40", "50", "80", "100"})
    Me.cboContourInterval.Location = New System.Drawing.Point(227, 255)
    Me.cboContourInterval.Margin = New System.Windows.Forms.Padding(4)
    Me.cboContourInterval.Name = "cboContourInterval"
    Me.cboContourInterval.Size = New System.Drawing.Size(65, 24)
    Me.cboContourInterval.TabIndex = 14
    Me.cboContourInterval.Text = "5"
    '
    'cboStretch
    '
    Me.cboStretch.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
    Me.cboStretch.FormattingEnabled = True
    Me.cboStretch.Location = New System.Drawing.Point(165, 21)
    Me.cboStretch.Margin = New System.Windows.Forms.Padding(4)
    Me.cboStretch.Name = "cboStretch"
    Me.cboStretch.Size = New System.Drawing.Size(160, 24)
    Me.cboStretch.TabIndex = 12
    '
    'lblInterval
    '
    Me.lblInterval.AutoSize = True
    Me.lblInterval.Location = New System.Drawing.Point(159, 258)
    Me.lblInterval.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
    Me.lblInterval.Name = "lblInterval"
    Me.lblInterval.Size = New System.Drawing.Size(58, 17)
    Me.lblInterval.TabIndex = 6
    Me.lblInterval.Text = "Interval:"
    '
    'Label1
    '
    Me.Label1.AutoSize = True
    Me.Label1.Location = New System.Drawing.Point(179, 75)
    Me.Label1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
    Me.Label1.Name = "Label1"
    Me.Label1.Size = New System.Drawing.Size(96, 17)
    Me.Label1.TabIndex = 11
    Me.Label1.Text = "Transparency"
    '
    'chkContours
    '
    Me.chkContours.AutoSize = True
    Me.chkContours.Location = New System.Drawing.Point(11, 257)
    Me.chkContours.Margin = New System.Windows.Forms.Padding(4)
    Me.chkContours.Name = "chkContours"
    Me.chkContours.Size = New System.Drawing.Size(115, 21)
    Me.chkContours.TabIndex = 0
    Me.chkContours.Text = "Plot Contours"
    Me.chkContours.UseVisualStyleBackColor = True
    '
    'picSurfaceFill
    '
    Me.picSurfaceFill.BackColor = System.Drawing.Color.White
    Me.picSurfaceFill.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
    Me.picSurfaceFill.Location = New System.Drawing.Point(15, 54)
    Me.picSurfaceFill.Margin = New System.Windows.Forms.Padding(4)
    Me.picSurfaceFill.Name = "picSurfaceFill"
    Me.picSurfaceFill.Size = New System.Drawing.Size(144, 189)
    Me.picSurfaceFill.TabIndex = 5
    Me.picSurfaceFill.TabStop = False
    '
    'btnSelectSurfaceFill
    '
    Me.btnSelectSurfaceFill.Location = New System.Drawing.Point(393, 18)
    Me.btnSelectSurfaceFill.Margin = New System.Windows.Forms.Padding(4)
    Me.btnSelectSurfaceFill.Name = "btnSelectSurfaceFill"
    Me.btnSelectSurfaceFill.Size = New System.Drawing.Size(100, 28)
    Me.btnSelectSurfaceFill.TabIndex = 3
    Me.btnSelectSurfaceFill.Text = "Edit"
    Me.btnSelectSurfaceFill.UseVisualStyleBackColor = True
    '
    'tbTransparency
    '
    Me.tbTransparency.BackColor = System.Drawing.SystemColors.Control
    Me.tbTransparency.Location = New System.Drawing.Point(208, 95)
    Me.tbTransparency.Margin = New System.Windows.Forms.Padding(4)
    Me.tbTransparency.Maximum = 100
    Me.tbTransparency.Name = "tbTransparency"
    Me.tbTransparency.Orientation = System.Windows.Forms.Orientation.Vertical
    Me.tbTransparency.Size = New System.Drawing.Size(56, 149)
    Me.tbTransparency.TabIndex = 10
    Me.tbTransparency.TickFrequency = 5
    Me.tbTransparency.TickStyle = System.Windows.Forms.TickStyle.TopLeft
    Me.tbTransparency.Value = 100
    '
    'tabControl
    '
    Me.tabControl.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.tabControl.Controls.Add(Me.tabSymbology)
    Me.tabControl.Controls.Add(Me.tabFeatures)
    Me.tabControl.Controls.Add(Me.tabRasterSources)
    Me.tabControl.Location = New System.Drawing.Point(13, 14)
    Me.tabControl.Margin = New System.Windows.Forms.Padding(4)
    Me.tabControl.Name = "tabControl"
    Me.tabControl.SelectedIndex = 0
    Me.tabControl.Size = New System.Drawing.Size(909, 542)
    Me.tabControl.TabIndex = 0
    '
    'tabRasterSources
    '
    Me.tabRasterSources.BackColor = System.Drawing.SystemColors.Control
    Me.tabRasterSources.Controls.Add(Me.lblHdfFilename)
    Me.tabRasterSources.Controls.Add(Me.lblHdfFilenameLabel)
    Me.tabRasterSources.Controls.Add(Me.dgvSources)
    Me.tabRasterSources.Location = New System.Drawing.Point(4, 25)
    Me.tabRasterSources.Margin = New System.Windows.Forms.Padding(5)
    Me.tabRasterSources.Name = "tabRasterSources"
    Me.tabRasterSources.Padding = New System.Windows.Forms.Padding(4)
    Me.tabRasterSources.Size = New System.Drawing.Size(901, 513)
    Me.tabRasterSources.TabIndex = 2
    Me.tabRasterSources.Text = "Source Files"
    '
    'lblHdfFilename
    '
    Me.lblHdfFilename.AutoSize = True
    Me.lblHdfFilename.Location = New System.Drawing.Point(116, 15)
    Me.lblHdfFilename.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
    Me.lblHdfFilename.Name = "lblHdfFilename"
    Me.lblHdfFilename.Size = New System.Drawing.Size(635, 17)
    Me.lblHdfFilename.TabIndex = 8
    Me.lblHdfFilename.Text = ".                                                                                                                                         (source file)"
    '
    'lblHdfFilenameLabel
    '
    Me.lblHdfFilenameLabel.AutoSize = True
    Me.lblHdfFilenameLabel.Location = New System.Drawing.Point(49, 15)
    Me.lblHdfFilenameLabel.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
    Me.lblHdfFilenameLabel.Name = "lblHdfFilenameLabel"
    Me.lblHdfFilenameLabel.Size = New System.Drawing.Size(57, 17)
    Me.lblHdfFilenameLabel.TabIndex = 7
    Me.lblHdfFilenameLabel.Text = "Source:"
    '
    'dgvSources
    '
    Me.dgvSources.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
    DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control
    DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText
    DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
    DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
    DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
    Me.dgvSources.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
    Me.dgvSources.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
    DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
    DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Window
    DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.ControlText
    DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
    DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
    DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
    Me.dgvSources.DefaultCellStyle = DataGridViewCellStyle2
    Me.dgvSources.Location = New System.Drawing.Point(8, 46)
    Me.dgvSources.Margin = New System.Windows.Forms.Padding(4)
    Me.dgvSources.Name = "dgvSources"
    DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
    DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Control
    DataGridViewCellStyle3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.WindowText
    DataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight
    DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText
    DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
    Me.dgvSources.RowHeadersDefaultCellStyle = DataGridViewCellStyle3
    Me.dgvSources.Size = New System.Drawing.Size(884, 460)
    Me.dgvSources.TabIndex = 6
    '
    'LayerProperties
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(924, 562)
    Me.Controls.Add(Me.tabControl)
    Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
    Me.Margin = New System.Windows.Forms.Padding(4)
    Me.Name = "LayerProperties"
    Me.Text = "LayerProperties"
    Me.tabFeatures.ResumeLayout(False)
    Me.tabFeatures.PerformLayout()
    CType(Me.dgvFeature, System.ComponentModel.ISupportInitialize).EndInit()
    Me.tabSymbology.ResumeLayout(False)
    Me.tabSymbology.PerformLayout()
    Me.gbOptions.ResumeLayout(False)
    Me.gbVector.ResumeLayout(False)
    Me.gbVector.PerformLayout()
    Me.gbSurfaceFill.ResumeLayout(False)
    Me.gbSurfaceFill.PerformLayout()
    CType(Me.picSurfaceFill, System.ComponentModel.ISupportInitialize).EndInit()
    CType(Me.tbTransparency, System.ComponentModel.ISupportInitialize).EndInit()
    Me.tabControl.ResumeLayout(False)
    Me.tabRasterSources.ResumeLayout(False)
    Me.tabRasterSources.PerformLayout()
    CType(Me.dgvSources, System.ComponentModel.ISupportInitialize).EndInit()
    Me.ResumeLayout(False)

  End Sub
  Friend WithEvents tabFeatures As System.Windows.Forms.TabPage
  Friend WithEvents chkShowSelected As System.Windows.Forms.CheckBox
  Friend WithEvents btnZoomToSelected As System.Windows.Forms.Button
  Friend WithEvents dgvFeature As System.Windows.Forms.DataGridView
  Friend WithEvents tabSymbology As System.Windows.Forms.TabPage
  Friend WithEvents gbVector As System.Windows.Forms.GroupBox
  Friend WithEvents btnSelectPointSymbol As System.Windows.Forms.Button
  Friend WithEvents gbSurfaceFill As System.Windows.Forms.GroupBox
  Friend WithEvents btnSelectSurfaceFill As System.Windows.Forms.Button
  Friend WithEvents tabControl As System.Windows.Forms.TabControl
  Friend WithEvents gbOptions As System.Windows.Forms.GroupBox
  Friend WithEvents cklstPlotOptions As System.Windows.Forms.CheckedListBox
  Friend WithEvents chkLabelFeatures As System.Windows.Forms.CheckBox
  Friend WithEvents btnLabelFeatures As System.Windows.Forms.Button
  Friend WithEvents tbTransparency As System.Windows.Forms.TrackBar
  Friend WithEvents lblContourColor As System.Windows.Forms.Label
  Friend WithEvents btnContour As System.Windows.Forms.Button
  Friend WithEvents cboContourInterval As System.Windows.Forms.ComboBox
  Friend WithEvents lblInterval As System.Windows.Forms.Label
  Friend WithEvents chkContours As System.Windows.Forms.CheckBox
  Friend WithEvents btnSelectBrush As System.Windows.Forms.Button
  Friend WithEvents btnSelectPen As System.Windows.Forms.Button
  Friend WithEvents lblFill As System.Windows.Forms.Label
  Friend WithEvents lblLine As System.Windows.Forms.Label
  Friend WithEvents lblPoint As System.Windows.Forms.Label
  Friend WithEvents picSurfaceFill As System.Windows.Forms.PictureBox
  Friend WithEvents Label1 As System.Windows.Forms.Label
  Friend WithEvents cboStretch As System.Windows.Forms.ComboBox
  Friend WithEvents btnSource As System.Windows.Forms.Button
  Friend WithEvents lblSourceLabel As System.Windows.Forms.Label
  Friend WithEvents lblSource As System.Windows.Forms.Label
  Friend WithEvents btnInfo As System.Windows.Forms.Button
  Friend WithEvents tabRasterSources As System.Windows.Forms.TabPage
  Friend WithEvents dgvSources As System.Windows.Forms.DataGridView
  Friend WithEvents lblHdfFilename As System.Windows.Forms.Label
  Friend WithEvents lblHdfFilenameLabel As System.Windows.Forms.Label
  Friend WithEvents chkSurface As System.Windows.Forms.CheckBox
  Friend WithEvents btnHillshade As System.Windows.Forms.Button
  Friend WithEvents cboZFactor As System.Windows.Forms.ComboBox
  Friend WithEvents lblZFactor As System.Windows.Forms.Label
  Friend WithEvents chkHillShade As System.Windows.Forms.CheckBox
  Friend WithEvents btnImportFeatures As System.Windows.Forms.Button
  Friend WithEvents lblErrorMessage As System.Windows.Forms.Label
  Friend WithEvents btnPasteSymbology As System.Windows.Forms.Button
  Friend WithEvents btnCopySymbology As System.Windows.Forms.Button
  Friend WithEvents btnSelectColumnGroups As System.Windows.Forms.Button
  Friend WithEvents btnResetSymbology As System.Windows.Forms.Button
  Friend WithEvents cbScreenHistogram As System.Windows.Forms.CheckBox
End Class
