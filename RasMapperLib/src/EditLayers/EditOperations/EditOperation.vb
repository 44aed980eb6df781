' Base class for undoable edits. Each operation holds the editor it acts on and its own selection,
' built by one of three constructors. Subclasses override Apply and Undo as a matched pair.
Namespace EditLayers.EditOperations
    ''' <summary>
    ''' Edit operations are added to an undo-redo stack. The Apply virtual method contains the logic.
    ''' </summary>
    Public MustInherit Class EditOperation

        Protected ReadOnly _ftEditor As FeatureEditor
        Public Property IsSilentOperation As Boolean = False
        Protected ReadOnly _selectedFeatureCollection As SelectedFeatureCollection

        Public MustOverride Sub Apply()
        Public MustOverride Sub Undo()

        ''' <summary>
        ''' Stores a Clone of the caller's selection. Subclasses read FIDs from this stored
        ''' collection rather than the caller's instance.
        ''' </summary>
        Public Sub New(editLayer As FeatureEditor, selFtCollection As SelectedFeatureCollection)
            _ftEditor = editLayer
            _selectedFeatureCollection = selFtCollection.Clone
        End Sub

        Public Sub New(editLayer As FeatureEditor, selFeature As SelectedFeature)
            _ftEditor = editLayer
            _selectedFeatureCollection = New SelectedFeatureCollection
            _selectedFeatureCollection.Add(selFeature.Clone)
        End Sub

        ''' <summary>
        ''' IsSilentOperation can only be set through this constructor. The other two constructors
        ''' leave it False.
        ''' </summary>
        Public Sub New(editLayer As FeatureEditor, selFeatureId As Integer, Optional isSilent As Boolean = False)
            _ftEditor = editLayer
            _selectedFeatureCollection = New SelectedFeatureCollection
            _selectedFeatureCollection.Add(New SelectedFeature(selFeatureId))
            Me.IsSilentOperation = isSilent
        End Sub

        Public Overridable Function Label() As String
            Return ""
        End Function

        Public Function CopySelectedFeatures() As SelectedFeatureCollection
            Return _selectedFeatureCollection.Clone
        End Function

        Public Function GetFirstFID() As Integer
            ' Calling First on an empty selection throws an exception.
            Return _selectedFeatureCollection.FIDs.First
        End Function

    End Class
End Namespace
