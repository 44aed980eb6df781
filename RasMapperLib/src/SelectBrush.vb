''' <summary>
''' Lets the user pick a fill color from the Utility.Drawing.NameColors list and an opacity from a
''' trackbar, and exposes the result in the public Brush field. The constructor preselects the list
''' entry whose RGB matches the incoming brush and loads that brush's alpha into the trackbar. After
''' that, a change to either control rebuilds Brush and repaints the preview box, and sets Changed.
''' The list is owner-drawn, with each name shown beside a color swatch.
''' </summary>
Public Class SelectBrush
    Public Brush As SolidBrush
    Public Changed As Boolean = False
    Private LoadingData As Boolean = True
    Public Sub New(ByVal curBrush As SolidBrush)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Brush = curBrush

        ' Adds one blank item per named color so list indices line up with NameColors; only RGB is
        ' compared, so alpha is ignored, and if several entries match, the last one wins.
        For i As Integer = 0 To Utility.Drawing.NameColors.Count - 1
            cboColor.Items.Add("")
            If Brush.Color.R = Utility.Drawing.NameColors(i).Color.R And _
               Brush.Color.G = Utility.Drawing.NameColors(i).Color.G And _
               Brush.Color.B = Utility.Drawing.NameColors(i).Color.B Then
                cboColor.SelectedIndex = i
            End If
        Next

        ' With no RGB match the index stays -1, so entry 8 is selected instead.
        If cboColor.SelectedIndex = -1 Then
            cboColor.SelectedIndex = 8
        End If

        tb.Value = Brush.Color.A

        ' Cleared only after setup, so the selection and trackbar assignments above neither
        ' rebuild Brush nor set Changed.
        LoadingData = False

    End Sub

    Private Sub cboColor_DrawItem(sender As Object, e As DrawItemEventArgs) Handles cboColor.DrawItem

        'Gets the graphics 
        Dim g As Graphics = e.Graphics
        Dim r As Rectangle = e.Bounds
        Dim B As Brush = Nothing

        If (e.State And DrawItemState.Selected) = DrawItemState.Selected Then
            B = Brushes.White
            g.FillRectangle(Brushes.LightBlue, e.Bounds)
        Else
            B = Brushes.Black
            g.FillRectangle(Brushes.White, e.Bounds)
        End If

        'adjust the item display to look better 
        r = New Rectangle(r.X, r.Y + 1, r.Width, r.Height - 2)

        Dim colorName As String = Utility.Drawing.NameColors(e.Index).Name
        Dim c As Color = Utility.Drawing.NameColors(e.Index).Color

        g.DrawString(colorName, cboColor.Font, B, r.Left, r.Top)

        'Paint color rectangle 
        Dim rect As New Rectangle(r.Right - r.Height * 4, r.Top, r.Height * 4, r.Height)
        ' The swatch is four item-heights wide against the right edge; for example, a height of 14
        ' gives 56 pixels.
        Using swatch As New SolidBrush(c)
            g.FillRectangle(swatch, rect)
        End Using

    End Sub

    Private Sub Control_ValueChanged(sender As Object, e As EventArgs) Handles tb.ValueChanged, cboColor.SelectedIndexChanged
        If LoadingData Then Exit Sub

        MakeAndShowBrush()
        Changed = True
    End Sub

    Private Sub MakeAndShowBrush()

        Dim curColor As Color = Utility.Drawing.NameColors(cboColor.SelectedIndex).Color

        curColor = Utility.Drawing.ChangeAlpha(CByte(tb.Value), curColor)

        Me.Brush = New SolidBrush(curColor)

        pic.Invalidate()

    End Sub

    Private Sub pic_Paint(sender As Object, e As PaintEventArgs) Handles pic.Paint
        Dim g As Graphics = e.Graphics

        Dim r As New Rectangle(2, 2, pic.ClientSize.Width - 4, pic.ClientSize.Height - 4)
        g.FillRectangle(Brush, r)
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' The caller sees OK only if a control changed after loading; otherwise it gets Cancel and
        ' can keep its own brush.
        If Changed Then
            Me.DialogResult = Windows.Forms.DialogResult.OK
        Else
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
        End If
        Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Close()
    End Sub
End Class
