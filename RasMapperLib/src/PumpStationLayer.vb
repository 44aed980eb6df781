' Holds pump stations as point features, with grayed-out columns that record each station's inlet,
' outlet and reference connections by river, reach, river station and storage or 2D area name.
' Points and attributes are read from and written to the geometry HDF file under the pump stations
' group. ComputeSetConnectivity is called by the pump layer: for each pump it finds the 2D meshes
' named in its station's inlet and outlet columns and stores the cells under the pump's upstream
' and downstream segments. When stations are renumbered, the pump groups are remapped to follow
' them, and results are read back by station name.
Imports System.ComponentModel
Imports System.Windows.Forms
Imports MeshFV2D
Imports RasMapperLib.Structures
Imports Utility.Extensions
Imports Utility.Geometry

Public Class PumpStationLayer
    Inherits PointFeatureLayer
    Implements IGeometryLayer, IStructureLayer

    Public Overrides Property SimpleFeatureTypeName As String = "Pump Station"
    Public Const HDFGroupName As String = "Geometry/Pump Stations"
    Public Const HDFFeatureDatasetName As String = HDFGroupName & "/Points"
    Public Const sPumpStations As String = "Pump Stations"

    Public Class Cols
        Public Const FromRiver As String = "Inlet River"
        Public Const FromReach As String = "Inlet Reach"
        Public Const FromRS As String = "Inlet RS"
        Public Const FromRSDist As String = "Inlet RS Dist."
        Public Const FromSA2D As String = "Inlet SA/2D"
        Public Const ToRiver As String = "Outlet River"
        Public Const ToReach As String = "Outlet Reach"
        Public Const ToRS As String = "Outlet RS"
        Public Const ToRSDist As String = "Outlet RS Dist."
        Public Const ToSA2D As String = "Outlet SA/2D"
        Public Const RefRiver As String = "Ref. River"
        Public Const RefReach As String = "Ref. Reach"
        Public Const RefRS As String = "Ref. RS"
        Public Const RefRSDist As String = "Ref. RS Dist."
        Public Const RefSA2D As String = "Ref. SA/2D"
        Public Const RefPoint As String = "Ref. Point"
        Public Const HighestPumpLineEl As String = "Highest Pump Line Elevation"
    End Class

    Private _Geometry As RASGeometry
    Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry
        Get
            Return _Geometry
        End Get
    End Property

    Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean = True

    Public Sub New(geometry As RASGeometry)
        MyBase.New(sPumpStations, geometry.SourceFilename)
        _Geometry = geometry
    End Sub

#Region " Overrides and Attribute Handling "
    ''' <summary>
    ''' Station names must be unique, since the structure identifier and every results path below
    ''' are built from the feature name.
    ''' </summary>
    Public Overrides Property FeaturesRequireUniqueNames As Boolean = True

    Public Overrides ReadOnly Property DefaultLayerName As String
        Get
            Return sPumpStations
        End Get
    End Property
    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()

        ' Only the name is freely editable; the connection columns below are grayed out and
        ' grouped under "Connection Info".
        AddManagedAttributeColumn("Name", "Name", GetType(String), Nothing, DataColumnViewState.FreeRange)

        Dim connCategory As New DataColumnGroup("Connection Info", True)
        Dim state As DataColumnViewState = DataColumnViewState.GrayedOut
        AddManagedAttributeColumn(Cols.FromRiver, "Inlet River", GetType(String), connCategory, state)
        AddManagedAttributeColumn(Cols.FromReach, "Inlet Reach", GetType(String), connCategory, state)
        AddManagedAttributeColumn(Cols.FromRS, "Inlet RS", GetType(String), connCategory, state)
        AddManagedAttributeColumn(Cols.FromRSDist, "Inlet RS Distance", GetType(Single), connCategory, state)
        AddManagedAttributeColumn(Cols.FromSA2D, "Inlet SA/2D", GetType(String), connCategory, state)
        AddManagedAttributeColumn(Cols.ToRiver, "Outlet River", GetType(String), connCategory, state)
        AddManagedAttributeColumn(Cols.ToReach, "Outlet Reach", GetType(String), connCategory, state)
        AddManagedAttributeColumn(Cols.ToRS, "Outlet RS", GetType(String), connCategory, state)
        AddManagedAttributeColumn(Cols.ToRSDist, "Outlet RS Distance", GetType(Single), connCategory, state)
        AddManagedAttributeColumn(Cols.ToSA2D, "Outlet SA/2D", GetType(String), connCategory, state)
        AddManagedAttributeColumn(Cols.RefRiver, "Reference River", GetType(String), connCategory, state)
        AddManagedAttributeColumn(Cols.RefReach, "Reference Reach", GetType(String), connCategory, state)
        AddManagedAttributeColumn(Cols.RefRS, "Reference RS", GetType(String), connCategory, state)
        AddManagedAttributeColumn(Cols.RefRSDist, "Reference RS Distance", GetType(Single), connCategory, state)
        AddManagedAttributeColumn(Cols.RefSA2D, "Reference SA/2D", GetType(String), connCategory, state)
        AddManagedAttributeColumn(Cols.RefPoint, "Reference Point", GetType(String), connCategory, state)
        AddManagedAttributeColumn(Cols.HighestPumpLineEl, Cols.HighestPumpLineEl, GetType(Single), connCategory, state)
    End Sub
#End Region

#Region " IO "
    Private Const HDFAttributesDatasetName As String = HDFGroupName & "/Attributes"

    Private ReadOnly Property IGeometryLayer_HDFGroupName As String Implements IGeometryLayer.HDFGroupName
        Get
            Return HDFGroupName
        End Get
    End Property

    ''' <summary>
    ''' Subclasses should implement this function to pull data from the HDF file into the table
    ''' </summary>
    ''' <param name="hr"></param>
    Protected Sub HDFLoadFeatureTable(hr As H5Assist.H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable

        If hr.ExistsAsGroup(HDFGroupName) Then
            ' The points are read even when the attributes dataset is missing; the rows then keep
            ' the default column values.
            HDF5Storage.ReadPointFeatures(Me, hr, HDFFeatureDatasetName)
            If Not hr.ExistsAsDataset(HDFAttributesDatasetName) Then
                Return
            End If
            Me.ReadManagedColumns(hr, HDFAttributesDatasetName)
        End If

    End Sub


    ''' <summary>
    ''' Derived classes should implement this function to put the table data in the HDF file.
    ''' </summary>
    ''' <param name="hw"></param>
    Protected Sub HDFSaveFeatureTable(hw As H5Assist.H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable

        ' Deleting the group when there are no stations leaves nothing stale in the file.
        If Me.FeatureCount = 0 Then
            hw.Delete(HDFGroupName)
            Return
        End If

        hw.CreateGroup(HDFGroupName)

        HDF5Storage.WritePointFeatures(Me, hw, HDFFeatureDatasetName)
        Me.WriteManagedColumns(hw, HDFAttributesDatasetName)

    End Sub
#End Region

#Region " Commands "
    Protected Overrides Sub OnFeatureRightClicked(fid As Integer, hitPt As PointM, cms As System.Windows.Forms.ContextMenuStrip)
        MyBase.OnFeatureRightClicked(fid, hitPt, cms)

        ' The results menu is added only for a results file with unsteady hydraulics, and it is
        ' inserted at the position of the menu's title item.
        If Me.Geometry.IsResultFile Then
            Dim res As RASResults = Me.Geometry.Results
            Dim ts As New ToolStripMenuItem("  Results Time Series", My.Resources.PlotHydrograph_16)
            If res.UnsteadyHydraulics Then
                ts.DropDownItems.Add("Hydrographs", Nothing, Sub(ob As Object, ev As EventArgs) SharedData.RasMapper.PlotHydrograph(res, Me, fid))
                Dim iTitle As Integer = Me.GetCMSTitleIndex(fid, cms)
                cms.Items.Insert(iTitle, ts)
            End If
        End If

    End Sub

    Protected Overrides Sub OnFeatureChanged(args As FeatureChangedEventArgs)
        MyBase.OnFeatureChanged(args)
        ' Each pair maps a station's old index to its new one after the change; the pump groups
        ' are re-pointed pair by pair so they keep following their station.
        Dim mapList = args.GetOldNewIndexMap(Me.FeatureCount)
        For Each t In mapList
            Me.Geometry.PumpGroups.UpdateAssociations(t.Item1, t.Item2)
        Next
    End Sub
#End Region

#Region " Editing "
    Public Overrides Function GetFeatureEditor() As EditLayers.FeatureEditor
        Return New EditLayers.PumpStationFeatureEditor(Me)
    End Function
#End Region

#Region " IStructureLayer "
    ''' <summary>The pump station's results variables (base output); Nothing without results.</summary>
    Public Function ReadPS(fid As Integer) As List(Of TimeSeriesVariable)
        If Me.Geometry.Results Is Nothing Then Return Nothing
        ' Returns Nothing when the geometry has no results; otherwise it reads the base output
        ' variables stored under this station's name.
        Return ReadVariableUnitDataset(Me.Geometry.Results.SourceFilename, RasMapperLib.Names.ResultsDatasets.Unsteady.TimeSeriesOutput.PumpStations.StructureVariables(Me.GetFeatureName(fid)))
    End Function

    Public Function ReadPS_DSSHydrograph(fid As Integer) As List(Of TimeSeriesVariable)
        If Me.Geometry.Results Is Nothing Then Return Nothing

        ' The DSS hydrograph path is the base output path with "Base Output" replaced, so it
        ' relies on that text appearing in the base path.
        Dim varName As String = RasMapperLib.Names.ResultsDatasets.Unsteady.TimeSeriesOutput.PumpStations.StructureVariables(Me.GetFeatureName(fid)).Replace("Base Output", "DSS Hydrograph Output")
        Return ReadVariableUnitDataset(Me.Geometry.Results.SourceFilename, varName)

    End Function
    Public Function ReadPS_DSSProfile(fid As Integer) As List(Of TimeSeriesVariable)
        If Me.Geometry.Results Is Nothing Then Return Nothing

        Dim varName As String = RasMapperLib.Names.ResultsDatasets.Unsteady.TimeSeriesOutput.PumpStations.StructureVariables(Me.GetFeatureName(fid)).Replace("Base Output", "DSS Profile Output")
        Return ReadVariableUnitDataset(Me.Geometry.Results.SourceFilename, varName)

    End Function
    Public Function ReadPSHighElev_DSSHydrograph(fid As Integer) As Single
        Dim highElevPL As Single = Single.NaN
        ' With no results this returns 0, but with results and a missing group or attribute it
        ' returns NaN.
        If Me.Geometry.Results Is Nothing Then Return 0

        Dim grName As String = RasMapperLib.Names.ResultsDatasets.Unsteady.TimeSeriesOutput.PumpStations.GroupName(Me.GetFeatureName(fid)).Replace("Base Output", "DSS Hydrograph Output")
        Using hr = Me.Geometry.Results.OpenH5Reader
            If hr.ExistsAsGroup(grName) AndAlso hr.ExistsAsAttribute(grName, "Highest Elev Pump Line") Then
                hr.ReadAttributeScalar(grName, "Highest Elev Pump Line", highElevPL)
            End If
        End Using

        Return highElevPL
    End Function
    Public Function ReadPSHighElev_DSSProfile(fid As Integer) As Single
        Dim highElevPL As Single = Single.NaN
        If Me.Geometry.Results Is Nothing Then Return 0

        ' The same lookup as the hydrograph version, but under the DSS profile output group.
        Dim grName As String = RasMapperLib.Names.ResultsDatasets.Unsteady.TimeSeriesOutput.PumpStations.GroupName(Me.GetFeatureName(fid)).Replace("Base Output", "DSS Profile Output")
        Using hr = Me.Geometry.Results.OpenH5Reader
            If hr.ExistsAsGroup(grName) AndAlso hr.ExistsAsAttribute(grName, "Highest Elev Pump Line") Then
                hr.ReadAttributeScalar(grName, "Highest Elev Pump Line", highElevPL)
            End If
        End Using

        Return highElevPL
    End Function
    Public Function GetStructureIdentifier(fID As Integer) As StructureIdentifier Implements IStructureLayer.GetStructureIdentifier
        Return StructureIdentifier.FromPumpStationName(Me.GetFeatureName(fID))
    End Function

    ''' <summary>
    ''' Goes through every pump and skips any whose station resolves to -1, leaving its cell lists
    ''' unchanged. For a side with no mesh, the list is stored as Nothing. It keeps going after
    ''' errors so every problem is reported, and returns False if any pump failed.
    ''' </summary>
    Public Function ComputeSetConnectivity(pumps As PumpLayer, Optional prog As Global.Utility.Progress.ProgressReporter = Nothing) As Boolean
        prog = If(prog, Global.Utility.Progress.ProgressReporter.None)
        Dim bError As Boolean = False
        For fid As Integer = 0 To pumps.FeatureCount - 1
            Dim fidStation As Integer = pumps.TryGetStructureIndex(fid)
            If fidStation <> -1 Then
                Dim meshU As MeshFV2D = Me.GetInletMesh(fidStation)
                Dim meshD As MeshFV2D = Me.GetOutletMesh(fidStation)
                Dim usCells As List(Of MeshFV2D.ProfileCellRange) = Nothing
                If meshU IsNot Nothing Then
                    Dim segU As SegmentM = pumps.GetUSSegment(fid)
                    ' A null segment comes from a bad polyline or width; the error is reported and
                    ' that side's list stays Nothing.
                    If segU.IsNull Then
                        prog.ReportError("Error generating upstream segment for pump " & pumps.GetFeatureName(fid).InDoubleQuotes & ". Invalid polyline or width.")
                        bError = True
                    Else
                        usCells = meshU.CellsUnderSegment(segU)
                        ' The cell ranges must cover the whole segment within 0.001. For example,
                        ' a 10.0 segment with ranges of 6.0 and 3.5 covers 9.5, which is off by
                        ' 0.5, so an error is reported.
                        If Math.Abs(usCells.Sum(Function(range) range.StationEnd - range.StationStart) - segU.Length) > 0.001 Then
                            prog.ReportError(pumps.GetFeatureName(fid) & " on structure " & Me.GetFeatureName(fidStation) & " does not entirely intersect the upstream area " & Me.GetInletSA2DName(fidStation))
                            bError = True
                        End If
                    End If
                End If
                Dim dsCells As List(Of MeshFV2D.ProfileCellRange) = Nothing
                If meshD IsNot Nothing Then
                    Dim segD As SegmentM = pumps.GetDSSegment(fid)
                    If segD.IsNull Then
                        prog.ReportError("Error generating downstream segment for pump " & pumps.GetFeatureName(fid).InDoubleQuotes & ". Invalid polyline or width.")
                        bError = True
                    Else
                        dsCells = meshD.CellsUnderSegment(segD)
                        If Math.Abs(dsCells.Sum(Function(range) range.StationEnd - range.StationStart) - segD.Length) > 0.001 Then
                            prog.ReportError(pumps.GetFeatureName(fid) & " on structure " & Me.GetFeatureName(fidStation) & " does not entirely intersect the downstream area " & Me.GetOutletSA2DName(fidStation))
                            bError = True
                        End If
                    End If
                End If

                ' Both lists are stored even when a side failed the coverage check, so partial
                ' cell lists are kept.
                pumps.SetUSCellList(fid, usCells)
                pumps.SetDSCellList(fid, dsCells)
            End If
        Next

        Return Not bError
    End Function

    Public Function GetInletMesh(fid As Integer) As MeshFV2D
        Dim name As String = Me.GetInletSA2DName(fid)
        ' Returns Nothing when the inlet name is blank, when there is no 2D flow area layer, or
        ' when no flow area has that name.
        If String.IsNullOrEmpty(name) Then Return Nothing

        Dim fa = Me.Geometry?.D2FlowArea
        If fa Is Nothing Then Return Nothing

        Dim fidFA As Integer = fa.GetFeatureByName(name)
        If fidFA < 0 Then Return Nothing

        Return fa.Mesh(fidFA)
    End Function
    Public Function GetOutletMesh(fid As Integer) As MeshFV2D
        Dim name As String = Me.GetOutletSA2DName(fid)
        ' The same lookup as GetInletMesh, using the outlet SA/2D column.
        If String.IsNullOrEmpty(name) Then Return Nothing

        Dim fa = Me.Geometry?.D2FlowArea
        If fa Is Nothing Then Return Nothing

        Dim fidFA As Integer = fa.GetFeatureByName(name)
        If fidFA < 0 Then Return Nothing

        Return fa.Mesh(fidFA)
    End Function
    Public Function GetInletRiverName(fid As Integer) As String
        ' A blank cell reads as an empty string here and in the getters below; the mesh lookups
        ' treat an empty name as no connection.
        Return Me.FeatureTable.GetString(fid, Cols.FromRiver, "")
    End Function
    Public Sub SetInletRiverName(fID As Integer, rivName As String)
        Me.FeatureRow(fID)(Cols.FromRiver) = rivName
    End Sub
    Public Function GetOutletRiverName(fid As Integer) As String
        Return Me.FeatureTable.GetString(fid, Cols.ToRiver, "")
    End Function
    Public Sub SetOutletRiverName(fID As Integer, rivName As String)
        Me.FeatureRow(fID)(Cols.ToRiver) = rivName
    End Sub
    Public Function GetInletReachName(fid As Integer) As String
        Return Me.FeatureTable.GetString(fid, Cols.FromReach, "")
    End Function
    Public Sub SetInletReachName(fID As Integer, rchName As String)
        Me.FeatureRow(fID)(Cols.FromReach) = rchName
    End Sub
    Public Function GetOutletReachName(fid As Integer) As String
        Return Me.FeatureTable.GetString(fid, Cols.ToReach, "")
    End Function
    Public Sub SetOutletReachName(fID As Integer, rchName As String)
        Me.FeatureRow(fID)(Cols.ToReach) = rchName
    End Sub
    Public Function GetInletRS(fid As Integer) As String
        Return Me.FeatureTable.GetString(fid, Cols.FromRS, "")
    End Function
    Public Sub SetInletRS(fID As Integer, rsName As String)
        Me.FeatureRow(fID)(Cols.FromRS) = rsName
    End Sub
    Public Function GetOutletRS(fid As Integer) As String
        Return Me.FeatureTable.GetString(fid, Cols.ToRS, "")
    End Function
    Public Sub SetOutletRS(fID As Integer, rsName As String)
        Me.FeatureRow(fID)(Cols.ToRS) = rsName
    End Sub
    Public Function GetInletSA2DName(fid As Integer) As String
        Return Me.FeatureTable.GetString(fid, Cols.FromSA2D, "")
    End Function
    Public Sub SetInletSA2DName(fID As Integer, sa2DName As String)
        Me.FeatureRow(fID)(Cols.FromSA2D) = sa2DName
    End Sub
    Public Function GetOutletSA2DName(fid As Integer) As String
        Return Me.FeatureTable.GetString(fid, Cols.ToSA2D, "")
    End Function
    Public Sub SetOutletSA2DName(fID As Integer, sa2DName As String)
        Me.FeatureRow(fID)(Cols.ToSA2D) = sa2DName
    End Sub
#End Region

End Class
