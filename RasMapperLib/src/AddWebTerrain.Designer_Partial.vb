' Drives the product grid of the web terrain form and keeps it in step with the map. Clicking a
' cell opens a web link or flips the row's download flag. Clicking a header either bulk-toggles
' the download flags or re-sorts the bound product list by rebinding it. Grid selection is pushed
' into the map's polygon layers by matching product names, and _dgvMode decides which product type
' each bound row is cast to. Filter checkboxes are built from the distinct cell sizes of the
' current products. FilterDGVRows rebuilds the grid from _lastProductQueryDataSource whenever a
' filter changes, then restores download flags and selection by bound item.
Imports System.ComponentModel
Imports System.Reflection
Imports Geospatial.Core
Imports Geospatial.GDALAssist
Imports Geospatial.IO
Imports Geospatial.Rendering

Partial Public Class AddWebTerrain
    Inherits System.Windows.Forms.Form
    Implements IWebPolygonLayerController

    ''' <summary>
    ''' Header clicks (index -1) are ignored. The handler forces full-row selection so the clicked
    ''' row is selected, opens a link if the web column was clicked, and flips the download flag if
    ''' the download column was clicked.
    ''' </summary>
    Private Sub dgv_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgv.CellContentClick
        ' Do not perform any action if the user is clicking on the column headers.
        If e.ColumnIndex <> -1 AndAlso e.RowIndex <> -1 Then

            If IsDBNull(dgv.Rows(e.RowIndex).Cells(e.ColumnIndex)) Then 'This occurred for deleted rows
                Exit Sub
            End If

            ' A click on the download header leaves the grid in ColumnHeaderSelect mode, so this
            ' clears that column selection before the row is selected.
            If dgv.SelectionMode <> DataGridViewSelectionMode.FullRowSelect Then
                dgv.ClearSelection()
                dgv.SelectionMode = DataGridViewSelectionMode.FullRowSelect
                dgv.Rows(e.RowIndex).Selected = True
            End If

            If dgv.Columns(e.ColumnIndex).Name = sWeb Then
                Dim link As String = CType(dgv.Rows(e.RowIndex).Cells(e.ColumnIndex).Value, String)
                Dim linkUri As Uri = Nothing
                ' Only absolute http or https URIs are launched, after trimming. Blank, relative
                ' or other-scheme text is skipped without a message.
                If Not String.IsNullOrWhiteSpace(link) AndAlso Uri.TryCreate(link.Trim, UriKind.Absolute, linkUri) AndAlso
                   (linkUri.Scheme = Uri.UriSchemeHttp OrElse linkUri.Scheme = Uri.UriSchemeHttps) Then
                    ' Starting the process on a thread-pool task means the click handler does not
                    ' wait while the shell opens the URI.
                    Task.Run(
                        Sub()
                            Process.Start(linkUri.AbsoluteUri
                            )
                        End Sub
                    )
                End If
            End If

            If e.ColumnIndex = dgv.Columns(ChrW(30)).Index Then
                ' Not on the Object value flips the stored boolean. DownloadCellStateChanged is
                ' then told that a flag changed.
                dgv.Rows(e.RowIndex).Cells(e.ColumnIndex).Value = Not dgv.Rows(e.RowIndex).Cells(e.ColumnIndex).Value
                DownloadCellStateChanged()
            End If
        End If
    End Sub

    ''' <summary>
    ''' A click on the download column's header turns off sorting on every column and selects that
    ''' column. A right-click also sets the flag on every visible row to the opposite of
    ''' _downloadAllChecked. Clicks on any other header go to the manual sort.
    ''' </summary>
    Private Sub dgv_ColumnHeaderMouseClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles dgv.ColumnHeaderMouseClick
        If e.ColumnIndex = dgv.Columns(ChrW(30)).Index Then
            ' WinForms will not switch to ColumnHeaderSelect while any column has automatic
            ' sorting, so every column is made NotSortable first.
            For i As Integer = 0 To dgv.Columns.Count - 1
                dgv.Columns(i).SortMode = DataGridViewColumnSortMode.NotSortable
            Next
            dgv.ClearSelection()
            dgv.SelectionMode = DataGridViewSelectionMode.ColumnHeaderSelect
            dgv.Columns(e.ColumnIndex).Selected = True

            If e.Button = MouseButtons.Right Then
                For i As Integer = 0 To dgv.Rows.Count - 1
                    ' Rows hidden with Visible = False keep their flag, so only rows the user can
                    ' see are bulk-toggled.
                    If dgv.Rows(i).Visible Then
                        dgv.Rows(i).Cells(ChrW(30)).Value = Not _downloadAllChecked
                    End If
                Next
                DownloadCellStateChanged()
                ' The field is flipped after the rows are written, so right-clicks alternate.
                ' Starting from False, the first click sets the rows True and the field becomes
                ' True; the next click sets them False.
                _downloadAllChecked = Not _downloadAllChecked
            End If
        Else
            dgv.SelectionMode = DataGridViewSelectionMode.FullRowSelect
            dgv_ColumnHeaderMouseClickInternal(sender, e)
        End If
    End Sub

    Private Sub dgv_RowHeaderMouseClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles dgv.RowHeaderMouseClick
        dgv.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgv.Rows(e.RowIndex).Selected = True
    End Sub

    ''' <summary>
    ''' Sorting is done by rebinding. Every row is gathered, SortData orders them by the clicked
    ''' column's name, and the list of bound items becomes the new data source, which regenerates
    ''' the columns.
    ''' </summary>
    Private Sub dgv_ColumnHeaderMouseClickInternal(sender As Object, e As DataGridViewCellMouseEventArgs)
        Dim ascend As Boolean = True

        Using New WaitCursor(Me)
            ' Xor True inverts _sortDirection, so a second click on the same column reverses the
            ' order, while a different column keeps the current direction.
            If e.ColumnIndex = _previousIndex Then
                _sortDirection = _sortDirection Xor ascend
            End If

            Dim lst As New List(Of DataGridViewRow)
            For i As Integer = 0 To dgv.Rows.Count - 1
                lst.Add(dgv.Rows(i))
            Next

            Dim newList = SortData(lst, dgv.Columns(e.ColumnIndex).Name, _sortDirection)

            ' Columns are cleared so that AutoGenerateColumns rebuilds them from the type of the
            ' new list.
            dgv.Columns.Clear()
            dgv.AutoGenerateColumns = True
            dgv.DataSource = newList

            ' Remembered so that the next click on this same header toggles the direction.
            _previousIndex = e.ColumnIndex
        End Using
    End Sub

    ''' <summary>
    ''' Returns the rows' DataBoundItem objects ordered by the property whose name equals column,
    ''' looked up by reflection for each compared pair. Two strings compare with StrComp, and
    ''' same-typed IComparable values compare with CompareTo. Any other pair compares only by
    ''' whether each value is Nothing.
    ''' </summary>
    Public Function SortData(list As List(Of DataGridViewRow), column As String, ascending As Boolean) As System.Collections.Generic.List(Of Object)
        Const StringCompare As Boolean = True
        Dim comparer As Comparison(Of DataGridViewRow)

        comparer = Function(x As DataGridViewRow, y As DataGridViewRow)
                       ' Rows that are null or unbound compare as equal. Because OrderBy is
                       ' stable, they keep their relative input order.
                       If x Is Nothing OrElse y Is Nothing OrElse x.DataBoundItem Is Nothing OrElse y.DataBoundItem Is Nothing Then
                           Return 0
                       End If
                       Dim xproperties As PropertyInfo() = x.DataBoundItem.GetType().GetProperties
                       Dim yproperties As PropertyInfo() = y.DataBoundItem.GetType().GetProperties
                       For Each p In xproperties
                           If p.Name = column Then
                               Dim xValue As Object = p.GetValue(x.DataBoundItem)
                               Dim yValue As Object = p.GetValue(y.DataBoundItem)
                               ' StringCompare is the constant True, so c depends only on both
                               ' values being strings.
                               Dim c As Boolean = StringCompare AndAlso TypeOf xValue Is String AndAlso TypeOf yValue Is String
                               If c Then
                                   Return StrComp(CStr(xValue), CStr(yValue))
                               ElseIf xValue IsNot Nothing AndAlso yValue IsNot Nothing AndAlso TypeOf xValue Is IComparable AndAlso xValue.GetType() Is yValue.GetType() Then
                                   Return DirectCast(xValue, IComparable).CompareTo(yValue)
                               Else
                                   ' The two nullness Booleans are compared as strings. With x
                                   ' Nothing and y set, StrComp("True", "False") is 1, so Nothing
                                   ' values sort after real values in ascending order.
                                   Return StrComp(xValue Is Nothing, yValue Is Nothing)
                               End If
                           End If
                       Next
                       Return 0
                   End Function

        ' Identity key: all of the ordering comes from the custom comparer.
        Dim keySelector As Func(Of DataGridViewRow, DataGridViewRow) = Function(rw) rw

        If Not ascending Then
            Dim result = list.OrderByDescending(keySelector, System.Collections.Generic.Comparer(Of DataGridViewRow).Create(comparer))
            Return result.Select(Function(row) row.DataBoundItem).ToList()
        Else
            Dim result = list.OrderBy(keySelector, System.Collections.Generic.Comparer(Of DataGridViewRow).Create(comparer))
            Return result.Select(Function(row) row.DataBoundItem).ToList()
        End If
    End Function

    ''' <summary>
    ''' Mirrors grid selection into the map. It collects the name of each selected row, selects the
    ''' features whose entry in _allAvailableWebPolygonNames is in that set, reconciles the download
    ''' layer and redraws. The layer's SelectionChanged handler is detached during the update so the
    ''' change does not feed back into the grid, then reattached. The Add and Remove buttons are
    ''' then relabelled with counts.
    ''' </summary>
    Private Sub dgv_SelectionChanged(sender As Object, e As EventArgs) Handles dgv.SelectionChanged
        If _allAvailableWebPolygonLayer IsNot Nothing Then
            RemoveHandler _allAvailableWebPolygonLayer.SelectedFeatures.SelectionChanged, AddressOf AllAvailableWebPolygonLayerSelectionChanged

            'Compute our set of selected rows
            Dim selectedNameSet As New HashSet(Of String)
            For rowIdx As Integer = 0 To dgv.Rows.Count - 1
                If dgv.Rows(rowIdx).Selected Then
                    Select Case _dgvMode
                        Case WebSource.GRiD
                            ' The string taken for each mode has to match the names held in
                            ' _allAvailableWebPolygonNames, or the feature will not be selected.
                            selectedNameSet.Add(DirectCast(dgv.Rows(rowIdx).DataBoundItem, GRiDRequests.Product).Name)
                        Case WebSource.USGS
                            selectedNameSet.Add(DirectCast(dgv.Rows(rowIdx).DataBoundItem, USGSRequests.Product).Description)
                        Case WebSource.Mapzen
                            selectedNameSet.Add(DirectCast(dgv.Rows(rowIdx).DataBoundItem, MapZenProduct).Name)
                    End Select
                End If
            Next

            'Set selected features in the all available features layer
            Dim newFeatureSelectList As New List(Of Integer)
            ' _allAvailableWebPolygonNames is read by feature index, so it must line up with the
            ' layer's features for every index below FeatureCount.
            For featureIdx As Integer = 0 To _allAvailableWebPolygonLayer.FeatureCount - 1
                If selectedNameSet.Contains(_allAvailableWebPolygonNames(featureIdx)) Then
                    newFeatureSelectList.Add(featureIdx)
                End If
            Next
            ' Clearing first makes the layer's selection exactly the computed set instead of
            ' adding to it.
            _allAvailableWebPolygonLayer.SelectedFeatures.ClearSelection()
            _allAvailableWebPolygonLayer.SelectedFeatures.AddRange(newFeatureSelectList)

            'Ensure selected items are in the selected for download layer
            If _selectedForDownloadWebPolygonLayer IsNot Nothing Then
                ReconcileSelectedSetForSelectedForDownloadLayer(selectedNameSet)
            End If

            SharedData.RasMapper.pic.Invalidate()

            AddHandler _allAvailableWebPolygonLayer.SelectedFeatures.SelectionChanged, AddressOf AllAvailableWebPolygonLayerSelectionChanged
        End If

        btnCheckSelectedRows.Text = "Add Selected"
        btnUncheckSelectedRows.Text = "Remove Selected"
        ' Counts are shown only when the download column exists. For example, 3 selected rows with
        ' 1 flagged give "Add Selected (2)" and "Remove Selected (1)"; a zero count leaves the
        ' plain label.
        If dgv.Columns(ChrW(30)) IsNot Nothing Then
            Dim selectedForAdd As Integer = 0
            Dim selectedForRemove As Integer = 0
            For i As Integer = 0 To dgv.Rows.Count - 1
                If dgv.Rows(i).Selected Then
                    If Not dgv.Rows(i).Cells(ChrW(30)).Value Then
                        selectedForAdd += 1
                    Else
                        selectedForRemove += 1
                    End If
                End If
            Next
            If selectedForAdd > 0 Then
                btnCheckSelectedRows.Text &= " (" & selectedForAdd.ToString & ")"
            End If
            If selectedForRemove > 0 Then
                btnUncheckSelectedRows.Text &= " (" & selectedForRemove.ToString & ")"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Hides all seven size checkboxes, then collects distinct CellSize strings from USGS products
    ''' whose data type is known. For elevation models it sorts them and shows one checkbox per
    ''' value, registering its match function in _checkBoxToFilterFunc. The filter label, text box
    ''' and Apply button are then moved to just past the last checkbox shown.
    ''' </summary>
    Private Sub BuildProductFilters()
        chbA.Visible = False
        chbB.Visible = False
        chbC.Visible = False
        chbD.Visible = False
        chbE.Visible = False
        chbF.Visible = False
        chbG.Visible = False
        _checkBoxToFilterFunc.Clear()

        Dim fixedPos As Integer
        Select Case _dgvMode
            Case WebSource.USGS
                ' The HashSet removes duplicate sizes, so each size gets one checkbox. Products of
                ' unknown data type contribute no size.
                Dim cellSizeSet As New HashSet(Of String)
                For rowIdx As Integer = 0 To dgv.Rows.Count - 1
                    If CType(dgv.Rows(rowIdx).DataBoundItem, USGSRequests.Product).GetDataType <> USGSRequests.DataType.Unknown Then
                        cellSizeSet.Add(CType(dgv.Rows(rowIdx).Cells("CellSize").Value, String))
                    End If
                Next
                ' This is assigned only in the USGS case, so in other modes _availableFilters
                ' keeps its previous value.
                _availableFilters = cellSizeSet.ToArray

                ' Elevation models sort with the library's cell-size comparer. Topo maps keep
                ' HashSet order, and any other data type throws.
                If cbDataType.SelectedItem = sUSGSGRiDElevationModels Then
                    Array.Sort(Of String)(_availableFilters, AddressOf USGSRequests.CompareCellSizesElevationModel)
                ElseIf cbDataType.SelectedItem = sUSGSTopoMaps Then
                Else
                    Throw New NotImplementedException
                End If

        End Select

        chbOnlyShowSelected.Visible = True


        lblFilter.Visible = True
        tbCustom.Visible = True
        btnApplyFilter.Visible = True

        ' fixedPos tracks the X of the slot after the last visible checkbox. With no checkbox
        ' shown, it stays at chbA's position.
        fixedPos = chbA.Location.X

        If Not _availableFilters Is Nothing Then
            For idx As Integer = 0 To _availableFilters.Length - 1
                Dim fxn As Func(Of String, String, Boolean) = Nothing
                Select Case cbDataType.SelectedItem
                    Case sUSGSGRiDElevationModels
                        ' Only elevation models get a match function. For other data types no
                        ' checkbox is shown or registered, even when sizes were collected.
                        fxn = AddressOf USGSRequests.FilterMatchText
                End Select
                If fxn IsNot Nothing Then
                    If idx = 0 Then
                        chbA.Visible = True
                        chbA.Text = _availableFilters(idx)
                        fixedPos = chbB.Location.X
                        _checkBoxToFilterFunc(chbA) = fxn
                    ElseIf idx = 1 Then
                        chbB.Visible = True
                        chbB.Text = _availableFilters(idx)
                        fixedPos = chbC.Location.X
                        _checkBoxToFilterFunc(chbB) = fxn
                    ElseIf idx = 2 Then
                        chbC.Visible = True
                        chbC.Text = _availableFilters(idx)
                        fixedPos = chbD.Location.X
                        _checkBoxToFilterFunc(chbC) = fxn
                    ElseIf idx = 3 Then
                        chbD.Visible = True
                        chbD.Text = _availableFilters(idx)
                        fixedPos = chbE.Location.X
                        _checkBoxToFilterFunc(chbD) = fxn
                    ElseIf idx = 4 Then
                        chbE.Visible = True
                        chbE.Text = _availableFilters(idx)
                        fixedPos = chbF.Location.X
                        _checkBoxToFilterFunc(chbE) = fxn
                    ElseIf idx = 5 Then
                        chbF.Visible = True
                        chbF.Text = _availableFilters(idx)
                        fixedPos = chbG.Location.X
                        _checkBoxToFilterFunc(chbF) = fxn
                    ElseIf idx = 6 Then
                        chbG.Visible = True
                        chbG.Text = _availableFilters(idx)
                        fixedPos = lblFilter.Location.X
                        _checkBoxToFilterFunc(chbG) = fxn
                    Else
                        ' An eighth distinct value throws, because there are only seven checkbox
                        ' slots.
                        Throw New NotImplementedException
                    End If
                End If
            Next
        End If

        ' Adds the gap between neighbouring checkboxes plus 10 pixels. For example, chbA at X 10
        ' with width 60 and chbB at X 80 give a gap of 10, so a fixedPos of 150 puts the label at
        ' 170.
        Dim shift As Integer = fixedPos + (chbB.Location.X - (chbA.Location.X + chbA.Width)) + 10
        lblFilter.Location = New System.Drawing.Point(shift, lblFilter.Location.Y)
        ' The text box and the button each sit 5 pixels to the right of the control before them.
        tbCustom.Location = New System.Drawing.Point(lblFilter.Location.X + lblFilter.Width + 5, tbCustom.Location.Y)
        btnApplyFilter.Location = New System.Drawing.Point(tbCustom.Location.X + tbCustom.Width + 5, btnApplyFilter.Location.Y)
    End Sub

    ''' <summary>
    ''' Fills extent, projection and, where the source has them, filter polygons from the source
    ''' chosen in cbExtentSource. Problems are reported by setting foundError and appending to
    ''' errors; these ByRef values are only ever set True or added to, so the caller must initialise
    ''' them. The outputs are reset to Nothing first, so an error path leaves them empty.
    ''' </summary>
    Private Sub GetExtentAndProjectionFromFormControls(ByRef foundError As Boolean, ByRef errors As String, ByRef extent As Extent, ByRef projection As Projection, ByRef polygonRegionsForFiltering As List(Of Polygon))
        projection = Nothing
        extent = Nothing
        polygonRegionsForFiltering = Nothing
        ' The geometry, current-view and shapefile sources use SharedData.SRSProjection; lat/long
        ' uses WGS84.
        If cbExtentSource.SelectedItem = sGeometry Then
            If cbGeometry.Items.Count = 0 Then
                foundError = True
                errors &= "No geometry exists to use as an extent." & Environment.NewLine
            Else
                Dim geom As RASGeometry
                projection = SharedData.SRSProjection
                ' The geometry node is looked up with the selected combo item as its key, and its
                ' region polygons become the filter polygons.
                geom = SharedData.RasMapper.GeometriesGroup.Nodes.Item(cbGeometry.SelectedItem)
                extent = geom.Extent
                polygonRegionsForFiltering = geom.GetGeometryRegionPolygons
            End If
        ElseIf cbExtentSource.SelectedItem = sCurrentView Then
            projection = SharedData.SRSProjection
            extent = SharedData.RasMapper.Raster.ComputeExtent()
        ElseIf cbExtentSource.SelectedItem = sShapefile Then
            ' The shapefile is reloaded on every call and stored in _shpLayer. Only polygon layers
            ' supply filter polygons; other layer types give only an extent.
            _shpLayer = Layer.FromFile(_shpFilename)
            If _shpLayer Is Nothing Then
                foundError = True
                errors &= "Shapefile is invalid." & Environment.NewLine
            Else
                extent = _shpLayer.Extent
                projection = SharedData.SRSProjection

                If TypeOf _shpLayer Is PolygonFeatureLayer Then
                    polygonRegionsForFiltering = New List(Of Polygon)
                    For shapeIdx As Integer = 0 To _shpLayer.FeatureCount - 1
                        polygonRegionsForFiltering.Add(DirectCast(_shpLayer, PolygonFeatureLayer).Polygon(shapeIdx))
                    Next
                End If
            End If
        ElseIf cbExtentSource.SelectedItem = sLatLong Then
            ' A NaN in _topLeftLat marks the lat/long input as unset.
            If Double.IsNaN(_topLeftLat) Then
                foundError = True
                errors &= "Lat/long is invalid." & Environment.NewLine
            Else
                extent = New Extent(_bottomRightLong, _topLeftLong, _topLeftLat, _bottomRightLat)
                projection = WellKnownProjections.WGS84
            End If
        End If
        ' This runs for every source, including after an earlier error, and its message is
        ' appended without a trailing newline.
        If Extent.IsNullOrInfinite(extent) Then
            foundError = True
            errors &= "Provided extent is invalid"
        End If
    End Sub

    ''' <summary>
    ''' Every filter checkbox, including chbOther and the two show-selected options, reruns the
    ''' whole filter.
    ''' </summary>
    Private Sub chbCellSize_CheckedChanged(sender As Object, e As EventArgs) Handles chbE.CheckedChanged, chbD.CheckedChanged, chbC.CheckedChanged, chbB.CheckedChanged, chbA.CheckedChanged, chbF.CheckedChanged, chbOther.CheckedChanged, chbG.CheckedChanged, chbOnlyShowSelected.CheckedChanged, chbShowSelectedLast.CheckedChanged
        FilterDGVRows()
    End Sub

    ''' <summary>
    ''' Rebuilds the grid from the full result list instead of hiding rows. It records which bound
    ''' items are flagged for download and which are selected, decides per item whether it is
    ''' visible, and rebinds the visible list. Flags and selection are then restored against the new
    ''' rows. Flagged items pass the size filters automatically, and with chbShowSelectedLast on
    ''' they are moved to the end.
    ''' </summary>
    Private Sub FilterDGVRows()
        If dgv.DataSource IsNot Nothing Then
            Using New WaitCursor(Me)
                Dim visibleItems As IList, visibleItemsSelected As IList
                Select Case _dgvMode
                    Case WebSource.GRiD
                        visibleItems = New List(Of GRiDRequests.Product)
                        visibleItemsSelected = New List(Of GRiDRequests.Product)
                    Case WebSource.USGS
                        visibleItems = New List(Of USGSRequests.Product)
                        visibleItemsSelected = New List(Of USGSRequests.Product)
                    Case WebSource.Mapzen
                        visibleItems = New List(Of MapZenProduct)
                        visibleItemsSelected = New List(Of MapZenProduct)
                    Case Else
                        Throw New NotImplementedException
                End Select
                ' Drawing and layout are suspended for the rebuild and resumed at the end of the
                ' block.
                Utilities.Form.SuspendDrawing(Me)
                dgv.SuspendLayout()
                Dim itemsSelectedForDownload As New HashSet(Of Object)
                Dim selectedItemSet As New HashSet(Of Object)
                ' This state is captured before the data source is replaced, because rebinding
                ' creates new rows without the old flags or selection.
                For Each row As DataGridViewRow In dgv.Rows
                    If CBool(row.Cells(ChrW(30)).Value) Then
                        itemsSelectedForDownload.Add(row.DataBoundItem)
                    End If
                    If row.Selected Then
                        selectedItemSet.Add(row.DataBoundItem)
                    End If
                Next

                'We need to determine which items to put in either visibleItems or visibleItemsSelected
                For Each item In _lastProductQueryDataSource
                    Dim cellSize As String = Nothing
                    Dim rowVisible As Boolean = False
                    If TypeOf item Is USGSRequests.Product Then
                        Dim product As USGSRequests.Product = DirectCast(item, USGSRequests.Product)
                        cellSize = product.CellSize
                        ' An item flagged for download starts out visible, so the size checkboxes
                        ' below skip it.
                        rowVisible = itemsSelectedForDownload.Contains(product)
                    ElseIf TypeOf item Is GRiDRequests.Product Then
                        Dim product As GRiDRequests.Product = DirectCast(item, GRiDRequests.Product)
                        cellSize = product.CellSize.ToString
                        rowVisible = itemsSelectedForDownload.Contains(product)
                    End If

                    ' Products without a size use an empty string, so the match functions never
                    ' receive Nothing.
                    If cellSize Is Nothing Then
                        cellSize = ""
                    End If

                    Dim itemFiltered As Boolean = False

                    ' The size checkboxes combine as OR: each checked one is tried only while the
                    ' row is still hidden. itemFiltered records that at least one of them applied.
                    If chbA.Checked AndAlso Not rowVisible AndAlso _checkBoxToFilterFunc.ContainsKey(chbA) Then
                        itemFiltered = True
                        rowVisible = _checkBoxToFilterFunc(chbA)(chbA.Text, cellSize)
                    End If

                    If chbB.Checked AndAlso Not rowVisible AndAlso _checkBoxToFilterFunc.ContainsKey(chbB) Then
                        itemFiltered = True
                        rowVisible = _checkBoxToFilterFunc(chbB)(chbB.Text, cellSize)
                    End If

                    If chbC.Checked AndAlso Not rowVisible AndAlso _checkBoxToFilterFunc.ContainsKey(chbC) Then
                        itemFiltered = True
                        rowVisible = _checkBoxToFilterFunc(chbC)(chbC.Text, cellSize)
                    End If

                    If chbD.Checked AndAlso Not rowVisible AndAlso _checkBoxToFilterFunc.ContainsKey(chbD) Then
                        itemFiltered = True
                        rowVisible = _checkBoxToFilterFunc(chbD)(chbD.Text, cellSize)
                    End If

                    If chbE.Checked AndAlso Not rowVisible AndAlso _checkBoxToFilterFunc.ContainsKey(chbE) Then
                        itemFiltered = True
                        rowVisible = _checkBoxToFilterFunc(chbE)(chbE.Text, cellSize)
                    End If

                    If chbF.Checked AndAlso Not rowVisible AndAlso _checkBoxToFilterFunc.ContainsKey(chbF) Then
                        itemFiltered = True
                        rowVisible = _checkBoxToFilterFunc(chbF)(chbF.Text, cellSize)
                    End If

                    If chbG.Checked AndAlso Not rowVisible AndAlso _checkBoxToFilterFunc.ContainsKey(chbG) Then
                        itemFiltered = True
                        rowVisible = _checkBoxToFilterFunc(chbG)(chbG.Text, cellSize)
                    End If

                    ' The custom text is tested only when a size filter passed or none applied.
                    ' FilterCustom overwrites rowVisible and sets itemFiltered. For example, a
                    ' matching size with custom text that appears in no property hides the row.
                    If rowVisible OrElse Not itemFiltered Then
                        'Check the custom string
                        FilterCustom(item, rowVisible, itemFiltered)
                    End If

                    ' With chbOther on, every registered match function is run against the item's
                    ' size. If any matches, FilterCustom writes its verdict into
                    ' otherFilterChecked. Whenever otherFilterChecked ends False the row is forced
                    ' visible; otherwise rowVisible keeps its earlier value.
                    If chbOther.Checked Then
                        itemFiltered = True
                        Dim otherFilterChecked As Boolean = False
                        Dim result As Boolean
                        For Each entryPair As KeyValuePair(Of CheckBox, Func(Of String, String, Boolean)) In _checkBoxToFilterFunc
                            result = entryPair.Value(entryPair.Key.Text, cellSize)
                            If result Then
                                otherFilterChecked = True
                            End If
                        Next
                        If otherFilterChecked Then
                            FilterCustom(item, otherFilterChecked, result)
                        End If
                        If Not otherFilterChecked Then
                            'Nothing is checked, don't hide anything
                            rowVisible = True
                        End If
                    End If

                    ' This overrides every earlier decision: only items flagged for download
                    ' remain.
                    If chbOnlyShowSelected.Checked Then
                        itemFiltered = True
                        rowVisible = itemsSelectedForDownload.Contains(item)
                    End If

                    ' With no filter applied, an item is visible when its size is one of the
                    ' offered filter values. For example, a product with an empty size is hidden
                    ' unless "" is among them.
                    If Not itemFiltered Then
                        rowVisible = _availableFilters.Contains(cellSize)
                    End If

                    ' Visible items are added in source order. Under chbShowSelectedLast, flagged
                    ' items are held in visibleItemsSelected and appended after the loop.
                    If rowVisible AndAlso (Not chbShowSelectedLast.Checked OrElse (chbShowSelectedLast.Checked AndAlso Not itemsSelectedForDownload.Contains(item))) Then
                        visibleItems.Add(item)
                    ElseIf rowVisible AndAlso chbShowSelectedLast.Checked AndAlso itemsSelectedForDownload.Contains(item) Then
                        visibleItemsSelected.Add(item)
                    End If
                Next
                If chbShowSelectedLast.Checked Then
                    For i As Integer = 0 To visibleItemsSelected.Count - 1
                        visibleItems.Add(visibleItemsSelected(i))
                    Next
                End If

                ' Setting the source to Nothing and clearing the columns makes the grid generate
                ' fresh columns for the new list.
                dgv.DataSource = Nothing
                dgv.SelectionMode = DataGridViewSelectionMode.FullRowSelect
                dgv.Columns.Clear()
                dgv.AutoGenerateColumns = True
                dgv.DataSource = visibleItems

                ' Indices of the rows now showing, which are passed on to synchronise the polygon
                ' layers.
                Dim visibleRowSet As New HashSet(Of Integer)
                For i As Integer = 0 To dgv.Rows.Count - 1
                    If dgv.Rows(i).Visible Then
                        visibleRowSet.Add(i)
                    End If
                Next

                Dim filterSmg As String = ""
                ' The group box shows the plain total, or for example "(Filtered: 12 of 40)" when
                ' rows were dropped.
                If dgv.Rows.Count = _lastProductQueryDataSource.Count Then
                    filterSmg = "  (" & _lastProductQueryDataSource.Count.ToString & ")"
                Else
                    filterSmg = "  (Filtered: " & dgv.Rows.Count.ToString & " of " & _lastProductQueryDataSource.Count.ToString & ")"
                End If
                gbAvailableDataProducts.Text = "Available Data Products" & filterSmg

                ' For all available and selected for download polygon layers, ensure that the new set of feature indices
                ' to include is equal to the features which are currently visible.
                EnsureAllAvailableAndSelectedForDownloadLayers(visibleRowSet)

                ' Set the selected and download.
                For Each row As DataGridViewRow In dgv.Rows
                    ' Flags and selection are restored by looking up each row's bound item in the
                    ' sets built before rebinding, because the same item objects are rebound.
                    If itemsSelectedForDownload.Contains(row.DataBoundItem) Then
                        row.Cells(ChrW(30)).Value = True
                    End If
                    If selectedItemSet.Contains(row.DataBoundItem) Then
                        row.Selected = True
                    End If
                Next
                DownloadCellStateChanged()
                ' Called directly so the map selection and the button counts match the restored
                ' selection.
                dgv_SelectionChanged(Nothing, Nothing)

                dgv.ResumeLayout()
                Utilities.Form.ResumeDrawing(Me)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Sets rowVisible True when the trimmed custom text is empty, or when the ToString of any
    ''' public property value of the item contains it (case-sensitive). anythingChecked is always
    ''' set True. In any mode other than the two handled here there are no values, so non-empty text
    ''' hides the row; a disabled text box with text does the same.
    ''' </summary>
    Private Sub FilterCustom(product As Object, ByRef rowVisible As Boolean, ByRef anythingChecked As Boolean)
        anythingChecked = True

        Dim customFilter As String = tbCustom.Text.Trim
        If String.IsNullOrEmpty(customFilter) Then
            rowVisible = True
            Exit Sub
        End If

        Dim properties As Object() = {}
        Select Case _dgvMode
            Case WebSource.GRiD
                Dim gridProduct As GRiDRequests.Product = DirectCast(product, GRiDRequests.Product)
                Dim publicInstanceProperties As PropertyInfo() = GetType(GRiDRequests.Product).GetProperties()
                properties = New Object(publicInstanceProperties.Length - 1) {}
                For i As Integer = 0 To publicInstanceProperties.Length - 1
                    properties(i) = publicInstanceProperties(i).GetValue(gridProduct, Nothing)
                Next
            Case WebSource.USGS
                Dim usgsProduct As USGSRequests.Product = CType(product, USGSRequests.Product)
                Dim publicInstanceProperties As PropertyInfo() = GetType(USGSRequests.Product).GetProperties()
                properties = New Object(publicInstanceProperties.Length - 1) {}
                For i As Integer = 0 To publicInstanceProperties.Length - 1
                    properties(i) = publicInstanceProperties(i).GetValue(usgsProduct, Nothing)
                Next
        End Select

        Dim visible As Boolean = False
        For i As Integer = 0 To properties.Length - 1
            If tbCustom.Enabled AndAlso Not String.IsNullOrWhiteSpace(customFilter) AndAlso properties(i) IsNot Nothing AndAlso properties(i).ToString.Contains(customFilter) Then
                visible = True
                Exit For
            End If
        Next
        rowVisible = visible
    End Sub

End Class
