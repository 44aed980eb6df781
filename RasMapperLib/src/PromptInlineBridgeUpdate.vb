''' <summary>
''' Dialog that shows new and current values for a river station and an upstream distance, and lets
''' the user pick which to keep through radio buttons that callers read from the read-only
''' properties. The constructor hides either group box when its prompt flag is false. Closing the
''' window without OK or Cancel counts as Cancel.
''' </summary>
Public Class PromptInlineBridgeUpdate
    Private _clickedOK As Boolean = False
    Private _clickedCancel As Boolean = False

    Public ReadOnly Property UseNewRS() As Boolean
        Get
            UseNewRS = rbNewRS.Checked
        End Get
    End Property

    Public ReadOnly Property UseNewProfile() As Boolean
        Get
            UseNewProfile = rbNewProfile.Checked
        End Get
    End Property

    Public ReadOnly Property UseNewUSDist() As Boolean
        Get
            UseNewUSDist = rbNewUSDis.Checked
        End Get
    End Property

    Public Sub New(ByVal newRS As String, ByVal oldRS As String, ByVal newUSDist As Single, ByVal oldUSDIst As Single, ByVal promptRS As Boolean, ByVal promptProfile As Boolean)

        ' This call is required by the designer.
        InitializeComponent()

        If Not promptRS Then
            gbRS.Visible = False
        Else
            tbNewRS.Text = newRS.ToString
            tbCurRS.Text = oldRS.ToString
        End If

        If Not promptProfile Then
            gbProfile.Visible = False
        Else
            tbNewUSDist.Text = newUSDist.ToString
            tbCurUSDis.Text = oldUSDIst.ToString
        End If

    End Sub

    Private Sub PromptInlineBridgeUpdate_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' Closing from the title bar or with Alt+F4 sets neither flag, so the close is routed
        ' through the Cancel handler, which makes DialogResult Cancel.
        If Not _clickedCancel AndAlso Not _clickedOK Then
            btnCancel_Click(Nothing, Nothing)
        End If
        ' Both flags are reset so that a reused instance judges its next close afresh.
        _clickedOK = False
        _clickedCancel = False
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        _clickedOK = True
        Me.DialogResult = System.Windows.Forms.DialogResult.OK

    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        _clickedCancel = True
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
    End Sub

End Class
