' Holds the culvert barrel polylines of a RASGeometry and stores them in HDF under the Barrels
' group as centerline features plus managed attribute columns. Each barrel belongs to a culvert
' group, and its width and (in the debug export) its hydraulic attributes are read from
' Geometry.CulvertGroups through FindMatchingGroup. EnsureConnectivity asks Geometry.Structures to
' compute barrel-to-mesh-cell connectivity, then writes upstream and downstream cell tables to the
' open HDF file. A lazily built map from group identifier to barrel indices serves membership
' queries, and OnFeatureChanged discards it whenever a barrel changes.
Imports System.ComponentModel
Imports System.IO
Imports H5Assist
Imports Utility.Progress

Public Class CulvertBarrelLayer
    Inherits PolylineFeatureLayer
    Implements IGeometryLayer,
               IPolylineStructureElementLayer,
               IGroupedStructureElementLayer,
               Structures.IOpeningLayer

    ''' <summary>
    ''' Layer name passed to the base constructor and also returned as DefaultLayerName.
    ''' </summary>
    Public Const sBarrels = "Barrels"

    Private Const sType = "Type"
    ''' <summary>
    ''' The upstream and downstream station columns are Single and shown grayed out. GetUSStation
    ''' feeds the fallback geometry in the debug export.
    ''' </summary>
    Public Const sUSStation = "US Station"
    Public Const sDSStation = "DS Station"

    ''' <summary>
    ''' Root HDF group for barrels. Load reads the Centerline, Centerline Info and Attributes items
    ''' beneath it, and save writes the centerline and attributes there.
    ''' </summary>
    Public Const HDFGroupName = "Geometry/Structures/Culvert Groups/Barrels"
    Private ReadOnly Property IGeometryLayer_HDFGroupName As String Implements IGeometryLayer.HDFGroupName
        Get
            Return HDFGroupName
        End Get
    End Property

    Public Overrides Property SimpleFeatureTypeName As String = "Barrel"

    Public ReadOnly Property Geometry() As RASGeometry Implements IGeometryLayer.Geometry

    ''' <summary>
    ''' Nothing in this class assigns it, so AllowEditing reports False.
    ''' </summary>
    Private _AllowEditing As Boolean = False

    ''' <summary>
    ''' Column names that tie a barrel to its culvert group. They are exposed through
    ''' IGroupedStructureElementLayer so that shared structure code can read them.
    ''' </summary>
    Private _H5GroupNameColumn As String = "Culv Group Name"
    Private _H5GroupIndexColumn As String = "Culv Group ID"

    ''' <summary>
    ''' Cache of group identifier to the indices of the barrels in that group.
    ''' EnsureGroupLookupCached builds it and OnFeatureChanged clears it.
    ''' </summary>
    Private _groupLookup As Dictionary(Of StructureGroupIdentifier, List(Of Integer))

#Region "Constructors/Events"

    Public Sub New(ByVal geometry As RASGeometry)
        MyBase.New(sBarrels, geometry.SourceFilename)
        _Geometry = geometry
    End Sub
    ''' <summary>
    ''' Base and common columns come first, then the two station columns under a "Stationing" column
    ''' group.
    ''' </summary>
    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()
        Me.InitializeCommonColumns()
        Dim cgStat = New DataColumnGroup("Stationing", True)
        AddManagedAttributeColumn(sUSStation, sUSStation, GetType(Single), cgStat, DataColumnViewState.GrayedOut)
        AddManagedAttributeColumn(sDSStation, sDSStation, GetType(Single), cgStat, DataColumnViewState.GrayedOut)
    End Sub

    Public Overrides ReadOnly Property AllowEditing() As Boolean
        Get
            Return _AllowEditing
        End Get
    End Property

    Public Overrides ReadOnly Property DefaultLayerName As String
        Get
            Return sBarrels
        End Get
    End Property

#End Region


#Region "HDF5 Support Functions"

    Public ReadOnly Property H5GroupNameColumn As String Implements IGroupedStructureElementLayer.H5GroupNameColumn
        Get
            Return _H5GroupNameColumn
        End Get
    End Property

    Public ReadOnly Property H5GroupIndexColumn As String Implements IGroupedStructureElementLayer.H5GroupIndexColumn
        Get
            Return _H5GroupIndexColumn
        End Get
    End Property

    ''' <summary>
    ''' Loads only when the group, its "Centerline Info" dataset and its "Attributes" dataset all
    ''' exist; otherwise the feature table is left untouched. Polylines are read before the managed
    ''' attribute columns.
    ''' </summary>
    Protected Sub HDFLoadFeatureTable(ByVal hr As H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
        Dim cgGroup As String = HDFGroupName
        If hr.ExistsAsGroup(cgGroup) Then
            If hr.ExistsAsDataset(cgGroup & "/" & "Centerline Info") Then
                Dim attrib As String = cgGroup & "/" & "Attributes"
                If hr.ExistsAsDataset(attrib) Then
                    HDF5Storage.ReadPolyFeatures(Me, hr, cgGroup & "/" & "Centerline", False, False)
                    ReadManagedColumns(hr, attrib)
                End If
            End If
        End If
    End Sub

    Protected Sub HDFSaveFeatureTable(ByVal hw As H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
        ' An empty layer deletes the whole Barrels group, so barrels removed by the user do not
        ' survive in the file.
        If FeatureCount() = 0 Then
            hw.Delete(HDFGroupName)
            Exit Sub
        End If

        hw.CreateGroup(HDFGroupName)
        ' This literal equals HDFGroupName & "/Centerline", the same path the load reads.
        HDF5Storage.WritePolylineFeatures(Me, hw, "Geometry/Structures/Culvert Groups/Barrels/Centerline")
        WriteManagedColumns(hw, HDFGroupName & "/" & "Attributes")
    End Sub


#End Region

#Region "Structure Element Functions (Connectivity, etc.)"

    ''' <summary>
    ''' Any change can alter group membership, so the lookup is dropped and rebuilt on the next
    ''' query. Cached barrel polygons are cleared for the changed indices, except on deletion, where
    ''' the indices are left alone.
    ''' </summary>
    Protected Overrides Sub OnFeatureChanged(args As FeatureChangedEventArgs)
        MyBase.OnFeatureChanged(args)

        _groupLookup = Nothing

        If args.ChangeType <> FeatureChangedType.FeatureDeleted Then
            For Each i In args.FeatureIndicesChanged
                Me.SetCachedBarrelPolygon(i, Nothing)
            Next
        End If
    End Sub

    Protected Overrides Sub LoadContextMenuItems(sender As Object, e As CancelEventArgs)
        MyBase.LoadContextMenuItems(sender, e)
        ' The shapefile export item is offered only in debug mode.
        If SharedData.DebugMode Then
            Me._mnuExport.DropDownItems.Add("Save Culverts to Shapefile (with attributes) (DEBUG)", Nothing, AddressOf _mnuExportBarrels_Click)
        End If
    End Sub

    ''' <summary>
    ''' Ensures that all structures have polyline connectivity at computation points.
    ''' Returns true if no structures are omitted due to complexity.
    ''' </summary>
    ''' <returns></returns>
    Public Function EnsureConnectivity(Optional prog As ProgressReporter = Nothing) As Boolean
        ' Opens a writer on the layer's own source file and disposes it when the overload returns.
        If prog Is Nothing Then prog = ProgressReporter.None()
        Using hw = New H5Writer(Me.SourceFilename, True, False)
            Return EnsureConnectivity(hw, prog)
        End Using
    End Function
    Public Function EnsureConnectivity(ByVal hw As H5Writer, Optional prog As ProgressReporter = Nothing) As Boolean
        If prog Is Nothing Then prog = ProgressReporter.None()

        ' The connectivity computation and both dataset writes run while the
        ' FeatureTableReloadSuppressor is in scope. If ComputeSetConnectivity fails, False is
        ' returned and no cell datasets are written.
        Using tr = New FeatureTableReloadSuppressor(Me)

            If Not Geometry.Structures.ComputeSetConnectivity(Me, prog) Then
                Return False
            End If

            ' Upstream and downstream cells go to sibling datasets of the same layout. Each call
            ' passes a lambda that returns one barrel's cell ranges.
            WriteCellsConnectivity(hw,
                                   HDFGroupName & "/Upstream Cells",
                                   Function(fID)
                                       Return Me.GetUSCellList(fID)
                                   End Function)

            WriteCellsConnectivity(hw,
                                   HDFGroupName & "/Downstream Cells",
                                   Function(fID)
                                       Return Me.GetDSCellList(fID)
                                   End Function)
        End Using


        Return True
    End Function

    ''' <summary>
    ''' Runs in two passes: the first counts every cell range across all barrels, and the second
    ''' fills arrays sized exactly to that count. For example, barrels 0, 1 and 2 with 2 ranges,
    ''' Nothing and 1 range give num = 3: two rows with Barrel ID 0 and one row with Barrel ID 2.
    ''' </summary>
    Private Sub WriteCellsConnectivity(ByVal hw As H5Writer, ByVal datasetname As String, ByVal getCellList As Func(Of Integer, List(Of MeshFV2D.ProfileCellRange)))
        ' Pass
        ' 1) count
        Dim num As Integer = 0
        For i = 0 To FeatureCount() - 1
            Dim items As List(Of MeshFV2D.ProfileCellRange) = getCellList(i)
            If items IsNot Nothing Then
                num += items.Count
            End If
        Next

        ' With no rows at all, any dataset left from an earlier run is deleted rather than left
        ' stale.
        If num = 0 Then
            ' No items to be written
            ' delete existing dataset
            If hw.ExistsAsDataset(datasetname) Then
                hw.Delete(datasetname)
            End If
            Exit Sub
        End If


        ' Pass
        ' 2) fill arrays
        Dim structIDs As Integer() = New Integer(num - 1) {}
        Dim grpIDs As Integer() = New Integer(num - 1) {}
        Dim featureIDs As Integer() = New Integer(num - 1) {}
        Dim cellIndices As Integer() = New Integer(num - 1) {}
        Dim stationStart As Single() = New Single(num - 1) {}
        Dim stationEnd As Single() = New Single(num - 1) {}

        Dim curnum As Integer = 0
        ' Rows are ordered by feature index and then by the order of the list. The structure and
        ' group indices are repeated on every row of a barrel.
        For featureID = 0 To FeatureCount() - 1
            Dim structIndex As Integer = Me.GetStructureIndex(featureID)
            Dim grpIndex As Integer = Me.GetContainingGroupIndex(featureID)

            Dim items As List(Of MeshFV2D.ProfileCellRange) = getCellList(featureID)
            If items IsNot Nothing Then
                For Each cellsection In items
                    structIDs(curnum) = structIndex
                    grpIDs(curnum) = grpIndex
                    featureIDs(curnum) = featureID
                    cellIndices(curnum) = cellsection.Cell
                    ' Stations are narrowed to Single to match the Single fields in the compound
                    ' type.
                    stationStart(curnum) = CSng(cellsection.StationStart)
                    stationEnd(curnum) = CSng(cellsection.StationEnd)

                    curnum += 1
                Next
            End If
        Next

        ' Field order here must match the column indices 0 to 5 used by the CompoundWriter below.
        Dim typedef As New CompoundTypeDefinition
        typedef.AddField(Of Int32)("Struct ID")
        typedef.AddField(Of Int32)("Culv Group ID")
        typedef.AddField(Of Int32)("Barrel ID")
        typedef.AddField(Of Int32)("Cell Index")
        typedef.AddField(Of Single)("Station Start")
        typedef.AddField(Of Single)("Station End")

        hw.Create1DCompoundDataset(datasetname, num, typedef)

        Using cw = New CompoundWriter(hw, datasetname, num)
            cw.WriteColumn(0, structIDs)
            cw.WriteColumn(1, grpIDs)
            cw.WriteColumn(2, featureIDs)
            cw.WriteColumn(3, cellIndices)
            cw.WriteColumn(4, stationStart)
            cw.WriteColumn(5, stationEnd)
        End Using

    End Sub

#End Region

#Region "Get/Set Properties"

    ''' <summary>
    ''' Single.NaN is the fallback value passed to GetSingle, and GetDSStation does the same.
    ''' </summary>
    Public Function GetUSStation(ByVal fid As Integer) As Single
        Return Me.FeatureTable().GetSingle(fid, sUSStation, Single.NaN)
    End Function
    Public Sub SetUSStation(ByVal fID As Integer, ByVal sta As Single)
        Me.FeatureRow(fID)(sUSStation) = sta
    End Sub

    Public Function GetDSStation(ByVal fid As Integer) As Single
        Return Me.FeatureTable().GetSingle(fid, sDSStation, Single.NaN)
    End Function
    Public Sub SetDSStation(ByVal fID As Integer, ByVal sta As Single)
        Me.FeatureRow(fID)(sDSStation) = sta
    End Sub

#End Region

#Region "Width Functions"

    ''' <summary>
    ''' A barrel's width is its culvert group's width. The result is NaN when the geometry has no
    ''' culvert group layer or the barrel's group identifier matches no group.
    ''' </summary>
    Public Function GetWidth(ByVal fID As Integer) As Single Implements IPolylineStructureElementLayer.GetWidth, Structures.IStructurePolylineLayer.GetWidth
        Dim cgLyr = Geometry.CulvertGroups
        If cgLyr Is Nothing Then Return Single.NaN

        Dim sgi = Me.GetContainingGroupIdentifier(fID)
        Dim groupIndex = FindMatchingGroup(cgLyr, sgi)

        If groupIndex = -1 Then Return Single.NaN ' group not found

        Return cgLyr.GetWidth(groupIndex)
    End Function

#End Region

#Region "Group Membership Functions"

    ''' <summary>
    ''' Built once per invalidation in a single pass over all barrels. For example, barrels 0, 1 and
    ''' 2 in groups A, B and A give {A: [0, 2], B: [1]}, with indices ascending within each list.
    ''' </summary>
    Private Sub EnsureGroupLookupCached()
        If _groupLookup Is Nothing Then
            _groupLookup = New Dictionary(Of StructureGroupIdentifier, List(Of Integer))
            For i = 0 To FeatureCount() - 1
                Dim sgi = Me.GetContainingGroupIdentifier(i)

                If _groupLookup.ContainsKey(sgi) Then
                    _groupLookup(sgi).Add(i)
                Else
                    Dim members = New List(Of Integer)
                    members.Add(i)
                    _groupLookup(sgi) = members
                End If

            Next
        End If
    End Sub

    ''' <summary>
    ''' The list returned for a known group is the one stored in the cache, not a copy. An unknown
    ''' group gets a new empty list.
    ''' </summary>
    Public Function FindAllElementsWithinGroup(sgi As StructureGroupIdentifier) As List(Of Integer) Implements IGroupedStructureElementLayer.FindAllElementsWithinGroup
        EnsureGroupLookupCached()

        Dim result As List(Of Integer) = Nothing
        _groupLookup.TryGetValue(sgi, result)

        If result Is Nothing Then result = New List(Of Integer)

        Return result
    End Function

#End Region

    ''' <summary>
    ''' DEBUG
    ''' </summary>
    ''' <param name="ob"></param>
    ''' <param name="ev"></param>
    Private Sub _mnuExportBarrels_Click(ob As Object, ev As EventArgs)

        ' DEBUG:
        Dim filename = InputBox("Filename?", "", "exported_barrels.shp")
        ' An empty or cancelled input box ends the export.
        If String.IsNullOrEmpty(filename) Then Exit Sub
        ' Needs at least one barrel, one culvert group and one structure, since every row copies
        ' group attributes and the fallback geometry uses the structure line.
        If (Me.FeatureCount = 0) OrElse (Geometry.CulvertGroups.FeatureCount = 0) OrElse (Geometry.Structures.FeatureCount = 0) Then
            ' NOTE: This check skips barrels that are not associated with valid groups or structures
            ' current. It might be desired later to include those, but make sure to include both barrel
            ' and culvert group/structure columns when you do...
            MessageBox.Show("No valid culvert barrels (with groups/structures) exist.")
            Exit Sub
        End If

        ' The ".shp" extension is checked case-insensitively and appended when missing.
        If Not filename.ToLower.EndsWith(".shp") Then filename &= ".shp"

        EnsureGroupLookupCached()

        Dim cgLyr = Geometry.CulvertGroups

        Dim lyr = New PolylineFeatureLayer
        lyr.AddAttributeColumn("Group Name", GetType(String), Nothing, DataColumnViewState.FreeRange)
        lyr.AddAttributeColumn("Name", GetType(String), Nothing, DataColumnViewState.FreeRange)
        lyr.AddAttributeColumn("Shape ID", GetType(Integer), Nothing, DataColumnViewState.FreeRange)
        lyr.AddAttributeColumn("Chart ID", GetType(Integer), Nothing, DataColumnViewState.FreeRange)
        lyr.AddAttributeColumn("Scale ID", GetType(Integer), Nothing, DataColumnViewState.FreeRange)
        lyr.AddAttributeColumn("Rise", GetType(Single), Nothing, DataColumnViewState.FreeRange)
        lyr.AddAttributeColumn("Span", GetType(Single), Nothing, DataColumnViewState.FreeRange)
        lyr.AddAttributeColumn("Top Mannings N", GetType(Single), Nothing, DataColumnViewState.FreeRange)
        lyr.AddAttributeColumn("Bottom Mannings N", GetType(Single), Nothing, DataColumnViewState.FreeRange)
        lyr.AddAttributeColumn("Bottom Mann. Depth", GetType(Single), Nothing, DataColumnViewState.FreeRange)
        lyr.AddAttributeColumn("Depth Blocked", GetType(Single), Nothing, DataColumnViewState.FreeRange)
        lyr.AddAttributeColumn("Entrance Loss Coef.", GetType(Single), Nothing, DataColumnViewState.FreeRange)
        lyr.AddAttributeColumn("Exit Loss Coef.", GetType(Single), Nothing, DataColumnViewState.FreeRange)
        lyr.AddAttributeColumn("Invert US", GetType(Single), Nothing, DataColumnViewState.FreeRange)
        lyr.AddAttributeColumn("Invert DS", GetType(Single), Nothing, DataColumnViewState.FreeRange)

        ' Works group by group, so each group's attributes are read once and copied onto every
        ' barrel in it. Groups with no match in the culvert group layer are reported and skipped.
        For Each kvp In _groupLookup
            Dim grpID = kvp.Key
            Dim members = kvp.Value

            If members.Count = 0 Then Continue For

            Dim cgIndex = FindMatchingGroup(cgLyr, grpID)

            If cgIndex < 0 Then
                ' Group not found
                SharedData.ReportMessage("Warning: " & grpID.GroupName & " not found. Skipping...", False, False)
                Continue For
            End If

            Dim grpName = cgLyr.GetFeatureName(cgIndex)
            Dim grpShapeID = cgLyr.GetShapeID(cgIndex)
            Dim grpChartID = cgLyr.GetChartID(cgIndex)
            Dim grpScaleID = cgLyr.GetScaleID(cgIndex)
            Dim grpRise = cgLyr.GetRiseCoef(cgIndex)
            Dim grpWidth = cgLyr.GetWidth(cgIndex)
            Dim grpTopMann = cgLyr.GetTopMann(cgIndex)
            Dim grpBotMann = cgLyr.GetBotMann(cgIndex)
            Dim grpDepthToUse = cgLyr.GetDepthToUse(cgIndex)
            Dim grpDepthBlocked = cgLyr.GetDepthBlocked(cgIndex)
            Dim grpEntLoss = cgLyr.GetEntranceLossCoef(cgIndex)
            Dim grpExitLoss = cgLyr.GetExitLossCoef(cgIndex)
            Dim grpUSInv = cgLyr.GetInvertUS(cgIndex)
            Dim grpDSInv = cgLyr.GetInvertDS(cgIndex)

            ' figure out an approx length from the group attributes
            Dim length As Single = cgLyr.GetLength(cgIndex)
            If length <= 0 OrElse Single.IsNaN(length) Then
                SharedData.ReportMessage("Barrel length invalid " & InParentheses(grpName) & ": " & length.ToString(), False, False)
                Continue For
            End If

            ' we need the structure centerline (to compute approx perpendicular direction)
            Dim sID = cgLyr.GetStructureIdentifier(cgIndex)
            Dim strTableIndex As Integer = Geometry.Structures.FindStructure(sID)
            Dim structureOK As Boolean = True
            If strTableIndex < 0 Then
                SharedData.ReportMessage("Could not identify structure: " & InParentheses(grpName) & ", " & sID.ToString(), False, False)
                structureOK = False
            End If

            ' A missing structure or an invalid structure polyline does not skip the group. It
            ' only prevents rebuilding barrels whose own polylines are invalid.
            Dim strPl As Polyline = Nothing
            If structureOK Then
                strPl = Geometry.Structures.GetPolyline(strTableIndex)
                If Not RasMapperLib.Polyline.IsValidPolyline(strPl) Then
                    SharedData.ReportMessage("Structure has invalid polyline: " & InParentheses(grpName) & ", " & sID.ToString(), False, False)
                    structureOK = False
                End If
            End If

            ' The perpendicular comes from the chord between the structure line's first and last
            ' points, not from the local direction at the station.
            Dim strPerp As PointM
            If structureOK Then
                Dim str = New SegmentM(strPl.FirstPointM, strPl.LastPointM)
                strPerp = str.PerpendicularUnitVector()
            End If

            ' write features
            For Each fID In members
                Dim pl = GetPolyline(fID)

                ' An invalid barrel line is replaced by a two-point line centered on the structure
                ' at the upstream station (clamped to 0 through the structure length) and running
                ' half the group length each way along the perpendicular. For example, center
                ' (100, 50), perpendicular (0, 1) and length 10 give (100, 45) to (100, 55).
                If Not RasMapperLib.Polyline.IsValidPolyline(pl) Then
                    ' make our own effort to fix...

                    If Not structureOK Then Continue For

                    Dim us = GetUSStation(fID)
                    If us < 0 Then us = 0
                    If us > strPl.Length Then us = CSng(strPl.Length)
                    Dim cl = strPl.PointAtDistance(us).PointM
                    Dim offX = CSng(strPerp.X) * length * 0.5F
                    Dim offY = CSng(strPerp.Y) * length * 0.5F
                    Dim usPnt = New PointM(cl.X - offX, cl.Y - offY)
                    Dim dsPnt = New PointM(cl.X + offX, cl.Y + offY)

                    pl = New Polyline(New PointMs({usPnt, dsPnt}))
                End If

                Dim row = lyr.AddFeature(pl)

                row("Name") = GetFeatureName(fID)
                row("Group Name") = grpName
                row("Shape ID") = grpShapeID
                row("Chart ID") = grpChartID
                row("Scale ID") = grpScaleID
                row("Rise") = grpRise
                row("Span") = grpWidth
                row("Top Mannings N") = grpTopMann
                row("Bottom Mannings N") = grpBotMann
                row("Bottom Mann. Depth") = grpDepthToUse
                row("Depth Blocked") = grpDepthBlocked
                row("Entrance Loss Coef.") = grpEntLoss
                row("Exit Loss Coef.") = grpExitLoss
                row("Invert US") = grpUSInv
                row("Invert DS") = grpDSInv
            Next
        Next

        ' The file name is resolved against the RAS Mapper folder.
        lyr.SourceFilename = Path.Combine(SharedData.RasMapFolder, filename)
        lyr.Save()
    End Sub

#Region " Structure Association "
    ''' <summary>
    ''' The structure is found through the River, Reach, RS and Connection columns. Returns -1 when
    ''' no structure in the geometry matches.
    ''' </summary>
    Public Function TryGetStructureIndex(fid As Integer) As Integer Implements Structures.IStructureElementLayer.TryGetStructureIndex
        Return Structures.StructureElementLayerExtensions.FindStructureIndex(Me, Geometry.Structures, fid)
    End Function

    Public Function GetAssociatedStructureLayer() As IStructureLayer Implements Structures.IStructureElementLayer.GetAssociatedStructureLayer
        Return Geometry.Structures
    End Function
#End Region


#Region " IOpeningLayer "
    Public Function AddNewElement(parentIndex As Integer, Optional elementName As String = "") As Integer Implements Structures.IStructurePolylineLayer.AddNewElement
        ' Adding an element is delegated to the shared StructureElementLayerExtensions helper by
        ' parent index.
        Return Structures.StructureElementLayerExtensions.AddNewElementByIndex(Me, parentIndex, elementName)
    End Function

    ''' <summary>
    ''' Every line is drawn by the user, so its ends are always used for the headwater/tailwater connectivity.
    ''' </summary>
    Public Function ShouldProcessGeospatialHwTwConnectivity(fID As Integer) As Boolean Implements Structures.IStructurePolylineLayer.ShouldProcessGeospatialHwTwConnectivity
        Return True
    End Function

    Public Sub SetGroup(fid As Integer, groupFid As Integer) Implements Structures.IOpeningLayer.SetGroup
        ' Group assignment and lookup resolve against Geometry.CulvertGroups through the shared
        ' extension helpers.
        Structures.StructureElementLayerExtensions.SetGroupByIndex(Me, Geometry.CulvertGroups, fid, groupFid)
    End Sub

    Public Function TryGetGroupIndex(fid As Integer) As Integer Implements Structures.IOpeningLayer.TryGetGroupIndex
        Return Structures.StructureElementLayerExtensions.TryGetGroupIndexByIdentifier(Me, Geometry.CulvertGroups, fid)
    End Function

    Public Function GetAssociatedGroupLayer() As Structures.IGroupLayer Implements Structures.IOpeningLayer.GetAssociatedGroupLayer
        Return Geometry.CulvertGroups
    End Function

    Public Sub UpdateAssociations(fromGroupFID As Integer, toGroupFID As Integer) Implements Structures.IOpeningLayer.UpdateAssociations
        ' Barrels pointing at fromGroupFID are moved to toGroupFID by the shared helper.
        Structures.StructureElementLayerExtensions.UpdateGroupIndices(Me, fromGroupFID, toGroupFID)
    End Sub
#End Region

End Class
