''' <summary>
''' The "New Terrain" dialog: elevation rasters listed in priority order (highest first), the new
''' terrain file, the rounding of stored elevations, the vertical units, an optional common cell
''' size, and whether inputs are merged into one raster and seams are stitched. Create runs a
''' TerrainComputable in a progress window and adds the terrain to the map.
''' </summary>
Public Class TerrainLayerCreate
    Inherits System.Windows.Forms.Form

    Private lbFiles As ListBox
    Private WithEvents btnAdd As Button
    Private WithEvents btnRemove As Button
    Private WithEvents btnUp As Button
    Private WithEvents btnDown As Button
    Private tbFilename As TextBox
    Private WithEvents btnBrowse As Button
    Private cboRounding As ComboBox
    Private cboUnits As ComboBox
    Private tbCellSize As TextBox
    Private chkStitch As CheckBox
    Private chkMerge As CheckBox
    Private WithEvents btnCreate As Button
    Private WithEvents btnClose As Button

    Private Const sRasterFilter As String = "Elevation rasters (*.tif;*.tiff;*.flt;*.img;*.asc;*.dem;*.vrt;*.adf)|*.tif;*.tiff;*.flt;*.img;*.asc;*.dem;*.vrt;*.adf|All files (*.*)|*.*"

    Public Sub New()
        InitializeComponent()
        ' Every RoundTo value is listed, each wrapped in a RoundingItem so the combo shows its
        ' description.
        For Each r As TiffAssist.RoundTo In [Enum].GetValues(GetType(TiffAssist.RoundTo))
            cboRounding.Items.Add(New RoundingItem(r))
        Next
        Dim defaultRounding = TiffAssist.RoundTo.Hundredths
        If SharedData.Units = SharedData.EnumUnits.SIUnits Then defaultRounding = TiffAssist.RoundTo.Thousandths
        ' The loop selects the item whose value matches the unit-dependent default; because
        ' cboRounding is a DropDownList, a selection always exists once one is made.
        For i = 0 To cboRounding.Items.Count - 1
            If CType(cboRounding.Items(i), RoundingItem).Value = defaultRounding Then cboRounding.SelectedIndex = i
        Next
        cboUnits.Items.AddRange({"Feet", "Meters", "US Survey Feet"})
        ' Index 1 is "Meters" and index 0 is "Feet". The combo is an editable DropDown, so any
        ' typed text reaches md.DataUnits unchanged.
        cboUnits.SelectedIndex = If(SharedData.Units = SharedData.EnumUnits.SIUnits, 1, 0)
        If Not String.IsNullOrEmpty(SharedData.RasMapFilename) Then
            ' The default file is "Terrain\Terrain.hdf" beside the project file; without a project
            ' file the box stays empty.
            Dim folder = IO.Path.Combine(IO.Path.GetDirectoryName(SharedData.RasMapFilename), "Terrain")
            tbFilename.Text = IO.Path.Combine(folder, "Terrain.hdf")
        End If
    End Sub

    Private Class RoundingItem
        Public ReadOnly Value As TiffAssist.RoundTo
        Public Sub New(v As TiffAssist.RoundTo)
            Value = v
        End Sub
        Public Overrides Function ToString() As String
            Return TiffAssist.TiffBase.GetDescription(Value)
        End Function
    End Class

    Private Sub InitializeComponent()
        Dim lblFiles As New Label With {.Text = "Input rasters (highest priority first):", .Location = New System.Drawing.Point(12, 9), .AutoSize = True}
        lbFiles = New ListBox With {.Location = New System.Drawing.Point(12, 28), .Size = New Size(470, 160),
                                    .SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended, .HorizontalScrollbar = True,
                                    .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom}
        btnAdd = New Button With {.Text = "Add Files...", .Location = New System.Drawing.Point(490, 28), .Size = New Size(90, 23), .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        btnRemove = New Button With {.Text = "Remove", .Location = New System.Drawing.Point(490, 57), .Size = New Size(90, 23), .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        btnUp = New Button With {.Text = "Move Up", .Location = New System.Drawing.Point(490, 86), .Size = New Size(90, 23), .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        btnDown = New Button With {.Text = "Move Down", .Location = New System.Drawing.Point(490, 115), .Size = New Size(90, 23), .Anchor = AnchorStyles.Top Or AnchorStyles.Right}

        Dim y = 200
        Dim anchorBL = AnchorStyles.Bottom Or AnchorStyles.Left
        Dim lblFile As New Label With {.Text = "New terrain file:", .Location = New System.Drawing.Point(12, y + 3), .AutoSize = True, .Anchor = anchorBL}
        tbFilename = New TextBox With {.Location = New System.Drawing.Point(130, y), .Size = New Size(414, 20), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
        btnBrowse = New Button With {.Text = "...", .Location = New System.Drawing.Point(550, y - 1), .Size = New Size(30, 22), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}
        y += 30
        Dim lblRounding As New Label With {.Text = "Rounding (precision):", .Location = New System.Drawing.Point(12, y + 3), .AutoSize = True, .Anchor = anchorBL}
        cboRounding = New ComboBox With {.Location = New System.Drawing.Point(130, y), .Size = New Size(100, 21), .DropDownStyle = ComboBoxStyle.DropDownList, .Anchor = anchorBL}
        Dim lblUnits As New Label With {.Text = "Vertical units:", .Location = New System.Drawing.Point(260, y + 3), .AutoSize = True, .Anchor = anchorBL}
        cboUnits = New ComboBox With {.Location = New System.Drawing.Point(350, y), .Size = New Size(120, 21), .DropDownStyle = ComboBoxStyle.DropDown, .Anchor = anchorBL}
        y += 30
        Dim lblCell As New Label With {.Text = "Cell size (optional):", .Location = New System.Drawing.Point(12, y + 3), .AutoSize = True, .Anchor = anchorBL}
        tbCellSize = New TextBox With {.Location = New System.Drawing.Point(130, y), .Size = New Size(100, 20), .Anchor = anchorBL}
        chkStitch = New CheckBox With {.Text = "Create stitches between rasters", .Location = New System.Drawing.Point(260, y), .AutoSize = True, .Checked = True, .Anchor = anchorBL}
        y += 25
        chkMerge = New CheckBox With {.Text = "Merge inputs into a single raster", .Location = New System.Drawing.Point(260, y), .AutoSize = True, .Anchor = anchorBL}
        y += 35
        btnCreate = New Button With {.Text = "Create", .Location = New System.Drawing.Point(424, y), .Size = New Size(75, 23), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}
        btnClose = New Button With {.Text = "Close", .Location = New System.Drawing.Point(505, y), .Size = New Size(75, 23), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}

        Controls.AddRange({lblFiles, lbFiles, btnAdd, btnRemove, btnUp, btnDown, lblFile, tbFilename, btnBrowse,
                           lblRounding, cboRounding, lblUnits, cboUnits, lblCell, tbCellSize, chkStitch, chkMerge, btnCreate, btnClose})
        ClientSize = New Size(592, y + 35)
        MinimumSize = New Size(500, 380)
        StartPosition = FormStartPosition.CenterParent
        Text = "Create New Terrain"
    End Sub

    Private Sub btnAdd_Click(sender As Object, e As EventArgs) Handles btnAdd.Click
        Using ofd As New OpenFileDialog
            ofd.Filter = sRasterFilter
            ofd.Multiselect = True
            ofd.Title = "Select elevation rasters"
            If ofd.ShowDialog(Me) <> DialogResult.OK Then Return
            For Each f In ofd.FileNames
                ' Items.Contains compares strings exactly, so a path that is already listed is not
                ' added twice, but a path differing only in case is.
                If Not lbFiles.Items.Contains(f) Then lbFiles.Items.Add(f)
            Next
        End Using
    End Sub

    Private Sub btnRemove_Click(sender As Object, e As EventArgs) Handles btnRemove.Click
        ' Indices are removed from the last to the first because each RemoveAt shifts later items
        ' down; with selections {1, 3}, item 3 goes first, so index 1 still names the right item.
        For i = lbFiles.SelectedIndices.Count - 1 To 0 Step -1
            lbFiles.Items.RemoveAt(lbFiles.SelectedIndices(i))
        Next
    End Sub

    Private Sub btnUp_Click(sender As Object, e As EventArgs) Handles btnUp.Click
        MoveSelected(-1)
    End Sub

    Private Sub btnDown_Click(sender As Object, e As EventArgs) Handles btnDown.Click
        MoveSelected(1)
    End Sub

    ''' <summary>Moves the single selected file one place up (-1) or down (+1) in priority.</summary>
    Private Sub MoveSelected(delta As Integer)
        ' Only a single selection is moved; with several selected, Move Up and Move Down do
        ' nothing.
        If lbFiles.SelectedIndices.Count <> 1 Then Return
        Dim i = lbFiles.SelectedIndex
        Dim j = i + delta
        ' Moving past either end is ignored, for example i=0 with delta -1 gives j=-1.
        If j < 0 OrElse j >= lbFiles.Items.Count Then Return
        Dim item = lbFiles.Items(i)
        lbFiles.Items.RemoveAt(i)
        lbFiles.Items.Insert(j, item)
        ' Reselecting the moved item at j lets repeated clicks keep moving the same file.
        lbFiles.ClearSelected()
        lbFiles.SelectedIndex = j
    End Sub

    Private Sub btnBrowse_Click(sender As Object, e As EventArgs) Handles btnBrowse.Click
        Using sfd As New SaveFileDialog
            sfd.Filter = TerrainLayer.shdfFilter
            sfd.FileName = tbFilename.Text
            If sfd.ShowDialog(Me) = DialogResult.OK Then tbFilename.Text = sfd.FileName
        End Using
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Close()
    End Sub

    Private Sub btnCreate_Click(sender As Object, e As EventArgs) Handles btnCreate.Click
        If lbFiles.Items.Count = 0 Then
            MessageBox.Show(Me, "Please add at least one elevation raster.", Text)
            Return
        End If
        Dim fn = tbFilename.Text.Trim()
        If String.IsNullOrEmpty(fn) Then
            MessageBox.Show(Me, "Please choose the new terrain file.", Text)
            Return
        End If
        ' The ".hdf" extension is appended when missing; an existing file is overwritten only
        ' after the user confirms.
        If Not fn.EndsWith(".hdf", StringComparison.OrdinalIgnoreCase) Then fn &= ".hdf"
        If IO.File.Exists(fn) Then
            If MessageBox.Show(Me, fn & " already exists. Overwrite it?", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then Return
        End If
        ' NaN means "no common cell size"; it is passed as-is to TerrainComputable when the box is
        ' blank.
        Dim cellSize As Single = Single.NaN
        If Not String.IsNullOrWhiteSpace(tbCellSize.Text) Then
            If Not Single.TryParse(tbCellSize.Text, cellSize) OrElse cellSize <= 0 Then
                MessageBox.Show(Me, "The cell size must be a number greater than zero (or left blank).", Text)
                Return
            End If
        End If
        ' The list order is passed unchanged, so the top item is the highest-priority raster.
        Dim inputs = lbFiles.Items.Cast(Of String)().ToList()
        For Each f In inputs
            If Not IO.File.Exists(f) Then
                MessageBox.Show(Me, "Input file " & f & " does not exist.", Text)
                Return
            End If
        Next

        ' Stored elevations use -9999 as no-data and the rounding selected in the combo.
        Dim md As New TiffAssist.TiffMetadata(Of Single)(-9999.0F, CType(cboRounding.SelectedItem, RoundingItem).Value)
        md.DataType = "Elevation"
        md.DataUnits = cboUnits.Text
        Dim comp As New TerrainComputable(md, chkStitch.Checked, SharedData.SRSProjection, inputs,
                                          IO.Path.GetDirectoryName(fn), IO.Path.GetFileNameWithoutExtension(fn),
                                          cellSize, chkMerge.Checked, True, True)
        Dim cw As New ComputeWindow()
        cw.PositionWindow(Me)
        cw.Run(comp)
        ' The dialog closes only on success; after a failure it stays open with its inputs so the
        ' user can adjust them and retry.
        If comp.Succeeded Then Close()
    End Sub

End Class
