' Lets the user edit the action color, the edit symbology (pen, polygon brush, point symbol) and
' the near-point and near-segment tolerances, holding choices on the form until Apply writes them
' into SharedData. Each Click handler opens a dialog seeded with the pending value, replaces that
' value on OK, and requests a replot. Each Paint handler draws the pending value on its button as
' a preview. Load styles the buttons and reads the tolerances; the Defaults button resets the
' pending values and repaints.
Imports System.ComponentModel

Public Class MapperOptionEditor

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Pending copies taken when the form is created; SharedData is unchanged until Apply runs.
    ''' </summary>
    Private _actionColor As Color = SharedData.ActionColor
    Private _editSymbol As Symbology = SharedData.EditSymbology

    Private Sub MapperOptionEditor_Load(sender As Object, e As EventArgs) _
    Handles Me.Load

        SetButton(btnActionColor)
        SetButton(btnEditPointSymbol)
        SetButton(btnEditPen)
        SetButton(btnEditBrush)

        ' Tolerances live only in the numeric controls, so Apply reads them back from there.
        numNearPoint.Value = SharedData.NearPointTolerance
        numNearLine.Value = SharedData.NearSegmentTolerance

    End Sub

    Public Sub Apply()

        SharedData.ActionColor = _actionColor
        SharedData.EditSymbology = _editSymbol

        SharedData.NearPointTolerance = numNearPoint.Value
        SharedData.NearSegmentTolerance = numNearLine.Value

    End Sub

    ''' <summary>
    ''' Flat white buttons with a 2-pixel light gray border; the Paint handlers read this border
    ''' size to inset their swatches.
    ''' </summary>
    Private Sub SetButton(b As Button)
        b.FlatStyle = FlatStyle.Flat
        b.BackColor = Color.White

        With b
            .FlatAppearance.BorderColor = Color.LightGray
            .FlatAppearance.BorderSize = 2
            .FlatAppearance.MouseOverBackColor = Color.FromArgb(100, 200, 200, 255)
        End With
    End Sub

#Region "On/Off Selection colors, point symbol, etc."

    Private Sub btnSelectionColor_Click(sender As Object, e As EventArgs) _
    Handles btnActionColor.Click

        ' Only btnActionColor gets a starting brush; any other button sharing this handler opens
        ' the dialog with Nothing.
        Dim initBrush As SolidBrush = Nothing
        Dim b As Button = sender
        Select Case b.Name
            Case "btnActionColor"
                initBrush = New SolidBrush(_actionColor)
        End Select

        Dim dlg As New SelectBrush(initBrush)
        dlg.StartPosition = FormStartPosition.CenterParent
        If DialogResult.OK = dlg.ShowDialog(Me) Then

            Select Case b.Name
                Case "btnActionColor"
                    _actionColor = dlg.Brush.Color
            End Select

            SharedData.RASMapperReplot(Nothing)
        End If
        dlg.Dispose()
        ' The brush was created here solely to seed the dialog, so it is released whether or not
        ' the user pressed OK.
        If initBrush IsNot Nothing Then initBrush.Dispose()

        ' Moving focus to the label keeps the clicked button from showing a focus highlight over
        ' its swatch.
        lblActionColor.Focus()

    End Sub

    Private Sub btnSelectionColor_Paint(sender As Object, e As PaintEventArgs) _
    Handles btnActionColor.Paint

        Dim b As Button = DirectCast(sender, Button)

        Dim br As SolidBrush
        Select Case b.Name
            Case "btnActionColor"
                br = New SolidBrush(_actionColor)
            Case Else
                br = New SolidBrush(Color.FromArgb(255, Color.Magenta))
        End Select

        Dim g As Graphics = e.Graphics

        Dim width As Integer = 2
        ' The inset clears both the border and the white outline, e.g. border 2 plus width 2 gives
        ' 4, so a 100x30 client area yields the rectangle (4, 4, 92, 22).
        Dim pad As Integer = b.FlatAppearance.BorderSize + width
        Dim r As New Rectangle(pad, pad, b.ClientSize.Width - (2 * pad), b.ClientSize.Height - (2 * pad))
        Dim pen As New Pen(Color.White, width)

        g.DrawRectangle(pen, r)
        g.FillRectangle(br, r)
        pen.Dispose()
        br.Dispose()

    End Sub

    Private Sub btnEditPointSymbol_Click(sender As Object, e As EventArgs) _
    Handles btnEditPointSymbol.Click

        Dim dlg As New SelectPointSymbol(_editSymbol.PointSymbol)
        dlg.StartPosition = FormStartPosition.CenterParent
        If DialogResult.OK = dlg.ShowDialog(Me) Then
            _editSymbol = _editSymbol.GetModified(dlg.PointSymbol)
            SharedData.RasMapper.ReplotLegend()
            SharedData.RASMapperReplot(Nothing)
        End If
        dlg.Dispose()

        lblActionColor.Focus()

    End Sub

    Private Sub btnEditPointSymbol_Paint(sender As Object, e As PaintEventArgs) _
    Handles btnEditPointSymbol.Paint

        Dim g As Graphics = e.Graphics
        ' Insets the symbol 2 pixels on each side of the client area.
        Dim r As New Rectangle(2, 2, btnEditPointSymbol.ClientSize.Width - 4, btnEditPointSymbol.ClientSize.Height - 4)

        _editSymbol.PointSymbol.Plot(g, r)

    End Sub

    Private Sub btnEditPen_Click(sender As Object, e As EventArgs) _
    Handles btnEditPen.Click

        Dim dlg As New SelectPen(_editSymbol.Pen)
        dlg.StartPosition = FormStartPosition.CenterParent
        If DialogResult.OK = dlg.ShowDialog(Me) Then
            ' Symbology is rebuilt with the new pen while keeping the current brush and point
            ' symbol.
            _editSymbol = New Symbology(dlg.Pen, _editSymbol.PolygonBrush, _editSymbol.PointSymbol)
            SharedData.RasMapper.ReplotLegend()
            SharedData.RASMapperReplot(Nothing)
        End If
        dlg.Dispose()

        lblActionColor.Focus()

    End Sub

    Private Sub btnEditPen_Paint(sender As Object, e As PaintEventArgs) _
    Handles btnEditPen.Paint

        Dim g As Graphics = e.Graphics
        ' Draws a horizontal sample of the pen at half the button height, 4 pixels in from each
        ' edge.
        Dim mid As Integer = btnEditPen.Height \ 2
        g.DrawLine(_editSymbol.Pen, 4, mid, btnEditPen.Width - 4, mid)

    End Sub

    Private Sub btnEditBrush_Click(sender As Object, e As EventArgs) _
    Handles btnEditBrush.Click

        Dim dlg As New SelectBrush(_editSymbol.PolygonBrush)
        dlg.StartPosition = FormStartPosition.CenterParent
        If DialogResult.OK = dlg.ShowDialog(Me) Then
            _editSymbol = New Symbology(_editSymbol.Pen, dlg.Brush, _editSymbol.PointSymbol)
            SharedData.RasMapper.ReplotLegend()
            SharedData.RASMapperReplot(Nothing)
        End If
        dlg.Dispose()

        lblActionColor.Focus()

    End Sub

    Private Sub btnEditBrush_Paint(sender As Object, e As PaintEventArgs) _
    Handles btnEditBrush.Paint

        Dim b As Button = btnEditBrush

        Dim g As Graphics = e.Graphics

        Dim width As Integer = 2
        Dim pad As Integer = b.FlatAppearance.BorderSize + width
        Dim r As New Rectangle(pad, pad, b.ClientSize.Width - (2 * pad), b.ClientSize.Height - (2 * pad))
        Dim pen As New Pen(Color.White, width)

        g.DrawRectangle(pen, r)
        g.FillRectangle(_editSymbol.PolygonBrush, r)
        ' Only the pen is disposed; the brush belongs to the pending symbology and is still
        ' needed.
        pen.Dispose()

    End Sub

#End Region

    Private Sub btnDefaults_Click(sender As Object, e As EventArgs) _
    Handles btnDefaults.Click

        SetDefaults()

        ' Refresh repaints the buttons so their previews show the reset values; nothing reaches
        ' SharedData until Apply.
        Me.Refresh()

    End Sub

    ''' <summary>
    ''' Resets the pending symbology from DefaultSettings and the tolerances to 5 and 15.
    ''' </summary>
    Private Sub SetDefaults()

        _actionColor = DefaultSettings.Symbologies.ActionColor
        _editSymbol = DefaultSettings.Symbologies.Edit

        numNearPoint.Value = 5
        numNearLine.Value = 15

    End Sub

End Class
