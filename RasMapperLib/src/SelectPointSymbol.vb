''' <summary>
''' Lets the user edit a point symbol's shape, size, outline colour and fill colour in a dialog with
''' a live preview. The constructor loads four combo boxes from the given symbol while LoadingData
''' holds back the change handler. After that, any change to a selection builds a new PointSymbol
''' from the four controls, repaints the preview and sets Changed. Both colour lists draw their
''' entries by hand from Utility.Drawing.NameColors, matched by index. The caller reads PointSymbol
''' after the dialog returns OK, which it does only when something changed.
''' </summary>
Public Class SelectPointSymbol
    Public PointSymbol As PointSymbol
    Public Changed As Boolean = False
    ''' <summary>
    ''' Stays True until the constructor ends, so the selections set during loading neither rebuild
    ''' the symbol nor set Changed.
    ''' </summary>
    Private LoadingData As Boolean = True

    Private penColor As Color
    Private brushColor As Color

    Public Sub New(curPointSymbol As PointSymbol)
        InitializeComponent()

        PointSymbol = curPointSymbol

        ' Fill in combobox with point types.
        For Each t In PointSymbol.Names
            cboType.Items.Add(t)
        Next
        ' This assumes PointSymbol.Names is listed in the same order as the SymbolType values.
        cboType.SelectedIndex = PointSymbol.SymbolType

        ' Fill in combobox with colors.
        For iColor = 0 To Utility.Drawing.NameColors.Count - 1
            ' The items are empty strings, so item i stands for NameColors(i) and
            ' cboColor_DrawItem supplies the visible name.
            cboPenColor.Items.Add("")
            ' If more than one named colour matches, the last match wins because each later hit
            ' overwrites the index.
            If Utility.Drawing.ColorMatchesRGB(PointSymbol.OutlineColor, Utility.Drawing.NameColors(iColor).Color) Then cboPenColor.SelectedIndex = iColor
            cboBrushColor.Items.Add("")
            If Utility.Drawing.ColorMatchesRGB(PointSymbol.FillColor, Utility.Drawing.NameColors(iColor).Color) Then cboBrushColor.SelectedIndex = iColor
        Next
        ' With no RGB match, the selection falls back to the eighth entry of NameColors.
        If cboPenColor.SelectedIndex = -1 Then cboPenColor.SelectedIndex = 7
        If cboBrushColor.SelectedIndex = -1 Then cboBrushColor.SelectedIndex = 7
        brushColor = Utility.Drawing.NameColors(cboBrushColor.SelectedIndex).Color

        For originalSize = 3 To 9
            cboSize.Items.Add(originalSize)
            If PointSymbol.Size = originalSize Then cboSize.SelectedIndex = cboSize.Items.Count - 1
        Next
        ' With no match, the third item is selected, which is size 5 (3, 4, 5).
        If cboSize.SelectedIndex = -1 Then cboSize.SelectedIndex = 2

        LoadingData = False
    End Sub

    Private Sub cboColor_DrawItem(sender As Object, e As System.Windows.Forms.DrawItemEventArgs) Handles cboPenColor.DrawItem, cboBrushColor.DrawItem
        Dim g As Graphics = e.Graphics
        Dim rect As Rectangle = e.Bounds

        ' Background
        Dim txtBrush As Brush
        If e.State And DrawItemState.Selected Then
            txtBrush = Brushes.White
            g.FillRectangle(Brushes.LightBlue, rect)
        Else
            txtBrush = Brushes.Black
            g.FillRectangle(Brushes.White, rect)
        End If
        rect = New Rectangle(rect.X,
                                rect.Y + 1,
                                rect.Width,
                                rect.Height - 2)

        ' e.Index maps directly to NameColors, which relies on the item order set up in the
        ' constructor.
        Dim name As String = Utility.Drawing.NameColors(e.Index).Name
        Dim curColor As Color = Utility.Drawing.NameColors(e.Index).Color
        Dim recColor As Rectangle

        ' Draw text.
        g.DrawString(name, cboPenColor.Font, txtBrush, rect.Left, rect.Top)

        ' Draw color.
        recColor = New Rectangle(rect.Right - rect.Height * 4,
                                    rect.Top,
                                    rect.Height * 4,
                                    rect.Height)
        Using swatchBrush As New SolidBrush(curColor)
            g.FillRectangle(swatchBrush, recColor)
        End Using
    End Sub

    Private Sub Control_ValueChanged(sender As Object, e As EventArgs) Handles cboSize.SelectedIndexChanged, _
                                                                               cboType.SelectedIndexChanged, _
                                                                               cboPenColor.SelectedIndexChanged, _
                                                                               cboBrushColor.SelectedIndexChanged
        If LoadingData = False Then
            Call MakeAndShow()
            Changed = True
        End If
    End Sub

    Private Sub MakeAndShow()
        Dim pointType As Integer = cboType.SelectedIndex
        Dim size As Integer = cboSize.Text
        Dim penColor As Color = Utility.Drawing.NameColors(cboPenColor.SelectedIndex).Color
        Dim brushColor As Color = Utility.Drawing.NameColors(cboBrushColor.SelectedIndex).Color
        ' This assigns a new object rather than changing the one passed in, so the caller's symbol
        ' stays as it was unless it takes this one.
        PointSymbol = New PointSymbol(pointType, size, penColor, brushColor)
        pic.Invalidate()
    End Sub

    Private Sub pic_Paint(sender As Object, e As PaintEventArgs) Handles pic.Paint
        Dim g As Graphics = e.Graphics
        Dim x As Integer = pic.Width \ 2
        Dim y As Integer = pic.Height \ 2
        ' The symbol is drawn centred in the preview box.
        PointSymbol.Plot(g, x, y)
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' OK reports Cancel when no selection changed, so the caller can skip applying an
        ' unchanged symbol.
        If Changed Then
            Me.DialogResult = DialogResult.OK
        Else
            Me.DialogResult = DialogResult.Cancel
        End If
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub
End Class
