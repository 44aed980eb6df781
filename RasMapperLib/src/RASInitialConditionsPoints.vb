' Keeps a layer of initial-condition points tied to a RAS geometry, with each point's name,
' attached SA/2D area name and cell index held as managed attribute columns. Points and attributes
' are read from and written to the geometry HDF file under one group, and saving an empty layer
' deletes that group. When the geometry is an unsteady result file, the right-click menu gains a
' hydrograph entry, and each point's stage series is read from the reference-point output
' datasets. EnsureInitialConditions runs ComputeInitialConditions only when NeedToRecompute says
' so.
Imports System.Windows.Forms
Imports H5Assist
Imports geospatial.GDALAssist
Imports RasMapperLib.EditLayers

Public Class RASInitialConditionsPoints
    Inherits PointFeatureLayer
    Implements IGeometryLayer

    ''' <summary>
    ''' Dataset lies inside HDFGroupName, so loading checks the group before reading it and saving
    ''' creates the group before writing it.
    ''' </summary>
    Public Const PointDatasetName = "Geometry/IC Points/Points"
    Public Const HDFGroupName = "Geometry/IC Points"

    Public Overrides Property SimpleFeatureTypeName As String = "IC Points"

    Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry

    Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean = True

    ''' <summary>
    ''' This layer cannot be renamed
    ''' </summary>
    Public Overrides ReadOnly Property CanRename As Boolean = False

    ''' <summary>
    ''' Private explicit implementation gives IGeometryLayer callers the same group constant without
    ''' adding a second public member.
    ''' </summary>
    Private ReadOnly Property IGeometryLayer_HDFGroupName As String Implements IGeometryLayer.HDFGroupName
        Get
            Return HDFGroupName
        End Get
    End Property

    Public Sub New(ByVal geometry As RASGeometry)
        ' The geometry argument is dereferenced before it is stored, so it must not be Nothing.
        MyBase.New("Initial Condition Points", geometry.SourceFilename)
        _Geometry = geometry
    End Sub

    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()
        ' These column names are the keys that GetSAD2Name, SetSA2DName, GetCellIndex and
        ' SetCellIndex use, so renaming one here means changing those accessors too.
        AddManagedAttributeColumn("Name", "Name", GetType(String), Nothing, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn("SA/2D Area", "SA/2D", GetType(String), Nothing, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn("Cell Index", "Cell Index", GetType(Integer), Nothing, DataColumnViewState.FreeRange, False)
    End Sub

    Public Overloads Sub HDFLoadFeatureTable(ByVal hr As H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
        ' A missing group means the file has no IC points, so the layer is left unchanged and no
        ' error is raised.
        If hr.ExistsAsGroup(HDFGroupName) = False Then Return
        HDF5Storage.ReadPointFeatures(Me, hr, PointDatasetName)
        Const attributesDataset As String = "Geometry/IC Points/Attributes"
        ' Attributes are read only if their dataset exists, so a file with points but no attribute
        ' table still loads its geometry.
        If hr.ExistsAsDataset(attributesDataset) Then
            Me.ReadManagedColumns(hr, attributesDataset)
        End If
    End Sub

    Public Overloads Sub HDFSaveFeatureTable(ByVal hw As H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
        ' The group is deleted rather than written empty, so the next load finds no group and
        ' treats the layer as empty.
        If FeatureCount() = 0 Then
            hw.Delete(HDFGroupName)
            Return
        End If
        hw.CreateGroup(HDFGroupName)
        HDF5Storage.WritePointFeatures(Me, hw, PointDatasetName)
        Me.WriteManagedColumns(hw, "Geometry/IC Points/Attributes")
    End Sub

    Protected Overrides Sub OnFeatureRightClicked(ByVal fid As Integer, ByVal hitPt As PointM, ByVal cms As ContextMenuStrip)

        '' Look for the "Add plot item" MenuItem, Add Hydrograph Menu item before it.
        MyBase.OnFeatureRightClicked(fid, hitPt, cms)

        '' Add Plot Results Submenue and Items 
        If Geometry.IsResultFile Then
            Dim rslts = Geometry.Results

            Dim PlotResultsMI As New ToolStripMenuItem("  Results Time Series",
                                                       My.Resources.PlotHydrograph_16)

            ' For non-unsteady results the submenu is created but never inserted, so no results
            ' entry appears.
            If rslts.UnsteadyHydraulics Then
                PlotResultsMI.DropDownItems.Add("Hydrographs", Nothing, Sub(ob, ev) SharedData.RasMapper.PlotHydrograph(rslts, Me, fid))

                Dim idxAddPlotItem = GetCMSTitleIndex(fid, cms)
                cms.Items.Insert(idxAddPlotItem, PlotResultsMI)
            End If

        End If
    End Sub

    Public Function EnsureInitialConditions() As Boolean

        If NeedToRecompute() Then
            Return ComputeInitialConditions()
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Returns Nothing when there are no results, otherwise a one-item list holding stage. For
    ''' example, outputBlock "DSS Profile Output" turns the path into ".../Output Blocks/DSS Profile
    ''' Output/Unsteady Time Series/Reference Points/Water Surface", and fid selects the series for
    ''' that point.
    ''' </summary>
    Public Function ReadICP(fid As Integer, Optional outputBlock As String = "Base Output") As List(Of TimeSeriesVariable)

        Dim reslts = Geometry.Results
        If reslts Is Nothing Then Return Nothing

        '' ICPoint results are only available for unsteady hydraulic
        Const stageDset As String = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Reference Points/Water Surface"

        Dim tsVars As New List(Of TimeSeriesVariable)

        Dim sDset = stageDset.Replace("Base Output", outputBlock)

        ' Units stay empty when the dataset or its attribute is absent, and the time series read
        ' still goes ahead.
        Dim units As String = ""
        ' The results file is opened only to read the attribute and is closed before
        ' ReadUnsteadyTimeSeries runs.
        Using hr As New H5Reader(Geometry.Results.SourceFilename)
            If hr.ExistsAsDataset(sDset) AndAlso
           hr.ExistsAsAttribute(sDset, "Units") Then
                hr.ReadAttributeScalar(sDset, "Units", units)
            End If
        End Using

        Dim stgHydrovals() As Single = Nothing
        reslts.ReadUnsteadyTimeSeries(sDset, fid, stgHydrovals)

        tsVars.Add(New TimeSeriesVariable("Stage", units, stgHydrovals))

        Return tsVars

    End Function

    Public Function ReadICP_DSSHydrograph(ByVal fid As Integer) As List(Of TimeSeriesVariable)
        Return ReadICP(fid, "DSS Hydrograph Output")
    End Function

    Public Function ReadICP_DSSProfile(ByVal fid As Integer) As List(Of TimeSeriesVariable)
        Return ReadICP(fid, "DSS Profile Output")
    End Function

    ''' <summary>
    ''' Return TRUE if recompute should be done
    ''' </summary>
    ''' <returns></returns>
    Private Function NeedToRecompute() As Boolean

        ' A recompute is needed only for a non-result geometry that has at least one 2D flow area
        ' or storage area and at least one IC point.
        Dim geom = Me.Geometry
        '' No need to update if these results.
        If geom.IsResultFile Then Return False

        '' Need some 2D areas for this computation
        If geom.D2FlowArea.FeatureCount = 0 AndAlso geom.StorageArea.FeatureCount = 0 Then
            Return False
        End If

        Return Me.FeatureCount > 0

    End Function

    ''' <summary>
    ''' Event-handler overload that shows a wait cursor during the compute and then replots,
    ''' discarding the Boolean result.
    ''' </summary>
    Private Sub ComputeInitialConditions(ByVal sender As Object, ByVal e As EventArgs)
        Using New WaitCursor(SharedData.RasMapper)
            ComputeInitialConditions()
        End Using
        SharedData.RASMapperReplot(Nothing)
    End Sub

    Public Function ComputeInitialConditions() As Boolean

        ' Any exception is reported and turned into False, so EnsureInitialConditions receives a
        ' result instead of an exception.
        Try

            Console.WriteLine("LAYER=" & Me.Name)
            Return True

        Catch ex As Exception
            SharedData.ReportMessage("Error computing BC Lines connectivity", False, False)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Given Point fid return name of SA/2D Area to which it is attached.
    ''' </summary>
    ''' <param name="fID"></param>
    ''' <returns></returns>
    Public Function GetSAD2Name(fID As Int32) As String
        ' An empty string is passed as the fallback value for the lookup.
        Return GetString(FeatureTable(), fID, "SA/2D Area", "")
    End Function

    Public Sub SetSA2DName(fid As Int32, name As String)
        ' Writes straight into the feature row, so the column added in LoadDefaultAttributeColumns
        ' must exist.
        FeatureRow(fid).Item("SA/2D Area") = name
    End Sub
    Public Function GetCellIndex(fID As Int32) As Int32
        ' Zero is passed as the fallback cell index.
        Return GetInteger(FeatureTable(), fID, "Cell Index", 0)
    End Function

    Public Sub SetCellIndex(fid As Int32, cellIdx As Int32)
        FeatureRow(fid).Item("Cell Index") = cellIdx
    End Sub

    Public Function GetICPointHasObservedData(ByVal fid As Integer) As Boolean

        ' Delegates to the shared reference-point helper, passing this layer so that it reads this
        ' layer's features.
        Return RASReferencePoints.GetRefICPointHasObservedData(Me, fid)

    End Function

    Public Overrides Function GetFeatureEditor() As FeatureEditor
        Return New ICPointsEditor(Me)
    End Function

    Public Overrides Sub StopEditing(save As Boolean)
        MyBase.StopEditing(save)

    End Sub
End Class
