''' <summary>
''' "Resample to new RAS Terrain": resamples a terrain (stitches and modifications included) onto
''' one grid at a chosen cell size and builds a new terrain HDF from that grid, which is then
''' added to the map.
''' </summary>
Public Class TerrainExport
    Inherits System.Windows.Forms.Form

    Private tbFilename As TextBox
    Private WithEvents btnBrowse As Button
    Private tbCellSize As TextBox
    Private WithEvents btnOK As Button
    Private btnCancel As Button

    Public Shared Sub Run(terrain As TerrainLayer)
        If terrain Is Nothing Then Return
        Using dlg As New TerrainExport(terrain)
            If dlg.ShowDialog(SharedData.RasMapper) <> DialogResult.OK Then Return
            Dim newFilename = dlg.tbFilename.Text.Trim()
            Dim cellSize = Double.Parse(dlg.tbCellSize.Text)
            Export(terrain, newFilename, cellSize)
        End Using
    End Sub

    ''' <summary>
    ''' The resampled grid goes to a temporary GeoTIFF that the new terrain is built from and that
    ''' is deleted afterwards.
    ''' </summary>
    Private Shared Sub Export(terrain As TerrainLayer, newFilename As String, cellSize As Double)
        ' The folder and base name of the chosen file become the output location and name of the
        ' new terrain; the base name also prefixes the temporary GeoTIFF.
        Dim folder = IO.Path.GetDirectoryName(newFilename)
        Dim name = IO.Path.GetFileNameWithoutExtension(newFilename)
        ' The GUID in "N" format (32 hex digits, no hyphens) keeps the temporary file name unique,
        ' so repeated or parallel exports of the same terrain do not collide in the temp folder.
        Dim tempTif = IO.Path.Combine(IO.Path.GetTempPath(), name & "." & Guid.NewGuid().ToString("N") & ".tif")
        Dim md As New TiffAssist.TiffMetadata(Of Single)(-9999.0F, TiffAssist.RoundTo.None)
        md.DataType = terrain.DataType
        md.DataUnits = terrain.DataUnits
        ' Stored elevations are rounded to hundredths, or to thousandths when the project uses SI
        ' units, the same defaults the New Terrain dialog offers.
        Dim rounding = TiffAssist.RoundTo.Hundredths
        If SharedData.Units = SharedData.EnumUnits.SIUnits Then rounding = TiffAssist.RoundTo.Thousandths
        Dim comp As TerrainComputable = Nothing
        SimpleComputeWindow.Compute(
            Sub(prog As Global.Utility.Progress.ProgressReporter)
                Try
                    ' The resample gets the first progress modifier (offset 0, factor 0.5) and the
                    ' terrain build gets the second (offset 50, factor 0.5), so both stages report
                    ' into one progress window.
                    terrain.ExportResampleToSingleFile(tempTif, cellSize, md, prog.WithProgressModifier(0, 0.5F))
                    Dim terrainMd As New TiffAssist.TiffMetadata(Of Single)(-9999.0F, rounding)
                    terrainMd.DataType = terrain.DataType
                    terrainMd.DataUnits = terrain.DataUnits
                    comp = New TerrainComputable(terrainMd, False, SharedData.SRSProjection, New List(Of String) From {tempTif},
                                                 folder, name, Single.NaN, False, False, False)
                    comp.Run(prog.WithProgressModifier(50, 0.5F))
                Finally
                    ' ChangeExtension turns "x.tif" into "x.tif.aux.xml", the sidecar file GDAL
                    ' may write next to the GeoTIFF, so both files are removed whether the build
                    ' succeeded or threw.
                    For Each f In {tempTif, IO.Path.ChangeExtension(tempTif, ".tif.aux.xml")}
                        ' Delete errors are swallowed so that a locked temporary file cannot hide
                        ' the outcome of the compute itself.
                        Try
                            If IO.File.Exists(f) Then IO.File.Delete(f)
                        Catch
                        End Try
                    Next
                End Try
            End Sub, "Resampling terrain '" & terrain.Name & "'", SharedData.RasMapper, False)
        If comp IsNot Nothing AndAlso comp.Succeeded AndAlso SharedData.RasMapper IsNot Nothing Then
            SharedData.RasMapper.AddFiles({comp.TerrainFilename})
        End If
    End Sub

    Private Sub New(terrain As TerrainLayer)
        InitializeComponent()
        Dim folder = IO.Path.GetDirectoryName(terrain.SourceFilename)
        ' The default output is "<TerrainName>.Resampled.hdf" in the folder of the source terrain
        ' file.
        tbFilename.Text = IO.Path.Combine(folder, terrain.TerrainName & ".Resampled.hdf")
        If terrain.RasterFileCount > 0 Then
            Dim cs = terrain.RasterFileCellSize(0)
            ' The cell size of the first raster file is offered as the default, formatted with six
            ' significant digits; when there are no files or the size is NaN, the box stays empty.
            If Not Double.IsNaN(cs) Then tbCellSize.Text = cs.ToString("G6")
        End If
        Text = "Resample Terrain '" & terrain.Name & "'"
    End Sub

    Private Sub InitializeComponent()
        Dim lblFile As New Label With {.Text = "New terrain:", .Location = New System.Drawing.Point(12, 15), .AutoSize = True}
        tbFilename = New TextBox With {.Location = New System.Drawing.Point(100, 12), .Size = New Size(310, 20),
                                       .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        btnBrowse = New Button With {.Text = "...", .Location = New System.Drawing.Point(416, 11), .Size = New Size(30, 22),
                                     .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        Dim lblCell As New Label With {.Text = "Cell size:", .Location = New System.Drawing.Point(12, 45), .AutoSize = True}
        tbCellSize = New TextBox With {.Location = New System.Drawing.Point(100, 42), .Size = New Size(100, 20)}
        btnOK = New Button With {.Text = "OK", .Location = New System.Drawing.Point(290, 80), .Size = New Size(75, 23)}
        btnCancel = New Button With {.Text = "Cancel", .Location = New System.Drawing.Point(371, 80), .Size = New Size(75, 23),
                                     .DialogResult = DialogResult.Cancel}
        Controls.AddRange({lblFile, tbFilename, btnBrowse, lblCell, tbCellSize, btnOK, btnCancel})
        AcceptButton = btnOK
        CancelButton = btnCancel
        ClientSize = New Size(458, 115)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
    End Sub

    Private Sub btnBrowse_Click(sender As Object, e As EventArgs) Handles btnBrowse.Click
        Using sfd As New SaveFileDialog
            sfd.Filter = TerrainLayer.shdfFilter
            sfd.FileName = tbFilename.Text
            If sfd.ShowDialog(Me) = DialogResult.OK Then tbFilename.Text = sfd.FileName
        End Using
    End Sub

    ''' <summary>
    ''' This check is what makes Double.Parse in Run safe, because OK is the only way to return
    ''' DialogResult.OK.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Dim cs As Double
        If Not Double.TryParse(tbCellSize.Text, cs) OrElse cs <= 0 Then
            MessageBox.Show(Me, "Please enter a cell size greater than zero.", Text)
            Return
        End If
        Dim fn = tbFilename.Text.Trim()
        If String.IsNullOrEmpty(fn) Then
            MessageBox.Show(Me, "Please choose the new terrain file.", Text)
            Return
        End If
        ' The ".hdf" extension is appended when missing and written back to the box, because Run
        ' reads the name from tbFilename after the dialog closes.
        If Not fn.EndsWith(".hdf", StringComparison.OrdinalIgnoreCase) Then fn &= ".hdf"
        tbFilename.Text = fn
        ' Unlike the New Terrain dialog, this dialog never offers to overwrite; an existing file
        ' always blocks OK.
        If IO.File.Exists(fn) Then
            MessageBox.Show(Me, fn & " already exists. Please choose another name.", Text)
            Return
        End If
        DialogResult = DialogResult.OK
        Close()
    End Sub

End Class
