' Defines the geometry layer of pipe links as a polyline feature layer bound to a RAS geometry and
' its HDF file. Features and managed attribute columns load from and save to the group
' "Geometry/Pipe Links". From each link's Shape_1, Dia_Height and Roughness columns it builds
' depth, area, wetted perimeter and n property tables under "Geometry/Pipe Links/Base System".
' EnsurePropertyTables first checks whether stored tables are current through
' ContainsCurrentTables, then calls CreatePropertyTables with a progress reporter suited to the
' host. The ReadTable overloads read those tables back as point collections, and ReadPL builds
' upstream and downstream time series from the geometry's results file.
Imports RasMapperLib.Utilities
Imports H5Assist
Imports Utility.Extensions
Imports System.ComponentModel
Imports RasMapperLib.Names
Imports RasMapperLib.Names.ResultsDatasets.Unsteady.TimeSeriesOutput
Imports RasMapperLib.Names.ResultsDatasets.Unsteady.TimeSeriesOutput.PipeLinks
Imports Utility
Imports Utility.Misc
Imports Utility.Files
Imports Utility.Files.Paths
Imports Utility.Progress
Imports RasMapperLib.Progress

'''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
''' <summary>
''' Single Layer of Pipe Links - Could include more layers in the future
''' </summary>
''' <remarks></remarks>
Public Class RASPipeLinks
    Inherits PolylineFeatureLayer
    Implements IGeometryLayer

    ''' <summary>
    ''' Root HDF group for this layer; loading, saving, migration and every property-table path are
    ''' built from it.
    ''' </summary>
    Public Const DefaultHDFGroupName As String = "Geometry/Pipe Links"
    Public Const PolylineDatasetName As String = "Geometry/Pipe Links/Polyline"

    ''' <summary>
    ''' Sub-layer name and HDF subgroup under which the property tables are written and looked up.
    ''' </summary>
    Public Const sBaseSystem As String = "Base System" 'Only current supported layer to compute tables

    ''' <summary>
    ''' Name of the attribute on the table group that records the area-depth tolerance used when the
    ''' tables were built.
    ''' </summary>
    Public Const sAreaDepthTol As String = "Area Depth Tolerance"

    ''' <summary>
    ''' Names of feature-table columns that table building reads per link; a missing Shape_1,
    ''' Dia_Height or Roughness column is a fatal table state.
    ''' </summary>
    Public Const sShape1 As String = "Shape_1"
    Public Const sDiaHeight As String = "Dia_Height"
    Public Const sAreaDepth As String = "Area Depth"

    ' All Shape types: Circular Box Egg Gothic Arch Horseshoe Rectangle Ovoid Lined\ Circular\ CSP CSP-Arch Concrete\ D-Box Semicircular
    '   for now at least, use Dia_Height, and Area Depth to populate for a Circular

    Public Const sRoughness As String = "Roughness"
    ''' <summary>
    ''' Invert elevation columns that ReadPL adds to depth series to get stages.
    ''' </summary>
    Public Const sUSInvert As String = "US_Invert"
    Public Const sDSInvert As String = "DS_Invert"

    Private _Geometry As RASGeometry
    ''' <summary>
    ''' Never changed in this class, so edits are always forwarded to the parent.
    ''' </summary>
    Private _ForwardEditRequestsToParent As Boolean = True 'Most layers follow this logic; Not sure about Lateral/Conn as we can't move or change the attributes


    Public ReadOnly Property CanAddOrRemoveAttributeColumns() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' The layer's source file is the geometry's HDF file, so table reads and writes go to the same
    ''' file as the geometry.
    ''' </summary>
    Public Sub New(geometry As RASGeometry)
        MyBase.New("Pipe Links", geometry.SourceFilename, True, True)
        _Geometry = geometry
    End Sub

    Public ReadOnly Property Geometry() As RASGeometry Implements IGeometryLayer.Geometry
        Get
            Return _Geometry
        End Get
    End Property

    Public Overrides ReadOnly Property ForwardEditRequestsToParent() As Boolean
        Get
            Return _ForwardEditRequestsToParent
        End Get
    End Property

    Public ReadOnly Property HDFGroupName As String Implements IGeometryLayer.HDFGroupName
        Get
            Return DefaultHDFGroupName
        End Get
    End Property

    ''' <summary>
    ''' A missing group leaves the layer empty; any exception is kept in ErrorMessage instead of
    ''' being thrown, so a bad file does not stop geometry loading.
    ''' </summary>
    Public Sub HDFLoadFeatureTable(hr As H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
        Try
            If Not hr.ExistsAsGroup(HDFGroupName) Then Return

            ' Polylines are read before the managed columns so attribute rows can line up with
            ' existing features.
            ReadPolyFeatures(Me, hr, PolylineDatasetName)

            Dim attrPath As String = HDFGroupName & "/Attributes"
            ReadManagedColumnMetadata(hr, HDFGroupName & "/Managed Columns")
            ReadManagedColumns(hr, attrPath)
        Catch ex As Exception
            ErrorMessage = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' pass through to filewriter function for group
    ''' </summary>
    Public Sub HDFSaveFeatureTable(hw As H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
        ' With no features the whole group is deleted, so stale links and property tables don't
        ' stay in the file.
        If FeatureCount() = 0 Then
            hw.Delete(HDFGroupName)
            Return
        End If

        ' The group must exist before the polyline and attribute datasets are written beneath it.
        hw.CreateGroup(HDFGroupName)

        WritePolylineFeatures(Me, hw, PolylineDatasetName)

        Dim attrPath As String = HDFGroupName & "/Attributes"
        WriteManagedColumns(hw, attrPath)
        WriteManagedColumnMetadata(hw, HDFGroupName & "/Managed Columns")

    End Sub

    ''' <summary>
    ''' Copies the whole pipe-link group, property tables included, from reader to writer, first
    ''' removing any existing copy in the destination so the source fully replaces it.
    ''' </summary>
    Public Shared Sub Migrate(h5r As H5Reader, h5w As H5Writer)

        If Not h5r.ExistsAsGroup(DefaultHDFGroupName) Then Return

        If h5w.ExistsAsGroup(DefaultHDFGroupName) Then h5w.Delete(DefaultHDFGroupName)
        h5r.CopyTo(h5w, DefaultHDFGroupName, DefaultHDFGroupName)
        Return

    End Sub

    Protected Overrides Sub LoadContextMenuItems(sender As Object, e As CancelEventArgs)
        MyBase.LoadContextMenuItems(sender, e)

        ' The menu action forces a recompute with verbose messages off and full tables, reporting
        ' through the default path.
        ContextMenuStrip.Items.Add("Compute Pipe Link Property Tables", Nothing,
           Sub(ob, ev)
               EnsurePropertyTables(True, False, False, Nothing)
           End Sub
        )

    End Sub

    ''' <summary>
    ''' Tolerance depends only on the unit system: 0.01 for English units (feet), 0.003 otherwise
    ''' (metres).
    ''' </summary>
    Public Shared Function DefaultAreaDepthFilterTol() As Single
        If SharedData.Units = unitType.English Then
            Return 0.01 'ft
        End If
        Return 0.003 'm
    End Function

#Region "PropertyTables"

    ''' <summary>
    '''   Makes sure that all the property tables are up-to-date.
    ''' </summary>
    ''' <returns>Returns False if there was an error.</returns>
    ''' <remarks>
    '''  Will also recompute if the tolerance values have changed.
    ''' </remarks>
    Public Function EnsurePropertyTables(Optional forceRecompute As Boolean = False, Optional verboseMessages As Boolean = True,
                                         Optional simpleTables As Boolean = False, Optional prog As ProgressReporter = Nothing) As Boolean

        ' Outside debug mode nothing is checked or computed and the call still reports success.
        If Not SharedData.DebugMode Then
            Return True
        End If

        If prog Is Nothing Then prog = ProgressReporter.None
        ' An empty layer has nothing to tabulate and counts as success; pinned tables are reported
        ' and also kept as they are.
        If FeatureCount() = 0 Then Return True
        If GetPinnedPropertyTables() Then SharedData.ReportMessage("Did not recompute property tables - Tables are pinned. You may unpin via RasMapper or deleting this geometry .hdf file.") : Return True

        'Compute property tables for each subLayer
        For xx As Integer = 0 To 0
            ' The loop runs once, for index 0, the only sub-layer, so every message names the base
            ' system.
            Dim sStructureType As String = sBaseSystem
            Dim tState As PropertyTablesState = ContainsCurrentTables(xx)

            Dim recalc As Boolean = False

            ' Fatal or not-applicable states stop the whole call with False before any recompute
            ' decision.
            If tState.Status = TablesStatus.FatalError OrElse tState.Status = TablesStatus.NotApplicable Then
                SharedData.ReportMessage(sStructureType & ": " & tState.Message,, True)
                Return False
            End If
            ' A forced recompute rebuilds good or out-of-date tables but still keeps tables that
            ' cannot be recomputed; any other status leaves recalc False.
            If forceRecompute Then
                Select Case tState.Status
                    Case TablesStatus.Good, TablesStatus.OutOfDate
                        recalc = True
                    Case TablesStatus.CantRecomputeUseOldTables
                        SharedData.ReportMessageGreen("NOTE! " & sStructureType & ": " & tState.Message, False, True)
                        recalc = False
                End Select

            ElseIf tState.Status = TablesStatus.OutOfDate Then
                ' Without forcing, only out-of-date tables are rebuilt; good tables just give an
                ' optional status message.
                recalc = True
            ElseIf tState.Status = TablesStatus.CantRecomputeUseOldTables Then
                SharedData.ReportMessageGreen("NOTE! " & sStructureType & ": " & tState.Message, False, False)
                recalc = False
            ElseIf verboseMessages Then
                SharedData.ReportMessage(sStructureType & ": " & tState.Message,, False)
                recalc = False
            Else
                recalc = False
            End If


            If recalc Then
                SharedData.ReportMessage("Computing Pipe Link '" & sStructureType & "' tables: " & tState.Message)

                Dim sw = Stopwatch.StartNew()

                ' The reporter is chosen by host: no RasMapper window writes parseable console
                ' output, a visible window gets a compute window, and a hidden one reports through
                ' shared status and progress.
                Using New WaitCursor(SharedData.RasMapper)
                    If SharedData.RasMapper Is Nothing Then
                        If Not CreatePropertyTables(xx, ProgressReportingType.ConsoleWithRasParseable, simpleTables) Then Return False
                    ElseIf SharedData.RasMapper.Visible Then
                        If Not CreatePropertyTables(xx, ProgressReportingType.SimpleComputeWindow, simpleTables) Then Return False
                    Else
                        If Not CreatePropertyTables(xx, ProgressReportingType.SharedDataAsStatusAndProgress, simpleTables) Then Return False
                    End If
                End Using

                sw.Stop()
                ' Elapsed time is shown in seconds with two decimals, e.g. 1234 ms shows as
                ' "1.23".
                SharedData.ReportMessage("Pipe link '" & sStructureType & "' tables complete " & Format(sw.ElapsedMilliseconds / 1000.0, "0.00") & " sec")
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Turns a reporting type into a concrete ProgressReporter whose messages carry the sub-layer
    ''' name in parentheses, then calls the public overload; unknown types fall back to no
    ''' reporting.
    ''' </summary>
    Private Function CreatePropertyTables(subLayerIdx As Integer, progressType As ProgressReportingType, Optional simpleTables As Boolean = False) As Boolean
        Dim sN As String = sBaseSystem

        If progressType = ProgressReportingType.ConsoleWithRasParseable Then
            Dim prog = ProgressReporter.ConsoleWriteRasParseable.WithMessageModifier("", sN.InParentheses)
            Return CreatePropertyTables(subLayerIdx, prog, simpleTables)

        ElseIf progressType = ProgressReportingType.SharedDataAsStatusAndProgress Then
            Dim prog = New SharedDataProgressReporter().WithMessageModifier("", sN.InParentheses)
            Return CreatePropertyTables(subLayerIdx, prog, simpleTables)
        ElseIf progressType = ProgressReportingType.SimpleComputeWindow Then
            Dim didSucceed As Boolean
            ' The window's reporter sends each message both to the compute window and to the
            ' shared message log; the build result comes back through didSucceed, which the lambda
            ' sets.
            SimpleComputeWindow.Compute(Sub(rep)
                                            Dim windowReporter As New ActionProgressReporter(
                                                Sub(i) rep.ReportProgress(i),
                                                Sub(msg, msgType)
                                                    rep.ReportMessage(msg, msgType)
                                                    SharedData.ReportMessage(msg, False, False)
                                                End Sub)
                                            didSucceed = CreatePropertyTables(subLayerIdx, windowReporter, simpleTables)
                                        End Sub,
                                        "Computing Property Tables for " & sN, SharedData.RasMapper, False)
            Return didSucceed
        End If

        Return CreatePropertyTables(subLayerIdx, ProgressReporter.None, simpleTables)
    End Function

    ''' <summary>
    ''' Writes the table datasets for every feature straight into the geometry file, then stamps the
    ''' group with the tolerance and a compute time; it returns True on completion, and errors are
    ''' thrown rather than returned as False.
    ''' </summary>
    Public Function CreatePropertyTables(subLayerIdx As Integer, Optional reporter As ProgressReporter = Nothing,
                                                         Optional simpleTables As Boolean = False) As Boolean
        Dim sN = sBaseSystem
        If reporter Is Nothing Then reporter = ProgressReporter.None()
        ' This value is written as the group's tolerance attribute, which
        ' ShouldRecomputePropertiesFromFilterToleranceChanges later compares.
        Dim filterTol As Single = DefaultAreaDepthFilterTol()

        'Turn off logging so that the progress will not be clobbered.
        H5Reader.SetLogging(False)
        Using h5 As New H5Writer(SourceFilename)
            ' With the base system this resolves to "Geometry/Pipe Links/Base System".
            Dim pltGroupName As String = MakeGroupName(sN)
            Dim tAll As New Stopwatch
            Dim sw = Stopwatch.StartNew

            tAll.Start()

            reporter.ReportMessage("Processing Link Tables (1/1)")
            reporter.ReportProgress(0)

            ' Each link gets nIntervals + 1 rows, at depths 0, dh/10, ..., dh, so 11 rows per
            ' link.
            Dim nIntervals As Integer = 10

            '  Now build the tables
            Using h5XsInfo As New HDFBufferedWriter(Of Integer)(h5, pltGroupName & "/Link Property Table Info",
                                                    FeatureCount(), 2, sFeature, {"Starting Index", "Count"})

                ' The values dataset starts with no rows and grows by one row per AddRow call; its
                ' units attribute lists depth, area, wetted perimeter and n in the same column
                ' order.
                Using h5XsValues As New HDFBufferedWriter(Of Single)(h5, pltGroupName & "/Link Property Table Values",
                                                                 0, 4, "row", {"Depth", "Area", "WP", "n"})
                    h5.WriteAttribute(pltGroupName & "/Link Property Table Values", "Units",
                                      {SharedData.ShortLengthUnits, SharedData.ShortAreaUnitsHDFSafe, SharedData.ShortLengthUnits, SharedData.ShortManningsNUnits})

                    For i = 0 To FeatureCount() - 1
                        Utility.Math.ProgressMod(FeatureCount())
                        ' Shape_1 and Dia_Height are converted without checks, so a null or
                        ' non-numeric cell throws and ends the build.
                        Dim shape As Integer = CInt(FeatureTable.Rows(i)(sShape1))
                        Dim dh As Double = CDbl(FeatureTable.Rows(i)(sDiaHeight))

                        Dim po As AffineFeature
                        ' Only Shape_1 = 1 is handled, as a circle of radius Dia_Height / 2
                        ' centred at the origin; any other shape code throws.
                        If shape = 1 Then
                            po = New Ellipse(New PointM(0, 0), dh / 2, EllipseSection.All)
                        Else
                            Throw New NotImplementedException
                        End If

                        'Add the depth, area, wetted perimeter and n to the table.
                        For j = 0 To nIntervals
                            If shape = 1 Then
                                Dim pc As Ellipse = po
                                ' Full-pipe area and perimeter come from the radius and diameter,
                                ' e.g. dh = 2 gives area pi and perimeter 2 pi.
                                Dim fullArea As Double = System.Math.PI * pc.RadiusX ^ 2
                                Dim fullWP As Double = dh * System.Math.PI
                                If j = nIntervals Then
                                    h5XsValues.AddRow(CSng(dh), CSng(fullArea), CSng(fullWP), CSng(FeatureTable.Rows(i)(sRoughness)))
                                ElseIf j = 0 Then
                                    ' The empty pipe is written as exact zeros rather than
                                    ' computed from a zero-height chord.
                                    h5XsValues.AddRow(0, 0, 0, CSng(FeatureTable.Rows(i)(sRoughness)))
                                Else
                                    ' Depth is measured from the pipe bottom, e.g. dh = 2 and j =
                                    ' 7 give depth 1.4.
                                    Dim depth As Double = dh / nIntervals * j
                                    ' The chord height is relative to the centre: with the centre
                                    ' at 0 and radius 1, depth 1.4 puts the chord at y = 0.4.
                                    Dim y As Double = pc.Center.Y - pc.RadiusX + depth
                                    Dim segment As New SegmentM(New PointM(pc.Center.X - pc.RadiusX, y),
                                                                New PointM(pc.Center.X + pc.RadiusX, y))

                                    Dim theta As Double = Double.NaN
                                    ' theta is passed in as NaN and the arc-perimeter call then
                                    ' gets the same variable, so both values come from the same
                                    ' chord.
                                    Dim area As Double = pc.ComputeAreaOfMinorSegmentFromChord(segment, theta)

                                    Dim wp As Double = pc.ComputeArcPerimeterUsingChord(segment, theta)

                                    ' Above the centre the segment returned is the dry cap, so the
                                    ' wetted values are the full values minus the cap, e.g. wet
                                    ' area = pi - cap area.
                                    If y > pc.Center.Y Then
                                        area = (fullArea / 2 - area) + (fullArea / 2)
                                        wp = (fullWP / 2 - wp) + (fullWP / 2)
                                    End If

                                    h5XsValues.AddRow(CSng(depth), CSng(area), CSng(wp), CSng(FeatureTable.Rows(i)(sRoughness)))
                                End If

                            End If
                        Next j

                        ' Index rows point into the values dataset, e.g. link 3 starts at row 33
                        ' with 11 rows.
                        h5XsInfo.AddRow((nIntervals + 1) * i, nIntervals + 1)

                    Next i  'Section Index

                End Using  'h5XsValues
            End Using  'h5XsInfo

            GC.Collect()
            tAll.Stop()

            reporter.ReportProgress(100)

            sw.Stop()

            ' These attributes are written only after both buffered writers are disposed, so they
            ' describe a complete table set.
            h5.WriteAttribute(Of Single)(pltGroupName, sAreaDepthTol, filterTol)
            Dim p = Utility.DSS.ConvertToDSSDateTime(DateTime.Now)
            h5.WriteAttribute(Of String)(pltGroupName, "Property Tables Last Computed", p)

        End Using

        Return True
    End Function

    ''' <summary>
    '''   Given a structure (layer), check to see if the property tables are up-to-date with the current Feature Table.
    ''' </summary>
    ''' <returns>PropertyTablesState object which has a status member (Good, FatalError, CantRecomputeUseOldTables(good))</returns>
    Public Function ContainsCurrentTables(subLayerIdx As Integer) As PropertyTablesState
        'Check the following:  
        ' Unsupported table type
        ' Tolerance changed
        Dim fatalState As PropertyTablesState = Nothing
        ' Fatal feature-table problems or a results file take priority over freshness checks.
        If HasFatalPropertyTableStates(subLayerIdx, fatalState) Then
            Return fatalState
        End If

        'Check to see if we can recompute
        Dim whyCantWeCompute As String = ""
        Dim canCompute = CanComputePropertyTables(whyCantWeCompute) '< no state info

        'Check to see if the tables need to be recomputed
        Dim verifyRes As PropertyTablesState = CheckPropertyTablesVerifiableStates(subLayerIdx)

        ' When tables can be recomputed the freshness result is returned unchanged; otherwise
        ' current tables are downgraded to a usable warning and out-of-date or missing ones become
        ' fatal.
        If canCompute Then
            Return verifyRes
        ElseIf verifyRes.Status = TablesStatus.Good Then
            'not an error as the current tables match geometry; warning
            Return New PropertyTablesState(TablesStatus.CantRecomputeUseOldTables, "Cannot recompute Pipe Link property tables because: " & whyCantWeCompute & "Existing tables appear to match this geometry, so we'll use those.")
        ElseIf verifyRes.Status = TablesStatus.OutOfDate Then
            Return New PropertyTablesState(TablesStatus.FatalError, "Cannot recompute Pipe Link property tables because: " & whyCantWeCompute & "Existing tables DO NOT match this geometry because: " & verifyRes.Message)
        Else
            'error
            Return New PropertyTablesState(TablesStatus.FatalError, "Cannot recompute Pipe Link property tables because: " & whyCantWeCompute)
        End If

    End Function

    ''' <summary>
    '''   Checks that the property tables exist and have the same filter tolerance as in the geometry.
    '''   Only works if the tables exist in the hdf file.
    ''' </summary>
    Private Function CheckPropertyTablesVerifiableStates(subLayerIdx As Integer) As PropertyTablesState
        Dim sN = sBaseSystem

        ' A missing geometry file or missing table group and info dataset count as out of date, so
        ' EnsurePropertyTables will build them.
        If Not FileExistsLong(SourceFilename) Then
            Return New PropertyTablesState(TablesStatus.OutOfDate, "HDF geometry file does not exist.")
        Else
            Using hr As New H5Reader(SourceFilename)
                'Does the feature layer and tables exist?

                Dim pltGroupName As String = MakeGroupName(sN)

                If Not (hr.ExistsAsGroup(pltGroupName) AndAlso hr.ExistsAsDataset(pltGroupName & "/Link Property Table Info")) _
                   Then
                    Return New PropertyTablesState(TablesStatus.OutOfDate, "Property tables do not exist.")
                End If

                ' Are the tolerance settings the same?
                Dim whyNot As String = ""
                ' Existing tables are current only when the stored tolerance still matches; a
                ' mismatch carries the explanation as its message.
                If ShouldRecomputePropertiesFromFilterToleranceChanges(hr, subLayerIdx, whyNot) Then
                    Return New PropertyTablesState(TablesStatus.OutOfDate, whyNot)
                End If

                Return New PropertyTablesState(TablesStatus.Good, "Pipe Links property tables are current.")
            End Using
        End If

    End Function

    ''' <summary>
    ''' Returns True and fills msg with a line per change when the stored tolerance differs from the
    ''' current one; otherwise msg is set to an empty string.
    ''' </summary>
    Private Function ShouldRecomputePropertiesFromFilterToleranceChanges(hr As H5Reader, subLayerIdx As Integer,
                                                                                        ByRef msg As String) As Boolean

        Dim sN As String = sBaseSystem
        Dim newState As Boolean = False
        Dim message As String = "Tolerances have changed."

        Dim chkAndReport As New Action(Of String, Single)(
            Sub(tolName, cur)
                ' An absent attribute reads as NaN and is replaced by the default tolerance, with
                ' a note added to the message.
                Dim prev As Single = hr.TryReadSingleAttributeScalar(sN, tolName, Single.NaN)
                If Single.IsNaN(prev) Then
                    message &= Environment.NewLine & tolName & " was not found in geometry, using default value of  " &
                           DefaultAreaDepthFilterTol.ToString.InSingleQuotes
                    prev = DefaultAreaDepthFilterTol()
                End If

                ' The comparison is exact on Single values, so any stored difference at all
                ' triggers a recompute.
                If prev <> cur Then
                    message &= Environment.NewLine & tolName & " changed from " & prev.ToString.InSingleQuotes & " to " & cur.ToString.InSingleQuotes
                    newState = True
                End If
            End Sub
            )

        ' The current value compared against is the unit-dependent default.
        chkAndReport(sAreaDepthTol, DefaultAreaDepthFilterTol())

        If newState Then
            msg = message
        Else
            msg = ""
        End If

        Return newState

    End Function

    ''' <summary>
    ''' Sub-layer group path, e.g. "Base System" gives "Geometry/Pipe Links/Base System".
    ''' </summary>
    Private Function MakeGroupName(subLayerName As String) As String
        Return HDFGroupName & "/" & subLayerName
    End Function

    Private Function HasFatalPropertyTableStates(subLayerIdx As Integer,
                                                 ByRef status As PropertyTablesState) As Boolean

        ' Results files are always reported as not applicable before any column checks.
        If Me.Geometry.IsResultFile Then
            'Too many asserts about existence of stuff in the hdf-file that doesn't make sense for a results file.
            status = New PropertyTablesState(TablesStatus.NotApplicable, "Cannot recompute Pipe Link property tables - This is a result, not a geometry. N/A.")
            Return True
        End If

        Dim tol As Single = DefaultAreaDepthFilterTol()
        Dim result As New Text.StringBuilder
        Dim noErrors As Boolean = True
        ' Every problem is appended to one message so a single report lists all missing columns
        ' and a bad tolerance together.
        If tol < 0.0F OrElse Single.IsNaN(tol) Then
            result.AppendLine("Area Depth Tolerance must be >= 0. (0=Off, Default=" & DefaultAreaDepthFilterTol.ToString & ")")
            noErrors = False ' "There are errors in the feature table"
        End If

        If Not FeatureTable.Columns.Contains(sShape1) Then
            result.AppendLine("Need a column called Shape_1")
            noErrors = False
        End If

        If Not FeatureTable.Columns.Contains(sDiaHeight) Then
            result.AppendLine("Need a column called Dia_Height")
            noErrors = False
        End If

        If Not FeatureTable.Columns.Contains(sRoughness) Then
            result.AppendLine("Need a column called Roughness")
            noErrors = False
        End If


        If Not noErrors Then
            status = New PropertyTablesState(TablesStatus.FatalError, result.ToString)
            Return True
        End If

        Return False
    End Function


    Private Function CanComputePropertyTables(ByRef whyCantWeCompute As String) As Boolean
        Dim nErrors As Integer = 1 'To many to count input checks that will stop us from computing. Need to keep it simple.

        Dim msg As New Text.StringBuilder


        If nErrors = 0 Then whyCantWeCompute = msg.ToString

        Return nErrors <> 0
    End Function

    ''' <summary>
    ''' Tables count as pinned only when the group carries a non-zero "Pin Property Tables"
    ''' attribute; a missing file, group or attribute, or any read error, gives False.
    ''' </summary>
    Public Function GetPinnedPropertyTables() As Boolean
        If Not FileExistsLong(SourceFilename) Then Return False

        Try
            Using hr As New H5Reader(SourceFilename)
                If Not hr.ExistsAsGroup(HDFGroupName) Then Return False

                Dim pinned As Integer = 0
                If hr.TryReadAttributeScalar(HDFGroupName, "Pin Property Tables", pinned) Then
                    If pinned = 0 Then Return False
                    Return True
                End If
            End Using
        Catch ex As Exception
        End Try

        Return False
    End Function

#End Region


    ''' <summary>
    ''' Same as ReadPL but with every dataset path pointed at the "DSS Hydrograph Output" block.
    ''' </summary>
    Public Function ReadPL_DSSHydrograph(networkName As String, fid As Integer) As List(Of TimeSeriesVariable)
        Return ReadPL(networkName, fid, "DSS Hydrograph Output")
    End Function

    ''' <summary>
    ''' Returns depth, flow, stage and invert series at the upstream and downstream ends of link
    ''' fid, or Nothing when there are no results or no upstream depth data.
    ''' </summary>
    Public Function ReadPL(networkName As String, fid As Integer, Optional outputBlock As String = "Base Output") As List(Of TimeSeriesVariable)
        Dim rasR = Geometry.Results
        If rasR Is Nothing Then Return Nothing

        ' Output paths are built for "Base Output" and retargeted by plain text replacement, so
        ' outputBlock must be a sibling block name.
        Dim mDepthUS = DepthUS(networkName).Replace("Base Output", outputBlock)
        Dim mDepthDS = DepthDS(networkName).Replace("Base Output", outputBlock)

        Dim mFlowUS = FlowUS(networkName).Replace("Base Output", outputBlock)
        Dim mFlowDS = FlowDS(networkName).Replace("Base Output", outputBlock)


        Dim result As New List(Of TimeSeriesVariable)

        Dim xUnits As String = ""
        Dim yUnits As String = ""

        Using hr As New H5Assist.H5Reader(Geometry.Results.SourceFilename)
            ' Depth units also label stage and invert series, and flow units label both flow
            ' series; an absent Units attribute leaves the label empty.
            If hr.ExistsAsDataset(mDepthUS) AndAlso hr.ExistsAsAttribute(mDepthUS, "Units") Then
                hr.ReadAttributeScalar(mDepthUS, "Units", xUnits)
            End If
            If hr.ExistsAsDataset(mFlowUS) AndAlso hr.ExistsAsAttribute(mFlowUS, "Units") Then
                hr.ReadAttributeScalar(mFlowUS, "Units", yUnits)
            End If

            Dim depthUsValues As Single() = Nothing
            rasR.ReadUnsteadyTimeSeries(mDepthUS, fid, depthUsValues, True)
            ' Only the upstream depth is checked for Nothing; the other three series are used as
            ' read.
            If depthUsValues Is Nothing Then Return Nothing 'Either bad column or link does not have output data (no depth at any time) at this line.
            result.Add(New TimeSeriesVariable("Depth US", xUnits, depthUsValues))

            Dim depthDsValues As Single() = Nothing
            rasR.ReadUnsteadyTimeSeries(mDepthDS, fid, depthDsValues, True)
            result.Add(New TimeSeriesVariable("Depth DS", xUnits, depthDsValues))

            Dim flowUsValues As Single() = Nothing
            rasR.ReadUnsteadyTimeSeries(mFlowUS, fid, flowUsValues, True)
            result.Add(New TimeSeriesVariable("Flow US", yUnits, flowUsValues))

            Dim flowDsValues As Single() = Nothing
            rasR.ReadUnsteadyTimeSeries(mFlowDS, fid, flowDsValues, True)
            result.Add(New TimeSeriesVariable("Flow DS", yUnits, flowDsValues))

            ' Stage arrays are sized from the depth series but filled up to the flow series
            ' length, so the flow and depth series must be equally long.
            Dim stageUs(depthUsValues.Length - 1) As Single
            Dim stageDs(depthDsValues.Length - 1) As Single

            ' fid indexes the feature table directly, so feature ids must match row order in the
            ' results.
            Dim invertUs As Double = CDbl(FeatureTable.Rows(fid)(sUSInvert))
            Dim invertDs As Double = CDbl(FeatureTable.Rows(fid)(sDSInvert))

            For xx = 0 To flowUsValues.Length - 1
                ' Stage is depth plus invert, e.g. depth 2.3 over an invert of 100.5 gives 102.8.
                stageUs(xx) = CSng(depthUsValues(xx) + invertUs)
                stageDs(xx) = CSng(depthDsValues(xx) + invertDs)
            Next

            result.Add(New TimeSeriesVariable("Stage HW", xUnits, stageUs))
            result.Add(New TimeSeriesVariable("Stage TW", xUnits, stageDs))

            Dim usInv(depthUsValues.Length - 1) As Single
            Dim dsInv(depthDsValues.Length - 1) As Single
            ' Invert series repeat the constant invert at every time step so they can be plotted
            ' beside the stage series.
            Global.Utility.Math.ArraySetAllVB(usInv, CSng(invertUs))
            Global.Utility.Math.ArraySetAllVB(dsInv, CSng(invertDs))

            result.Add(New TimeSeriesVariable("Invert US", xUnits, usInv))
            result.Add(New TimeSeriesVariable("Invert DS", xUnits, dsInv))

        End Using

        Return result
    End Function

#Region "ReadTable"

    ''' <summary>
    ''' Lists dataset names under the base-system group whose "Can Plot" attribute is absent (read
    ''' as "True") or parses as True.
    ''' </summary>
    Public Function AvailablePropertyTables() As List(Of String)
        Dim result As New List(Of String)

        Using hr As New H5Reader(SourceFilename)
            Try

                Dim sBS = sBaseSystem
                Dim attrPath = HDFGroupName & "/" & sBS

                If hr.ExistsAsGroup(attrPath) Then
                    Dim potentialTables = hr.GetDatasetNames(attrPath)

                    For Each pt In potentialTables
                        ' An unparsable attribute value throws, and the catch returns whatever
                        ' names were collected before it.
                        Select Case Boolean.Parse(hr.TryReadStringAttributeScalar(attrPath & "/" & pt, "Can Plot", "True"))
                            Case True
                                result.Add(pt)
                        End Select
                    Next
                End If

            Catch ex As Exception
            End Try
        End Using

        Return result
    End Function

    ''' <summary>
    ''' Reads every link's table as point collections; e.g. propertyTableName "Link Property Table"
    ''' under layer "Base System" reads ".../Base System/Link Property Table Info" and "... Values".
    ''' </summary>
    Public Function ReadTable(layerName As String, propertyTableName As String,
                                ByRef columnNames As List(Of String), ByRef columnUnits As List(Of String),
                                Optional linkIndexes As Integer() = Nothing) As List(Of List(Of Point2DCollection))
        ' Nothing is returned when the file, group, either dataset or the "Column" attribute is
        ' missing; the ByRef lists are filled only after those checks pass.
        If Not FileExistsLong(SourceFilename) Then Return Nothing

        Dim result As New List(Of List(Of Point2DCollection))

        Using hr As New H5Reader(SourceFilename)

            'Check for existence of property tables (not present before June 2012)
            Dim layerGroup As String = HDFGroupName & "/" & layerName
            Dim subLayerIndexInfo As String = layerGroup & "/" & propertyTableName & " Info"
            Dim subLayerTableGroupPrefix As String = layerGroup & "/" & propertyTableName & " Values"

            If Not hr.ExistsAsGroup(layerGroup) Then Return Nothing
            If Not hr.ExistsAsDataset(subLayerIndexInfo) Then Return Nothing
            If Not hr.ExistsAsDataset(subLayerTableGroupPrefix) Then Return Nothing

            'We now know that these datasets and groups are present

            If Not hr.ExistsAsAttribute(subLayerTableGroupPrefix, "Column") Then Return Nothing

            columnNames = New List(Of String)
            Dim s As String() = Nothing
            hr.ReadAttribute(Of String)(subLayerTableGroupPrefix, "Column", s)
            columnNames.AddRange(s)

            columnUnits = New List(Of String)
            If hr.ExistsAsAttribute(subLayerTableGroupPrefix, "Units") Then
                'Note, we may not always have units for a column (e.g. "Selected" YES/NO)
                hr.ReadAttribute(Of String)(subLayerTableGroupPrefix, "Units", s)
                columnUnits.AddRange(s)
            End If

            'Add in the column names if the units information isn't present.
            'usually this indicates that this is for some random (non HEC-RAS) geometry .hdf file that doesn't use the normal conventions.
            If columnUnits.Count <> columnNames.Count Then
                ' When units are missing or their count differs, column names stand in as units so
                ' both lists keep the same length.
                columnUnits.Clear()
                columnUnits.AddRange(columnNames)
            End If

            'useful to always have something in the units string
            For xx = 0 To columnUnits.Count - 1
                ' Empty unit strings also fall back to the column name so each column has a label.
                If String.IsNullOrEmpty(columnUnits(xx)) Then columnUnits(xx) = columnNames(xx)
            Next


            'We now know that all the geoms and info has been computed. Reading data.
            For i = 1 To columnNames.Count - 1
                ' Each list pairs column i with column 0 as x and y; with columns Depth, Area, WP,
                ' n this gives three lists, one each for area, WP and n against depth.
                result.Add(ReadTable(layerName, propertyTableName, i, 0, linkIndexes))
            Next
        End Using

        Return result
    End Function

    ''' <summary>
    ''' Opens the geometry file for one read and delegates; it returns Nothing if the file is
    ''' absent.
    ''' </summary>
    Private Function ReadTable(layerName As String, groupPrefix As String, xcol As Integer, ycol As Integer, Optional linkIndexes As Integer() = Nothing) As List(Of Point2DCollection)
        If Not FileExistsLong(SourceFilename) Then Return Nothing

        Using hr As New H5Reader(SourceFilename)
            Return ReadTable(hr, layerName, groupPrefix, xcol, ycol, linkIndexes)
        End Using

    End Function

    ''' <summary>
    ''' Returns one entry per link (or per requested index), each Nothing when that link has zero
    ''' rows.
    ''' </summary>
    Private Function ReadTable(hr As H5Reader,
  layerName As String, groupPrefix As String,
  xcol As Integer, ycol As Integer,
  Optional linkIndexes As Integer() = Nothing) As List(Of Point2DCollection)

        'Check for existence of property tables (not present before June 2012)
        Dim layerGroup As String = HDFGroupName & "/" & layerName
        Dim subLayerIndexInfo As String = layerGroup & "/" & groupPrefix & " Info"
        Dim subLayerTableGroupPrefix As String = layerGroup & "/" & groupPrefix & " Values"

        If Not hr.ExistsAsGroup(layerGroup) Then Return Nothing
        If Not hr.ExistsAsDataset(subLayerIndexInfo) Then Return Nothing
        If Not hr.ExistsAsDataset(subLayerTableGroupPrefix) Then Return Nothing

        'We now know that these datasets and groups are present
        Dim result As New List(Of Point2DCollection)
        ' Each info row is (starting row, row count) into the values dataset.
        Dim info As Integer(,) = New Integer(0, 0) {}
        hr.ReadDataset(subLayerIndexInfo, info)

        ' With no index list the whole values dataset is read once and sliced in memory; with a
        ' list only the needed rows are read from the file.
        If linkIndexes Is Nothing Then
            Dim all As Single(,) = Nothing
            hr.ReadDataset(subLayerTableGroupPrefix, all)

            Dim nCols As Integer = all.GetLength(1)

            result.Capacity = info.GetLength(0)
            For i = 0 To info.GetLength(0) - 1
                Dim subData As Point2DCollection = Nothing

                Dim startIndex As Integer = info(i, 0)
                Dim count As Integer = info(i, 1)

                If count > 0 Then
                    ' The slice offset is in bytes, 4 per Single, e.g. start 33 with 4 columns is
                    ' byte 528, and 11 rows copy 176 bytes.
                    Dim s(count - 1, nCols - 1) As Single

                    'Relies on rectangular arrays being stored row by row, as read by hr.ReadRows.
                    Buffer.BlockCopy(all, startIndex * nCols * 4, s, 0, s.Length * 4)

                    subData = New Point2DCollection(s, xcol, ycol)
                End If
                result.Add(subData)
            Next
        Else
            ' Results follow the order of linkIndexes, duplicates included, and each index must be
            ' a valid info row.
            result.Capacity = linkIndexes.Count
            For Each i In linkIndexes
                '0 based array. using .hdf file as source of truth
                Dim subData As Point2DCollection = Nothing
                If info(i, 1) > 0 Then
                    Dim s As Single(,) = New Single(0, 0) {}
                    ' Reads just count rows from the starting row of the values dataset for this
                    ' link.
                    hr.ReadRows(HDFGroupName & "/" & layerName & "/" & groupPrefix & " Values", info(i, 0), info(i, 1), s)

                    subData = New Point2DCollection(s, xcol, ycol)
                End If
                result.Add(subData)
            Next
        End If

        Return result
    End Function

#End Region


End Class
