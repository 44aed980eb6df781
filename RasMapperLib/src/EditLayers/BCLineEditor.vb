' Names boundary-condition lines as they are drawn. Closing a feature first runs the base polyline
' editor's checks, and then asks for a name when the line still has its default name.
Namespace EditLayers
Public Class BCLineEditor
    Inherits PolylineFeatureEditor

    Private _bcLayer As RASBoundaryConditionLines

    Public Sub New(ByVal bcLayer As RASBoundaryConditionLines)
        MyBase.New(bcLayer)
        Me._bcLayer = bcLayer
    End Sub

    Protected Overrides Sub OnFeatureClosed(ByVal fid As Integer)
        MyBase.OnFeatureClosed(fid)
    End Sub

    Protected Overrides Function OnFeatureClosing(ByVal fid As Integer) As Boolean
        If MyBase.OnFeatureClosing(fid) = False Then
            Return False
        End If

        If _bcLayer.GetIsDefaultName(fid) Then
            ' The prompt's Boolean result becomes the closing result, just as the base result does
            ' above.
            Return _bcLayer.PromptSetFeatureName(fid, "")
        End If

        Return True
    End Function
End Class
End Namespace
