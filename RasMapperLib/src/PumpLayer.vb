' Holds the pumps of pump stations as polylines, one row per pump, each tied to a pump group
' through its "Pump Group ID" column; the group in turn resolves to a pump station. Lines and
' managed attribute columns are loaded from and saved to the geometry HDF file under the pump
' group path. EnsureConnectivity asks the pump station layer to work out the inlet and outlet mesh
' cells under each pump and then writes those cell lists back to the same file. The hidden
' default-centerline flag is cleared when a feature is saved, which decides whether headwater and
' tailwater connectivity is processed for that pump.
Imports System.ComponentModel
Imports MeshFV2D
Imports RasMapperLib.EditLayers
Imports RasMapperLib.Structures
Imports Utility.Geometry

Public Class PumpLayer
    Inherits PolylineFeatureLayer
    Implements IGeometryLayer, IOpeningLayer

    Public Overrides Property SimpleFeatureTypeName As String = "Pump"
    Public Const HDFGroupName As String = "Geometry/Pump Stations/Pump Groups/Pumps"
    Public Const sPumps As String = "Pumps"


    ''' <summary>
    ''' Column keys for the feature table; the same strings are also the display names passed in
    ''' LoadDefaultAttributeColumns.
    ''' </summary>
    Public Class Cols
        Public Const PumpGroupID As String = "Pump Group ID"
        Public Const PumpName As String = "Name"
        Public Const WSOn As String = "WS On"
        Public Const WSOff As String = "WS Off"
        Public Const PointCount As String = "Point Count"
        Public Const EntryCells As String = "Entry Cells"
        Public Const ExitCells As String = "Exit Cells"
        Public Const IsDefaultCenterline As String = "Default Centerline"
    End Class

    Private _Geometry As RASGeometry
    Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry
        Get
            Return _Geometry
        End Get
    End Property

    Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean = True

    Public Overrides ReadOnly Property RefreshOnNodeSelection As Boolean = True

    Public Sub New(geometry As RASGeometry)
        MyBase.New(sPumps, geometry.SourceFilename)
        _Geometry = geometry
    End Sub

#Region " Overrides and Attribute Handling "
    Public Overrides ReadOnly Property CanRename As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overrides ReadOnly Property DefaultLayerName As String
        Get
            Return sPumps
        End Get
    End Property
    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()
        Dim state As DataColumnViewState = DataColumnViewState.GrayedOut
        ' These columns are added grayed out, so they are shown but not edited in the table view;
        ' the default-centerline flag is kept invisible.
        AddManagedAttributeColumn(Cols.PumpGroupID, Cols.PumpGroupID, GetType(Integer),, state)
        AddManagedAttributeColumn(Cols.PumpName, Cols.PumpName, GetType(String),, state)
        AddManagedAttributeColumn(Cols.WSOn, Cols.WSOn, GetType(Single),, state)
        AddManagedAttributeColumn(Cols.WSOff, Cols.WSOff, GetType(Single),, state)
        Me.InitializeCommonStructurePolylineColumns()
        AddManagedAttributeColumn(Cols.IsDefaultCenterline, Cols.IsDefaultCenterline, GetType(Boolean),, DataColumnViewState.Invisible)
        ' Written out only, not read back: on each write the value is computed from the pump's
        ' group index through the pump group layer, giving -1 when the group is unset.
        Me.AddManagedWriteOnlyAttributeColumn(Of Integer)("Pump Station ID", Function(fid As Integer) Me.Geometry.PumpGroups.TryGetStructureIndex(TryGetGroupIndex(fid)))
    End Sub
#End Region

#Region " IO "
    Private Const HDFAttributesDatasetName As String = HDFGroupName & "/Attributes"
    Private Const HDFCenterlineDatasetName As String = HDFGroupName & "/Centerline"

    Private ReadOnly Property IGeometryLayer_HDFGroupName As String Implements IGeometryLayer.HDFGroupName
        Get
            Return HDFGroupName
        End Get
    End Property

    ''' <summary>
    ''' Subclasses should implement this function to pull data from the HDF file into the table
    ''' </summary>
    ''' <param name="hr"></param>
    Public Sub HDFLoadFeatureTable(hr As H5Assist.H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable

        If hr.ExistsAsGroup(HDFGroupName) Then
            ' If the group exists but has no attributes dataset, no lines are read either. The
            ' lines are read first so the rows exist before the managed columns fill them.
            If Not hr.ExistsAsDataset(HDFAttributesDatasetName) Then Return
            HDF5Storage.ReadPolyFeatures(Me, hr, HDFCenterlineDatasetName, False, False)
            Me.ReadManagedColumns(hr, HDFAttributesDatasetName)
        End If

    End Sub

    ''' <summary>
    ''' Subclasses should implement this function to put the table data in the HDF file.
    ''' </summary>
    ''' <param name="hw"></param>
    Public Sub HDFSaveFeatureTable(hw As H5Assist.H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable

        ' With no pumps the whole HDF group is deleted, so no pumps from an earlier save are left
        ' in the file.
        If Me.FeatureCount = 0 Then
            hw.Delete(HDFGroupName)
            Return
        Else
            hw.CreateGroup(HDFGroupName)
        End If

        HDF5Storage.WritePolylineFeatures(Me, hw, HDFCenterlineDatasetName)
        Me.WriteManagedColumns(hw, HDFAttributesDatasetName)

    End Sub

    ''' <summary>
    ''' Derived classes can implement if they want to do some final work on the feature 'feat' before it is saved
    ''' </summary>
    ''' <param name="feat"></param>
    Public Overrides Sub BeforeFeatureSave(fid As Integer, feat As IEditableFeature)
        ' Any line saved through an edit stops counting as the default centerline, which makes
        ' ShouldProcessGeospatialHwTwConnectivity return True for it.
        Me.SetIsDefaultCenterline(fid, False)
    End Sub
#End Region

#Region " Plotting "
    ''' <summary>
    ''' "Plot Width" is added to both the static and the default option lists; PlotFeatures looks it
    ''' up by that exact name.
    ''' </summary>
    Public Overrides Function GetStaticPlotOptions() As System.Collections.Generic.List(Of PlotOption)
        Dim plotOptions As List(Of PlotOption) = MyBase.GetStaticPlotOptions
        plotOptions.Add(New PlotOption("Plot Width", "", False))
        Return plotOptions
    End Function
    Public Overrides Function GetDefaultPlotOptions() As System.Collections.Generic.List(Of PlotOption)
        Dim plotOptions As List(Of PlotOption) = MyBase.GetDefaultPlotOptions
        plotOptions.Add(New PlotOption("Plot Width", "", False))
        Return plotOptions
    End Function
#End Region

#Region "Geometry Processing/Analysis"

    Public Function EnsureConnectivity(Optional prog As Global.Utility.Progress.ProgressReporter = Nothing) As Boolean
        prog = If(prog, Global.Utility.Progress.ProgressReporter.None)
        ' This overload opens its own writer on the layer's source file and disposes it when done;
        ' use the other overload when a writer is already open.
        Using hw As New H5Assist.H5Writer(Me.SourceFilename)
            Return EnsureConnectivity(hw, prog)
        End Using
    End Function
    Public Function EnsureConnectivity(hw As H5Assist.H5Writer, Optional prog As Global.Utility.Progress.ProgressReporter = Nothing) As Boolean
        prog = If(prog, Global.Utility.Progress.ProgressReporter.None)
        ' The suppressor stays in place for the connectivity pass and both writes, and is released
        ' at End Using.
        Using tReload = New FeatureTableReloadSuppressor(Me)
            ' On failure nothing is written to the file, but the station layer has already stored
            ' the cell lists it could build on the pumps.
            If Not Me.Geometry.PumpStations.ComputeSetConnectivity(Me, prog) Then
                Return False
            End If
            ' Inlet cells come from the upstream cell lists and outlet cells from the downstream
            ' ones, both filled by ComputeSetConnectivity.
            Me.WriteCellsConnectivity(hw, "Geometry/Pump Stations/Pump Groups/Pumps/Inlet Cells", "Pump Station ID", "Pump Group ID", "Pump ID", Function(fID As Integer) Me.GetUSCellList(fID))
            Me.WriteCellsConnectivity(hw, "Geometry/Pump Stations/Pump Groups/Pumps/Outlet Cells", "Pump Station ID", "Pump Group ID", "Pump ID", Function(fID As Integer) Me.GetDSCellList(fID))
        End Using
        Return True
    End Function
#End Region

#Region " Editing "
    Public Overrides Function GetFeatureEditor() As FeatureEditor
        Return New PumpFeatureEditor(Me)
    End Function

    Public Function ShouldProcessGeospatialHwTwConnectivity(fID As Integer) As Boolean Implements IStructurePolylineLayer.ShouldProcessGeospatialHwTwConnectivity
        ' True for a line under edit, or for a saved line that is not the default centerline.
        Return TypeOf Me.Feature(fID) Is PolylineEditable OrElse Not Me.GetIsDefaultCenterline(fID)
    End Function
#End Region

#Region " Associations "
    Public Overloads Function TryGetStructureIndex(fid As Integer) As Integer Implements Structures.IStructureElementLayer.TryGetStructureIndex
        Dim groupIndex As Integer = Me.TryGetGroupIndex(fid)
        ' Returns -1 when the pump has no group, or when its group index is not below the group
        ' layer's filtered feature count. For example, group 4 with 4 filtered groups gives -1.
        If groupIndex = -1 OrElse groupIndex >= CType(Me.GetAssociatedGroupLayer, FeatureLayer).FilteredFeatureCount Then
            Return -1
        Else
            Return Me.GetAssociatedGroupLayer.TryGetStructureIndex(groupIndex)
        End If
    End Function

    Public Function TryGetGroupIndex(fid As Integer) As Integer Implements IOpeningLayer.TryGetGroupIndex
        ' A blank group cell reads as -1, which the association methods treat as having no group.
        Return Me.FeatureTable.GetInteger(fid, Cols.PumpGroupID, -1)
    End Function
    Public Sub SetGroup(fid As Integer, groupFid As Integer) Implements IOpeningLayer.SetGroup
        Me.FeatureRow(fid)(Cols.PumpGroupID) = groupFid
    End Sub

    Public Function GetAssociatedGroupLayer() As IGroupLayer Implements IOpeningLayer.GetAssociatedGroupLayer
        Return Me.Geometry.PumpGroups
    End Function

    ''' <summary>
    ''' For dealing with the group association on delete
    ''' </summary>
    Public Sub UpdateAssociations(fromGroupFID As Integer, toGroupFID As Integer) Implements IOpeningLayer.UpdateAssociations
        If fromGroupFID = -1 Then Return
        For fid As Integer = 0 To Me.FeatureCount - 1
            If Me.TryGetGroupIndex(fid) = fromGroupFID Then
                Me.SetGroup(fid, toGroupFID)
            End If
        Next
    End Sub
#End Region

#Region " IStructurePolylineLayer "
    ''' <summary>
    ''' Adds a pump without a line to the pump group at parentIndex, named elementName or, when that
    ''' is empty, a name unique within the group's pump station. Returns the new pump's index.
    ''' </summary>
    Public Function AddNewElement(parentIndex As Integer, Optional elementName As String = "") As Integer Implements IStructurePolylineLayer.AddNewElement
        ' The new feature is appended, so its index equals the count before the add; with 5 pumps
        ' the new fid is 5.
        Dim fid As Integer = FeatureCount()
        AddFeature(Nothing)
        ' The group must be set before naming, because the unique name is scoped to the station
        ' found through that group.
        SetGroup(fid, parentIndex)
        If String.IsNullOrEmpty(elementName) Then elementName = Me.GetUniqueNameWithinStructure(TryGetStructureIndex(fid))
        SetFeatureName(fid, elementName)
        Return fid
    End Function
    Private Function GetWidth(fID As Integer) As Single Implements IStructurePolylineLayer.GetWidth
        Return Me.GetWidthFromGroup(fID)
    End Function
    Public Function GetAssociatedStructureLayer() As IStructureLayer Implements Structures.IStructureElementLayer.GetAssociatedStructureLayer
        Return Me.Geometry.PumpStations
    End Function
#End Region


    Friend Overrides Sub PlotFeatures(plot As Plot, g As IGraphics)
        ' When "Plot Width" is selected, the pump group widths are drawn first and the pump lines
        ' are drawn over them.
        If Me.SelectedPlotOptions.Contains(Me.AvailablePlotOptions.Where(Function(plotOption) plotOption.Name = "Plot Width").First()) Then
            Me.Geometry.PumpGroups.PlotFeatures(plot, g)
        End If
        MyBase.PlotFeatures(plot, g)
    End Sub

    Public Overrides Function GetFeatureName(fid As Integer) As String
        Return Me.GetPumpName(fid)
    End Function
    Public Function GetPumpName(fid As Integer) As String
        Return Me.FeatureTable.GetString(fid, Cols.PumpName, "")
    End Function
    Public Sub SetPumpName(fID As Integer, name As String)
        Me.FeatureRow(fID)(Cols.PumpName) = name
    End Sub
    Public Overrides Sub SetFeatureName(fid As Integer, newName As String)
        Me.SetPumpName(fid, newName)
    End Sub
    Public Function GetPumpGroupID(fid As Integer) As Integer
        ' Unlike TryGetGroupIndex, a blank cell here reads as 0, not -1.
        Return Me.FeatureTable.GetInteger(fid, Cols.PumpGroupID, 0)
    End Function
    Public Function GetIsDefaultCenterline(fid As Integer) As Boolean
        Return Me.FeatureTable.GetBoolean(fid, Cols.IsDefaultCenterline)
    End Function
    Public Sub SetIsDefaultCenterline(fid As Integer, value As Boolean)
        Me.FeatureRow(fid)(Cols.IsDefaultCenterline) = value
    End Sub

End Class
