' Opens a raster file through GDALRaster and shows its driver, raster metadata, size, projection
' and extents, then the metadata of a chosen band and of any source file that band maps to.
' Setting a filename runs PopulateInitial, which lists subdatasets and calls Reinitialize.
' Choosing a subdataset runs Reinitialize again, which fills the band list and selects the first
' band, and that selection triggers the band handler. Each step reopens the raster through
' GetBestGDR, which reads the filename box and the subdataset selection.
Imports Geospatial.GDALAssist

Public Class GdalFileDisplay

    ''' <summary>
    ''' Shows the form modally and disposes it when the dialog closes.
    ''' </summary>
    Shared Sub Start()
        Using gfd As New GdalFileDisplay
            gfd.ShowDialog()
        End Using
    End Sub

    ''' <summary>
    ''' With the default empty name, PopulateInitial only shows "File does not exist."
    ''' </summary>
    Sub New(Optional fn As String = "")


        ' This call is required by the designer.
        InitializeComponent()
        dgvRasterMetadata.ReadOnly = True
        dgvRasterOther.ReadOnly = True
        tbFilename.Text = fn
        PopulateInitial()
        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Resets every list and grid so that data from a previous file never stays on screen.
    ''' </summary>
    Private Sub ClearData()
        lblDriver.Text = "Driver:"
        cbSubdatasets.Items.Clear()
        cbBands.Items.Clear()
        dgvBands.Rows.Clear()
        dgvRasterMetadata.Rows.Clear()
        dgvRasterOther.Rows.Clear()
        dgvBackingData.Rows.Clear()
    End Sub

    Private Sub cmdBrowseFile_Click(sender As Object, e As EventArgs) Handles cmdBrowseFile.Click
        Dim ofd As New OpenFileDialog With {.InitialDirectory = SharedData.RasMapFolder, .Title = "Enter the filename", .Filter = "All files (*.*)|*.*"}
        If ofd.ShowDialog = Windows.Forms.DialogResult.OK Then
            tbFilename.Text = ofd.FileName
            PopulateInitial()
        End If
    End Sub

    ''' <summary>
    ''' Opens the file in the box when no subdataset or the main entry is selected, and otherwise
    ''' opens the selected subdataset name itself. Returns Nothing if opening throws.
    ''' </summary>
    Private Function GetBestGDR() As GDALRaster
        Dim fn As String = TryCast(cbSubdatasets.SelectedItem, String)
        Try
            If String.IsNullOrEmpty(fn) OrElse fn = sMain Then
                Dim bestFilename = tbFilename.Text
                Return New GDALRaster(bestFilename)
            Else
                Return New GDALRaster(fn)
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Sub PopulateInitial()
        ClearData()
        Dim fullFn = tbFilename.Text
        ' Stops with a message before GDAL is called when the path is empty or missing.
        If String.IsNullOrEmpty(fullFn) OrElse Not Global.Utility.Files.Paths.FileExistsLong(fullFn) Then
            lblDriver.Text = "File does not exist."
            Exit Sub
        End If

        'First get the subdatasets
        Try
            Using gdr As New GDALRaster(fullFn)
                _subdatasets = gdr.GetSubDatasets()
                cbSubdatasets.Items.Add(sMain)
                ' Only the keys are listed, and GetBestGDR later opens a selected key as a
                ' filename.
                For Each kvp In _subdatasets
                    cbSubdatasets.Items.Add(kvp.Key)
                Next
            End Using
            ' Reinitialize runs here with nothing selected, so it reads the main file. Setting the
            ' index to 0 next raises the selection event, which runs Reinitialize again.
            Reinitialize()
            cbSubdatasets.SelectedIndex = 0
        Catch ex As Exception
            'Eat it.
        End Try
    End Sub

    ''' <summary>
    ''' Refilled on each PopulateInitial with the subdatasets the main file reports.
    ''' </summary>
    Private _subdatasets As Dictionary(Of String, String)

    Private Sub Reinitialize()

        Dim fullFn = tbFilename.Text
        If String.IsNullOrEmpty(fullFn) OrElse Not Global.Utility.Files.Paths.FileExistsLong(fullFn) Then
            ClearData()
            Exit Sub
        End If
        Try
            ' If GetBestGDR returned Nothing, the first member access throws, and the catch shows
            ' the load failure.
            Using gdr = GetBestGDR()
                lblDriver.Text = "Driver: " & gdr.DriverShortName & " (" & gdr.DriverLongName & ")"
                ' These grids are cleared here because a subdataset change runs this method
                ' without ClearData.
                dgvRasterMetadata.Rows.Clear()
                dgvRasterOther.Rows.Clear()

                Dim rasterMetadata = gdr.GetMetadataDictionary("")
                For Each kvp In rasterMetadata
                    dgvRasterMetadata.Rows.Add(kvp.Key, kvp.Value)
                Next
                PopulateGdalData(gdr, dgvRasterOther)

                InitializeBandList(gdr)
                If cbBands.Items.Count > 0 Then
                    cbBands.SelectedIndex = 0
                End If

            End Using

        Catch ex As Exception
            ClearData()
            lblDriver.Text = "Driver: File failed to load."
        End Try

    End Sub

    ''' <summary>
    ''' Items are numbers from 1, so a file with three bands lists "1", "2" and "3".
    ''' </summary>
    Private Sub InitializeBandList(gdr As GDALRaster)
        cbBands.Items.Clear()
        Dim count = gdr.GetBandCount
        For i = 1 To count
            cbBands.Items.Add(i.ToString)
        Next
    End Sub

    Private Sub PopulateGdalData(gdr As GDALRaster, table As DataGridView)
        table.Rows.Add("Pixels Wide", gdr.PixelsWide)
        table.Rows.Add("Pixels Tall", gdr.PixelsTall)
        table.Rows.Add("Data Type", gdr.GetDataType?.Name)
        ' Only the X cell size is shown.
        table.Rows.Add("Cell Size", gdr.GetCellSizeX)
        table.Rows.Add("Band Count", gdr.GetBandCount)
        table.Rows.Add("Projection (WKT)", gdr.GetProjection.GetWKT)
        Dim natExt = gdr.GetFullNativeExtents
        ' Extents appear as one comma-separated value in the order left, top, right, bottom.
        table.Rows.Add("Left/Top/Right/Bottom", natExt.Left.ToString & ", " & natExt.Top.ToString & ", " & natExt.Right.ToString & ", " & natExt.Bottom.ToString)
    End Sub

    Private Sub cbSubdatasets_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbSubdatasets.SelectedIndexChanged
        Reinitialize()

    End Sub

    ''' <summary>
    ''' First subdataset entry, which stands for the file named in the text box.
    ''' </summary>
    Const sMain As String = "(Main)"

    Private Sub cbBands_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbBands.SelectedIndexChanged
        dgvBands.Rows.Clear()
        dgvBackingData.Rows.Clear()

        Dim bandNumber As Integer
        Dim sourceFile As String = ""
        Dim sourceBand As Integer = 0
        If cbBands.SelectedIndex <> -1 Then
            Try
                Using gdr = GetBestGDR()
                    ' Band numbers start at 1, so list index 0 reads band 1.
                    bandNumber = cbBands.SelectedIndex + 1
                    Dim bandMetadata = gdr.GetMetadataDictionary(bandNumber, "")
                    For Each kvp In bandMetadata
                        dgvBands.Rows.Add(kvp.Key, kvp.Value)
                    Next

                    'And see if we can get backing data.
                    gdr.TryIdentifyVRTFileForBand(bandNumber, sourceFile, sourceBand)

                    ' A backing raster is shown only when the band maps to another file.
                    ' sourceBand is the band number within that file.
                    If Not String.IsNullOrEmpty(sourceFile) Then
                        ' The source file is opened and disposed separately. Any exception here is
                        ' swallowed, so the grids keep whatever rows were already added.
                        Using bgr As New GDALRaster(sourceFile)
                            Dim bandMetadata2 = bgr.GetMetadataDictionary(sourceBand, "")
                            For Each kvp2 In bandMetadata2
                                dgvBackingData.Rows.Add(kvp2.Key, kvp2.Value)
                            Next
                        End Using
                    End If

                End Using

            Catch ex As Exception

            End Try

        End If

    End Sub

End Class
