''' <summary>
''' Lets the user rename a terrain layer and its raster tiles. It fills a grid with one row per
''' raster file, showing the original path, an editable tile name and a preview filename of the form
''' terrain.tile.tif. Editing the new terrain name or a tile cell calls UpdateFilenames, which
''' rebuilds the previews and enables OK only when the terrain name and every tile name are
''' non-empty. OK validates the rows and asks before overwriting existing files. It then renames the
''' files through the layer, drops that layer and adds a new one that points at the renamed .hdf
''' file.
''' </summary>
Public Class TerrainRename
    Private _trLayer As TerrainLayer
    Private _basePath As String
    Private _newTerrainName As String
    Public Shared Sub Run(trLayer As TerrainLayer)
        Dim view As TerrainRename = New TerrainRename(trLayer)
        view.ShowDialog()
        view.Dispose()
    End Sub
    Public Sub New(trLayer As TerrainLayer)
        InitializeComponent()
        Me.btnCancel.Enabled = True
        Me.btnOK.Enabled = False

        Me._trLayer = trLayer
        InitDGV()
    End Sub

    Private Sub InitDGV()
        Dim IdealColumnWidth As Integer = Math.Floor(dgv.Width / 4 - 1)

        Dim colFiles As DataGridViewTextBoxColumn = New DataGridViewTextBoxColumn()
        colFiles.HeaderText = "Files"
        colFiles.ReadOnly = True
        colFiles.Width = IdealColumnWidth * 2
        colFiles.MinimumWidth = 40

        Dim colName As DataGridViewTextBoxColumn = New DataGridViewTextBoxColumn()
        colName.HeaderText = "Tile Name"
        colName.ReadOnly = False
        colName.Width = IdealColumnWidth
        colName.MinimumWidth = 40

        Dim colFilename As DataGridViewTextBoxColumn = New DataGridViewTextBoxColumn()
        colFilename.HeaderText = "Filename"
        colFilename.ReadOnly = True
        colFilename.Width = IdealColumnWidth
        colFilename.MinimumWidth = 40

        Me.dgv.AllowUserToAddRows = False
        Me.dgv.RowHeadersVisible = False
        Me.dgv.MultiSelect = False

        Me.dgv.AllowUserToResizeRows = False
        Me.dgv.AllowUserToResizeColumns = True

        Me.dgv.Columns.AddRange(colFiles, colName, colFilename)
        Me.FillDGV()

        AddHandler dgv.CellEndEdit, AddressOf UpdateFilenames
    End Sub
    Private Sub FillDGV()
        dgv.Rows.Clear()
        _basePath = IO.Path.GetDirectoryName(_trLayer.SourceFilename)
        Dim terrainName As String = _trLayer.Name


        Me.tbCurrentName.Text = terrainName
        Me.tbNewTerrainName.Text = terrainName

        For i = 0 To _trLayer.RasterFileCount - 1
            Dim file As String = _trLayer.RasterFileInfo(i).Filename
            Dim name As String = IO.Path.GetFileNameWithoutExtension(file).Remove(0, terrainName.Length + 1)
            dgv.Rows.Add(file, name, terrainName & "." & name & ".tif")
        Next i
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub tbNewTerrainName_TextChanged(sender As Object, e As EventArgs) Handles tbNewTerrainName.TextChanged

    End Sub

    Private Sub tbNewTerrainName_KeyPress(sender As Object, e As KeyPressEventArgs) Handles tbNewTerrainName.KeyPress
        If Not Char.IsLetterOrDigit(e.KeyChar) Then
            If Not e.KeyChar.ToString = "_" AndAlso Not e.KeyChar = " "c AndAlso Not e.KeyChar = ControlChars.Back AndAlso Not e.KeyChar = "."c Then
                e.Handled = True
            End If
        End If
    End Sub
    Private Sub tbNewTerrainName_KeyUp(sender As Object, e As KeyEventArgs) Handles tbNewTerrainName.KeyUp
        If e.KeyCode.Equals(Keys.Enter) Then Call UpdateFilenames()
    End Sub
    Private Sub tbNewTerrainName_Leave(sender As Object, e As EventArgs) Handles tbNewTerrainName.Leave
        Call UpdateFilenames()
    End Sub
    Private Sub TileNameEditor_KeyPress(sender As Object, e As KeyPressEventArgs)
        If Not Char.IsNumber(e.KeyChar) AndAlso Not Char.IsLetterOrDigit(e.KeyChar) AndAlso e.KeyChar <> "." AndAlso Not e.KeyChar = ControlChars.Back Then
            e.Handled = True
        End If
    End Sub
    Private Sub dgv_EditingControlShowing(sender As Object, e As DataGridViewEditingControlShowingEventArgs) Handles dgv.EditingControlShowing
        RemoveHandler CType(e.Control, TextBox).KeyPress, New KeyPressEventHandler(AddressOf TileNameEditor_KeyPress)
        If dgv.CurrentCell.ColumnIndex = 1 Then
            AddHandler CType(e.Control, TextBox).KeyPress, New KeyPressEventHandler(AddressOf TileNameEditor_KeyPress)
        End If
    End Sub
    Private Sub UpdateFilenames()
        _newTerrainName = tbNewTerrainName.Text
        For row = 0 To dgv.Rows.Count - 1
            Dim tileName As String = dgv.Rows(row).Cells(1).Value
            dgv.Rows.Item(row).Cells(2).Value = _newTerrainName & "." & tileName & ".tif"
        Next

        Dim enableOK As Boolean = True
        If _newTerrainName = "" Then
            enableOK = False
        Else
            For row = 0 To dgv.Rows.Count - 1
                If CStr(dgv.Rows(row).Cells(1).Value) = "" Then
                    enableOK = False
                    Exit For
                End If
            Next
        End If

        Me.btnOK.Enabled = enableOK

    End Sub
    Private Function ValidateInputs(ByRef msg As String) As Boolean
        Dim Valid As Boolean = True

        For row = 0 To dgv.Rows.Count - 1
            Dim tileName As String = dgv.Rows(row).Cells(1).Value
            For i = 0 To dgv.Rows.Count - 1
                If i = row Then
                    Continue For
                End If

                Dim otherTileName As String = dgv.Rows(i).Cells(1).Value

                'Check that there aren't multiple tiles with the same name
                If tileName = otherTileName Then
                    Valid = False
                    msg &= "  There are multiple Tiles with Name '" & tileName & "'" & vbCrLf
                    msg &= "  Tile names must be unique." & vbCrLf
                End If

                Dim fileName As String = dgv.Rows(i).Cells(0).Value
                Dim newFileName As String = IO.Path.Combine(_basePath, dgv.Rows(row).Cells(2).Value)

                'Check that the new filenames won't step on any existing ones
                If fileName = newFileName Then
                    Valid = False
                    msg &= "  Filename '" & newFileName & "' already exists and should be renamed first." & vbCrLf
                End If
            Next
        Next
        Return Valid
    End Function
    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        'Validate inputs
        Dim msg As String = "Problem with input data! Rename aborted." & vbCrLf & vbCrLf
        If Not ValidateInputs(msg) Then
            MessageBox.Show(msg, "Problem with Input", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        'Setup
        Dim renameMap As New Dictionary(Of String, String)
        Dim filesToDelete As New List(Of String)

        _newTerrainName = tbNewTerrainName.Text
        For i = 0 To dgv.Rows.Count - 1
            Dim fileName As String = dgv.Rows(i).Cells(0).Value
            Dim newFileName As String = IO.Path.Combine(_basePath, dgv.Rows(i).Cells(2).Value)

            'Skip this one if it hasn't been renamed
            If fileName = newFileName Then
                Continue For
            End If

            'Ask users if they want to overwrite any files in the working directory.
            If IO.File.Exists(newFileName) Then
                msg = "This file '" & newFileName & "' already exists!" & vbCrLf & vbCrLf & "Do you want to overwrite it?"
                If MessageBox.Show(msg, "File Rename", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                    filesToDelete.Add(newFileName)
                Else
                    Exit Sub
                End If
            End If
            renameMap.Add(IO.Path.GetFileName(fileName), IO.Path.GetFileName(newFileName))
        Next
        For Each f As String In filesToDelete
            IO.File.Delete(f)
        Next

        If renameMap.Count = 0 Then
            MessageBox.Show("Nothing was renamed", "Summary of Rename", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            'rename and recreate layer
            Me._trLayer.Rename(_newTerrainName, renameMap, True)
            Me._trLayer.Remove()
            Me._trLayer = New RasMapperLib.TerrainLayer(_newTerrainName, IO.Path.Combine(_basePath, _newTerrainName) & ".hdf")
            SharedData.RasMapper.TerrainsGroup.Nodes.Add(Me._trLayer)
            _trLayer.Checked = True

            Dim summary As String = ""
            For Each kvp In renameMap
                summary &= vbCrLf & kvp.Key & " was renamed to " & kvp.Value
            Next
            MessageBox.Show(summary, "Summary of Rename", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

        Me.Close()
    End Sub

End Class
