''' <summary>
''' A small dialog that asks for one value: a message, a text box and OK / Cancel. The kind of
''' value (text, number, file name) is checked on OK, then the optional validator; a rejected
''' entry keeps the dialog open with the reason in a tool tip. _result (and Success) is True after
''' OK.
''' </summary>
Public Class ShowGetInput
    Inherits System.Windows.Forms.Form

    ''' <summary>What the text box must hold.</summary>
    Public Enum TextOrNumber
        Text
        RealNumber
        ePositiveNumber
        FileNameText
    End Enum

    Public WithEvents lblMessage As System.Windows.Forms.Label
    Public WithEvents txtInput As System.Windows.Forms.TextBox
    Public WithEvents btnOK As System.Windows.Forms.Button
    Public WithEvents btnCancel As System.Windows.Forms.Button
    Private ReadOnly _toolTip As New System.Windows.Forms.ToolTip

    Public _result As Boolean = False
    Private _kind As TextOrNumber = TextOrNumber.Text
    Private _validator As Func(Of System.Windows.Forms.Control, System.Windows.Forms.ToolTip, Boolean)

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <param name="maxLength">Longest entry allowed; 0 for no limit.</param>
    Public Sub New(title As String, message As String, defaultText As String, kind As TextOrNumber,
                   validator As Func(Of System.Windows.Forms.Control, System.Windows.Forms.ToolTip, Boolean), maxLength As Integer)
        Me.New()
        Text = title
        lblMessage.Text = message
        txtInput.Text = defaultText
        _kind = kind
        _validator = validator
        If maxLength > 0 Then txtInput.MaxLength = maxLength
    End Sub

    Public ReadOnly Property Success As Boolean
        Get
            Return _result
        End Get
    End Property

    Private Sub InitializeComponent()
        lblMessage = New System.Windows.Forms.Label With {.AutoSize = False, .Location = New System.Drawing.Point(12, 9), .Size = New System.Drawing.Size(360, 40)}
        txtInput = New System.Windows.Forms.TextBox With {.Location = New System.Drawing.Point(12, 54), .Size = New System.Drawing.Size(360, 20)}
        btnOK = New System.Windows.Forms.Button With {.Text = "OK", .Location = New System.Drawing.Point(216, 84), .Size = New System.Drawing.Size(75, 23)}
        btnCancel = New System.Windows.Forms.Button With {.Text = "Cancel", .Location = New System.Drawing.Point(297, 84), .Size = New System.Drawing.Size(75, 23), .DialogResult = System.Windows.Forms.DialogResult.Cancel}
        Controls.AddRange({lblMessage, txtInput, btnOK, btnCancel})
        AcceptButton = btnOK
        CancelButton = btnCancel
        ClientSize = New System.Drawing.Size(384, 117)
        FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Dim reason As String = CheckKind(txtInput.Text, _kind)
        If reason <> "" Then
            _toolTip.Show(reason, txtInput, 0, txtInput.Height, 3000)
            Return
        End If
        If _validator IsNot Nothing AndAlso Not _validator(txtInput, _toolTip) Then Return
        _result = True
        DialogResult = System.Windows.Forms.DialogResult.OK
        Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        _result = False
        DialogResult = System.Windows.Forms.DialogResult.Cancel
        Close()
    End Sub

    ''' <summary>Why the text is not of the kind asked for, or "" when it is.</summary>
    Friend Shared Function CheckKind(text As String, kind As TextOrNumber) As String
        Dim value As Double
        Select Case kind
            Case TextOrNumber.RealNumber
                If Not Double.TryParse(text.Trim, value) Then Return "Enter a number."
            Case TextOrNumber.ePositiveNumber
                If Not Double.TryParse(text.Trim, value) OrElse Not value > 0 Then Return "Enter a number greater than zero."
            Case TextOrNumber.FileNameText
                If text.Trim = "" Then Return "Enter a name."
                If text.IndexOfAny(System.IO.Path.GetInvalidFileNameChars) >= 0 Then Return "The name may not hold any of  \ / : * ? "" < > |"
        End Select
        Return ""
    End Function

    ''' <summary>
    ''' The text made fit for the kind: characters a file name can't hold are dropped from
    ''' FileNameText; other kinds are only trimmed.
    ''' </summary>
    Public Shared Function CleanseText(text As String, kind As TextOrNumber) As String
        If text Is Nothing Then Return ""
        If kind = TextOrNumber.FileNameText Then
            Dim bad = System.IO.Path.GetInvalidFileNameChars
            Return New String(text.Where(Function(c) Not bad.Contains(c)).ToArray).Trim
        End If
        Return text.Trim
    End Function
End Class
