' Gate openings as polyline features stored under the gate groups' HDF group, each tied to a gate
' group through its group name and ID columns. Loading reads the centerlines and then the managed
' attribute columns, and saving writes them back. EnsureConnectivity computes the mesh cells each
' opening touches upstream and downstream and writes them as compound datasets. A lazily built
' dictionary from group identifier to opening indices answers group-membership queries, and
' OnFeatureChanged discards it whenever features change. An opening's width is taken from its
' containing gate group.
Imports System.Windows.Forms
Imports System.Drawing

Imports RasMapperLib.EditLayers
Imports H5Assist
Imports MeshFV2D
Imports Utility.Progress

Public Class GateOpeningLayer
    Inherits PolylineFeatureLayer
    Implements IGeometryLayer, IPolylineStructureElementLayer, IGroupedStructureElementLayer, Structures.IOpeningLayer

    ''' <summary>
    ''' Used both as the constructor's layer name and as DefaultLayerName.
    ''' </summary>
    Public Const sOpenings As String = "Openings"
    Private Const sStation As String = "Station"
    Private Const sPoints As String = "Points"

    ''' <summary>
    ''' Nested under GateGroupLayer.HDFGroupName, so deleting the gate groups' group also removes
    ''' this one.
    ''' </summary>
    Public Const HDFGroupName As String = "Geometry/Structures/Gate Groups/Openings"
    Private ReadOnly Property IGeometryLayer_HDFGroupName As String Implements IGeometryLayer.HDFGroupName
        Get
            Return HDFGroupName
        End Get
    End Property

    Public Overrides Property SimpleFeatureTypeName As String = "Opening"

    Private _Geometry As RASGeometry
    Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry
        Get
            Return _Geometry
        End Get
    End Property

    Private _AllowEditing As Boolean = False
    Public Overrides ReadOnly Property AllowEditing As Boolean
        Get
            Return _AllowEditing
        End Get
    End Property

    Public Overrides ReadOnly Property DefaultLayerName As String
        Get
            Return sOpenings
        End Get
    End Property


    ''' <summary>
    ''' These column names identify the containing gate group and are exposed so shared
    ''' grouped-element code can find each opening's group.
    ''' </summary>
    Private _H5GroupNameColumn As String = "Gate Group Name"
    Public ReadOnly Property H5GroupNameColumn As String Implements IGroupedStructureElementLayer.H5GroupNameColumn
        Get
            Return _H5GroupNameColumn
        End Get
    End Property

    Private _H5GroupIndexColumn As String = "Gate Group ID"
    Public ReadOnly Property H5GroupIndexColumn As String Implements IGroupedStructureElementLayer.H5GroupIndexColumn
        Get
            Return _H5GroupIndexColumn
        End Get
    End Property

    Public Sub New(ByVal geometry As RASGeometry)
        MyBase.New(sOpenings, geometry.SourceFilename)
        _Geometry = geometry

    End Sub

    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()
        InitializeCommonColumns()

        ' Station and Points are managed columns, so they round-trip through the Attributes
        ' dataset.
        Dim stationingGroup As New DataColumnGroup("Stationing", True)
        AddManagedAttributeColumn(sStation, sStation, GetType(Single), stationingGroup, DataColumnViewState.GrayedOut)
        AddManagedAttributeColumn(sPoints, sPoints, GetType(Integer), stationingGroup, DataColumnViewState.GrayedOut)

    End Sub


    ''' <summary>
    ''' Any add, edit or delete discards the whole group lookup, and the next query rebuilds it. For
    ''' adds and edits, each changed opening's cached barrel polygon is also cleared.
    ''' </summary>
    Protected Overrides Sub OnFeatureChanged(args As FeatureChangedEventArgs)
        MyBase.OnFeatureChanged(args)

        ' Flush all of the cache stuctures
        _groupLookup = Nothing
        If args.ChangeType <> FeatureChangedType.FeatureDeleted Then
            For Each fid In args.FeatureIndicesChanged
                SetCachedBarrelPolygon(fid, Nothing)
            Next
        End If
    End Sub



    ''' <summary>
    ''' Reads the information about the geometry for the features.
    ''' </summary>
    ''' <remarks>Only supports polyline features right now... but point and polygon could be added.</remarks>
    Protected Sub HDFLoadFeatureTable(ByVal hr As H5Assist.H5Reader)

        Dim ngName = HDFGroupName
        ' Loading stops and leaves the layer empty unless the group, the Centerline Info dataset
        ' and the Attributes dataset all exist.
        If Not hr.ExistsAsGroup(ngName) Then Return

        Const centerlineInfo As String = "Geometry/Structures/Gate Groups/Openings/Centerline Info"
        If Not hr.ExistsAsDataset(centerlineInfo) Then Return


        Dim dssGrp = "Geometry/Structures/Gate Groups/Openings/Attributes"

        If Not hr.ExistsAsDataset(dssGrp) Then Return
        ' Polylines are read first so the features whose rows ReadManagedColumns fills already
        ' exist.
        HDF5Storage.ReadPolyFeatures(Me, hr, "Geometry/Structures/Gate Groups/Openings/Centerline", False, False)
        ReadManagedColumns(hr, dssGrp)

    End Sub

    Private Sub IGeometryLayer_HDFLoadFeatureTable(hr As H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
        HDFLoadFeatureTable(hr)
    End Sub

    Protected Sub HDFSaveFeatureTable(hw As H5Writer)
        ' With no openings, the group is deleted rather than written empty.
        If FeatureCount() = 0 Then
            hw.Delete(HDFGroupName)
            Return
        End If

        hw.CreateGroup(HDFGroupName)
        HDF5Storage.WritePolylineFeatures(Me, hw, "Geometry/Structures/Gate Groups/Openings/Centerline")
        WriteManagedColumns(hw, "Geometry/Structures/Gate Groups/Openings/Attributes")
    End Sub

    Private Sub IGeometryLayer_HDFSaveFeatureTable(hw As H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
        HDFSaveFeatureTable(hw)
    End Sub

    Public Function EnsureConnectivity(Optional prog As ProgressReporter = Nothing) As Boolean
        ' This overload opens its own writer on the layer's source file and disposes of it however
        ' the inner call ends.
        If prog Is Nothing Then prog = ProgressReporter.None
        Using hw = New H5Writer(SourceFilename, True, False)
            Return EnsureConnectivity(hw, prog)
        End Using
    End Function

    Public Function EnsureConnectivity(hw As H5Writer, Optional prog As ProgressReporter = Nothing) As Boolean
        If prog Is Nothing Then prog = ProgressReporter.None

        ' Feature-table reloads are suppressed while connectivity is computed and written, until
        ' the Using block exits. If ComputeSetConnectivity fails, the method returns False and
        ' nothing is written.
        Using New FeatureTableReloadSuppressor(Me)
            ' Compute the connectivity first.
            If Not Geometry.Structures.ComputeSetConnectivity(Me, prog) Then Return False

            ' Write the cell connectivity
            WriteCellsConnectivity(hw, "Geometry/Structures/Gate Groups/Openings/Upstream Cells", Function(fID As Integer) GetUSCellList(fID))
            ' Downstream ranges use the same compound layout as the upstream ones written just
            ' before.
            WriteCellsConnectivity(hw, "Geometry/Structures/Gate Groups/Openings/Downstream Cells", Function(fID As Integer) GetDSCellList(fID))
        End Using

        Return True
    End Function

    Private Sub WriteCellsConnectivity(hw As H5Writer, datasetname As String, getCellList As Func(Of Integer, List(Of MeshFV2D.ProfileCellRange)))
        ' Two passes run over the features: the first totals the cell ranges to size the arrays,
        ' and the second fills them. getCellList must return the same counts on both calls.
        Dim numCells As Integer = 0
        For fID As Integer = 0 To Me.FeatureCount - 1
            Dim cellList = getCellList(fID)
            If cellList IsNot Nothing Then numCells += cellList.Count
        Next

        ' When no opening touches any cell, an existing dataset is deleted so no stale
        ' connectivity is left in the file.
        If numCells = 0 Then
            If hw.ExistsAsDataset(datasetname) Then hw.Delete(datasetname)
            Return
        End If


        Dim structArray(numCells - 1) As Integer
        Dim grpArray(numCells - 1) As Integer
        Dim idArray(numCells - 1) As Integer
        Dim cellArray(numCells - 1) As Integer
        Dim stationStartArray(numCells - 1) As Single
        Dim stationEndArray(numCells - 1) As Single
        Dim index As Integer = 0
        ' Each cell range becomes one row tagged with its opening's structure and group indices.
        ' For example, openings 0, 1 and 2 with 2, 0 and 1 ranges give 3 rows: rows 0 and 1 for
        ' opening 0 and row 2 for opening 2.
        For fID As Integer = 0 To Me.FeatureCount - 1
            Dim structInd = GetStructureIndex(fID)
            Dim grpInd = GetContainingGroupIndex(fID)
            Dim cellList = getCellList(fID)
            If cellList IsNot Nothing Then
                For Each listItem In cellList
                    structArray(index) = structInd
                    grpArray(index) = grpInd
                    idArray(index) = fID
                    cellArray(index) = listItem.Cell
                    ' Stations are converted with CSng to fit the Single fields.
                    stationStartArray(index) = CSng(listItem.StationStart)
                    stationEndArray(index) = CSng(listItem.StationEnd)
                    index += 1
                Next
            End If
        Next

        ' Create the compund dataset
        Dim compoundType As CompoundTypeDefinition = New CompoundTypeDefinition
        ' The field order must match the column indices passed to WriteColumn below, from 0 for
        ' Struct ID to 5 for Station End.
        compoundType.AddField(Of Integer)("Struct ID")
        compoundType.AddField(Of Integer)("Gate Group ID")
        compoundType.AddField(Of Integer)("Opening ID")
        compoundType.AddField(Of Integer)("Cell Index")
        compoundType.AddField(Of Single)("Station Start")
        compoundType.AddField(Of Single)("Station End")

        hw.Create1DCompoundDataset(datasetname, numCells, compoundType)

        Using compWriter As New CompoundWriter(hw, datasetname, numCells)
            compWriter.WriteColumn(0, structArray)
            compWriter.WriteColumn(1, grpArray)
            compWriter.WriteColumn(2, idArray)
            compWriter.WriteColumn(3, cellArray)
            compWriter.WriteColumn(4, stationStartArray)
            compWriter.WriteColumn(5, stationEndArray)

        End Using
    End Sub

    ''' <summary>
    ''' The lookup is built once after each invalidation. Features are visited in index order, so
    ''' each list is ascending.
    ''' </summary>
    Private Sub EnsureGroupLookupCached()
        If _groupLookup IsNot Nothing Then Return

        _groupLookup = New Dictionary(Of StructureGroupIdentifier, List(Of Integer))
        For i = 0 To FeatureCount() - 1
            Dim sgi = GetContainingGroupIdentifier(i)
            If _groupLookup.ContainsKey(sgi) Then
                _groupLookup(sgi).Add(i)
            Else
                Dim l As List(Of Integer) = New List(Of Integer)
                l.Add(i)
                _groupLookup(sgi) = l
            End If
        Next
    End Sub


    Private _groupLookup As Dictionary(Of StructureGroupIdentifier, List(Of Integer))

    ''' <summary>
    ''' Returns the cached list itself, not a copy. A group with no openings gets a new empty list
    ''' that is not stored.
    ''' </summary>
    Function FindAllElementsWithinGroup(sgi As StructureGroupIdentifier) As List(Of Integer) Implements IGroupedStructureElementLayer.FindAllElementsWithinGroup
        EnsureGroupLookupCached()
        Dim l As List(Of Integer) = Nothing
        _groupLookup.TryGetValue(sgi, l)
        If l Is Nothing Then l = New List(Of Integer)
        Return l
    End Function

    ''' <summary>
    ''' An opening has no width of its own; it reports its gate group's width, or NaN when there is
    ''' no gate group layer or no group matches its identifier.
    ''' </summary>
    Function GetWidth(fID As Integer) As Single Implements IPolylineStructureElementLayer.GetWidth, Structures.IStructurePolylineLayer.GetWidth
        Dim gateGroups = Geometry.GateGroups
        If gateGroups Is Nothing Then Return Single.NaN

        Dim sgi = GetContainingGroupIdentifier(fID)
        Dim groupIndex = FindMatchingGroup(gateGroups, sgi)
        If groupIndex = -1 Then Return Single.NaN
        Return gateGroups.GetWidth(groupIndex)
    End Function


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
        Return Structures.StructureElementLayerExtensions.AddNewElementByIndex(Me, parentIndex, elementName)
    End Function

    ''' <summary>
    ''' Every line is drawn by the user, so its ends are always used for the headwater/tailwater connectivity.
    ''' </summary>
    Public Function ShouldProcessGeospatialHwTwConnectivity(fID As Integer) As Boolean Implements Structures.IStructurePolylineLayer.ShouldProcessGeospatialHwTwConnectivity
        Return True
    End Function

    ''' <summary>
    ''' Group links resolve through Geometry.GateGroups, and UpdateAssociations below rewrites
    ''' stored group indices from fromGroupFID to toGroupFID through the shared helper.
    ''' </summary>
    Public Sub SetGroup(fid As Integer, groupFid As Integer) Implements Structures.IOpeningLayer.SetGroup
        Structures.StructureElementLayerExtensions.SetGroupByIndex(Me, Geometry.GateGroups, fid, groupFid)
    End Sub

    Public Function TryGetGroupIndex(fid As Integer) As Integer Implements Structures.IOpeningLayer.TryGetGroupIndex
        Return Structures.StructureElementLayerExtensions.TryGetGroupIndexByIdentifier(Me, Geometry.GateGroups, fid)
    End Function

    Public Function GetAssociatedGroupLayer() As Structures.IGroupLayer Implements Structures.IOpeningLayer.GetAssociatedGroupLayer
        Return Geometry.GateGroups
    End Function

    Public Sub UpdateAssociations(fromGroupFID As Integer, toGroupFID As Integer) Implements Structures.IOpeningLayer.UpdateAssociations
        Structures.StructureElementLayerExtensions.UpdateGroupIndices(Me, fromGroupFID, toGroupFID)
    End Sub
#End Region

End Class
