''' <summary>
''' Holds polyline features for a geometry's reference lines and saves them to and loads them from
''' the geometry's HDF file. It maps each line onto the cells and faces of the 2D mesh it names, and
''' it reads the line's unsteady result time series. New lines get a unique name flagged as default,
''' and an explicit rename clears that flag. ComputeConnectivity first fills each line's in-memory
''' cell and face range lists from its mesh, then flattens those lists across all lines into the
''' Internal Cells and Internal Faces compound datasets, so the two writers rely on that compute
''' step having just run. ReadRL and the observed-data helper look up results by feature index and
''' observed series by feature name.
''' </summary>
Public Class RasReferenceLines
    Inherits PolylineFeatureLayer
    Implements IGeometryLayer

    Public Const HDFGroupName As String = "Geometry/Reference Lines"
    Public Const PolylineDatasetName As String = "Geometry/Reference Lines/Polyline"
    Public Const sCellList As String = "Cells Crossed"
    Public Const sFaceList As String = "Faces Crossed"
    Public Const HDFCellListDataset As String = "Geometry/Reference Lines/Internal Cells"
    Public Const HDFFaceListDataset As String = "Geometry/Reference Lines/Internal Faces"

    Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry
    Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean = True
    Public Overrides Property SimpleFeatureTypeName As String = "Reference Line"
    Public Overrides ReadOnly Property CanRename As Boolean = False

    Public Sub New(geometry As RASGeometry)
        MyBase.New("Reference Lines", geometry.SourceFilename)
        Me._Geometry = geometry
    End Sub
    Public Overrides ReadOnly Property DefaultLayerName As String
        Get
            Return "Reference Lines"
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
        ' SA/2D Area names the 2D flow area whose mesh ComputeSetMeshConnectionElements intersects
        ' with the line; the column is shown grayed out.
        Me.AddManagedAttributeColumn("SA/2D Area", "SA-2D", GetType(String), , DataColumnViewState.GrayedOut)
        ' The cell and face range lists are plain invisible columns, filled by
        ' ComputeSetMeshConnectionElements and read back by the two connectivity writers.
        Me.AddAttributeColumn(sCellList, GetType(List(Of MeshFV2D.ProfileCellRange)), Nothing, DataColumnViewState.Invisible)
        Me.AddAttributeColumn(sFaceList, GetType(List(Of MeshFV2D.ProfileFaceRange)), Nothing, DataColumnViewState.Invisible)

        Me.AddAttributeColumn(sIsDefaultName, GetType(Boolean), Nothing, DataColumnViewState.Invisible)
    End Sub

    Protected Overrides Sub OnFeatureChanged(args As FeatureChangedEventArgs)
        MyBase.OnFeatureChanged(args)
        ' Only additions are handled: each added index gets a unique name and is flagged as having
        ' a default name.
        If args.ChangeType = FeatureChangedType.FeatureAdded Then
            For Each Idx As Integer In args.FeatureIndicesChanged
                SetupNewRefLine(Idx)
            Next
        End If
    End Sub

    Private Sub SetupNewRefLine(Idx As Integer)
        Me.SetUniqueFeatureName(Idx)
        Me.SetIsDefaultName(Idx, True)
    End Sub

    Public Overrides Sub SetFeatureName(fid As Integer, newName As String)
        ' Writes the Name cell directly and marks the name as user-chosen, so GetIsDefaultName
        ' then returns False for this feature.
        Me.FeatureRow(fid).Item("Name") = newName
        Me.SetIsDefaultName(fid, False)
    End Sub

    Public Function GetIsDefaultName(fid As Integer) As Boolean
        Return Me.FeatureTable.GetBoolean(fid, sIsDefaultName)
    End Function

    Public Sub SetIsDefaultName(fid As Integer, value As Boolean)
        Me.FeatureRow(fid).Item(sIsDefaultName) = value
    End Sub

    Public Sub HDFLoadFeatureTable(hr As H5Assist.H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
        ' Polyline geometry and the optional Attributes dataset are read only when the group
        ' exists.
        If hr.ExistsAsGroup(HDFGroupName) Then
            HDF5Storage.ReadPolyFeatures(Me, hr, PolylineDatasetName, False, False)
            Dim AttrDS As String = "Geometry/Reference Lines/Attributes"
            If hr.ExistsAsDataset(AttrDS) Then
                Me.ReadManagedColumns(hr, AttrDS)
            End If
        End If
    End Sub

    Public Sub HDFSaveFeatureTable(hw As H5Assist.H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
        ' Deleting the group also removes the Internal Cells and Internal Faces datasets beneath
        ' it; those are written by ComputeConnectivity, not by this save.
        If Me.FeatureCount = 0 Then
            hw.Delete(HDFGroupName)
            Exit Sub
        End If
        hw.CreateGroup(HDFGroupName)
        HDF5Storage.WritePolylineFeatures(Me, hw, PolylineDatasetName)
        Me.WriteManagedColumns(hw, "Geometry/Reference Lines/Attributes")
    End Sub

    Protected Overrides Sub OnFeatureRightClicked(fid As Integer, hitPt As PointM, cms As ContextMenuStrip)
        MyBase.OnFeatureRightClicked(fid, hitPt, cms)
        ' As for reference points, the hydrograph entry appears only for unsteady results and
        ' plots the right-clicked feature.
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
        Try
            ' A missing reporter becomes ProgressReporter.None, so the error reports below need no
            ' null checks; an empty layer counts as success with nothing written.
            If prog Is Nothing Then prog = Global.Utility.Progress.ProgressReporter.None
            If Me.FeatureCount = 0 Then Return True
            Console.WriteLine("LAYER=" & Me.Name)
            ' Without a loaded 2D flow area layer no mesh lookup is possible, so the step fails
            ' before the file is opened.
            If Me.Geometry.D2FlowArea Is Nothing Then
                prog.ReportError("Mesh Feature Layer failed to load. Please recompute this Geometry.")
                Return False
            End If
            ' The lists are set on every row inside the FeatureTableReloadSuppressor scope, and
            ' one writer on the layer's own source file stays open for both connectivity datasets.
            ' Any exception is reported and returns False.
            Using New FeatureTableReloadSuppressor(Me)
                Using hw As New H5Assist.H5Writer(Me.SourceFilename)
                    Me.ComputeSetMeshConnectionElements()

                    Me.WriteCellsConnectivity(hw)
                    Me.WriteFacesConnectivity(hw)
                End Using
            End Using
            Return True
        Catch ex As Exception
            SharedData.ReportMessage("Error computing BC Lines connectivity")
            prog.ReportError("Error computing BC Lines connectivity")
            Return False
        End Try
    End Function

    Private Sub ComputeSetMeshConnectionElements()
        For idx As Integer = 0 To Me.FeatureCount - 1
            Dim Poly = Me.GetPolyline(idx)
            Me.SetCellList(idx, Nothing)
            Me.SetFaceList(idx, Nothing)

            ' Lists are cleared first, so skipped lines end with no lists, and the writes below
            ' leave them out.
            If Poly.IsValid = False Then Continue For

            Dim SA2DName As String = Me.GetSA2DName(idx)
            ' The line's SA/2D Area text picks the flow area by name; -1 means no match. A line
            ' with no match, or without a complete mesh, is skipped and keeps no lists.
            Dim d2idx As Integer = Me.Geometry.D2FlowArea.GetFeatureByName(SA2DName)

            If d2idx = -1 Then Continue For

            Dim mesh = Me.Geometry.D2FlowArea.Mesh(d2idx)
            If mesh Is Nothing OrElse mesh.IsComplete = False Then Continue For

            ' Cell ranges come straight from the mesh; faces come back as tuples, which the mesh
            ' converts into face ranges before they are stored.
            Dim CellRanges As List(Of MeshFV2D.ProfileCellRange) = mesh.CellsUnderPolyline(Poly, True)
            Me.SetCellList(idx, CellRanges)
            Dim FaceTuples As List(Of Tuple(Of Integer, Boolean)) = mesh.FacesAlongPolyline(Poly)
            Dim FaceRanges As List(Of MeshFV2D.ProfileFaceRange) = mesh.ConvertFaceTuplesToProfileFaceRange(FaceTuples)
            Me.SetFaceList(idx, FaceRanges)
        Next
    End Sub

    ''' <summary>
    ''' The first pass counts ranges over all lines so the column arrays can be sized exactly; lines
    ''' whose list is Nothing add zero.
    ''' </summary>
    Private Sub WriteCellsConnectivity(hw As H5Assist.H5Writer)
        Dim AllCellID As String = HDFCellListDataset
        Dim nTotalCellRanges As Integer = 0
        Dim CellRangeList As List(Of MeshFV2D.ProfileCellRange)
        For i As Integer = 0 To Me.FeatureCount - 1
            CellRangeList = Me.GetCellList(i)
            If CellRangeList IsNot Nothing Then
                nTotalCellRanges += CellRangeList.Count
            End If
        Next

        ' With no ranges at all, an existing Internal Cells dataset is deleted so the file keeps
        ' no rows from an earlier compute.
        If nTotalCellRanges = 0 Then
            If hw.ExistsAsDataset(AllCellID) Then
                hw.Delete(AllCellID)
            End If
            Exit Sub
        End If

        'Allocate the arrays
        Dim CoIDs(nTotalCellRanges - 1) As Integer
        Dim CellIDs(nTotalCellRanges - 1) As Integer
        Dim Starts(nTotalCellRanges - 1) As Single
        Dim Ends(nTotalCellRanges - 1) As Single
        Dim ArrayIdx As Integer = 0
        For i As Integer = 0 To Me.FeatureCount - 1
            CellRangeList = Me.GetCellList(i)
            If CellRangeList.IsNullOrEmpty Then Continue For
            For Each cr In CellRangeList
                CoIDs(ArrayIdx) = i
                CellIDs(ArrayIdx) = cr.Cell
                Starts(ArrayIdx) = CSng(cr.StationStart)
                Ends(ArrayIdx) = CSng(cr.StationEnd)
                ArrayIdx += 1
            Next
        Next

        ' Field order here must match the WriteColumn indexes below: 0 is the feature index, 1 the
        ' cell, and 2 and 3 the start and end stations.
        Dim ctd As New H5Assist.Identifiers.CompoundTypeDefinition
        ctd.AddField(Of Integer)("BC Line ID")
        ctd.AddField(Of Integer)("Cell Index")
        ctd.AddField(Of Single)("Station Start")
        ctd.AddField(Of Single)("Station End")
        hw.Create1DCompoundDataset(AllCellID, nTotalCellRanges, ctd)

        Using cw As New H5Assist.Identifiers.CompoundWriter(hw, AllCellID, nTotalCellRanges)
            cw.WriteColumn(0, CoIDs)
            cw.WriteColumn(1, CellIDs)
            cw.WriteColumn(2, Starts)
            cw.WriteColumn(3, Ends)
        End Using

    End Sub

    ''' <summary>
    ''' Uses the same two-pass layout as WriteCellsConnectivity. Between the feature index and the
    ''' stations it stores the face index and the start and end face-point indexes.
    ''' </summary>
    Private Sub WriteFacesConnectivity(hw As H5Assist.H5Writer)
        Dim AllFaceID As String = HDFFaceListDataset
        Dim nTotalFaceRanges As Integer = 0
        Dim FaceRangeLst As List(Of MeshFV2D.ProfileFaceRange)
        For i As Integer = 0 To Me.FeatureCount - 1
            FaceRangeLst = Me.GetFaceList(i)
            If FaceRangeLst IsNot Nothing Then
                nTotalFaceRanges += FaceRangeLst.Count
            End If
        Next

        ' An empty total deletes any existing Internal Faces dataset, for the same reason as the
        ' cell dataset.
        If nTotalFaceRanges = 0 Then
            If hw.ExistsAsDataset(AllFaceID) Then
                hw.Delete(AllFaceID)
            End If
            Exit Sub
        End If

        'Allocate the arrays
        Dim CoIDs(nTotalFaceRanges - 1) As Integer
        Dim FaceIDs(nTotalFaceRanges - 1) As Integer
        Dim FpsIdx(nTotalFaceRanges - 1) As Integer
        Dim FpeIdx(nTotalFaceRanges - 1) As Integer
        Dim StationStarts(nTotalFaceRanges - 1) As Single
        Dim StationEnds(nTotalFaceRanges - 1) As Single
        Dim ArrayIdx As Integer = 0
        For i As Integer = 0 To Me.FeatureCount - 1
            FaceRangeLst = Me.GetFaceList(i)
            If FaceRangeLst.IsNullOrEmpty Then Continue For
            For Each fr In FaceRangeLst
                CoIDs(ArrayIdx) = i
                FaceIDs(ArrayIdx) = fr.Face
                FpsIdx(ArrayIdx) = fr.FPStartIdx
                FpeIdx(ArrayIdx) = fr.FPEndIdx
                StationStarts(ArrayIdx) = CSng(fr.StationStart)
                StationEnds(ArrayIdx) = CSng(fr.StationEnd)
                ArrayIdx += 1
            Next
        Next

        ' Six fields, filled by WriteColumn indexes 0 to 5 in the same order.
        Dim ctd As New H5Assist.Identifiers.CompoundTypeDefinition
        ctd.AddField(Of Integer)("BC Line ID")
        ctd.AddField(Of Integer)("Face Index")
        ctd.AddField(Of Integer)("FP Start Index")
        ctd.AddField(Of Integer)("FP End Index")
        ctd.AddField(Of Single)("Station Start")
        ctd.AddField(Of Single)("Station End")
        hw.Create1DCompoundDataset(AllFaceID, nTotalFaceRanges, ctd)

        Using cw As New H5Assist.Identifiers.CompoundWriter(hw, AllFaceID, nTotalFaceRanges)
            cw.WriteColumn(0, CoIDs)
            cw.WriteColumn(1, FaceIDs)
            cw.WriteColumn(2, FpsIdx)
            cw.WriteColumn(3, FpeIdx)
            cw.WriteColumn(4, StationStarts)
            cw.WriteColumn(5, StationEnds)
        End Using

    End Sub

    Public Function GetSA2DName(fid As Integer) As String
        ' A missing value comes back as an empty string, which then goes to GetFeatureByName as
        ' the area name.
        Return Me.FeatureTable().GetString(fid, "SA/2D Area", "")
    End Function

    Public Function GetCellList(fid As Integer) As List(Of MeshFV2D.ProfileCellRange)
        Dim obj As Object = Me.FeatureRow(fid).Item(sCellList)
        ' An unset cell holds DBNull, which maps to Nothing; TryCast also yields Nothing if the
        ' cell holds some other type.
        If obj Is Nothing OrElse IsDBNull(obj) Then Return Nothing
        Return TryCast(obj, List(Of MeshFV2D.ProfileCellRange))
    End Function

    Public Sub SetCellList(fID As Integer, list As List(Of MeshFV2D.ProfileCellRange))
        Me.FeatureRow(fID).Item(sCellList) = list
    End Sub

    Public Function GetFaceList(fid As Integer) As List(Of MeshFV2D.ProfileFaceRange)
        Dim obj As Object = Me.FeatureRow(fid).Item(sFaceList)
        If obj Is Nothing OrElse IsDBNull(obj) Then Return Nothing
        Return TryCast(obj, List(Of MeshFV2D.ProfileFaceRange))
    End Function

    Public Sub SetFaceList(fID As Integer, list As List(Of MeshFV2D.ProfileFaceRange))
        Me.FeatureRow(fID).Item(sFaceList) = list
    End Sub

    Public Overrides Function GetFeatureEditor() As EditLayers.FeatureEditor
        Return New ReferenceLinesEditor(Me)
    End Function

    Public Overrides Sub StopEditing(save As Boolean)
        MyBase.StopEditing(save)
    End Sub

    Public Function ReadRL(fid As Integer, Optional outputBlock As String = "Base Output") As List(Of TimeSeriesVariable)
        ' read res file with reference line results
        Dim results As RASResults = Me.Geometry.Results
        ' Returns Nothing, not an empty list, when the geometry has no results.
        If results Is Nothing Then Return Nothing

        Dim Variables As New List(Of TimeSeriesVariable)

        ' Stage and flow paths are built by substituting outputBlock into the Base Output
        ' template; their units stay empty when the dataset or its Units attribute is absent.
        Dim s As String = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Reference Lines/Water Surface".Replace("Base Output", outputBlock)
        Dim t As String = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Reference Lines/Flow".Replace("Base Output", outputBlock)
        Dim unitStr As String = ""
        Dim flowUnitStr As String = ""

        Using hr As New H5Assist.H5Reader(Me.Geometry.Results.SourceFilename)

            If hr.ExistsAsDataset(s) AndAlso hr.ExistsAsAttribute(s, "Units") Then
                hr.ReadAttributeScalar(Of String)(s, "Units", unitStr)
            End If
            If hr.ExistsAsDataset(t) AndAlso hr.ExistsAsAttribute(t, "Units") Then
                hr.ReadAttributeScalar(Of String)(t, "Units", flowUnitStr)
            End If

            ' Stage and then Flow are always the first two entries. The loop adds every other
            ' dataset in the group, skipping those two and the path built from
            ' VariableName("Name").
            Dim v1 As Single() = Nothing
            results.ReadUnsteadyTimeSeries(s, fid, v1)
            Variables.Add(New TimeSeriesVariable("Stage", unitStr, v1))
            Dim v2 As Single() = Nothing
            results.ReadUnsteadyTimeSeries(t, fid, v2)
            Variables.Add(New TimeSeriesVariable("Flow", flowUnitStr, v2))

            Dim groupName As String = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Reference Lines/".Replace("Base Output", outputBlock)

            Dim refLineVariables As List(Of String) = hr.GetDatasetNames("Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Reference Lines/".Replace("Base Output", outputBlock))
            Dim strVarNameExclude As String = RasMapperLib.Names.ResultsDatasets.Unsteady.TimeSeriesOutput.ReferenceLines.VariableName("Name").Replace("Base Output", outputBlock)
            For Each refLineVariable As String In refLineVariables
                Dim refLinePath As String = groupName & refLineVariable
                If refLinePath <> s AndAlso refLinePath <> t AndAlso refLinePath <> strVarNameExclude Then
                    Dim v3 As Single() = Nothing
                    Dim pathUnitStr As String = ""
                    If hr.ExistsAsDataset(refLinePath) AndAlso hr.ExistsAsAttribute(refLinePath, "Units") Then
                        hr.ReadAttributeScalar(Of String)(refLinePath, "Units", pathUnitStr)
                    End If
                    results.ReadUnsteadyTimeSeries(refLinePath, fid, v3)
                    Variables.Add(New TimeSeriesVariable(refLineVariable, pathUnitStr, v3))
                End If
            Next
        End Using

        Return Variables
    End Function

    Public Function ReadRL_DSSHydrograph(fid As Integer) As List(Of TimeSeriesVariable)
        ' Same read as ReadRL, against the DSS Hydrograph Output block.
        Return ReadRL(fid, "DSS Hydrograph Output")
    End Function

    Public Function ReadRL_DSSProfile(fid As Integer) As List(Of TimeSeriesVariable)
        Return ReadRL(fid, "DSS Profile Output")
    End Function

    Public Function GetReferenceLineHasObservedData(fid As Integer) As Boolean
        Return GetRefBCLineHasObservedData(Me, fid)
    End Function
    Friend Shared Function GetRefBCLineHasObservedData(layer As FeatureLayer, fid As Integer) As Boolean
        ' Both the time series list and the rating curve are read before either is tested. The
        ' result is True if the list has an entry or the curve has values, and False when any link
        ' of the observed-data chain is missing.
        If TypeOf layer IsNot IGeometryLayer Then Return False
        Dim geomLayer As IGeometryLayer = CType(layer, IGeometryLayer)
        Dim ObsData As ObservedDataLayer = geomLayer.Geometry?.Results?.EventConditions?.ObservedData
        If ObsData Is Nothing Then Return False
        Dim lineName As String = layer.GetFeatureName(fid)
        Dim tms As List(Of MetTimeSeries) = ObsData.TryReadRefBCLineTS(lineName)
        Dim pd As MetPairedData = ObsData.TryReadRefBCLineRatingCurve(lineName)
        If tms IsNot Nothing AndAlso tms.Count > 0 Then
            Return True
        ElseIf pd IsNot Nothing AndAlso pd.TotalCount > 0 Then
            Return True
        End If
        Return False
    End Function

End Class
