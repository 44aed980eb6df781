' Extension methods that give structure-element feature layers typed access to a fixed set of
' attribute columns, keyed by feature ID. InitializeCommonColumns creates those columns on a new
' layer, and every getter and setter below reads or writes a column by the exact name it creates
' there. The upstream and downstream cell-list setters also update their count columns. The
' segment getters lazily build and cache a barrel polygon and its end segments from the feature
' polyline and width. Group lookups scan every feature and compare structure or group identifiers,
' and RecomputePolygon merges the offset polygons of all barrels in one group.
Imports MeshFV2D

Friend Module StructureElementLayerExtensions

    ''' <summary>
    ''' Initializes common columns useful for structure element features.  Should be called for a newly initialized layer.
    ''' Handles adding a lot of checks for interfaces that a layer implements to fill in more columns.
    ''' </summary>
    ''' <typeparam name="T"></typeparam>
    ''' <param name="lyr"></param>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub InitializeCommonColumns(Of T As {FeatureLayer, INodeConnectionLayer})(lyr As T)
        ' The connection columns are added for every layer, since the type constraint requires
        ' INodeConnectionLayer. The first name passed is the one the accessors below use; for
        ' example, GetRiverName reads "River".
        Dim nodeConnGrp As New DataColumnGroup("Connection Information", True)
        lyr.AddManagedAttributeColumn("Type", "Type", GetType(String), nodeConnGrp)
        lyr.AddManagedAttributeColumn("River", "River", GetType(String), nodeConnGrp)
        lyr.AddManagedAttributeColumn("Reach", "Reach", GetType(String), nodeConnGrp)
        lyr.AddManagedAttributeColumn("RS", "RS", GetType(String), nodeConnGrp)
        lyr.AddManagedAttributeColumn("Connection", "Connection", GetType(String), nodeConnGrp)

        ' Each interface check is independent, so a layer implementing several of these interfaces
        ' receives every matching column group, added in this order.
        If TypeOf lyr Is Structures.IStructureElementLayer Then
            InitializeStructureElements(lyr, "Name")
        End If

        If TypeOf lyr Is IGroupedStructureElementLayer Then
            Dim grouped = DirectCast(lyr, IGroupedStructureElementLayer)
            ' The second name of each group column comes from the layer's H5GroupNameColumn and
            ' H5GroupIndexColumn. The accessors always use the first name, "Group Name" or "Group
            ' Index", so those stay fixed whatever the layer reports.
            InitializeGroupedStructureElements(lyr, grouped.H5GroupNameColumn, grouped.H5GroupIndexColumn)
        End If

        If TypeOf lyr Is IPolylineStructureElementLayer Then
            InitializePolylineStructureElements(lyr)
        End If
    End Sub

    Private Sub InitializeStructureElements(lyr As FeatureLayer, h5NameCol As String)
        Dim nodeInfoGrp As New DataColumnGroup("Node Information", True)
        lyr.AddManagedAttributeColumn("Name", h5NameCol, GetType(String), nodeInfoGrp, DataColumnViewState.FreeRange)
        ' GetStructureIndex reads this column with 0 as its fallback, so a feature with no value
        ' reports structure index 0.
        lyr.AddManagedAttributeColumn("Struct ID", "Struct ID", GetType(Integer), nodeInfoGrp, DataColumnViewState.GrayedOut)
    End Sub

    Private Sub InitializeGroupedStructureElements(lyr As FeatureLayer, h5GroupNameCol As String, h5GroupIndexCol As String)
        Dim grpGrp As New DataColumnGroup("Group Information", True)
        lyr.AddManagedAttributeColumn("Group Name", h5GroupNameCol, GetType(String), grpGrp, DataColumnViewState.FreeRange)
        lyr.AddManagedAttributeColumn("Group Index", h5GroupIndexCol, GetType(Integer), grpGrp, DataColumnViewState.FreeRange)
    End Sub

    Private Sub InitializePolylineStructureElements(lyr As FeatureLayer)
        ' The polygon, segment and cell-list columns are Invisible caches. TryEnsureCachedPolygon
        ' fills the polygon and segments, and SetUSCellList and SetDSCellList fill the lists and
        ' also write the visible count columns.
        lyr.AddAttributeColumn("Polygon Structure", GetType(Polygon), Nothing, DataColumnViewState.Invisible)
        lyr.AddAttributeColumn("US Segment", GetType(SegmentM), Nothing, DataColumnViewState.Invisible)
        lyr.AddAttributeColumn("DS Segment", GetType(SegmentM), Nothing, DataColumnViewState.Invisible)
        lyr.AddAttributeColumn("US Cells Count", GetType(Integer), Nothing, DataColumnViewState.FreeRange)
        lyr.AddAttributeColumn("DS Cells Count", GetType(Integer), Nothing, DataColumnViewState.FreeRange)
        lyr.AddAttributeColumn("US Cells Crossed", GetType(List(Of MeshFV2D.ProfileCellRange)), Nothing, DataColumnViewState.Invisible)
        lyr.AddAttributeColumn("DS Cells Crossed", GetType(List(Of MeshFV2D.ProfileCellRange)), Nothing, DataColumnViewState.Invisible)
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Function GetRiverName(Of T As {FeatureLayer, INodeConnectionLayer})(lyr As T, fid As Integer) As String
        ' The name getters pass "" as the fallback to GetString, so a feature with no value yields
        ' an empty string rather than Nothing.
        Return lyr.FeatureTable.GetString(fid, "River", "")
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Sub SetRiverName(Of T As {FeatureLayer, INodeConnectionLayer})(lyr As T, fID As Integer, rivName As String)
        ' The setters write straight into the feature row with no validation, so fID must index an
        ' existing row.
        lyr.FeatureRow(fID).Item("River") = rivName
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Function GetReachName(Of T As {FeatureLayer, INodeConnectionLayer})(lyr As T, fid As Integer) As String
        Return lyr.FeatureTable.GetString(fid, "Reach", "")
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Sub SetReachName(Of T As {FeatureLayer, INodeConnectionLayer})(lyr As T, fID As Integer, rchName As String)
        lyr.FeatureRow(fID).Item("Reach") = rchName
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Function GetRiverStationName(Of T As {FeatureLayer, INodeConnectionLayer})(lyr As T, fID As Integer) As String
        Return lyr.FeatureTable.GetString(fID, "RS", "")
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Sub SetRiverStationName(Of T As {FeatureLayer, INodeConnectionLayer})(lyr As T, fID As Integer, rsName As String)
        lyr.FeatureRow(fID).Item("RS") = rsName
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Function GetConnectionName(Of T As {FeatureLayer, INodeConnectionLayer})(lyr As T, fID As Integer) As String
        Return lyr.FeatureTable.GetString(fID, "Connection", "")
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Sub SetConnectionName(Of T As {FeatureLayer, INodeConnectionLayer})(lyr As T, fID As Integer, connName As String)
        lyr.FeatureRow(fID).Item("Connection") = connName
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Function GetStructureType(Of T As {FeatureLayer, INodeConnectionLayer})(lyr As T, fID As Integer) As String
        Return lyr.FeatureTable.GetString(fID, "Type", "")
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Sub SetStructureType(Of T As {FeatureLayer, INodeConnectionLayer})(lyr As T, fID As Integer, typeName As String)
        lyr.FeatureRow(fID).Item("Type") = typeName
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Function GetContainingGroupName(Of T As {FeatureLayer, IGroupedStructureElementLayer})(lyr As T, fID As Integer) As String
        Return lyr.FeatureTable.GetString(fID, "Group Name", "")
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Sub SetContainingGroupName(Of T As {FeatureLayer, IGroupedStructureElementLayer})(lyr As T, fID As Integer, groupName As String)
        lyr.FeatureRow(fID).Item("Group Name") = groupName
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Function GetContainingGroupIndex(Of T As {FeatureLayer, IGroupedStructureElementLayer})(lyr As T, fID As Integer) As Integer
        ' The fallback here is -1, so a feature with no group index reads as -1, whereas
        ' GetStructureIndex falls back to 0.
        Return lyr.FeatureTable.GetInteger(fID, "Group Index", -1)
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Sub SetContainingGroupIndex(Of T As {FeatureLayer, IGroupedStructureElementLayer})(lyr As T, fID As Integer, groupIdx As Integer)
        lyr.FeatureRow(fID).Item("Group Index") = groupIdx
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Function GetStructureIndex(Of T As {FeatureLayer, Structures.IStructureElementLayer})(lyr As T, fid As Integer) As Integer
        Return lyr.FeatureTable.GetInteger(fid, "Struct ID", 0)
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function GetStructureIdentifier(Of T As {FeatureLayer, Structures.IStructureElementLayer})(lyr As T, fid As Integer) As StructureIdentifier
        ' The identifier is built only from the River, Reach, RS and Connection columns, so Type
        ' and Name play no part in the Matches comparisons done by the Find methods.
        Return New StructureIdentifier(lyr.GetRiverName(fid), lyr.GetReachName(fid), lyr.GetRiverStationName(fid), lyr.GetConnectionName(fid))
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function GetUSCellList(Of T As {FeatureLayer, Structures.IStructureElementLayer})(lyr As T, fid As Integer) As List(Of MeshFV2D.ProfileCellRange)
        Dim cells As List(Of MeshFV2D.ProfileCellRange)

        ' Returns Nothing when the cell holds Nothing or DBNull, and also, through TryCast, when
        ' it holds some other type. The caller cannot tell these cases apart.
        Dim listObj = lyr.FeatureRow(fid).Item("US Cells Crossed")
        If listObj Is Nothing OrElse IsDBNull(listObj) Then
            cells = Nothing
        Else
            cells = TryCast(listObj, List(Of MeshFV2D.ProfileCellRange))
        End If

        Return cells
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Sub SetUSCellList(Of T As {FeatureLayer, Structures.IStructureElementLayer})(lyr As T, fID As Integer, list As List(Of MeshFV2D.ProfileCellRange))
        ' The count column is written in the same call, so "US Cells Count" follows the list
        ' stored here: a list of 3 ranges stores 3, and Nothing stores 0.
        lyr.FeatureRow(fID).Item("US Cells Crossed") = list
        If list Is Nothing Then
            SetUSCellCount(lyr, fID, 0)
        Else
            SetUSCellCount(lyr, fID, list.Count)
        End If
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Function GetDSCellList(Of T As {FeatureLayer, Structures.IStructureElementLayer})(lyr As T, fid As Integer) As List(Of MeshFV2D.ProfileCellRange)
        Dim cells As List(Of MeshFV2D.ProfileCellRange)
        Dim listObj = lyr.FeatureRow(fid).Item("DS Cells Crossed")
        If listObj Is Nothing OrElse IsDBNull(listObj) Then
            cells = Nothing
        Else
            cells = TryCast(listObj, List(Of MeshFV2D.ProfileCellRange))
        End If

        Return cells
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Sub SetDSCellList(Of T As {FeatureLayer, Structures.IStructureElementLayer})(lyr As T, fID As Integer, list As List(Of MeshFV2D.ProfileCellRange))
        ' Mirrors SetUSCellList for the downstream columns, so "DS Cells Count" follows the stored
        ' list and is 0 for Nothing.
        lyr.FeatureRow(fID).Item("DS Cells Crossed") = list
        If list Is Nothing Then
            SetDSCellCount(lyr, fID, 0)
        Else
            SetDSCellCount(lyr, fID, list.Count)
        End If
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Function GetUSCellCount(Of T As {FeatureLayer, Structures.IStructureElementLayer})(lyr As T, fid As Integer) As Integer
        ' Reads the stored count column rather than counting the list, so it reflects the last
        ' SetUSCellList call and falls back to 0.
        Return lyr.FeatureTable.GetInteger(fid, "US Cells Count", 0)
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Private Sub SetUSCellCount(Of T As {FeatureLayer, Structures.IStructureElementLayer})(lyr As T, fID As Integer, usCount As Integer)
        lyr.FeatureRow(fID).Item("US Cells Count") = usCount
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Function GetDSCellCount(Of T As {FeatureLayer, Structures.IStructureElementLayer})(lyr As T, fid As Integer) As Integer
        Return lyr.FeatureTable.GetInteger(fid, "DS Cells Count", 0)
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Private Sub SetDSCellCount(Of T As {FeatureLayer, Structures.IStructureElementLayer})(lyr As T, fID As Integer, dsCount As Integer)
        lyr.FeatureRow(fID).Item("DS Cells Count") = dsCount
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Function GetUSSegment(Of T As {PolylineFeatureLayer, IPolylineStructureElementLayer, IGeometryLayer})(lyr As T, fid As Integer) As SegmentM
        ' The cache is built first if it is missing, but the Boolean result is ignored. When width
        ' or polyline is unusable, the segment column is read as it stands and gives Nothing if it
        ' was never filled. An already valid cached polygon also leaves the segments as they are.
        TryEnsureCachedPolygon(lyr, fid)
        Dim segObj = lyr.FeatureRow(fid).Item("US Segment")
        If segObj Is Nothing OrElse IsDBNull(segObj) Then
            Return Nothing
        Else
            Return CType(segObj, SegmentM)
        End If
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Private Sub SetUSSegment(Of T As {FeatureLayer, IPolylineStructureElementLayer})(lyr As T, fID As Integer, seg As SegmentM)
        lyr.FeatureRow(fID).Item("US Segment") = seg
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Function GetDSSegment(Of T As {PolylineFeatureLayer, IPolylineStructureElementLayer, IGeometryLayer})(lyr As T, fid As Integer) As SegmentM
        TryEnsureCachedPolygon(lyr, fid)
        Dim segObj = lyr.FeatureRow(fid).Item("DS Segment")
        If segObj Is Nothing OrElse IsDBNull(segObj) Then
            Return Nothing
        Else
            Return CType(segObj, SegmentM)
        End If
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Private Sub SetDSSegment(Of T As {FeatureLayer, IPolylineStructureElementLayer})(lyr As T, fID As Integer, seg As SegmentM)
        lyr.FeatureRow(fID).Item("DS Segment") = seg
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Function GetCachedBarrelPolygon(Of T As {FeatureLayer, IPolylineStructureElementLayer})(lyr As T, fid As Integer) As Polygon
        ' TryCast yields Nothing for an empty, DBNull or non-Polygon cell.
        Return TryCast(lyr.FeatureRow(fid).Item("Polygon Structure"), Polygon)
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Sub SetCachedBarrelPolygon(Of T As {FeatureLayer, IPolylineStructureElementLayer})(lyr As T, fID As Integer, pgon As Polygon)
        lyr.FeatureRow(fID).Item("Polygon Structure") = pgon
    End Sub

    ''' <summary>
    ''' Tries to ensure that the cached-polygon is not null (and, for culvert layers, gives a size>0), using the feature
    ''' polyline and width data in the cache.  It could fail if any of that data is missing or invalid, given the
    ''' tolerance of this method.  Returns true if the cached polygon is not null upon exit.
    ''' </summary>
    ''' <typeparam name="T"></typeparam>
    ''' <param name="lyr"></param>
    ''' <param name="fid"></param>
    ''' <returns></returns>
    <System.Runtime.CompilerServices.Extension()>
    Private Function TryEnsureCachedPolygon(Of T As {PolylineFeatureLayer, IPolylineStructureElementLayer, IGeometryLayer})(lyr As T, fid As Integer) As Boolean
        ' A valid cached polygon ends the method at once, without touching the segment columns.
        If Polygon.IsValidPolygon(lyr.GetCachedBarrelPolygon(fid)) Then Return True

        Dim width = lyr.GetWidth(fid)
        ' A NaN, zero or negative width returns False and leaves every cache column unchanged.
        If Single.IsNaN(width) OrElse width <= 0 Then
            Return False
        End If

        Dim polyline = lyr.GetPolyline(fid)
        ' Offsetting needs at least two vertices, so a polyline with one point or none returns
        ' False.
        If polyline.Count <= 1 Then Return False

        Dim leftBank As PointMs = Nothing
        Dim rightBank As PointMs = Nothing

        ' leftBank and rightBank start as Nothing and are dereferenced right after, so
        ' GetOffsetPolygon must fill them. The polygon is cached before the segments are derived
        ' from the banks.
        Dim p = polyline.GetOffsetPolygon(width, leftBank, rightBank)
        lyr.SetCachedBarrelPolygon(fid, p)

        ' The upstream segment joins the first points of the two bank lines and the downstream
        ' segment joins their last points. Which end counts as upstream therefore follows the
        ' order of the bank points.
        Dim usmSegment = New SegmentM(leftBank.FirstPointM, rightBank.FirstPointM)
        Dim dsmSegment = New SegmentM(leftBank.LastPointM, rightBank.LastPointM)

        lyr.SetUSSegment(fid, usmSegment)
        lyr.SetDSSegment(fid, dsmSegment)

        Return True
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function GetGroupIdentifier(Of T As {FeatureLayer, IGroupStructureElementLayer})(lyr As T, fid As Integer) As StructureGroupIdentifier
        ' A group feature's identifier pairs its structure identifier with its own feature name.
        ' GetContainingGroupIdentifier below pairs it with the "Group Name" column instead, which
        ' is how elements are matched to their group.
        Return New StructureGroupIdentifier(lyr.GetStructureIdentifier(fid), lyr.GetFeatureName(fid))
    End Function

    <System.Runtime.CompilerServices.Extension()> _
    Public Function GetContainingGroupIdentifier(Of T As {FeatureLayer, IGroupedStructureElementLayer})(lyr As T, fid As Integer) As StructureGroupIdentifier
        Return New StructureGroupIdentifier(lyr.GetStructureIdentifier(fid), lyr.GetContainingGroupName(fid))
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function FindElementsWithinGroup(Of T As {FeatureLayer, IGroupedStructureElementLayer})(lyr As T, g As StructureGroupIdentifier) As List(Of Integer)
        Dim fids As List(Of Integer) = New List(Of Integer)
        ' Scans every feature, so the cost grows with FeatureCount. Matches come back in ascending
        ' fid order, and an empty list means none matched.
        For fid As Integer = 0 To lyr.FeatureCount - 1
            If lyr.GetContainingGroupIdentifier(fid).Matches(g) Then
                fids.Add(fid)
            End If
        Next
        Return fids
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function FindMatchingGroup(Of T As {FeatureLayer, IGroupStructureElementLayer})(lyr As T, g As StructureGroupIdentifier) As Integer
        ' Returns only the first match, so with duplicate groups the lowest fid wins. A result of
        ' -1 means no group matched.
        For fid As Integer = 0 To lyr.FeatureCount - 1
            If lyr.GetGroupIdentifier(fid).Matches(g) Then
                Return fid
            End If
        Next
        Return -1
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function FindGroupIDs(Of T As {FeatureLayer, IGroupStructureElementLayer})(lyr As T, s As StructureIdentifier) As List(Of Integer)
        Dim fids As List(Of Integer) = New List(Of Integer)
        For fid As Integer = 0 To lyr.FeatureCount - 1
            ' Compares only the structure identifier, so every group at that structure is returned
            ' whatever its name.
            If lyr.GetStructureIdentifier(fid).Matches(s) Then
                fids.Add(fid)
            End If
        Next
        Return fids
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function FindGroupNames(Of T As {FeatureLayer, IGroupStructureElementLayer})(lyr As T, s As StructureIdentifier) As List(Of String)
        Dim groupNames As List(Of String) = New List(Of String)
        For fid As Integer = 0 To lyr.FeatureCount - 1
            If lyr.GetStructureIdentifier(fid).Matches(s) Then
                ' Names are collected in fid order, and duplicates are kept.
                groupNames.Add(lyr.GetFeatureName(fid))
            End If
        Next
        Return groupNames
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function RecomputePolygon(Of T As {FeatureLayer, IGroupStructureElementLayer},
                                        K As {PolylineFeatureLayer, IPolylineStructureElementLayer, IGroupedStructureElementLayer}
                                    )(lyr As T, barrelLayer As K, groupFID As Integer) As Polygon
        ' Returns Polygon.NullPolygon when there is no barrel layer, and also when the group width
        ' is NaN, zero or negative.
        If barrelLayer Is Nothing Then Return Polygon.NullPolygon

        ' The width comes from the group feature, so every barrel in the group is offset by this
        ' same width rather than its own.
        Dim width = lyr.GetWidth(groupFID)
        If Single.IsNaN(width) OrElse width <= 0 Then
            Return Polygon.NullPolygon
        Else
            Dim identifier As StructureGroupIdentifier = lyr.GetGroupIdentifier(groupFID)
            Dim polygons As List(Of Polygon) = New List(Of Polygon)

            'Loop through barrel layer and find all centerlines that belong to group   (This matches on Structure Identifier and group name)
            'Compute the merged polygon.
            For Each barrelFID As Integer In barrelLayer.FindAllElementsWithinGroup(identifier)
                ' These points only fill GetOffsetPolygon's bank arguments, and whatever the call
                ' writes into them is not used.
                Dim geometryPtUS = New PointMs
                Dim geometryPtDS = New PointMs
                Dim p = barrelLayer.GetPolyline(barrelFID).GetOffsetPolygon(width, geometryPtUS, geometryPtDS)
                polygons.Add(p)
            Next

            ' Each barrel contributes one offset polygon, and the results are merged into a single
            ' multipart polygon for the whole group.
            Return Polygon.MergeToMultipartPolygon(polygons)
        End If

    End Function
End Module

''' <summary>
''' Plain data holder with no behaviour, giving the left and right sides each their own existence
''' flag, M value, station and elevation.
''' </summary>
Public Class LeveeProperties
    Public LeftExists As Boolean
    Public LeftM As Single
    Public LeftStation As Single
    Public LeftElevation As Single
    Public RightExists As Boolean
    Public RightM As Single
    Public RightStation As Single
    Public RightElevation As Single
End Class
