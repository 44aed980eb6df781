''' <summary>
''' Shows a dialog for picking a payload name from cbPayload and, in normal mode, a field from
''' cbFields, with the current values preselected when they are given. In delete mode the
''' constructor changes the form's title and the OK button's text and sets _del. The Load handler
''' then hides the field controls and narrows the form. The OK and Close buttons only set
''' DialogResult and close the form.
''' </summary>
Public Class CreateLandCoverLayerPayloadColumns
    Dim _del As Boolean
    Public Sub New(ByVal payloadNames As List(Of String), ByVal currentPayLoadName As String, fields As List(Of String), ByVal currentField As String, delPayLoadColumns As Boolean)
        ' This call is required by the designer.
        InitializeComponent()

        cbPayload.DataSource = payloadNames
        If Not currentPayLoadName Is Nothing Then cbPayload.SelectedItem = currentPayLoadName
        If Not delPayLoadColumns Then
            cbFields.DataSource = fields
            If Not currentField Is Nothing Then cbFields.SelectedItem = currentField
        Else
            Me.Text = "Select a Column to Remove"
            Me.btnOK.Text = "Delete"
            _del = delPayLoadColumns
        End If

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub btnOK_Click(sender As System.Object, e As System.EventArgs) Handles btnOK.Click

        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnClose_Click(sender As System.Object, e As System.EventArgs) Handles btnClose.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()

    End Sub
    Private Sub CreateLandCoverLayerPayloadColumns_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        If _del Then
            Dim deltaw As Integer = Me.cbPayload.Location.X - (Me.lblPayLoad.Location.X + Me.lblPayLoad.Size.Width)
            Dim deltaw2 As Integer = Me.Width - (Me.btnClose.Location.X + Me.btnClose.Size.Width)
            Dim deltaw3 As Integer = Me.lblField.Location.X - (Me.cbPayload.Location.X + Me.cbPayload.Size.Width)
            Dim deltaw4 As Integer = Me.btnClose.Location.X - (Me.btnOK.Location.X + Me.btnOK.Size.Width)
            ' The form shrinks by the field label's width, the field combo's width and the gap
            ' between the payload label and its combo. For example, 60 + 6 + 120 = 186 pixels
            ' narrower.
            Me.Width = Me.Width - (Me.lblField.Width + deltaw + Me.cbFields.Width)
            Me.lblField.Visible = False
            Me.cbFields.Visible = False
        End If
    End Sub
End Class
