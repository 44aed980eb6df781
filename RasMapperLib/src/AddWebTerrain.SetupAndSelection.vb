' Runs a dialog in which the user picks an extent and a download folder, then ticks web terrain
' products from USGS or GRiD in a grid. The constructor fills the extent and data-type choices and
' resolves the folder for the current WebSource, which is held in _dgvMode and read by nearly
' every other method. When the grid is bound it gains a leading checkbox column named ChrW(30).
' Ticking rows, directly or through the IWebPolygonLayerController callbacks, ends in
' DownloadCellStateChanged. That method keeps _selectedForDownloadWebPolygonLayer in step with the
' ticked rows, updates the size and count labels, and queues a replot. It reads that layer
' whenever the checkbox column exists, so the layer has to be assigned before any row is ticked.
Imports Utility.Files.Paths
Imports Utility.StringHelpers

Partial Public Class AddWebTerrain
    Inherits System.Windows.Forms.Form
    Implements IWebPolygonLayerController

    ''' <summary>
    ''' Each constant is both the text shown in a combo box and the value that SelectedItem is
    ''' compared against, so editing one changes both at once; sWeb names the USGS link column and
    ''' sLink is the text shown in its cells.
    ''' </summary>
    Private Const sGeometry As String = "Geometry", _
        sCurrentView As String = "Current View", _
        sShapefile As String = "Shapefile", _
        sLatLong As String = "Latitude/Longitude", _
        sWeb As String = "Web", _
        sLink As String = "Link", _
        sUSGSGRiDElevationModels As String = "Elevation Models", _
        sUSGSTopoMaps As String = "Topo Maps"
    ''' <summary>
    ''' The corners stay NaN until entered, which marks them as not yet set.
    ''' _rowToLink: DataGridViewRow does not override equality, so keys match by reference; a
    ''' recreated row with the same contents will not find its link.
    ''' </summary>
    Dim _downloadDirectory As String, _shpFilename As String, _topLeftLat As Double = Double.NaN, _topLeftLong As Double = Double.NaN, _bottomRightLat As Double = Double.NaN, _bottomRightLong As Double = Double.NaN, _
        _gridRequests As New GRiDRequests(), _
        _usgsRequests As New USGSRequests(), _
        _lastProductQueryExtentOption As String = Nothing, _
        _lastProductQueryExtent As Extent = Nothing, _
        _lastProductQueryPolygonRegionsForFiltering As List(Of Polygon) = Nothing, _
        _lastProductQueryProjection As Geospatial.GDALAssist.Projection = Nothing, _
        _lastProductQueryDataSource As IList = Nothing, _
        _selectedForDownloadWebPolygonLayer As WebPolygonLayer, _
        _dgvMode As WebSource = WebSource.None, _
        _rowToLink As New Dictionary(Of DataGridViewRow, String), _
        _lastColumnWidths As List(Of Int32), _
        _checkBoxToFilterFunc As New Dictionary(Of CheckBox, Func(Of String, String, Boolean))

    ''' <summary>
    ''' With no SRS projection the form is left disabled and nothing else is set up, not even the
    ''' download folder. Otherwise the folder is the one saved for this source, created if missing.
    ''' If none is saved, it is the source-named subfolder of TerrainDestinationFolder, or failing
    ''' that of RasMapFolder\Terrain. For example GRiD with no saved folder and
    ''' TerrainDestinationFolder "D:\T" gives "D:\T\GRiD". Sources other than USGS, GRiD and Mapzen
    ''' get no folder here.
    ''' </summary>
    Private Sub New(source As WebSource)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        If SharedData.SRSProjection Is Nothing Then
            ' Only the form's top-level controls are walked; controls inside containers are
            ' disabled through their disabled parents.
            For Each Control As System.Windows.Forms.Control In Me.Controls
                Control.Enabled = False
            Next
            Me.Text = Me.Text + " (Projection is needed for downloading web data)"
        Else
            Dim geometries As New List(Of String)
            For Each geom As Layer In SharedData.RasMapper.GeometriesGroup.Nodes
                geometries.Add(geom.Name)
            Next
            ' The geometry names come from the layers in the RasMapper geometries group, in node
            ' order.
            cbGeometry.DataSource = geometries

            'populate the extent options
            Dim extentOptions = {sCurrentView, sGeometry, sShapefile, sLatLong}
            ' The array order is the drop-down order, so Current View is the first option.
            cbExtentSource.DataSource = extentOptions

            Utilities.Form.MakeDataGridViewPaintRowNumbers(dgv)

            ' _dgvMode has to be set before GetDataTypesForCurrentSource and SetDownloadDirectory
            ' run, because both of them read it.
            _dgvMode = source

            Dim typeOptions = GetDataTypesForCurrentSource()
            cbDataType.DataSource = typeOptions
            ' Mapzen, and any source other than USGS or GRiD, yields an empty array, so the
            ' data-type box is hidden for it.
            cbDataType.Visible = (cbDataType.DataSource IsNot Nothing AndAlso cbDataType.Items.Count > 0)

            'If we have a saved download web terrain folder of this type of data, use it then, else use the reasonable default.
            If Not String.IsNullOrEmpty(SharedData.GetDownloadWebTerrainFolder(_dgvMode)) Then
                Dim currentDirectory As String = SharedData.GetDownloadWebTerrainFolder(_dgvMode)
                If Not IO.Directory.Exists(currentDirectory) Then
                    IO.Directory.CreateDirectory(currentDirectory)
                End If
                ' SetDownloadDirectory writes the folder back to SharedData for this source, so
                ' the same folder is found on the next opening.
                SetDownloadDirectory(currentDirectory)
            ElseIf Not String.IsNullOrEmpty(SharedData.TerrainDestinationFolder) Then
                Select Case _dgvMode
                    Case WebSource.USGS
                        Dim dir As String = SharedData.TerrainDestinationFolder + IO.Path.DirectorySeparatorChar + "USGS"
                        If Not IO.Directory.Exists(SharedData.TerrainDestinationFolder + IO.Path.DirectorySeparatorChar + "USGS") Then
                            IO.Directory.CreateDirectory(SharedData.TerrainDestinationFolder + IO.Path.DirectorySeparatorChar + "USGS")
                        End If
                        SetDownloadDirectory(dir)
                    Case WebSource.GRiD
                        Dim dir As String = SharedData.TerrainDestinationFolder + IO.Path.DirectorySeparatorChar + "GRiD"
                        If Not IO.Directory.Exists(SharedData.TerrainDestinationFolder + IO.Path.DirectorySeparatorChar + "GRiD") Then
                            IO.Directory.CreateDirectory(SharedData.TerrainDestinationFolder + IO.Path.DirectorySeparatorChar + "GRiD")
                        End If
                        SetDownloadDirectory(dir)
                    Case WebSource.Mapzen
                        Dim dir As String = SharedData.TerrainDestinationFolder + IO.Path.DirectorySeparatorChar + "Mapzen"
                        If Not IO.Directory.Exists(SharedData.TerrainDestinationFolder + IO.Path.DirectorySeparatorChar + "Mapzen") Then
                            IO.Directory.CreateDirectory(SharedData.TerrainDestinationFolder + IO.Path.DirectorySeparatorChar + "Mapzen")
                        End If
                        SetDownloadDirectory(dir)
                End Select
            Else
                Select Case _dgvMode
                    Case WebSource.USGS
                        Dim dir As String = SharedData.RasMapFolder + IO.Path.DirectorySeparatorChar + "Terrain" + IO.Path.DirectorySeparatorChar + "USGS"
                        If Not IO.Directory.Exists(SharedData.RasMapFolder + IO.Path.DirectorySeparatorChar + "Terrain" + IO.Path.DirectorySeparatorChar + "USGS") Then
                            IO.Directory.CreateDirectory(SharedData.RasMapFolder + IO.Path.DirectorySeparatorChar + "Terrain" + IO.Path.DirectorySeparatorChar + "USGS")
                        End If
                        SetDownloadDirectory(dir)
                    Case WebSource.GRiD
                        Dim dir As String = SharedData.RasMapFolder + IO.Path.DirectorySeparatorChar + "Terrain" + IO.Path.DirectorySeparatorChar + "GRiD"
                        If Not IO.Directory.Exists(SharedData.RasMapFolder + IO.Path.DirectorySeparatorChar + "Terrain" + IO.Path.DirectorySeparatorChar + "GRiD") Then
                            IO.Directory.CreateDirectory(SharedData.RasMapFolder + IO.Path.DirectorySeparatorChar + "Terrain" + IO.Path.DirectorySeparatorChar + "GRiD")
                        End If
                        SetDownloadDirectory(dir)
                    Case WebSource.Mapzen
                        Dim dir As String = SharedData.RasMapFolder + IO.Path.DirectorySeparatorChar + "Terrain" + IO.Path.DirectorySeparatorChar + "Mapzen"
                        If Not IO.Directory.Exists(SharedData.RasMapFolder + IO.Path.DirectorySeparatorChar + "Terrain" + IO.Path.DirectorySeparatorChar + "Mapzen") Then
                            IO.Directory.CreateDirectory(SharedData.RasMapFolder + IO.Path.DirectorySeparatorChar + "Terrain" + IO.Path.DirectorySeparatorChar + "Mapzen")
                        End If
                        SetDownloadDirectory(dir)
                End Select
            End If
        End If

    End Sub
    ''' <summary>
    ''' Returns True if any open AddWebTerrain form reports the given source through
    ''' CurrenWebSource; forms open for other sources do not count.
    ''' </summary>
    Public Shared Function IsAddWebTerrainOpen(source As WebSource) As Boolean
        For Each form As AddWebTerrain In System.Windows.Forms.Application.OpenForms.OfType(Of AddWebTerrain)()
            If form.CurrenWebSource = source Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' USGS offers two data types and GRiD offers one. Every other source gets an empty array
    ''' rather than Nothing, so the caller can bind it safely.
    ''' </summary>
    Private Function GetDataTypesForCurrentSource() As String()
        Select Case _dgvMode
            Case WebSource.USGS
                Return {sUSGSGRiDElevationModels, sUSGSTopoMaps}
            Case WebSource.GRiD
                Return {sUSGSGRiDElevationModels}
        End Select
        Return {}
    End Function

    ''' <summary>
    ''' Each branch shows the inputs for its own option, then DisableAppropriateControls hides the
    ''' inputs of every other option. Current View needs no inputs, so its branch only hides.
    ''' </summary>
    Private Sub cboExtentSource_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbExtentSource.SelectedIndexChanged
        If cbExtentSource.SelectedItem = sGeometry Then
            cbGeometry.Visible = True
            DisableAppropriateControls(sGeometry)
        ElseIf cbExtentSource.SelectedItem = sCurrentView Then
            DisableAppropriateControls(sCurrentView)
        ElseIf cbExtentSource.SelectedItem = sShapefile Then
            tbShpfile.Visible = True
            btnBrowseShp.Visible = True
            DisableAppropriateControls(sShapefile)
        ElseIf cbExtentSource.SelectedItem = sLatLong Then
            tbTopLeft.Visible = True
            tbBottomRight.Visible = True
            btnSetLatLong.Visible = True
            lblTopLeft.Visible = True
            lblBottomRight.Visible = True
            DisableAppropriateControls(sLatLong)
        End If
    End Sub
    ''' <summary>
    ''' Hides the inputs of every option except the one passed in. The Current View test has no
    ''' effect, because that option owns no controls.
    ''' </summary>
    Private Sub DisableAppropriateControls(ByVal selectedItem As String)
        If Not selectedItem = sGeometry Then
            cbGeometry.Visible = False
        End If
        If Not selectedItem = sShapefile Then
            tbShpfile.Visible = False
            btnBrowseShp.Visible = False
        End If
        If Not selectedItem = sCurrentView Then
            'just checking that current view was selected
        End If
        If Not selectedItem = sLatLong Then
            tbTopLeft.Visible = False
            tbBottomRight.Visible = False
            btnSetLatLong.Visible = False
            lblTopLeft.Visible = False
            lblBottomRight.Visible = False
        End If
    End Sub

    Private Sub btnBrowseShp_Click(sender As Object, e As EventArgs) Handles btnBrowseShp.Click
        Dim dialogue = New OpenFileDialog()
        ' The dialog starts in the project folder only while no valid shapefile is chosen yet;
        ' otherwise it opens where the dialog itself decides.
        If (Not FileExistsLong(_shpFilename)) AndAlso (IO.Directory.Exists(SharedData.RasMapFolder)) Then
            dialogue.InitialDirectory = SharedData.RasMapFolder
        End If
        dialogue.Title = "Shapefile Import"
        dialogue.Filter = "Shapefile (*.shp)|*.shp"

        Dim userChoice As DialogResult = dialogue.ShowDialog()
        If (userChoice = DialogResult.OK AndAlso (FileExistsLong(dialogue.FileName))) Then
            Dim shpName As String = IO.Path.GetFileNameWithoutExtension(dialogue.FileName)
            Dim shpLayer As FeatureLayer

            Try
                ' Only the first layer read from the file is used; a missing or non-feature layer
                ' ends the handler without any message.
                Dim firstLayer = Layer.FromFiles(New String() {dialogue.FileName}).FirstOrDefault()
                If firstLayer Is Nothing OrElse (Not TypeOf (firstLayer) Is FeatureLayer) Then : Exit Sub : End If
                shpLayer = CType(firstLayer, FeatureLayer)
            Catch ex As Exception
                MessageBox.Show("Invalid shapefile, could not read.")
                Exit Sub
            End Try

            ' A shapefile that has features but a null or infinite extent is rejected, because its
            ' coordinates cannot be placed in the current projection.
            If shpLayer.FeatureCount() > 0 AndAlso (Extent.IsNullOrInfinite(shpLayer.Extent)) Then
                MessageBox.Show("There may be an issue with the projection file.  Cannot use this shapefile with the given projection file.")
                Exit Sub
            End If

            ' The filename is stored only after every check has passed, so a rejected choice keeps
            ' the shapefile chosen before it.
            _shpFilename = dialogue.FileName
            tbShpfile.Text = dialogue.FileName
        ElseIf userChoice = DialogResult.OK AndAlso Not FileExistsLong(dialogue.FileName) Then
            MessageBox.Show("Shapefile does not exist.")
        End If
    End Sub

    Private Sub btnSetLatLong_Click(sender As Object, e As EventArgs) Handles btnSetLatLong.Click
        ' The validators parse the text as Single and reject latitudes outside -90..90 and
        ' longitudes outside -180..180, showing the limit in a tooltip.
        Dim topLeftLatLong As New ShowGetInput2("Enter Top Left Lat Long", "Latitude (Decimal Degrees):", "Longitude (Decimal Degrees):", "", "", ShowGetInput.TextOrNumber.RealNumber, ShowGetInput.TextOrNumber.RealNumber, _
                  Function(ctrl As Control, tt As ToolTip)
                      Dim latitude As Single = Single.Parse(ctrl.Text)
                      If latitude < -90 Then
                          tt.SetToolTip(ctrl, "Latitude has a minimum value of -90")
                          Return False
                      ElseIf latitude > 90 Then
                          tt.SetToolTip(ctrl, "Latitude has a maximum value of 90")
                          Return False
                      End If
                      Return True
                  End Function, Function(ctrl As Control, tt As ToolTip)
                                    Dim longitude As Single = Single.Parse(ctrl.Text)
                                    If longitude < -180 Then
                                        tt.SetToolTip(ctrl, "Longitude has a minimum value of -180")
                                        Return False
                                    ElseIf longitude > 180 Then
                                        tt.SetToolTip(ctrl, "Longitude has a maximum value of 180")
                                        Return False
                                    End If
                                    Return True
                                End Function, 0, 0)

        ' The bottom-right dialog opens only when the top-left entry succeeds. Cancelling the
        ' second dialog keeps the new top-left corner alongside the earlier bottom-right one.
        topLeftLatLong.ShowDialog()
        If topLeftLatLong.Success Then
            ' Values are parsed as Single before they are stored in the Double fields, so only
            ' Single precision is kept. Entering 38.5 and -77.25 shows "38.5 , -77.25".
            _topLeftLat = Single.Parse(topLeftLatLong.TextValue1)
            _topLeftLong = Single.Parse(topLeftLatLong.TextValue2)
            tbTopLeft.Text = _topLeftLat & " , " & _topLeftLong

            Dim bottomRightLatLong As New ShowGetInput2("Enter Bottom Right Lat Long", "Latitude:", "Longitude:", "", "", ShowGetInput.TextOrNumber.RealNumber, ShowGetInput.TextOrNumber.RealNumber, _
                   Function(ctrl As Control, tt As ToolTip)
                       Dim latitude As Single = Single.Parse(ctrl.Text)
                       If latitude < -90 Then
                           tt.SetToolTip(ctrl, "Latitude has a minimum value of -90")
                           Return False
                       ElseIf latitude > 90 Then
                           tt.SetToolTip(ctrl, "Latitude has a maximum value of 90")
                           Return False
                       End If
                       Return True
                   End Function, Function(ctrl As Control, tt As ToolTip)
                                     Dim longitude As Single = Single.Parse(ctrl.Text)
                                     If longitude < -180 Then
                                         tt.SetToolTip(ctrl, "Longitude has a minimum value of -180")
                                         Return False
                                     ElseIf longitude > 180 Then
                                         tt.SetToolTip(ctrl, "Longitude has a maximum value of 180")
                                         Return False
                                     End If
                                     Return True
                                 End Function, 0, 0)

            bottomRightLatLong.ShowDialog()
            If bottomRightLatLong.Success Then
                ' Nothing here checks that this corner really lies below and to the right of the
                ' top-left corner; the values are stored as entered.
                _bottomRightLat = Single.Parse(bottomRightLatLong.TextValue1)
                _bottomRightLong = Single.Parse(bottomRightLatLong.TextValue2)
                tbBottomRight.Text = _bottomRightLat & " , " & _bottomRightLong
            End If
        End If


    End Sub

    Private Sub btnBrowseTiff_Click(sender As Object, e As EventArgs) Handles btnBrowseTiff.Click
        Dim fsd As New FolderSelectDialog
        ' The folder dialog starts in the current download folder while it exists, and otherwise
        ' in the project folder.
        If Not String.IsNullOrEmpty(_downloadDirectory) AndAlso IO.Directory.Exists(_downloadDirectory) Then
            fsd.InitialDirectory = _downloadDirectory
        Else
            fsd.InitialDirectory = SharedData.RasMapFolder
        End If
        If fsd.ShowDialog() Then
            SetDownloadDirectory(fsd.SelectedFolder)
        End If
    End Sub
    ''' <summary>
    ''' Stores the folder, shows it with the project folder part replaced by "...", and saves it for
    ''' the current source. With RasMapFolder "C:\P", "C:\P\Terrain\USGS" is shown as
    ''' "...\Terrain\USGS". The match is case-sensitive, so a path that differs only in case is
    ''' shown in full.
    ''' </summary>
    Private Sub SetDownloadDirectory(ByVal directory As String)
        _downloadDirectory = directory
        Dim downloadDirectoryText As String = _downloadDirectory
        If _downloadDirectory.Contains(SharedData.RasMapFolder) Then
            downloadDirectoryText = downloadDirectoryText.Replace(SharedData.RasMapFolder, "...")
        End If
        tbDownloadDir.Text = downloadDirectoryText

        'remember the most recently used download directory
        SharedData.SetDownloadWebTerrainFolder(_dgvMode, _downloadDirectory)
        ' Moving the caret to the end keeps the tail of a long path visible in the narrow text
        ' box.
        tbDownloadDir.SelectionStart = tbDownloadDir.Text.Length
        tbDownloadDir.SelectionLength = 0
    End Sub

#Region "IWebPolygonLayerController"
    ''' <summary>
    ''' Called by the web polygon layer when features are selected on the map; the matching grid
    ''' rows get ticked.
    ''' </summary>
    Private Sub AddToSelectedSet(layer As WebPolygonLayer, fids As System.Collections.Generic.IList(Of Int32)) Implements IWebPolygonLayerController.AddToSelectedSet
        AddOrRemoveSelectedForDownloadProducts(layer, fids, True)
    End Sub

    ''' <summary>
    ''' Called by the web polygon layer when features are unselected on the map; the matching grid
    ''' rows get unticked.
    ''' </summary>
    Private Sub RemoveFromSelectedSet(layer As WebPolygonLayer, fids As System.Collections.Generic.IList(Of Int32)) Implements IWebPolygonLayerController.RemoveFromSelectedSet
        AddOrRemoveSelectedForDownloadProducts(layer, fids, False)
    End Sub

    Private Sub AddOrRemoveSelectedForDownloadProducts(layer As WebPolygonLayer, fids As System.Collections.Generic.IList(Of Int32), add As Boolean)
        ' Feature ids are turned into product names through the layer, because grid rows are
        ' matched by name rather than by id.
        Dim productsUpdated As New HashSet(Of String)
        For Each fid In fids
            productsUpdated.Add(layer.GetFeatureName(fid))
        Next

        ' GRiD rows match on Name and USGS rows on Description. Every row with a matching name is
        ' set, so products that share a name change together.
        For i = 0 To dgv.Rows.Count - 1
            Dim productName As String
            Select Case _dgvMode
                Case WebSource.GRiD
                    productName = CType(dgv.Rows(i).DataBoundItem, GRiDRequests.Product).Name
                    If productsUpdated.Contains(productName) Then
                        dgv.Rows(i).Cells(ChrW(30)).Value = add
                    End If
                Case WebSource.USGS
                    productName = CType(dgv.Rows(i).DataBoundItem, USGSRequests.Product).Description
                    If productsUpdated.Contains(productName) Then
                        dgv.Rows(i).Cells(ChrW(30)).Value = add
                    End If
            End Select
        Next

        ' The totals and the pinned layer are recomputed even when no row matched.
        DownloadCellStateChanged()
    End Sub

    ''' <summary>
    ''' Recomputes everything that depends on which rows are ticked. The layer is synced only once
    ''' the checkbox column exists, meaning after the first data binding. The labels are updated in
    ''' every case.
    ''' </summary>
    Private Sub DownloadCellStateChanged()
        lblTotalSize.Text = "0 B"
        Dim productsSelectedForDownload As New HashSet(Of String)
        Dim totalFileSize As Int64 = 0
        Dim totalProducts As Int32 = 0, totalProductsApplicable As Int32 = 0
        If dgv.Columns.Contains(ChrW(30)) Then

            'Set of polygon region names from the geometry layer
            Dim productsCurrentlyCovered As New HashSet(Of String)
            ' productsCurrentlyCovered starts as every feature name in the layer. Each ticked row
            ' removes its own name, so the names left at the end belong to features that are no
            ' longer ticked.
            Dim productsToPin As New Dictionary(Of String, Polygon)
            For i = 0 To _selectedForDownloadWebPolygonLayer.FeatureCount - 1
                productsCurrentlyCovered.Add(_selectedForDownloadWebPolygonLayer.GetFeatureName(i))
            Next

            For i = 0 To dgv.Rows.Count - 1
                If dgv.Rows(i).Cells(ChrW(30)).Value = True Then
                    If _dgvMode = WebSource.USGS Then
                        Dim product As USGSRequests.Product = CType(dgv.Rows(i).DataBoundItem, USGSRequests.Product)
                        totalFileSize += product.GetFileSizeBytes()
                        totalProducts += 1
                        If dgv.Rows(i).Selected Then totalProductsApplicable += 1
                        productsSelectedForDownload.Add(product.Description)
                        If Not productsCurrentlyCovered.Contains(product.Description) Then
                            Dim ext As Extent = Nothing
                            ' Only ticked products not already in the layer get a polygon to pin.
                            ' A product whose extent or geometry cannot be found is still counted
                            ' and sized, but nothing is drawn for it.
                            If product.TryGetExtent(_lastProductQueryProjection, ext) Then
                                productsToPin(product.Description) = ext.ToPolygon()
                            End If
                        End If
                        productsCurrentlyCovered.Remove(product.Description)
                    ElseIf _dgvMode = WebSource.GRiD Then
                        Dim product As GRiDRequests.Product = CType(dgv.Rows(i).DataBoundItem, GRiDRequests.Product)
                        totalFileSize += product.GetFileSizeInBytes()
                        totalProducts += 1
                        If dgv.Rows(i).Selected Then totalProductsApplicable += 1
                        productsSelectedForDownload.Add(product.Name)
                        If Not productsCurrentlyCovered.Contains(product.Name) Then
                            Dim geo As Polygon = Nothing
                            If product.TryGetGeometry(_lastProductQueryExtent, _lastProductQueryProjection, geo) Then
                                productsToPin(product.Name) = geo
                            End If
                        End If
                        productsCurrentlyCovered.Remove(product.Name)
                    End If
                End If
            Next

            'The products that were covered but weren't selected to be downloaded are removed
            For i = _selectedForDownloadWebPolygonLayer.FeatureCount - 1 To 0 Step -1
                ' The loop runs downward so that deleting feature i does not shift the indexes
                ' still to be visited. The index also leaves SelectedFeatures before the feature
                ' is deleted. For example, with A and B in the layer and rows A and C ticked, B is
                ' deleted, A stays and C is pinned below.
                Dim currentRow As String = _selectedForDownloadWebPolygonLayer.GetFeatureName(i)
                If productsCurrentlyCovered.Contains(currentRow) Then
                    If _selectedForDownloadWebPolygonLayer.SelectedFeatures.Contains(i) Then
                        _selectedForDownloadWebPolygonLayer.SelectedFeatures.Remove(i)
                    End If
                    _selectedForDownloadWebPolygonLayer.DeleteFeature(i)
                End If
            Next
            'Products to pin that weren't already there
            For Each productToPin In productsToPin
                ' AddFeature appends the feature, so FeatureCount - 1 is the index of the one just
                ' added, and that is where its name is set.
                _selectedForDownloadWebPolygonLayer.AddFeature(productToPin.Value)
                _selectedForDownloadWebPolygonLayer.SetFeatureName(_selectedForDownloadWebPolygonLayer.FeatureCount - 1, productToPin.Key)
            Next

            ' Receives the names of every ticked product, whether or not it could be pinned.
            ReconcileSelectedSetForSelectedForDownloadLayer(productsSelectedForDownload)
        End If

        btnUncheckSelectedRows.Text = "Remove Selected"
        ' The count shows rows that are both ticked and selected in the grid, for example "Remove
        ' Selected (3)"; with none, no count is shown.
        If totalProductsApplicable > 0 Then btnUncheckSelectedRows.Text += " (" + totalProductsApplicable.ToString() + ")"
        lblTotalSize.Text = FormatBytes(totalFileSize)
        ' A total of zero with ticked products means no sizes were known, so "Unknown" is shown
        ' instead of "0 B".
        If totalFileSize = 0 AndAlso totalProducts > 0 Then
            lblTotalSize.Text = "Unknown"
        End If

        lblTotalProducts.Text = "0 of 0"
        If _lastProductQueryDataSource IsNot Nothing Then
            ' Shows ticked rows against all rows returned by the last product query, for example
            ' "4 of 120".
            lblTotalProducts.Text = totalProducts.ToString() + " of " + _lastProductQueryDataSource.Count.ToString()
        End If

        ' The replot makes the pinned and removed polygons show on the map.
        SharedData.RasMapper.QueueReplot()
    End Sub
#End Region

    Private Sub dgv_DataBindingComplete(sender As Object, e As DataGridViewBindingCompleteEventArgs) Handles dgv.DataBindingComplete
        ' The row header is sized to the widest row number, measured on the last index plus 15
        ' pixels of padding; 250 rows measure the text "249".
        If dgv.Rows.Count > 0 Then
            Dim j = dgv.Rows.Count - 1
            Using gr As Drawing.Graphics = Me.CreateGraphics()
                Dim objDimensions As SizeF = gr.MeasureString(j.ToString(), Me.Font)
                dgv.RowHeadersWidth = objDimensions.Width + 15
            End Using
        End If

        'Resizing controls do not automatically resize columns since otherwise the column resizing is silly
        'However, it is reasonable to set the first resize of all data to set the initial column widths as
        'wide as the data
        If _lastColumnWidths Is Nothing Then
            ' AllCells is used only on the first binding so the content widths can be read back
            ' below; later bindings restore the widths saved in _lastColumnWidths.
            For i = 0 To dgv.Columns.Count - 1
                dgv.Columns(i).AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
            Next
        End If

        'Set the checkbox column
        Dim chkbxColumn = New DataGridViewCheckBoxColumn()
        ' Other methods find this column by the name ChrW(30). Every row starts unticked, so
        ' DownloadCellStateChanged sees a clean state after each query.
        chkbxColumn.Name = ChrW(30)
        chkbxColumn.SortMode = DataGridViewColumnSortMode.NotSortable
        chkbxColumn.Frozen = True
        chkbxColumn.Width = 30
        chkbxColumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.None
        dgv.Columns.Insert(0, chkbxColumn)
        For Each row As DataGridViewRow In dgv.Rows
            row.Cells(ChrW(30)).Value = False
        Next

        If _dgvMode = WebSource.USGS Then
            Dim webColumn = New DataGridViewLinkColumn()
            webColumn.Name = sWeb
            dgv.Columns.Add(webColumn)
            webColumn.UseColumnTextForLinkValue = True
            webColumn.Text = sLink
            webColumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
            ' _rowToLink is cleared first so entries for rows from an earlier binding are dropped;
            ' the rows are used as keys by reference.
            _rowToLink.Clear()
            For Each row As DataGridViewRow In dgv.Rows
                _rowToLink(row) = CType(row.DataBoundItem, USGSRequests.Product).GetMetaDataURL()
            Next
            ' These column names must match properties of the bound product type, or the lookup
            ' fails.
            dgv.Columns("Description").AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            dgv.Columns("FileSize").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        ElseIf _dgvMode = WebSource.GRiD Then
            dgv.Columns("Name").AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            dgv.Columns("FileSize").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        End If

        'Restore the user defined size
        For colInd = 0 To dgv.Columns.Count - 1
            Dim colWidth As Int32
            ' _lastColumnWidths is read by column position, so it needs an entry for every column,
            ' including the inserted checkbox column and the USGS link column.
            If _lastColumnWidths IsNot Nothing Then 'Use the last saved width
                colWidth = _lastColumnWidths(colInd)
            Else 'use the initial setting from the designer
                colWidth = dgv.Columns(colInd).Width
            End If
            ' Auto-sizing is turned off after each width is assigned, so later resizing of the
            ' form or grid leaves the user's column widths alone.
            dgv.Columns(colInd).AutoSizeMode = DataGridViewAutoSizeColumnMode.None
            dgv.Columns(colInd).Width = colWidth
        Next
    End Sub

    Private Sub dgv_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs) Handles dgv.CellPainting
        ' Only the header cell of the checkbox column (row index -1) is drawn by hand; every other
        ' cell is left to the grid.
        If e.ColumnIndex = dgv.Columns(ChrW(30)).Index AndAlso e.RowIndex = -1 Then
            e.PaintBackground(e.ClipBounds, False)
            Dim p As System.Drawing.Point = e.CellBounds.Location
            Using bmp As Bitmap = My.Resources.download_16
            ' VB's / gives a Double that is rounded to even when stored in Int32. A 30x22 cell
            ' with a 16x16 icon gives offsets 7 and 3.
            Dim xOffset As Int32 = (e.CellBounds.Width - bmp.Width) / 2
            Dim yOffset As Int32 = (e.CellBounds.Height - bmp.Height) / 2
            p.X += xOffset
            p.Y += yOffset
            e.Graphics.DrawImage(bmp, p)
            End Using
            ' Marking the event handled stops the grid from drawing its default header over the
            ' icon.
            e.Handled = True
        End If
    End Sub
End Class
