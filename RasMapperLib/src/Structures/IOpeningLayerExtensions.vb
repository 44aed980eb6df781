Imports H5Assist
Imports H5Assist.Identifiers

Namespace Structures
Public Module IOpeningLayerExtensions
    ''' <summary>
    ''' Reads the opening's width from its group rather than from the opening itself. It returns 0
    ''' both when the opening has no group and when there is no group layer, so a caller cannot tell
    ''' those cases from a group whose width is 0.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetWidthFromGroup(Of T As {IOpeningLayer})(ByVal lyr As T, ByVal fid As Integer) As Single
        Dim groupFeatureIndex As Integer = lyr.TryGetGroupIndex(fid)
        If groupFeatureIndex = -1 Then Return 0.0F
        Dim grpLayer As IGroupLayer = lyr.GetAssociatedGroupLayer
        If grpLayer Is Nothing Then Return 0.0F
        Return grpLayer.GetWidth(groupFeatureIndex)
    End Function

    ''' <summary>
    ''' Opening names are built from this root followed by a number, so the root is the type name, a
    ''' space and "#".
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetPrefix(Of T As {IOpeningLayer, FeatureLayer})(ByVal lyr As T) As String
        Return lyr.SimpleFeatureTypeName & " #"
    End Function
    ''' <summary>
    ''' With N openings already in the group, the numbers 1..N are tried in order and the first
    ''' unused name is returned. For example, with names #1, #2 and #4, N is 3; #1 and #2 are taken,
    ''' so "#3" is returned. A groupFId of -1 falls back to a name unique across the whole layer.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetUniqueNameWithinGroup(Of T As {FeatureLayer, IOpeningLayer})(ByVal lyr As T, ByVal groupFId As Integer) As String
        Dim nameRoot As String = lyr.GetPrefix
        If groupFId = -1 Then Return lyr.GetUniqueFeatureName(nameRoot)
        Dim existingFIDs As List(Of Integer) = FindElementsWithinGroup(lyr, groupFId)
        Dim allExistingNames As HashSet(Of String) = existingFIDs.Select(Function(f) lyr.GetFeatureName(f)).ToHashSet
        For sfxNum As Integer = 1 To existingFIDs.Count
            Dim candidateName As String = nameRoot & sfxNum.ToString
            If Not allExistingNames.Contains(candidateName) Then
                Return candidateName
            End If
        Next
        ' This is reached only when #1..#N are all taken. N openings hold at most N names, so N+1
        ' is always free here.
        Return nameRoot & (existingFIDs.Count + 1).ToString
    End Function
    ''' <summary>
    ''' Maps each group index to the opening features inside it. Lists are in ascending feature
    ''' order, and openings with group index -1 are skipped.
    ''' </summary>
    <Runtime.CompilerServices.Extension>
    Public Function ComputeGroupOpeningMap(Of T As {FeatureLayer, IOpeningLayer})(lyr As T) As Dictionary(Of Integer, List(Of Integer))
        Dim retDict As New Dictionary(Of Integer, List(Of Integer))
        For fid As Integer = 0 To lyr.FeatureCount - 1
            Dim grpIdx As Integer = lyr.TryGetGroupIndex(fid)
            If grpIdx = -1 Then Continue For
            Dim lst As List(Of Integer) = Nothing
            If retDict.TryGetValue(grpIdx, lst) Then
                lst.Add(fid)
            Else
                lst = New List(Of Integer)
                lst.Add(fid)
                retDict(grpIdx) = lst
            End If
        Next
        Return retDict
    End Function

    ''' <summary>
    ''' The match is plain equality, so passing -1 returns the openings that have no group.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function FindElementsWithinGroup(Of T As {FeatureLayer, IOpeningLayer})(ByVal lyr As T, ByVal grpIdx As Integer) As List(Of Integer)
        Dim output As New List(Of Integer)
        For fid As Integer = 0 To lyr.FeatureCount - 1
            Dim gidx As Integer = lyr.TryGetGroupIndex(fid)
            If gidx = grpIdx Then output.Add(fid)
        Next
        Return output
    End Function

    ''' <summary>
    ''' Writes one row per cell range, ordered by opening index and then by the order of each
    ''' opening's list. Every row repeats the opening's structure and group indices so that it can
    ''' be read on its own.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Sub WriteCellsConnectivity(Of T As {FeatureLayer, IOpeningLayer})(ByVal lyr As T, ByVal hw As H5Writer,
                                              ByVal datasetname As String,
                                              ByVal structIdColName As String,
                                              ByVal groupColName As String,
                                              ByVal openingColName As String,
                                              ByVal getCellList As Func(Of Integer, List(Of MeshFV2D.ProfileCellRange))
                                              )
        ' The first pass sizes the arrays. getCellList is called again in the second pass, so it
        ' must return the same counts both times or idx will run past the arrays.
        Dim maxCellCount As Integer = 0
        ' Only non-Nothing lists add to the count, which matches the rows the second pass writes.
        For fid As Integer = 0 To lyr.FeatureCount - 1
            Dim cellList As List(Of MeshFV2D.ProfileCellRange) = getCellList(fid)
            If cellList IsNot Nothing Then maxCellCount += cellList.Count
        Next
        ' With no ranges at all, any existing dataset is removed so no stale connectivity remains.
        If maxCellCount = 0 Then
            If hw.ExistsAsDataset(datasetname) Then hw.Delete(datasetname)
            Return
        End If

        ' The six arrays are parallel. Entry idx in each of them describes the same cell range.
        Dim structIds(maxCellCount - 1) As Integer
        Dim grpFIDs(maxCellCount - 1) As Integer
        Dim openingFIDs(maxCellCount - 1) As Integer
        Dim cellids(maxCellCount - 1) As Integer
        Dim stas(maxCellCount - 1) As Single
        Dim stes(maxCellCount - 1) As Single
        Dim idx As Integer = 0

        For fid As Integer = 0 To lyr.FeatureCount - 1
            ' Structure and group indices are written as returned, so -1 marks an opening that is
            ' unassigned.
            Dim strIdx As Integer = lyr.TryGetStructureIndex(fid)
            Dim gfid As Integer = lyr.TryGetGroupIndex(fid)
            Dim cellList As List(Of MeshFV2D.ProfileCellRange) = getCellList(fid)
            ' An opening whose list is Nothing writes no rows, as in the sizing pass. Its
            ' structure and group lookups above are simply discarded.
            If cellList Is Nothing Then Continue For
            For Each rng As MeshFV2D.ProfileCellRange In cellList
                structIds(idx) = strIdx
                grpFIDs(idx) = gfid
                openingFIDs(idx) = fid
                cellids(idx) = rng.Cell
                ' Stations are narrowed to Single to match the dataset field type.
                stas(idx) = CSng(rng.StationStart)
                stes(idx) = CSng(rng.StationEnd)
                idx += 1
            Next
        Next

        ' Field order fixes the column numbers used by WriteColumn 0..5 below. Both must change
        ' together.
        Dim dtyp As New CompoundTypeDefinition()
        dtyp.AddField(Of Integer)(structIdColName)
        dtyp.AddField(Of Integer)(groupColName)
        dtyp.AddField(Of Integer)(openingColName)
        dtyp.AddField(Of Integer)("Cell Index")
        dtyp.AddField(Of Single)("Station Start")
        dtyp.AddField(Of Single)("Station End")

        ' The dataset is created with exactly maxCellCount rows before the CompoundWriter is
        ' opened on it. Each WriteColumn call then fills one whole column from its array.
        hw.Create1DCompoundDataset(datasetname, maxCellCount, dtyp)

        Using cw As New CompoundWriter(hw, datasetname, maxCellCount)
            cw.WriteColumn(Of Integer)(0, structIds)
            cw.WriteColumn(Of Integer)(1, grpFIDs)
            cw.WriteColumn(Of Integer)(2, openingFIDs)
            cw.WriteColumn(Of Integer)(3, cellids)
            cw.WriteColumn(Of Single)(4, stas)
            cw.WriteColumn(Of Single)(5, stes)
        End Using

    End Sub

    <Runtime.CompilerServices.Extension>
    Public Function GetOpeningNameCharacterLimit(Of T As {FeatureLayer, IOpeningLayer})(ByVal lyr As T) As Integer
        ' Fixed limit, independent of the layer's contents.
        Return 32
    End Function

End Module
End Namespace
