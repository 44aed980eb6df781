''' <summary>
''' Notice shown when an action needs a terrain but the project has none: offers to create a new
''' terrain or to add an existing terrain file.
''' </summary>
Public Class TerrainsGroupNoTerrainsAvailable
    Inherits System.Windows.Forms.Form

    Private WithEvents btnCreate As Button
    Private WithEvents btnAdd As Button
    Private WithEvents btnClose As Button

    Public Sub New()
        Dim lbl As New Label With {.Text = "No terrains are available in this project." & vbCrLf &
                                           "Create a new terrain or add an existing terrain, then try again.",
                                   .Location = New System.Drawing.Point(12, 12), .Size = New Size(380, 40)}
        btnCreate = New Button With {.Text = "Create New Terrain...", .Location = New System.Drawing.Point(12, 62), .Size = New Size(140, 23)}
        btnAdd = New Button With {.Text = "Add Existing Terrain...", .Location = New System.Drawing.Point(158, 62), .Size = New Size(140, 23)}
        btnClose = New Button With {.Text = "Close", .Location = New System.Drawing.Point(317, 62), .Size = New Size(75, 23)}
        Controls.AddRange({lbl, btnCreate, btnAdd, btnClose})
        ' Esc clicks btnClose, whose handler closes the form.
        CancelButton = btnClose
        ClientSize = New Size(404, 97)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        Text = "No Terrains Available"
    End Sub

    Private Sub btnCreate_Click(sender As Object, e As EventArgs) Handles btnCreate.Click
        ' The notice closes before the New Terrain dialog opens, so the two dialogs are never
        ' shown together.
        Close()
        If SharedData.RasMapper IsNot Nothing Then SharedData.RasMapper.CreateNewTerrainLayer()
    End Sub

    Private Sub btnAdd_Click(sender As Object, e As EventArgs) Handles btnAdd.Click
        Using ofd As New OpenFileDialog
            ofd.Filter = TerrainLayer.shdfFilter
            ' Several terrain files can be added at once. If the file dialog is cancelled, the
            ' method returns before Close, so the notice stays open.
            ofd.Multiselect = True
            If ofd.ShowDialog(Me) <> DialogResult.OK Then Return
            If SharedData.RasMapper IsNot Nothing Then SharedData.RasMapper.AddFiles(ofd.FileNames)
        End Using
        Close()
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Close()
    End Sub

End Class
