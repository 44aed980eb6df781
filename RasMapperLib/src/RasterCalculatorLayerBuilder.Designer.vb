<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class RasterCalculatorLayerBuilder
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(RasterCalculatorLayerBuilder))
        Me.cboProfileBehavoir = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtRasterName = New System.Windows.Forms.TextBox()
        Me.cboPlanNames = New System.Windows.Forms.ComboBox()
        Me.btnCreate = New System.Windows.Forms.Button()
        Me.cboMapTypes = New System.Windows.Forms.ComboBox()
        Me.cboProfiles = New System.Windows.Forms.ComboBox()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.lblNewLayer = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'cboProfileBehavoir
        '
        Me.cboProfileBehavoir.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboProfileBehavoir.FormattingEnabled = True
        Me.cboProfileBehavoir.Items.AddRange(New Object() {"Plan"})
        Me.cboProfileBehavoir.Location = New System.Drawing.Point(513, 46)
        Me.cboProfileBehavoir.Name = "cboProfileBehavoir"
        Me.cboProfileBehavoir.Size = New System.Drawing.Size(140, 21)
        Me.cboProfileBehavoir.TabIndex = 76
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 17)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(38, 13)
        Me.Label1.TabIndex = 74
        Me.Label1.Text = "Name:"
        '
        'txtRasterName
        '
        Me.txtRasterName.Location = New System.Drawing.Point(75, 14)
        Me.txtRasterName.Name = "txtRasterName"
        Me.txtRasterName.Size = New System.Drawing.Size(140, 20)
        Me.txtRasterName.TabIndex = 74
        Me.txtRasterName.Text = "Raster1"
        '
        'cboPlanNames
        '
        Me.cboPlanNames.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboPlanNames.FormattingEnabled = True
        Me.cboPlanNames.Items.AddRange(New Object() {"Plan"})
        Me.cboPlanNames.Location = New System.Drawing.Point(75, 46)
        Me.cboPlanNames.Name = "cboPlanNames"
        Me.cboPlanNames.Size = New System.Drawing.Size(140, 21)
        Me.cboPlanNames.TabIndex = 69
        '
        'btnCreate
        '
        Me.btnCreate.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCreate.Location = New System.Drawing.Point(414, 136)
        Me.btnCreate.Name = "btnCreate"
        Me.btnCreate.Size = New System.Drawing.Size(156, 23)
        Me.btnCreate.TabIndex = 72
        Me.btnCreate.Text = "Create Raster Definition"
        Me.btnCreate.UseVisualStyleBackColor = True
        '
        'cboMapTypes
        '
        Me.cboMapTypes.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboMapTypes.FormattingEnabled = True
        Me.cboMapTypes.Items.AddRange(New Object() {"Plan"})
        Me.cboMapTypes.Location = New System.Drawing.Point(221, 46)
        Me.cboMapTypes.Name = "cboMapTypes"
        Me.cboMapTypes.Size = New System.Drawing.Size(140, 21)
        Me.cboMapTypes.TabIndex = 70
        '
        'cboProfiles
        '
        Me.cboProfiles.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboProfiles.FormattingEnabled = True
        Me.cboProfiles.Items.AddRange(New Object() {"Plan"})
        Me.cboProfiles.Location = New System.Drawing.Point(367, 46)
        Me.cboProfiles.Name = "cboProfiles"
        Me.cboProfiles.Size = New System.Drawing.Size(140, 21)
        Me.cboProfiles.TabIndex = 71
        '
        'btnClose
        '
        Me.btnClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnClose.Location = New System.Drawing.Point(576, 136)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(75, 23)
        Me.btnClose.TabIndex = 74
        Me.btnClose.Text = "Close"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 49)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(54, 13)
        Me.Label2.TabIndex = 77
        Me.Label2.Text = "Definition:"
        '
        'lblNewLayer
        '
        Me.lblNewLayer.AutoSize = True
        Me.lblNewLayer.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblNewLayer.Location = New System.Drawing.Point(72, 96)
        Me.lblNewLayer.Name = "lblNewLayer"
        Me.lblNewLayer.Size = New System.Drawing.Size(222, 13)
        Me.lblNewLayer.TabIndex = 78
        Me.lblNewLayer.Text = "This is the name of the raster variable"
        '
        'RasterCalculatorLayerBuilder
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(663, 170)
        Me.Controls.Add(Me.lblNewLayer)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.cboProfileBehavoir)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.txtRasterName)
        Me.Controls.Add(Me.cboPlanNames)
        Me.Controls.Add(Me.btnCreate)
        Me.Controls.Add(Me.cboMapTypes)
        Me.Controls.Add(Me.cboProfiles)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "RasterCalculatorLayerBuilder"
        Me.Text = "Create Raster Layer Definition"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cboProfileBehavoir As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtRasterName As System.Windows.Forms.TextBox
    Friend WithEvents cboPlanNames As System.Windows.Forms.ComboBox
    Friend WithEvents btnCreate As System.Windows.Forms.Button
    Friend WithEvents cboMapTypes As System.Windows.Forms.ComboBox
    Friend WithEvents cboProfiles As System.Windows.Forms.ComboBox
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents Label2 As Label
    Friend WithEvents lblNewLayer As Label
End Class
