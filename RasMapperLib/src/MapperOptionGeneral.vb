' Stages the general map display options in private fields that are first read from SharedData.
' The colour and pen buttons open picker dialogs that change only these staged values. Each
' button's Paint handler draws a swatch from the staged value. Nothing goes back to SharedData
' until Apply copies every staged value there.
Imports System.Drawing.Drawing2D
Public Class MapperOptionGeneral
    ''' <summary>
    ''' Pens and brushes are classes, so these fields start as references to the same objects
    ''' SharedData holds, not copies.
    ''' </summary>
    Private _selectedColor As Color = SharedData.SelectedColor
    Private _highlightColor As Color = SharedData.HighlightLineColor
    Private _zoomBoxPen As Pen = SharedData.ZoomPen
    Private _zoomBoxFill As SolidBrush = SharedData.ZoomFill
    Private _outputDecimalPlaces As Integer = SharedData.OutputDecimalPlaces
    Private _measurePen As Pen = SharedData.MeasurePen
    Private Sub MapperOptionGeneral_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        SetButton(btnSelectionColor)
        SetButton(btnHighlightColor)
        SetButton(btnZoomOutline)
        SetButton(btnZoomFill)
        SetButton(btnMeasure)
    End Sub

    ''' <summary>
    ''' Resets only the staged fields; btnDefaults_Click must still sync the numeric control and
    ''' repaint the swatches.
    ''' </summary>
    Private Sub SetDefaults()
        _selectedColor = DefaultSettings.Symbologies.SelectedColor
        _highlightColor = DefaultSettings.Symbologies.HighlightLineColor
        _zoomBoxPen = DefaultSettings.Symbologies.ZoomPen
        _zoomBoxFill = DefaultSettings.Symbologies.ZoomFill
        _measurePen = DefaultSettings.Symbologies.MeasurePen
        _outputDecimalPlaces = 2
    End Sub

    Public Sub Apply()
        SharedData.SelectedColor = _selectedColor
        ' The selection pen and both selection brushes are rebuilt from the one staged colour, so
        ' they always match it.
        SharedData.SelectedPen = New Pen(_selectedColor, 2)
        SharedData.SelectedTextBrush = New SolidBrush(_selectedColor)
        ' Alpha 64 out of 255 gives a translucent polygon fill, e.g. red becomes ARGB(64,255,0,0).
        SharedData.SelectedPolyFillBrush = New SolidBrush(Color.FromArgb(64, _selectedColor))
        SharedData.HighlightLineColor = _highlightColor
        SharedData.ZoomPen = _zoomBoxPen
        SharedData.ZoomFill = _zoomBoxFill
        SharedData.OutputDecimalPlaces = _outputDecimalPlaces
        SharedData.MeasurePen = _measurePen
    End Sub
    Private Sub SetButton(ByVal b As Button)
        b.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        b.BackColor = Color.White
        With b
            .FlatAppearance.BorderColor = Color.LightGray
            .FlatAppearance.BorderSize = 2
            ' A semi-transparent (alpha 100) bluish tint shows on hover without hiding the swatch
            ' drawn in Paint.
            .FlatAppearance.MouseOverBackColor = Color.FromArgb(100, 200, 200, 255)
        End With
    End Sub


    ''' <summary>
    ''' One handler serves three buttons and picks the field by button name, so renaming a button in
    ''' the designer sends it to Case Else.
    ''' </summary>
    Private Sub btnSelectionColor_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSelectionColor.Click, btnHighlightColor.Click, btnZoomFill.Click
        Dim btn As Button = CType(sender, Button)
        Dim curBrush As SolidBrush
        Select Case btn.Name
            Case "btnSelectionColor"
                curBrush = New SolidBrush(_selectedColor)
            Case "btnHighlightColor"
                curBrush = New SolidBrush(_highlightColor)
            Case "btnZoomFill"
                ' Passes the staged brush object itself rather than a new brush built from its
                ' colour.
                curBrush = _zoomBoxFill
            Case Else
                curBrush = New SolidBrush(_selectedColor)
        End Select
        Dim f As New SelectBrush(curBrush)
        f.StartPosition = FormStartPosition.CenterParent
        If (DialogResult.OK = f.ShowDialog(Me)) Then
            Select Case btn.Name
                Case "btnSelectionColor"
                    _selectedColor = f.Brush.Color
                Case "btnHighlightColor"
                    _highlightColor = f.Brush.Color
                Case "btnZoomFill"
                    ' Only the chosen colour is kept, wrapped in a new brush, so nothing depends
                    ' on the dialog's brush after it is disposed.
                    _zoomBoxFill = New SolidBrush(f.Brush.Color)
            End Select
            SharedData.RASMapperReplot(Nothing)
        End If
        ' Dispose comes after the colour has been read, because Color is a value type and survives
        ' it.
        f.Dispose()
        lblSelectionColor.Focus()
    End Sub

    Private Sub btnSelectionColor_Paint(ByVal sender As Object, _
                                       ByVal e As PaintEventArgs) Handles btnSelectionColor.Paint, btnHighlightColor.Paint, btnZoomFill.Paint
        Dim btn As Button = CType(sender, Button)
        Dim brush As SolidBrush

        Select Case btn.Name
            Case "btnSelectionColor"
                brush = New SolidBrush(_selectedColor)
            Case "btnHighlightColor"
                brush = New SolidBrush(_highlightColor)
            Case "btnZoomFill"
                brush = _zoomBoxFill
            Case Else
                brush = New SolidBrush(Color.FromArgb(255, Color.Magenta))
        End Select
        Dim g As Graphics = e.Graphics
        Dim inside As Integer = 2
        ' Worked example: border 2 plus inside 2 gives a margin of 4, so a 40x24 client area
        ' yields the rectangle (4,4,32,16).
        Dim margin As Integer = btn.FlatAppearance.BorderSize + inside
        Dim boxRect As New Rectangle(margin, margin, btn.ClientSize.Width - _
                                     2 * margin, btn.ClientSize.Height - 2 * margin)
        ' A white outline of width inside separates the swatch from the button border.
        Dim outline As New Pen(Color.White, inside)
        g.DrawRectangle(outline, boxRect)
        g.FillRectangle(brush, boxRect)
        outline.Dispose()
        ' The staged zoom brush is still in use, so only brushes created here are disposed.
        If brush IsNot _zoomBoxFill Then brush.Dispose()
    End Sub

    Private Sub btnZoomOutline_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnZoomOutline.Click
        Dim f As New SelectPen(_zoomBoxPen)
        f.StartPosition = FormStartPosition.CenterParent
        If (DialogResult.OK = f.ShowDialog(Me)) Then
            _zoomBoxPen = f.Pen
            SharedData.RasMapper.ReplotLegend()
            SharedData.RASMapperReplot(Nothing)
        End If
        f.Dispose()
        lblZoomOutline.Focus()
    End Sub

    Private Sub btnZoomOutline_Paint(ByVal sender As Object, _
                                ByVal e As PaintEventArgs) Handles btnZoomOutline.Paint
        Dim g As Graphics = e.Graphics
        ' The width is truncated to an integer for the margin maths only; drawing uses the real
        ' width.
        Dim pW As Integer = CType(_zoomBoxPen.Width, Integer)
        With btnZoomOutline
            ' pW / 2 is a floating-point divide, and CType rounds half to even. Width 3 gives
            ' 2+1+1.5 = 4.5, which becomes 4. This keeps most of the centred stroke inside the
            ' button.
            Dim margin As Integer = CType(.FlatAppearance.BorderSize + 1 + pW / 2, Integer)
            Dim boxRect As New Rectangle(margin, margin, .ClientSize.Width - 2 * margin, .ClientSize.Height - 2 * margin)
            ' The swatch copies only the colour and width, so other pen settings are not
            ' previewed.
            Dim p As New Pen(_zoomBoxPen.Color, _zoomBoxPen.Width)
            g.DrawRectangle(p, boxRect)
            p.Dispose()
        End With
    End Sub

    Private Sub btnDefaults_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDefaults.Click
        SetDefaults()
        ' Setting Value raises ValueChanged, which writes the same number back to the staged
        ' field.
        Me.numDecimalPlaces.Value = _outputDecimalPlaces
        ' Refresh repaints the child buttons so their Paint handlers show the reset values.
        Me.Refresh()
    End Sub


    Private Sub numDecimalPlaces_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles numDecimalPlaces.ValueChanged
        _outputDecimalPlaces = System.Convert.ToInt32(Me.numDecimalPlaces.Value)
    End Sub

    Private Sub btnMeasure_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMeasure.Click
        Dim curPen As Pen = _measurePen
        Dim f As New SelectPen(curPen)
        f.StartPosition = FormStartPosition.CenterParent
        If (DialogResult.OK = f.ShowDialog(Me)) Then
            ' Only the staged pen changes here; no replot is requested.
            _measurePen = f.Pen
        End If
        f.Dispose()
        lblMeasure.Focus()
    End Sub

    Private Sub btnMeasure_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles btnMeasure.Paint
        Dim graph As Graphics = e.Graphics
        ' Integer division puts the sample line at mid-height, e.g. a height of 23 gives y = 11,
        ' inset 4 pixels from each side.
        Dim padding As Integer = btnMeasure.Height \ 2
        Dim y As Integer = padding
        graph.DrawLine(_measurePen, 4, y, btnMeasure.Width - 4, y)
    End Sub

End Class
