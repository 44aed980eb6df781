' Adds one vertex to a single feature at a fixed index, and Undo removes the vertex at that index.
' Both directions raise a modification event for the feature that names the index. The event
' reports the point as added on Apply and as deleted on Undo.
Namespace EditLayers.EditOperations
    ''' <summary>
    ''' Inserts a point at an index on a feature.
    ''' </summary>
    Public Class InsertPointOnFeature
        Inherits EditOperation

        Private ReadOnly _point As PointM
        Private ReadOnly _index As Integer
        Private ReadOnly _selectedFt As SelectedFeature

        Public Sub New(editLayer As FeatureEditor, selectedFt As SelectedFeature, point As PointM, index As Integer)
            MyBase.New(editLayer, selectedFt)
            _point = point
            _index = index
            ' The target feature is resolved from the stored selection, not directly from the
            ' argument.
            _selectedFt = Me._selectedFeatureCollection.GetFirstOpenFeature
        End Sub

        Public Overrides Sub Apply()
            Me._ftEditor.ActiveLayer.EditableFeature(Me._selectedFt.FID).InsertPoint(Me._point, Me._index)
            Notify(True)
        End Sub

        Public Overrides Sub Undo()
            ' Removes exactly one vertex at the stored index. This assumes no later edit has
            ' shifted the vertices. Example: inserting at index 3 and then undoing deletes the
            ' vertex at index 3.
            Me._ftEditor.ActiveLayer.EditableFeature(Me._selectedFt.FID).DeletePoints(Me._index, 1)
            Notify(False)
        End Sub

        Private Sub Notify(applyOp As Boolean)
            If applyOp Then
                Me._ftEditor.ActiveLayer.NotifyFeatureChanged(New FeatureChangedEventArgs(Me._selectedFt.FID, FeatureChangedType.FeatureModified, {Me._index}, FeatureChangedType.FeatureAdded))
            Else
                ' On undo, the event carries the removed coordinate as a Point so listeners can
                ' see what was deleted.
                Me._ftEditor.ActiveLayer.NotifyFeatureChanged(New FeatureChangedEventArgs(Me._selectedFt.FID, FeatureChangedType.FeatureModified, {Me._index}, FeatureChangedType.FeatureDeleted, {New Point(Me._point)}))
            End If
        End Sub

        Public Overrides Function ToString() As String
            Return "Insert Point FID=" & Me._selectedFt.FID.ToString & ", PtIdx=" & Me._index.ToString
        End Function
    End Class
End Namespace
