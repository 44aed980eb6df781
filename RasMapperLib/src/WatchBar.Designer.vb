<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class WatchBar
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

    Private WithEvents btnAdd As Button
    Private WithEvents btnDelete As Button
    Private WithEvents btnUp As Button
    Private WithEvents btnDown As Button

    Private WithEvents dgv As DataGridView
    Private WithEvents colName As DataGridViewTextBoxColumn
    Private WithEvents colValue As DataGridViewTextBoxColumn
    Private WithEvents colAbrev As DataGridViewTextBoxColumn
    Private WithEvents colMapTip As DataGridViewCheckBoxColumn
    Private WithEvents colObj As DataGridViewTextBoxColumn

    Private WithEvents btnPopOut As Button
    Private WithEvents toolTip As ToolTip

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(WatchBar))
        Me.btnAdd = New System.Windows.Forms.Button()
        Me.btnDelete = New System.Windows.Forms.Button()
        Me.btnUp = New System.Windows.Forms.Button()
        Me.btnDown = New System.Windows.Forms.Button()
        Me.dgv = New System.Windows.Forms.DataGridView()
        Me.colMapTip = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.colName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colAbrev = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colValue = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colObj = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.btnPopOut = New System.Windows.Forms.Button()
        Me.toolTip = New System.Windows.Forms.ToolTip(Me.components)
        CType(Me.dgv, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnAdd
        '
        Me.btnAdd.FlatAppearance.BorderColor = System.Drawing.SystemColors.ButtonFace
        Me.btnAdd.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnAdd.Image = CType(resources.GetObject("btnAdd.Image"), System.Drawing.Image)
        Me.btnAdd.Location = New System.Drawing.Point(25, -1)
        Me.btnAdd.Name = "btnAdd"
        Me.btnAdd.Size = New System.Drawing.Size(18, 20)
        Me.btnAdd.TabIndex = 0
        Me.btnAdd.UseVisualStyleBackColor = True
        '
        'btnDelete
        '
        Me.btnDelete.FlatAppearance.BorderColor = System.Drawing.SystemColors.ButtonFace
        Me.btnDelete.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnDelete.Image = CType(resources.GetObject("btnDelete.Image"), System.Drawing.Image)
        Me.btnDelete.Location = New System.Drawing.Point(49, 0)
        Me.btnDelete.Name = "btnDelete"
        Me.btnDelete.Size = New System.Drawing.Size(18, 20)
        Me.btnDelete.TabIndex = 1
        Me.btnDelete.UseVisualStyleBackColor = True
        '
        'btnUp
        '
        Me.btnUp.FlatAppearance.BorderColor = System.Drawing.SystemColors.ButtonFace
        Me.btnUp.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnUp.Image = CType(resources.GetObject("btnUp.Image"), System.Drawing.Image)
        Me.btnUp.Location = New System.Drawing.Point(1, 41)
        Me.btnUp.Name = "btnUp"
        Me.btnUp.Size = New System.Drawing.Size(18, 20)
        Me.btnUp.TabIndex = 2
        Me.btnUp.UseVisualStyleBackColor = True
        '
        'btnDown
        '
        Me.btnDown.FlatAppearance.BorderColor = System.Drawing.SystemColors.ButtonFace
        Me.btnDown.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnDown.Image = CType(resources.GetObject("btnDown.Image"), System.Drawing.Image)
        Me.btnDown.Location = New System.Drawing.Point(1, 66)
        Me.btnDown.Name = "btnDown"
        Me.btnDown.Size = New System.Drawing.Size(18, 20)
        Me.btnDown.TabIndex = 3
        Me.btnDown.UseVisualStyleBackColor = True
        '
        'dgv
        '
        Me.dgv.AllowUserToAddRows = False
        Me.dgv.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgv.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgv.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colMapTip, Me.colName, Me.colAbrev, Me.colValue, Me.colObj})
        Me.dgv.Location = New System.Drawing.Point(25, 19)
        Me.dgv.Name = "dgv"
        Me.dgv.RowHeadersVisible = False
        Me.dgv.RowHeadersWidth = 51
        Me.dgv.Size = New System.Drawing.Size(421, 144)
        Me.dgv.TabIndex = 4
        '
        'colMapTip
        '
        Me.colMapTip.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.colMapTip.FillWeight = 5.0!
        Me.colMapTip.HeaderText = "Use"
        Me.colMapTip.MinimumWidth = 40
        Me.colMapTip.Name = "colMapTip"
        '
        'colName
        '
        Me.colName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.colName.FillWeight = 50.0!
        Me.colName.HeaderText = "Name"
        Me.colName.MinimumWidth = 80
        Me.colName.Name = "colName"
        '
        'colAbrev
        '
        Me.colAbrev.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.colAbrev.FillWeight = 5.0!
        Me.colAbrev.HeaderText = "ID"
        Me.colAbrev.MinimumWidth = 30
        Me.colAbrev.Name = "colAbrev"
        '
        'colValue
        '
        Me.colValue.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.colValue.FillWeight = 30.0!
        Me.colValue.HeaderText = "Value"
        Me.colValue.MinimumWidth = 50
        Me.colValue.Name = "colValue"
        Me.colValue.ReadOnly = True
        '
        'colObj
        '
        Me.colObj.HeaderText = ""
        Me.colObj.MinimumWidth = 6
        Me.colObj.Name = "colObj"
        Me.colObj.Visible = False
        Me.colObj.Width = 6
        '
        'btnPopOut
        '
        Me.btnPopOut.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnPopOut.FlatAppearance.BorderSize = 0
        Me.btnPopOut.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnPopOut.Image = CType(resources.GetObject("btnPopOut.Image"), System.Drawing.Image)
        Me.btnPopOut.Location = New System.Drawing.Point(428, 1)
        Me.btnPopOut.Margin = New System.Windows.Forms.Padding(0)
        Me.btnPopOut.Name = "btnPopOut"
        Me.btnPopOut.Size = New System.Drawing.Size(18, 16)
        Me.btnPopOut.TabIndex = 4
        Me.btnPopOut.UseVisualStyleBackColor = True
        '
        'WatchBar
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(449, 169)
        Me.Controls.Add(Me.btnPopOut)
        Me.Controls.Add(Me.dgv)
        Me.Controls.Add(Me.btnDown)
        Me.Controls.Add(Me.btnUp)
        Me.Controls.Add(Me.btnAdd)
        Me.Controls.Add(Me.btnDelete)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "WatchBar"
        Me.Text = "Layer Values"
        CType(Me.dgv, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
End Class
