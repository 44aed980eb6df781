Imports RasMapperLib.Geometry.Editing

Namespace Structures
Public Module StructureElementLayerExtensions
    Public Const sRRRSGroup As String = "River, Reach, River Station"
    Public Const sConnectionGroup As String = "Connection Information"

    <Runtime.CompilerServices.Extension()>
    Public Function FindElementsWithinStructure(Of T As {FeatureLayer, IStructureElementLayer})(ByVal lyr As T, ByVal structIdx As Integer) As List(Of Integer)
        Dim output As New List(Of Integer)
        For fid As Integer = 0 To lyr.FeatureCount - 1
            Dim sfid As Integer = lyr.TryGetStructureIndex(fid)
            If sfid = structIdx Then output.Add(fid)
        Next
        Return output
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function GetUniqueNameWithinStructure(Of T As {FeatureLayer, IStructureElementLayer})(ByVal lyr As T, ByVal structFId As Integer) As String
        Dim nameRoot As String = lyr.SimpleFeatureTypeName & " #"
        Dim ret As String
        If structFId = -1 Then
            ret = lyr.GetUniqueFeatureName(nameRoot)
        Else
            Dim existingFIDs As List(Of Integer) = FindElementsWithinStructure(lyr, structFId)
            Dim allExistingNames As HashSet(Of String) = existingFIDs.Select(Function(f) lyr.GetFeatureName(f)).ToHashSet
            For sfxNum As Integer = 1 To existingFIDs.Count
                Dim candidateName As String = nameRoot & sfxNum.ToString
                If Not allExistingNames.Contains(candidateName) Then
                    Return candidateName
                End If
            Next
            ' Reached only when #1..#N are all taken.
            ret = nameRoot & (existingFIDs.Count + 1).ToString
        End If
        Return ret
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function RecomputeGroupPolygon(Of T As {FeatureLayer, IGroupLayer},
                                                 K As {PolylineFeatureLayer, IOpeningLayer}
                                          )(ByVal lyr As T, ByVal barrelLayer As K, ByVal groupFID As Integer) As Polygon
        If barrelLayer Is Nothing Then Return Polygon.NullPolygon
        Dim grpWid As Single = lyr.GetWidth(groupFID)
        ' A missing, NaN or non-positive group width gives a null polygon rather than a degenerate
        ' outline.
        If Single.IsNaN(grpWid) OrElse grpWid <= 0 Then Return Polygon.NullPolygon

        Dim newPolygons As New List(Of Polygon)
        For Each eltFID As Integer In barrelLayer.FindElementsWithinGroup(groupFID)
            Dim leftOffset = New PointMs()
            Dim rightOffset = New PointMs()
            ' Each barrel line is offset by the group width into its own polygon. The pieces are
            ' merged into one multipart outline.
            Dim newPoly As Polygon = barrelLayer.GetPolyline(eltFID).GetOffsetPolygon(grpWid, leftOffset, rightOffset)
            newPolygons.Add(newPoly)
        Next
        Return Polygon.MergeToMultipartPolygon(newPolygons)
    End Function

    ''' <summary>
    ''' Ties an element or group to the structure at structIdx of its structure layer. Elements are found by the
    ''' River, Reach, RS and Connection columns (see TryGetStructureIndex), so those are set; -1 clears them.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Sub SetStructureByIndex(Of T As {FeatureLayer, IStructureElementLayer})(ByVal lyr As T, ByVal fid As Integer, ByVal structIdx As Integer)
        Dim sid As StructureIdentifier = Nothing
        Dim structLayer As IStructureLayer = lyr.GetAssociatedStructureLayer
        If structIdx >= 0 AndAlso structLayer IsNot Nothing Then sid = structLayer.GetStructureIdentifier(structIdx)
        lyr.SetRiverName(fid, If(sid?.River, ""))
        lyr.SetReachName(fid, If(sid?.Reach, ""))
        lyr.SetRiverStationName(fid, If(sid?.RiverStation, ""))
        lyr.SetConnectionName(fid, If(sid?.Connection, ""))
    End Sub

    ''' <summary>
    ''' Puts an opening in the group at groupFid of groupLayer: the opening takes the group's structure and name
    ''' (which is how it is matched to its group) and the group's index; -1 clears them.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Sub SetGroupByIndex(Of T As {FeatureLayer, IGroupedStructureElementLayer}, G As {FeatureLayer, IGroupStructureElementLayer})(ByVal lyr As T, ByVal groupLayer As G, ByVal fid As Integer, ByVal groupFid As Integer)
        Dim sgi As StructureGroupIdentifier = Nothing
        If groupFid >= 0 AndAlso groupLayer IsNot Nothing Then sgi = Global.RasMapperLib.StructureElementLayerExtensions.GetGroupIdentifier(groupLayer, groupFid)
        lyr.SetRiverName(fid, If(sgi?.StructureID?.River, ""))
        lyr.SetReachName(fid, If(sgi?.StructureID?.Reach, ""))
        lyr.SetRiverStationName(fid, If(sgi?.StructureID?.RiverStation, ""))
        lyr.SetConnectionName(fid, If(sgi?.StructureID?.Connection, ""))
        lyr.SetContainingGroupName(fid, If(sgi?.GroupName, ""))
        lyr.SetContainingGroupIndex(fid, groupFid)
    End Sub

    ''' <summary>
    ''' The index of the group (in groupLayer) whose structure and name the opening carries; -1 when none matches.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function TryGetGroupIndexByIdentifier(Of T As {FeatureLayer, IGroupedStructureElementLayer}, G As {FeatureLayer, IGroupStructureElementLayer})(ByVal lyr As T, ByVal groupLayer As G, ByVal fid As Integer) As Integer
        If groupLayer Is Nothing Then Return -1
        Return Global.RasMapperLib.StructureElementLayerExtensions.FindMatchingGroup(groupLayer, Global.RasMapperLib.StructureElementLayerExtensions.GetContainingGroupIdentifier(lyr, fid))
    End Function

    ''' <summary>
    ''' Moves the stored group index of every opening in group fromGroupFID to toGroupFID.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Sub UpdateGroupIndices(Of T As {FeatureLayer, IGroupedStructureElementLayer})(ByVal lyr As T, ByVal fromGroupFID As Integer, ByVal toGroupFID As Integer)
        If fromGroupFID = -1 Then Return
        For fid As Integer = 0 To lyr.FeatureCount - 1
            If lyr.GetContainingGroupIndex(fid) = fromGroupFID Then lyr.SetContainingGroupIndex(fid, toGroupFID)
        Next
    End Sub

    ''' <summary>
    ''' Adds an empty element tied to the structure at parentIndex, named elementName or a name unique within that structure.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function AddNewElementByIndex(Of T As {FeatureLayer, IStructureElementLayer})(ByVal lyr As T, ByVal parentIndex As Integer, ByVal elementName As String) As Integer
        Dim fid As Integer = lyr.FeatureCount
        lyr.AddFeature(Nothing)
        lyr.SetStructureByIndex(fid, parentIndex)
        If String.IsNullOrEmpty(elementName) Then elementName = lyr.GetUniqueNameWithinStructure(parentIndex)
        lyr.SetFeatureName(fid, elementName)
        Return fid
    End Function

    ''' <summary>
    ''' The index in structures of the structure named by the element's River, Reach, RS and Connection columns;
    ''' -1 when there is no structure layer or no structure matches.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function FindStructureIndex(Of T As {FeatureLayer, IStructureElementLayer})(ByVal lyr As T, ByVal structures As StructureLayer, ByVal fid As Integer) As Integer
        If structures Is Nothing Then Return -1
        Return structures.FindStructure(Global.RasMapperLib.StructureElementLayerExtensions.GetStructureIdentifier(lyr, fid))
    End Function

End Module
End Namespace
