''' <summary>
''' Collects a contour extent, interval and filter tolerance in a dialog, and exposes them through
''' read-only properties after it closes; Success tells the caller whether the values were accepted.
''' Each text change reparses its box into a backing field and a validity flag, then repaints so the
''' Paint handler can outline bad boxes in red. OK, Enter, Cancel and the window's close box all go
''' through the same click flags. Only OK with both values valid sets Success, and FormClosing
''' treats any other close as a cancel.
''' </summary>
Public Class VectorContourForm

    Private _extent As String
    ''' <summary>
    ''' These flags start True, so the boxes are not outlined red before anything is typed.
    ''' </summary>
    Private _intervalOK As Boolean = True
    Private _interval As Double
    Private _filterToleranceOK As Boolean = True
    Private _filterTolerance As Double

    ''' <summary>
    ''' These record which button ended the dialog, so FormClosing can tell a button close from any
    ''' other close.
    ''' </summary>
    Private _clickedOK As Boolean = False
    Private _clickedCancel As Boolean = False

    Public Success As Boolean = False

    Public ReadOnly Property Extent As String
        Get
            Return _extent
        End Get
    End Property

    Public ReadOnly Property Interval As Double
        Get
            Return _interval
        End Get
    End Property

    Public ReadOnly Property FilterTolerance As Double
        Get
            Return _filterTolerance
        End Get
    End Property

    Public Sub New()
        InitializeComponent()
        Me.KeyPreview = True
        ' Setting index 0 raises SelectedIndexChanged, which fills _extent with the first item.
        cbExtent.SelectedIndex = 0
        lblInterval.Text = "Interval (" + SharedData.ShortLengthUnits + "):"
        lblFilterTol.Text = "Filer Tolerance (" + SharedData.ShortLengthUnits + "):"
    End Sub

    '----- event handlers -----

    Private Sub VectorContourForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.CenterToParent()
    End Sub

    Private Sub cbExtent_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbExtent.SelectedIndexChanged
        _extent = cbExtent.SelectedItem.ToString
    End Sub

    Private Sub tbInterval_TextChanged(sender As Object, e As EventArgs) Handles tbInterval.TextChanged
        ' On a failed parse TryParse leaves _interval at 0. For example, "-1" parses but fails the
        ' > 0 test.
        _intervalOK = Double.TryParse(tbInterval.Text, _interval)
        If _intervalOK Then _intervalOK = _interval > 0
        ' Refresh forces Me_Paint to redraw the borders from the updated flags.
        Me.Refresh()
    End Sub

    Private Sub tbFilterTol_TextChanged(sender As Object, e As EventArgs) Handles tbFilterTol.TextChanged
        _filterToleranceOK = Double.TryParse(tbFilterTol.Text, _filterTolerance)
        ' Zero is accepted here, unlike the interval.
        If _filterToleranceOK Then _filterToleranceOK = _filterTolerance >= 0
        Me.Refresh()
    End Sub

    Sub Me_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint
        Utilities.Form.DrawControlBorderRedIfBad(IGraphics.ConvertGraphics(e.Graphics), _intervalOK, tbInterval)
        Utilities.Form.DrawControlBorderRedIfBad(IGraphics.ConvertGraphics(e.Graphics), _filterToleranceOK, tbFilterTol)
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Success = False
        _clickedCancel = True
        Close()
    End Sub

    Private Sub Me_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' A close not started by either button, such as the title-bar box, is handled as Cancel.
        ' The flags are then cleared so a reused form starts fresh.
        If Not _clickedCancel AndAlso Not _clickedOK Then
            Me.btnCancel_Click(Nothing, Nothing)
        End If
        _clickedOK = False
        _clickedCancel = False
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' With a bad value the dialog stays open and lists each failing field.
        If _intervalOK AndAlso _filterToleranceOK Then
            _clickedOK = True
            Success = True
            Me.Close()
        Else
            Dim msg = "Please fix the following problems:"
            If Not _intervalOK Then msg += ControlChars.NewLine & "Interval should be a real number greater than 0"
            If Not _filterToleranceOK Then msg += ControlChars.NewLine & "Filter Tolerance should be a real number greater or equal to 0"
            MessageBox.Show(msg, "Cannot Apply", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub

    Private Sub Me_KeyUp(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        ' KeyPreview, set in the constructor, lets the form see Enter even while a text box has
        ' focus.
        If e.KeyCode.Equals(Keys.Enter) Then
            Me.btnOK_Click(Nothing, Nothing)
        End If
    End Sub
End Class
