Imports System.Windows.Forms

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MapperOptionProjection
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MapperOptionProjection))
        Me.lblProjection = New System.Windows.Forms.Label()
        Me.txtContents = New System.Windows.Forms.TextBox()
        Me.tbFilename = New System.Windows.Forms.TextBox()
        Me.btnDefaults = New System.Windows.Forms.Button()
        Me.txtBrowse = New System.Windows.Forms.Button()
        Me.rbWarpGDALWarp = New System.Windows.Forms.RadioButton()
        Me.rbWarpAlternate = New System.Windows.Forms.RadioButton()
        Me.lblDefinition = New System.Windows.Forms.Label()
        Me.gbWarpingMethod = New System.Windows.Forms.GroupBox()
        Me.lblFile = New System.Windows.Forms.Label()
        Me.lblUnits = New System.Windows.Forms.Label()
        Me.SqLiteCommandBuilder1 = New System.Data.SQLite.SQLiteCommandBuilder()
        Me.linkSpatialReference = New System.Windows.Forms.LinkLabel()
        Me.lblCorrupt = New System.Windows.Forms.Label()
        Me.pbWarning = New System.Windows.Forms.PictureBox()
        Me.gbWarpingMethod.SuspendLayout()
        CType(Me.pbWarning, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblProjection
        '
        Me.lblProjection.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblProjection.BackColor = System.Drawing.Color.Lavender
        Me.lblProjection.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblProjection.ForeColor = System.Drawing.Color.DimGray
        Me.lblProjection.Location = New System.Drawing.Point(3, 9)
        Me.lblProjection.Name = "lblProjection"
        Me.lblProjection.Size = New System.Drawing.Size(445, 24)
        Me.lblProjection.TabIndex = 80
        Me.lblProjection.Text = "Coordinate Reference System"
        Me.lblProjection.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtContents
        '
        Me.txtContents.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtContents.BackColor = System.Drawing.Color.WhiteSmoke
        Me.txtContents.Location = New System.Drawing.Point(5, 89)
        Me.txtContents.Multiline = True
        Me.txtContents.Name = "txtContents"
        Me.txtContents.ReadOnly = True
        Me.txtContents.Size = New System.Drawing.Size(443, 118)
        Me.txtContents.TabIndex = 84
        '
        'tbFilename
        '
        Me.tbFilename.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbFilename.Location = New System.Drawing.Point(83, 42)
        Me.tbFilename.Name = "tbFilename"
        Me.tbFilename.Size = New System.Drawing.Size(330, 20)
        Me.tbFilename.TabIndex = 82
        '
        'btnDefaults
        '
        Me.btnDefaults.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnDefaults.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnDefaults.Location = New System.Drawing.Point(336, 476)
        Me.btnDefaults.Name = "btnDefaults"
        Me.btnDefaults.Size = New System.Drawing.Size(106, 23)
        Me.btnDefaults.TabIndex = 86
        Me.btnDefaults.Text = "Restore Defaults"
        Me.btnDefaults.UseVisualStyleBackColor = False
        Me.btnDefaults.Visible = False
        '
        'txtBrowse
        '
        Me.txtBrowse.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtBrowse.Image = CType(resources.GetObject("txtBrowse.Image"), System.Drawing.Image)
        Me.txtBrowse.Location = New System.Drawing.Point(418, 39)
        Me.txtBrowse.Name = "txtBrowse"
        Me.txtBrowse.Size = New System.Drawing.Size(24, 24)
        Me.txtBrowse.TabIndex = 81
        Me.txtBrowse.UseVisualStyleBackColor = True
        '
        'rbWarpGDALWarp
        '
        Me.rbWarpGDALWarp.AutoSize = True
        Me.rbWarpGDALWarp.Location = New System.Drawing.Point(13, 18)
        Me.rbWarpGDALWarp.Name = "rbWarpGDALWarp"
        Me.rbWarpGDALWarp.Size = New System.Drawing.Size(165, 17)
        Me.rbWarpGDALWarp.TabIndex = 92
        Me.rbWarpGDALWarp.TabStop = True
        Me.rbWarpGDALWarp.Text = "Default Method (GDAL Warp)"
        Me.rbWarpGDALWarp.UseVisualStyleBackColor = True
        '
        'rbWarpAlternate
        '
        Me.rbWarpAlternate.AutoSize = True
        Me.rbWarpAlternate.Location = New System.Drawing.Point(13, 41)
        Me.rbWarpAlternate.Name = "rbWarpAlternate"
        Me.rbWarpAlternate.Size = New System.Drawing.Size(233, 17)
        Me.rbWarpAlternate.TabIndex = 93
        Me.rbWarpAlternate.TabStop = True
        Me.rbWarpAlternate.Text = "Alternate HEC-RAS Raster Warping Method"
        Me.rbWarpAlternate.UseVisualStyleBackColor = True
        '
        'lblDefinition
        '
        Me.lblDefinition.AutoSize = True
        Me.lblDefinition.Location = New System.Drawing.Point(4, 72)
        Me.lblDefinition.Name = "lblDefinition"
        Me.lblDefinition.Size = New System.Drawing.Size(54, 13)
        Me.lblDefinition.TabIndex = 94
        Me.lblDefinition.Text = "Definition:"
        '
        'gbWarpingMethod
        '
        Me.gbWarpingMethod.Controls.Add(Me.rbWarpGDALWarp)
        Me.gbWarpingMethod.Controls.Add(Me.rbWarpAlternate)
        Me.gbWarpingMethod.Location = New System.Drawing.Point(5, 212)
        Me.gbWarpingMethod.Margin = New System.Windows.Forms.Padding(2)
        Me.gbWarpingMethod.Name = "gbWarpingMethod"
        Me.gbWarpingMethod.Padding = New System.Windows.Forms.Padding(2)
        Me.gbWarpingMethod.Size = New System.Drawing.Size(442, 67)
        Me.gbWarpingMethod.TabIndex = 101
        Me.gbWarpingMethod.TabStop = False
        Me.gbWarpingMethod.Text = "Warping Method"
        '
        'lblFile
        '
        Me.lblFile.AutoSize = True
        Me.lblFile.Location = New System.Drawing.Point(4, 45)
        Me.lblFile.Name = "lblFile"
        Me.lblFile.Size = New System.Drawing.Size(76, 13)
        Me.lblFile.TabIndex = 102
        Me.lblFile.Text = "Projection File:"
        '
        'lblUnits
        '
        Me.lblUnits.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblUnits.AutoSize = True
        Me.lblUnits.Location = New System.Drawing.Point(4, 476)
        Me.lblUnits.Name = "lblUnits"
        Me.lblUnits.Size = New System.Drawing.Size(29, 13)
        Me.lblUnits.TabIndex = 103
        Me.lblUnits.Text = "units"
        '
        'SqLiteCommandBuilder1
        '
        Me.SqLiteCommandBuilder1.DataAdapter = Nothing
        Me.SqLiteCommandBuilder1.QuoteSuffix = "]"
        '
        'linkSpatialReference
        '
        Me.linkSpatialReference.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.linkSpatialReference.AutoSize = True
        Me.linkSpatialReference.LinkArea = New System.Windows.Forms.LinkArea(44, 65)
        Me.linkSpatialReference.Location = New System.Drawing.Point(4, 451)
        Me.linkSpatialReference.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.linkSpatialReference.Name = "linkSpatialReference"
        Me.linkSpatialReference.Size = New System.Drawing.Size(329, 17)
        Me.linkSpatialReference.TabIndex = 104
        Me.linkSpatialReference.TabStop = True
        Me.linkSpatialReference.Text = "Help me find a coordinate reference system: spatialreference.org"
        Me.linkSpatialReference.UseCompatibleTextRendering = True
        '
        'lblCorrupt
        '
        Me.lblCorrupt.Location = New System.Drawing.Point(29, 305)
        Me.lblCorrupt.Name = "lblCorrupt"
        Me.lblCorrupt.Size = New System.Drawing.Size(393, 59)
        Me.lblCorrupt.TabIndex = 105
        Me.lblCorrupt.Text = "Warning: GDAL issued a warning that this projection file is corrupted.  You may e" & _
    "xperience problems using HEC-RAS with this projection file."
        Me.lblCorrupt.Visible = False
        '
        'pbWarning
        '
        Me.pbWarning.Image = CType(resources.GetObject("pbWarning.Image"), System.Drawing.Image)
        Me.pbWarning.Location = New System.Drawing.Point(7, 309)
        Me.pbWarning.Name = "pbWarning"
        Me.pbWarning.Size = New System.Drawing.Size(16, 16)
        Me.pbWarning.TabIndex = 106
        Me.pbWarning.TabStop = False
        Me.pbWarning.Visible = False
        '
        'MapperOptionProjection
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.pbWarning)
        Me.Controls.Add(Me.lblCorrupt)
        Me.Controls.Add(Me.linkSpatialReference)
        Me.Controls.Add(Me.lblUnits)
        Me.Controls.Add(Me.lblFile)
        Me.Controls.Add(Me.gbWarpingMethod)
        Me.Controls.Add(Me.lblDefinition)
        Me.Controls.Add(Me.btnDefaults)
        Me.Controls.Add(Me.txtContents)
        Me.Controls.Add(Me.tbFilename)
        Me.Controls.Add(Me.txtBrowse)
        Me.Controls.Add(Me.lblProjection)
        Me.Name = "MapperOptionProjection"
        Me.Size = New System.Drawing.Size(450, 508)
        Me.gbWarpingMethod.ResumeLayout(False)
        Me.gbWarpingMethod.PerformLayout()
        CType(Me.pbWarning, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblProjection As System.Windows.Forms.Label
    Friend WithEvents txtContents As System.Windows.Forms.TextBox
    Friend WithEvents tbFilename As System.Windows.Forms.TextBox
    Friend WithEvents txtBrowse As System.Windows.Forms.Button
    Friend WithEvents btnDefaults As System.Windows.Forms.Button
    Friend WithEvents rbWarpGDALWarp As System.Windows.Forms.RadioButton
    Friend WithEvents rbWarpAlternate As System.Windows.Forms.RadioButton
    Friend WithEvents lblDefinition As System.Windows.Forms.Label
    Friend WithEvents gbWarpingMethod As System.Windows.Forms.GroupBox
    Friend WithEvents lblFile As System.Windows.Forms.Label
    Friend WithEvents lblUnits As System.Windows.Forms.Label
    Friend WithEvents SqLiteCommandBuilder1 As System.Data.SQLite.SQLiteCommandBuilder
    Friend WithEvents linkSpatialReference As System.Windows.Forms.LinkLabel
    Friend WithEvents lblCorrupt As System.Windows.Forms.Label
    Friend WithEvents pbWarning As System.Windows.Forms.PictureBox

End Class
