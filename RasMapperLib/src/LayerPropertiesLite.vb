' Provides a dialog that edits one map layer's surface fill: transparency, fill type, screen-based
' legend regeneration and, for interpolated layers, whether the surface is plotted. It also
' copies, pastes and resets symbology. The constructor loads the controls from the layer while
' _loadingData is set, so the handlers that check that flag skip writing back. After loading, each
' handler writes straight into the layer's SurfaceFill or Symbology, redraws the legend preview
' box, and asks SharedData.RasMapper to replot the legend and map. The form's location and size
' are saved in user settings when it closes.
Imports RasMapperLib.Mapping
Imports Geospatial.IO.GDAL.Readers
Imports Geospatial.Core
Imports geospatial.GDALAssist
Imports System.Xml
Imports System.ComponentModel.Design
Imports Geospatial.GDALAssist.Reader

Public Class LayerPropertiesLite

    Private _layer As Layer
    Private _isEditing As Boolean = False

    Private _dt As DataTable

    Private _featureContextMenu As ContextMenu

#Region " column setup "
    Private _columnsLoaded As Boolean = False
    Private _filenameCol As DataGridViewTextBoxColumn
    Private _minCol As DataGridViewTextBoxColumn
    Private _maxCol As DataGridViewTextBoxColumn
    Private _meanCol As DataGridViewTextBoxColumn
    Private _stdDevCol As DataGridViewTextBoxColumn
    Private _cellSizeCol As DataGridViewTextBoxColumn
    Private _roundCol As DataGridViewTextBoxColumn
    Private _viewInfoCol As DataGridViewButtonColumn
    Private _infoFont As Font
#End Region

    Private _dgvFeatureRowFilter As Predicate(Of DataRow)

    ' flag to control running code
    Private _loadingData As Boolean = False
    ''' <summary>
    ''' Owner passed in by the caller; it decides how the form is positioned on load and is the
    ''' parent of the symbology dialog.
    ''' </summary>
    Private _ownerForm As Form = Nothing

    Public Sub New(ByVal layer As Layer, Optional ByVal ownerForm As Form = Nothing)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _loadingData = True ' turn on flag so we do not fire the stupid events.
        _layer = layer
        _isEditing = layer.IsEditingData
        _ownerForm = ownerForm

        ' The title takes the layer name, plus the geometry's text for geometry layers, for
        ' example "Depth - Surface Fill Properties (Geom1)".
        Me.Text = layer.Name & " - Surface Fill Properties"
        If TypeOf layer Is IGeometryLayer Then
            Me.Text = Me.Text & " (" & CType(layer, IGeometryLayer).Geometry.Text & ")"
        End If

        ' load error message
        lblErrorMessage.Text = layer.ErrorMessage


        'Load up Surface Fill options
        If _layer.UsesSurfaceFill Then
            Dim sf As ISurfaceFill = _layer.SurfaceFill

            gbSurfaceFill.Enabled = True

            'setup surface fill tab
            Dim defaultAlpha As Integer = 0
            If sf IsNot Nothing Then
                defaultAlpha = sf.Alpha
            End If
            ' Alpha 0-255 becomes percent: 128 gives 50.2, shown as 50. The ValueChanged handler
            ' checks _loadingData, so the rounded alpha is not written back to the fill here.
            tbTransparency.Value = CInt(100 * (defaultAlpha / 255.0!))

            ''Set the Surface Fill Type (stretched continuous, discrete band)
            _stretchList = New List(Of SurfaceFillType)
            ' Stays 0 when the fill's current type is not in AvailableSurfaceFillTypes, so the
            ' first entry is then selected.
            Dim selindex As Integer = 0
            ' Adds one combo item per available type, in the same order as _stretchList, so a
            ' combo index can be turned back into a SurfaceFillType.
            For i As Integer = 0 To sf.AvailableSurfaceFillTypes.Count - 1
                Dim stype As SurfaceFillType = sf.AvailableSurfaceFillTypes(i)

                If stype = sf.SurfaceFillType Then
                    selindex = i
                End If

                If stype = SurfaceFillType.DiscreteValues Then
                    cboStretch.Items.Add("Discrete Values")
                Else
                    Select Case stype
                        Case SurfaceFillType.InterpolatedStretched
                            cboStretch.Items.Add("Stretched")

                        Case SurfaceFillType.InterpolatedDiscreteBands
                            cboStretch.Items.Add("Discrete")

                        Case Else
                            cboStretch.Items.Add(stype.ToString)
                    End Select

                End If
                ' keep track of the list.
                _stretchList.Add(stype)
            Next

            'Not all surface fils need this option
            cbScreenHistogram.Visible = True
            ' The regenerate option is read only from interpolated fills; for any other fill the
            ' checkbox keeps its designer default.
            If TypeOf sf Is InterpolatedSurfaceFill Then
                With CType(sf, InterpolatedSurfaceFill)
                    cbScreenHistogram.Checked = .RegenerateForScreen
                End With
            End If

            ' set the combobox for the stretch option
            cboStretch.SelectedIndex = selindex

        End If

        'Setup the Plot Surface Option
        If TypeOf _layer Is InterpolatedLayer Then
            Dim il As InterpolatedLayer = CType(_layer, InterpolatedLayer)
            chkSurface.Enabled = True
            chkSurface.Checked = il.PlotSurface
        Else
            ' Layers that are not interpolated have no choice here, so the box is shown checked
            ' and disabled.
            chkSurface.Enabled = False
            chkSurface.Checked = True
        End If

        _loadingData = False
    End Sub

    ''' <summary>
    ''' With an owner, the form is placed relative to it using the saved size; otherwise both the
    ''' saved position and the saved size are restored.
    ''' </summary>
    Private Sub LayerPropertiesLite_Load(sender As Object, e As EventArgs) Handles Me.Load

        ' position this form
        If _ownerForm IsNot Nothing Then
            Utilities.Form.PositionDialog(_ownerForm, Me, My.Settings.FeatureLayerPropertiesSize)
            Me.Owner = _ownerForm
        Else
            Utilities.Form.PositionForm(Me, My.Settings.FeatureLayerPropertiesPosition, My.Settings.FeatureLayerPropertiesSize)
        End If

    End Sub


    Private Sub LoadToolTips()

        ' help on the souped-up tooltip
        Dim tt As ToolTip = New ToolTip()
        tt.ShowAlways = True

        ' add controls
        tt.SetToolTip(Me.cbScreenHistogram, "Updates legend with as view changes to consider min/max values")
        tt.SetToolTip(Me.btnCopySymbology, "Copy the this symbology to apply to another RAS Layer")
        tt.SetToolTip(Me.btnCopySymbology, "Paste the symbology from another RAS Layer")
    End Sub

    Private Sub LayerPropertiesLite_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        'user initiated
        If Me.WindowState = FormWindowState.Normal Then
            My.Settings.FeatureLayerPropertiesPosition = Me.Location
            My.Settings.FeatureLayerPropertiesSize = Me.Size
            My.Settings.Save()
        End If
    End Sub

    Private Sub chkSurface_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkSurface.CheckedChanged
        If _loadingData Then
            Return
        End If
        If _layer Is Nothing Then Return
        If TypeOf _layer Is InterpolatedLayer Then
            Dim il As InterpolatedLayer = CType(_layer, InterpolatedLayer)
            il.PlotSurface = chkSurface.Checked
            ' ResetBitmap is set so that DrawNode rebuilds the layer image with the new
            ' PlotSurface value instead of reusing the cached one.
            il.ResetBitmap = True
            il.DrawNode(Nothing)
            SharedData.RASMapperReplot(Nothing)
        End If
    End Sub

    Private Sub cbScreenHistogram_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles cbScreenHistogram.CheckedChanged
        If _loadingData Then
            Return
        End If
        If _layer Is Nothing Then Return
        If _layer.UsesSurfaceFill AndAlso TypeOf _layer.SurfaceFill Is InterpolatedSurfaceFill Then
            ' ModifyRegenrate's result is assigned back to the layer, so the layer takes whatever
            ' fill that call returns.
            _layer.SurfaceFill = CType(_layer.SurfaceFill(), InterpolatedSurfaceFill).ModifyRegenrate(cbScreenHistogram.Checked)
            _layer.ResetBitmap = True
            _layer.DrawNode(Nothing)
            SharedData.RASMapperReplot(Nothing)
        End If
    End Sub

#Region " surface fill "

    Private Sub picSurfaceFill_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picSurfaceFill.Paint

        If _layer.UsesSurfaceFill Then
            Dim g As IGraphics = IGraphics.ConvertGraphics(e.Graphics)

            Dim IsHorz As Boolean = False
            Dim margin As Integer = 3
            Dim rect As Rectangle

            ' IsHorz is always False, so only the vertical layout below runs.
            If IsHorz Then
                rect = New Rectangle(margin, margin, picSurfaceFill.ClientSize.Width - margin * 2, picSurfaceFill.ClientSize.Height - margin * 2)
            Else
                Dim wLegend As Integer = 40
                ' Leaves a 40 px strip on the left and a 6 px margin at top and bottom; a 200x300
                ' client area gives the rectangle (43, 6, 154, 288).
                rect = New Rectangle(margin + wLegend, margin * 2, picSurfaceFill.ClientSize.Width - margin * 2 - wLegend, picSurfaceFill.ClientSize.Height - margin * 2 * 2)
            End If

            _layer.SurfaceFill?.PlotLegend(g, rect, IsHorz, True, True, Nothing, 8)
        End If

    End Sub


    ''' <summary>
    ''' Returns True only when the first combo entry is selected; whether that entry is the
    ''' stretched type depends on the order of AvailableSurfaceFillTypes.
    ''' </summary>
    Private Function GetIsStretched() As Boolean

        If cboStretch.SelectedIndex = 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub btnSelectSurfaceFill_Click(sender As System.Object, e As System.EventArgs) Handles btnSelectSurfaceFill.Click
        'Define min, max for surface fill legend (manual button press - so we won't never really use vary min/max)

        Dim min As Double, max As Double
        If _layer.GetType() Is GetType(RASResultsMap) Then
            CType(_layer, RASResultsMap).GetColorStatsOrReasonableDefaults(min, max)
        ElseIf _layer.GetType() Is GetType(TerrainLayer) Then

            Dim terrain As TerrainLayer = _layer
            Dim mean As Double = 0.0
            Dim stdDev As Double = 0.0
            terrain.GetStatistics(min, max, mean, stdDev)

        Else
            min = Double.NaN
            max = Double.NaN
        End If
        Dim isStretched As Boolean

        isStretched = GetIsStretched() '0 = stretched, 1=banded
        Dim useSurfaceDepths As Boolean = True
        Dim allMap As RASResultsMap = Nothing
        If TypeOf _layer Is RASResultsMap Then
            allMap = CType(_layer, RASResultsMap)
            If allMap.MapType = MapTypes.LaplacianU OrElse allMap.MapType = MapTypes.LaplacianV Then
                useSurfaceDepths = False
            End If
        End If

        'The replotting is not happening for Layer.ModifySymbologyShowDialog, So move the replotting 
        'statement to after that call for surface fill is completed. Therefore suppressing the repaint.

        _layer.ModifySymbologyShowDialog(_ownerForm)

        ' Writes the trackbar's percentage back as the fill's alpha, so the fill chosen in the
        ' dialog keeps the transparency shown on this form; for example, 50 gives 127.5, which
        ' CByte rounds to 128.
        tbTransparency_Scroll(Nothing, Nothing)
        picSurfaceFill.Invalidate()
        picSurfaceFill.Refresh()
        SharedData.RasMapper.ReplotLegend()
        SharedData.RASMapperReplot(Nothing)
    End Sub

    ''' <summary>
    ''' Fill types in the same order as the cboStretch items, filled by the constructor; the
    ''' selection handler indexes it directly.
    ''' </summary>
    Private _stretchList As List(Of SurfaceFillType)

    Private Sub cboStretch_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cboStretch.SelectedIndexChanged
        ' Index -1 means the combo has no selection, so there is nothing to map.
        If cboStretch.SelectedIndex = -1 Then Exit Sub
        Dim stype As SurfaceFillType = _stretchList.Item(cboStretch.SelectedIndex)

        _layer.SurfaceFill.SurfaceFillType = stype
        If TypeOf _layer.SurfaceFill Is InterpolatedSurfaceFill Then
            'recalcuate default quantile breaks
            'Finally make sure we update the quantile breaks for the underlying bitmap display
            Dim setter As SetSurfaceFill
            ' A RASResultsMap layer is passed to SetSurfaceFill so the rebuilt fill can use the
            ' map's data; other layers pass Nothing.
            If TypeOf _layer Is RASResultsMap Then
                setter = New SetSurfaceFill(CType(_layer.SurfaceFill, InterpolatedSurfaceFill), False, CType(_layer, RASResultsMap), Nothing)
            Else
                setter = New SetSurfaceFill(CType(_layer.SurfaceFill, InterpolatedSurfaceFill), False, Nothing, Nothing)
            End If
            ' The fill produced by the setter replaces the layer's fill, which brings in the
            ' recalculated breaks.
            _layer.SurfaceFill = setter.GetSurfaceFill
        End If
        picSurfaceFill.Invalidate()
        picSurfaceFill.Refresh()
        ' The cached bitmap is invalidated so the map redraws with the new fill type.
        _layer.ResetBitmap = True
        SharedData.RasMapper.ReplotLegend()
        SharedData.RASMapperReplot(Nothing)
    End Sub

    Private Sub tbTransparency_Scroll(sender As System.Object, e As System.EventArgs) Handles tbTransparency.Scroll
        If _loadingData Then
            Return
        End If

        'Change the transparency of the layer (displayed on RAS Mapper)
        Dim sf As ISurfaceFill = _layer.SurfaceFill

        ' Converts the percentage to alpha; 100 gives 255 and 0 gives 0.
        _layer.SurfaceFill.Alpha = CByte((tbTransparency.Value / 100) * 255)
    End Sub

    Private Sub tbTransparency_ValueChanged(sneder As System.Object, e As EventArgs) Handles tbTransparency.ValueChanged
        ' While the slider is being dragged, only the alpha and the preview change; the map itself
        ' is replotted on MouseUp.
        If Not _loadingData Then
            UpdateLegend()
        End If
        ' The percent label is updated even during loading, so it matches the value the
        ' constructor set.
        lblTransparencyValue.Text = tbTransparency.Value.ToString & "%"
    End Sub

    Private Sub tbTransparency_MouseUp(sender As Object, e As MouseEventArgs) Handles tbTransparency.MouseUp
        If _loadingData Then
            Exit Sub
        End If
        UpdatePlot()
    End Sub

    Private Sub UpdateLegend()

        'suppressing the repaint and replotting the map
        If _layer IsNot Nothing Then
            ' Writes the alpha before the repaint, so the preview is drawn with the current
            ' transparency.
            _layer.SurfaceFill.Alpha = CByte((tbTransparency.Value / 100) * 255)
        End If
        picSurfaceFill.Invalidate()
        picSurfaceFill.Refresh()
    End Sub

    Private Sub UpdatePlot()
        ' Shows a wait cursor while the legend and the whole map are replotted.
        Using New WaitCursor(Me)
            SharedData.RasMapper.ReplotLegend()
            SharedData.RASMapperReplot(Nothing)
        End Using
    End Sub

    Private Sub btnResetSymbology_Click(sender As Object, e As EventArgs) Handles btnResetSymbology.Click
        ResetSymbology()
    End Sub

#End Region

    Private Sub LayerPropertiesLite_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        'if the layer isn't selected make it so
        If Not If(SharedData.RasMapper.tvw.SelectedNode?.Equals(_layer), False) Then
            SharedData.RasMapper.tvw.SelectedNode = _layer
            SharedData.RasMapper.ReplotLegend()
        End If
    End Sub

    Private Sub btnCopySymbology_Click(sender As Object, e As EventArgs) Handles btnCopySymbology.Click
        ' Keeps the object for pasting within this process and puts XML text on the clipboard so
        ' other instances can paste it.
        SharedData.CopiedSymbology = _layer.Symbology
        Clipboard.SetText(_layer.Symbology.XMLSave(New XmlDocument, "Symbology").InnerXml)
    End Sub

    Private Sub btnPasteSymbology_Click(sender As Object, e As EventArgs) Handles btnPasteSymbology.Click
        If SharedData.CopiedSymbology IsNot Nothing Then
            UpdateSymbology(SharedData.CopiedSymbology)
        Else
            'must be copied from another instance
            Dim xMldoc As New XmlDocument
            ' The clipboard text is parsed as the inner XML of a "Symbology" element, which is the
            ' shape that Copy writes.
            Dim xElem = xMldoc.CreateElement("Symbology")
            Try
                xElem.InnerXml = Clipboard.GetText()
            Catch ex As XmlException
                ' Clipboard text that is not well-formed XML ends the paste silently, with no
                ' change.
                Return
            End Try
            ' The layer's user-defined symbology is passed to XMLLoad along with the parsed
            ' element.
            Dim symbology As Symbology = Symbology.XMLLoad(xElem, Symbology.GetUserDefinedSymbology(_layer))
            UpdateSymbology(symbology)
        End If

    End Sub

    Private Sub ResetSymbology()
        _layer.ResetDefaultSymbology()
        ' The division gives a Double that is converted implicitly to the trackbar's Integer;
        ' setting the value raises ValueChanged, which already writes the alpha back once before
        ' UpdateLegend runs again.
        tbTransparency.Value = (_layer.SurfaceFill.Alpha / 255) * 100

        UpdateLegend()
        UpdatePlot()
    End Sub

    Private Sub UpdateSymbology(newSymb As Symbology)
        'make sure this type of patching works (SQL Lite)
        If newSymb Is Nothing OrElse newSymb.SurfaceFill.SurfaceFillType <> _layer.Symbology.SurfaceFill.SurfaceFillType Then Return

        'color
        _layer.Symbology = newSymb.Clone()
        ' The handler is detached while the value is set and then invoked once, so the label, the
        ' alpha and the preview are each updated a single time.
        RemoveHandler tbTransparency.ValueChanged, AddressOf tbTransparency_ValueChanged
        tbTransparency.Value = (_layer.SurfaceFill.Alpha / 255) * 100
        AddHandler tbTransparency.ValueChanged, AddressOf tbTransparency_ValueChanged
        tbTransparency_ValueChanged(Nothing, Nothing)
        UpdatePlot()
    End Sub

    Private Sub picSurfaceFill_DoubleClick(sender As Object, e As EventArgs) Handles picSurfaceFill.DoubleClick
        ' Double-clicking the preview opens the same symbology dialog as the button.
        btnSelectSurfaceFill_Click(Nothing, Nothing)
    End Sub
End Class
