''' <summary>
''' Keeps a set of selected features keyed by integer index, with one SelectedFeature per index, and
''' tells listeners each time the set changes. Every change writes the dictionary first and then
''' goes through SelectionChangedInternal. That method calls the overridable OnSelectionChanged hook
''' before it raises SelectionChanged, so a subclass sees each change before outside handlers do.
''' Adding an index that is already present replaces its entry rather than duplicating it.
''' Enumerating the collection yields the SelectedFeature values, while FIDs and CopyFIDs expose the
''' keys.
''' </summary>
Public Class SelectedFeatureCollection
    Implements IEnumerable(Of SelectedFeature)

    Public Event SelectionChanged As EventHandler(Of SelectionChangedEventArgs)

    ''' <summary>
    ''' Assignment through the indexer in the add methods overwrites, so an index appears at most
    ''' once.
    ''' </summary>
    Private ReadOnly _selectedFeatures As New Dictionary(Of Integer, SelectedFeature)

    ''' <summary>
    ''' Builds a fresh SelectedFeature, which replaces any entry already held for that index along
    ''' with whatever state it had.
    ''' </summary>
    Public Function Add(ByVal ftIdx As Integer) As SelectedFeature
        Dim selFeature As New SelectedFeature(ftIdx)
        _selectedFeatures(ftIdx) = selFeature
        SelectionChangedInternal(SelectionType.Selected)


        Return selFeature
    End Function
    ''' <summary>
    ''' Keys on the feature's own FID, so a feature whose FID is already present replaces that
    ''' entry.
    ''' </summary>
    Public Sub Add(ByVal selectedFeature As SelectedFeature)
        _selectedFeatures(selectedFeature.FID) = selectedFeature
        SelectionChangedInternal(SelectionType.Selected)
    End Sub
    ''' <summary>
    ''' Raises one Selected event for the whole batch rather than one per index, and raises it even
    ''' when the sequence is empty.
    ''' </summary>
    Public Sub AddRange(ByVal ftIdxs As IEnumerable(Of Integer))
        For Each ftIdx As Integer In ftIdxs
            _selectedFeatures(ftIdx) = New SelectedFeature(ftIdx)
        Next

        SelectionChangedInternal(SelectionType.Selected)
    End Sub
    ''' <summary>
    ''' Selects the indices start through start+count-1; for example, start 5 and count 3 select 5,
    ''' 6 and 7. A count of zero or less adds nothing but still raises the event.
    ''' </summary>
    Public Sub AddRange(ByVal start As Integer, ByVal count As Integer)
        For i As Integer = start To start + count - 1
            _selectedFeatures(i) = New SelectedFeature(i)
        Next

        SelectionChangedInternal(SelectionType.Selected)
    End Sub
    ''' <summary>
    ''' Removing an index that is absent leaves the dictionary unchanged but still raises
    ''' Deselected.
    ''' </summary>
    Public Sub Remove(ByVal ftIdx As Integer)
        _selectedFeatures.Remove(ftIdx)
        SelectionChangedInternal(SelectionType.Deselected)
    End Sub
    Public Sub ClearSelection()
        _selectedFeatures.Clear()
        SelectionChangedInternal(SelectionType.Deselected)
    End Sub
    ''' <summary>
    ''' Works from a copy of the keys, because removing while enumerating the dictionary would
    ''' throw. Each removal goes through Remove, so one Deselected event fires per index; keys 2, 5
    ''' and 9 with fid 4 remove 5 and 9 and raise two events.
    ''' </summary>
    Public Sub RemoveIfGreaterThan(ByVal fid As Integer)
        Dim toRemove As List(Of Integer) = CopyFIDs().Where(Function(f) f > fid).ToList

        For Each f As Integer In toRemove
            Remove(f)
        Next
    End Sub
    Public ReadOnly Property Count As Integer
        Get
            Return _selectedFeatures.Count
        End Get
    End Property
    Public Function Contains(ByVal ftIdx As Integer) As Boolean
        Return _selectedFeatures.ContainsKey(ftIdx)
    End Function
    ''' <summary>
    ''' The argument is a dictionary key, not a position, and an absent key throws
    ''' KeyNotFoundException.
    ''' </summary>
    Public Function SelectedFID(ByVal index As Integer) As Integer
        Return _selectedFeatures(index).FID
    End Function
    Public Function HasOpenedFeature() As Boolean
        For Each selFeat As SelectedFeature In _selectedFeatures.Values
            If selFeat.IsOpen Then Return True
        Next
        Return False
    End Function
    Public Function GetFirstOpenFeature() As SelectedFeature
        For Each kvp As KeyValuePair(Of Integer, SelectedFeature) In _selectedFeatures
            Dim selFt As SelectedFeature = kvp.Value
            If selFt.IsOpen Then Return selFt
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' This can be used to get the feature indices (index as in index on cross section layer, not fid... uncertain if fid on that layer is implemented yet) and
    ''' then iterate over them and remove.  This could cause a null reference exception if the cross sections are iterated over.
    ''' </summary>
    Public Function CopyFIDs() As List(Of Integer)
        Return _selectedFeatures.Keys.ToList
    End Function
    ''' <summary>
    ''' Returns -1 when no selected feature is open, including when the collection is empty.
    ''' </summary>
    Public Function GetFirstOpenFID() As Integer
        For Each kvp As KeyValuePair(Of Integer, SelectedFeature) In _selectedFeatures
            Dim selFt As SelectedFeature = kvp.Value
            If selFt.IsOpen Then Return kvp.Key
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Each feature is cloned and added through Add, so the copy raises its own Selected event per
    ''' item; the new instance starts with no subscribers.
    ''' </summary>
    Public Function Clone() As SelectedFeatureCollection
        Dim newSet As New SelectedFeatureCollection
        For Each kvp As KeyValuePair(Of Integer, SelectedFeature) In Me._selectedFeatures
            newSet.Add(kvp.Value.Clone)
        Next

        Return newSet
    End Function

    Public Iterator Function FIDs() As IEnumerable(Of Integer)
        For Each kvp As KeyValuePair(Of Integer, SelectedFeature) In Me._selectedFeatures
            Yield kvp.Key
        Next
    End Function
    Public Iterator Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of SelectedFeature) Implements System.Collections.Generic.IEnumerable(Of SelectedFeature).GetEnumerator
        For Each selFt As SelectedFeature In Me._selectedFeatures.Values
            Yield selFt
        Next
    End Function
    Private Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return Me.GetEnumerator
    End Function
    Private Sub SelectionChangedInternal(ByVal st As RasMapperLib.SelectionType)
        SelectionChangedInternal(New SelectionChangedEventArgs(st))
    End Sub
    Private Sub SelectionChangedInternal(ByVal args As SelectionChangedEventArgs)
        OnSelectionChanged(args)
        RaiseEvent SelectionChanged(Me, args)
    End Sub
    ''' <summary>
    ''' Empty hook that runs before SelectionChanged is raised; override it to react ahead of event
    ''' subscribers.
    ''' </summary>
    Protected Overridable Sub OnSelectionChanged(ByVal args As SelectionChangedEventArgs)

    End Sub
End Class
