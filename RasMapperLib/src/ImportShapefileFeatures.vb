' A dialog that reads a shapefile into a feature layer, removes the features the calling layer
' cannot hold, and lists the rest over a terrain preview. It also lets the user map source columns
' and Z/M values onto target columns. The constructor and Init set the selection mode and the
' terrain list. Browsing calls TrySetFile, which loads and filters the file, then fills the
' display-column combo, the feature list and a one-row mapping grid. List selections go to the
' layer's selected set and redraw the preview through ZoomToSelectedFeatures or DefaultExtent and
' UpdatePBMapImage. Import fills ColumnNamesDictionary and sets Success; any other close discards
' FeatureLayer.
Imports Utility.Files.Paths

Public Class ImportShapefileFeatures

    ''' <summary>
    ''' Placeholder shown in every combo list for "no column"; btnImport_Click turns it into a
    ''' Nothing value in ColumnNamesDictionary.
    ''' </summary>
    Private Const sNone As String = "(None)"

    ''' <summary>
    ''' SingleOnly gives the feature list single selection and disables Select All and Clear;
    ''' MultiOnly enables both and allows extended multi-selection.
    ''' </summary>
    Public Enum SelectionMode
        SingleOnly
        MultiOnly
    End Enum


    ''' <summary>
    ''' Set True only by btnImport_Click, and read by CloseEvent to decide whether the loaded layer
    ''' survives the close.
    ''' </summary>
    Public Success As Boolean = False
    ''' <summary>
    ''' Path of the last file that passed validation; while it names no existing file, the browse
    ''' dialog opens in the map folder.
    ''' </summary>
    Private _filename As String = ""
    Private _featureLayer As FeatureLayer
    Private _adoptSchemaOfImportedLayer As Boolean
    ''' <summary>
    ''' Kept so the previous file's click handler can be detached before a new one is attached;
    ''' otherwise each reload would stack another handler with an older omitted list.
    ''' </summary>
    Private _omittedFeaturesClickEventHandler As EventHandler

    Public Property FeatureLayer() As FeatureLayer
        Get
            Return _featureLayer
        End Get
        Private Set(value As FeatureLayer)
            _featureLayer = value
        End Set
    End Property

    Public ReadOnly Property AdoptSchemaOfImportedLayer() As Boolean
        Get
            Return _adoptSchemaOfImportedLayer
        End Get
    End Property
    ''' <summary>
    ''' Keyed by grid column header (Z, M, then target column names), valued by the chosen source
    ''' column or Nothing; filled only when Import is pressed.
    ''' </summary>
    Public Property ColumnNamesDictionary() As Dictionary(Of String, String)
        Get
            Return _columnNamesDictionary
        End Get
        Private Set(value As Dictionary(Of String, String))
            _columnNamesDictionary = value
        End Set
    End Property
    Private _columnNamesDictionary As New Dictionary(Of String, String)

    ''' <summary>
    ''' Supplies the allowed feature types and, unless AdoptSchemaOfImportedLayer is set, the target
    ''' columns shown in the grid.
    ''' </summary>
    Private _callingFeatureLayer As FeatureLayer
    Private _avaliableFeatureTypes As List(Of Type)
    ''' <summary>
    ''' When False, the Z and M grid columns are hidden and forced to the placeholder.
    ''' </summary>
    Private _allowZAndM As Boolean
    Private omittedCount As Integer = 0
    ''' <summary>
    ''' _isLoading is cleared only at the end, so the zoom-checkbox and ResizeEnd handlers ignore
    ''' events raised while the form is being built; layer must not be Nothing because its
    ''' AvailableFeatureTypes is read.
    ''' </summary>
    Sub New(terrain As TerrainLayer, selectionMode As SelectionMode, layer As FeatureLayer, Optional allowZAndM As Boolean = True, Optional adoptSchemaOfImportingLayer As Boolean = False)
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        _callingFeatureLayer = layer
        _allowZAndM = allowZAndM
        Me._adoptSchemaOfImportedLayer = adoptSchemaOfImportingLayer
        Init(terrain, selectionMode, layer.AvailableFeatureTypes)
        _isLoading = False
    End Sub
    Private Sub Init(terrain As TerrainLayer, mode As SelectionMode, availableFeatureTypes As List(Of Type))
        ' The stored picture-box size becomes the preview raster's column and row counts in
        ' UpdatePBMapImage.
        PBMapOriginalWidth = PBMap.Size.Width
        PBMapOriginalHeight = PBMap.Size.Height
        PBMapOriginalPositionX = PBMap.Location.X
        PBMapOriginalPositionY = PBMap.Location.Y
        If mode = SelectionMode.SingleOnly Then
            LBFeatures.SelectionMode = System.Windows.Forms.SelectionMode.One
            btnSelectAll.Enabled = False
            btnClearSelection.Enabled = False
        ElseIf mode = SelectionMode.MultiOnly Then
            btnSelectAll.Enabled = True
            btnClearSelection.Enabled = True
            LBFeatures.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        End If
        Me._avaliableFeatureTypes = availableFeatureTypes

        ' With a Nothing terrain argument the first terrain is chosen, or nothing when the list is
        ' empty.
        Dim terrains As List(Of TerrainLayer) = SharedData.RasMapper.TerrainsGroup.FindAllTerrains
        cbTerrain.DataSource = terrains
        If terrain IsNot Nothing Then
            cbTerrain.SelectedItem = terrain
        Else
            cbTerrain.SelectedItem = terrains.FirstOrDefault
        End If

    End Sub


    ''' <summary>
    ''' Does nothing for a missing file. If the first layer read is not a FeatureLayer it returns
    ''' silently with the state unchanged; a read exception shows a message and restores the
    ''' previous layer.
    ''' </summary>
    Private Sub TrySetFile(fn As String)
        If FileExistsLong(fn) Then
            Dim shortFn As String = System.IO.Path.GetFileNameWithoutExtension(fn)
            Dim previousLayer As FeatureLayer = Me.FeatureLayer
            Try
                Dim importedLayer As Layer = Layer.FromFiles(New String() {fn}).FirstOrDefault
                If importedLayer Is Nothing OrElse Not TypeOf importedLayer Is FeatureLayer Then Return
                Me.FeatureLayer = CType(importedLayer, FeatureLayer)
            Catch ex As Exception
                MessageBox.Show("Invalid shapefile, could not read.")
                Me.FeatureLayer = previousLayer
                Exit Sub
            End Try
            ' Only a non-empty layer is checked for a null or infinite extent, so an empty
            ' shapefile is accepted.
            If FeatureLayer.FeatureCount > 0 Then
                If Extent.IsNullOrInfinite(FeatureLayer.Extent) Then
                    MessageBox.Show("There may be an issue with the projection file.  Cannot use this shapefile with the given projection file.")
                    Me.FeatureLayer = previousLayer
                    Exit Sub
                End If
            End If
            ' The path is recorded only after both validation steps pass.
            _filename = fn
            Me.tbShapefileFilename.Text = fn

            omittedCount = 0
            Dim omittedText As New List(Of String)
            Dim omittedIndexList As New List(Of Integer)
            ' Each feature is omitted if its type is not in the allowed list, or if it is a
            ' polygon with more than one part. Indices are only collected here and deleted in one
            ' call afterwards, so the indices stay valid during the scan; for five features with 1
            ' and 3 rejected, the list is {1, 3} and three features remain.
            For i As Integer = 0 To (Me.FeatureLayer.FeatureCount - 1)
                Dim featureType As Type = Me.FeatureLayer.Feature(i).GetType
                If _avaliableFeatureTypes.Contains(featureType) = False Then
                    omittedCount += 1
                    omittedText.Add(FeatureLayer.GetFeatureName(i) & " - " & featureType.Name & " is an incompatible type")
                    omittedIndexList.Add(i)
                ElseIf _avaliableFeatureTypes.Contains(featureType) AndAlso (TypeOf FeatureLayer.Feature(i) Is Polygon) AndAlso CType(FeatureLayer.Feature(i), Polygon).PartsCount > 1 Then
                    omittedCount += 1
                    omittedText.Add(FeatureLayer.GetFeatureName(i) & " - " & featureType.Name & " is a multipart polygon, HEC-RAS does not support multipart polygons")
                    omittedIndexList.Add(i)
                End If
            Next
            If Not _omittedFeaturesClickEventHandler Is Nothing Then RemoveHandler btnOmittedFeatures.Click, _omittedFeaturesClickEventHandler
            Me.FeatureLayer.DeleteFeatureRange(omittedIndexList)
            Me.lblOmit.Text = "Omitted " & omittedCount.ToString & " Incompatible Features"

            If omittedCount > 0 Then
                Me.btnOmittedFeatures.Visible = True
                ' The lambda captures this call's omittedText, so the button always shows the list
                ' for the file now loaded.
                _omittedFeaturesClickEventHandler = Sub(ob As Object, e As EventArgs)
                                                        Dim omittedList As New ShowList
                                                        omittedList.ShowItems("Omitted Features", omittedText, False)
                                                    End Sub
                AddHandler Me.btnOmittedFeatures.Click, _omittedFeaturesClickEventHandler
            Else
                Me.btnOmittedFeatures.Visible = False
            End If

            ' "(None)" sits at index 0. Binding the list sets the combo's selection, whose
            ' SelectedIndexChanged handler refills LBFeatures, and the item count check below
            ' relies on that.
            Dim colNames As List(Of String) = Me.FeatureLayer.ColumnNames()
            colNames.Insert(0, sNone)
            Me.cbDisplayColumn.DataSource = colNames

            ' Picks the first column whose lower-cased name contains "name", so "RiverName" is
            ' preselected; if none matches, the combo stays on "(None)".
            Dim displayName As String = colNames.Find(Function(ByVal name As String) name.ToLowerInvariant.Contains("name"))
            If Not String.IsNullOrEmpty(displayName) Then
                Me.cbDisplayColumn.SelectedItem = displayName
            End If

            ' Starts with a selection: the first item in single mode, or every item in multi mode,
            ' so the preview and the layer selection match the list.
            If Me.LBFeatures.Items.Count > 0 Then
                If Me.LBFeatures.SelectionMode = System.Windows.Forms.SelectionMode.One Then
                    Me.LBFeatures.SelectedIndex = 0
                    LBFeatures_SelectedIndexChanged(Nothing, Nothing)
                Else
                    btnSelectAll_Click(Nothing, Nothing)
                End If
            End If
            ''''''''
            ''datagridview stuff
            Dim hasZ As Boolean = False, hasM As Boolean = False
            ' Stops scanning as soon as both Z and M have been seen on any feature.
            For index As Integer = 0 To FeatureLayer.FeatureCount - 1
                If FeatureLayer.Feature(index).HasZ Then hasZ = True
                If FeatureLayer.Feature(index).HasM Then hasM = True
                If hasZ AndAlso hasM Then Exit For
            Next

            dgv.Rows.Clear()
            dgv.Columns.Clear()
            Dim dataColDataTypes As New List(Of Object)

            ' Builds one combo column for a target column. Its options are "(None)"; then "Z" or
            ' "M" only when some feature has them and the target type is Double or Single; then
            ' every source column of the same type, with Double and Single treated as the same. A
            ' Double target with source columns Elev (Single) and Label (String) offers (None), Z,
            ' M and Elev when Z and M exist.
            Dim addCol As Action(Of DataColumn, Type) = Sub(col As DataColumn, dataType As Type)
                                                            Dim cbColumn As New DataGridViewComboBoxColumn
                                                            cbColumn.HeaderText = col.ColumnName
                                                            cbColumn.DataPropertyName = col.ColumnName

                                                            cbColumn.Items.Add(sNone)
                                                            If hasZ Then
                                                                If dataType.Equals(GetType(Double)) OrElse dataType.Equals(GetType(Single)) Then
                                                                    cbColumn.Items.Add("Z")
                                                                End If
                                                            End If
                                                            If hasM Then
                                                                If dataType.Equals(GetType(Double)) OrElse dataType.Equals(GetType(Single)) Then
                                                                    cbColumn.Items.Add("M")
                                                                End If
                                                            End If
                                                            Dim cols As DataColumnCollection = FeatureLayer.FeatureTable.Columns
                                                            For index2 As Integer = 0 To cols.Count - 1
                                                                If cols.Item(index2).DataType.Equals(dataType) OrElse
                                                                (cols.Item(index2).DataType.Equals(GetType(Double)) AndAlso dataType.Equals(GetType(Single))) OrElse
                                                                (cols.Item(index2).DataType.Equals(GetType(Single)) AndAlso dataType.Equals(GetType(Double))) Then
                                                                    cbColumn.Items.Add(cols.Item(index2).ColumnName)
                                                                End If
                                                            Next
                                                            dgv.Columns.Add(cbColumn)
                                                        End Sub

            ' Z and M come first in the grid and are declared Double so their lists can offer the
            ' Z/M values and numeric source columns.
            Dim colZ As New DataColumn("Z", GetType(String))
            addCol.Invoke(colZ, GetType(Double))

            Dim colM As New DataColumn("M", GetType(String))
            addCol.Invoke(colM, GetType(Double))

            ' Target columns come from the calling layer's table by default, or from the imported
            ' table when its schema is adopted.
            Dim dataCols As DataColumnCollection = _callingFeatureLayer.FeatureTable.Columns
            If AdoptSchemaOfImportedLayer Then
                dataCols = FeatureLayer.FeatureTable.Columns
            End If
            Dim hasFeatureNameColumn As Boolean = False
            For index As Integer = 0 To dataCols.Count - 1
                ' Each target column is read as a CustomDataColumn; only FreeRange columns get a
                ' grid column, but the exact "Name" check below looks at all of them.
                Dim dataCol As CustomDataColumn = dataCols.Item(index)
                'only be able to set the data from fields that are visible
                If dataCol.ViewState = DataColumnViewState.FreeRange Then
                    Dim col As New DataColumn(dataCol.ColumnName, GetType(String))
                    addCol.Invoke(col, dataCol.DataType)
                End If
                If dataCol.ColumnName = "Name" Then hasFeatureNameColumn = True
            Next
            ' The grid has exactly one row of combo cells, and row 0 is what btnImport_Click
            ' reads.
            dgv.Rows.Add(New DataGridViewRow)
            dgv.AutoGenerateColumns = False
            ' Default choices: Z and M pick their own value when offered. Headers containing
            ' "Name", when the target has no exact "Name" column, take the first option containing
            ' "Name". "Elevation" prefers a same-named source column, then Z. Any other header
            ' takes a same-named source column, or otherwise "(None)".
            For index As Integer = 0 To dgv.Columns.Count - 1
                Dim cell As DataGridViewComboBoxCell = dgv.Rows(0).Cells(index)

                If dgv.Columns(index).HeaderText = "Z" Then
                    If Not _allowZAndM Then
                        dgv.Columns(index).Visible = False
                        cell.Value = sNone
                    ElseIf cell.Items.Contains("Z") Then
                        cell.Value = "Z"
                    Else
                        cell.Value = sNone
                    End If
                ElseIf dgv.Columns(index).HeaderText = "M" Then
                    If Not _allowZAndM Then
                        dgv.Columns(index).Visible = False
                        cell.Value = sNone
                    ElseIf cell.Items.Contains("M") Then
                        cell.Value = "M"
                    Else
                        cell.Value = sNone
                    End If
                ElseIf dgv.Columns(index).HeaderText.Contains("Name") AndAlso Not hasFeatureNameColumn Then
                    Dim nameColumnExists As Boolean = False
                    For hIndex As Integer = 0 To cell.Items.Count - 1
                        If cell.Items.Item(hIndex).ToString.Contains("Name") Then
                            nameColumnExists = True
                            cell.Value = cell.Items.Item(hIndex)
                            Exit For
                        End If
                        If Not nameColumnExists Then
                            cell.Value = sNone
                        End If
                    Next
                ElseIf dgv.Columns(index).HeaderText = "Elevation" Then
                    If cell.Items.Contains(dgv.Columns(index).HeaderText) Then
                        cell.Value = dgv.Columns(index).HeaderText
                    ElseIf cell.Items.Contains("Z") Then
                        cell.Value = "Z"
                    Else
                        cell.Value = sNone
                    End If
                Else
                    If cell.Items.Contains(dgv.Columns(index).HeaderText) Then
                        cell.Value = dgv.Columns(index).HeaderText
                    Else
                        cell.Value = sNone
                    End If
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' The map folder is used as the start directory only when no valid file has been loaded and
    ''' that folder exists.
    ''' </summary>
    Private Sub cmdBrowseFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdBrowseFile.Click
        Dim ofd As New OpenFileDialog()
        If Not FileExistsLong(_filename) AndAlso IO.Directory.Exists(SharedData.RasMapFolder) Then
            ofd.InitialDirectory = SharedData.RasMapFolder
        End If
        ofd.Title = "Shapefile Import"
        ofd.Filter = "Shapefile (*.shp)|*.shp"
        If ofd.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            TrySetFile(ofd.FileName)
        End If
    End Sub

    ''' <summary>
    ''' With nothing selected, answering Yes returns to the dialog and No goes on with the import.
    ''' Each row-0 cell value then goes into ColumnNamesDictionary under its column header.
    ''' </summary>
    Private Sub btnImport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnImport.Click
        If Me.LBFeatures.SelectedItems.Count = 0 Then
            Dim result As DialogResult = MessageBox.Show("You didn't select any features to import.  Was this a mistake?", "No Features Selected", MessageBoxButtons.YesNo)
            If result = DialogResult.Yes Then Exit Sub
        End If
        For index As Integer = 0 To dgv.Columns.Count - 1
            Dim cell As DataGridViewComboBoxCell = dgv.Rows(0).Cells(index)
            ' Every cell was given a value in TrySetFile; if no file was loaded the grid has no
            ' columns and the dictionary stays empty.
            If cell.Value.ToString <> sNone Then
                ColumnNamesDictionary.Add(dgv.Columns(index).HeaderText, cell.Value.ToString)
            Else
                ColumnNamesDictionary.Add(dgv.Columns(index).HeaderText, Nothing)
            End If
        Next
        ' Success must be set before Close so CloseEvent keeps the layer.
        Success = True
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Success = False
        Me.Close()
    End Sub

    ''' <summary>
    ''' Cancel, the window's close box or any other close without Import clears the layer and path,
    ''' so callers find FeatureLayer as Nothing.
    ''' </summary>
    Private Sub CloseEvent(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.FormClosed
        If Success = False Then
            Me.FeatureLayer = Nothing
            _filename = ""
        End If
    End Sub

    Private Sub ImportShapefileFeatures_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Me.CenterToParent()
        UpdatePBMapImage(DefaultExtent())
    End Sub

    ''' <summary>
    ''' Uses the selected terrain's extent. Without a terrain it uses the full map extent passed
    ''' through RatioAboutCenter(0.9), or NullExtent when that is also missing.
    ''' </summary>
    Private Function DefaultExtent() As Extent
        Dim selectedTerrain As TerrainLayer = CType(Me.cbTerrain.SelectedItem, TerrainLayer)
        If selectedTerrain Is Nothing Then
            If SharedData.RasMapper.ExtentFull IsNot Nothing Then
                Return SharedData.RasMapper.ExtentFull.RatioAboutCenter(0.9)
            End If
            Return Extent.NullExtent
        End If
        Return selectedTerrain.Extent
    End Function

    Private Sub TBShapeBrowse_TextChanged(ByVal sender As Object, ByVal e As EventArgs)

    End Sub

    ''' <summary>
    ''' Exits on a Nothing extent, any NaN bound or a zero stored size. It renders the terrain into
    ''' a raster matching the stored picture-box size, draws all features and then the selected ones
    ''' on top, and swaps the result into PBMap.
    ''' </summary>
    Private Sub UpdatePBMapImage(picExtent As Extent)
        If picExtent Is Nothing OrElse Double.IsNaN(picExtent.MinX) OrElse Double.IsNaN(picExtent.MaxX) Then Exit Sub
        If Double.IsNaN(picExtent.MinY) OrElse Double.IsNaN(picExtent.MaxY) Then Exit Sub
        Dim picHeight As Double = Me.PBMapOriginalHeight
        Dim picWidth As Double = Me.PBMapOriginalWidth
        If picHeight = 0 OrElse picWidth = 0 Then Exit Sub

        ' Height goes in as rows and width as columns; a 300-high, 500-wide box gives a 500 by 300
        ' bitmap below.
        Dim rMap As New RasterM(CInt(picHeight), CInt(picWidth), picExtent)
        Dim bmap As New Bitmap(rMap.Cols, rMap.Rows)
        Dim values As Single() = Nothing
        Using New WaitCursor(Me)
            Dim terrain As TerrainLayer = CType(Me.cbTerrain.SelectedItem, TerrainLayer)
            If terrain IsNot Nothing Then
                ' values starts as Nothing and is filled by Resample before the two bitmap calls
                ' use it.
                terrain.Resample(rMap, values)
                Dim originalBmap As Bitmap = terrain.ComputeBitmapSimple(values, rMap.Cols, rMap.Rows)
                terrain.ComputeBitmap(rMap, bmap, New Integer(values.Length - 1) {}, values, originalBmap, values)

                ' This finds the furthest column and row holding a non-transparent pixel. When
                ' both are above zero, the picture becomes the top-left maxAlphaX + 1 by maxAlphaY + 1
                ' part of originalBmap. For example, a last opaque pixel at (399, 250) gives a 400
                ' by 251 bitmap.
                Dim maxAlphaX As Integer = 0
                Dim maxAlphaY As Integer = 0
                For i As Integer = 0 To originalBmap.Width - 1
                    For j As Integer = 0 To originalBmap.Height - 1
                        If originalBmap.GetPixel(i, j).A <> 0 Then
                            If maxAlphaX < i Then maxAlphaX = i
                            If maxAlphaY < j Then maxAlphaY = j
                        End If
                    Next
                Next
                If Not maxAlphaX = 0 AndAlso Not maxAlphaY = 0 Then
                    Dim bmpNew As New Bitmap(maxAlphaX + 1, maxAlphaY + 1)
                    For i As Integer = 0 To bmpNew.Width - 1
                        For j As Integer = 0 To bmpNew.Height - 1
                            bmpNew.SetPixel(i, j, originalBmap.GetPixel(i, j))
                        Next
                    Next
                    ' The bitmap built by ComputeBitmap is disposed before being replaced by the
                    ' cropped copy.
                    bmap.Dispose()
                    bmap = bmpNew
                End If
                originalBmap.Dispose()

            End If
            ' Both passes draw on one Plot over the same raster, and selected features are drawn
            ' second so they sit above the rest.
            If Me.FeatureLayer IsNot Nothing Then
                Dim mapPlot As New Plot(rMap)
                Dim layerGraphics As IGraphics = IGraphics.FromImage(bmap)
                Me.FeatureLayer.PlotLayer(mapPlot, layerGraphics)
                Dim selectedGraphics As IGraphics = IGraphics.FromImage(bmap)
                Me.FeatureLayer.PlotSelectedFeatures(mapPlot, selectedGraphics)
                layerGraphics.Dispose()
                selectedGraphics.Dispose()
            End If
            ' The old image is disposed only after PBMap holds the new one, so the control never
            ' shows a disposed image.
            Dim oldImage As Image = Me.PBMap.Image
            Me.PBMap.Image = bmap
            If oldImage IsNot Nothing Then oldImage.Dispose()
        End Using
    End Sub

    ''' <summary>
    ''' List index equals feature index because the list is filled in feature order, so the selected
    ''' indices map straight onto features before the preview is redrawn.
    ''' </summary>
    Private Sub LBFeatures_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LBFeatures.SelectedIndexChanged

        If FeatureLayer IsNot Nothing Then
            FeatureLayer.SelectedFeatures.ClearSelection()
            For i As Integer = 0 To LBFeatures.SelectedIndices.Count - 1
                Me.FeatureLayer.AddSelected(Me.LBFeatures.SelectedIndices(i))
            Next
        End If


        If Me.chbZoomtoFeature.Checked Then
            ZoomToSelectedFeatures()
        Else
            UpdatePBMapImage(DefaultExtent())
        End If
    End Sub

    ''' <summary>
    ''' A lone point, or a multipoint with one point, falls back to the default view. Otherwise the
    ''' selected features' extents are unioned and scaled with Ratio(2). A result with a NaN bound
    ''' or zero width or height, such as a single horizontal line, also falls back to the default
    ''' view.
    ''' </summary>
    Private Sub ZoomToSelectedFeatures()
        If FeatureLayer IsNot Nothing AndAlso FeatureLayer.FeatureCount > 0 Then
            Dim ext As Extent = Extent.NullExtent
            If FeatureLayer.SelectedFeatures.Count = 1 Then
                Dim feat As Feature = FeatureLayer.Feature(Me.FeatureLayer.SelectedFeatures(0).FID)
                If TypeOf feat Is Point OrElse (TypeOf feat Is MultiPoint AndAlso CType(feat, MultiPoint).PointMCount = 1) Then
                    UpdatePBMapImage(DefaultExtent())
                    Exit Sub
                End If
            End If

            For index As Integer = 0 To FeatureLayer.SelectedFeatures.Count - 1
                ext = ext.UnionXY(Me.FeatureLayer.Feature(FeatureLayer.SelectedFeatures(index).FID).GetExtent)
            Next
            ext = ext.Ratio(2)
            If Double.IsNaN(ext.MinX) OrElse Double.IsNaN(ext.MaxX) OrElse Double.IsNaN(ext.MinY) OrElse Double.IsNaN(ext.MaxY) OrElse ext.MinX = ext.MaxX OrElse ext.MinY = ext.MaxY Then
                UpdatePBMapImage(DefaultExtent())
            Else
                UpdatePBMapImage(ext)
            End If
        Else
            UpdatePBMapImage(DefaultExtent())
        End If
    End Sub

    ''' <summary>
    ''' The selection handler is detached while items are added, so adding items does not redraw the
    ''' map each time. It is reattached and called once at the end, with drawing suspended
    ''' meanwhile.
    ''' </summary>
    Private Sub btnSelectAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelectAll.Click
        Me.LBFeatures.SelectedIndices.Clear()
        RemoveHandler Me.LBFeatures.SelectedIndexChanged, AddressOf LBFeatures_SelectedIndexChanged
        Using New WaitCursor(Me)
            Utilities.Form.SuspendDrawing(Me)
            For i As Integer = 0 To Me.LBFeatures.Items.Count - 1
                LBFeatures.SelectedIndices.Add(i)
            Next
            Utilities.Form.ResumeDrawing(Me)
        End Using
        AddHandler Me.LBFeatures.SelectedIndexChanged, AddressOf LBFeatures_SelectedIndexChanged

        If LBFeatures.SelectedIndices.Count > 0 Then LBFeatures_SelectedIndexChanged(Me.LBFeatures, Nothing)
    End Sub

    ''' <summary>
    ''' The handler is called directly so the layer selection and the preview are refreshed right
    ''' after clearing.
    ''' </summary>
    Private Sub btnClearSelection_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClearSelection.Click
        LBFeatures.SelectedIndices.Clear()
        LBFeatures_SelectedIndexChanged(Me.LBFeatures, Nothing)

    End Sub

    ''' <summary>
    ''' True until the constructor finishes; the checkbox and resize handlers use it to skip work
    ''' during setup.
    ''' </summary>
    Private _isLoading As Boolean = True

    Private Sub chbZoomtoFeature_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chbZoomtoFeature.CheckedChanged
        If _isLoading = False Then
            If Me.chbZoomtoFeature.Checked Then
                ZoomToSelectedFeatures()
            Else
                UpdatePBMapImage(DefaultExtent())
            End If
        End If
    End Sub
    ''' <summary>
    ''' Captured in Init and again after each resize, so previews are rendered at the picture box's
    ''' current size.
    ''' </summary>
    Public PBMapOriginalWidth As Integer
    Public PBMapOriginalHeight As Integer
    Public PBMapOriginalPositionX As Integer
    Public PBMapOriginalPositionY As Integer
    Private Sub ImportShapefileFeatures_ResizeEnd(sender As Object, e As EventArgs) Handles MyBase.ResizeEnd
        If _isLoading = False Then
            PBMapOriginalWidth = PBMap.Size.Width
            PBMapOriginalHeight = PBMap.Size.Height
            PBMapOriginalPositionX = PBMap.Location.X
            PBMapOriginalPositionY = PBMap.Location.Y
            If Me.chbZoomtoFeature.Checked Then
                ZoomToSelectedFeatures()
            Else
                UpdatePBMapImage(DefaultExtent())
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shows the whole imported layer, scaled with Ratio(2); does nothing when the layer is missing
    ''' or empty.
    ''' </summary>
    Private Sub btnZoomToLayer_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnZoomToLayer.Click
        If FeatureLayer IsNot Nothing AndAlso FeatureLayer.FeatureCount > 0 Then
            Dim ext As Extent = FeatureLayer.Extent
            ext = ext.Ratio(2)
            UpdatePBMapImage(ext)
        End If
    End Sub

    ''' <summary>
    ''' Refills the list in feature order. "(None)" shows each feature's own text, and any other
    ''' column shows its value at the same feature index.
    ''' </summary>
    Private Sub cbDisplayColumn_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbDisplayColumn.SelectedIndexChanged
        Me.LBFeatures.Items.Clear()
        Dim columnValues As List(Of Object) = Nothing
        If Not Me.cbDisplayColumn.SelectedItem.ToString = sNone Then
            columnValues = Me.FeatureLayer.GetValuesFromColumn(Me.cbDisplayColumn.SelectedItem.ToString)
        End If
        For i As Integer = 0 To Me.FeatureLayer.FeatureCount - 1
            If Me.cbDisplayColumn.SelectedItem.ToString = sNone Then
                Me.LBFeatures.Items.Add(Me.FeatureLayer.Feature(i).ToString)
            Else
                Me.LBFeatures.Items.Add(columnValues(i).ToString)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Redraws with the new terrain while keeping the current zoom choice.
    ''' </summary>
    Private Sub cbTerrain_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cbTerrain.SelectedIndexChanged
        If Me.chbZoomtoFeature.Checked Then
            ZoomToSelectedFeatures()
        Else
            UpdatePBMapImage(DefaultExtent())
        End If
    End Sub

    Private Sub btnZoomTerrain_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnZoomTerrain.Click
        UpdatePBMapImage(DefaultExtent())
    End Sub

    ''' <summary>
    ''' Opens the drop-down on the first click; EditingControl is Nothing when no cell is in edit
    ''' mode, so nothing happens then.
    ''' </summary>
    Private Sub dgv_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgv.CellClick
        Dim editingControl As DataGridViewComboBoxEditingControl = CType(dgv.EditingControl, DataGridViewComboBoxEditingControl)
        If Not editingControl Is Nothing Then
            editingControl.DroppedDown = True
        End If
    End Sub
End Class
