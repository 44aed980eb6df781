' Swaps a feature in the active layer with a stored replacement. Apply reads the current feature,
' writes the stored one and then keeps the old one. Each call therefore trades the two, which is
' why Undo simply calls Apply.
Namespace EditLayers.EditOperations

Public Class ReplaceFeature
    Inherits EditOperation

    Private _fid As Integer
    Private _feature As Feature

    Public Sub New(editLayer As FeatureEditor, fid As Integer, replacementFeature As Feature)
        MyBase.New(editLayer, New SelectedFeature(fid))
        _feature = replacementFeature
        _fid = fid
    End Sub

    Public Sub New(editLayer As FeatureEditor, selectedFeatureToReplace As SelectedFeature, replacementFeature As Feature)
        MyBase.New(editLayer, selectedFeatureToReplace)
        _feature = replacementFeature
        _fid = selectedFeatureToReplace.FID
    End Sub

    Public Overrides Sub Apply()
        Dim current As Feature = _ftEditor.ActiveLayer.Feature(_fid)
        _ftEditor.ActiveLayer.SetFeature(_fid, _feature)
        ' The displaced feature is kept so that the next Apply restores it.
        _feature = current
    End Sub

    Public Overrides Sub Undo()
        Apply()
    End Sub

    Public Overrides Function Label() As String
        Return "Swap Features"
    End Function
End Class

End Namespace
