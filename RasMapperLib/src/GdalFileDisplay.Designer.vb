<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GdalFileDisplay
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(GdalFileDisplay))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.tbFilename = New System.Windows.Forms.TextBox()
        Me.cmdBrowseFile = New System.Windows.Forms.Button()
        Me.lblDriver = New System.Windows.Forms.Label()
        Me.cbSubdatasets = New System.Windows.Forms.ComboBox()
        Me.dgvRasterMetadata = New System.Windows.Forms.DataGridView()
        Me.dgvKeyColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.dgvValueColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.cbBands = New System.Windows.Forms.ComboBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.dgvBands = New System.Windows.Forms.DataGridView()
        Me.DataGridViewTextBoxColumn1 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn2 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.dgvRasterOther = New System.Windows.Forms.DataGridView()
        Me.DataGridViewTextBoxColumn3 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn4 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.dgvBackingData = New System.Windows.Forms.DataGridView()
        Me.DataGridViewTextBoxColumn5 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn6 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        CType(Me.dgvRasterMetadata, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dgvBands, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dgvRasterOther, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dgvBackingData, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(13, 17)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(65, 17)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Filename"
        '
        'tbFilename
        '
        Me.tbFilename.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbFilename.Enabled = False
        Me.tbFilename.Location = New System.Drawing.Point(84, 15)
        Me.tbFilename.Name = "tbFilename"
        Me.tbFilename.Size = New System.Drawing.Size(872, 22)
        Me.tbFilename.TabIndex = 1
        '
        'cmdBrowseFile
        '
        Me.cmdBrowseFile.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdBrowseFile.Image = CType(resources.GetObject("cmdBrowseFile.Image"), System.Drawing.Image)
        Me.cmdBrowseFile.Location = New System.Drawing.Point(963, 12)
        Me.cmdBrowseFile.Margin = New System.Windows.Forms.Padding(4)
        Me.cmdBrowseFile.Name = "cmdBrowseFile"
        Me.cmdBrowseFile.Size = New System.Drawing.Size(32, 27)
        Me.cmdBrowseFile.TabIndex = 63
        Me.cmdBrowseFile.UseVisualStyleBackColor = True
        '
        'lblDriver
        '
        Me.lblDriver.AutoSize = True
        Me.lblDriver.Location = New System.Drawing.Point(13, 80)
        Me.lblDriver.Name = "lblDriver"
        Me.lblDriver.Size = New System.Drawing.Size(50, 17)
        Me.lblDriver.TabIndex = 64
        Me.lblDriver.Text = "Driver:"
        '
        'cbSubdatasets
        '
        Me.cbSubdatasets.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbSubdatasets.FormattingEnabled = True
        Me.cbSubdatasets.Location = New System.Drawing.Point(84, 43)
        Me.cbSubdatasets.Name = "cbSubdatasets"
        Me.cbSubdatasets.Size = New System.Drawing.Size(872, 24)
        Me.cbSubdatasets.TabIndex = 66
        '
        'dgvRasterMetadata
        '
        Me.dgvRasterMetadata.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgvRasterMetadata.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvRasterMetadata.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.dgvKeyColumn, Me.dgvValueColumn})
        Me.dgvRasterMetadata.Location = New System.Drawing.Point(505, 114)
        Me.dgvRasterMetadata.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.dgvRasterMetadata.Name = "dgvRasterMetadata"
        Me.dgvRasterMetadata.RowHeadersWidth = 51
        Me.dgvRasterMetadata.RowTemplate.Height = 24
        Me.dgvRasterMetadata.Size = New System.Drawing.Size(490, 236)
        Me.dgvRasterMetadata.TabIndex = 67
        '
        'dgvKeyColumn
        '
        Me.dgvKeyColumn.HeaderText = "Key"
        Me.dgvKeyColumn.MinimumWidth = 6
        Me.dgvKeyColumn.Name = "dgvKeyColumn"
        Me.dgvKeyColumn.Width = 125
        '
        'dgvValueColumn
        '
        Me.dgvValueColumn.HeaderText = "Value"
        Me.dgvValueColumn.MinimumWidth = 6
        Me.dgvValueColumn.Name = "dgvValueColumn"
        Me.dgvValueColumn.Width = 125
        '
        'cbBands
        '
        Me.cbBands.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbBands.FormattingEnabled = True
        Me.cbBands.Location = New System.Drawing.Point(103, 370)
        Me.cbBands.Name = "cbBands"
        Me.cbBands.Size = New System.Drawing.Size(217, 24)
        Me.cbBands.TabIndex = 69
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(8, 373)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(52, 17)
        Me.Label3.TabIndex = 68
        Me.Label3.Text = "Bands:"
        '
        'Label4
        '
        Me.Label4.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(902, 95)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(93, 17)
        Me.Label4.TabIndex = 70
        Me.Label4.Text = "File Metadata"
        '
        'dgvBands
        '
        Me.dgvBands.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvBands.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.DataGridViewTextBoxColumn1, Me.DataGridViewTextBoxColumn2})
        Me.dgvBands.Location = New System.Drawing.Point(12, 410)
        Me.dgvBands.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.dgvBands.Name = "dgvBands"
        Me.dgvBands.RowHeadersWidth = 51
        Me.dgvBands.RowTemplate.Height = 24
        Me.dgvBands.Size = New System.Drawing.Size(478, 233)
        Me.dgvBands.TabIndex = 71
        '
        'DataGridViewTextBoxColumn1
        '
        Me.DataGridViewTextBoxColumn1.HeaderText = "Key"
        Me.DataGridViewTextBoxColumn1.MinimumWidth = 6
        Me.DataGridViewTextBoxColumn1.Name = "DataGridViewTextBoxColumn1"
        Me.DataGridViewTextBoxColumn1.Width = 125
        '
        'DataGridViewTextBoxColumn2
        '
        Me.DataGridViewTextBoxColumn2.HeaderText = "Value"
        Me.DataGridViewTextBoxColumn2.MinimumWidth = 6
        Me.DataGridViewTextBoxColumn2.Name = "DataGridViewTextBoxColumn2"
        Me.DataGridViewTextBoxColumn2.Width = 125
        '
        'dgvRasterOther
        '
        Me.dgvRasterOther.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvRasterOther.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.DataGridViewTextBoxColumn3, Me.DataGridViewTextBoxColumn4})
        Me.dgvRasterOther.Location = New System.Drawing.Point(12, 114)
        Me.dgvRasterOther.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.dgvRasterOther.Name = "dgvRasterOther"
        Me.dgvRasterOther.RowHeadersWidth = 51
        Me.dgvRasterOther.RowTemplate.Height = 24
        Me.dgvRasterOther.Size = New System.Drawing.Size(482, 236)
        Me.dgvRasterOther.TabIndex = 72
        '
        'DataGridViewTextBoxColumn3
        '
        Me.DataGridViewTextBoxColumn3.HeaderText = "Key"
        Me.DataGridViewTextBoxColumn3.MinimumWidth = 6
        Me.DataGridViewTextBoxColumn3.Name = "DataGridViewTextBoxColumn3"
        Me.DataGridViewTextBoxColumn3.Width = 125
        '
        'DataGridViewTextBoxColumn4
        '
        Me.DataGridViewTextBoxColumn4.HeaderText = "Value"
        Me.DataGridViewTextBoxColumn4.MinimumWidth = 6
        Me.DataGridViewTextBoxColumn4.Name = "DataGridViewTextBoxColumn4"
        Me.DataGridViewTextBoxColumn4.Width = 125
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(417, 95)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(77, 17)
        Me.Label5.TabIndex = 73
        Me.Label5.Text = "File Details"
        '
        'dgvBackingData
        '
        Me.dgvBackingData.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgvBackingData.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvBackingData.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.DataGridViewTextBoxColumn5, Me.DataGridViewTextBoxColumn6})
        Me.dgvBackingData.Location = New System.Drawing.Point(504, 410)
        Me.dgvBackingData.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.dgvBackingData.Name = "dgvBackingData"
        Me.dgvBackingData.RowHeadersWidth = 51
        Me.dgvBackingData.RowTemplate.Height = 24
        Me.dgvBackingData.Size = New System.Drawing.Size(491, 233)
        Me.dgvBackingData.TabIndex = 74
        '
        'DataGridViewTextBoxColumn5
        '
        Me.DataGridViewTextBoxColumn5.HeaderText = "Key"
        Me.DataGridViewTextBoxColumn5.MinimumWidth = 6
        Me.DataGridViewTextBoxColumn5.Name = "DataGridViewTextBoxColumn5"
        Me.DataGridViewTextBoxColumn5.Width = 125
        '
        'DataGridViewTextBoxColumn6
        '
        Me.DataGridViewTextBoxColumn6.HeaderText = "Value"
        Me.DataGridViewTextBoxColumn6.MinimumWidth = 6
        Me.DataGridViewTextBoxColumn6.Name = "DataGridViewTextBoxColumn6"
        Me.DataGridViewTextBoxColumn6.Width = 125
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(13, 46)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(52, 17)
        Me.Label2.TabIndex = 75
        Me.Label2.Text = "SubDS"
        '
        'Label6
        '
        Me.Label6.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(386, 391)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(104, 17)
        Me.Label6.TabIndex = 76
        Me.Label6.Text = "Band Metadata"
        '
        'Label7
        '
        Me.Label7.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(854, 391)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(141, 17)
        Me.Label7.TabIndex = 77
        Me.Label7.Text = "Band Backing Raster"
        '
        'GdalFileDisplay
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1001, 656)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.dgvBackingData)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.dgvRasterOther)
        Me.Controls.Add(Me.dgvBands)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.cbBands)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.dgvRasterMetadata)
        Me.Controls.Add(Me.cbSubdatasets)
        Me.Controls.Add(Me.lblDriver)
        Me.Controls.Add(Me.cmdBrowseFile)
        Me.Controls.Add(Me.tbFilename)
        Me.Controls.Add(Me.Label1)
        Me.Name = "GdalFileDisplay"
        Me.Text = "GdalFileDisplay"
        CType(Me.dgvRasterMetadata, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dgvBands, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dgvRasterOther, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dgvBackingData, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Label1 As Label
    Friend WithEvents tbFilename As TextBox
    Friend WithEvents cmdBrowseFile As Button
    Friend WithEvents lblDriver As Label
    Friend WithEvents cbSubdatasets As ComboBox
    Friend WithEvents dgvRasterMetadata As DataGridView
    Friend WithEvents dgvKeyColumn As DataGridViewTextBoxColumn
    Friend WithEvents dgvValueColumn As DataGridViewTextBoxColumn
    Friend WithEvents cbBands As ComboBox
    Friend WithEvents Label3 As Label
    Friend WithEvents Label4 As Label
    Friend WithEvents dgvBands As DataGridView
    Friend WithEvents DataGridViewTextBoxColumn1 As DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn2 As DataGridViewTextBoxColumn
    Friend WithEvents dgvRasterOther As DataGridView
    Friend WithEvents DataGridViewTextBoxColumn3 As DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn4 As DataGridViewTextBoxColumn
    Friend WithEvents Label5 As Label
    Friend WithEvents dgvBackingData As DataGridView
    Friend WithEvents DataGridViewTextBoxColumn5 As DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn6 As DataGridViewTextBoxColumn
    Friend WithEvents Label2 As Label
    Friend WithEvents Label6 As Label
    Friend WithEvents Label7 As Label
End Class
