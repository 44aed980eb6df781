''' <summary>
''' The "New Land Cover" dialog: the new layer's HDF file and type, built either empty (classes are
''' then drawn as classification polygons), as a copy of an existing land-cover layer, or as the
''' merge of two existing layers, or from a polygon shapefile whose class-name field names each
''' classification polygon. The new layer is added to the map layers.
''' </summary>
Public Class CreateLandCoverLayer
    Inherits System.Windows.Forms.Form

    Private tbFilename As TextBox
    Private WithEvents btnBrowse As Button
    Private cboType As ComboBox
    Private WithEvents rbEmpty As RadioButton
    Private WithEvents rbCopy As RadioButton
    Private WithEvents rbMerge As RadioButton
    Private tbInputA As TextBox
    Private tbInputB As TextBox
    Private WithEvents btnInputA As Button
    Private WithEvents btnInputB As Button
    Private WithEvents btnCreate As Button
    Private btnCancel As Button
    Private WithEvents rbShapefile As RadioButton
    Private WithEvents tbShapefile As TextBox
    Private WithEvents btnShapefile As Button
    Private cboField As ComboBox
    Private tbCellSize As TextBox

    ''' <summary>
    ''' Used by the save dialog for the new file and by the open dialogs for inputs A and B, so all
    ''' three are limited to .hdf files.
    ''' </summary>
    Private Const sFilter As String = "Land Cover (*.hdf)|*.hdf"

    ''' <summary>The layer made by Create, or Nothing.</summary>
    Public Property CreatedLayer As LandCoverLayer

    ''' <summary>
    ''' A non-empty startingFile opens the dialog in copy mode with that file as input A; otherwise
    ''' empty mode is preselected.
    ''' </summary>
    Public Sub New(Optional startingFile As String = "")
        InitializeComponent()
        For Each t As LandCoverLayer.LandCoverType In [Enum].GetValues(GetType(LandCoverLayer.LandCoverType))
            cboType.Items.Add(t)
        Next
        ' Selecting the first type means cboType.SelectedItem is already set when btnCreate_Click
        ' casts it.
        cboType.SelectedIndex = 0
        ' The last folder used by a successful create is offered again; if it is unset or gone,
        ' the Land Classification folder under RasMapFolder is offered.
        Dim folder = SharedData.LandCoverDestinationFolder
        If String.IsNullOrEmpty(folder) OrElse Not IO.Directory.Exists(folder) Then
            folder = IO.Path.Combine(SharedData.RasMapFolder, "Land Classification")
        End If
        ' btnCreate_Click refuses a file that exists, so if LandCover.hdf is already in the folder
        ' the user must rename it.
        tbFilename.Text = IO.Path.Combine(folder, "LandCover.hdf")
        If Not String.IsNullOrEmpty(startingFile) Then
            tbInputA.Text = startingFile
            rbCopy.Checked = True
        Else
            rbEmpty.Checked = True
        End If
        UpdateEnabled()
    End Sub

    Private Sub InitializeComponent()
        Dim lblFile As New Label With {.Text = "New layer file:", .Location = New System.Drawing.Point(12, 15), .AutoSize = True}
        tbFilename = New TextBox With {.Location = New System.Drawing.Point(110, 12), .Size = New Size(330, 20)}
        btnBrowse = New Button With {.Text = "...", .Location = New System.Drawing.Point(446, 11), .Size = New Size(30, 22)}
        Dim lblType As New Label With {.Text = "Layer type:", .Location = New System.Drawing.Point(12, 45), .AutoSize = True}
        cboType = New ComboBox With {.Location = New System.Drawing.Point(110, 42), .Size = New Size(220, 21), .DropDownStyle = ComboBoxStyle.DropDownList}
        rbEmpty = New RadioButton With {.Text = "Empty layer (draw classification polygons)", .Location = New System.Drawing.Point(12, 75), .AutoSize = True}
        rbCopy = New RadioButton With {.Text = "Copy of an existing layer:", .Location = New System.Drawing.Point(12, 100), .AutoSize = True}
        tbInputA = New TextBox With {.Location = New System.Drawing.Point(30, 123), .Size = New Size(410, 20)}
        btnInputA = New Button With {.Text = "...", .Location = New System.Drawing.Point(446, 122), .Size = New Size(30, 22)}
        rbMerge = New RadioButton With {.Text = "Merge of the layer above with:", .Location = New System.Drawing.Point(12, 150), .AutoSize = True}
        tbInputB = New TextBox With {.Location = New System.Drawing.Point(30, 173), .Size = New Size(410, 20)}
        btnInputB = New Button With {.Text = "...", .Location = New System.Drawing.Point(446, 172), .Size = New Size(30, 22)}
        rbShapefile = New RadioButton With {.Text = "From a polygon shapefile:", .Location = New System.Drawing.Point(12, 200), .AutoSize = True}
        tbShapefile = New TextBox With {.Location = New System.Drawing.Point(30, 223), .Size = New Size(410, 20)}
        btnShapefile = New Button With {.Text = "...", .Location = New System.Drawing.Point(446, 222), .Size = New Size(30, 22)}
        Dim lblField As New Label With {.Text = "Class field:", .Location = New System.Drawing.Point(30, 253), .AutoSize = True}
        cboField = New ComboBox With {.Location = New System.Drawing.Point(110, 250), .Size = New Size(160, 21), .DropDownStyle = ComboBoxStyle.DropDownList}
        Dim lblCell As New Label With {.Text = "Cell size:", .Location = New System.Drawing.Point(290, 253), .AutoSize = True}
        tbCellSize = New TextBox With {.Location = New System.Drawing.Point(360, 250), .Size = New Size(80, 20)}
        btnCreate = New Button With {.Text = "Create", .Location = New System.Drawing.Point(320, 285), .Size = New Size(75, 23)}
        btnCancel = New Button With {.Text = "Cancel", .Location = New System.Drawing.Point(401, 285), .Size = New Size(75, 23), .DialogResult = DialogResult.Cancel}
        Controls.AddRange({lblFile, tbFilename, btnBrowse, lblType, cboType, rbEmpty, rbCopy, tbInputA, btnInputA, rbMerge, tbInputB, btnInputB, rbShapefile, tbShapefile, btnShapefile, lblField, cboField, lblCell, tbCellSize, btnCreate, btnCancel})
        AcceptButton = btnCreate
        CancelButton = btnCancel
        ClientSize = New Size(488, 320)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        Text = "Create New Land Cover Layer"
    End Sub

    ''' <summary>
    ''' Input A is used by both copy and merge, B only by merge, and the shapefile controls only by
    ''' shapefile mode, so empty mode leaves all of them disabled.
    ''' </summary>
    Private Sub UpdateEnabled()
        Dim needA = rbCopy.Checked OrElse rbMerge.Checked
        tbInputA.Enabled = needA
        btnInputA.Enabled = needA
        tbInputB.Enabled = rbMerge.Checked
        btnInputB.Enabled = rbMerge.Checked
        For Each c As Control In {tbShapefile, btnShapefile, cboField, tbCellSize}
            c.Enabled = rbShapefile.Checked
        Next
    End Sub

    ''' <summary>
    ''' Fires for the button being unchecked as well as the one being checked; UpdateEnabled reads
    ''' every button, so the order of the two events does not matter.
    ''' </summary>
    Private Sub rb_CheckedChanged(sender As Object, e As EventArgs) Handles rbEmpty.CheckedChanged, rbCopy.CheckedChanged, rbMerge.CheckedChanged, rbShapefile.CheckedChanged
        UpdateEnabled()
    End Sub

    ''' <summary>
    ''' Returns current when the dialog is cancelled, so the text box keeps its old path.
    ''' </summary>
    Private Function BrowseInput(current As String) As String
        Using ofd As New OpenFileDialog
            ofd.Filter = sFilter
            If Not String.IsNullOrEmpty(current) Then ofd.FileName = current
            If ofd.ShowDialog(Me) = DialogResult.OK Then Return ofd.FileName
        End Using
        Return current
    End Function

    Private Sub btnInputA_Click(sender As Object, e As EventArgs) Handles btnInputA.Click
        tbInputA.Text = BrowseInput(tbInputA.Text)
    End Sub

    Private Sub btnInputB_Click(sender As Object, e As EventArgs) Handles btnInputB.Click
        tbInputB.Text = BrowseInput(tbInputB.Text)
    End Sub

    Private Sub btnShapefile_Click(sender As Object, e As EventArgs) Handles btnShapefile.Click
        Using ofd As New OpenFileDialog With {.Filter = "Shapefile (*.shp)|*.shp"}
            If ofd.ShowDialog(Me) = DialogResult.OK Then tbShapefile.Text = ofd.FileName
        End Using
    End Sub

    ''' <summary>Lists the shapefile's text fields, any of which can name the classes.</summary>
    Private Sub tbShapefile_TextChanged(sender As Object, e As EventArgs) Handles tbShapefile.TextChanged
        ' Clears first so fields from a previously named shapefile never stay listed while the
        ' typed path does not exist.
        cboField.Items.Clear()
        If Not IO.File.Exists(tbShapefile.Text) Then Return
        Dim src = ShapefileStorage.LoadFeatureLayerShell(tbShapefile.Text)
        src.FeatureTable()
        ' Only String columns are offered as class names.
        cboField.Items.AddRange(src.ColumnNames(GetType(String)).ToArray())
        ' With no String columns nothing is selected, and btnCreate_Click then refuses the
        ' shapefile mode.
        If cboField.Items.Count > 0 Then cboField.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Each polygon of the shapefile becomes a classification polygon named by its classField
    ''' value; the layer is saved and its class IDs are exported at cellSize to the .tif beside the
    ''' .hdf. Manning's n and the other class values are then set in the layer's data table.
    ''' </summary>
    Public Shared Function CreateFromPolygons(filename As String, type As LandCoverLayer.LandCoverType, shapefile As String, classField As String, cellSize As Double) As LandCoverLayer
        Dim src = ShapefileStorage.LoadFeatureLayerShell(shapefile)
        Dim lyr As New LandCoverLayer(filename, type)
        Dim polys = lyr.OverridePolygonLayer
        ' A shapefile with zero features leaves the loop empty and yields a layer with no
        ' classification polygons.
        For i = 0 To src.FeatureCount() - 1
            polys.AddFeature(src.Feature(i))
            ' FeatureCount() - 1 is the polygon just added, so each polygon is named from the same
            ' row index i of the source.
            polys.SetFeatureName(polys.FeatureCount() - 1, System.Convert.ToString(src.FeatureRow(i)(classField)))
        Next
        lyr.Save()
        ' The callback fills each tile from the layer's DTID values, and the tile is written at
        ' cellSize into TiffFilename.
        lyr.Export(lyr.TiffFilename, cellSize, Function(vals, tile) lyr.GetTileValues(vals, tile, LandCoverLayer.DTID))
        Return lyr
    End Function

    Private Sub btnBrowse_Click(sender As Object, e As EventArgs) Handles btnBrowse.Click
        Using sfd As New SaveFileDialog
            sfd.Filter = sFilter
            sfd.FileName = tbFilename.Text
            If sfd.ShowDialog(Me) = DialogResult.OK Then tbFilename.Text = sfd.FileName
        End Using
    End Sub

    ''' <summary>Loads an existing layer of the chosen type, showing why when it can't.</summary>
    Private Function LoadInput(filename As String, type As LandCoverLayer.LandCoverType) As LandCoverLayer
        ' Starts as Nothing because TryLoadLayer fills it through its argument.
        Dim lyr As LandCoverLayer = Nothing
        Dim err As String = ""
        ' A missing file gets its own message before any read is tried.
        If Not IO.File.Exists(filename) Then
            MessageBox.Show(Me, "File " & filename & " does not exist.", Text)
            Return Nothing
        End If
        If Not LandCoverLayer.TryLoadLayer(filename, lyr, err, type) Then
            MessageBox.Show(Me, "Could not read " & filename & ":" & vbCrLf & err, Text)
            Return Nothing
        End If
        Return lyr
    End Function

    Private Sub btnCreate_Click(sender As Object, e As EventArgs) Handles btnCreate.Click
        Dim fn = tbFilename.Text.Trim()
        If String.IsNullOrEmpty(fn) Then
            MessageBox.Show(Me, "Please choose the new layer file.", Text)
            Return
        End If
        ' The suffix is added before the existence test, so "Cover" is checked and created as
        ' "Cover.hdf", while "Cover.HDF" is kept as typed.
        If Not fn.EndsWith(".hdf", StringComparison.OrdinalIgnoreCase) Then fn &= ".hdf"
        If IO.File.Exists(fn) Then
            MessageBox.Show(Me, fn & " already exists. Please choose another name.", Text)
            Return
        End If
        Dim type = CType(cboType.SelectedItem, LandCoverLayer.LandCoverType)
        Dim folder = IO.Path.GetDirectoryName(fn)
        ' The destination folder is created before any layer is written into it.
        If Not IO.Directory.Exists(folder) Then IO.Directory.CreateDirectory(folder)

        Try
            If rbEmpty.Checked Then
                CreatedLayer = LandCoverLayer.CreateEmpty(fn, type)
            ElseIf rbShapefile.Checked Then
                Dim cellSize As Double
                ' A missing field, unparsable text or a size such as 0 or -5 keeps the dialog
                ' open; "10" gives a 10-unit cell.
                If cboField.SelectedItem Is Nothing OrElse Not Double.TryParse(tbCellSize.Text, cellSize) OrElse cellSize <= 0 Then
                    MessageBox.Show(Me, "Please choose a polygon shapefile, its class field and a positive cell size.", Text)
                    Return
                End If
                CreatedLayer = CreateFromPolygons(fn, type, tbShapefile.Text.Trim(), CStr(cboField.SelectedItem), cellSize)
            Else
                ' Reached for both copy and merge, which both need input A loaded as the chosen
                ' type.
                Dim a = LoadInput(tbInputA.Text.Trim(), type)
                ' LoadInput has already said why, so returning just leaves the dialog open for a
                ' correction.
                If a Is Nothing Then Return
                If rbCopy.Checked Then
                    CreatedLayer = LandCoverLayer.CreateCopy(a, fn, type)
                Else
                    ' Input B is read only for a merge, and only after A loaded.
                    Dim b = LoadInput(tbInputB.Text.Trim(), type)
                    If b Is Nothing Then Return
                    CreatedLayer = LandCoverLayer.CreateMerged(a, b, fn, type)
                End If
            End If
        Catch ex As Exception
            ' A failure in any create path is shown and the dialog stays open; the folder is not
            ' remembered.
            MessageBox.Show(Me, "Error creating the layer:" & vbCrLf & ex.Message, Text)
            Return
        End Try

        ' Stored only after a successful create, for the constructor to offer next time.
        SharedData.LandCoverDestinationFolder = folder
        ' Without a RasMapper the layer is not placed on the map, and the caller reaches it only
        ' through CreatedLayer.
        If SharedData.RasMapper IsNot Nothing Then
            SharedData.RasMapper.MapLayersGroup.Nodes.Add(CreatedLayer)
            CreatedLayer.Checked = True
        End If
        ' ShowDialog callers see OK only on this path; Cancel and every validation failure return
        ' earlier.
        DialogResult = DialogResult.OK
        Close()
    End Sub

End Class
