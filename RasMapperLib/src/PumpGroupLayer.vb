' Keeps a geometry's pump groups as a polygon layer whose shapes are recomputed from the pumps
' layer rather than drawn. Each group row holds its pump station index, name, bias flag, startup
' and shutdown times, width and efficiency curves. The scalar columns are managed columns read
' from and written to the Attributes dataset under the pump groups HDF group, while the curves sit
' in a separate plain column. Pumps refer to groups by group index, and groups refer to stations
' through the Pump Station ID column; changes on either side are passed along so those indices
' stay matched.
Option Strict On
Option Explicit On

Imports H5Assist
Imports OxyPlot
Imports ZeroFormatter
Imports System.Linq
Imports System.Windows.Forms
Imports RasMapperLib.EditLayers
Imports RasMapperLib.ExtensionMethods
Imports RasMapperLib.Structures

Public Class PumpGroupLayer
    Inherits DependentPolygonFeatureLayer
    Implements IGeometryLayer, IGroupLayer

    ''' <summary>
    ''' Feature table column keys that every getter and setter below goes through.
    ''' </summary>
    Class Cols
        Public Const PumpStationID As String = "Pump Station ID"
        Public Const PumpGroupName As String = "Name"
        Public Const BiasOn As String = "Bias On"
        Public Const StartupTime As String = "Startup Time"
        Public Const ShutdownTime As String = "Shutdown Time"
        Public Const Width As String = "Width"
        Public Const EfficiencyCurves As String = "Efficiency Curves"
    End Class

    Public Const HDFGroupName = "Geometry/Pump Stations/Pump Groups"

    Public Const sPumpGroups As String = "Pump Groups"

    Public Overrides Property SimpleFeatureTypeName As String = "Group"
    Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry
    Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean = True

    Public Overrides ReadOnly Property DefaultLayerName As String
        Get
            Return sPumpGroups
        End Get
    End Property

    Private ReadOnly Property HDF5LayerName As String Implements IGeometryLayer.HDFGroupName
        Get
            Return HDFGroupName
        End Get
    End Property

    Public Sub New(geometry As RASGeometry)
        MyBase.New(PumpGroupLayer.sPumpGroups, geometry.SourceFilename)
        _Geometry = geometry
    End Sub

    Protected Overrides Sub LoadDefaultAttributeColumns()

        MyBase.LoadDefaultAttributeColumns()

        ' Managed columns are shown grayed out; efficiency curves use FreeRange and a plain
        ' attribute column, so ReadManagedColumns and WriteManagedColumns do not cover them.
        Dim state As DataColumnViewState = DataColumnViewState.GrayedOut

        AddManagedAttributeColumn(Cols.PumpStationID, Cols.PumpStationID, GetType(Integer), Nothing, state, False)
        AddManagedAttributeColumn(Cols.PumpGroupName, Cols.PumpGroupName, GetType(String), Nothing, state, False)
        AddManagedAttributeColumn(Cols.BiasOn, Cols.BiasOn, GetType(Boolean), Nothing, state, False)
        AddManagedAttributeColumn(Cols.StartupTime, "Start Up Time", GetType(Single), Nothing, state, False)
        AddManagedAttributeColumn(Cols.ShutdownTime, "Shut Down Time", GetType(Single), Nothing, state, False)
        AddManagedAttributeColumn(Cols.Width, Cols.Width, GetType(Single), Nothing, state, False)
        AddAttributeColumn(Cols.EfficiencyCurves, GetType(Point2DCollection), Nothing, DataColumnViewState.FreeRange)
    End Sub

    Protected Sub HDFLoadFeatureTable(hr As H5Reader)

        If hr.ExistsAsGroup(PumpGroupLayer.HDFGroupName) Then
            Dim AttrPath As String = PumpGroupLayer.HDFGroupName & "/Attributes"
            If hr.ExistsAsDataset(AttrPath) Then
                Dim dims = hr.GetDatasetDimensions(AttrPath)
                ' Pads the layer with null polygons until there is one feature per attribute row:
                ' with 5 rows and 2 features the loop runs for s = 0 to 2 and adds 3, while with
                ' as many features as rows or more it adds none.
                For s = 0 To CInt(dims(0)) - 1 - FeatureCount()
                    AddFeature(RasMapperLib.Polygon.NullPolygon())
                Next
                ReadManagedColumns(hr, AttrPath)

                ' The curves come back as one collection per group and are assigned by position,
                ' so curve i goes to group i, each wrapped in a new Point2DCollection.
                Dim effCurves = HDF5Storage.ReadPointCollection(hr, "Geometry/Pump Stations/Pump Groups/Efficiency Curves")
                For i = 0 To effCurves.Count - 1
                    SetEfficiencyCurves(i, New Point2DCollection(effCurves(i)))
                Next
            End If
        End If

    End Sub

    Private Sub IGeometryLayer_HDFLoadFeatureTable(hr As H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
        HDFLoadFeatureTable(hr)
    End Sub

    Protected Sub HDFSaveFeatureTable(hw As H5Writer)

        ' With no groups the whole HDF group is deleted, so an emptied layer leaves no old
        ' Attributes dataset in the file.
        If FeatureCount() = 0 Then
            hw.Delete(PumpGroupLayer.HDFGroupName)
            Exit Sub
        End If

        hw.CreateGroup(PumpGroupLayer.HDFGroupName)

        WriteManagedColumns(hw, "Geometry/Pump Stations/Pump Groups/Attributes")
    End Sub

    Private Sub IGeometryLayer_HDFSaveFeatureTable(hw As H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
        HDFSaveFeatureTable(hw)
    End Sub

    Protected Overrides Sub OnFeatureChanged(args As FeatureChangedEventArgs)
        MyBase.OnFeatureChanged(args)

        ' Old-to-new index pairs for the groups after the change, computed against the current
        ' count; each pair goes to the pumps layer so its group references can be moved from the
        ' old index to the new one.
        Dim fidCountMap = args.GetOldNewIndexMap(FeatureCount())

        For Each pair In fidCountMap
            Geometry.Pumps.UpdateAssociations(pair.Item1, pair.Item2)
        Next
    End Sub

#Region "Grouped Layer Members"

    Protected Overrides Function GetColumnDependecies() As List(Of String)
        Return New List(Of String)({"Width"})
    End Function

    Protected Overrides Function GetLayerDependencies() As List(Of FeatureLayer)
        Return New List(Of FeatureLayer)(New FeatureLayer() {Geometry.Pumps})
    End Function

    Protected Overrides Function RecomputePolygon(fid As Integer) As Polygon
        ' The group polygon is built by the shared structure helper from this group's members in
        ' the pumps layer.
        Return Structures.StructureElementLayerExtensions.RecomputeGroupPolygon(Me, Geometry.Pumps, fid)
    End Function

    Protected Overrides Function GetFIDsFromDependentFeatureChanged(flyr As FeatureLayer, e As FeatureChangedEventArgs) As List(Of Integer)
        ' GetLayerDependencies lists only the pumps layer, so a report from any other layer is
        ' rejected.
        If TypeOf flyr IsNot PumpLayer Then
            Throw New ArgumentException("The wrong grouped layer is reporting to this group, expected a PumpLayer, but got a " & flyr.GetType.ToString)
        End If

        Dim dependentLayer = CType(flyr, PumpLayer)
        Dim changedGroupIDs As New List(Of Integer)
        ' Each changed pump contributes its group index; negative or too-large indices are
        ' dropped. Two pumps of one group add that group twice, so the returned list can hold
        ' duplicates.
        For Each fid In e.FeatureIndicesChanged
            Dim groupid As Integer = dependentLayer.GetPumpGroupID(fid)
            If groupid >= 0 AndAlso groupid < FeatureCount() Then
                changedGroupIDs.Add(groupid)
            End If
        Next
        Return changedGroupIDs
    End Function

    Public Overrides Function GetFeatureName(fid As Integer) As String
        Return GetGroupName(fid)
    End Function

    Public Overrides Sub SetFeatureName(fid As Integer, newName As String)
        SetGroupName(fid, newName)
    End Sub

#End Region

#Region "IGroupLayer"

    ''' <summary>
    ''' Adds a new group of xsNumbers to the associated StructureLayerBase.
    ''' </summary>
    ''' <param name="parentStructureIndex">The index of the parent structure</param>
    ''' <param name="groupName">The name of the group</param>
    ''' <returns>the index of the new group layer (usually the last one in the list)</returns>
    Public Function AddNewGroup(parentStructureIndex As Integer, Optional groupName As String = "") As Integer Implements IGroupLayer.AddNewGroup
        ' Creation is delegated to the shared IGroupLayer helper, typed to this layer.
        Return IGroupLayerExtensions.AddNewGroup(Of PumpGroupLayer)(Me, parentStructureIndex, groupName)
    End Function

    ''' <summary>
    ''' Sets the structure index that this hydraulic structure is associated with.
    ''' </summary>
    ''' <param name="fid">The index of this hydraulic structure's feature in a StructureBaseLayer</param>
    ''' <param name="parentStructureIndex">The index of the parent structure in it's StructureBaseLayer list that this hydraulic structure is associated with.</param>
    Public Sub SetAssociatedStructure(fid As Integer, parentStructureIndex As Integer) Implements IGroupLayer.SetAssociatedStructure
        Me.SetActualStructureIndex(fid, parentStructureIndex)
    End Sub

    Public Sub UpdateAssociations(fromStructureFID As Integer, toStructureFID As Integer) Implements IGroupLayer.UpdateAssociations
        ' A from index of -1 is skipped, because groups with no station read as -1 in
        ' TryGetStructureIndex and would otherwise all be moved onto toStructureFID. Otherwise
        ' every group on the from station moves to the to station, e.g. all groups on station 3
        ' become station 2 when that station is renumbered.
        If fromStructureFID = -1 Then Return
        For fid = 0 To FeatureCount() - 1
            If TryGetStructureIndex(fid) = fromStructureFID Then
                Me.SetActualStructureIndex(fid, toStructureFID)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Safe to call, returns -1 if no structure is associated. 
    ''' </summary>
    ''' <param name="fid"></param>
    ''' <returns></returns>
    Public Function TryGetStructureIndex(fid As Integer) As Integer Implements IGroupLayer.TryGetStructureIndex
        Return FeatureTable().GetInteger(fid, PumpGroupLayer.Cols.PumpStationID, -1) '-1 is the null value for integer columns because actual in practice this will throw an error because no hydraulic structure assigned yet
    End Function

    Private Sub SetActualStructureIndex(fid As Integer, idx As Integer) Implements IGroupLayer.SetActualStructureIndex
        ' Writes the same column that TryGetStructureIndex, GetPumpStationID and SetPumpStationID
        ' use.
        FeatureRow(fid)(PumpGroupLayer.Cols.PumpStationID) = idx
    End Sub

    Public Function GetAssociatedStructureLayer() As IStructureLayer Implements IGroupLayer.GetAssociatedStructureLayer
        Return Geometry.PumpStations
    End Function

#End Region

#Region "Getters and Setters"

    Public Function GetGroupName(fid As Integer) As String
        Return FeatureTable().GetString(fid, PumpGroupLayer.Cols.PumpGroupName, "")
    End Function

    Public Sub SetGroupName(fID As Integer, name As String)
        FeatureRow(fID)(PumpGroupLayer.Cols.PumpGroupName) = name
    End Sub

    Public Function GetWidth(fID As Integer) As Single Implements IGroupLayer.GetWidth
        ' An unset width reads as NaN rather than 0, so comparisons against it are false until a
        ' width is stored.
        Return FeatureTable().GetSingle(fID, Cols.Width, Single.NaN)
    End Function

    Public Sub SetWidth(fID As Integer, width As Single) Implements IGroupLayer.SetWidth
        FeatureRow(fID)(Cols.Width) = width
    End Sub

    Public Function GetPumpStationID(fid As Integer) As Integer
        ' Reads the same column as TryGetStructureIndex but with 0 as the default, so an
        ' unassigned group reads as station 0 here and as -1 there.
        Return FeatureTable().GetInteger(fid, Cols.PumpStationID, 0)
    End Function

    Public Sub SetPumpStationID(fid As Integer, id As Integer)
        FeatureRow(fid)(Cols.PumpStationID) = id
    End Sub

    Public Function GetEfficiencyCurves(fid As Integer) As Point2DCollection

        Dim value As Object = FeatureRow(fid)(Cols.EfficiencyCurves)

        ' Returns Nothing for an empty cell, and also, through TryCast, when the cell holds
        ' something other than a Point2DCollection.
        If value Is Nothing OrElse IsDBNull(value) Then
            Return Nothing
        Else
            Return TryCast(value, Point2DCollection)
        End If
    End Function

    Public Sub SetEfficiencyCurves(fid As Integer, curve As Point2DCollection)
        ' The collection object itself is stored in the row; HDFLoadFeatureTable fills this column
        ' through this setter.
        FeatureRow(fid)(Cols.EfficiencyCurves) = curve
    End Sub

#End Region

End Class
