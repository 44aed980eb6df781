' Shows a dialog for picking a pen's color, opacity, width and dash style, starting from the pen
' passed in. The constructor fills the combo boxes and selects the entries that match that pen
' while LoadingData blocks change handling. After that, every control change builds a new Pen and
' repaints the preview. The caller reads Pen after OK, which is returned only if something
' changed.
Imports System.Drawing.Drawing2D

Public Class SelectPen
    Public Pen As Pen
    Public Changed As Boolean = False
    Private LoadingData As Boolean = True

    Public Sub New(ByVal curPen As Pen)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.

        Me.Pen = curPen
        For i As Integer = 0 To Utility.Drawing.NameColors.Count - 1
            cboColor.Items.Add("")
            ' Only RGB is compared; alpha goes to the trackbar. If several named colors match, the
            ' last one wins because the loop keeps going.
            If Me.Pen.Color.R = Utility.Drawing.NameColors.Item(i).Color.R And Me.Pen.Color.G = Utility.Drawing.NameColors.Item(i).Color.G And Me.Pen.Color.B = Utility.Drawing.NameColors.Item(i).Color.B Then
                cboColor.SelectedIndex = i
            End If
        Next
        If cboColor.SelectedIndex = -1 Then cboColor.SelectedIndex = 8
        tb.Value = Me.Pen.Color.A
        For i As Integer = 0 To 7
            cboWidth.Items.Add(i)
            ' Width is compared with whole numbers 0 to 7, so a width such as 1.5 leaves no
            ' selection, and MakeAndShowPen then keeps the old width.
            If Me.Pen.Width = i Then cboWidth.SelectedIndex = i
        Next
        For i As Integer = 0 To 4
            cboDash.Items.Add(i)
            ' Item indices 0 to 4 follow the DashStyle enum order (Solid through DashDotDot), so
            ' Custom leaves no selection.
            If Me.Pen.DashStyle = i Then cboDash.SelectedIndex = i
        Next
        ' This is cleared only after every selection is set, so the change events raised during
        ' setup neither rebuild Pen nor set Changed.
        LoadingData = False
    End Sub

    Private Sub cboColor_DrawItem(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DrawItemEventArgs) Handles cboColor.DrawItem
        Utility.Drawing.DrawComboColorItem(cboColor, e)
    End Sub

    Private Sub cboDash_DrawItem(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DrawItemEventArgs) Handles cboDash.DrawItem
        Dim G As Graphics = e.Graphics
        Dim R As Rectangle = e.Bounds
        Dim fgBrush As Brush
        If ((e.State And DrawItemState.Selected) = DrawItemState.Selected) Then
            fgBrush = Brushes.White
            G.FillRectangle(Brushes.LightBlue, R)
        Else
            fgBrush = Brushes.Black
            G.FillRectangle(Brushes.White, R)
        End If
        ' The background is painted before this check, so the empty edit area is still cleared.
        If e.Index < 0 Then Exit Sub
        Dim tempPen As Pen = New Pen(Color.Black, 2)
        ' The item index is used directly as the DashStyle value.
        tempPen.DashStyle = e.Index
        Dim YCenter As Integer = (e.Bounds.Top + (e.Bounds.Height / 2))
        G.DrawLine(tempPen, 5, YCenter, e.Bounds.Width - 10, YCenter)
        tempPen.Dispose()
    End Sub

    Private Sub Control_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tb.ValueChanged, cboColor.SelectedIndexChanged, cboWidth.SelectedIndexChanged, cboDash.SelectedIndexChanged
        If Not LoadingData Then
            Call MakeAndShowPen()
            Me.Changed = True
        End If
    End Sub

    Private Sub MakeAndShowPen()
        Dim NewColor As Color = Utility.Drawing.NameColors.Item(cboColor.SelectedIndex).Color
        NewColor = Utility.Drawing.ChangeAlpha(CByte(tb.Value), NewColor)
        ' Items are integers, so Text converts straight to a width. For example, item 3 gives 3.0,
        ' and -1 keeps the current width.
        Dim W As Single = If(cboWidth.SelectedIndex = -1, Pen.Width, CSng(cboWidth.Text))
        Dim OldPen As Pen = Pen
        ' A new Pen object replaces the field, so the pen given to the constructor keeps its
        ' settings.
        Pen = New Pen(NewColor, W)
        If cboDash.SelectedIndex = -1 Then
            Pen.DashPattern = OldPen.DashPattern
        Else
            Pen.DashStyle = cboDash.SelectedIndex
        End If
        pic.Invalidate()
    End Sub

    Private Sub pic_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pic.Paint
        Dim G As Graphics = e.Graphics
        Dim YCenter As Integer = pic.Height \ 2
        G.DrawLine(Pen, 5, YCenter, pic.Width - 10, YCenter)
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' When no control changed after loading, OK reports Cancel, so the caller can skip
        ' applying Pen.
        If Me.Changed Then
            Me.DialogResult = DialogResult.OK
        Else
            Me.DialogResult = DialogResult.Cancel
        End If
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub SelectPen_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    End Sub
End Class
