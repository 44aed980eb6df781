' Manages a geometry's pipe-node point layer. It loads and saves the layer's points and managed
' attribute columns under one HDF group, and copies that group from one file to another. It also
' computes a per-node table that maps each node to a 2D flow area and mesh cell, and reads node
' time series and stored property tables back. EnsurePropertyTables is the entry point: it asks
' ContainsCurrentTables for a status built from HasFatalPropertyTableStates,
' CanComputePropertyTables and CheckPropertyTablesVerifiableStates. It then calls
' CreatePropertyTables through a reporter that suits the host window. Each call opens its own
' H5Reader or H5Writer on SourceFilename.
Imports RasMapperLib.Names
Imports RasMapperLib.Utilities
Imports RasMapperLib.Utility.DSS
Imports System.Text
Imports H5Assist
Imports Utility.Extensions

''' <summary>
''' A point layer whose source file is the geometry HDF file, so every table it computes or reads
''' lives in that same file.
''' </summary>
Public Class RASPipeNodes
    Inherits PointFeatureLayer
    Implements IGeometryLayer

    ''' <summary>
    ''' Root group for all of this layer's data; property tables sit in a subgroup built by
    ''' MakeGroupName, such as "Geometry/Pipe Nodes/Base System".
    ''' </summary>
    Public Const HDFGroupName As String = "Geometry/Pipe Nodes"
    Public Const PointDatasetName As String = "Geometry/Pipe Nodes/Points"

    ''' <summary>
    ''' Feature-table column names that ReadPN reads to turn depth into stage and to build constant
    ''' invert and ground series.
    ''' </summary>
    Public Const sInvert As String = "Invert_El"
    Public Const sGround As String = "Ground_El"

    ''' <summary>
    ''' The only sublayer name used; every property-table path and progress message is built from
    ''' it.
    ''' </summary>
    Public Const sBaseSystem As String = "Base System"

    Public ReadOnly Property CanAddOrRemoveAttributeColumns As Boolean
        Get
            Return True
        End Get
    End Property

    Public Sub New(geometry As RASGeometry)
        ' The layer is named "Pipe Nodes" and takes the geometry's file as its source, so reads
        ' and writes go to the geometry HDF file.
        MyBase.New("Pipe Nodes", geometry.SourceFilename)
        _Geometry = geometry
    End Sub

    Private _Geometry As RASGeometry
    Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry
        Get
            Return _Geometry
        End Get
    End Property

    ''' <summary>
    ''' Only set by this initializer in the shown code, so edit requests are forwarded to the
    ''' parent.
    ''' </summary>
    Private _ForwardEditRequestsToParent As Boolean = True
    Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean
        Get
            Return _ForwardEditRequestsToParent
        End Get
    End Property

    Private ReadOnly Property IGeometryLayer_HDFGroupName As String Implements IGeometryLayer.HDFGroupName
        Get
            Return HDFGroupName
        End Get
    End Property

    ''' <summary>
    ''' A missing group leaves the layer empty. Column metadata is read before the attribute table,
    ''' and the attribute table is optional.
    ''' </summary>
    Public Sub HDFLoadFeatureTable(hr As H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
        If hr.ExistsAsGroup(HDFGroupName) Then
            HDF5Storage.ReadPointFeatures(Me, hr, PointDatasetName)

            Dim ManagedColumnsTableName As String = "Geometry/Pipe Nodes/Attributes"

            ReadManagedColumnMetadata(hr, "Geometry/Pipe Nodes/Managed Columns")

            If hr.ExistsAsDataset(ManagedColumnsTableName) Then
                ReadManagedColumns(hr, ManagedColumnsTableName)
            End If
        End If
    End Sub

    Public Sub HDFSaveFeatureTable(hw As H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
        ' An empty layer deletes the whole group instead of writing empty datasets, so a later
        ' load finds no group and loads nothing.
        If FeatureCount() = 0 Then
            hw.Delete(HDFGroupName)
            Return
        End If

        ' These paths must match the ones HDFLoadFeatureTable reads, or saved attributes will not
        ' load back.
        hw.CreateGroup(HDFGroupName)
        HDF5Storage.WritePointFeatures(Me, hw, PointDatasetName)
        WriteManagedColumns(hw, "Geometry/Pipe Nodes/Attributes")
        WriteManagedColumnMetadata(hw, "Geometry/Pipe Nodes/Managed Columns")
    End Sub

    ''' <summary>
    ''' Replaces the destination's pipe-node group with a copy of the source's; if the source has no
    ''' group, the destination is left as it is, even if it has one.
    ''' </summary>
    Public Shared Sub Migrate(h5r As H5Reader, h5w As H5Writer)

        If h5r.ExistsAsGroup(HDFGroupName) Then
            ' Deleting first means the destination ends up holding only the source's copy of the
            ' group.
            If h5w.ExistsAsGroup(HDFGroupName) Then
                h5w.Delete(HDFGroupName)
            End If
            h5r.CopyTo(h5w, HDFGroupName, HDFGroupName)
        End If
    End Sub

    Protected Overrides Sub LoadContextMenuItems(sender As Object, e As System.ComponentModel.CancelEventArgs)
        MyBase.LoadContextMenuItems(sender, e)
        ' The menu item passes forceRecompute True, so current tables are rebuilt too, unless they
        ' are pinned.
        ContextMenuStrip.Items.Add("Compute Pipe Node Property Tables", Nothing, Sub(ob, ev) EnsurePropertyTables(True))
    End Sub

    ''' <summary>
    ''' Returns False only on a fatal table state or a failed computation; every skip path returns
    ''' True. With forceRecompute False, only OutOfDate tables are rebuilt. With forceRecompute
    ''' True, both Good and OutOfDate tables are rebuilt. CantRecomputeUseOldTables always keeps the
    ''' old tables and posts a note.
    ''' </summary>
    Public Function EnsurePropertyTables(Optional forceRecompute As Boolean = False, Optional verboseMessages As Boolean = True, Optional simpleTables As Boolean = False, Optional prog As Global.Utility.Progress.ProgressReporter = Nothing) As Boolean

        ' Outside debug mode the method returns True at once, with no check and no computation.
        If Not SharedData.DebugMode Then Return True
        If prog Is Nothing Then prog = Global.Utility.Progress.ProgressReporter.None
        If FeatureCount() = 0 Then
            Return True
        End If
        ' Pinned tables are never recomputed, even when forceRecompute is True.
        If GetPinnedPropertyTables() Then
            SharedData.ReportMessage("Did not recompute property tables - Tables are pinned. You may unpin via RasMapper or deleting this geometry .hdf file.")
            Return True
        End If

        ' The loop runs exactly once, for sublayer 0, which is the Base System.
        For sublayer As Integer = 0 To 0
            Dim subLayerMessage As String = sBaseSystem

            Dim tablesState = ContainsCurrentTables(sublayer)
            ' FatalError and NotApplicable end the whole call before anything is computed, so the
            ' switches below only ever see Good, OutOfDate or CantRecomputeUseOldTables.
            If tablesState.Status = TablesStatus.FatalError OrElse tablesState.Status = TablesStatus.NotApplicable Then
                SharedData.ReportMessage(subLayerMessage & ": " & tablesState.Message, False, True)
                Return False ' fatal.
            End If

            Dim shouldComputeTables = False
            If forceRecompute Then
                Select Case tablesState.Status
                    Case TablesStatus.Good : shouldComputeTables = True
                    Case TablesStatus.OutOfDate : shouldComputeTables = True
                    Case TablesStatus.CantRecomputeUseOldTables
                        SharedData.ReportMessageGreen("NOTE! " & subLayerMessage & ": " & tablesState.Message)
                        shouldComputeTables = False
                End Select
            Else
                ' not forcing a recompute...
                If tablesState.Status = TablesStatus.OutOfDate Then
                    shouldComputeTables = True
                ElseIf tablesState.Status = TablesStatus.CantRecomputeUseOldTables Then
                    ' Not forced: a Good status only reports its message, and only when
                    ' verboseMessages is True.
                    SharedData.ReportMessageGreen("NOTE! " & subLayerMessage & ": " & tablesState.Message, verbose:=False)
                    shouldComputeTables = False
                Else
                    If verboseMessages Then SharedData.ReportMessage(subLayerMessage & ": " & tablesState.Message)
                    shouldComputeTables = False
                End If
            End If

            If shouldComputeTables Then
                SharedData.ReportMessage("Computing Pipe Node '" & subLayerMessage & "' tables: " & tablesState.Message)
                Dim sw As New Stopwatch
                sw.Start()
                Using wc As New WaitCursor(SharedData.RasMapper)
                    ' The reporter follows the host: the console when there is no RasMapper
                    ' window, a progress window when it is visible, and the status bar when it is
                    ' hidden. A failed computation returns False before the timing message.
                    If SharedData.RasMapper Is Nothing Then
                        If Not CreatePropertyTables(sublayer, Global.Utility.Progress.ProgressReportingType.ConsoleWrite, simpleTables) Then
                            Return False
                        End If
                    ElseIf SharedData.RasMapper.Visible Then
                        If Not CreatePropertyTables(sublayer, Global.Utility.Progress.ProgressReportingType.ProgressWindow, simpleTables) Then
                            Return False
                        End If
                    Else
                        If Not CreatePropertyTables(sublayer, Global.Utility.Progress.ProgressReportingType.StatusBar, simpleTables) Then
                            Return False
                        End If
                    End If
                End Using
                sw.Stop()
                ' Elapsed milliseconds are shown in seconds; for example, 1234 ms prints as "1.23
                ' sec".
                SharedData.ReportMessage("Pipe Node '" & subLayerMessage & "' tables complete " & Format(sw.ElapsedMilliseconds / 1000, "0.00") & " sec")
            End If

        Next
        Return True
    End Function

    ''' <summary>
    ''' Turns a reporting type into a reporter that tags messages with the sublayer name in
    ''' parentheses, then calls the public overload. For ProgressWindow, the public overload runs
    ''' inside SimpleComputeWindow.Compute, and every message goes both to the window and to the
    ''' shared message log. Any other type computes with ProgressReporter.None.
    ''' </summary>
    Private Function CreatePropertyTables(subLayerIdx As Integer, progressType As Global.Utility.Progress.ProgressReportingType, Optional simpleTables As Boolean = False) As Boolean
        Dim subLayerName As String = sBaseSystem
        Dim reporter As Global.Utility.Progress.ProgressReporter = Global.Utility.Progress.ProgressReporter.None
        If progressType = Global.Utility.Progress.ProgressReportingType.ConsoleWrite Then
            reporter = Global.Utility.Progress.ProgressReporter.ConsoleWriteRasParseable.WithMessageModifier("", subLayerName.InParentheses)
        ElseIf progressType = Global.Utility.Progress.ProgressReportingType.StatusBar Then
            reporter = New Progress.SharedDataProgressReporter().WithMessageModifier("", subLayerName.InParentheses)
        ElseIf progressType = Global.Utility.Progress.ProgressReportingType.ProgressWindow Then
            Dim result As Boolean
            ' result is set inside the callback and read after Compute returns; if the callback
            ' never runs, it keeps its default of False.
            SimpleComputeWindow.Compute(Sub(rep)
                                            Dim wrep As New Global.Utility.Progress.ActionProgressReporter(
                                                Sub(i)
                                                    rep.ReportProgress(i)
                                                End Sub,
                                                Sub(msg, msgType)
                                                    rep.ReportMessage(msg, msgType)
                                                    SharedData.ReportMessage(msg)
                                                End Sub)
                                            result = CreatePropertyTables(subLayerIdx, wrep, simpleTables)
                                        End Sub, $"Computing Property Tables for {subLayerName}", SharedData.RasMapper, False)
            Return result
        End If

        Return CreatePropertyTables(subLayerIdx, reporter, simpleTables)
    End Function

    ''' <summary>
    ''' Writes the "2D Connectivity" dataset: FeatureCount rows with two integers each, holding the
    ''' node's 2D flow area index and cell ID, or -1,-1 when the node lies in no mesh perimeter. It
    ''' then stamps the sublayer group with a compute time. Returns True once it finishes.
    ''' </summary>
    Public Function CreatePropertyTables(subLayerIdx As Integer, Optional reporter As Global.Utility.Progress.ProgressReporter = Nothing, Optional simpleTables As Boolean = False) As Boolean
        Dim subLayerName As String = sBaseSystem

        If reporter Is Nothing Then reporter = Global.Utility.Progress.ProgressReporter.None

        ' Turns H5Reader logging off before the writer opens the geometry file.
        H5Reader.SetLogging(False)
        Using h5w As New H5Writer(Me.SourceFilename)

            Dim groupName As String = MakeGroupName(subLayerName)
            Dim sw As New Stopwatch
            Dim sw2 As New Stopwatch
            sw.Start()
            sw2.Start()
            reporter.ReportMessage("Processing Node Tables (1/1)")
            reporter.ReportProgress(0)

            '  Update the mesh cell column to represent current 2d surface lines
            Dim coveringArea(Geometry.D2FlowArea.FeatureCount - 1) As DistinctSpatialIndex

            ' Rows are added in feature order, so row i of the dataset belongs to node i.
            Using bw As New HDFBufferedWriter(Of Integer)(
                h5w, groupName & "/2D Connectivity", Me.FeatureCount, 2, sFeature,
                New String() {
                    "2D Flow Area ID",
                    "Cell ID"
                    }
                )

                For PointIdx As Integer = 0 To Me.FeatureCount - 1
                    Utility.Math.ProgressMod(FeatureCount)

                    ' A result of -1 is treated as the point lying outside every 2D flow area
                    ' perimeter.
                    Dim meshIndex As Integer = Geometry.MeshPerimeters.SpatialQueryFID(Point(PointIdx).PointM, 0)

                    If meshIndex <> -1 Then
                        If coveringArea(meshIndex) Is Nothing Then
                            coveringArea(meshIndex) = SharedData.GetMeshCellSpatialIndex(Geometry.D2FlowArea.Mesh(meshIndex))
                        End If

                        Dim pm As PointM = Point(PointIdx).PointM
                        ' The cell is found in the mesh of the same area index; for example, a
                        ' node in area 2, cell 57, writes the row (2, 57).
                        Dim cellIdNew As Integer = Geometry.D2FlowArea.Mesh(meshIndex).GetCell(pm)
                        bw.AddRow(meshIndex, cellIdNew)

                    Else
                        bw.AddRow(-1, -1)
                    End If
                Next
            End Using

            GC.Collect()

            sw.Stop()
            reporter.ReportProgress(100)
            sw2.Stop()
            ' The timestamp is stored as a DSS-style date string on the sublayer group, after the
            ' connectivity dataset has been written.
            Dim dateStr As String = ConvertToDSSDateTime(DateTime.Now())
            h5w.WriteAttribute(groupName, "Property Tables Last Computed", dateStr)
        End Using
        Return True
    End Function

    ''' <summary>
    ''' Fatal states come first. When the tables can be computed, the verification status is
    ''' returned as it is. Otherwise, Good becomes CantRecomputeUseOldTables, and OutOfDate or
    ''' anything else becomes FatalError with the reasons joined. CanComputePropertyTables as shown
    ''' always returns True, so the verification status is what callers get.
    ''' </summary>
    Public Function ContainsCurrentTables(subLayerIdx As Integer) As PropertyTablesState
        Dim myStatus As PropertyTablesState = Nothing
        If HasFatalPropertyTableStates(subLayerIdx, myStatus) Then Return myStatus

        Dim whyNoCompute As String = ""
        Dim canCompute As Boolean = CanComputePropertyTables(whyNoCompute)
        Dim verifyTablesStatus As PropertyTablesState = CheckPropertyTablesVerifiableStates(subLayerIdx)

        If canCompute Then Return verifyTablesStatus

        If verifyTablesStatus.Status = TablesStatus.Good Then
            Return New PropertyTablesState(TablesStatus.CantRecomputeUseOldTables, "Cannot recompute Pipe Node property tables because: " & whyNoCompute &
                                       "Existing tables appear to match this geometry, so we'll use those.")
        ElseIf verifyTablesStatus.Status = TablesStatus.OutOfDate Then
            Return New PropertyTablesState(TablesStatus.FatalError, "Cannot recompute Pipe Node property tables because: " & whyNoCompute &
                                       "Existing tables DO NOT match this geometry because: " & verifyTablesStatus.Message)
        End If

        Return New PropertyTablesState(TablesStatus.FatalError, "Cannot recompute Pipe Node property tables because: " & whyNoCompute)
    End Function

    ''' <summary>
    ''' A missing file, or a missing sublayer group or connectivity dataset, gives OutOfDate. When
    ''' both exist, the outcome is decided by ShouldRecomputePropertiesFromFilterToleranceChanges.
    ''' </summary>
    Private Function CheckPropertyTablesVerifiableStates(subLayerIdx As Integer) As PropertyTablesState
        Dim subLayerName = sBaseSystem

        If Not Global.Utility.Files.Paths.FileExistsLong(SourceFilename) Then Return New PropertyTablesState(TablesStatus.OutOfDate, "HDF geometry file does not exist.")

        Using hr As New H5Reader(SourceFilename)
            Dim groupName As String = MakeGroupName(subLayerName)

            Dim bothExist As Boolean =
                hr.ExistsAsGroup(groupName) AndAlso
                hr.ExistsAsDataset(groupName & "/2D Connectivity")

            If Not bothExist Then Return New PropertyTablesState(TablesStatus.OutOfDate, "Property tables do not exist.")

            Dim whyNoComputeString As String = ""
            If ShouldRecomputePropertiesFromFilterToleranceChanges(hr, subLayerIdx, whyNoComputeString) Then
                Return New PropertyTablesState(TablesStatus.OutOfDate, whyNoComputeString)
            End If

            ' otherwise all is good.
            Return New PropertyTablesState(TablesStatus.Good, "Pipe Node property tables are current.")

        End Using

    End Function

    ''' <summary>
    ''' returnValue is fixed at True, so this always sets msg to "Tolerances have changed." and
    ''' existing tables are reported as OutOfDate.
    ''' </summary>
    Private Function ShouldRecomputePropertiesFromFilterToleranceChanges(hr As H5Reader, subLayerIdx As Integer, ByRef msg As String) As Boolean
        Dim subLayerName As String = sBaseSystem
        Dim groupName As String = MakeGroupName(subLayerName)

        Dim returnValue As Boolean = True
        Dim whatChanged As String = "Tolerances have changed."

        If returnValue Then
            msg = whatChanged
        Else
            msg = ""
        End If
        Return returnValue
    End Function

    ''' <summary>
    ''' For example, "Base System" gives "Geometry/Pipe Nodes/Base System".
    ''' </summary>
    Private Function MakeGroupName(subLayerName As String) As String
        Return $"{HDFGroupName}/{subLayerName}"
    End Function

    ''' <summary>
    ''' Result files give NotApplicable, which EnsurePropertyTables treats as fatal. Otherwise it
    ''' returns False and leaves status as the caller passed it.
    ''' </summary>
    Private Function HasFatalPropertyTableStates(subLayerIdx As Integer, ByRef status As PropertyTablesState) As Boolean
        If Geometry.IsResultFile Then
            status = New PropertyTablesState(TablesStatus.NotApplicable, "Cannot recompute Pipe Node property tables - This is a result, not a geometry. N/A.")
            Return True
        End If

        Dim sb As New StringBuilder()

        Return False
    End Function

    ''' <summary>
    ''' myObjectAnalysis starts as Computable and is not changed, so this returns True and leaves
    ''' whyCantWeCompute as it was passed.
    ''' </summary>
    Private Function CanComputePropertyTables(ByRef whyCantWeCompute As String) As Boolean
        Const Computable As Integer = 1
        Const NotComputable As Integer = 0

        Dim myObjectAnalysis As Integer = Computable

        Dim sb As New StringBuilder()

        If myObjectAnalysis = NotComputable Then
            whyCantWeCompute = sb.ToString
        End If

        Return myObjectAnalysis <> NotComputable
    End Function

    ''' <summary>
    ''' Tables count as pinned only when the group has a nonzero "Pin Property Tables" attribute. A
    ''' missing file, group or attribute, or any exception while reading, gives False.
    ''' </summary>
    Public Function GetPinnedPropertyTables() As Boolean
        If Not Global.Utility.Files.Paths.FileExistsLong(SourceFilename) Then Return False

        Try
            Using hr As New H5Reader(SourceFilename)
                If Not hr.ExistsAsGroup(HDFGroupName) Then
                    Return False
                End If
                Dim pinvalue As Integer = 0
                If hr.TryReadAttributeScalar(HDFGroupName, "Pin Property Tables", pinvalue) Then Return pinvalue <> 0
                Return False
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns a list of Time Series of the pipe node output from a DSS Output Block
    ''' </summary>
    ''' <param name="networkName">The name of the Pipe Network Model Type: "Pipe Node SA/2D Pipe Network Links"</param>
    ''' <param name="fid">index of the pipe node</param>
    ''' <returns>List of Time Series Variable </returns>
    Public Function ReadPN_DSSHydrograph(networkName As String, fid As Integer) As List(Of TimeSeriesVariable)
        ' Same as ReadPN, but reads from the "DSS Hydrograph Output" block instead of "Base
        ' Output".
        Return ReadPN(networkName, fid, "DSS Hydrograph Output")
    End Function
    ''' <summary>
    ''' Returns the Depth, Inflow, Stage, Invert, and Ground time series for a pipe nodes on a pipe network. 
    ''' </summary>
    ''' <param name="networkName">The name of the Pipe Network Model Type: "Pipe Node SA/2D Pipe Network Links"</param>
    ''' <param name="fid">index of the pipe node</param>
    ''' <param name="outputBlock">Optional. String for the specific output block. </param>
    ''' <returns>List of Time Series Variable</returns>
    Public Function ReadPN(networkName As String, fid As Integer, Optional outputBlock As String = "Base Output") As List(Of TimeSeriesVariable)
        Dim myResults As RASResults = Geometry.Results
        If myResults Is Nothing Then Return Nothing
        Dim variables As New List(Of TimeSeriesVariable)

        ' Paths are built for "Base Output" and then redirected to the requested block by string
        ' replacement, so the output block name must appear in them literally.
        Dim depthDatasetName As String = ResultsDatasets.Unsteady.TimeSeriesOutput.PipeNodes.Depth(networkName).Replace("Base Output", outputBlock)
        Dim inflowDatasetName As String = ResultsDatasets.Unsteady.TimeSeriesOutput.PipeNodes.SurfaceInflow(networkName).Replace("Base Output", outputBlock)

        Dim depthUnits As String = ""
        Dim inflowUnits As String = ""
        Using hr As New H5Reader(Geometry.Results.SourceFilename)

            ' Units are read only when both the dataset and its "Units" attribute exist; otherwise
            ' they stay as an empty string.
            If hr.ExistsAsDataset(depthDatasetName) AndAlso hr.ExistsAsAttribute(depthDatasetName, "Units") Then hr.ReadAttributeScalar(depthDatasetName, "Units", depthUnits)
            If hr.ExistsAsDataset(inflowDatasetName) AndAlso hr.ExistsAsAttribute(inflowDatasetName, "Units") Then hr.ReadAttributeScalar(inflowDatasetName, "Units", inflowUnits)

            Dim depths As Single() = Nothing
            ' Reads the series for node fid; if there is no depth series, the whole call returns
            ' Nothing.
            myResults.ReadUnsteadyTimeSeries(depthDatasetName, fid, depths, True)
            If depths Is Nothing Then Return Nothing
            variables.Add(New TimeSeriesVariable("Depth", depthUnits, depths))

            Dim inflows As Single() = Nothing
            myResults.ReadUnsteadyTimeSeries(inflowDatasetName, fid, inflows, True)
            variables.Add(New TimeSeriesVariable("Inflow", inflowUnits, inflows))

            'add stage
            Dim stages As Single() = New Single(depths.Length - 1) {}
            'add invert to stage
            Dim invert As Double = FeatureTable().Rows(fid)(sInvert)
            Dim ground As Double = FeatureTable().Rows(fid)(sGround)
            ' Stage is depth plus the node's invert elevation; for example, depth 1.5 with invert
            ' 100.0 gives a stage of 101.5.
            For i As Integer = 0 To depths.Length - 1
                stages(i) = depths(i) + invert
            Next

            ' Stage, invert and ground all take the depth units, since they are elevations in the
            ' same length unit.
            variables.Add(New TimeSeriesVariable("Stage", depthUnits, stages))

            Dim inverts As Single() = New Single(depths.Length - 1) {}
            Dim grounds As Single() = New Single(depths.Length - 1) {}
            ' Invert and ground become constant series with the same length as depths, so they
            ' line up with the other variables when plotted.
            Global.Utility.Math.ArraySetAllVB(inverts, CSng(invert))
            Global.Utility.Math.ArraySetAllVB(grounds, CSng(ground))

            variables.Add(New TimeSeriesVariable("Invert", depthUnits, inverts))
            variables.Add(New TimeSeriesVariable("Ground", depthUnits, grounds))
        End Using
        Return variables
    End Function

    ''' <summary>
    ''' Lists the datasets under the Base System group whose "Can Plot" attribute parses as True; a
    ''' missing attribute defaults to "True". Any exception, including a failed Boolean.Parse, ends
    ''' the scan and returns the names collected so far.
    ''' </summary>
    Public Function PlottablePropertyTables() As List(Of String)
        Dim propertyTables As New List(Of String)
        Using hr As New H5Reader(SourceFilename)
            Try
                Dim subLayerName As String = sBaseSystem

                Dim groupName As String = HDFGroupName & "/" & subLayerName

                If hr.ExistsAsGroup(groupName) Then
                    Dim allDatasets As List(Of String) = hr.GetDatasetNames(groupName)
                    For Each datasetName As String In allDatasets
                        If Boolean.Parse(hr.TryReadStringAttributeScalar(groupName & "/" & datasetName, "Can Plot", "True")) Then
                            propertyTables.Add(datasetName)
                        End If
                    Next
                End If
            Catch ex As Exception
            End Try
        End Using
        Return propertyTables
    End Function

    ''' <summary>
    ''' Needs the Info and Values datasets and a "Column" attribute; otherwise it returns Nothing
    ''' and leaves columnNames and columnUnits untouched. It then returns one list for each column
    ''' from 1 onward, with that column as x and column 0 as y. For example, three columns give two
    ''' lists. Each list reopens the file.
    ''' </summary>
    Public Function ReadTable(layerName As String, propertyTableName As String, ByRef columnNames As List(Of String), ByRef columnUnits As List(Of String), Optional nodeIndexes As Integer() = Nothing) As List(Of List(Of Point2DCollection))
        If Not Global.Utility.Files.Paths.FileExistsLong(SourceFilename) Then Return Nothing
        Dim result As New List(Of List(Of Point2DCollection))
        Using hr As New H5Reader(SourceFilename)
            Dim groupName As String = $"Geometry/Pipe Nodes/{layerName}"
            Dim propertyTableInfoDataset As String = $"{groupName}/{propertyTableName} Info"
            Dim propertyTableValuesDataset As String = $"{groupName}/{propertyTableName} Values"

            If Not hr.ExistsAsGroup(groupName) Then Return Nothing
            If Not hr.ExistsAsDataset(propertyTableInfoDataset) Then Return Nothing
            If Not hr.ExistsAsDataset(propertyTableValuesDataset) Then Return Nothing
            If Not hr.ExistsAsAttribute(propertyTableValuesDataset, "Column") Then Return Nothing

            ' read column names
            columnNames = New List(Of String)
            Dim colNames As String() = Nothing
            ' colNames is reused below as the buffer for the units attribute.
            hr.ReadAttribute(propertyTableValuesDataset, "Column", colNames)
            columnNames.AddRange(colNames)

            ' read column units
            columnUnits = New List(Of String)
            If hr.ExistsAsAttribute(propertyTableValuesDataset, "Units") Then
                hr.ReadAttribute(propertyTableValuesDataset, "Units", colNames)
                columnUnits.AddRange(colNames)
            End If

            ' if we don't successfully read enough units, 
            If columnUnits.Count <> columnNames.Count Then
                ' fall back.
                columnUnits.Clear()
                columnUnits.AddRange(columnNames)
            End If

            ' cleanup units.
            For unitIdx As Integer = 0 To columnUnits.Count - 1
                If String.IsNullOrEmpty(columnUnits(unitIdx)) Then columnUnits(unitIdx) = columnNames(unitIdx)
            Next

            For xcol As Integer = 1 To columnNames.Count - 1
                result.Add(ReadTable(layerName, propertyTableName, xcol, 0, nodeIndexes))
            Next
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Opens its own reader on the source file and hands off to the reader-based overload.
    ''' </summary>
    Private Function ReadTable(layerName As String, groupPrefix As String, xcol As Integer, ycol As Integer, Optional linkIndexes As Integer() = Nothing) As List(Of Point2DCollection)
        If Not Global.Utility.Files.Paths.FileExistsLong(SourceFilename) Then Return Nothing

        Using hr As New H5Reader(SourceFilename)
            Return ReadTable(hr, layerName, groupPrefix, xcol, ycol, linkIndexes)
        End Using
    End Function

    ''' <summary>
    ''' Each Info row holds a start row and a row count in the Values dataset for one node, and each
    ''' Values row is a single-precision record ncols wide. A node with zero rows gets Nothing, so
    ''' result entries stay aligned with Info rows or with linkIndexes.
    ''' </summary>
    Private Function ReadTable(hr As H5Reader, layerName As String, groupPrefix As String, xcol As Integer, ycol As Integer, Optional linkIndexes As Integer() = Nothing) As List(Of Point2DCollection)
        Dim groupName As String = $"Geometry/Pipe Nodes/{layerName}"
        Dim propertyTableInfoDataset As String = $"{groupName}/{groupPrefix} Info"
        Dim propertyTableValuesDataset As String = $"{groupName}/{groupPrefix} Values"

        If Not hr.ExistsAsGroup(groupName) Then Return Nothing
        If Not hr.ExistsAsDataset(propertyTableInfoDataset) Then Return Nothing
        If Not hr.ExistsAsDataset(propertyTableValuesDataset) Then Return Nothing

        Dim result As New List(Of Point2DCollection)

        ' Read the info table, containing the offsets and lengths for each link.
        Dim info(,) As Integer = New Integer(0, 0) {}
        hr.ReadDataset(propertyTableInfoDataset, info)

        If linkIndexes Is Nothing Then
            ' load all link property tables
            Dim values(,) As Single = Nothing
            ' With no index list, the whole Values dataset is read once and sliced in memory.
            hr.ReadDataset($"{propertyTableValuesDataset}", values)
            Dim ncols As Integer = values.GetLength(1)

            result.Capacity = info.GetLength(0)
            For i As Integer = 0 To info.GetLength(0) - 1
                Dim pn As Point2DCollection = Nothing
                Dim location As Integer = info(i, 0)
                Dim count As Integer = info(i, 1)
                If count > 0 Then
                    Dim xy(count - 1, ncols - 1) As Single
                    ' BlockCopy counts in bytes, and a Single is 4 bytes; for example, a start row
                    ' of 10 with ncols 3 begins at byte 120 and copies count*3*4 bytes.
                    Buffer.BlockCopy(values, location * ncols * 4, xy, 0, xy.Length * 4)
                    pn = New Point2DCollection(xy, xcol, ycol)
                End If

                result.Add(pn)
            Next
        Else
            ' load property tables for specific links.
            result.Capacity = linkIndexes.Count
            ' With an index list, only each requested node's rows are read from the file, and
            ' results follow the order of linkIndexes; each index must be a valid Info row.
            For Each i As Integer In linkIndexes
                Dim pn As Point2DCollection = Nothing
                If info(i, 1) > 0 Then
                    Dim xy(0, 0) As Single
                    hr.ReadRows(groupName & "/" & groupPrefix & " Values", info(i, 0), info(i, 1), xy)
                    pn = New Point2DCollection(xy, xcol, ycol)
                End If
                result.Add(pn)
            Next
        End If

        Return result
    End Function

End Class
