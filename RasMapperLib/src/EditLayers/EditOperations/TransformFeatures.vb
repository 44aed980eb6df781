' Moves every selected feature by a Transform. Apply transforms each feature and Undo applies the
' inverse transform; both then send one modified notice for the selected ids. Features that have
' no editable form are skipped.
Namespace EditLayers.EditOperations

Public Class TransformFeatures
    Inherits EditOperation

    Private ReadOnly _transformer As Transform

    Public Sub New(editLayer As FeatureEditor, selectedSet As SelectedFeatureCollection, transformer As Transform)
        MyBase.New(editLayer, selectedSet)
        _transformer = transformer
    End Sub

    Public Overrides Sub Apply()
        TransformPoints(_transformer)
        Notify()
    End Sub

    Public Overrides Sub Undo()
        ' Undo restores positions only as exactly as the inverse cancels the original transform.
        Dim inverseTransform As Transform = _transformer.InverseTransform()
        TransformPoints(inverseTransform)
        Notify()
    End Sub

    Private Sub TransformPoints(transformer As Transform)
        For Each fid As Integer In _selectedFeatureCollection.FIDs()
            Dim ft As IEditableFeature = _ftEditor.ActiveLayer.EditableFeature(fid)
            If ft IsNot Nothing Then
                ft.TransformFeature(transformer)
            End If
        Next
    End Sub

    Private Sub Notify()
        _ftEditor.ActiveLayer.NotifyFeatureModified(_selectedFeatureCollection.CopyFIDs())
    End Sub

    Public Overrides Function Label() As String
        If _selectedFeatureCollection.Count = 1 Then
            Return "Move 1 Feature"
        End If
        ' A single feature gives "Move 1 Feature"; three give "Move 3 Features".
        Return "Move " + _selectedFeatureCollection.Count.ToString() + " Features"

    End Function
End Class

End Namespace
