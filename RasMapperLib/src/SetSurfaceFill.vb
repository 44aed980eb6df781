''' <summary>
''' Edits a layer's surface fill. For a colour ramp (SurfaceFill or InterpolatedSurfaceFill): the
''' colour scale, the value at each colour, stretched or banded colours, per-screen regeneration
''' (when offered) and transparency; GetSurfaceFill builds the result. When a results map is given
''' the values start from the map's own range. For a discrete colour map (class ID to colour):
''' each class's colour, labelled when labels are given; GetColorMap builds the result.
''' </summary>
Public Class SetSurfaceFill
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The handler for this combo is wired through WithEvents. It fires whenever the constructor or
    ''' the user sets the selection.
    ''' </summary>
    Private WithEvents cboScale As ComboBox
    ''' <summary>
    ''' In ramp mode column 0 is the colour swatch and column 1 is the value. In colour-map mode the
    ''' columns are replaced by ID, Label and Color.
    ''' </summary>
    Private WithEvents dgv As DataGridView
    Private chkStretched As CheckBox
    Private chkRegen As CheckBox
    Private nudTransparency As NumericUpDown
    Private WithEvents btnOK As Button
    Private btnCancel As Button

    ''' <summary>
    ''' This is set only when the fill is neither ramp type. It sends the scale handler, the
    ''' double-click handler and OK down the colour-map path.
    ''' </summary>
    Private ReadOnly _isColorMap As Boolean
    ''' <summary>
    ''' Its colour count fixes how many ramp rows there are. Only the ramp branch assigns it.
    ''' </summary>
    Private _scale As ColorScale

    Public Sub New(fill As Object, showRegenerate As Boolean, Optional map As RASResultsMap = Nothing, Optional labels As Dictionary(Of Double, String) = Nothing)
        InitializeComponent()
        chkRegen.Visible = showRegenerate
        ' The fill starts opaque, and each branch overwrites this with the fill's own alpha.
        Dim alpha As Byte = 255

        If TypeOf fill Is SurfaceFill OrElse TypeOf fill Is InterpolatedSurfaceFill Then
            Dim values() As Double
            Dim stretched As Boolean
            If TypeOf fill Is SurfaceFill Then
                Dim sf = CType(fill, SurfaceFill)
                _scale = sf.ColorScale
                values = sf.ColorValues
                stretched = sf.IsStretchedRamp
                chkRegen.Checked = sf.RegenerateForScreen
                alpha = sf.Alpha
            Else
                Dim isf = CType(fill, InterpolatedSurfaceFill)
                _scale = isf.ColorScale
                values = isf.GetMostRecentValuesForDisplay()
                ' The ramp counts as stretched unless it is an interpolated fill drawn as discrete
                ' bands.
                stretched = isf.SurfaceFillType <> SurfaceFillType.InterpolatedDiscreteBands
                chkRegen.Checked = isf.RegenerateForScreen
                alpha = isf.Alpha
            End If
            If map IsNot Nothing Then
                Dim mn, mx As Double
                map.GetColorStatsOrReasonableDefaults(mn, mx)
                ' The map's range replaces the stored values only when both ends are numbers and
                ' max > min. For example, min 2 and max 10 with 5 colours give 2, 4, 6, 8, 10.
                If Not Double.IsNaN(mn) AndAlso Not Double.IsNaN(mx) AndAlso mx > mn Then values = Spread(mn, mx, _scale.Colors.Count)
            End If
            chkStretched.Checked = stretched
            For Each cs In ColorScales.All
                cboScale.Items.Add(cs.Name)
            Next
            ' Matches is used to find the current scale among the known ones. A scale that is not
            ' found is appended as an extra item. Its index is at least ColorScales.All.Length, so
            ' the scale handler ignores it.
            Dim idx = Array.FindIndex(ColorScales.All, Function(cs) cs.Matches(_scale))
            If idx < 0 Then
                cboScale.Items.Add(If(String.IsNullOrEmpty(_scale.Name), "(current)", _scale.Name))
                idx = cboScale.Items.Count - 1
            End If
            ' This fires cboScale_SelectedIndexChanged while the grid still has no rows, so the
            ' handler only adopts the scale. LoadRamp must come after it.
            cboScale.SelectedIndex = idx
            LoadRamp(values)
        Else
            _isColorMap = True
            ' Every column is read-only, so a colour changes only through the double-click picker.
            dgv.Columns.Clear()
            dgv.Columns.Add("ID", "ID")
            dgv.Columns.Add("Label", "Label")
            dgv.Columns.Add("Color", "Color")
            dgv.Columns(0).ReadOnly = True
            dgv.Columns(1).ReadOnly = True
            dgv.Columns(2).ReadOnly = True
            ' Late binding is used because the map's ID type is not fixed here. The code relies on
            ' the map's Alpha and ValueColorPairs members.
            Dim cm As Object = fill
            alpha = CByte(cm.Alpha)
            For Each kvp In cm.ValueColorPairs()
                Dim id As Object = kvp.Key
                Dim label As String = ""
                ' Labels are keyed by Double, so the ID is converted first. An ID without a label
                ' gets a blank Label cell.
                If labels IsNot Nothing Then labels.TryGetValue(System.Convert.ToDouble(id), label)
                Dim r = dgv.Rows.Add(id, label, "")
                ' Each colour is held in the cell's BackColor and forced opaque. Transparency is
                ' edited on its own in nudTransparency.
                dgv.Rows(r).Cells(2).Style.BackColor = Color.FromArgb(255, CType(kvp.Value, Color))
            Next
            cboScale.Enabled = False
            chkStretched.Enabled = False
        End If
        ' Alpha becomes a transparency percentage. For example, 255 gives 0 and 128 gives
        ' round(49.8) = 50.
        nudTransparency.Value = CDec(Math.Round(100.0 * (255 - alpha) / 255.0))
    End Sub

    ''' <summary>count values evenly from min to max.</summary>
    Private Shared Function Spread(min As Double, max As Double, count As Integer) As Double()
        ' With fewer than two colours, the result is just the two ends.
        If count < 2 Then Return {min, max}
        Dim v(count - 1) As Double
        For i = 0 To count - 1
            ' For example, Spread(0, 100, 5) gives 0, 25, 50, 75, 100.
            v(i) = min + (max - min) * i / (count - 1)
        Next
        Return v
    End Function

    Private Sub LoadRamp(values() As Double)
        dgv.Rows.Clear()
        Dim n = _scale.Colors.Count
        ' An empty or missing list defaults to the range 0 to 100.
        If values Is Nothing OrElse values.Length = 0 Then values = {0.0, 100.0}
        ' A list with the wrong length is respread over its own min and max. For example, {1, 9}
        ' with 5 colours gives 1, 3, 5, 7, 9.
        If values.Length <> n Then values = Spread(values.Min(), values.Max(), n)
        For i = 0 To n - 1
            Dim r = dgv.Rows.Add("", values(i))
            dgv.Rows(r).Cells(0).Style.BackColor = Color.FromArgb(255, _scale.Colors(i))
        Next
    End Sub

    Private Function RampValues(ByRef values() As Double) As Boolean
        ' This commits a cell that is still being edited, so its typed text is read.
        dgv.EndEdit()
        ReDim values(dgv.Rows.Count - 1)
        For i = 0 To dgv.Rows.Count - 1
            ' On text that won't parse, the bad cell is selected and False is returned. The array
            ' is then only partly filled.
            If Not Double.TryParse(System.Convert.ToString(dgv.Rows(i).Cells(1).Value), values(i)) Then
                dgv.CurrentCell = dgv.Rows(i).Cells(1)
                Return False
            End If
            ' Values must never decrease; equal neighbours pass.
            If i > 0 AndAlso values(i) < values(i - 1) Then
                dgv.CurrentCell = dgv.Rows(i).Cells(1)
                Return False
            End If
        Next
        Return True
    End Function

    Private ReadOnly Property SelectedAlpha As Byte
        Get
            ' This is the inverse of the constructor's percent. For example, 50% gives
            ' Math.Round(127.5), which rounds to even and gives 128.
            Return CByte(Math.Round(255 - 255 * nudTransparency.Value / 100D))
        End Get
    End Property

    ''' <summary>The edited colour ramp.</summary>
    Public Function GetSurfaceFill() As SurfaceFill
        Dim values() As Double = Nothing
        ' Unreadable values fall back to 0 to 100 spread over the scale's colours.
        If Not RampValues(values) Then values = Spread(0, 100, _scale.Colors.Count)
        Dim sf As New SurfaceFill(_scale, values, chkStretched.Checked, chkRegen.Checked)
        Return sf.GetModified(SelectedAlpha)
    End Function

    ''' <summary>The edited class colours as a ColorMap of the given ID type.</summary>
    Public Function GetColorMap(idType As Type) As Object
        ' The closed generic ColorMap is built for the given ID type, with the chosen alpha passed
        ' to its constructor.
        Dim cm As Object = Activator.CreateInstance(GetType(ColorMap(Of )).MakeGenericType(idType), SelectedAlpha)
        For Each row As DataGridViewRow In dgv.Rows
            ' Each ID cell is converted back to the ID type. The colour comes from the cell's
            ' opaque BackColor.
            cm.SetColor(System.Convert.ChangeType(row.Cells(0).Value, idType), row.Cells(2).Style.BackColor)
        Next
        Return cm
    End Function

    Private Sub InitializeComponent()
        Dim lblScale As New Label With {.Text = "Color scale:", .Location = New System.Drawing.Point(12, 15), .AutoSize = True}
        cboScale = New ComboBox With {.Location = New System.Drawing.Point(100, 12), .Size = New Size(200, 21), .DropDownStyle = ComboBoxStyle.DropDownList}
        dgv = New DataGridView With {.Location = New System.Drawing.Point(12, 42), .Size = New Size(360, 250),
                                     .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right,
                                     .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .RowHeadersVisible = False,
                                     .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        dgv.Columns.Add("Color", "Color")
        dgv.Columns.Add("Value", "Value")
        dgv.Columns(0).ReadOnly = True
        chkStretched = New CheckBox With {.Text = "Stretched (blend between colors)", .Location = New System.Drawing.Point(12, 300), .AutoSize = True, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
        chkRegen = New CheckBox With {.Text = "Regenerate for each screen", .Location = New System.Drawing.Point(12, 325), .AutoSize = True, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
        Dim lblTr As New Label With {.Text = "Transparency (%):", .Location = New System.Drawing.Point(220, 302), .AutoSize = True, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
        nudTransparency = New NumericUpDown With {.Location = New System.Drawing.Point(320, 300), .Size = New Size(52, 20), .Minimum = 0, .Maximum = 100, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
        btnOK = New Button With {.Text = "OK", .Location = New System.Drawing.Point(216, 355), .Size = New Size(75, 23), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}
        btnCancel = New Button With {.Text = "Cancel", .Location = New System.Drawing.Point(297, 355), .Size = New Size(75, 23), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right, .DialogResult = DialogResult.Cancel}
        Controls.AddRange({lblScale, cboScale, dgv, chkStretched, chkRegen, lblTr, nudTransparency, btnOK, btnCancel})
        AcceptButton = btnOK
        CancelButton = btnCancel
        ClientSize = New Size(384, 390)
        MinimumSize = New Size(330, 300)
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        Text = "Surface Fill"
    End Sub

    ''' <summary>A new scale keeps the current value range, spread over its colors.</summary>
    Private Sub cboScale_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboScale.SelectedIndexChanged
        ' Colour maps are skipped, and so is an appended scale that is not in ColorScales.All.
        If _isColorMap OrElse cboScale.SelectedIndex < 0 OrElse cboScale.SelectedIndex >= ColorScales.All.Length Then Return
        Dim newScale = ColorScales.All(cboScale.SelectedIndex)
        ' With no rows yet (during construction) or an equivalent scale, the scale is taken
        ' without rebuilding the rows.
        If dgv.Rows.Count = 0 OrElse newScale.Matches(_scale) Then
            _scale = newScale
            Return
        End If
        Dim values() As Double = Nothing
        ' If the current values are invalid, the range 0 to 100 is used instead.
        If Not RampValues(values) Then values = {0.0, 100.0}
        _scale = newScale
        ' Only the min and max carry over. For example, values 0 to 50 on a 5-colour scale become
        ' 0, 12.5, 25, 37.5, 50.
        LoadRamp(Spread(values.Min(), values.Max(), _scale.Colors.Count))
    End Sub

    ''' <summary>Clicking a class colour opens the colour picker.</summary>
    Private Sub dgv_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgv.CellDoubleClick
        ' Only the Color column of a colour map opens the picker. Header clicks give a row index
        ' of -1.
        If Not _isColorMap OrElse e.RowIndex < 0 OrElse e.ColumnIndex <> 2 Then Return
        Dim cell = dgv.Rows(e.RowIndex).Cells(2)
        Using cd As New ColorDialog
            cd.Color = cell.Style.BackColor
            ' Cancelling the picker leaves the colour as it was.
            If cd.ShowDialog(Me) = DialogResult.OK Then cell.Style.BackColor = cd.Color
        End Using
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' Only ramp values are checked; colour maps close without a check.
        If Not _isColorMap Then
            Dim values() As Double = Nothing
            If Not RampValues(values) Then
                MessageBox.Show(Me, "Each value must be a number no smaller than the one above it.", Text)
                Return
            End If
        End If
        DialogResult = DialogResult.OK
        Close()
    End Sub

End Class
