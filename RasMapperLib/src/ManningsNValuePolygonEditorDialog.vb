Public Class ManningsNValuePolygonEditorDialog

    Private _mannLayer As PolygonFeatureLayer
    Private _makeUnique As Boolean
    Private _dt As DataTable
    Private _col As Integer
    Private _result As Boolean = False
    Private _desc As String
    Private _val As Single
    Private _kvp As New Dictionary(Of String, Single)

    Public Sub New(ByVal mannLayer As PolygonFeatureLayer, ByVal mannNCol As Integer, ByVal makeUnique As Boolean)

        InitializeComponent()

        _mannLayer = mannLayer
        _dt = _mannLayer.FeatureTable
        _col = mannNCol
        _makeUnique = makeUnique
        If _makeUnique Then
            cboName.DropDownStyle = ComboBoxStyle.Simple
        End If
        Me.StartPosition = FormStartPosition.CenterParent

        ' FillNames must run before SetInitialValues, which selects items in cboName.
        FillNames()
        SetInitialValues()
    End Sub

    ''' <summary>
    ''' Picks a classification of the land cover layer and its value of the layer's first parameter
    ''' (Manning's n for land cover). A name not in the classification may be typed.
    ''' </summary>
    Public Sub New(ByVal lcLayer As LandCoverLayer, ByVal classificationValue As String)

        InitializeComponent()
        Me.StartPosition = FormStartPosition.CenterParent

        Dim param = If(lcLayer.Parameters Is Nothing OrElse lcLayer.Parameters.Count = 0, Nothing, lcLayer.Parameters(0))
        If param IsNot Nothing Then lblReach.Text = param.VariableName & ":"
        If lcLayer.Classification IsNot Nothing Then
            For Each className In lcLayer.Classification.GetAllClassifications().Values
                If cboName.Items.Contains(className) Then Continue For
                cboName.Items.Add(className)
                If param IsNot Nothing AndAlso param.Values.ContainsKey(className) Then _kvp.Item(className) = param.Values(className)
            Next
        End If
        ' Selecting a listed name shows its stored value through SelectedIndexChanged.
        cboName.SelectedIndex = cboName.Items.IndexOf(classificationValue)
        cboName.Text = classificationValue
    End Sub

    Private Sub ManningsNValuePolygonEditor_Load(sender As Object, e As EventArgs) Handles Me.Load

    End Sub

    Private Sub FillNames()
        For index = 0 To _dt.Rows.Count - 1
            ' Only the first row with each name is kept, so later rows repeating a name do not
            ' change its stored value.
            Dim val As String = _dt.Rows(index)("Name").ToString
            If Not cboName.Items.Contains(val) Then
                cboName.Items.Add(val)
                _kvp.Item(val) = GetDatatableSingle(index, "n_Value")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Rows are addressed by position. A missing or DBNull cell yields the fallback, 0.06 by
    ''' default.
    ''' </summary>
    Private Function GetDatatableSingle(ByVal fid As Integer, ByVal colName As String, Optional ByVal fallback As Single = 0.06) As Single
        Dim val = _dt.Rows(fid)(colName)
        If IsNothing(val) OrElse IsDBNull(val) Then
            GetDatatableSingle = fallback
        Else
            GetDatatableSingle = CType(val, Single)
        End If
    End Function

    Private Sub SetInitialValues()
        ' With makeUnique the last row is shown; otherwise the second-to-last row, unless the
        ' table holds only one row.
        Dim index As Integer = _dt.Rows.Count - 1
        If Not _makeUnique Then
            If index > 0 Then
                index -= 1
            End If
        End If
        txtnValue.Text = _dt.Rows(index)(_col).ToString
        Dim name As String = _dt.Rows(index)("Name").ToString
        'Set selecteditem to first item in the box first to avoid 
        'issues with auto complete mode.
        cboName.SelectedIndex = 0
        ' Each selection raises SelectedIndexChanged, which replaces the text set above with the
        ' stored value for that name, when one exists.
        For index2 = 0 To cboName.Items.Count - 1
            If name = cboName.Items(index2).ToString Then
                cboName.SelectedIndex = index2
                Return
            End If
        Next
    End Sub


    Public ReadOnly Property Result As Boolean
        Get
            Result = _result
        End Get
    End Property

    Public ReadOnly Property Description As String
        Get
            Description = _desc
        End Get
    End Property

    Public ReadOnly Property Classification As String
        Get
            Return _desc
        End Get
    End Property

    ''' <summary>
    ''' The confirmed value, for the first parameter; the others are not edited here.
    ''' </summary>
    Public ReadOnly Property Values As List(Of Single)
        Get
            Return New List(Of Single) From {_val}
        End Get
    End Property

    ''' <summary>
    ''' Reads as "0" until a value has been confirmed.
    ''' </summary>
    Public ReadOnly Property nValue As String
        Get
            nValue = CType(_val, String)
        End Get
    End Property

    Private Sub btnOk_Click(sender As Object, e As EventArgs) Handles btnOk.Click
        AcceptIfValid()
    End Sub


    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Close()
    End Sub

    ''' <summary>
    ''' Enter is discarded in KeyPress, so it is acted on here when the key is released.
    ''' </summary>
    Private Sub txtVal_KeyUp(sender As Object, e As KeyEventArgs) Handles txtnValue.KeyUp
        If e.KeyCode.Equals(Keys.Enter) Then
            AcceptIfValid()
        End If
    End Sub


    Private Sub AcceptIfValid()
        ' If either box is empty nothing happens, and the dialog stays open with Result still
        ' False.
        Dim parsed As Single
        If cboName.Text <> "" AndAlso txtnValue.Text <> "" AndAlso Single.TryParse(txtnValue.Text, parsed) Then
            _desc = cboName.Text
            _val = parsed
            _result = True
            Close()
        End If
    End Sub

    Private Sub txtVal_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtnValue.KeyPress
        e.Handled = isKeyPressNumericOK(e)
    End Sub

    ''' <summary>
    ''' Returns True to discard the key. When all text is selected the box is cleared first (except for Enter), so the
    ''' period check sees an empty box.
    ''' </summary>
    Private Function isKeyPressNumericOK(ByVal e As KeyPressEventArgs) As Boolean
        ' accept only numerics, the period, backspaces and enter key

        If (txtnValue.SelectionLength = txtnValue.Text.Length) AndAlso e.KeyChar <> Chr(Keys.Enter) Then
            ' clear the textbox
            txtnValue.Text = ""
        End If

        ' default to not handled
        isKeyPressNumericOK = False

        'Return TRUE if you don't want the key to be handled

        ' if the keychar is not a digit
        If Not Char.IsNumber(e.KeyChar) AndAlso Not Char.IsDigit(e.KeyChar) Then
            ' if this is a period
            If e.KeyChar = "." Then
                ' if the current text box contents already contains a period
                If txtnValue.Text.Contains(".") Then
                    ' then this is not allowed!
                    isKeyPressNumericOK = True
                End If
                ' elseif this is a backspace character, it's okay
            ElseIf e.KeyChar = Chr(Keys.Back) Then
                ' do nothing, and let the keypress through
            ElseIf e.KeyChar = Chr(Keys.Enter) Then
                ' leave for the KeyUp event handler
                isKeyPressNumericOK = True
            Else
                ' otherwise throw away the character
                isKeyPressNumericOK = True
            End If
        End If
    End Function

    Private Sub cboName_KeyPress(sender As Object, e As KeyPressEventArgs) Handles cboName.KeyPress
        e.Handled = isKeyPressTextOk(e)
    End Sub


    Private Function isKeyPressTextOk(ByVal e As KeyPressEventArgs) As Boolean
        isKeyPressTextOk = False
        'Return TRUE if you don't want the key to be handled
        If Not Char.IsLetterOrDigit(e.KeyChar) Then
            ' Besides letters and digits, only underscore, space, backspace and period get
            ' through.
            If e.KeyChar.ToString <> "_" And e.KeyChar <> " "c And e.KeyChar <> Chr(Keys.Back) And e.KeyChar <> "."c Then

                isKeyPressTextOk = True
            End If
        End If
    End Function

    Private Sub cboName_KeyUp(sender As Object, e As KeyEventArgs) Handles cboName.KeyUp
        If e.KeyCode.Equals(Keys.Enter) Then
            AcceptIfValid()
        End If
    End Sub

    Private Sub cboName_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboName.SelectedIndexChanged
        Dim val As Single
        If _kvp.TryGetValue(cboName.Items(cboName.SelectedIndex).ToString, val) Then
            txtnValue.Text = val
        End If
    End Sub
End Class
