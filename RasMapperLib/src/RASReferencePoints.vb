''' <summary>
''' Holds point features for a geometry's reference points, saves them to and loads them from the
''' geometry's HDF file under a fixed group, and reads their unsteady result time series.
''' HDFLoadFeatureTable and HDFSaveFeatureTable mirror each other: point coordinates go to the
''' Points dataset and managed attribute columns go to an Attributes dataset in the same group.
''' ReadRP reads the stage series and every other dataset in the results group for one feature from
''' the geometry's results file. The right-click menu offers a hydrograph plot when unsteady results
''' exist. The observed-data check is a Friend Shared helper that works on any layer implementing
''' IGeometryLayer.
''' </summary>
Public Class RASReferencePoints
    Inherits PointFeatureLayer
    Implements IGeometryLayer

    Public Const HDFGroupName As String = "Geometry/Reference Points"
    Public Const PointDatasetName As String = "Geometry/Reference Points/Points"

    Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry
    Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean = True

    Public Overrides Property SimpleFeatureTypeName As String = "Reference Point"

    Public Sub New(geometry As RASGeometry)
        MyBase.New("Reference Points", geometry.SourceFilename)
        Me._Geometry = geometry
    End Sub

    Public Overrides ReadOnly Property DefaultLayerName As String
        Get
            Return "Reference Points"
        End Get
    End Property
    Private ReadOnly Property HDFGroupName_IGeometryLayer As String Implements IGeometryLayer.HDFGroupName
        Get
            Return HDFGroupName
        End Get
    End Property

    Public Overrides Property FeaturesRequireUniqueNames As Boolean = True

    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()
        Me.AddManagedAttributeColumn("Name", "Name", GetType(String))
        Me.AddManagedAttributeColumn("SA/2D Area", "SA/2D", GetType(String))
        Me.AddManagedAttributeColumn("Cell Index", "Cell Index", GetType(Integer))
    End Sub

    Public Sub HDFLoadFeatureTable(hr As H5Assist.H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
        ' If the group is absent, the table stays as the base class left it; the Attributes
        ' dataset is optional even when the points exist.
        If hr.ExistsAsGroup(HDFGroupName) Then
            HDF5Storage.ReadPointFeatures(Me, hr, PointDatasetName)
            Dim AttrDS As String = "Geometry/Reference Points/Attributes"
            If hr.ExistsAsDataset(AttrDS) Then
                Me.ReadManagedColumns(hr, AttrDS)
            End If
        End If
    End Sub

    Public Sub HDFSaveFeatureTable(hw As H5Assist.H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
        ' An empty layer removes the whole group, so a later load finds no stale points; otherwise
        ' the group is created before the point and attribute datasets are written into it.
        If Me.FeatureCount = 0 Then
            hw.Delete(HDFGroupName)
            Exit Sub
        End If
        hw.CreateGroup(HDFGroupName)
        HDF5Storage.WritePointFeatures(Me, hw, PointDatasetName)
        Me.WriteManagedColumns(hw, "Geometry/Reference Points/Attributes")
    End Sub

    Protected Overrides Sub OnFeatureRightClicked(fid As Integer, hitPt As PointM, cms As ContextMenuStrip)
        MyBase.OnFeatureRightClicked(fid, hitPt, cms)
        ' The menu entry is added only for result files with unsteady hydraulics. The lambda
        ' captures results and fid, so a click plots the hydrograph for the feature that was
        ' right-clicked, and the entry is inserted at the index GetCMSTitleIndex gives for this
        ' menu.
        If Geometry.IsResultFile Then
            Dim results As RASResults = Geometry.Results
            Dim impTimeSeries As New ToolStripMenuItem("  Results Time Series", My.Resources.PlotHydrograph_16)
            If results.UnsteadyHydraulics Then
                impTimeSeries.DropDownItems.Add("Hydrographs", Nothing, Sub(ob As Object, ev As EventArgs) SharedData.RasMapper.PlotHydrograph(results, Me, fid))
                Dim idx As Integer = Me.GetCMSTitleIndex(fid, cms)
                cms.Items.Insert(idx, impTimeSeries)
            End If
        End If
    End Sub

    Public Function ComputeConnectivity(Optional prog As Global.Utility.Progress.ProgressReporter = Nothing) As Boolean
        Return False
    End Function

    Public Function ReadRP(fid As Integer, Optional outputBlock As String = "Base Output") As List(Of TimeSeriesVariable)
        Dim results As RASResults = Me.Geometry.Results
        ' Returns Nothing, not an empty list, when the geometry has no results.
        If results Is Nothing Then Return Nothing

        Dim Variables As New List(Of TimeSeriesVariable)

        ' Dataset paths are built from the Base Output template by text substitution; for example,
        ' "DSS Profile Output" gives .../Output Blocks/DSS Profile Output/Unsteady Time
        ' Series/Reference Points/Water Surface. Units stay empty when the dataset or its Units
        ' attribute is missing.
        Dim s As String = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Reference Points/Water Surface".Replace("Base Output", outputBlock)
        Dim unitStr As String = ""

        Using hr As New H5Assist.H5Reader(Me.Geometry.Results.SourceFilename)

            If hr.ExistsAsDataset(s) AndAlso hr.ExistsAsAttribute(s, "Units") Then
                hr.ReadAttributeScalar(Of String)(s, "Units", unitStr)
            End If

            Dim groupName As String = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Reference Points/".Replace("Base Output", outputBlock)
            Dim refPointVariables As List(Of String) = hr.GetDatasetNames("Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Reference Points/".Replace("Base Output", outputBlock))
            Dim strVarNameExclude As String = RasMapperLib.Names.ResultsDatasets.Unsteady.TimeSeriesOutput.ReferencePoints.VariableName("Name").Replace("Base Output", outputBlock)

            Dim v1 As Single() = Nothing
            ' Stage is always the first entry. The loop then adds one entry per remaining dataset
            ' in the group, named by its dataset name, and skips the Water Surface dataset already
            ' read and the path built from VariableName("Name").
            results.ReadUnsteadyTimeSeries(s, fid, v1)
            Variables.Add(New TimeSeriesVariable("Stage", unitStr, v1))
            For Each refPointVariable As String In refPointVariables
                Dim refPointPath As String = groupName & refPointVariable
                If refPointPath <> s AndAlso refPointPath <> strVarNameExclude Then
                    Dim v2 As Single() = Nothing
                    Dim pathUnitStr As String = ""
                    If hr.ExistsAsDataset(refPointPath) AndAlso hr.ExistsAsAttribute(refPointPath, "Units") Then
                        hr.ReadAttributeScalar(Of String)(refPointPath, "Units", pathUnitStr)
                    End If
                    results.ReadUnsteadyTimeSeries(refPointPath, fid, v2)
                    Variables.Add(New TimeSeriesVariable(refPointVariable, pathUnitStr, v2))
                End If
            Next
        End Using

        Return Variables
    End Function

    Public Function ReadRP_DSSHydrograph(fid As Integer) As List(Of TimeSeriesVariable)
        ' Same read as ReadRP, but against the DSS Hydrograph Output block instead of Base Output.
        Return ReadRP(fid, "DSS Hydrograph Output")
    End Function

    Public Function ReadRP_DSSProfile(fid As Integer) As List(Of TimeSeriesVariable)
        Return ReadRP(fid, "DSS Profile Output")
    End Function

    Public Function GetRefPointHasObservedData(fid As Integer) As Boolean
        Return GetRefICPointHasObservedData(Me, fid)
    End Function
    Friend Shared Function GetRefICPointHasObservedData(layer As FeatureLayer, fid As Integer) As Boolean
        ' The null-conditional chain makes a missing geometry, results, event conditions or
        ' observed data all yield False; True needs a stage series under the feature's name with
        ' at least one value.
        If TypeOf layer IsNot IGeometryLayer Then Return False
        Dim geomLayer As IGeometryLayer = CType(layer, IGeometryLayer)
        Dim ObsData As ObservedDataLayer = geomLayer.Geometry?.Results?.EventConditions?.ObservedData
        If ObsData Is Nothing Then Return False
        Dim lineName As String = layer.GetFeatureName(fid)
        Dim ts As MetTimeSeries = ObsData.TryReadRefICPointStage(lineName)
        If ts IsNot Nothing AndAlso ts.TotalCount > 0 Then
            Return True
        End If
        Return False
    End Function

    Public Overrides Function GetFeatureEditor() As EditLayers.FeatureEditor
        Return New EditLayers.ReferencePointsEditor(Me)
    End Function

    Public Overrides Sub StopEditing(save As Boolean)
        MyBase.StopEditing(save)
    End Sub

End Class
