''' <summary>
''' Asks where to write a GeoTIFF export and at what cell size, and (when a list of parameters is
''' given) which parameter to write. Rows and columns cover the layer's extent at that cell size.
''' </summary>
Public Class CreateTiff
    Inherits System.Windows.Forms.Form

    Private tbFilename As TextBox
    Private WithEvents btnBrowse As Button
    Private WithEvents tbCellSize As TextBox
    Private lblSize As Label
    Private lblParameter As Label
    Private cboParameter As ComboBox
    Private WithEvents btnOK As Button
    Private btnCancel As Button

    ''' <summary>
    ''' Stays Nothing until GetParameters stores the layer's extent, and until then Cols and Rows
    ''' both return 0.
    ''' </summary>
    Private _extent As Extent
    Private _parameters As List(Of String)

    Public Sub New()
        Me.New(Nothing)
    End Sub

    Public Sub New(parameters As List(Of String))
        _parameters = parameters
        InitializeComponent()
        ' Without a non-empty list, the parameter row stays hidden and the combo box has no items,
        ' so SelectedParameter returns Nothing.
        Dim hasParams = _parameters IsNot Nothing AndAlso _parameters.Count > 0
        lblParameter.Visible = hasParams
        cboParameter.Visible = hasParams
        If hasParams Then
            cboParameter.Items.AddRange(_parameters.Cast(Of Object).ToArray())
            ' The list is DropDownList style and starts at the first entry, so SelectedParameter
            ' returns an item whenever a list was given.
            cboParameter.SelectedIndex = 0
        End If
    End Sub

    Public ReadOnly Property Filename As String
        Get
            ' Trimming makes a name of only spaces count as empty in btnOK_Click.
            Return tbFilename.Text.Trim()
        End Get
    End Property

    ''' <summary>NaN when the text is not a number.</summary>
    Public ReadOnly Property Cellsize As Double
        Get
            Dim cs As Double
            ' Parsing follows the current culture, and NaN tells callers that the text did not
            ' parse.
            If Double.TryParse(tbCellSize.Text, cs) Then Return cs
            Return Double.NaN
        End Get
    End Property

    Public ReadOnly Property Cols As Integer
        Get
            ' Not Cellsize > 0 is true for NaN, zero and negative sizes, because any comparison
            ' with NaN is false. Ceiling counts a partial cell at the edge, e.g. width 1050 and
            ' cell size 100 give 10.5, so 11 columns.
            If _extent Is Nothing OrElse Not Cellsize > 0 Then Return 0
            Return CInt(Math.Ceiling(_extent.Width / Cellsize))
        End Get
    End Property

    Public ReadOnly Property Rows As Integer
        Get
            If _extent Is Nothing OrElse Not Cellsize > 0 Then Return 0
            Return CInt(Math.Ceiling(_extent.Height / Cellsize))
        End Get
    End Property

    ''' <summary>The chosen parameter, or Nothing when no list was given.</summary>
    Public ReadOnly Property SelectedParameter As String
        Get
            If cboParameter.Items.Count = 0 Then Return Nothing
            Return CStr(cboParameter.SelectedItem)
        End Get
    End Property

    ''' <summary>Shows the dialog modally for a layer of the given extent; read DialogResult afterwards.</summary>
    Public Sub GetParameters(extent As Extent)
        _extent = extent
        ' An existing cell size is kept, so a value typed earlier survives a later call. For
        ' example, an extent of 5000 by 2000 gives 5000 / 1000, which is "5".
        If _extent IsNot Nothing AndAlso String.IsNullOrEmpty(tbCellSize.Text) Then
            ' Start at a cell size that gives about 1000 cells across the longer side.
            Dim longest = Math.Max(_extent.Width, _extent.Height)
            If longest > 0 Then tbCellSize.Text = (longest / 1000.0).ToString("G4")
        End If
        ' The size label is refreshed here as well, because the TextChanged handler runs only when
        ' the text actually changes.
        UpdateSize()
        If SharedData.RasMapper IsNot Nothing Then
            ShowDialog(SharedData.RasMapper)
        Else
            ShowDialog()
        End If
    End Sub

    Private Sub InitializeComponent()
        Dim lblFile As New Label With {.Text = "Output GeoTIFF:", .Location = New System.Drawing.Point(12, 15), .AutoSize = True}
        tbFilename = New TextBox With {.Location = New System.Drawing.Point(110, 12), .Size = New Size(300, 20),
                                       .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        btnBrowse = New Button With {.Text = "...", .Location = New System.Drawing.Point(416, 11), .Size = New Size(30, 22),
                                     .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        Dim lblCell As New Label With {.Text = "Cell size:", .Location = New System.Drawing.Point(12, 45), .AutoSize = True}
        tbCellSize = New TextBox With {.Location = New System.Drawing.Point(110, 42), .Size = New Size(100, 20)}
        lblSize = New Label With {.Location = New System.Drawing.Point(220, 45), .AutoSize = True}
        lblParameter = New Label With {.Text = "Parameter:", .Location = New System.Drawing.Point(12, 75), .AutoSize = True}
        cboParameter = New ComboBox With {.Location = New System.Drawing.Point(110, 72), .Size = New Size(200, 21),
                                          .DropDownStyle = ComboBoxStyle.DropDownList}
        btnOK = New Button With {.Text = "OK", .Location = New System.Drawing.Point(290, 110), .Size = New Size(75, 23),
                                 .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}
        btnCancel = New Button With {.Text = "Cancel", .Location = New System.Drawing.Point(371, 110), .Size = New Size(75, 23),
                                     .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right, .DialogResult = DialogResult.Cancel}
        Controls.AddRange({lblFile, tbFilename, btnBrowse, lblCell, tbCellSize, lblSize, lblParameter, cboParameter, btnOK, btnCancel})
        AcceptButton = btnOK
        CancelButton = btnCancel
        ClientSize = New Size(458, 145)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        Text = "Create GeoTIFF"
    End Sub

    Private Sub UpdateSize()
        If Cols > 0 AndAlso Rows > 0 Then
            lblSize.Text = Format(Cols) & " columns x " & Format(Rows) & " rows"
        Else
            lblSize.Text = ""
        End If
    End Sub

    Private Sub tbCellSize_TextChanged(sender As Object, e As EventArgs) Handles tbCellSize.TextChanged
        UpdateSize()
    End Sub

    Private Sub btnBrowse_Click(sender As Object, e As EventArgs) Handles btnBrowse.Click
        Using sfd As New SaveFileDialog
            sfd.Filter = "GeoTIFF (*.tif)|*.tif"
            sfd.OverwritePrompt = True
            ' The browser opens at the current name when one has been typed.
            If Not String.IsNullOrEmpty(tbFilename.Text) Then sfd.FileName = tbFilename.Text
            If sfd.ShowDialog(Me) = DialogResult.OK Then tbFilename.Text = sfd.FileName
        End Using
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        If String.IsNullOrEmpty(Filename) Then
            MessageBox.Show(Me, "Please choose an output filename.", Text)
            Return
        End If
        ' Only text that does not parse is refused here.
        If Double.IsNaN(Cellsize) Then
            MessageBox.Show(Me, "Please enter a numeric cell size.", Text)
            Return
        End If
        ' The extension is added when missing, e.g. "out" becomes "out.tif", while "OUT.TIF" is
        ' kept as it is.
        If Not Filename.EndsWith(".tif", StringComparison.OrdinalIgnoreCase) Then tbFilename.Text = Filename & ".tif"
        DialogResult = DialogResult.OK
        Close()
    End Sub

End Class
