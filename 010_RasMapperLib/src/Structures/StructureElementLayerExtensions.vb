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
            Dim ts = New PointMs()
            Dim ts2 = New PointMs()
            ' Each barrel line is offset by the group width into its own polygon. The pieces are
            ' merged into one multipart outline.
            Dim newPoly As Polygon = barrelLayer.GetPolyline(eltFID).GetOffsetPolygon(grpWid, ts, ts2)
            newPolygons.Add(newPoly)
        Next
        Return Polygon.MergeToMultipartPolygon(newPolygons)
    End Function

End Module
End Namespace
