<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class RASResultsMapMassCreator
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
        Me.lbPlans = New System.Windows.Forms.ListBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.lbProfiles = New System.Windows.Forms.ListBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.lbMapTypes = New System.Windows.Forms.ListBox()
        Me.btnAddMaps = New System.Windows.Forms.Button()
        Me.cbCompute = New System.Windows.Forms.CheckBox()
        Me.cbAddMaps = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'lbPlans
        '
        Me.lbPlans.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lbPlans.FormattingEnabled = True
        Me.lbPlans.Location = New System.Drawing.Point(10, 27)
        Me.lbPlans.Name = "lbPlans"
        Me.lbPlans.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.lbPlans.Size = New System.Drawing.Size(181, 199)
        Me.lbPlans.TabIndex = 0
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(33, 13)
        Me.Label1.TabIndex = 5
        Me.Label1.Text = "Plans"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(193, 10)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(41, 13)
        Me.Label2.TabIndex = 6
        Me.Label2.Text = "Profiles"
        '
        'lbProfiles
        '
        Me.lbProfiles.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lbProfiles.FormattingEnabled = True
        Me.lbProfiles.Location = New System.Drawing.Point(195, 27)
        Me.lbProfiles.Name = "lbProfiles"
        Me.lbProfiles.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.lbProfiles.Size = New System.Drawing.Size(166, 199)
        Me.lbProfiles.TabIndex = 1
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(364, 10)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(60, 13)
        Me.Label3.TabIndex = 7
        Me.Label3.Text = "Map Types"
        '
        'lbMapTypes
        '
        Me.lbMapTypes.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbMapTypes.FormattingEnabled = True
        Me.lbMapTypes.Location = New System.Drawing.Point(366, 27)
        Me.lbMapTypes.Name = "lbMapTypes"
        Me.lbMapTypes.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.lbMapTypes.Size = New System.Drawing.Size(200, 199)
        Me.lbMapTypes.TabIndex = 2
        '
        'btnAddMaps
        '
        Me.btnAddMaps.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnAddMaps.Location = New System.Drawing.Point(490, 242)
        Me.btnAddMaps.Name = "btnAddMaps"
        Me.btnAddMaps.Size = New System.Drawing.Size(75, 23)
        Me.btnAddMaps.TabIndex = 4
        Me.btnAddMaps.Text = "OK"
        Me.btnAddMaps.UseVisualStyleBackColor = True
        '
        'cbCompute
        '
        Me.cbCompute.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cbCompute.AutoSize = True
        Me.cbCompute.Checked = True
        Me.cbCompute.CheckState = System.Windows.Forms.CheckState.Checked
        Me.cbCompute.Location = New System.Drawing.Point(9, 239)
        Me.cbCompute.Margin = New System.Windows.Forms.Padding(2)
        Me.cbCompute.Name = "cbCompute"
        Me.cbCompute.Size = New System.Drawing.Size(97, 17)
        Me.cbCompute.TabIndex = 8
        Me.cbCompute.Text = "Compute Maps"
        Me.cbCompute.UseVisualStyleBackColor = True
        '
        'cbAddMaps
        '
        Me.cbAddMaps.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cbAddMaps.AutoSize = True
        Me.cbAddMaps.Location = New System.Drawing.Point(175, 239)
        Me.cbAddMaps.Margin = New System.Windows.Forms.Padding(2)
        Me.cbAddMaps.Name = "cbAddMaps"
        Me.cbAddMaps.Size = New System.Drawing.Size(150, 17)
        Me.cbAddMaps.TabIndex = 9
        Me.cbAddMaps.Text = "Add Maps to RAS Mapper"
        Me.cbAddMaps.UseVisualStyleBackColor = True
        '
        'RASResultsMapMassCreator
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(573, 272)
        Me.Controls.Add(Me.cbAddMaps)
        Me.Controls.Add(Me.cbCompute)
        Me.Controls.Add(Me.btnAddMaps)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.lbMapTypes)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.lbProfiles)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.lbPlans)
        Me.Name = "RASResultsMapMassCreator"
        Me.ShowIcon = False
        Me.Text = "Create Multiple Stored Maps"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lbPlans As Windows.Forms.ListBox
    Friend WithEvents Label1 As Windows.Forms.Label
    Friend WithEvents Label2 As Windows.Forms.Label
    Friend WithEvents lbProfiles As Windows.Forms.ListBox
    Friend WithEvents Label3 As Windows.Forms.Label
    Friend WithEvents lbMapTypes As Windows.Forms.ListBox
    Friend WithEvents btnAddMaps As Windows.Forms.Button
    Friend WithEvents cbCompute As Windows.Forms.CheckBox
    Friend WithEvents cbAddMaps As Windows.Forms.CheckBox
End Class
