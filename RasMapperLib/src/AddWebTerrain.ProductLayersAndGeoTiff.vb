' Drives the map side of a web terrain picker form: grid rows of GRiD, USGS or Mapzen products
' become polygon features in an "available" map layer and a "to download" layer, and selection is
' kept in step between the grid and the map. EnsureAllAvailableAndSelectedForDownloadLayers builds
' or refreshes the layers. RefreshAllAvailableLayer fills _allAvailableWebPolygonNames in the same
' order that features are added, and the map selection handler relies on that order to match
' feature IDs back to grid rows by name. CheckOrUncheckAll toggles a Boolean grid column for the
' selected rows. CreateGeoTiffFromExtentMapzen writes a GDAL WMS description and translates it
' into a clipped GeoTIFF.
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Xml
Imports Geospatial.GDALAssist

Partial Public Class AddWebTerrain
    Inherits System.Windows.Forms.Form
    Implements IWebPolygonLayerController

    ''' <summary>
    ''' Creates each layer only on the first call. Later calls rebuild the features of the available
    ''' layer only, so the to-download layer keeps the columns and features it already has.
    ''' </summary>
    Private Sub EnsureAllAvailableAndSelectedForDownloadLayers(visibleRows As HashSet(Of Integer))

        If (_allAvailableWebPolygonLayer Is Nothing) Then
            ' The name gets a suffix from GetDefaultNonDuplicateName when needed so it does not
            ' clash with layers already in the group. The names list is passed ByRef, so the
            ' _allAvailableWebPolygonNames field is replaced with the list built for this layer.
            _allAvailableWebPolygonLayer = CreateAllAvailableProductsLayer(Layer.GetDefaultNonDuplicateName(SharedData.RasMapper.MapLayersGroup, _dgvMode.ToString & " Products Available"), WebPolygonLayer.LayerType.AllAvailable, visibleRows, _lastProductQueryExtent, _lastProductQueryProjection, _allAvailableWebPolygonNames)
            SharedData.RasMapper.MapLayersGroup.AddIfNotContains(_allAvailableWebPolygonLayer)
            _allAvailableWebPolygonLayer.CheckAllTheWayUp()
            ' Selecting the new tree node and clicking the select command lets the user pick
            ' products on the map at once, which feeds
            ' AllAvailableWebPolygonLayerSelectionChanged.
            SharedData.RasMapper.tvw.SelectedNode = _allAvailableWebPolygonLayer
            SharedData.RasMapper.cmdSelect.PerformClick()
        Else
            RefreshAllAvailableLayer(visibleRows, _lastProductQueryExtent, _lastProductQueryProjection, _allAvailableWebPolygonLayer, _allAvailableWebPolygonNames)
        End If

        If (_selectedForDownloadWebPolygonLayer Is Nothing) Then
            ' No names list is passed, and CreateAllAvailableProductsLayer adds features only for
            ' the AllAvailable type, so this layer starts with attribute columns and no features.
            _selectedForDownloadWebPolygonLayer = CreateAllAvailableProductsLayer(Layer.GetDefaultNonDuplicateName(SharedData.RasMapper.MapLayersGroup, _dgvMode.ToString & " Products To Download"), WebPolygonLayer.LayerType.SelectedForDownload, visibleRows, _lastProductQueryExtent, _lastProductQueryProjection)
            SharedData.RasMapper.MapLayersGroup.AddIfNotContains(_selectedForDownloadWebPolygonLayer)
            _selectedForDownloadWebPolygonLayer.CheckAllTheWayUp()
        End If

        ' A single replot covers both layers, whether they were created or refreshed.
        SharedData.RasMapper.QueueReplot()

    End Sub
    ''' <summary>
    ''' Builds a one-feature layer whose rectangle is the given extent, drawn with
    ''' _userDefinedFeatLayerPen and labelled from its Name column.
    ''' </summary>
    Private Function GetUserDefinedFeatLayer(name As String, extent As Extent) As FeatureLayer
        'create rectangle layer
        Dim exLyr As New FeatureLayer(name)

        exLyr.Symbology = exLyr.Symbology.GetModified(_userDefinedFeatLayerPen)
        exLyr.AddManagedAttributeColumn("Name", "Name", GetType(String), Nothing, DataColumnViewState.FreeRange, False)
        exLyr.LabelFeatures = True
        exLyr.SetLabelFeatures("Name")

        'add rectangle geom
        exLyr.AddFeature(extent)
        ' AddFeature was the first feature added to a new layer, so its index is 0.
        exLyr.SetFeatureName(0, "User Extent")

        Return exLyr
    End Function
    ''' <summary>
    ''' Attribute columns follow the grid columns so RefreshAllAvailableLayer can copy values by
    ''' reflection. A column type of Nothing skips that column.
    ''' </summary>
    Private Function CreateAllAvailableProductsLayer(name As String, layerType As WebPolygonLayer.LayerType, selectedRows As HashSet(Of Integer), userDefinedExtent As Extent, projection As Projection, Optional ByRef featureNames As List(Of String) = Nothing) As FeatureLayer
        'also need to contract on this layer.
        Dim layer As New WebPolygonLayer(name, layerType, Me)

        'add attribute columns.
        'inner join the two dictionaries and simplify it down to the attributes we want.
        If _dgvMode = WebSource.GRiD Then
            For i = 0 To dgv.Columns.Count - 1
                If dgv.Columns(i).Name = "Name" Then
                    ' In GRiD mode the grid's "Name" column becomes a String Name attribute,
                    ' whatever type the grid column holds.
                    layer.AddAttributeColumn("Name", GetType(String))
                ElseIf Not dgv.Columns(i).ValueType Is Nothing Then
                    layer.AddAttributeColumn(dgv.Columns(i).Name, dgv.Columns(i).ValueType)
                End If
            Next
        ElseIf _dgvMode = WebSource.USGS Then
            For i = 0 To dgv.Columns.Count - 1
                If dgv.Columns(i).Name = "Description" Then
                    ' In USGS mode the grid's "Description" column becomes the Name attribute.
                    ' This matches RefreshAllAvailableLayer, which names USGS features from the
                    ' Description property.
                    layer.AddAttributeColumn("Name", GetType(String))
                ElseIf Not dgv.Columns(i).ValueType Is Nothing Then
                    layer.AddAttributeColumn(dgv.Columns(i).Name, dgv.Columns(i).ValueType)
                End If
            Next
        ElseIf _dgvMode = WebSource.Mapzen Then
            layer.AddAttributeColumn("Name", GetType(String))
        End If

        ' Only the available layer gets features and the map selection handler here. FormClosing
        ' detaches that handler again.
        If layerType = WebPolygonLayer.LayerType.AllAvailable Then
            RefreshAllAvailableLayer(selectedRows, userDefinedExtent, projection, layer, featureNames)
            AddHandler layer.SelectedFeatures.SelectionChanged, AddressOf AllAvailableWebPolygonLayerSelectionChanged
        End If

        Return layer
    End Function

    ''' <summary>
    ''' Clears the layer and rebuilds one feature per usable grid row in the iteration order of
    ''' selectedRows. Feature N gets featureNames(N), because each added feature appends its name in
    ''' the same pass. Rows whose geometry or extent can't be found add neither a feature nor a
    ''' name, which keeps the two aligned.
    ''' </summary>
    Private Sub RefreshAllAvailableLayer(selectedRows As HashSet(Of Integer), userDefinedExtent As Extent, projection As Projection, allAvailableProductsLayer As WebPolygonLayer, ByRef featureNames As List(Of String))
        allAvailableProductsLayer.DeleteAllFeatures()
        featureNames = New List(Of String)
        If _dgvMode = WebSource.GRiD Then
            Dim poly As Polygon
            For Each id As Integer In selectedRows
                poly = Nothing

                ' TryGetGeometry clips or builds the product polygon against the user extent and
                ' projection. A False result skips the row entirely.
                If CType(dgv.Rows(id).DataBoundItem, GRiDRequests.Product).TryGetGeometry(userDefinedExtent, projection, poly) Then
                    allAvailableProductsLayer.AddFeature(poly)
                    ' If the grid has the ChrW(&H1E) column and this row's cell is True, the
                    ' feature just added (index FeatureCount - 1) starts out selected on the map.
                    If Not dgv.Columns(ChrW(&H1E)) Is Nothing AndAlso dgv.Rows(id).Cells(ChrW(&H1E)).Value = True Then
                        allAvailableProductsLayer.SelectedFeatures.Add(allAvailableProductsLayer.FeatureCount - 1)
                    End If

                    ' Copies every public Product property whose name matches an attribute column
                    ' into the new feature's table row. The Name property becomes the feature name
                    ' instead.
                    Dim props() As Reflection.PropertyInfo = GetType(GRiDRequests.Product).GetProperties
                    For Each p As Reflection.PropertyInfo In props
                        If p.Name = "Name" Then
                            allAvailableProductsLayer.SetFeatureName(allAvailableProductsLayer.FeatureCount - 1, p.GetValue(dgv.Rows(id).DataBoundItem))
                            featureNames.Add(p.GetValue(dgv.Rows(id).DataBoundItem))
                        ElseIf allAvailableProductsLayer.FeatureTable.Columns.Contains(p.Name) Then
                            allAvailableProductsLayer.FeatureTable.Rows(allAvailableProductsLayer.FeatureCount - 1)(p.Name) = p.GetValue(dgv.Rows(id).DataBoundItem)
                        End If
                    Next
                End If

            Next
        ElseIf _dgvMode = WebSource.USGS Then
            ' Collects all the rows' products first so ComputeExtentMany can prepare their extents
            ' in one batch before TryGetExtent is called for each product.
            Dim dataBoundItems As New List(Of USGSRequests.Product)
            For Each id As Integer In selectedRows
                dataBoundItems.Add(dgv.Rows(id).DataBoundItem)
            Next
            USGSRequests.Product.ComputeExtentMany(dataBoundItems, projection)
            Dim ex As Extent
            Dim product As USGSRequests.Product
            For Each id As Integer In selectedRows
                ex = Nothing
                product = CType(dgv.Rows(id).DataBoundItem, USGSRequests.Product)

                If product.TryGetExtent(projection, ex) Then
                    ' USGS features are the rectangle of the product extent, not a detailed
                    ' footprint.
                    allAvailableProductsLayer.AddFeature(ex.ToPolygon)
                    If Not dgv.Columns(ChrW(&H1E)) Is Nothing AndAlso dgv.Rows(id).Cells(ChrW(&H1E)).Value = True Then
                        allAvailableProductsLayer.SelectedFeatures.Add(allAvailableProductsLayer.FeatureCount - 1)
                    End If

                    Dim props() As Reflection.PropertyInfo = GetType(USGSRequests.Product).GetProperties
                    For Each p As Reflection.PropertyInfo In props
                        If p.Name = "Description" Then
                            allAvailableProductsLayer.SetFeatureName(allAvailableProductsLayer.FeatureCount - 1, p.GetValue(product))
                            featureNames.Add(p.GetValue(product))
                        ElseIf allAvailableProductsLayer.FeatureTable.Columns.Contains(p.Name) Then
                            allAvailableProductsLayer.FeatureTable.Rows(allAvailableProductsLayer.FeatureCount - 1)(p.Name) = p.GetValue(product)
                        End If
                    Next
                End If

            Next

        ElseIf _dgvMode = WebSource.Mapzen Then
            ' Mapzen has one product, the user extent itself. It is shown only when at least one
            ' row is in the set, and it is named "Unknown".
            If selectedRows.Count > 0 Then
                allAvailableProductsLayer.AddFeature(userDefinedExtent.ToPolygon)
                allAvailableProductsLayer.SetFeatureName(allAvailableProductsLayer.FeatureCount - 1, "Unknown")
                featureNames.Add("Unknown")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Map-to-grid sync: maps the selected feature IDs to names through
    ''' _allAvailableWebPolygonNames, selects the grid rows with those names, then mirrors the names
    ''' onto the to-download layer's selection.
    ''' </summary>
    Private Sub AllAvailableWebPolygonLayerSelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim selFeats As SelectedFeatureCollection = sender

        ' Detaching dgv_SelectionChanged while rows are reselected avoids one event per row and a
        ' loop back into the map. It is reattached and called once after the loop.
        RemoveHandler dgv.SelectionChanged, AddressOf dgv_SelectionChanged
        ' Full row selection makes Rows(i).Selected select whole rows rather than single cells.
        dgv.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        Utilities.Form.SuspendDrawing(dgv)

        If Not _allAvailableWebPolygonLayer Is Nothing Then
            Dim nameSet As New HashSet(Of String)
            For Each sf As SelectedFeature In selFeats
                ' Feature IDs index straight into the names list, which holds only because
                ' RefreshAllAvailableLayer appends one name per added feature.
                nameSet.Add(_allAvailableWebPolygonNames(sf.FID))
            Next
            'now reconcile this name id with the rows we want selected.
            For i = 0 To dgv.Rows.Count - 1
                dgv.Rows(i).Selected = False
            Next
            ' Rows are matched by name text, so two rows with the same name are selected together.
            ' In Mapzen mode the name stays empty, so no row is selected.
            For i = 0 To dgv.Rows.Count - 1
                Dim name As String = ""
                Select Case _dgvMode
                    Case WebSource.GRiD
                        name = dgv.Rows(i).Cells("Name").Value
                    Case WebSource.USGS
                        name = dgv.Rows(i).Cells("Description").Value
                End Select
                If Not String.IsNullOrEmpty(name) AndAlso nameSet.Contains(name) Then
                    dgv.Rows(i).Selected = True
                End If
            Next

            AddHandler dgv.SelectionChanged, AddressOf dgv_SelectionChanged
            dgv_SelectionChanged(Nothing, Nothing)

            ' Names are used rather than feature IDs because the to-download layer's feature order
            ' is independent of the available layer's order.
            ReconcileSelectedSetForSelectedForDownloadLayer(nameSet)

            dgv.Refresh()
        End If

        Utilities.Form.ResumeDrawing(dgv)
    End Sub

    ''' <summary>
    ''' Clears the to-download layer's selection, then selects each feature whose name is in
    ''' nameSet. If that layer doesn't exist yet, nothing happens.
    ''' </summary>
    Private Sub ReconcileSelectedSetForSelectedForDownloadLayer(nameSet As HashSet(Of String))
        If Not _selectedForDownloadWebPolygonLayer Is Nothing Then
            _selectedForDownloadWebPolygonLayer.ClearSelection()
            For i As Integer = 0 To _selectedForDownloadWebPolygonLayer.FeatureCount - 1
                If nameSet.Contains(_selectedForDownloadWebPolygonLayer.GetFeatureName(i)) Then
                    _selectedForDownloadWebPolygonLayer.SelectedFeatures.Add(i)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Unions the row indexes of selected rows and of rows with any selected cell. The HashSet
    ''' removes duplicates, and hidden rows are left out. Example: row 2 selected plus cells in rows
    ''' 2 and 5 gives {2, 5}.
    ''' </summary>
    Private Function GetSelectedRowsIncludingSelectedCells() As HashSet(Of Integer)
        Dim rowSet As HashSet(Of Integer) = New HashSet(Of Integer)
        For Each r As DataGridViewRow In dgv.SelectedRows
            'only include visible rows.
            If r.Visible Then
                rowSet.Add(r.Index)
            End If
        Next
        For Each c As DataGridViewCell In dgv.SelectedCells
            'only include visible rows.
            If c.Visible Then
                rowSet.Add(c.RowIndex)
            End If
        Next
        Return rowSet
    End Function

    Private Sub btnSourceInformation_Click(sender As Object, e As EventArgs)
        MessageBox.Show("We'd show a window with relevant information about this source.  Such as url, attributions, etc.")
    End Sub

    ''' <summary>
    ''' Returns False when the dialog is cancelled and leaves tifFilePath untouched. On OK it
    ''' returns True with the chosen path in tifFilePath.
    ''' </summary>
    Public Function GeoTiffPath(ByRef tifFilePath As String) As Boolean
        Dim diag As New SaveFileDialog
        With diag
            .Title = "Select new GeoTIFF file"
            Dim initialDirectory As String
            ' The start folder is the download directory if it exists, otherwise the RasMap file's
            ' folder. If either step throws, the Personal folder is used.
            Try
                'if we have a download directory that seems right to use.. use it.
                If (Not String.IsNullOrEmpty(_downloadDirectory)) AndAlso System.IO.Directory.Exists(_downloadDirectory) Then
                    initialDirectory = _downloadDirectory
                Else  'although, the download folder could easily have been deleted.
                    initialDirectory = IO.Path.GetDirectoryName(SharedData.RasMapFilename)
                End If
            Catch
                initialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
            End Try
            .InitialDirectory = initialDirectory
            .Filter = "GEOTIFF (*.tif)|*.tif"
            .FilterIndex = 1
            .RestoreDirectory = False
        End With
        If Not diag.ShowDialog() = DialogResult.OK Then Return False

        '' get the user's file choice
        tifFilePath = diag.FileName
        Return True
    End Function

    ''' <summary>
    ''' Writes a GDAL WMS tile service description to a temp file, then translates it into
    ''' tifFilePath clipped to the bounds of the extent's corners. It returns the temp XML path,
    ''' which is not deleted here.
    ''' </summary>
    Public Shared Function CreateGeoTiffFromExtentMapzen(tifFilePath As String, ext As Extent, projection As Projection) As String
        'find our corners.
        Dim points As New PointMs()
        ' All four corners are projected, not just two, because a rectangle in one projection need
        ' not map to a rectangle in another. MaxMinXY then takes the bounds over all of them.
        points.Add(ext.MinX, ext.MinY)
        points.Add(ext.MinX, ext.MaxY)
        points.Add(ext.MaxX, ext.MaxY)
        points.Add(ext.MaxX, ext.MinY)

        'Since we'll use GDAL to fill the missing box, we want to find the exact boundaries that the outer tiles -- not user selected -- touch.
        'so find our corners.
        Dim mercatorEPSG = New EPSGProjection(3857)
        points.Project(projection, mercatorEPSG)
        'and expand our whole WGS84 layer here.
        Dim minx As Double = ext.MinX
        Dim maxy As Double = ext.MaxY
        Dim maxx As Double = ext.MaxX
        Dim miny As Double = ext.MinY
        points.MaxMinXY(maxx, minx, maxy, miny)

        ' GetTempFileName creates an empty file. file.Save overwrites it with the XML.
        Dim finalTempFilePath As String = IO.Path.GetTempFileName

        Dim file As New XmlDocument
        Dim gdal As XmlElement = file.CreateElement("GDAL_WMS")

        file.AppendChild(gdal)
        Dim Service As XmlElement = file.CreateElement("Service")
        Service.SetAttribute("name", "TMS")
        gdal.AppendChild(Service)
        Dim ServerUrl As XmlElement = file.CreateElement("ServerUrl")
        ServerUrl.InnerText = "https://s3.amazonaws.com/elevation-tiles-prod/geotiff/${z}/${x}/${y}.tif"
        Service.AppendChild(ServerUrl)

        ' The data window uses the fixed bounds written here in EPSG:3857 units, with a single
        ' tile at level 14 and the origin at the top. GDAL uses these values to work out which
        ' tile URLs to request.
        Dim DataWindow As XmlElement = file.CreateElement("DataWindow")
        gdal.AppendChild(DataWindow)
        Dim UpperLeftX As XmlElement = file.CreateElement("UpperLeftX")
        UpperLeftX.InnerText = "-20037508.34"
        DataWindow.AppendChild(UpperLeftX)
        Dim UpperLeftY As XmlElement = file.CreateElement("UpperLeftY")
        UpperLeftY.InnerText = "20037508.34"
        DataWindow.AppendChild(UpperLeftY)
        Dim LowerRightX As XmlElement = file.CreateElement("LowerRightX")
        LowerRightX.InnerText = "20037508.34"
        DataWindow.AppendChild(LowerRightX)
        Dim LowerRightY As XmlElement = file.CreateElement("LowerRightY")
        LowerRightY.InnerText = "-20037508.34"
        DataWindow.AppendChild(LowerRightY)
        Dim TileLevel As XmlElement = file.CreateElement("TileLevel")
        TileLevel.InnerText = "14"
        DataWindow.AppendChild(TileLevel)
        Dim TileCountX As XmlElement = file.CreateElement("TileCountX")
        TileCountX.InnerText = "1"
        DataWindow.AppendChild(TileCountX)
        Dim TileCountY As XmlElement = file.CreateElement("TileCountY")
        TileCountY.InnerText = "1"
        DataWindow.AppendChild(TileCountY)
        Dim YOrigin As XmlElement = file.CreateElement("YOrigin")
        YOrigin.InnerText = "top"
        DataWindow.AppendChild(YOrigin)

        Dim ProjectionElement As XmlElement = file.CreateElement("Projection")
        ProjectionElement.InnerText = "EPSG:3857"
        gdal.AppendChild(ProjectionElement)

        ' Blocks are 512 by 512 pixels with one Int16 band.
        Dim BlockSizeX As XmlElement = file.CreateElement("BlockSizeX")
        BlockSizeX.InnerText = "512"
        gdal.AppendChild(BlockSizeX)
        Dim BlockSizeY As XmlElement = file.CreateElement("BlockSizeY")
        BlockSizeY.InnerText = "512"
        gdal.AppendChild(BlockSizeY)
        Dim BandsCount As XmlElement = file.CreateElement("BandsCount")
        BandsCount.InnerText = "1"
        gdal.AppendChild(BandsCount)
        Dim DataType As XmlElement = file.CreateElement("DataType")
        DataType.InnerText = "Int16"
        gdal.AppendChild(DataType)
        ' Tiles that answer HTTP 403 or 404 are treated as empty blocks, so the translate does not
        ' fail on them.
        Dim ZeroBlockHttpCodes As XmlElement = file.CreateElement("ZeroBlockHttpCodes")
        ZeroBlockHttpCodes.InnerText = "403,404"
        gdal.AppendChild(ZeroBlockHttpCodes)

        Dim DataValues As XmlElement = file.CreateElement("DataValues")
        gdal.AppendChild(DataValues)
        Dim NoData As XmlElement = file.CreateElement("NoData")
        ' Pixels with no data are written as -9999.
        NoData.InnerText = "-9999"
        DataValues.AppendChild(NoData)

        ' An empty Cache element turns on GDAL's tile cache with default settings.
        Dim Cache As XmlElement = file.CreateElement("Cache")
        gdal.AppendChild(Cache)

        file.Save(finalTempFilePath)

        Dim calc As New ComputeWindow
        'this is here for the sole reason that VB passive form argumention doesn't like the lambda in the Invoke function.
        Dim parentdialog As Control = Nothing
        If Not SharedData.RasMapper Is Nothing Then parentdialog = SharedData.RasMapper
        If Not parentdialog Is Nothing Then calc.PositionWindow(parentdialog)
        calc.Run(New Computable(
                 Sub(progress)
                     ' The translate clips to maxx, maxy, minx and miny in the order
                     ' GDALAssist.Translate expects, with DEFLATE compression. It runs inside
                     ' ComputeWindow so a progress message shows during the download.
                     GDALAssist.Translate(finalTempFilePath, tifFilePath, maxx, maxy, minx, miny, Options:={"-co", "COMPRESS=DEFLATE"})
                 End Sub, "Getting GeoTiff from the Web.. Please wait.."))
        Return finalTempFilePath
    End Function


    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Space toggles the check column for the selection. Setting Handled stops the grid's own Space
    ''' handling.
    ''' </summary>
    Private Sub dgv_KeyDown(sender As Object, e As KeyEventArgs) Handles dgv.KeyDown
        If e.KeyCode = Keys.Space Then
            CheckOrUncheckAll(False, False)
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' With both flags False, the selection is toggled: if any visible selected row is unchecked,
    ''' all are checked; if all are checked, all are unchecked. Example: values {True, False} become
    ''' True, and {True, True} become False. If no visible row is selected, the value defaults to
    ''' False. Passing both flags True throws.
    ''' </summary>
    Private Sub CheckOrUncheckAll(forceCheckAll As Boolean, forceUncheckAll As Boolean)
        Using New WaitCursor(Me)
            If forceCheckAll Then
                If forceUncheckAll Then
                    Throw New ArgumentException("Can't have force check all and force uncheck all true at the same time.")
                End If
            End If

            ' Kept detached until the end so clearing CurrentCell and restoring the selection
            ' don't fire dgv_SelectionChanged part way through.
            RemoveHandler dgv.SelectionChanged, AddressOf dgv_SelectionChanged

            ' The selected rows, cells and columns are captured before CurrentCell is cleared, and
            ' they are reapplied afterwards.
            Dim cells As DataGridViewSelectedCellCollection = dgv.SelectedCells
            Dim rows As DataGridViewSelectedRowCollection = dgv.SelectedRows
            Dim cols As DataGridViewSelectedColumnCollection = dgv.SelectedColumns

            Dim selectedRows As HashSet(Of Integer) = GetSelectedRowsIncludingSelectedCells()

            ' Clearing CurrentCell leaves no cell in edit mode, so the new Boolean values below
            ' are committed.
            dgv.CurrentCell = Nothing


            Dim settingValue As Boolean
            If Not forceCheckAll AndAlso Not forceUncheckAll Then
                Dim containsChecked As Boolean = False
                Dim containsUnchecked As Boolean = False
                'first, see if the entire selection is all checked or all unchecked. or a mix.
                For Each rowID In selectedRows
                    If dgv.Rows(rowID).Visible Then
                        If CType(dgv.Rows(rowID).Cells(ChrW(&H1E)).Value, Boolean) Then
                            containsChecked = True
                        End If
                        ' This test and the CType test above can both be True for a null cell. The
                        ' loop stops as soon as both kinds have been seen.
                        If Not dgv.Rows(rowID).Cells(ChrW(&H1E)).Value Then
                            containsUnchecked = True
                        End If
                        If containsChecked AndAlso containsUnchecked Then
                            Exit For
                        End If
                    End If
                Next
                'so resolve these 3 or four different groups.
                If containsChecked AndAlso containsUnchecked OrElse Not containsChecked AndAlso containsUnchecked Then
                    settingValue = True
                ElseIf containsChecked AndAlso Not containsUnchecked Then
                    settingValue = False
                End If
            ElseIf forceCheckAll Then
                settingValue = True
            ElseIf forceUncheckAll Then
                settingValue = False
            End If

            For Each rowID In selectedRows
                If dgv.Rows(rowID).Visible Then
                    dgv.Rows(rowID).Cells(ChrW(&H1E)).Value = settingValue
                End If
            Next

            For Each r As DataGridViewRow In rows
                r.Selected = True
            Next

            For Each cell As DataGridViewCell In cells
                cell.Selected = True
            Next

            For Each col As DataGridViewColumn In cols
                col.Selected = True
            Next

            AddHandler dgv.SelectionChanged, AddressOf dgv_SelectionChanged
            ' DownloadCellStateChanged runs after all values are set, then one explicit
            ' dgv_SelectionChanged call stands in for the events suppressed above.
            DownloadCellStateChanged()
            dgv_SelectionChanged(dgv, Nothing)
        End Using
    End Sub

    ''' <summary>
    ''' The selection handler is detached before the available layer is removed, so selection events
    ''' raised during removal don't reach the closing form. Both layers are taken off the map.
    ''' </summary>
    Private Sub AddWebTerrain_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If Not _allAvailableWebPolygonLayer Is Nothing Then
            RemoveHandler _allAvailableWebPolygonLayer.SelectedFeatures.SelectionChanged, AddressOf AllAvailableWebPolygonLayerSelectionChanged
            _allAvailableWebPolygonLayer.Remove()
        End If
        If Not _selectedForDownloadWebPolygonLayer Is Nothing Then
            _selectedForDownloadWebPolygonLayer.Remove()
        End If
        SharedData.RasMapper.QueueReplot()
    End Sub

    Private Sub btnCheckSelectedRows_Click(sender As Object, e As EventArgs) Handles btnCheckSelectedRows.Click
        CheckOrUncheckAll(True, False)
    End Sub

    Private Sub btnUncheckSelectedRows_Click(sender As Object, e As EventArgs) Handles btnUncheckSelectedRows.Click
        CheckOrUncheckAll(False, True)
    End Sub

    Private Sub btnApplyFilter_Click(sender As Object, e As EventArgs) Handles btnApplyFilter.Click
        FilterDGVRows()
    End Sub

    ''' <summary>
    ''' A cleared custom filter reapplies filtering at once. Any other text waits for the Apply
    ''' button.
    ''' </summary>
    Private Sub tbCustom_TextChanged(sender As Object, e As EventArgs) Handles tbCustom.TextChanged
        'revert to 'All' when custom filter is cleared.
        If String.IsNullOrWhiteSpace(tbCustom.Text) Then
            FilterDGVRows()
        End If
    End Sub

    ''' <summary>
    ''' Holds only a product name.
    ''' </summary>
    Public Class MapZenProduct
        Public Property Name As String
    End Class

    ''' <summary>
    ''' Async Sub lets the USGS server ping run without blocking the form from showing. Other
    ''' sources skip it.
    ''' </summary>
    Private Async Sub AddWebTerrain_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        If _dgvMode = WebSource.USGS Then
            Await PingUSGSServer()
        End If

    End Sub
End Class
