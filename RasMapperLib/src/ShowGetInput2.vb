''' <summary>
''' Like ShowGetInput, with two labelled values. Each value is checked for its kind (Enum1, Enum2)
''' and by its optional validator on OK; Result (and Success) is True after OK.
''' </summary>
Public Class ShowGetInput2
    Inherits System.Windows.Forms.Form

    ''' <summary>The same kinds as ShowGetInput.TextOrNumber.</summary>
    Public Enum TextOrNumber
        ''' <summary>
        ''' The members follow the order of ShowGetInput.TextOrNumber. The CInt conversions between
        ''' the two enums depend on that order.
        ''' </summary>
        Text
        RealNumber
        ePositiveNumber
        FileNameText
    End Enum

    Public WithEvents lblValue1 As System.Windows.Forms.Label
    Public WithEvents lblValue2 As System.Windows.Forms.Label
    Public WithEvents txtInput1 As System.Windows.Forms.TextBox
    Public WithEvents txtInput2 As System.Windows.Forms.TextBox
    Public WithEvents btnOK As System.Windows.Forms.Button
    Public WithEvents btnCancel As System.Windows.Forms.Button
    Private ReadOnly _toolTip As New System.Windows.Forms.ToolTip

    ''' <summary>
    ''' Only the OK handler sets this to True, and only after both boxes pass.
    ''' </summary>
    Public Result As Boolean = False
    Public Enum1 As TextOrNumber = TextOrNumber.Text
    Public Enum2 As TextOrNumber = TextOrNumber.Text
    Private _validator1 As Func(Of System.Windows.Forms.Control, System.Windows.Forms.ToolTip, Boolean)
    Private _validator2 As Func(Of System.Windows.Forms.Control, System.Windows.Forms.ToolTip, Boolean)

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub New(title As String, label1 As String, label2 As String, default1 As String, default2 As String,
                   kind1 As ShowGetInput.TextOrNumber, kind2 As ShowGetInput.TextOrNumber,
                   validator1 As Func(Of System.Windows.Forms.Control, System.Windows.Forms.ToolTip, Boolean),
                   validator2 As Func(Of System.Windows.Forms.Control, System.Windows.Forms.ToolTip, Boolean),
                   maxLength1 As Integer, maxLength2 As Integer)
        Me.New()
        Text = title
        lblValue1.Text = label1
        lblValue2.Text = label2
        txtInput1.Text = default1
        txtInput2.Text = default2
        ' The caller's ShowGetInput kind is converted to this class's enum by its numeric value.
        Enum1 = CType(CInt(kind1), TextOrNumber)
        Enum2 = CType(CInt(kind2), TextOrNumber)
        _validator1 = validator1
        _validator2 = validator2
        ' A limit of 0 or less leaves the TextBox's default maximum.
        If maxLength1 > 0 Then txtInput1.MaxLength = maxLength1
        If maxLength2 > 0 Then txtInput2.MaxLength = maxLength2
    End Sub

    Public ReadOnly Property Success As Boolean
        Get
            Return Result
        End Get
    End Property

    ''' <summary>
    ''' The text is returned as typed, untrimmed, even though the number checks parse the trimmed
    ''' text.
    ''' </summary>
    Public ReadOnly Property TextValue1 As String
        Get
            Return txtInput1.Text
        End Get
    End Property

    Public ReadOnly Property TextValue2 As String
        Get
            Return txtInput2.Text
        End Get
    End Property

    Private Sub InitializeComponent()
        lblValue1 = New System.Windows.Forms.Label With {.AutoSize = False, .Location = New System.Drawing.Point(12, 12), .Size = New System.Drawing.Size(170, 20)}
        txtInput1 = New System.Windows.Forms.TextBox With {.Location = New System.Drawing.Point(188, 9), .Size = New System.Drawing.Size(184, 20)}
        lblValue2 = New System.Windows.Forms.Label With {.AutoSize = False, .Location = New System.Drawing.Point(12, 41), .Size = New System.Drawing.Size(170, 20)}
        txtInput2 = New System.Windows.Forms.TextBox With {.Location = New System.Drawing.Point(188, 38), .Size = New System.Drawing.Size(184, 20)}
        btnOK = New System.Windows.Forms.Button With {.Text = "OK", .Location = New System.Drawing.Point(216, 70), .Size = New System.Drawing.Size(75, 23)}
        btnCancel = New System.Windows.Forms.Button With {.Text = "Cancel", .Location = New System.Drawing.Point(297, 70), .Size = New System.Drawing.Size(75, 23), .DialogResult = System.Windows.Forms.DialogResult.Cancel}
        Controls.AddRange({lblValue1, txtInput1, lblValue2, txtInput2, btnOK, btnCancel})
        AcceptButton = btnOK
        CancelButton = btnCancel
        ClientSize = New System.Drawing.Size(384, 103)
        FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
    End Sub

    Private Function Accepts(box As System.Windows.Forms.TextBox, kind As TextOrNumber,
                             validator As Func(Of System.Windows.Forms.Control, System.Windows.Forms.ToolTip, Boolean)) As Boolean
        ' The kind is converted back to ShowGetInput's enum so that its CheckKind can be reused.
        Dim reason As String = ShowGetInput.CheckKind(box.Text, CType(CInt(kind), ShowGetInput.TextOrNumber))
        If reason <> "" Then
            ' The reason shows just below the box for 3 seconds, and the dialog stays open.
            _toolTip.Show(reason, box, 0, box.Height, 3000)
            Return False
        End If
        ' The validator runs only after the kind check passes. It gets the box and the shared tool
        ' tip so that it can show its own reason.
        Return validator Is Nothing OrElse validator(box, _toolTip)
    End Function

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' The first box is checked first. If it fails, the second box is not checked, so at most
        ' one reason shows at a time.
        If Not Accepts(txtInput1, Enum1, _validator1) Then Return
        If Not Accepts(txtInput2, Enum2, _validator2) Then Return
        Result = True
        DialogResult = System.Windows.Forms.DialogResult.OK
        Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        ' Result is cleared so that Success reads False after Cancel.
        Result = False
        DialogResult = System.Windows.Forms.DialogResult.Cancel
        Close()
    End Sub
End Class
