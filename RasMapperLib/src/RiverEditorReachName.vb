''' <summary>
''' Dialog that asks for a river and reach name. The constructor builds a river map from the river's
''' geometry and fills the combo box with the existing river names; the caller then passes the
''' current names to Initialize, and those names are accepted unchanged. Each edit strips disallowed
''' characters and reruns CheckRiverReachNames, which sets the validity flag and the OK button to
''' match. OK or Enter closes the dialog with RiverAndReachOK True only while OK is enabled, so the
''' caller reads that property after the form closes.
''' </summary>
Public Class RiverEditorReachName
    Private _riverMap As Mapping.RiverMap
    ''' <summary>
    ''' Mirrors btnOk.Enabled; CheckRiverReachNames is its only writer.
    ''' </summary>
    Private _validRiverReachNames As Boolean = False
    Private _riverAndReachOK As Boolean = False
    ''' <summary>
    ''' Baseline names set by Initialize; a pair equal to them passes validation even though it
    ''' already exists in the map.
    ''' </summary>
    Private _initRiv As String = ""
    Private _initRch As String = ""

    Sub New(river As RASRiver)
        ' This call is required by the designer.
        InitializeComponent()

        _riverMap = river.Geometry.CreateRiverMap(False)
        FillRiverNames()

    End Sub

    Private Sub RiverEditorReachName_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        cboRiverName.MaxLength = 16
        txtReachName.MaxLength = 16
        ' Runs the check at load so the OK button's state matches the names placed by Initialize
        ' before the user types.
        CheckRiverReachNames()
        EnableOKButton()

    End Sub

    Public ReadOnly Property RiverAndReachOK() As Boolean
        Get
            Return _riverAndReachOK
        End Get
    End Property

    Private Sub FillRiverNames()
        ' Rivers with a Nothing name are skipped, and Contains keeps a river name from appearing
        ' twice.
        For rr = 0 To _riverMap.Rivers.Count - 1
            If Not _riverMap.Rivers(rr).Name Is Nothing Then
                Dim rvnm = _riverMap.Rivers(rr).Name
                If Not cboRiverName.Items.Contains(rvnm) Then
                    cboRiverName.Items.Add(rvnm)
                End If
            End If
        Next

    End Sub

    Private Sub EnableOKButton()
        btnOk.Enabled = _validRiverReachNames

    End Sub

    Private Sub btnOk_Click(sender As Object, e As EventArgs) Handles btnOk.Click
        AcceptIfValid()
    End Sub

    Private Sub AcceptIfValid()
        ' OK and every Enter handler route here, so the enabled state of OK is the single gate for
        ' accepting.
        If btnOk.Enabled Then
            _riverAndReachOK = True
            Me.Close()
        End If

    End Sub

    Public Sub Initialize(rivName As String, rchName As String, isRename As Boolean)
        If Not isRename Then
            Me.Text = "Provide River and Reach Name"
            cbRenameEntireRiver.Enabled = False
        Else
            Me.Text = "Rename River and Reach"
            ' The count excludes the reach being renamed: a river with 3 reaches shows "2 other
            ' Reaches", and one with a single reach disables the checkbox.
            Dim riv As Mapping.RiverMap.River = _riverMap.GetRiver(rivName)
            If Not riv Is Nothing Then
                Dim othReaches As Integer = riv.Reaches.Count - 1
                If othReaches > 0 Then
                    cbRenameEntireRiver.Text = "Rename entire River (" & othReaches.ToString & " other Reaches)"
                Else
                    cbRenameEntireRiver.Text = "Rename entire River (No other Reaches)"
                    cbRenameEntireRiver.Enabled = False
                End If
            Else
                cbRenameEntireRiver.Text = "Rename entire River (No other Reaches)"
                cbRenameEntireRiver.Enabled = False
            End If

        End If
        ' Assigning these texts raises TextChanged and validates before _initRiv and _initRch take
        ' the new values; the check at Load sees the final baseline.
        Me.cboRiverName.Text = rivName
        Me.txtReachName.Text = rchName
        _initRiv = rivName
        _initRch = rchName

        Me.StartPosition = FormStartPosition.CenterParent

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub RiverEditorReachName_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        If e.KeyCode.Equals(Keys.Enter) Then
            AcceptIfValid()
        End If
    End Sub

    Private Sub txtReach_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtReachName.KeyPress

    End Sub

    Private Sub cboRiverName_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles cboRiverName.KeyPress

    End Sub

    ''' <summary>
    ''' Returns True only for a character that is not a letter, digit, underscore, space, backspace
    ''' or period: '#' gives True, 'a' gives False.
    ''' </summary>
    Private Function isKeyPressOk(ByVal e As System.Windows.Forms.KeyPressEventArgs) As Boolean
        isKeyPressOk = False
        If Not Char.IsLetterOrDigit(e.KeyChar) Then 'Letters, numbers, and period are Ok.
            If e.KeyChar.ToString <> "_" Then       'underscore is ok
                If e.KeyChar <> " "c Then           'Spaces OK - they are converted to underscore in common
                    If e.KeyChar <> ChrW(Keys.Back) Then    'Backspace is ok
                        If e.KeyChar <> "."c Then            'Period is OK
                            'Note, we never even seee minus ("-") here.  The form already blocks that out.  Oh well.
                            isKeyPressOk = True
                        End If
                    End If
                End If
            End If
        End If
    End Function

    Private Sub cboRiverName_KeyUp(sender As Object, e As KeyEventArgs) Handles cboRiverName.KeyUp
        If e.KeyCode.Equals(Keys.Enter) Then
            AcceptIfValid()
        End If
    End Sub

    Private Sub txtReach_KeyUp(sender As Object, e As KeyEventArgs) Handles txtReachName.KeyUp
        If e.KeyCode.Equals(Keys.Enter) Then
            AcceptIfValid()
        End If

    End Sub

    Private Sub txtReach_TextChanged(sender As Object, e As EventArgs) Handles txtReachName.TextChanged
        ' Each character is compared in lowercase, so uppercase letters pass; anything outside
        ' this set is removed.
        Dim goodChar As String = " abcdefghijklmnopqrstuvwxyz1234567890_-"
        Dim nt As String = txtReachName.Text
        Dim char1 As String
        Dim char2 As String
        Dim sst As Integer = txtReachName.SelectionStart
        Dim ss As Integer
        Dim nToRem As Integer
        For i = 0 To txtReachName.Text.Length - 1
            char1 = txtReachName.Text.Substring(i, 1)
            char2 = char1.ToLower
            If goodChar.Contains(char2) = False Then
                ' Replace drops every occurrence of the bad character, but nToRem is just 1, so
                ' the caret moves back one place: "Ab#c" with the caret at 4 becomes "Abc" with
                ' the caret at 3. Subtraction below 0 is clamped.
                nt = nt.Replace(char1, String.Empty)
                nToRem = 1
            End If
        Next
        ss = sst - nToRem
        If ss < 0 Then ss = 0
        txtReachName.Text = nt
        txtReachName.Select(ss, 0)
        ' Runs after the cleaned text is put back, so validation always sees the stripped name.
        CheckRiverReachNames()

    End Sub

    Private Sub cboRiverName_TextChanged(sender As Object, e As EventArgs) Handles cboRiverName.TextChanged
        Dim goodChar As String = " abcdefghijklmnopqrstuvwxyz1234567890_-"
        Dim nt As String = cboRiverName.Text
        Dim char1 As String
        Dim char2 As String
        Dim sst As Integer = cboRiverName.SelectionStart
        Dim ss As Integer
        Dim nToRem As Integer
        For i = 0 To cboRiverName.Text.Length - 1
            char1 = cboRiverName.Text.Substring(i, 1)
            char2 = char1.ToLower
            If goodChar.Contains(char2) = False Then
                nt = nt.Replace(char1, String.Empty)
                nToRem = 1
            End If
        Next
        ss = sst - nToRem
        If ss < 0 Then ss = 0
        ' Same stripping as the reach box, applied to the river combo's text.
        cboRiverName.Text = nt
        cboRiverName.Select(ss, 0)
        CheckRiverReachNames()

    End Sub

    ''' <summary>
    ''' Both names must be non-empty. An unchanged pair is valid, a new river name is always valid,
    ''' and an existing river is valid only with a reach name it lacks: if river A has R1, typing
    ''' A/R1 (not the initial pair) fails and A/R2 passes. If GetRiver returns Nothing the pair
    ''' stays invalid.
    ''' </summary>
    Private Sub CheckRiverReachNames()
        _validRiverReachNames = False
        If cboRiverName.Text <> "" AndAlso _
            txtReachName.Text <> "" Then
            If cboRiverName.Text = _initRiv AndAlso _
                txtReachName.Text = _initRch Then
                _validRiverReachNames = True
            ElseIf _riverMap.ContainsRiver(cboRiverName.Text) Then
                Dim riv As Mapping.RiverMap.River = _riverMap.GetRiver(cboRiverName.Text)
                If Not riv Is Nothing Then
                    If Not _riverMap.ContainsReach(riv, txtReachName.Text) Then
                        _validRiverReachNames = True
                    End If
                End If
            Else
                _validRiverReachNames = True
            End If
        End If

        EnableOKButton()
    End Sub

End Class
