''' <summary>
''' Lets the user pick a terrain layer and a Manning's n layer for each geometry and each result's
''' geometry, in a grid of drop-down cells. ShowAssociations builds the columns, fills one row per
''' geometry and then per result, keeps _rowGeometry in row order, and then opens the dialog. Edits
''' made after loading go through CellValueChanged, which finds the layer by its shown name and
''' assigns it to that row's geometry. _loadingData stops the grid-fill from counting as user edits.
''' Result rows can change only their terrain.
''' </summary>
Public Class ManageGeometryTerrains
  Public Const sGeometry As String = "RAS Geometry Layers"
  Public Const sTerrain As String = "Terrain"
  Public Const sLandCover As String = "Manning's n"
  ''' <summary>
  ''' Shown as the first two land cover choices, ahead of the real layer names; CellValueChanged
  ''' compares the cell text against both.
  ''' </summary>
  Public Const sNone As String = "(None)"
  Public Const sMissing As String = "(Missing)"

  Private _typeCol As DataGridViewTextBoxColumn
  Private _geometryCol As DataGridViewTextBoxColumn
  Private _terrainCol As DataGridViewComboBoxColumn
  Private _landCoverCol As DataGridViewComboBoxColumn
  ''' <summary>
  ''' True while ShowAssociations fills cells, so that CellValueChanged ignores those writes.
  ''' </summary>
  Private _loadingData As Boolean = False
  ''' <summary>
  ''' Entry i belongs to grid row i, because rows are added in the same order and the user cannot
  ''' add, delete or reorder rows.
  ''' </summary>
  Private _rowGeometry As New List(Of RASGeometry)
  Private _terrains As List(Of TerrainLayer)
  Private _landCover As List(Of LandCover)
  ''' <summary>
  ''' Row of the selected layer passed to ShowAssociations, or -1 if no row matches; the Load
  ''' handler applies it.
  ''' </summary>
  Private _selIdx As Integer = -1

  Public Sub ShowAssociations(ByVal selectedGeomLayer As RASGeometry)
    _loadingData = True
    _geometryCol = New DataGridViewTextBoxColumn()
    _typeCol = New DataGridViewTextBoxColumn()
    _typeCol.HeaderText = "Type"
    _typeCol.Width = 60
    dgv.Columns.Add(_typeCol)

    _geometryCol = New DataGridViewTextBoxColumn()
    _geometryCol.HeaderText = sGeometry
    _geometryCol.Width = 350
    dgv.Columns.Add(_geometryCol)

    _terrainCol = New DataGridViewComboBoxColumn
    _terrainCol.HeaderText = sTerrain
    _terrainCol.Width = 150
    dgv.Columns.Add(_terrainCol)

    _landCoverCol = New DataGridViewComboBoxColumn
    _landCoverCol.HeaderText = sLandCover
    _landCoverCol.Width = 150
    dgv.Columns.Add(_landCoverCol)

    ' Without these limits, grid rows could stop lining up with _rowGeometry.
    dgv.AllowUserToAddRows = False
    dgv.AllowUserToDeleteRows = False
    dgv.AllowUserToOrderColumns = False
    dgv.Columns(0).ReadOnly = True
    dgv.RowHeadersWidth = 20

    Dim mapper As RASMapper = SharedData.RasMapper

    ' Terrain cells get no "(None)" entry, so a terrain cell is filled only for a layer in this
    ' list and otherwise stays blank.
    _terrains = mapper.TerrainsGroup.FindAllTerrains()
    For Each terrain As TerrainLayer In _terrains
      _terrainCol.Items.Add(terrain.Name)
    Next
    _landCover = LandCover.FindAllLandCoverLayers
    _landCoverCol.Items.Add(sNone)
    _landCoverCol.Items.Add(sMissing)
    For Each lc As LandCover In _landCover
      _landCoverCol.Items.Add(lc.Name)
    Next

    ' The flag is raised when reading Terrain changes the stored terrain filename, or when the
    ' stored path differs from the terrain's own source path.
    Dim bTerrainAssigned As Boolean = False ' changes to true if one or more geometries is not assigned to a terrain layer
    Dim bMissingLandCover As Boolean = False ' changes to true if one or more geometries is assigned to missing landcover layer.

    For Each geom As RASGeometry In mapper.GeometriesGroup.FindAllGeometries()
      _rowGeometry.Add(geom)
      Dim rowIdx As Integer = dgv.Rows.Add
      Dim row As DataGridViewRow = dgv.Rows(rowIdx)
      row.Cells(_typeCol.Index).Value = "Geometry"
      row.Cells(_geometryCol.Index).Value = geom.Name

      ' The filename is taken before Terrain is read, so the check below notices if that read
      ' changed it.
      Dim terrainFn As String = geom.TerrainFilename
      Dim terrain As TerrainLayer = geom.Terrain
      If Not terrain Is Nothing AndAlso _terrains.Contains(terrain) Then
        row.Cells(_terrainCol.Index).Value = terrain.Name
      End If
      If terrainFn <> geom.TerrainFilename Then bTerrainAssigned = True

      If Not terrain Is Nothing Then
        ' Both paths are made relative to the geometry file, so the same terrain reached by
        ' different absolute paths still compares equal.
        Dim sFn1 As String = Utilities.Path.MakeRelative(geom.TerrainFilename, geom.SourceFilename)
        Dim sFn2 As String = Utilities.Path.MakeRelative(terrain.SourceFilename, geom.SourceFilename)
        If sFn1 <> sFn2 Then
          ' Terrain filename should use the base file name.
          ' Fix this and write parameters.
          geom.WriteParameters()
          bTerrainAssigned = True
        End If
      End If

      Dim geomLandCover As LandCover = geom.LandCover
      ' A layer that is loaded shows its name. Otherwise an empty filename shows (None), and a
      ' filename with no loaded layer shows (Missing) and raises the land cover notice.
      If Not geomLandCover Is Nothing AndAlso _landCover.Contains(geomLandCover) Then
        row.Cells(_landCoverCol.Index).Value = geomLandCover.Name
      ElseIf String.IsNullOrEmpty(geom.LandCoverFilename) Then
        row.Cells(_landCoverCol.Index).Value = sNone
      Else
        row.Cells(_landCoverCol.Index).Value = sMissing
        bMissingLandCover = True
      End If

      If geom Is selectedGeomLayer Then _selIdx = rowIdx
    Next

    For Each res As RASResults In mapper.ResultsGroup.FindAllResults
      Dim resGeom As RASGeometry = res.Geometry
      ' Each result adds its geometry, so the same list index still matches the grid row index.
      _rowGeometry.Add(resGeom)
      Dim rowIdx As Integer = dgv.Rows.Add
      Dim row As DataGridViewRow = dgv.Rows(rowIdx)
      row.Cells(_typeCol.Index).Value = "Results"
      row.Cells(_geometryCol.Index).Value = res.Name

      Dim terrainFn As String = resGeom.TerrainFilename
      Dim terrain As TerrainLayer = resGeom.Terrain
      If Not terrain Is Nothing AndAlso _terrains.Contains(terrain) Then
        row.Cells(_terrainCol.Index).Value = terrain.Name
      End If
      If terrainFn <> resGeom.TerrainFilename Then bTerrainAssigned = True

      Dim resLandCover As LandCover = resGeom.LandCover
      ' Same choice as for geometry rows, but these rows never raise the missing-layer notice.
      If Not resLandCover Is Nothing AndAlso _landCover.Contains(resLandCover) Then
        row.Cells(_landCoverCol.Index).Value = resLandCover.Name
      ElseIf String.IsNullOrEmpty(resGeom.LandCoverFilename) Then
        row.Cells(_landCoverCol.Index).Value = sNone
      Else
        row.Cells(_landCoverCol.Index).Value = sMissing
      End If
      ' Result rows keep their land cover fixed: the cell is read-only, uses the header background
      ' and shows no drop-down arrow.
      row.Cells(_landCoverCol.Index).ReadOnly = True
      row.Cells(_landCoverCol.Index).Style.BackColor = dgv.RowHeadersDefaultCellStyle.BackColor
      CType(row.Cells(_landCoverCol.Index), DataGridViewComboBoxCell).DisplayStyle = DataGridViewComboBoxDisplayStyle.Nothing

      If resGeom Is selectedGeomLayer Then _selIdx = rowIdx
    Next
    ' Cleared before the message boxes and the dialog, so every later cell change is treated as a
    ' user edit.
    _loadingData = False

    If bTerrainAssigned Then
      MessageBox.Show("One or more geometry files was not associated with a terrain layer. RAS just associated these geometry files with the first terrain layer.")
    End If
    If bMissingLandCover Then
      MessageBox.Show("One or more geometry files were associated with missing Manning's n layers. Select (None) in the dropdown to disassociate layers.")
    End If

    Me.ShowDialog()
  End Sub


  Private Sub ManageGeometryTerrains_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    ' Runs when ShowDialog opens the form, after all rows exist, so _selIdx already points at a
    ' valid row.
    If _selIdx <> -1 Then dgv.Rows(_selIdx).Selected = True
  End Sub

  Private Sub dgv_CellEnter(sender As Object, e As DataGridViewCellEventArgs) Handles dgv.CellEnter
    ' Editing starts as soon as a cell is entered, and a combo cell opens its list right away, so
    ' one click shows the choices. On read-only cells no combo editor exists, so nothing drops
    ' down.
    dgv.BeginEdit(False)
    If e.ColumnIndex = _terrainCol.Index Or e.ColumnIndex = _landCoverCol.Index Then
      If Not dgv.EditingControl Is Nothing AndAlso TypeOf (dgv.EditingControl) Is ComboBox Then
        Dim cbo As ComboBox = CType(dgv.EditingControl, ComboBox)
        cbo.DroppedDown = True
      End If
    End If
  End Sub

  Private Sub CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles dgv.CellValueChanged
    If Not _loadingData Then
      Dim row As DataGridViewRow = dgv.Rows(e.RowIndex)
      Dim rowGeometry As RASGeometry = _rowGeometry(e.RowIndex)
      If e.ColumnIndex = _terrainCol.Index Then
        ' The layer is found by name, and the last layer with a matching name wins; if no name
        ' matches, the geometry keeps its old terrain.
        Dim terrainName As String = row.Cells(_terrainCol.Index).Value.ToString
        For Each terrain As TerrainLayer In _terrains
          If terrain.Name = terrainName Then rowGeometry.Terrain = terrain
        Next
      ElseIf e.ColumnIndex = _landCoverCol.Index Then
        Dim landCoverName As String = row.Cells(_landCoverCol.Index).Value.ToString
        If landCoverName = sNone Then
          rowGeometry.LandCover = Nothing
        ElseIf landCoverName = sMissing Then
          ' Going to assume that this could not possibly happen, because missing layers would not be loaded and there would be no option to show this text.
          row.Cells(_landCoverCol.Index).Value = sNone
          Exit Sub
        Else
          For Each lc As LandCover In _landCover
            If lc.Name = landCoverName Then rowGeometry.LandCover = lc
          Next
        End If
      End If
    End If
  End Sub

  Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
    Me.Close()
  End Sub
End Class
