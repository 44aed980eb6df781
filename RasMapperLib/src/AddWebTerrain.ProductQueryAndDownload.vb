Imports Utility
Imports Utility.Geometry
Imports Utility.Web
Imports Utility.Files
Imports Utility.Concurrency
Imports Utility.Runtime
Imports Utility.Extensions

Partial Public Class AddWebTerrain
    Inherits Form
    Implements IWebPolygonLayerController

    ''' <summary>
    ''' Queries the GRiD and USGS servers for a list of tiles possibly available for download, and populates the datagridview dgv
    ''' with those items.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Async Sub btnQueryProducts_Click(sender As Object, e As EventArgs) Handles btnQueryProducts.Click

        'Get the extent to be used for the products
        Dim bIssuesExist As Boolean = False
        Dim sErrStringUseExtent As String = "Please fix these issues:" & System.Environment.NewLine
        Dim clipBoundExtent As Extent = Nothing
        Dim proj As Geospatial.GDALAssist.Projection = Nothing
        Dim polygonRegionsForFiltering As List(Of Polygon) = Nothing
        GetExtentAndProjectionFromFormControls(bIssuesExist, sErrStringUseExtent,
                                               clipBoundExtent, proj, polygonRegionsForFiltering)

        If bIssuesExist = True Then
            MessageBox.Show(sErrStringUseExtent, "Issues Found", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        'empty dgv
        dgv.DataSource = Nothing

        'clear internal variables
        _lastProductQueryExtentOption = Nothing
        ' Cleared before the query is awaited, so stale values are never paired with the
        ' emptied grid. They are only set again once a query has completed.
        _lastProductQueryExtent = Nothing
        _lastProductQueryPolygonRegionsForFiltering = Nothing
        _lastProductQueryProjection = Nothing
        _lastProductQueryDataSource = Nothing

        'clear filters
        chbA.Checked = False
        chbB.Checked = False
        chbC.Checked = False
        chbD.Checked = False
        chbE.Checked = False
        chbF.Checked = False
        chbG.Checked = False

        'set initial column headers
        dgv.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgv.AutoGenerateColumns = True

        'Reset Search Button
        pbQueryProducts.Visible = True
        ' Disabled for the duration of the awaited query, so a second click cannot start an
        ' overlapping query.
        btnQueryProducts.Enabled = False

        'Do correlating action based on DGV Mode
        If _dgvMode = WebSource.Mapzen Then
            'create Default Product for Mapzen
            Dim product As New MapZenProduct With {.Name = "Default Product"}
            ' Mapzen has no product list to query. A single placeholder row gives the OK check
            ' a row to tick.
            Dim productList As MapZenProduct() = {product}
            dgv.Columns.Clear()
            dgv.AutoGenerateColumns = True
            dgv.DataSource = productList
        ElseIf _dgvMode = WebSource.GRiD Then
            'run product query to get list of GRiD products
            Dim fullProductList As List(Of GRiDRequests.Product) = Await GetProductsFromExtentGRiD(clipBoundExtent, proj, polygonRegionsForFiltering)

            Dim filteredList As New List(Of GRiDRequests.Product)
            For Each product As GRiDRequests.Product In fullProductList
                filteredList.Add(product)
            Next

            'update the dataGridView
            dgv.Columns.Clear()
            dgv.AutoGenerateColumns = True
            dgv.DataSource = filteredList
        ElseIf _dgvMode = WebSource.USGS Then
            'run product query to get list of USGS products
            Dim intermediateResults As USGSRequests.QueryResults = Await GetProductsFromExtentUSGS(clipBoundExtent, proj, polygonRegionsForFiltering)

            'filter dgv for data type selected in the cbDataType combobox
            Dim filteredList As New List(Of USGSRequests.Product)
            ' A USGS query may return Nothing. The grid is then bound to an empty list rather
            ' than to Nothing.
            If intermediateResults IsNot Nothing Then
                For Each product As USGSRequests.Product In intermediateResults.Products
                    ' Products are kept only if their type matches the selected combobox item.
                    ' If neither item is selected, the list stays empty.
                    If cbDataType.SelectedItem = sUSGSGRiDElevationModels Then
                        If product.GetDataType = USGSRequests.DataType.ElevationModel Then
                            filteredList.Add(product)
                        End If
                    ElseIf cbDataType.SelectedItem = sUSGSTopoMaps Then
                        If product.GetDataType = USGSRequests.DataType.TopoMap Then
                            filteredList.Add(product)
                        End If
                    End If
                Next
            End If

            'update the Data Grid View
            dgv.Columns.Clear()
            dgv.AutoGenerateColumns = True
            dgv.DataSource = filteredList
            _lastColumnWidths = New List(Of Integer)
            For Each col As DataGridViewColumn In dgv.Columns
                _lastColumnWidths.Add(col.Width)
            Next
        End If

        ' Saved only after the query finishes, so the filters and later steps describe what
        ' the grid currently shows.
        _lastProductQueryExtentOption = cbExtentSource.SelectedItem
        _lastProductQueryExtent = clipBoundExtent
        _lastProductQueryPolygonRegionsForFiltering = polygonRegionsForFiltering
        _lastProductQueryProjection = proj
        ' Holds whichever list type was bound above: MapZenProduct(), List(Of
        ' GRiDRequests.Product) or List(Of USGSRequests.Product).
        _lastProductQueryDataSource = dgv.DataSource  'must be cast to appropriate member type type later

        ' The filters are rebuilt from the new data source before rows are filtered, since the
        ' filter checkboxes were all cleared above.
        BuildProductFilters()
        FilterDGVRows()

        'Reset Query Button
        pbQueryProducts.Visible = False
        btnQueryProducts.Enabled = True

    End Sub

    Private Async Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click

        'Process User Inputs
        '-------------------

        'check for errors before proceeding--------------------
        Dim bIssuesExist As Boolean = False
        Dim sErrString As String = "Please fix these issues:" & System.Environment.NewLine

        'Check for download directory
        If String.IsNullOrEmpty(Me._downloadDirectory) Then
            bIssuesExist = True
            sErrString &= "No specified download directory." & System.Environment.NewLine
        ElseIf Not System.IO.Directory.Exists(Me._downloadDirectory) Then
            bIssuesExist = True
            sErrString &= "Directory does not exist." & System.Environment.NewLine
        End If

        'Check to see if any products were selected
        Dim bProductSelected As Boolean = False
        ' The loop does not stop at the first ticked row. Any ticked row is enough to pass the
        ' check.
        For i As Integer = 0 To dgv.Rows.Count - 1
            ' Cells(0) is the tick-box column. An unset cell compares as False, so untouched
            ' rows count as unselected.
            If dgv.Rows(i).Cells(0).Value = True Then
                bProductSelected = True
            End If
        Next
        If bProductSelected = False Then
            bIssuesExist = True
            sErrString &= "No product selected." & System.Environment.NewLine
        End If

        'Exit sub if there were issues
        If bIssuesExist = True Then
            MessageBox.Show(sErrString, "Issues Found", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        'Do correlating DGV Mode Action
        If _dgvMode = WebSource.Mapzen Then
            'Collect environment variables already set in form properties (none)
            'get file path
            Dim mapzenFilePath As String = Nothing
            ' A False result means no file path was chosen. The handler exits without showing
            ' a message.
            Dim bUserChoseFilePath As Boolean = GeoTiffPath(mapzenFilePath)
            If bUserChoseFilePath = False Then
                Exit Sub
            End If

            'Collect environment variables for geoTiff
            Dim clipBoundExtent As Extent = Nothing
            Dim proj As Geospatial.GDALAssist.Projection = Nothing
            Dim polygonRegionsForFiltering As List(Of Polygon) = Nothing
            ' The extent is read again from the controls, because they may have changed since
            ' the products were queried.
            GetExtentAndProjectionFromFormControls(bIssuesExist, sErrString, clipBoundExtent, proj, polygonRegionsForFiltering)

            If bIssuesExist = True Then
                MessageBox.Show(sErrString, "Issues Found", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If

            'Process geoTiff for download
            Dim downloadedFileName As String = Nothing
            downloadedFileName = CreateGeoTiffFromExtentMapzen(mapzenFilePath, clipBoundExtent, proj)

            'make sure file was downloaded before closing the form
            If Paths.FileExistsLong(mapzenFilePath) = False Then
                MessageBox.Show("Tif Download Unsuccessful", "Tif Download Unsuccessful", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Else
                Success = True
            End If

            'clean up temp tiles
            If Paths.FileExistsLong(downloadedFileName) Then
                System.IO.File.Delete(downloadedFileName)
            End If

            'Close Form if successful
            If Success = False Then Exit Sub
            Me.Close()
        ElseIf _dgvMode = WebSource.GRiD Then
            'make a list of selected GRiD products to download------------------------------
            Dim listProducts As New List(Of GRiDRequests.Product)
            Dim listProductDownloadURLs As New List(Of String)
            For i As Integer = 0 To dgv.Rows.Count - 1
                If dgv.Rows(i).Cells(0).Value = True Then
                    ' This cast relies on the grid still being bound to GRiD products from the
                    ' last query.
                    Dim product As GRiDRequests.Product = CType(dgv.Rows(i).DataBoundItem, GRiDRequests.Product)
                    listProducts.Add(product)
                End If
            Next

            'attempt to download all files if at least one file was selected.
            Dim computeWindow As New ComputeWindow()
            ' The download runs out of process, and the form is left open afterwards.
            _gridRequests.GetWebTaskQueryCommand(listProducts, _downloadDirectory, chbOpenFolderAfterDownload.Checked).ExecuteOutOfProcessShowComputeWindow(Nothing)

            Exit Sub

        ElseIf _dgvMode = WebSource.USGS Then
            Dim listUSGSProductDownloadURLs As New List(Of String)
            For i As Integer = 0 To dgv.Rows.Count - 1
                If dgv.Rows(i).Cells(0).Value = True Then
                    listUSGSProductDownloadURLs.Add(CType(dgv.Rows(i).DataBoundItem, USGSRequests.Product).GetProductDownloadURL)
                End If
            Next

            Dim execDownload As New Scripting.DownloadFilesCommand(_downloadDirectory,
                                                                   listUSGSProductDownloadURLs.ToArray, chbOpenFolderAfterDownload.Checked,
                                                                   Nothing)
            Dim validatedURLs As String() = Nothing
            Dim evalValidatedURLs As Boolean
            ' URL validation runs inside a progress window. Its results reach this method
            ' through the captured variables.
            Await SimpleComputeWindow.ComputeAsync(Sub(prog)
                                                       evalValidatedURLs =
                                                               execDownload.TryGetValidatedURLs(validatedURLs, prog)
                                                   End Sub, "Retrieving Files...", Me, False)

            ' validatedURLs is only read when validation reported success. Otherwise nothing
            ' is downloaded.
            If evalValidatedURLs Then
                Dim fileNames As String() = New String(0 To validatedURLs.Length - 1) {}
                For Fn As Integer = 0 To validatedURLs.Length - 1 Step 1
                    fileNames(Fn) = System.IO.Path.GetFileName(validatedURLs(Fn))
                Next Fn

                execDownload.ExecuteOutOfProcessShowComputeWindow(Nothing, True)
            End If

        End If

    End Sub


    Private Async Function GetProductsFromExtentGRiD(ext As Extent, projection As Geospatial.GDALAssist.Projection,
                                                     polygonRegionsForFiltering As List(Of Polygon)) As Task(Of List(Of GRiDRequests.Product))

        Return Await _gridRequests.GetProductsFromExtent(ext, projection, polygonRegionsForFiltering)

    End Function

    Private Async Function GetProductsFromExtentUSGS(ext As Extent, projection As Geospatial.GDALAssist.Projection,
                                                     polygonRegionsForFiltering As List(Of Polygon)) As Task(Of USGSRequests.QueryResults)
        'get product type string from drop down
        Dim product As USGSRequests.DataType = USGSRequests.DataType.Unknown

        ' If neither item is selected, DataType.Unknown is passed to the query.
        If cbDataType.SelectedItem = sUSGSGRiDElevationModels Then
            product = USGSRequests.DataType.ElevationModel
        ElseIf cbDataType.SelectedItem = sUSGSTopoMaps Then
            product = USGSRequests.DataType.TopoMap
        End If

        'Make call to USGS product query
        Return Await _usgsRequests.GetProductsFromExtent(ext, projection, polygonRegionsForFiltering, product, Me)

    End Function

    '<summary>
    'Pings USGS API to verify connection.
    '<summary>
    Private Async Sub pingTimer_Tick(sender As System.Object, e As System.EventArgs) Handles pingTimer.Tick

        ' Only the USGS server is pinged. Because the handler returns at the Await, another
        ' tick can start a new ping before this one finishes.
        If _dgvMode = WebSource.USGS Then
            Await PingUSGSServer()
        End If

    End Sub

End Class
