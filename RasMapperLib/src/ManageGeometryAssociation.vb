''' <summary>
''' Shows a modal grid that ties each RAS geometry, and the geometry behind each result, to a
''' terrain and to land cover layers for Manning's n, infiltration, percent impervious and sediment
''' bed material. ShowAssociations gathers candidate layers from the map, the geometries and the
''' results. It fills each combo column's items through Populate, which records display-name/layer
''' pairs, then adds one row per geometry followed by one per result and fills their cells through
''' SetRowValue. _rowGeometry holds one geometry per row in row order, and CellValueChanged uses
''' that index and the recorded pairs to turn a chosen display name back into a layer and assign it.
''' _loadingData keeps those assignments from running while the grid is filled, and _selIdx carries
''' the caller's selected geometry to the Load handler.
''' </summary>
Public Class ManageGeometryAssociation
    Public Const sGeometry = "RAS Geometry Layers"
    Public Const sTerrain = "Terrain"
    Public Const sLandCover = "Manning's n"
    ''' <summary>
    ''' Both a combo item and the text CellValueChanged checks to clear a land cover association;
    ''' the terrain column never offers it.
    ''' </summary>
    Public Const sNone = "(None)"
    ''' <summary>
    ''' Appended by Populate to the names of layers whose source files are not all present, so the
    ''' stored display name can differ from Layer.Name.
    ''' </summary>
    Public Const sMissing = "(Missing)"

    Private _typeCol As DataGridViewTextBoxColumn
    Private _geometryCol As DataGridViewTextBoxColumn
    Private _terrainCol As DataGridViewComboBoxColumn
    Private _nValueCol As DataGridViewComboBoxColumn
    Private _infilCol As DataGridViewComboBoxColumn
    Private _impervCol As DataGridViewComboBoxColumn
    Private _sedCol As DataGridViewComboBoxColumn
    ''' <summary>
    ''' True while ShowAssociations fills the grid, so CellValueChanged ignores the value writes
    ''' made during loading.
    ''' </summary>
    Private _loadingData As Boolean = False

    ''' <summary>
    ''' One entry per grid row, added in step with each Rows.Add; with user add and delete turned
    ''' off, a row index is also an index into this list.
    ''' </summary>
    Private _rowGeometry As New List(Of RASGeometry)
    ''' <summary>
    ''' Each list pairs the text shown in a combo column with the layer it stands for; Populate
    ''' replaces these lists, and both SetRowValue and CellValueChanged look through them.
    ''' </summary>
    Private _terrains As List(Of Tuple(Of String, TerrainLayer))
    Private _nValueLayers As List(Of Tuple(Of String, LandCoverLayer))
    Private _infilLayers As List(Of Tuple(Of String, LandCoverLayer))
    Private _impervLayers As List(Of Tuple(Of String, LandCoverLayer))
    Private _sedLayers As List(Of Tuple(Of String, LandCoverLayer))

    ''' <summary>
    ''' Grid row of the geometry passed to ShowAssociations, or -1 when no row matches; read by the
    ''' Load handler.
    ''' </summary>
    Private _selIdx As Integer = -1

    ''' <summary>
    ''' Builds the columns, fills the grid, then blocks in ShowDialog until the form closes. Columns
    ''' are added on every call, so it expects a fresh form instance. When any geometry is being
    ''' edited, the user is told so and the combo cells of every geometry row are made read-only.
    ''' </summary>
    Public Sub ShowAssociations(selectedGeomLayer As RASGeometry)
        _loadingData = True

        Dim rm = SharedData.RasMapper

        ' Check if a geometry is being edited (cannot change layer associations when editing geometries)
        Dim isAnyGeometryBeingEdited = rm.GeometriesGroup.FindAllGeometries().Any(Function(geo) geo.IsEditingData)
        If isAnyGeometryBeingEdited Then
            MessageBox.Show("You are currently Editing a Geometry. You must Stop Editing before you change a Layer Association.", "Cannot Change Associations", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

        ' Create Columns
        _typeCol = New DataGridViewTextBoxColumn()
        _typeCol.HeaderText = "Type"
        _typeCol.Width = 60
        _typeCol.ReadOnly = True
        dgv.Columns.Add(_typeCol)

        _geometryCol = New DataGridViewTextBoxColumn()
        _geometryCol.HeaderText = sGeometry
        _geometryCol.Width = 320
        _geometryCol.ReadOnly = True
        dgv.Columns.Add(_geometryCol)

        _terrainCol = New DataGridViewComboBoxColumn()
        _terrainCol.HeaderText = sTerrain
        _terrainCol.Width = 150
        dgv.Columns.Add(_terrainCol)

        _nValueCol = New DataGridViewComboBoxColumn
        _nValueCol.HeaderText = sLandCover
        _nValueCol.Width = 150
        dgv.Columns.Add(_nValueCol)

        _infilCol = New DataGridViewComboBoxColumn()
        _infilCol.HeaderText = "Infiltration"
        _infilCol.Width = 150
        dgv.Columns.Add(_infilCol)

        _impervCol = New DataGridViewComboBoxColumn()
        _impervCol.HeaderText = "% Impervious"
        _impervCol.Width = 150
        dgv.Columns.Add(_impervCol)

        _sedCol = New DataGridViewComboBoxColumn()
        _sedCol.HeaderText = "Sediment Bed Material Layer"
        _sedCol.Width = 150
        dgv.Columns.Add(_sedCol)

        dgv.AllowUserToAddRows = False
        dgv.AllowUserToDeleteRows = False
        dgv.AllowUserToOrderColumns = False
        dgv.RowHeadersWidth = 20

        ' An empty handler stops the grid's default error dialog, which would otherwise appear
        ' when a cell holds a value that is not in its combo's items.
        AddHandler dgv.DataError, Sub(ob, ev)
                                  End Sub
        ' Terrain dropdown
        Dim terrains = rm.TerrainsGroup.FindAllTerrains()
        terrains.AddRange(
            rm.GeometriesGroup _
                .FindAllGeometries() _
                .Select(Function(geo) geo.Terrain) _
                .Where(Function(lyr) lyr IsNot Nothing)
            )
        terrains.AddRange(
            rm.ResultsGroup _
                .FindAllResults() _
                .Select(Function(res) res.Geometry.Terrain) _
                .Where(Function(lyr) lyr IsNot Nothing)
            )
        ' Distinct keeps a layer once even when several geometries share it, so its name appears
        ' once in the dropdown.
        terrains = terrains.Distinct().ToList
        ' No (None) item for terrains; a geometry's terrain can only be switched to another listed
        ' terrain.
        Populate(_terrainCol, terrains, _terrains, False)

        ' Set Manning's n dropdown list
        Dim landCovers = SharedData.RasMapper.MapLayersGroup.ChildrenOfType(Of LandCoverLayer).ToList
        landCovers.AddRange(
            rm.GeometriesGroup _
                .FindAllGeometries() _
                .Select(Function(geo) geo.NValueLayer) _
                .Where(Function(lyr) lyr IsNot Nothing)
            )
        landCovers.AddRange(
            rm.ResultsGroup _
                .FindAllResults() _
                .Select(Function(res) res.Geometry.NValueLayer) _
                .Where(Function(lyr) lyr IsNot Nothing)
            )
        landCovers = landCovers.Distinct().ToList
        Dim nValueLayers As New List(Of LandCoverLayer)
        Dim infilLayers As List(Of LandCoverLayer)
        Dim sedLayers As List(Of LandCoverLayer)

        For Each lc In landCovers
            If lc.LCType = LandCoverLayer.LandCoverType.LandCover Then
                nValueLayers.Add(lc)
            End If
        Next

        sedLayers = New List(Of LandCoverLayer)
        For Each lc In landCovers
            If lc.LCType = LandCoverLayer.LandCoverType.SedimentBedMaterial Then sedLayers.Add(lc)
        Next

        infilLayers = New List(Of LandCoverLayer)
        For Each lc In landCovers
            If lc.LCType = LandCoverLayer.LandCoverType.InfiltrationDeficitConstantLoss _
                OrElse lc.LCType = LandCoverLayer.LandCoverType.InfiltrationSCSCurveNumber _
                OrElse lc.LCType = LandCoverLayer.LandCoverType.InfiltrationGreenAmpt Then

                infilLayers.Add(lc)
            End If
        Next

        Populate(_nValueCol, nValueLayers, _nValueLayers, True)
        Populate(_infilCol, infilLayers, _infilLayers, True)
        ' Percent impervious is offered the same LandCover-type layers as Manning's n, but keeps
        ' its own pair list.
        Populate(_impervCol, nValueLayers, _impervLayers, True)
        Populate(_sedCol, sedLayers, _sedLayers, True)

        Dim isMissingTerrain As Boolean = False

        ' Geometry rows come first and result rows follow, so _rowGeometry and the grid stay in
        ' the same order.
        For Each geomlayer In rm.GeometriesGroup.FindAllGeometries()
            _rowGeometry.Add(geomlayer)

            Dim rowIdx = dgv.Rows.Add()
            Dim row = dgv.Rows(rowIdx)
            row.Cells(_typeCol.Index).Value = "Geometry"
            row.Cells(_geometryCol.Index).Value = geomlayer.Name

            ' The filename is read before Terrain. If TerrainFilename no longer matches it at the
            ' check below, the warning shown after loading is triggered.
            Dim terrainFilename = geomlayer.TerrainFilename
            Dim terrain = geomlayer.Terrain
            If terrain IsNot Nothing Then
                ' A terrain is shown only when it is among the dropdown's pairs; otherwise the
                ' cell stays empty rather than holding a value outside the item list.
                If _terrains.Select(Function(t) t.Item2).Contains(terrain) Then

                    row.Cells(_terrainCol.Index).Value = terrain.Name
                End If
            End If

            If terrainFilename <> geomlayer.TerrainFilename Then isMissingTerrain = True

            ' If this geometry was missing a terrain, let's go ahead and write a terrain entry into the geometry file.
            If terrain IsNot Nothing Then
                ' Both paths are made relative to the geometry file. When the stored terrain path
                ' differs from the loaded terrain's own source path, the geometry's parameters are
                ' written again and the warning is flagged.
                Dim relTerrainFile = RasMapperLib.Utilities.Path.MakeRelative(geomlayer.TerrainFilename, geomlayer.SourceFilename)
                Dim relTerrainFileOrig = RasMapperLib.Utilities.Path.MakeRelative(terrain.SourceFilename, geomlayer.SourceFilename)
                If relTerrainFile <> relTerrainFileOrig Then
                    geomlayer.WriteParameters()
                    isMissingTerrain = True

                End If
            End If
            ' Each land cover cell shows the display name paired with the geometry's layer, or
            ' (None).
            SetRowValue(row, _nValueCol.Index, geomlayer.NValueLayer, _nValueLayers)
            SetRowValue(row, _infilCol.Index, geomlayer.InfiltrationLayer, _infilLayers)
            SetRowValue(row, _impervCol.Index, geomlayer.PercentImperviousLayer, _impervLayers)
            SetRowValue(row, _sedCol.Index, geomlayer.SedimentSoilsLayer, _sedLayers)

            If isAnyGeometryBeingEdited Then
                ' If a geometry is being edited, make the dropdowns not editable
                SetRowReadonly(row, _terrainCol.Index)
                SetRowReadonly(row, _nValueCol.Index)
                SetRowReadonly(row, _infilCol.Index)
                SetRowReadonly(row, _impervCol.Index)
                SetRowReadonly(row, _sedCol.Index)
            End If

            ' If this is the selected geometry associated layer, set the dropdown to be selected.
            If geomlayer Is selectedGeomLayer Then
                ' Later matches overwrite this, so when a result's geometry is also the selected
                ' layer, that result row is the one highlighted.
                _selIdx = rowIdx
            End If
        Next

        ' Add a row for each result
        For Each _result In rm.ResultsGroup.FindAllResults()
            Dim geomLayer = _result.Geometry
            ' The result's geometry object itself is stored, so a terrain change in a result row
            ' is applied to that geometry.
            _rowGeometry.Add(geomLayer)

            Dim rowIdx = dgv.Rows.Add()
            Dim row = dgv.Rows(rowIdx)
            row.Cells(_typeCol.Index).Value = "Results"
            row.Cells(_geometryCol.Index).Value = _result.Name

            Dim terrainFilename = geomLayer.TerrainFilename
            Dim terrain = geomLayer.Terrain
            If terrain IsNot Nothing Then
                ' Do a query here as it's possible the actual terrain file has been moved
                ' but the plan contains the proper path. In that case, the RASMapper terrains does
                ' not contain this terrain file anymore as it does not get updated.
                If _terrains.Select(Function(tup) tup.Item2).Contains(terrain) Then
                    row.Cells(_terrainCol.Index).Value = terrain.Name
                End If
            End If

            If terrainFilename <> geomLayer.TerrainFilename Then isMissingTerrain = True


            ' The terrain cell stays editable for result rows; only the four land cover cells are
            ' locked below.
            SetRowValue(row, _nValueCol.Index, geomLayer.NValueLayer, _nValueLayers)
            SetRowValue(row, _infilCol.Index, geomLayer.InfiltrationLayer, _infilLayers)
            SetRowValue(row, _impervCol.Index, geomLayer.PercentImperviousLayer, _impervLayers)
            SetRowValue(row, _sedCol.Index, geomLayer.SedimentSoilsLayer, _sedLayers)

            ' Results can't change their land cover layers
            SetRowReadonly(row, _nValueCol.Index)
            SetRowReadonly(row, _infilCol.Index)
            SetRowReadonly(row, _impervCol.Index)
            SetRowReadonly(row, _sedCol.Index)

            ' If this is the selected geometry associated layer, set the dropdown to be selected.
            If geomLayer Is selectedGeomLayer Then
                _selIdx = rowIdx
            End If
        Next

        ' Cleared before ShowDialog, so user edits from here on reach CellValueChanged.
        _loadingData = False

        If isMissingTerrain = True Then
            MessageBox.Show("One or more geometry files was not associated with a terrain layer. RAS just associated these geometry files with the first terrain layer.")
        End If

        Me.StartPosition = FormStartPosition.CenterParent

        ' Modal; returns once the form is closed.
        Me.ShowDialog()
    End Sub

    ''' <summary>
    ''' Adds one combo item per layer, with an optional leading (None). Each display name is
    ''' recorded with its layer in a new list passed back through itemsAdded. For example, a layer
    ''' named Base whose source files are not all found is listed as "Base (Missing)", and the pair
    ''' keeps that text so a later lookup by cell text still finds the layer.
    ''' </summary>
    Private Shared Sub Populate(Of T As Layer)(col As DataGridViewComboBoxColumn,
                                               inputLyrs As List(Of T),
                                               ByRef itemsAdded As List(Of Tuple(Of String, T)),
                                               includeNone As Boolean)

        itemsAdded = New List(Of Tuple(Of String, T))()
        ' Add (None) option to the list
        If includeNone Then
            col.Items.Add(sNone)
            ' (None) is paired with Nothing, so choosing it maps back to no layer.
            itemsAdded.Add(Tuple.Create(sNone, CType(Nothing, T)))
        End If

        For Each lyr In inputLyrs
            Dim lyrName = lyr.Name
            If lyr.AllSourceFilesExist() = False Then
                lyrName = lyrName & " " & sMissing
            End If
            itemsAdded.Add(Tuple.Create(lyrName, lyr))
            col.Items.Add(lyrName)
        Next
    End Sub

    ''' <summary>
    ''' Finds the pair whose layer is the same object as layer and writes its display name. A null
    ''' layer, or one that is not among the pairs, shows (None).
    ''' </summary>
    Private Shared Sub SetRowValue(Of T As Layer)(row As DataGridViewRow,
                                                  colIdx As Integer,
                                                  layer As T,
                                                  layerList As List(Of Tuple(Of String, T)))

        If layer Is Nothing Then
            row.Cells(colIdx).Value = sNone
            Return
        End If

        Dim name = (From tup In layerList
                    Where tup.Item2 Is layer
                    Select tup.Item1).FirstOrDefault()

        ' An empty recorded name also falls back to (None).
        If String.IsNullOrEmpty(name) Then
            row.Cells(colIdx).Value = sNone
        Else
            row.Cells(colIdx).Value = name
        End If
    End Sub

    ''' <summary>
    ''' Locks one cell, shades it with the row header colour and hides the dropdown button. The cast
    ''' requires a combo cell, so this is only called for combo columns.
    ''' </summary>
    Private Shared Sub SetRowReadonly(row As DataGridViewRow, colIdx As Integer)
        row.Cells(colIdx).ReadOnly = True
        row.Cells(colIdx).Style.BackColor = row.DataGridView.RowHeadersDefaultCellStyle.BackColor
        CType(row.Cells(colIdx), DataGridViewComboBoxCell).DisplayStyle = DataGridViewComboBoxDisplayStyle.Nothing
    End Sub

    ''' <summary>
    ''' Runs when ShowDialog first shows the form, after ShowAssociations has set _selIdx, so the
    ''' matching row is highlighted.
    ''' </summary>
    Private Sub ManageGeometryAssociation_Load(sender As Object, e As EventArgs) Handles Me.Load
        If _selIdx <> -1 Then
            dgv.Rows(_selIdx).Selected = True
        End If
    End Sub

    ''' <summary>
    ''' Entering any cell starts editing without selecting its text. For terrain, Manning's n and
    ''' infiltration cells the combo then opens at once; impervious and sediment cells only enter
    ''' edit mode.
    ''' </summary>
    Private Sub dgv_CellEnter(sender As Object, e As DataGridViewCellEventArgs) Handles dgv.CellEnter
        dgv.BeginEdit(False)
        If (e.ColumnIndex = _terrainCol.Index Or e.ColumnIndex = _nValueCol.Index Or e.ColumnIndex = _infilCol.Index) AndAlso dgv.EditingControl IsNot Nothing Then
            If TypeOf dgv.EditingControl Is ComboBox Then
                TryCast(dgv.EditingControl, ComboBox).DroppedDown = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Maps the new cell text back to a layer through that column's pair list, assigns it to the
    ''' row's geometry, then redraws the tree.
    ''' </summary>
    Private Sub CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles dgv.CellValueChanged
        If _loadingData = True Then
            Return
        End If
        Dim row = dgv.Rows(e.RowIndex)
        ' The row index doubles as an index into _rowGeometry.
        Dim geomLayer = _rowGeometry(e.RowIndex)

        If e.ColumnIndex = _terrainCol.Index Then
            ' The terrain column has no (None) item; text with no matching pair leaves Terrain set
            ' to Nothing through FirstOrDefault.
            Dim terrainName = row.Cells(_terrainCol.Index).Value.ToString
            geomLayer.Terrain = (From tup In _terrains
                                 Where tup.Item1 = terrainName
                                 Select tup.Item2).FirstOrDefault()
        ElseIf e.ColumnIndex = _nValueCol.Index Then
            Dim landCoverName = row.Cells(_nValueCol.Index).Value.ToString
            ' (None) clears the association; any other text is matched against the display names,
            ' including any (Missing) suffix.
            If landCoverName = sNone Then
                geomLayer.NValueLayer = Nothing
            Else
                geomLayer.NValueLayer = (From tup In _nValueLayers
                                         Where tup.Item1 = landCoverName
                                         Select tup.Item2).FirstOrDefault()
            End If
        ElseIf e.ColumnIndex = _infilCol.Index Then
            Dim landCoverName = row.Cells(_infilCol.Index).Value.ToString
            If landCoverName = sNone Then
                geomLayer.InfiltrationLayer = Nothing
            Else
                geomLayer.InfiltrationLayer = (From tup In _infilLayers
                                               Where tup.Item1 = landCoverName
                                               Select tup.Item2).FirstOrDefault()
            End If
        ElseIf e.ColumnIndex = _impervCol.Index Then
            Dim landCoverName = row.Cells(_impervCol.Index).Value.ToString
            If landCoverName = sNone Then
                geomLayer.PercentImperviousLayer = Nothing
            Else
                geomLayer.PercentImperviousLayer = (From tup In _impervLayers
                                                    Where tup.Item1 = landCoverName
                                                    Select tup.Item2).FirstOrDefault()
            End If
        ElseIf e.ColumnIndex = _sedCol.Index Then
            Dim landCoverName = row.Cells(_sedCol.Index).Value.ToString
            If landCoverName = sNone Then
                geomLayer.SedimentSoilsLayer = Nothing
            Else
                geomLayer.SedimentSoilsLayer = (From tup In _sedLayers
                                                Where tup.Item1 = landCoverName
                                                Select tup.Item2).FirstOrDefault()
            End If
        End If

        ' RasMapper is checked before redrawing, and the association has already been assigned by
        ' this point either way.
        If SharedData.RasMapper IsNot Nothing Then
            SharedData.RasMapper.RedrawAllTreeNodes()
        End If
    End Sub

    ''' <summary>
    ''' Closing ends ShowDialog; associations were applied as each cell changed, so nothing is
    ''' committed here.
    ''' </summary>
    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub
End Class
