''' <summary>
''' Details which renderables changed
''' </summary>
Public Class FeatureChangedEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Change Type
    ''' </summary>
    Public ReadOnly ChangeType As FeatureChangedType

    ''' <summary>
    ''' IDs of Renderables Changed
    ''' </summary>
    ''' <remarks>Could have zero if you just want to refresh cach of some extent type</remarks>
    Public ReadOnly FeatureIndicesChanged As IEnumerable(Of Integer)

    ''' <summary>
    ''' If Delete, these are the features deleted, indexed with respect to the indexes of the layer before deletion.
    ''' </summary>
    ''' <remarks>Note, that at the time the event is thrown, the feature will be removed from the layer's collection.</remarks>
    Public ReadOnly FeaturesDeleted As IEnumerable(Of Feature)

    ''' <summary>
    ''' Creates a New event args for a sub feature changed
    ''' </summary>
    ''' <param name="idx">Feature index that has changed</param>
    ''' <param name="changeType">Type of change for the feature</param>
    ''' <param name="subIdxs">Subfeatures that changed</param>
    ''' <param name="subChangeType">Type of change for the subfeatures</param>
    Public Sub New(idx As Integer, changeType As FeatureChangedType, subIdxs As IEnumerable(Of Integer), subChangeType As FeatureChangedType)
        ' Chaining sets the outer index and type first. The outer FeaturesDeleted stays Nothing;
        ' only the nested args carry deletions.
        Me.New(idx, changeType)
        ' The nested args have no SubFeatureChanged of their own, so these constructors nest only
        ' one level deep.
        SubFeatureChanged = New FeatureChangedEventArgs(subIdxs, subChangeType)
    End Sub

    ''' <summary>
    ''' Creates a New event args for a sub feature changed
    ''' </summary>
    ''' <param name="idx">Feature index that has changed</param>
    ''' <param name="changeType">Type of change for the feature</param>
    ''' <param name="subIdxs">Subfeatures that changed</param>
    ''' <param name="subChangeType">Type of change for the subfeatures</param>
    ''' <param name="subFeaturesDeleted">Subfeatures that were deleted</param>
    Public Sub New(idx As Integer, changeType As FeatureChangedType, subIdxs As IEnumerable(Of Integer), subChangeType As FeatureChangedType, subFeaturesDeleted As IEnumerable(Of Feature))
        Me.New(idx, changeType)
        SubFeatureChanged = New FeatureChangedEventArgs(subIdxs, subChangeType, subFeaturesDeleted)
    End Sub

    ''' <summary>
    ''' Creates a New event args for just a bunch of changed renderables (Add, ZChanged)
    ''' </summary>
    ''' <param name="featuresChanged"></param>
    ''' <param name="changeType"></param>
    Public Sub New(featuresChanged As IEnumerable(Of Integer), changeType As FeatureChangedType)
        ' Keeps the caller's sequence reference without copying it. A lazy query or a list the
        ' caller changes later alters what handlers enumerate.
        FeatureIndicesChanged = featuresChanged
        ' FeaturesDeleted and SubFeatureChanged stay Nothing here, so handlers must check for
        ' Nothing before use.
        Me.ChangeType = changeType
    End Sub

    ''' <summary>
    ''' Creates a New event args for just a bunch of changed renderables (Delete), new arg for delete
    ''' </summary>
    ''' <param name="featuresChanged"></param>
    ''' <param name="changeType"></param>
    ''' <param name="featuresDeleted">May not match featuresChanged under current indexing (understood better if you lookuo filtered layer change code, appears messed up)</param>
    Public Sub New(featuresChanged As IEnumerable(Of Integer), changeType As FeatureChangedType, featuresDeleted As IEnumerable(Of Feature))
        FeatureIndicesChanged = featuresChanged
        Me.ChangeType = changeType
        Me.FeaturesDeleted = featuresDeleted
    End Sub

    ''' <summary>
    ''' Creates a new event args for one feature alone
    ''' </summary>
    ''' <param name="idx"></param>
    ''' <param name="changeType"></param>
    Public Sub New(idx As Integer, changeType As FeatureChangedType)
        FeatureIndicesChanged = {idx}
        Me.ChangeType = changeType
    End Sub

    ''' <summary>
    ''' A one-element array keeps FeaturesDeleted the same shape as multi-feature deletes.
    ''' </summary>
    Public Sub New(idx As Integer, changeType As FeatureChangedType, ftDeleted As Feature)
        FeatureIndicesChanged = {idx}
        Me.ChangeType = changeType
        Me.FeaturesDeleted = {ftDeleted}
    End Sub

    ''' <summary>
    ''' Creates a new event args changed features
    ''' </summary>
    ''' <param name="idxs">the renderables that have changed</param>
    ''' <param name="changeType">what happned to them</param>
    Public Sub New(idxs As HashSet(Of Integer), changeType As FeatureChangedType)
        ' A HashSet argument binds here rather than to the IEnumerable overload. ToList takes a
        ' snapshot, so later set edits do not leak in. Order follows the set's enumeration, not
        ' index order. A Nothing set throws ArgumentNullException.
        FeatureIndicesChanged = idxs.ToList
        Me.ChangeType = changeType
    End Sub


    ''' <summary>
    ''' Store sub feature event args if needed
    ''' </summary>
    Public ReadOnly SubFeatureChanged As FeatureChangedEventArgs

    ''' <summary>
    ''' Old-to-new index pairs of the features that an add or delete moved; a deleted feature maps to -1.
    ''' Pairs are ordered so that applying them one after another never remaps a feature twice.
    ''' </summary>
    ''' <param name="featureCount">The layer's feature count after the change</param>
    Public Function GetOldNewIndexMap(featureCount As Integer) As List(Of Tuple(Of Integer, Integer))
        Dim map As New List(Of Tuple(Of Integer, Integer))
        If FeatureIndicesChanged Is Nothing Then Return map
        Dim changed As New HashSet(Of Integer)(FeatureIndicesChanged)
        Select Case ChangeType
            Case FeatureChangedType.FeatureAdded
                ' Indices are new ones; the others keep their order, so old index = rank among the unchanged.
                Dim oldIdx As Integer = featureCount - changed.Count - 1
                For newIdx As Integer = featureCount - 1 To 0 Step -1
                    If changed.Contains(newIdx) Then Continue For
                    If oldIdx <> newIdx Then map.Add(Tuple.Create(oldIdx, newIdx))
                    oldIdx -= 1
                Next
            Case FeatureChangedType.FeatureDeleted
                ' Indices are old ones, taken before the deletion.
                Dim newIdx As Integer = 0
                For oldIdx As Integer = 0 To featureCount + changed.Count - 1
                    If changed.Contains(oldIdx) Then
                        map.Add(Tuple.Create(oldIdx, -1))
                    Else
                        If oldIdx <> newIdx Then map.Add(Tuple.Create(oldIdx, newIdx))
                        newIdx += 1
                    End If
                Next
        End Select
        Return map
    End Function


End Class
