' Adds a batch of features to the end of the active layer as one undoable step. The constructor
' builds the selection from the layer's count before the add, and Undo removes the same number of
' features from the tail.
Namespace EditLayers.EditOperations
    Public Class AddFeatureRange
        Inherits EditOperation

        Private _featuresToAdd As List(Of Feature)

        ''' <summary>
        ''' Builds the selection from the layer's current count and the batch size, so it must run
        ''' before the features are added.
        ''' </summary>
        Private Shared Function GetSelectedFeatureCollection(editLayer As FeatureEditor, ftCt As Integer) As SelectedFeatureCollection
            Dim layerCt As Integer = editLayer.ActiveLayer.FeatureCount
            Dim selIdxs As New SelectedFeatureCollection
            selIdxs.AddRange(layerCt, ftCt)
            Return selIdxs
        End Function

        Public Sub New(editLayer As FeatureEditor, features As List(Of Feature))
            MyBase.New(editLayer, GetSelectedFeatureCollection(editLayer, features.Count))
            _featuresToAdd = features
        End Sub

        Public Overrides Sub Apply()
            Dim dbgTools As Boolean = SharedData.DebugEditingTools
            _ftEditor.ActiveLayer.AddFeatureRange(_featuresToAdd)
        End Sub

        Public Overrides Sub Undo()
            Dim dbgTools As Boolean = SharedData.DebugEditingTools
            ' Assumes the batch is still the last block in the layer. Example: 10 features plus 3
            ' added gives a count of 13, so this passes 10 and 3.
            _ftEditor.ActiveLayer.DeleteFeatureRange(_ftEditor.ActiveLayer.FeatureCount - _featuresToAdd.Count, _featuresToAdd.Count)
        End Sub

        Public Overrides Function ToString() As String
            Return "AddRange " & _featuresToAdd.Count.ToString & " Features to " & _ftEditor.ActiveLayer.Name
        End Function

    End Class
End Namespace
