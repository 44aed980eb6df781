' Adds a naming step when a newly drawn polyline is finished: after the base checks pass, the user
' is asked for a name, and cancelling the dialog keeps the feature from closing.
Namespace EditLayers
Public Class NamedPolylineFeatureEditor
    Inherits PolylineFeatureEditor
    Public Sub New(ftLayer As RasMapperLib.PolylineFeatureLayer)
        MyBase.New(ftLayer)
    End Sub

    Protected Overrides Function OnFeatureClosing(fid As Integer) As Boolean
        If (MyBase.OnFeatureClosing(fid) = False) Then Return False
        ' Only a feature that is being created prompts for a name; closing an existing feature
        ' after an edit skips the dialog.
        If (_editorToolBar.IsAddNewFeatureMode = False) Then Return True

        Dim reason As String = "Provide a unique name for the " & _polylineLayer.SimpleFeatureTypeName
        Using sginput As New ShowGetInput
        sginput.Text = "Name " & _polylineLayer.SimpleFeatureTypeName
        sginput.lblMessage.Text = reason
        sginput.txtInput.Text = _polylineLayer.GetFeatureName(fid)
        sginput.ShowDialog()
        If sginput._result = True Then
            _polylineLayer.SetFeatureName(fid, sginput.txtInput.Text)
            Return True
        Else
            Return False
        End If
        End Using
    End Function

End Class
End Namespace
