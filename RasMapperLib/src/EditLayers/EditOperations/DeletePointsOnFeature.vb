' Removes selected vertices from a single feature and can restore them. The constructor fixes the
' target feature and the sorted vertex indexes. Apply saves the coordinates at those indexes
' before deleting them, and Undo reinserts them at the same indexes. Each direction raises a
' modification event listing the affected indexes.
Namespace EditLayers.EditOperations
    Public Class DeletePointsOnFeature
        Inherits EditOperation

        Private _points() As PointM
        Private _indexes() As Integer
        Private ReadOnly _selectedFt As SelectedFeature

        Public Sub New(editLayer As FeatureEditor, selectedFt As SelectedFeature)
            MyBase.New(editLayer, selectedFt)
            ' The target is taken from the selection stored by the base constructor, not directly
            ' from the argument.
            _selectedFt = Me._selectedFeatureCollection.GetFirstOpenFeature
            _indexes = Me._selectedFt.GetSortedPoints
        End Sub

        Public Overrides Sub Apply()
            Dim ef As IEditableFeature = Me._ftEditor.ActiveLayer.EditableFeature(Me._selectedFt.FID)

            If ef Is Nothing Then Throw New Exception("Could not created editable feature")
            ' The coordinates must be read before DeletePoints runs, because Undo needs them. Undo
            ' therefore only works after Apply.
            Me._points = ef.GetPoints(Me._indexes)
            ef.DeletePoints(Me._indexes)

            Notify(True)
        End Sub

        Public Overrides Sub Undo()
            Dim ef As Feature = Me._ftEditor.ActiveLayer.Feature(Me._selectedFt.FID)
            If Not TypeOf (ef) Is IEditableFeature Then Throw New Exception("Could not undo - editable feature invalid.")
            DirectCast(ef, IEditableFeature).InsertPoints(_indexes, _points)
            Notify(False)
        End Sub

        Private Sub Notify(applyOp As Boolean)
            If applyOp Then
                ' On delete, the event carries the removed coordinates as Point features,
                ' alongside their indexes.
                Me._ftEditor.ActiveLayer.NotifyFeatureChanged(New FeatureChangedEventArgs(Me._selectedFt.FID, FeatureChangedType.FeatureModified, _indexes, FeatureChangedType.FeatureDeleted, _points.Select(Function(p) New Point(p))))
            Else
                Me._ftEditor.ActiveLayer.NotifyFeatureChanged(New FeatureChangedEventArgs(Me._selectedFt.FID, FeatureChangedType.FeatureModified, _indexes, FeatureChangedType.FeatureAdded))
            End If
        End Sub
    End Class
End Namespace
