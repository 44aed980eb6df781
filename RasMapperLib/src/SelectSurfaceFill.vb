Public Class SelectSurfaceFill

    Public SurfaceFill As SurfaceFill
    Public Changed As Boolean = False
    ''' <summary>
    ''' Setting SelectedIndex and tb.Value in the constructor raises the change handler. This flag
    ''' keeps those events from counting as user edits.
    ''' </summary>
    Private LoadingData As Boolean = True

    Public Sub New(ByVal curSurfaceFill As SurfaceFill)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        'populate the form from the current surface fill
        Me.SurfaceFill = curSurfaceFill

        'add the colorscales
        Dim i As Integer
        For i = 0 To utilDrawing.ColorScales.Count - 1
            ' The items are blank. DrawItem paints each one from ColorScales at the same index, so
            ' the two lists must stay aligned.
            cboColor.Items.Add("")
            If utilDrawing.ColorScales(i).EqualCS(New utilDrawing.ColorScale("", curSurfaceFill.ColorScale.Colors.ToArray)) Then cboColor.SelectedIndex = i
        Next

        'mark any undefined colorscales
        If cboColor.SelectedIndex = -1 Then cboColor.SelectedIndex = 8

        'set the transparency trackbar
        tb.Value = Me.SurfaceFill.Alpha

        'set up change status tracking
        LoadingData = False

    End Sub

    Private Sub cboColor_DrawItem(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawItemEventArgs) Handles cboColor.DrawItem
        Dim g As Graphics = e.Graphics

        'draw the box, be weary of reducing its size
        Dim itemBounds As Rectangle = e.Bounds
        e.DrawBackground()
        Dim lgb As New Drawing2D.LinearGradientBrush(itemBounds, Color.White, Color.Black, Drawing2D.LinearGradientMode.Horizontal)
        Dim cb As New Drawing2D.ColorBlend
        cb.Colors = utilDrawing.ColorScales(e.Index).Colors
        cb.Positions = utilDrawing.ColorScales(e.Index).Positions
        lgb.InterpolationColors = cb
        ' Shrinks the box by 1 pixel on each side so the background and focus rectangle stay
        ' visible around it.
        itemBounds = New Rectangle(itemBounds.X + 1, itemBounds.Y + 1, itemBounds.Width - 2, itemBounds.Height - 2)
        g.FillRectangle(lgb, itemBounds)
        lgb.Dispose()

        e.DrawFocusRectangle()
    End Sub

    Private Sub Control_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboColor.SelectedIndexChanged, tb.ValueChanged
        If LoadingData Then Exit Sub

        MakeAndShowSurfaceFill()
        Changed = True
    End Sub

    Private Sub MakeAndShowSurfaceFill()

        Dim cs As utilDrawing.ColorScale = utilDrawing.ColorScales(cboColor.SelectedIndex)
        Dim alpha As Integer = tb.Value

        ' SurfaceFill is replaced as soon as a control changes, before OK or Cancel is pressed; the
        ' values, banding and regeneration stay.
        SurfaceFill = New SurfaceFill(New ColorScale(cs.Colors), SurfaceFill.ColorValues, SurfaceFill.IsStretchedRamp, SurfaceFill.RegenerateForScreen).GetModified(CByte(alpha))

        pic.Invalidate()

    End Sub

    Private Sub pic_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pic.Paint
        Dim g As Graphics = e.Graphics
        Dim legendHeight As Integer = cboColor.Height + 20
        Dim rect As New Rectangle(20, 2, pic.ClientSize.Width - 40, legendHeight)

        SurfaceFill.PlotLegend(g, rect, True)
        SurfaceFill.PlotLegendValues(g, rect, True)
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' OK with nothing changed reports Cancel.
        If Changed Then
            DialogResult = Windows.Forms.DialogResult.OK
        Else
            DialogResult = Windows.Forms.DialogResult.Cancel
        End If
        Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        DialogResult = Windows.Forms.DialogResult.Cancel
        Close()
    End Sub

End Class
