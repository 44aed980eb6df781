' Builds the properties dialog for one map layer and keeps the layer, the map and the dialog's
' grids in step. The constructor copies the layer's flags and settings into the controls while
' _loadingData is True, so change handlers raised during that fill do not write back. After that,
' each handler sends the edited value to the layer and asks SharedData to replot. For feature
' layers, dgvFeature is bound to the layer's FeatureTable. A row's position in that table is its
' FID, and DGVIndexOf resolves it whichever way the grid selection and the layer selection are
' being synchronised. The raster sources grid is built once in SetupSourcesDGV, and the layer
' events hooked in the constructor are unhooked in FormClosing.
Imports System.Drawing.Drawing2D
Imports System.ComponentModel
Imports System.Text
Imports System.Runtime.CompilerServices

Public Class LayerProperties
  Dim _layer As Layer
  ''' <summary>
  ''' Taken once at construction and used to decide how the feature grid is set up;
  ''' btnImportFeatures_Click reads the layer's live IsEditingData instead.
  ''' </summary>
  Dim _isEditing As Boolean = False
  ''' <summary>
  ''' The table bound to dgvFeature. CellFormatting, TurnDGVColumnsOnOff and DGVIndexOf all index
  ''' into it, so it must be replaced together with the grid's DataSource.
  ''' </summary>
  Dim _dt As DataTable

  ' Features tab objects
  Dim _featureContextMenu As ContextMenu

  ' Raster sources DGV objects
  Dim _columnsLoaded As Boolean = False
  ''' <summary>
  ''' Column objects are kept so cells can be addressed through each column's Index.
  ''' SetDGVSourceColumnWidths reads all of them, which is why _columnsLoaded gates it until
  ''' SetupSourcesDGV has created them.
  ''' </summary>
  Dim _filenameCol As DataGridViewTextBoxColumn
  Dim _minCol As DataGridViewTextBoxColumn
  Dim _maxCol As DataGridViewTextBoxColumn
  Dim _meanCol As DataGridViewTextBoxColumn
  Dim _stdDevCol As DataGridViewTextBoxColumn
  Dim _cellSizeCol As DataGridViewTextBoxColumn
  Dim _roundCol As DataGridViewTextBoxColumn
  Dim _viewInfoCol As DataGridViewButtonColumn
  ''' <summary>
  ''' Taken from btnSource's font and applied to the Info button column.
  ''' </summary>
  Dim _infoFont As Font

  ''' <summary>
  ''' True only while the constructor runs. Handlers that check it skip writing to the layer while
  ''' controls are being filled.
  ''' </summary>
  Private _loadingData As Boolean = False
  ''' <summary>
  ''' Decides placement in LayerProperties_Load: relative to this form when set, otherwise from the
  ''' saved position.
  ''' </summary>
  Dim _ownerForm As Form = Nothing

  Public Sub New(ByVal layer As Layer, Optional ByVal ownerForm As Form = Nothing)
    InitializeComponent()

    ' Must be set before any control is touched, because setting Checked, Text or Value below
    ' raises the matching change handlers.
    _loadingData = True
    _layer = layer
    _isEditing = layer.IsEditingData
    _ownerForm = ownerForm

    Me.Text = layer.Name & " - Layer Properties"
    If TypeOf layer Is IGeometryLayer Then
      ' Geometry layers get their geometry's text added to the title, for example "Name - Layer
      ' Properties (Geometry text)".
      Me.Text &= " (" & CType(layer, IGeometryLayer).Geometry.Text & ")"
    End If

    ' Shortens the path so it fits the label's width.
    lblSource.Text = Utility.Form.AbbreviatedPath(_layer.SourceFilename, Me, lblSource)
    lblErrorMessage.Text = layer.ErrorMessage

    ' Enable controls to draw symbology elements
    btnSelectPointSymbol.Enabled = layer.UsesPointSymbol
    lblPoint.Enabled = layer.UsesPointSymbol
    btnSelectPen.Enabled = layer.UsesPen
    lblLine.Enabled = layer.UsesPen
    btnSelectBrush.Enabled = layer.UsesBrush
    lblFill.Enabled = layer.UsesBrush

    ' Setup the sources DGV is shown
    If _layer.ShowRasterSourcesPropertyTab Then SetupSourcesDGV() Else tabControl.TabPages.Remove(tabRasterSources)

    ' Add controls for plot options
    For Each [option] As PlotOption In _layer.AvailablePlotOptions
      ' The initial check state mirrors SelectedPlotOptions; cklstPlotOptions_ItemCheck ignores
      ' these adds because _loadingData is still True.
      If _layer.SelectedPlotOptions.Contains([option]) Then
        cklstPlotOptions.Items.Add([option], True)
      Else
        cklstPlotOptions.Items.Add([option], False)
      End If
    Next
    ' The options group stays disabled when the layer offers no plot options.
    gbOptions.Enabled = cklstPlotOptions.Items.Count > 0

    ' Add features to be edited
    If TypeOf _layer Is FeatureLayer Then
      Dim featLayer As FeatureLayer = CType(_layer, FeatureLayer)
      ' Fill grid with data now
      _dt = featLayer.FeatureTable
      ' Binding generates the grid columns from the table's columns, so the column setup below has
      ' to come after it.
      dgvFeature.DataSource = _dt

      ' The grid is editable only if the layer was in edit mode when the dialog opened; even then,
      ' mesh feature layers cannot import.
      If _isEditing Then
        Utility.Form.DataGridViewSetupForEditing(dgvFeature, False, False)
        If TypeOf _layer Is MeshFeatureLayer Then
          btnImportFeatures.Enabled = False
        Else
          btnImportFeatures.Enabled = True
        End If
      Else
        ' Read-only mode: edits are possible only from code, clicks select whole rows, and rows
        ' cannot be added or deleted.
        dgvFeature.ReadOnly = True
        dgvFeature.EditMode = DataGridViewEditMode.EditProgrammatically
        dgvFeature.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgvFeature.AllowUserToAddRows = False
        dgvFeature.AllowUserToDeleteRows = False
        btnImportFeatures.Enabled = False
      End If

      dgvFeature.AllowUserToResizeRows = False
      ' Column 0 is narrowed to 30 pixels.
      dgvFeature.Columns(0).Width = 30

      ' Group and view-state visibility is applied now that binding has created the columns.
      TurnDGVColumnsOnOff()

      ' If the defination changes, we want to update the grid.
      AddHandler CType(layer, FeatureLayer).FeatureChanged, AddressOf RefreshDGVFromSource
      ' Both handlers are removed in LayerProperties_FormClosing. Any handler added here
      ' needs a matching RemoveHandler there.
      AddHandler CType(layer, FeatureLayer).FeatureTableLoaded, AddressOf RefreshDGVFromSource

      ' For the table values,.the date and time stamp data type, DateTimeDescription, requires a special formatting
      AddHandler dgvFeature.CellFormatting, AddressOf dgvFeature_CellFormatting

      ' Labelling controls are enabled only when the layer allows labels. Setting Checked here
      ' raises chkLabelFeatures_CheckedChanged, which is ignored while loading.
      If featLayer.AllowLabelFeatures Then
        chkLabelFeatures.Enabled = True
        btnLabelFeatures.Enabled = True
        chkLabelFeatures.Checked = CType(_layer, FeatureLayer).LabelFeatures
      Else
        chkLabelFeatures.Enabled = False
        btnLabelFeatures.Enabled = False
      End If
    Else
      ' Removing the tab means GotoTab(FeatureTab) later does nothing.
      tabControl.TabPages.Remove(tabFeatures)
      chkLabelFeatures.Enabled = False
      btnLabelFeatures.Enabled = False
    End If

    ' Add surface controls
    If _layer.UsesSurfaceFill Then
      Dim sFill As SurfaceFill = _layer.SurfaceFill
      gbSurfaceFill.Enabled = True

      ' The slider runs from 0 to 100 and alpha from 0 to 255. Alpha 255 gives 100, and alpha 128
      ' gives 50.196, stored as 50. With no fill, alpha stays 0 and the slider reads 0.
      Dim alpha As Integer = 0
      If Not sFill Is Nothing Then alpha = sFill.Alpha
      tbTransparency.Value = 100.0! * (alpha / 255.0!)

      cboStretch.Items.Add("Stretched")
      cboStretch.Items.Add("Discrete")
      If sFill IsNot Nothing Then
        ' Item 0 is Stretched and item 1 is Discrete; GetIsStretched and
        ' cboStretch_SelectedIndexChanged both rely on that order.
        If sFill.IsStretchedRamp Then cboStretch.SelectedIndex = 0 Else cboStretch.SelectedIndex = 1
      End If

      cbScreenHistogram.Visible = True
      If sFill IsNot Nothing Then cbScreenHistogram.Checked = sFill.RegenerateForScreen

      If TypeOf _layer Is InterpolatedLayer Then
        Dim il As InterpolatedLayer = CType(_layer, InterpolatedLayer)
        chkSurface.Enabled = True
        chkSurface.Checked = il.PlotSurface
      Else
        chkSurface.Enabled = False
        ' Layers that are not interpolated always plot the surface, so the box is shown checked
        ' and cannot be changed.
        chkSurface.Checked = True
      End If

      chkHillShade.Enabled = True
      lblZFactor.Enabled = True
      cboZFactor.Enabled = True
      btnHillshade.Enabled = True
      ' Hillshade and contour values are read from Symbology here, while UpdateHillshade and
      ' UpdateContours write them back through the layer's HillshadeProperties and
      ' ContourProperties.
      chkHillShade.Checked = _layer.Symbology.HillshadeProperties.PlotHillshade
      cboZFactor.Text = _layer.Symbology.HillshadeProperties.ZFactor.ToString

      chkContours.Enabled = True
      cboContourInterval.Enabled = True
      lblContourColor.Enabled = True
      lblInterval.Enabled = True
      btnContour.Enabled = True
      chkContours.Checked = _layer.Symbology.ContourProperties.PlotContours
      cboContourInterval.Text = _layer.Symbology.ContourProperties.Interval.ToString
    Else
      gbSurfaceFill.Enabled = False
    End If

    ' From here on, the guarded handlers write user changes into the layer.
    _loadingData = False
  End Sub

  ''' <summary>
  ''' Hooked in the constructor only for feature layers, so _dt is always set when this runs. Values
  ''' in interface-typed columns are replaced by their ToString text so the grid can display them;
  ''' values in other columns pass through unchanged.
  ''' </summary>
  Private Sub dgvFeature_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs)
    ' Abort processing if data not initialized
    If e.RowIndex = -1 Then Exit Sub
    ' RefreshDGVFromSource updates _dt when it rebinds the grid.
    ' The bound check keeps the index inside it.
    If e.ColumnIndex = -1 OrElse e.ColumnIndex > _dt.Columns.Count - 1 Then Exit Sub
    ' Get the data type of the column
    Dim columnDataType As Type = _dt.Columns(e.ColumnIndex).DataType

    ' Handle interface data type
    ' - The date and time stamp data type, DateTimeDescription, is defined as an interface and not a date time data type, which is a class. Since the cell formatting is based on type,.the type must match exactly.
    If e.Value Is Nothing = False AndAlso columnDataType.IsInterface = True Then
      e.Value = e.Value.ToString
    End If
  End Sub

  ''' <summary>
  ''' Context menu and placement are set on Load. With an owner, only the saved size is reused and
  ''' the dialog is positioned relative to the owner; without one, both the saved position and the
  ''' saved size are applied.
  ''' </summary>
  Private Sub LayerProperties_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    ' Setup the context menus
    _featureContextMenu = New ContextMenu
    _featureContextMenu.MenuItems.Add("Zoom to Selected Feature(s)", AddressOf mnuZoomToLayer)
    _featureContextMenu.MenuItems.Add("Copy Selected Feature(s) points to Clipboard", AddressOf mnuCopyFeaturePointsToClipboard)
    dgvFeature.ContextMenu = _featureContextMenu

    ' Position and size the forms
    If _ownerForm IsNot Nothing Then
      Utility.Form.PositionDialog(_ownerForm, Me, My.Settings.FeatureLayerPropertiesSize)
      ' Making the owner form the Owner keeps this dialog above it.
      Me.Owner = _ownerForm
    Else
      Utility.Form.PositionForm(Me, My.Settings.FeatureLayerPropertiesPosition, My.Settings.FeatureLayerPropertiesSize)
    End If
  End Sub

  ''' <summary>
  ''' These values identify tabs and are not TabPage indices. GotoTab matches the page objects
  ''' because the Features and Raster Sources pages can be removed.
  ''' </summary>
  Enum LayerPropertyTab
    SymbologyTab = 0
    FeatureTab = 1
    RasterSourceTab = 2
  End Enum

  ''' <summary>
  ''' Does nothing when the requested page was removed in the constructor.
  ''' </summary>
  Public Sub GotoTab(ByVal tab As LayerPropertyTab)
    If tab = LayerPropertyTab.SymbologyTab AndAlso tabControl.TabPages.Contains(tabSymbology) Then
      tabControl.SelectedTab = tabSymbology
    ElseIf tab = LayerPropertyTab.FeatureTab AndAlso tabControl.TabPages.Contains(tabFeatures) Then
      tabControl.SelectedTab = tabFeatures
    ElseIf tab = LayerPropertyTab.RasterSourceTab AndAlso tabControl.TabPages.Contains(tabRasterSources) Then
      tabControl.SelectedTab = tabRasterSources
    End If
  End Sub

  ''' <summary>
  ''' Grid columns are matched to table columns by header text. Grid columns with no matching table
  ''' column, or whose table column is not a CustomDataColumn, keep their current visibility. A
  ''' hidden group wins over the column's own ViewState.
  ''' </summary>
  Private Sub TurnDGVColumnsOnOff()
    ' Find column groups that are hidden within the entire table (one column can be part of many groups)
    For dgvColumn As Integer = 0 To dgvFeature.Columns.Count - 1
      ' IndexOf looks up the table column by name and returns -1 when no column has that name, for
      ' example if a header was renamed.
      Dim tableIndex As Integer = _dt.Columns.IndexOf(dgvFeature.Columns(dgvColumn).HeaderText)
      If tableIndex <> -1 Then
        Dim column As DataColumn = _dt.Columns(tableIndex)
        If TypeOf column Is CustomDataColumn Then
          Dim customColumn As CustomDataColumn = column
          If customColumn.Group IsNot Nothing AndAlso Not customColumn.Group.IsVisible Then
            ' Hide if any of the groups the column is part of are not visible
            dgvFeature.Columns(dgvColumn).Visible = False
          Else
            If (customColumn.ViewState = DataColumnViewState.GrayedOut) Then
              ' Show all the columns that are part of a group that is hiding the column
              dgvFeature.Columns(dgvColumn).Visible = True
              ' GrayedOut columns stay visible, but their cells take the header background colour
              ' so they stand apart from ordinary columns.
              dgvFeature.Columns(dgvColumn).DefaultCellStyle.BackColor = dgvFeature.ColumnHeadersDefaultCellStyle.BackColor
            ElseIf (customColumn.ViewState = DataColumnViewState.Invisible) Then
              ' Don't show because column view is set to invisible
              dgvFeature.Columns(dgvColumn).Visible = False
            Else
              ' Otherwise show the column
              dgvFeature.Columns(dgvColumn).Visible = True
            End If
          End If
        End If
      End If
    Next
  End Sub

  ''' <summary>
  ''' Handles both FeatureChanged and FeatureTableLoaded; a sender that is not a FeatureLayer is
  ''' ignored. If the layer now returns a different table object, the grid is rebound and column
  ''' visibility is applied again; if it is the same object, the grid only repaints.
  ''' </summary>
  Private Sub RefreshDGVFromSource(sender As Object, ev As EventArgs)

    Dim featLayer As FeatureLayer = TryCast(sender, FeatureLayer)
    If Not featLayer Is Nothing Then
      Dim newTable As DataTable = featLayer.FeatureTable
      If dgvFeature.DataSource IsNot newTable Then
        ' _dt is updated before the rebind so that CellFormatting, raised during the rebind,
        ' indexes the new table's columns.
        _dt = newTable
        dgvFeature.DataSource = newTable ' Table has changed (this check enables the new table event to draw!)
        TurnDGVColumnsOnOff()
      Else
        dgvFeature.Refresh() ' Table values have changed
      End If
    End If


  End Sub
  ''' <summary>
  ''' Position and size are saved only in the Normal window state, so a maximised or minimised size
  ''' is never stored.
  ''' </summary>
  Private Sub LayerProperties_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing

    ' Save position and size if window is not maxmized or minimized
    If Me.WindowState = FormWindowState.Normal Then
      My.Settings.FeatureLayerPropertiesPosition = Me.Location
      My.Settings.FeatureLayerPropertiesSize = Me.Size
      My.Settings.Save()
    End If

    If TypeOf _layer Is FeatureLayer Then
      ' Unhooking stops the layer, which outlives this form, from calling back into a closed grid.
      RemoveHandler CType(_layer, FeatureLayer).FeatureChanged, AddressOf RefreshDGVFromSource
      RemoveHandler CType(_layer, FeatureLayer).FeatureTableLoaded, AddressOf RefreshDGVFromSource
    End If
  End Sub


  Private Sub dgvFeature_DataBindingComplete(sender As Object, e As DataGridViewBindingCompleteEventArgs) Handles dgvFeature.DataBindingComplete
    ' Clears the row selection the grid makes after binding, so the grid starts with no rows
    ' selected.
    dgvFeature.ClearSelection()
  End Sub


  Private Sub dgvFeature_MouseClick(sender As Object, e As MouseEventArgs) Handles dgvFeature.MouseClick

  End Sub

  Public Sub mnuZoomToLayer(sender As Object, e As EventArgs)
    ' Zooms to the grid's selected rows without changing the layer's selection set;
    ' btnZoomToSelected_Click changes that set.
    SharedData.RASMapperZoom(SelectedFeaturesExtent, 1)
  End Sub

  ''' <summary>
  ''' Starts from Nothing and widens the extent with each selected row's feature through
  ''' MaximumExtent. With no rows selected, Nothing is passed to BufferZoomExtent.
  ''' </summary>
  Private Function SelectedFeaturesExtent() As Extent
    Dim ext As Extent = Nothing
    For Each row As DataGridViewRow In dgvFeature.SelectedRows
      Dim fid As Integer = DGVIndexOf(row)
      Dim feat As Feature = TryCast(_layer, FeatureLayer)?.Feature(fid)
      ext = Utilities.Vector.MaximumExtent(ext, feat)
    Next
    Return CType(_layer, FeatureLayer).BufferZoomExtent(ext)
  End Function

  ''' <summary>
  ''' The bound table row's position is used as the FID, so grid sorting does not change it. Rows
  ''' without a bound table row fall back to a linear scan, which returns -1 when the row is not
  ''' in the grid.
  ''' </summary>
  Private Function DGVIndexOf(ByVal dgvRow As DataGridViewRow) As Integer
    Dim drv As DataRowView = TryCast(dgvRow.DataBoundItem, DataRowView)
    ' Example: after a sort that shows table row 5 at grid position 0, this still returns 5.
    If drv IsNot Nothing AndAlso _dt IsNot Nothing Then Return _dt.Rows.IndexOf(drv.Row)
    ' A row without a DataRowView falls back to its grid position.
    For i As Integer = 0 To dgvFeature.Rows.Count - 1
      If dgvRow.Equals(dgvFeature.Rows(i)) Then
        Return i
      End If
    Next
    Return -1
  End Function

  Public Sub mnuCopyFeatureToClipboard(ByVal sender As Object, ByVal e As EventArgs)
  End Sub

  Public Sub mnuCopyFeatureFromClipboard(ByVal sender As Object, ByVal e As EventArgs)
  End Sub

  Public Sub mnuCopyFeaturePointsToClipboard(ByVal sender As Object, ByVal e As EventArgs)
    ' Builds text for each FID: a line "FID= n", then the feature's tab-separated coordinates for
    ' Point, Polyline or Points features. Other feature types get only the FID line.
    Dim _selectedFIDs As List(Of Integer) = SelectedFIDs()

    If _selectedFIDs.Count = 0 Then
      MsgBox("No features selected")
    Else
      Dim sb As New StringBuilder
      For Each fid As Integer In _selectedFIDs
        Dim feat As Feature = TryCast(_layer, FeatureLayer)?.Feature(fid)
        ' An empty format string gives the plain number, for example "FID= 12".
        sb.AppendLine("FID= " & Format(fid, ""))
        If TypeOf feat Is Point Then
          sb.Append(CType(feat, Point).ToTabSString & ControlChars.NewLine)
        ElseIf TypeOf feat Is Polyline Then
          sb.Append(CType(feat, Polyline).ToTabSString & ControlChars.NewLine)
        ElseIf TypeOf feat Is Points Then
          sb.Append(CType(feat, Points).ToTabSString & ControlChars.NewLine)
        End If
      Next

      If sb.Length = 0 Then
        MsgBox("No feature points were copied to the clipboard")
      Else
        Clipboard.SetText(sb.ToString)
      End If
    End If
  End Sub

  ''' <summary>
  ''' Returns the selected rows' FIDs in ascending order. A row that cannot be resolved adds -1.
  ''' </summary>
  Private Function SelectedFIDs() As List(Of Integer)
    Dim _selectedFIDs As New List(Of Integer)
    For Each row As DataGridViewRow In dgvFeature.SelectedRows
      Dim fid As Integer = DGVIndexOf(row)
      _selectedFIDs.Add(fid)
    Next

    ' If zero rows are selected and there is exactly one row, select that row.
    ' Otherwise, do nothing.
    If dgvFeature.SelectedRows.Count = 0 And dgvFeature.Rows.Count = 1 Then _selectedFIDs.Add(0)

    ' Example: selecting the rows for table rows 7 and 2, in that order, returns {2, 7}.
    _selectedFIDs.Sort()
    Return _selectedFIDs
  End Function

  ''' <summary>
  ''' After a right-click, the Show Selected filter is applied again, because the click can change
  ''' which rows are selected.
  ''' </summary>
  Private Sub dgvFeature_MouseUp(sender As Object, e As MouseEventArgs) Handles dgvFeature.MouseUp
    If e.Button = MouseButtons.Right Then
      dgvFeaturesRefresh()
    End If
  End Sub

  ''' <summary>
  ''' Writes back only when the grid has focus, so selection changes made from code, as in
  ''' UpdateDGVFromSelectedFeatures, do not rewrite the layer's selection.
  ''' </summary>
  Private Sub dgvFeature_SelectionChanged(sender As Object, e As EventArgs) Handles dgvFeature.SelectionChanged
    If dgvFeature.Focused Then
      ' Make sure grid was selected. Otherwise, dgvFeaturesRefresh repeliciously calls SelectionChanged. 

      ' Clear existing selected features
      Dim featLayer As FeatureLayer = CType(_layer, FeatureLayer)
      ' The layer selection is rebuilt from scratch, so it ends up matching the grid exactly
      ' rather than being merged with it.
      featLayer.ClearSelection()

      For Each row As DataGridViewRow In dgvFeature.SelectedRows
        Dim FID As Integer = DGVIndexOf(row)
        ' Rows whose FID cannot be resolved are skipped.
        If FID <> -1 Then
          featLayer.AddSelected(FID)
        End If
      Next
      SharedData.RasMapper?.RefreshPlot(True)
    End If
  End Sub

  ''' <summary>
  ''' Works the opposite way to dgvFeature_SelectionChanged: the layer's selected FIDs decide which
  ''' grid rows are selected.
  ''' </summary>
  Public Sub UpdateDGVFromSelectedFeatures()
    Dim featLayer As FeatureLayer = CType(_layer, FeatureLayer)

    ' Deselecting all features in the grid triggers the SelectionChanged event. Any selected feature are
    ' removed from the selected layer when the SelectionChanged event is triggered. Therefore, the code below is required.
    For Each row As DataGridViewRow In dgvFeature.SelectedRows
      row.Selected = False
    Next

    ' Rows are matched through DGVIndexOf, so a sorted grid still selects the right rows.
    For Each row As DataGridViewRow In dgvFeature.Rows
      If featLayer.SelectedFeatures.Contains(DGVIndexOf(row)) Then row.Selected = True
    Next
  End Sub

  ''' <summary>
  ''' Replaces the layer's selection with the grid's selected FIDs and then zooms. With no rows
  ''' selected and exactly one row in the grid, SelectedFIDs supplies FID 0.
  ''' </summary>
  Private Sub btnZoomToSelected_Click(sender As Object, e As EventArgs) Handles btnZoomToSelected.Click
    TryCast(_layer, FeatureLayer)?.SelectedFeatures.ClearSelection()
    TryCast(_layer, FeatureLayer)?.SelectedFeatures.AddRange(SelectedFIDs)
    TryCast(_layer, FeatureLayer)?.ZoomToSelected()
  End Sub


  ''' <summary>
  ''' Checks the live edit state, because it may have changed since the dialog opened.
  ''' </summary>
  Private Sub btnImportFeatures_Click(sender As Object, e As EventArgs) Handles btnImportFeatures.Click
    ' Abort if not in edit mode (button should be disabled anyway if not in edit mode)
    If Not _layer.IsEditingData Then
      MessageBox.Show("The layer must be in edit mode to import features.")
      btnImportFeatures.Enabled = False
      Exit Sub
    End If

    Dim dialog As New OpenFileDialog()
    With dialog
      .Title = "Browse for files"
      ' Starting folder: the add-data folder if it exists; otherwise the folder of the RasMap
      ' file; and if that lookup throws, the user's Documents folder.
      If IO.Directory.Exists(SharedData.AddDataFolder) Then .InitialDirectory = SharedData.AddDataFolder
      If .InitialDirectory = "" Then
        Try
          .InitialDirectory = IO.Path.GetDirectoryName(SharedData.RasMapFilename)
        Catch
          .InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyDocuments
        End Try
      End If
      .Filter = "Shapefile (*.shp)|*.shp"
      .Multiselect = True
      .FilterIndex = 1
      .RestoreDirectory = False
    End With
    ' Cancelling leaves the layer unchanged.
    If dialog.ShowDialog <> DialogResult.OK Then Exit Sub
    Dim fileList As String() = dialog.FileNames
    For Each filename In fileList
      ' Each chosen shapefile is loaded and appended to this layer, in the order the dialog
      ' returns the files.
      Dim importedLayer As FeatureLayer = ShapefileStorage.LoadFeatureLayerShell(filename)
      TryCast(_layer, FeatureLayer)?.AppendFeatureTable(importedLayer)
    Next
  End Sub
  Private Sub chkShowSelected_CheckedChanged(sender As Object, e As EventArgs) Handles chkShowSelected.CheckedChanged
    dgvFeaturesRefresh()
  End Sub


  ''' <summary>
  ''' With Show Selected checked, only selected rows stay visible; unchecking it shows every row
  ''' again.
  ''' </summary>
  Sub dgvFeaturesRefresh()
    ' Layout is suspended so hiding many rows does not re-layout the grid once per row.
    dgvFeature.SuspendLayout()
    If chkShowSelected.Checked Then
      For Each row As DataGridViewRow In dgvFeature.Rows
        ' The grid refuses to hide the row that holds the current cell, so the current cell is
        ' cleared before an unselected row is hidden.
        If Not row.Selected Then dgvFeature.CurrentCell = Nothing
        row.Visible = row.Selected
      Next
    Else
      For Each row As DataGridViewRow In dgvFeature.Rows
        row.Visible = True
      Next
    End If
    dgvFeature.ResumeLayout()
  End Sub

  Private Sub btnSelectPointSymbol_Click(sender As Object, e As EventArgs) Handles btnSelectPointSymbol.Click
    Dim frm As New SelectPointSymbol(_layer.Symbology.PointSymbol)
    frm.StartPosition = FormStartPosition.CenterParent
    If DialogResult.OK = frm.ShowDialog(Me) Then
      ' GetModified returns a new Symbology, which is assigned back to the layer. The legend and
      ' the map are then replotted so both show the new symbol.
      _layer.Symbology = _layer.Symbology.GetModified(frm.PointSymbol)
      SharedData.RasMapper.ReplotLegend()
      SharedData.RASMapperReplot()
    End If
  End Sub
  Private Sub btnSelectPointSymbol_Paint(sender As Object, e As PaintEventArgs) Handles btnSelectPointSymbol.Paint
    If _layer.UsesPointSymbol Then
      Dim g As Graphics = e.Graphics
      ' The symbol preview is inset 2 pixels on each side of the button's client area.
      Dim rect As Rectangle = New Rectangle(2, 2, btnSelectPointSymbol.ClientSize.Width - 4, btnSelectPointSymbol.ClientSize.Height - 4)
      _layer.Symbology.PointSymbol.Plot(g, rect)
    End If
  End Sub

  Private Sub btnSelectPen_Click(sender As Object, e As EventArgs) Handles btnSelectPen.Click
    Dim frm As New SelectPen(_layer.Symbology.Pen)
    frm.StartPosition = FormStartPosition.CenterParent
    If DialogResult.OK = frm.ShowDialog(Me) Then
      _layer.Symbology = _layer.Symbology.GetModified(frm.Pen)
      SharedData.RasMapper.ReplotLegend()
      SharedData.RASMapperReplot()
    End If
  End Sub
  Private Sub btnSelectPen_Paint(sender As Object, e As PaintEventArgs) Handles btnSelectPen.Paint
    If _layer.UsesPen Then
      Dim g As Graphics = e.Graphics
      ' The pen sample is a horizontal line at mid-height, 8 pixels in from each edge.
      Dim ypos As Integer = btnSelectPen.Height \ 2
      g.DrawLine(_layer.Symbology.Pen, 8, ypos, btnSelectPen.Width - 8, ypos)
    End If
  End Sub

  Private Sub btnSelectBrush_Click(sender As Object, e As EventArgs) Handles btnSelectBrush.Click
    Dim frm As New SelectBrush(_layer.Symbology.PolygonBrush)
    frm.StartPosition = FormStartPosition.CenterParent
    If DialogResult.OK = frm.ShowDialog(Me) Then
      _layer.Symbology = _layer.Symbology.GetModifiedPolyBrush(frm.Brush)
      SharedData.RasMapper.ReplotLegend()
      SharedData.RASMapperReplot()
    End If
  End Sub
  Private Sub btnSelectBrush_Paint(sender As Object, e As PaintEventArgs) Handles btnSelectBrush.Paint
    If _layer.UsesBrush Then
      Dim g As Graphics = e.Graphics
      ' The brush sample is inset 4 pixels on each side.
      Dim rect As Rectangle = New Rectangle(4, 4, btnSelectBrush.ClientSize.Width - 8, btnSelectBrush.ClientSize.Height - 8)
      g.FillRectangle(_layer.Symbology.PolygonBrush, rect)
    End If
  End Sub

  Private Sub chkLabelFeatures_CheckedChanged(sender As Object, e As EventArgs) Handles chkLabelFeatures.CheckedChanged
    ' Also runs when btnLabelFeatures_Click sets Checked to True after the label dialog returns
    ' OK.
    If Not _loadingData AndAlso _layer IsNot Nothing Then
      CType(_layer, FeatureLayer).LabelFeatures = chkLabelFeatures.Checked
      SharedData.RASMapperReplot()
    End If
  End Sub

  Private Sub btnLabelFeatures_Click(sender As Object, e As EventArgs) Handles btnLabelFeatures.Click

    Dim flayer As FeatureLayer = CType(_layer, FeatureLayer)

    ' When labelling is off, default label fields are chosen by layer type before the label dialog
    ' opens.
    If Not flayer.LabelFeatures Then

      If TypeOf flayer Is RASXS Then
        flayer.SetLabelFeatures("River Station")
      ElseIf TypeOf flayer Is RASRiver Then
        flayer.SetLabelFeatures("River", "Reach")
      ElseIf TypeOf (flayer) Is RASErrors Then
        flayer.SetLabelFeatures("Description")
      Else
        flayer.SetLabelFeatures("Name")
      End If
    End If

    Dim _attributeLabelProperties As New AttributeLabelProperties
    _attributeLabelProperties.ShowOptions(TryCast(_layer, FeatureLayer), _dt)
    If _attributeLabelProperties.DialogResult = DialogResult.OK Then
      chkLabelFeatures.Checked = True
    End If

  End Sub

  ''' <summary>
  ''' ItemCheck is raised before the check state changes, so e.NewValue, not the list's current
  ''' state, gives the new value.
  ''' </summary>
  Private Sub cklstPlotOptions_ItemCheck(sender As Object, e As ItemCheckEventArgs) Handles cklstPlotOptions.ItemCheck
    If Not _loadingData Then
      Dim [option] As PlotOption = TryCast(cklstPlotOptions.Items(e.Index), PlotOption)

      If [option] IsNot Nothing Then
        If e.NewValue = CheckState.Checked Then
          _layer.SelectedPlotOptions.Add([option])
        Else
          _layer.SelectedPlotOptions.Remove([option])
        End If

        SharedData.RASMapperReplot()
      End If

    End If
  End Sub

  Private Sub btnSource_Click(sender As Object, e As EventArgs) Handles btnSource.Click
    _layer.mnuOpenFolderInWindowsExplorer()
  End Sub

  Private Sub btnInfo_Click(sender As Object, e As EventArgs) Handles btnInfo.Click
    ' Information is shown only when the source file exists.
    If _layer.SourceFileExists Then Dim info As New GDALFileInfo(_layer.SourceFilename) : info.ShowInfo()
  End Sub


  Private Sub chkSurface_CheckedChanged(sender As Object, e As EventArgs) Handles chkSurface.CheckedChanged
    If Not _loadingData AndAlso _layer IsNot Nothing AndAlso TypeOf _layer Is InterpolatedLayer Then
      CType(_layer, InterpolatedLayer).PlotSurface = chkSurface.Checked
      ' The bitmap is marked for reset before DrawNode, so the layer redraws instead of reusing
      ' its old image.
      CType(_layer, InterpolatedLayer).ResetBitmap = True
      CType(_layer, InterpolatedLayer).DrawNode()
      SharedData.RASMapperReplot()
    End If
  End Sub

  Private Sub cbScreenHistogram_CheckedChanged(sender As Object, e As EventArgs) Handles cbScreenHistogram.CheckedChanged
    If Not _loadingData AndAlso _layer IsNot Nothing AndAlso _layer.UsesSurfaceFill Then
      ' ModifyRegenrate returns a new fill, which is assigned back; the cached bitmap is then
      ' reset and redrawn.
      _layer.SurfaceFill = DirectCast(_layer.SurfaceFill, SurfaceFill).ModifyRegenrate(cbScreenHistogram.Checked)
      _layer.ResetBitmap = True
      _layer.DrawNode()
      SharedData.RASMapperReplot()
    End If
  End Sub


  ''' <summary>
  ''' Draws combo item e.Index as a gradient strip of ColorScales.All(e.Index), with the scale's
  ''' name in 7-point text. The combo's items therefore have to be in the same order as
  ''' ColorScales.All.
  ''' </summary>
  Private Sub cboColor_DrawItem(sender As Object, e As DrawItemEventArgs)
    Dim g As Graphics = e.Graphics
    Dim itemBounds As Rectangle = e.Bounds
    Dim smallFont As New Font(Font.FontFamily, 7)

    e.DrawBackground()
    If (e.State And DrawItemState.Selected) > 0 Then
      g.FillRectangle(Brushes.LightBlue, itemBounds)
    Else
      g.FillRectangle(Brushes.White, itemBounds)
    End If

    If e.Index > -1 Then
      Dim cs As ColorScale = ColorScales.All(e.Index)

      ' Low value color and points
      Dim linGradBrushRect As New Rectangle(itemBounds.X, itemBounds.Y, itemBounds.Width, itemBounds.Height)
      Dim linGradBrush As New LinearGradientBrush(linGradBrushRect, Color.White, Color.Black, LinearGradientMode.Horizontal)
      Dim cb As New ColorBlend
      cb.Colors = cs.Colors.ToArray
      ' The blend positions come from the colour scale, so the colours are spread the way the
      ' scale defines rather than evenly.
      cb.Positions = cs.GetPositions(True)
      linGradBrush.InterpolationColors = cb

      Dim str As String = cs.Name
      ' The gradient is drawn 1 pixel inside the item bounds, leaving a border of the background
      ' colour.
      itemBounds = New Rectangle(itemBounds.X + 1, itemBounds.Y + 1, itemBounds.Width - 2, itemBounds.Height - 2)
      g.FillRectangle(linGradBrush, itemBounds)
      Dim textWidth As Integer = g.MeasureString(str, smallFont).Width
      Dim textHeight As Integer = g.MeasureString(str, smallFont).Height
      Dim bndsTextBox As Rectangle = New Rectangle(itemBounds.X + 2, itemBounds.Y, textWidth, textHeight)
      Dim bsTransBlack As New SolidBrush(Color.FromArgb(50, 255, 255, 255))
      Dim bsBlack As New SolidBrush(Color.Black)
      g.DrawString(str, smallFont, bsBlack, itemBounds.X + 1, itemBounds.Y)
    End If

    e.DrawFocusRectangle()
  End Sub

  ''' <summary>
  ''' Uses the horizontal layout. Example: with a 400 x 80 client area, rect is X 70, Y 10, width
  ''' 400 - 60 - 6 - 10 = 324, height 80 - 20 = 60.
  ''' </summary>
  Private Sub picSurfaceFill_Paint(sender As Object, e As PaintEventArgs) Handles picSurfaceFill.Paint
    If _layer.UsesSurfaceFill Then
      Dim g As Graphics = e.Graphics
      Dim verticalColorBar As Boolean = False
      Dim legendMargin As Integer = 10
      Dim rect As Rectangle
      If verticalColorBar = True Then
        rect = New Rectangle(legendMargin * 2, legendMargin \ 2, picSurfaceFill.ClientSize.Width - legendMargin * 4, picSurfaceFill.ClientSize.Height - legendMargin * 3)
      Else
        Dim w As Integer = 6
        rect = New Rectangle(legendMargin * w + 10, legendMargin, picSurfaceFill.ClientSize.Width - legendMargin * w - 6 - 10, picSurfaceFill.ClientSize.Height - legendMargin * 2)
      End If
      Dim sf As SurfaceFill = _layer.SurfaceFill
      sf.PlotLegend(g, rect, verticalColorBar)
      sf.PlotLegendValues(g, rect, verticalColorBar, 8)
    End If
  End Sub

  ''' <summary>
  ''' Index 0 is Stretched, matching the item order set in the constructor.
  ''' </summary>
  Private Function GetIsStretched() As Boolean
    If cboStretch.SelectedIndex = 0 Then
      Return True
    Else
      Return False
    End If
  End Function

  Private Sub btnSelectSurfaceFill_Click(sender As Object, e As EventArgs) Handles btnSelectSurfaceFill.Click, picSurfaceFill.Click

    ' Existing statistics of layer
    Dim minValue As Double
    Dim maxValue As Double
    ' The exact type is compared here, so subclasses of RASResultsMap or TerrainLayer take the NaN
    ' branch.
    If (_layer.GetType() = GetType(RASResultsMap)) Then
      CType(_layer, RASResultsMap).GetColorStatsOrReasonableDefaults(minValue, maxValue)
    ElseIf (_layer.GetType() = GetType(TerrainLayer)) Then
      Dim terrain As TerrainLayer = CType(_layer, TerrainLayer)
      Dim lyrCellSize As Double = Double.NaN
      Dim lyrZUnits As Double = Double.NaN
      terrain.GetStatistics(minValue, maxValue, lyrCellSize, lyrZUnits)
    Else
      minValue = Double.NaN
      maxValue = Double.NaN
    End If

    Dim _sfe As SurfaceFill = _layer.SurfaceFill
    Dim _defaultIsStretchedRamp As Boolean = GetIsStretched()
    Dim _showRegen As Boolean = False
    If TypeOf (_layer) Is RASResultsMap Then
      Dim r As RASResultsMap = CType(_layer, RASResultsMap)
      ' The regenerate option is offered only for LaplacianU and LaplacianV result maps.
      If r.MapType = Mapping.MapTypes.LaplacianU OrElse r.MapType = Mapping.MapTypes.LaplacianV Then
        _showRegen = True
      End If
    End If

    Dim frm As New SetSurfaceFill(_layer.SurfaceFill, _showRegen)
    Utility.Form.PositionDialog(Me, frm)

    ' Show the dialog
    If DialogResult.OK = frm.ShowDialog(Me) Then
      Dim sf As SurfaceFill = frm.GetSurfaceFill
      ' The Screen Histogram checkbox decides the regenerate setting, whatever the dialog returns.
      sf = sf.ModifyRegenrate(cbScreenHistogram.Checked)
      _layer.SurfaceFill = sf
      ' Invalidate followed by Refresh repaints the preview immediately instead of waiting for the
      ' next paint cycle.
      picSurfaceFill.Invalidate()
      picSurfaceFill.Refresh()
      SharedData.RasMapper?.ReplotLegend()
      SharedData.RASMapperReplot()
    End If
  End Sub

  ''' <summary>
  ''' Runs on every index change, including the one made in the constructor, because it does not
  ''' check _loadingData.
  ''' </summary>
  Private Sub cboStretch_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboStretch.SelectedIndexChanged
    Dim newStrechValues As Boolean

    If cboStretch.SelectedIndex = 0 Then
      newStrechValues = True
    Else
      newStrechValues = False
    End If

    _layer.SurfaceFill = DirectCast(_layer.SurfaceFill, SurfaceFill).GetModified(newStrechValues)
    picSurfaceFill.Invalidate()
    picSurfaceFill.Refresh()
    _layer.ResetBitmap = True
    SharedData.RasMapper?.ReplotLegend()
    SharedData.RASMapperReplot()
  End Sub

  Private Sub tbTransparency_Scroll(sender As Object, e As EventArgs) Handles tbTransparency.Scroll
    If Not _loadingData Then
      Dim sf As SurfaceFill = _layer.SurfaceFill
      ' The new fill keeps the colour values and stretch mode and changes only the alpha. Example:
      ' slider 50 gives 50 / 100 x 255 = 127.5, which CByte rounds to 128.
      _layer.SurfaceFill = New SurfaceFill(sf.ColorScale.GetModified(CByte(tbTransparency.Value / 100.0# * 255.0#)), sf.ColorValues, sf.IsStretchedRamp, False)
      ' While dragging, only the legend is repainted; the map is replotted in
      ' tbTransparency_MouseUp.
      UpdateLegend()
    End If
  End Sub

  Private Sub tbTransparency_MouseUp(sender As Object, e As MouseEventArgs) Handles tbTransparency.MouseUp
    ' Replotting once on release avoids a full map redraw for every scroll step.
    If Not _loadingData Then UpdatePlot()
  End Sub

  Private Sub UpdateLegend()
    picSurfaceFill.Invalidate()
    picSurfaceFill.Refresh()
  End Sub

  Private Sub UpdatePlot()
    ' The wait cursor is shown during the replot and restored when the Using block ends.
    Using New WaitCursor(Me)
      SharedData.RasMapper.ReplotLegend()
      SharedData.RASMapperReplot()
    End Using
  End Sub


  Private Sub chkContours_CheckedChanged(sender As Object, e As EventArgs) Handles chkContours.CheckedChanged
    UpdateContours()
  End Sub

  Private Sub cboContourInterval_Leave(sender As Object, e As EventArgs) Handles cboContourInterval.Leave
    UpdateContours()
  End Sub

  ''' <summary>
  ''' Accepts digits, a single decimal point and Backspace. Enter applies the interval. Every other
  ''' key, including a minus sign, is dropped.
  ''' </summary>
  Private Sub cboContourInterval_KeyPress(sender As Object, e As KeyPressEventArgs) Handles cboContourInterval.KeyPress
    If Not Char.IsNumber(e.KeyChar) AndAlso Not Char.IsDigit(e.KeyChar) Then
      If e.KeyChar = "." Then
        ' A second decimal point is refused, so "2.5" can be typed but "2.5.1" cannot.
        If cboContourInterval.Text.Contains(".") Then
          e.Handled = True
        End If
      ElseIf e.KeyChar = ChrW(Keys.Back) Then
        ' do nothing
      ElseIf e.KeyChar = ChrW(Keys.Enter) Then
        UpdateContours()
        e.Handled = True
      Else
        e.Handled = True
      End If
    End If
  End Sub

  Private Sub cboContourInterval_KeyUp(sender As Object, e As KeyEventArgs) Handles cboContourInterval.KeyUp
    If e.KeyCode.Equals(Keys.Enter) Then UpdateContours()
  End Sub

  Private Sub cboContourInterval_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboContourInterval.SelectedIndexChanged
    UpdateContours()
  End Sub

  ''' <summary>
  ''' Example: the text "2.5" with the box checked gives contours every 2.5 units, keeping the
  ''' current colour. Text that does not parse, or a value of 0 or less, leaves the contours
  ''' unchanged.
  ''' </summary>
  Private Sub UpdateContours()
    If _loadingData OrElse _layer Is Nothing Then Exit Sub
    ' Write new values
    Dim interval As Single
    If Single.TryParse(cboContourInterval.Text, interval) Then
      If Not Single.IsNaN(interval) AndAlso interval > 0 Then
        _layer.ContourProperties = New ContourProperties(chkContours.Checked, interval, _layer.ContourProperties.ColorARGB)
        _layer.DrawNode()
        SharedData.RasMapper?.ReplotLegend()
        SharedData.RASMapperReplot()
      End If
    End If
  End Sub

  ''' <summary>
  ''' The colour is chosen with the brush dialog, starting from a solid brush of the current contour
  ''' colour. Only the colour of ContourProperties changes.
  ''' </summary>
  Private Sub btnContour_Click(sender As Object, e As EventArgs) Handles btnContour.Click
    If _loadingData OrElse _layer Is Nothing Then Exit Sub
    ' Have the user select the color
    Dim c As SolidBrush = New SolidBrush(Color.FromArgb(_layer.ContourProperties.ColorARGB))
    Dim frm As New SelectBrush(c)
    frm.StartPosition = FormStartPosition.CenterParent
    If DialogResult.OK = frm.ShowDialog(Me) Then
      _layer.ContourProperties = _layer.ContourProperties.GetModified(frm.Brush.Color)
      SharedData.RasMapper?.ReplotLegend()
      ' Unlike the other contour changes, this refreshes the plot rather than calling
      ' RASMapperReplot.
      SharedData.RasMapper?.RefreshPlot()
    End If

    ' Move focus to some other control
    lblContourColor.Focus()
  End Sub

  Private Sub btnContour_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles btnContour.Paint
    If _loadingData OrElse _layer Is Nothing Then Exit Sub
    Dim g As Graphics = e.Graphics
    ' Swatch drawn 8 pixels inside the button edges.
    Dim rect As Rectangle = New Rectangle(8, 8, btnContour.ClientSize.Width - 16, btnContour.ClientSize.Height - 16)
    Dim fillBrush As New SolidBrush(_layer.ContourProperties.Color)
    g.FillRectangle(fillBrush, rect)
    fillBrush.Dispose()
    Dim borderWidth As Integer = 1
    ' A 1-pixel white border is drawn just outside the swatch.
    Dim ccb As Rectangle = New Rectangle(8 - borderWidth, 8 - borderWidth, btnContour.ClientSize.Width - 16 + borderWidth, btnContour.ClientSize.Height - 16 + 2 * borderWidth)
    Dim pn As Pen = New Pen(Color.White, borderWidth)
    g.DrawRectangle(pn, ccb)
    pn.Dispose()
  End Sub

#Region "Raster Sources"

  ''' <summary>
  ''' Called from the constructor only when the layer shows the Raster Sources tab. Columns are
  ''' created in code, and cells are later addressed through each column's Index.
  ''' </summary>
  Private Sub SetupSourcesDGV()
    Dim shadeColor As Color = Me.BackColor
    _infoFont = btnSource.Font
    dgvSources.SelectionMode = DataGridViewSelectionMode.FullRowSelect
    dgvSources.AllowUserToDeleteRows = False
    dgvSources.AllowUserToAddRows = False
    dgvSources.AllowUserToOrderColumns = False
    dgvSources.RowHeadersWidth = 15

    ' filename
    _filenameCol = New DataGridViewTextBoxColumn
    _filenameCol.HeaderText = "Filename"
    _filenameCol.ReadOnly = True
    _filenameCol.DefaultCellStyle.BackColor = shadeColor
    dgvSources.Columns.Add(_filenameCol)

    ' min
    _minCol = New DataGridViewTextBoxColumn
    _minCol.HeaderText = "Minimum"
    _minCol.ReadOnly = True
    _minCol.DefaultCellStyle.BackColor = shadeColor
    dgvSources.Columns.Add(_minCol)

    ' max
    _maxCol = New DataGridViewTextBoxColumn
    _maxCol.HeaderText = "Maximum"
    _maxCol.ReadOnly = True
    _maxCol.DefaultCellStyle.BackColor = shadeColor
    dgvSources.Columns.Add(_maxCol)

    ' mean
    _meanCol = New DataGridViewTextBoxColumn
    _meanCol.HeaderText = "Mean"
    _meanCol.ReadOnly = True
    _meanCol.DefaultCellStyle.BackColor = shadeColor
    dgvSources.Columns.Add(_meanCol)

    ' standard deviation
    _stdDevCol = New DataGridViewTextBoxColumn
    _stdDevCol.HeaderText = "Standard Deviation"
    _stdDevCol.ReadOnly = True
    _stdDevCol.DefaultCellStyle.BackColor = shadeColor
    dgvSources.Columns.Add(_stdDevCol)

    ' cell size
    _cellSizeCol = New DataGridViewTextBoxColumn
    _cellSizeCol.HeaderText = "Cell Size"
    _cellSizeCol.ReadOnly = True
    _cellSizeCol.DefaultCellStyle.BackColor = shadeColor
    dgvSources.Columns.Add(_cellSizeCol)

    ' cell rounding
    _roundCol = New DataGridViewTextBoxColumn
    _roundCol.HeaderText = "Rounding"
    _roundCol.ReadOnly = True
    _roundCol.DefaultCellStyle.BackColor = shadeColor
    dgvSources.Columns.Add(_roundCol)

    ' info
    _viewInfoCol = New DataGridViewButtonColumn()
    _viewInfoCol.HeaderText = "Info"
    _viewInfoCol.DefaultCellStyle.Font = _infoFont
    dgvSources.Columns.Add(_viewInfoCol)

    ' Set widths
    Dim w As Integer = 80
    _minCol.Width = w
    _maxCol.Width = w
    _meanCol.Width = w
    _stdDevCol.Width = w
    _cellSizeCol.Width = w
    _roundCol.Width = w
    _viewInfoCol.Width = 30
    ' Set before SetDGVSourceColumnWidths, which does nothing until the columns exist.
    _columnsLoaded = True
    SetDGVSourceColumnWidths()

    If TypeOf _layer Is TerrainLayer Then
      Dim terrain As TerrainLayer = CType(_layer, TerrainLayer)
      lblHdfFilename.Text = Utility.Form.AbbreviatedPath(terrain.SourceFilename, Me, lblHdfFilename)
      ' Terrain layers list their VRT file first, with blank cell size and rounding, then one row
      ' for each raster file with its cell size and rounding.
      AddSourceFileRaster(terrain.VRTFilename, "", "")
      For i As Integer = 0 To terrain.RasterFileCount - 1
        Dim tifFilename As String = terrain.RasterFileInfo(i).Filename
        Dim cellSize As Double = terrain.RasterFileCellSize(i)
        Dim rounding As String = terrain.RasterFileRounding(i)
        AddSourceFileRaster(tifFilename, cellSize.ToString, rounding)
      Next

    Else
      Dim sourceFilename As String = _layer.SourceFilename
      If IO.File.Exists(sourceFilename) Then
        lblHdfFilename.Text = Utility.Form.AbbreviatedPath(sourceFilename, Me, lblHdfFilename)
        AddSourceFileRaster(sourceFilename, "", "")
      Else
        ' When the source file is missing, no rows are added and the label shows "N/A".
        lblHdfFilename.Text = "N/A"
      End If
    End If

  End Sub

  ''' <summary>
  ''' Adds one row for filename. A missing file is marked "(Not Found)" and gets no statistics or
  ''' Info button text.
  ''' </summary>
  Private Sub AddSourceFileRaster(ByVal filename As String, ByVal cellSize As String, ByVal rounding As String)
    Try
      Dim row As DataGridViewRow = dgvSources.Rows(dgvSources.Rows.Add())
      Dim shortName As String = IO.Path.GetFileName(filename)
      If IO.File.Exists(filename) Then
        row.Cells(_filenameCol.Index).Value = shortName
      Else
        row.Cells(_filenameCol.Index).Value = shortName & " (Not Found)"
        Exit Sub
      End If

      ' Get the stats
      Dim minVal As Double, maxVal As Double, meanVal As Double, stdDevVal As Double
      GDALAssist.GDALRaster.GetStats(filename, minVal, maxVal, meanVal, stdDevVal, False)
      row.Cells(_minCol.Index).Value = minVal.ToString
      row.Cells(_maxCol.Index).Value = maxVal.ToString
      row.Cells(_meanCol.Index).Value = meanVal.ToString
      row.Cells(_stdDevCol.Index).Value = stdDevVal.ToString

      row.Cells(_cellSizeCol.Index).Value = cellSize
      row.Cells(_roundCol.Index).Value = rounding
      ' Gives the Info button cell its "i" caption; dgvSources_CellContentClick handles clicks on
      ' that column.
      row.Cells(_viewInfoCol.Index).Value = "i"
      row.Cells(_viewInfoCol.Index).ToolTipText = "view raster information summary"
    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' The filename column takes the width left after the fixed columns, with a minimum of 150.
  ''' Example: 900 - (6 x 80 + 30) - 15 - 8 - 1 = 366. At a width of 600 the result is 66, so 150 is
  ''' used.
  ''' </summary>
  Private Sub SetDGVSourceColumnWidths()
    If _columnsLoaded Then
      Dim w As Integer = dgvSources.Width - _minCol.Width - _maxCol.Width - _meanCol.Width - _stdDevCol.Width - _viewInfoCol.Width - _cellSizeCol.Width - _roundCol.Width - dgvSources.RowHeadersWidth - dgvSources.Columns.Count - 1
      w = Math.Max(w, 150)
      _filenameCol.Width = w
    End If
  End Sub

  ''' <summary>
  ''' Rebuilds the full path from the layer source's folder and the filename shown in the row. A row
  ''' marked "(Not Found)" does not match a file, so no information is shown.
  ''' </summary>
  Private Sub dgvSources_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgvSources.CellContentClick
    If e.RowIndex = -1 OrElse e.ColumnIndex <> _viewInfoCol.Index Then Exit Sub
    Dim terrainVRTFilename As String = _layer.SourceFilename
    If Not String.IsNullOrEmpty(terrainVRTFilename) Then
      Dim rasterFilename As String = IO.Path.GetDirectoryName(terrainVRTFilename) & IO.Path.DirectorySeparatorChar & dgvSources.Rows(e.RowIndex).Cells(_filenameCol.Index).Value
      If IO.File.Exists(rasterFilename) Then
        Dim info As New GDALFileInfo(rasterFilename)
        info.ShowInfo()
      End If
    End If
  End Sub

  ''' <summary>
  ''' The filename column is resized whenever the grid's size changes.
  ''' </summary>
  Private Sub dgvSources_SizeChanged(sender As Object, e As EventArgs) Handles dgvSources.Resize
    SetDGVSourceColumnWidths()
  End Sub

#End Region

  ''' <summary>
  ''' Same key rules as the contour interval box: digits, one decimal point, Backspace, and Enter to
  ''' apply.
  ''' </summary>
  Private Sub cboZFactor_KeyPress(sender As Object, e As KeyPressEventArgs) Handles cboZFactor.KeyPress
    If Not Char.IsNumber(e.KeyChar) AndAlso Not Char.IsDigit(e.KeyChar) Then
      If e.KeyChar = "." Then
        If cboZFactor.Text.Contains(".") Then
          e.Handled = True
        End If
      ElseIf e.KeyChar = ChrW(Keys.Back) Then
        ' do nothing
      ElseIf e.KeyChar = ChrW(Keys.Enter) Then
        UpdateHillshade()
        e.Handled = True
      Else
        e.Handled = True
      End If
    End If
  End Sub

  Private Sub cboZFactor_Leave(sender As Object, e As EventArgs) Handles cboZFactor.Leave
    UpdateHillshade()
  End Sub

  Private Sub cboZFactor_KeyUp(sender As Object, e As KeyEventArgs) Handles cboZFactor.KeyUp
    If e.KeyCode.Equals(Keys.Enter) Then UpdateHillshade()
  End Sub

  Private Sub cboZFactor_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboZFactor.SelectedIndexChanged
    UpdateHillshade()
  End Sub

  Private Sub chkHillShade_CheckedChanged(sender As Object, e As EventArgs) Handles chkHillShade.CheckedChanged
    UpdateHillshade()
  End Sub

  ''' <summary>
  ''' Any Exit Sub inside the Try still passes through Finally, so the cursor is always restored.
  ''' Unlike contours, a z-factor of 0 or less is accepted; only text that does not parse, or NaN,
  ''' is rejected.
  ''' </summary>
  Private Sub UpdateHillshade()
    Dim orig As Cursor = Me.Cursor
    Me.Cursor = Cursors.WaitCursor
    Try
      If _loadingData OrElse _layer Is Nothing Then Exit Sub
      Dim z As Single
      If Not Single.TryParse(cboZFactor.Text, z) Then Exit Sub
      If Single.IsNaN(z) Then Exit Sub
      Dim hsp As HillshadeProperties = _layer.HillshadeProperties
      ' Keeps the current azimuth and zenith and replaces only the on/off flag and the z-factor.
      _layer.HillshadeProperties = New HillshadeProperties(chkHillShade.Checked, hsp.Azimuth, hsp.Zenith, z)
      _layer.DrawNode()
      SharedData.RASMapperReplot()

    Catch ex As Exception
      Throw ex

    Finally
      Me.Cursor = orig
    End Try

  End Sub

  Private Sub btnHillshade_Click(sender As Object, e As EventArgs) Handles btnHillshade.Click
    ' Opens the full hillshade dialog for this layer modally.
    Dim frm As New Hillshade(_layer, Me)
    frm.ShowDialog()
  End Sub

  Private Sub LayerProperties_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged
    ' A maximum height of 0 means no height limit, so the error label wraps to the form's width
    ' less 30 pixels and grows downward.
    lblErrorMessage.MaximumSize = New Size(Me.Size.Width - 30, 0)
  End Sub

  ''' <summary>
  ''' Stores the layer's Symbology itself; btnPasteSymbology_Click clones it when applying it. Alpha
  ''' is copied only for interpolated layers and result maps.
  ''' </summary>
  Private Sub btnCopySymbology_Click(sender As Object, e As EventArgs) Handles btnCopySymbology.Click
    SharedData.CopiedSymbology = _layer.Symbology
    If TypeOf _layer Is InterpolatedLayer Then
      SharedData.CopiedAlpha = (TryCast(_layer, InterpolatedLayer)).Alpha
    ElseIf TypeOf _layer Is RASResultsMap Then
      SharedData.CopiedAlpha = (TryCast(_layer, RASResultsMap)).SurfaceFill.Alpha
    End If
  End Sub

  Private Sub btnPasteSymbology_Click(sender As Object, e As EventArgs) Handles btnPasteSymbology.Click
    If SharedData.CopiedSymbology IsNot Nothing Then
      UpdateSymbology(SharedData.CopiedSymbology)
    End If
  End Sub

  Private Sub ResetSymbology()
    _layer.ResetDefaultSymbology()
    UpdateLegend()
    UpdatePlot()
  End Sub

  Private Sub UpdateSymbology(ByVal newSymb As Symbology)
    If newSymb Is Nothing Then Exit Sub
    ' Applies a clone, so the source layer and this layer do not share one Symbology object.
    _layer.Symbology = newSymb.Clone

    ' Set the transparency
    Dim alpha As Integer = 0
    Dim sf As SurfaceFill = _layer.Symbology.SurfaceFill
    If Not sf Is Nothing Then alpha = sf.Alpha
    ' Setting Value from code does not raise Scroll, so the slider is brought into line here
    ' without rebuilding the fill.
    tbTransparency.Value = 100.0! * (alpha / 255.0!)

    UpdateLegend()
    UpdatePlot()
  End Sub

  ''' <summary>
  ''' Groups are passed to the checklist keyed by DisplayName, so Dictionary.Add requires display
  ''' names to be unique. The returned check states are matched back to groups by the same name.
  ''' </summary>
  Private Sub btnSelectColumnGroups_Click(sender As Object, e As EventArgs) Handles btnSelectColumnGroups.Click

    Dim featLayer As FeatureLayer = TryCast(_layer, FeatureLayer)
    If featLayer Is Nothing Then Exit Sub

    Dim uniqueColumnGroups As List(Of DataColumnGroup) = featLayer.GetUniqueColumnGroups
    Dim columnGroupsDict As New Dictionary(Of String, Boolean)

    ' Create dictionary from groups
    For Each group As DataColumnGroup In uniqueColumnGroups
      columnGroupsDict.Add(group.DisplayName, group.IsVisible)
    Next

    ' List the groups in the Checklist dialogue
    Dim groupChecklist As New Checklist(columnGroupsDict, "Select Visible Groups", Me)
    groupChecklist.ShowDialog()
    Dim newGroupsDict As Dictionary(Of String, Boolean) = groupChecklist.GetCheckedState

    ' Update group visibility with new check state
    For Each group As KeyValuePair(Of String, Boolean) In newGroupsDict
      Dim cGroup As KeyValuePair(Of String, Boolean) = group

      ' Names that match no group are skipped.
      Dim foundGroup As DataColumnGroup = uniqueColumnGroups.FirstOrDefault(Function(gr) gr.DisplayName = cGroup.Key)
      If foundGroup IsNot Nothing Then
        foundGroup.IsVisible = cGroup.Value
      End If
    Next

    ' Turn DGV columns on/off
    TurnDGVColumnsOnOff()

  End Sub

  Private Sub btnResetSymbology_Click(sender As Object, e As EventArgs) Handles btnResetSymbology.Click
    ResetSymbology()
  End Sub

  ''' <summary>
  ''' When this dialog is activated and the tree's selected node is not this layer, the layer is
  ''' selected in the tree and the legend is replotted.
  ''' </summary>
  Private Sub LayerProperties_Activated(sender As Object, e As EventArgs) Handles Me.Activated
    ' Check if the current layer is selected on the select node. If not update.
    If Not SharedData.RasMapper.tvw.SelectedNode.Equals(_layer) Then
      SharedData.RasMapper.tvw.SelectedNode = _layer
      SharedData.RasMapper.ReplotLegend()
    End If
  End Sub
End Class
