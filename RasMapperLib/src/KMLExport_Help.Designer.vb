<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class KMLExport_Help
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
        Me.rtfHelp = New System.Windows.Forms.RichTextBox()
        Me.panelButtons = New System.Windows.Forms.Panel()
        Me.btnPolygon = New System.Windows.Forms.Button()
        Me.btnOther = New System.Windows.Forms.Button()
        Me.btnGoogleEarth = New System.Windows.Forms.Button()
        Me.btnOverview = New System.Windows.Forms.Button()
        Me.panelButtons.SuspendLayout()
        Me.SuspendLayout()
        '
        'rtfHelp
        '
        Me.rtfHelp.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.rtfHelp.BackColor = System.Drawing.SystemColors.Window
        Me.rtfHelp.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.rtfHelp.Cursor = System.Windows.Forms.Cursors.Default
        Me.rtfHelp.Font = New System.Drawing.Font("Consolas", 7.8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rtfHelp.Location = New System.Drawing.Point(207, 0)
        Me.rtfHelp.Margin = New System.Windows.Forms.Padding(4)
        Me.rtfHelp.Name = "rtfHelp"
        Me.rtfHelp.ReadOnly = True
        Me.rtfHelp.ShowSelectionMargin = True
        Me.rtfHelp.Size = New System.Drawing.Size(775, 453)
        Me.rtfHelp.TabIndex = 6
        Me.rtfHelp.Text = "Hello World"
        '
        'panelButtons
        '
        Me.panelButtons.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.panelButtons.BackColor = System.Drawing.Color.White
        Me.panelButtons.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.panelButtons.Controls.Add(Me.btnPolygon)
        Me.panelButtons.Controls.Add(Me.btnOther)
        Me.panelButtons.Controls.Add(Me.btnGoogleEarth)
        Me.panelButtons.Controls.Add(Me.btnOverview)
        Me.panelButtons.Location = New System.Drawing.Point(2, 0)
        Me.panelButtons.Margin = New System.Windows.Forms.Padding(4)
        Me.panelButtons.Name = "panelButtons"
        Me.panelButtons.Size = New System.Drawing.Size(199, 453)
        Me.panelButtons.TabIndex = 7
        '
        'btnPolygon
        '
        Me.btnPolygon.FlatAppearance.BorderColor = System.Drawing.Color.White
        Me.btnPolygon.FlatAppearance.BorderSize = 0
        Me.btnPolygon.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.btnPolygon.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnPolygon.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnPolygon.Location = New System.Drawing.Point(0, 34)
        Me.btnPolygon.Margin = New System.Windows.Forms.Padding(4)
        Me.btnPolygon.Name = "btnPolygon"
        Me.btnPolygon.Size = New System.Drawing.Size(197, 34)
        Me.btnPolygon.TabIndex = 9
        Me.btnPolygon.Text = "  Polygon Options"
        Me.btnPolygon.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnPolygon.UseVisualStyleBackColor = True
        '
        'btnOther
        '
        Me.btnOther.Enabled = False
        Me.btnOther.FlatAppearance.BorderColor = System.Drawing.Color.White
        Me.btnOther.FlatAppearance.BorderSize = 0
        Me.btnOther.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.btnOther.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnOther.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnOther.Location = New System.Drawing.Point(0, 102)
        Me.btnOther.Margin = New System.Windows.Forms.Padding(4)
        Me.btnOther.Name = "btnOther"
        Me.btnOther.Size = New System.Drawing.Size(197, 34)
        Me.btnOther.TabIndex = 8
        Me.btnOther.Text = "  Other Options"
        Me.btnOther.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnOther.UseVisualStyleBackColor = True
        Me.btnOther.Visible = False
        '
        'btnGoogleEarth
        '
        Me.btnGoogleEarth.FlatAppearance.BorderColor = System.Drawing.Color.White
        Me.btnGoogleEarth.FlatAppearance.BorderSize = 0
        Me.btnGoogleEarth.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.btnGoogleEarth.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnGoogleEarth.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnGoogleEarth.Location = New System.Drawing.Point(0, 68)
        Me.btnGoogleEarth.Margin = New System.Windows.Forms.Padding(4)
        Me.btnGoogleEarth.Name = "btnGoogleEarth"
        Me.btnGoogleEarth.Size = New System.Drawing.Size(197, 34)
        Me.btnGoogleEarth.TabIndex = 7
        Me.btnGoogleEarth.Text = "  Google Earth Options"
        Me.btnGoogleEarth.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnGoogleEarth.UseVisualStyleBackColor = True
        '
        'btnOverview
        '
        Me.btnOverview.FlatAppearance.BorderColor = System.Drawing.Color.White
        Me.btnOverview.FlatAppearance.BorderSize = 0
        Me.btnOverview.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.btnOverview.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnOverview.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.8!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnOverview.Location = New System.Drawing.Point(0, -1)
        Me.btnOverview.Margin = New System.Windows.Forms.Padding(4)
        Me.btnOverview.Name = "btnOverview"
        Me.btnOverview.Size = New System.Drawing.Size(197, 34)
        Me.btnOverview.TabIndex = 3
        Me.btnOverview.Text = "  Overview"
        Me.btnOverview.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnOverview.UseVisualStyleBackColor = True
        '
        'KMLExport_Help
        '
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(RasMapperLib.RASMapper))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(982, 453)
        Me.Controls.Add(Me.panelButtons)
        Me.Controls.Add(Me.rtfHelp)
        Me.Name = "KMLExport_Help"
        Me.ShowInTaskbar = False
        Me.Text = "KML Export Help"
        Me.panelButtons.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents rtfHelp As System.Windows.Forms.RichTextBox
    Friend WithEvents panelButtons As System.Windows.Forms.Panel
    Friend WithEvents btnPolygon As System.Windows.Forms.Button
    Friend WithEvents btnOther As System.Windows.Forms.Button
    Friend WithEvents btnGoogleEarth As System.Windows.Forms.Button
    Friend WithEvents btnOverview As System.Windows.Forms.Button
End Class
