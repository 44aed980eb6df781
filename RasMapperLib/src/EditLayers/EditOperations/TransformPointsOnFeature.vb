Namespace EditLayers.EditOperations

Public Class TransformPointsOnFeature
    Inherits EditOperation

    Private ReadOnly _transformer As Transform
    Private ReadOnly _selectedFt As SelectedFeature
    ''' <summary>
    ''' When set, the selected points go to the feature together (TransFormPoints), as an affine
    ''' rotate or scale needs; otherwise each point is moved on its own.
    ''' </summary>
    Private ReadOnly _transformAllSelected As Boolean

    Public Sub New(editLayer As FeatureEditor, selectedFt As SelectedFeature, transformer As Transform, Optional transformAllSelected As Boolean = False)
        MyBase.New(editLayer, selectedFt)
        _transformer = transformer
        _transformAllSelected = transformAllSelected

        ' If the selected feature is a polygon and both its first and last points are selected, then remove the last point from selected.
        _selectedFt = _selectedFeatureCollection.GetFirstOpenFeature()

        ' The point trimming is done once here, so Apply and Undo move the same indices.
        Dim ft As Feature = editLayer.ActiveLayer.Feature(_selectedFt.FID)
        If TypeOf ft Is Polygon Then
            Dim count As Integer = DirectCast(ft, Polygon).Count
            If _selectedFt.Contains(0) AndAlso _selectedFt.Contains(count - 1) Then
                _selectedFt.RemovePoint(count - 1)
            End If
        End If
    End Sub

    Public Overrides Sub Apply()
        TransformPoints(_transformer)
        Notify()
    End Sub

    Public Overrides Sub Undo()
        TransformPoints(_transformer.InverseTransform())
        Notify()
    End Sub

    Private Sub TransformPoints(transformer As Transform)
        Dim ft As IEditableFeature = _ftEditor.ActiveLayer.EditableFeature(_selectedFt.FID)
        If ft Is Nothing Then
            ' Unlike TransformFeatures, a missing editable feature throws instead of being
            ' skipped.
            Throw New Exception("Could not make into editable feature")
        End If

        If _transformAllSelected Then
            ft.TransFormPoints(transformer, _selectedFt.SelectedPoints.ToList())
            Return
        End If
        ' Each selected index is moved separately, and unselected points stay in place.
        For Each ptIdx As Integer In _selectedFt.SelectedPoints
            ft.TransformPoint(transformer, ptIdx)
        Next
    End Sub


    Private Sub Notify()
        ' FeatureModified is passed for both the feature change and the point change.
        Dim changedType As FeatureChangedType = FeatureChangedType.FeatureModified
        _ftEditor.ActiveLayer.NotifyFeatureChanged(New FeatureChangedEventArgs(_selectedFt.FID, FeatureChangedType.FeatureModified, _selectedFt.SelectedPoints, changedType))
    End Sub
End Class

End Namespace
