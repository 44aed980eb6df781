Namespace Structures
Public Module IGroupLayerExtensions
    ''' <summary>
    ''' Scans the groups in index order and returns the first whose identifier matches g, so when
    ''' several groups match, the lowest index wins. It returns -1 when none matches or the layer
    ''' has no features.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function FindMatchingGroup(Of T As {FeatureLayer, IGroupLayer})(lyr As T, g As StructureGroupIdentifier) As Integer
        For i As Integer = 0 To lyr.FeatureCount - 1
            Dim currID As StructureGroupIdentifier = lyr.GetGroupIdentifier(i)
            If currID.Matches(g) Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Maps each structure index to the group features that belong to it. Features are visited in
    ''' ascending order, so each list comes out sorted ascending. Groups whose structure index is -1
    ''' are left out, and a structure with no groups gets no key.
    ''' </summary>
    <Runtime.CompilerServices.Extension>
    Public Function ComputeStructureGroupMap(Of T As {FeatureLayer, IGroupLayer})(lyr As T) As Dictionary(Of Integer, List(Of Integer))
        Dim retDict As New Dictionary(Of Integer, List(Of Integer))
        For fid As Integer = 0 To lyr.FeatureCount - 1
            Dim strIdx As Integer = lyr.TryGetStructureIndex(fid)
            If strIdx = -1 Then Continue For

            Dim lst As List(Of Integer) = Nothing
            If retDict.TryGetValue(strIdx, lst) Then
                lst.Add(fid)
            Else
                lst = New List(Of Integer)
                lst.Add(fid)
                retDict(strIdx) = lst
            End If
        Next
        Return retDict
    End Function

    ''' <summary>
    ''' Returns the index of the new group. When groupName is empty, the structure-scoped naming
    ''' picks the lowest free number. For example, with groups "#1" and "#3" already in the parent
    ''' structure, the new group gets the type name followed by " #2".
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function AddNewGroup(Of T As {FeatureLayer, IGroupLayer})(ByVal lyr As T, ByVal parentStructureIndex As Integer, Optional ByVal groupName$ = "") As Integer
        ' The index is taken before adding because the new feature is expected to land at the end.
        Dim fid As Integer = lyr.FeatureCount
        lyr.AddFeature(Nothing)
        ' The structure index is set before naming, so the generated name is unique within the
        ' parent structure.
        lyr.SetActualStructureIndex(fid, parentStructureIndex)
        If String.IsNullOrEmpty(groupName) Then groupName = lyr.GetUniqueNameWithinStructure(parentStructureIndex)
        lyr.SetFeatureName(fid, groupName)
        Return fid
    End Function

    ''' <summary>
    ''' The structure index is set before the duplicate search, so the search sees fid itself; the i
    ''' &lt;&gt; fid test keeps the group from clashing with its own name. It returns True only when
    ''' the group was renamed.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function ChangeStructureIdx(Of T As {FeatureLayer, IGroupLayer})(ByVal lyr As T, ByVal fid As Integer, ByVal newStructureIndex As Integer) As Boolean
        lyr.SetActualStructureIndex(fid, newStructureIndex)
        Dim groupName As String = lyr.GetFeatureName(fid)
        ' The duplicate check spans only the groups in the new structure.
        Dim foundDupe As Boolean = lyr.FindElementsWithinStructure(newStructureIndex).Any(Function(i) i <> fid AndAlso lyr.GetFeatureName(i) = groupName)
        If foundDupe Then
            lyr.SetFeatureName(fid, lyr.GetUniqueNameWithinStructure(newStructureIndex))
        End If
        Return foundDupe
    End Function

    ''' <summary>
    ''' The limit is the same for every layer and does not depend on its features.
    ''' </summary>
    <Runtime.CompilerServices.Extension>
    Public Function GetGroupNameCharacterLimit(Of T As {FeatureLayer, IGroupLayer})(ByVal lyr As T) As Integer
        Return 12
    End Function

    ''' <summary>
    ''' Two groups are matched by this identifier, the structure identifier together with the group
    ''' name, so the same name can appear under different structures.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetGroupIdentifier(Of T As {FeatureLayer, IGroupLayer})(ByVal lyr As T, ByVal fID As Integer) As StructureGroupIdentifier
        Dim structLayer As IStructureLayer = lyr.GetAssociatedStructureLayer
        Dim strIdx As Integer = lyr.TryGetStructureIndex(fID)
        ' With no structure or no structure layer, the identifier carries only the group name.
        If strIdx = -1 OrElse structLayer Is Nothing Then Return New StructureGroupIdentifier(Nothing, lyr.GetFeatureName(fID))
        Return New StructureGroupIdentifier(structLayer.GetStructureIdentifier(strIdx), lyr.GetFeatureName(fID))
    End Function
End Module
End Namespace
