' Holds the structures of a river geometry as a polyline feature layer and links each structure to
' its result data. LoadDefaultAttributeColumns builds the attribute table: editable weir inputs,
' read-only upstream and downstream descriptors, and an invisible cache of result time series. The
' HDF load and save methods move polylines and managed columns under one group. A feature's name
' is its connection name, or else river, reach and station. That name, through the
' Get*VariablesDataset methods, picks the result dataset paths that the right-click plots, breach
' drawing and flow hydrographs read. ComputeSetConnectivity maps an element layer's segments onto
' the upstream and downstream 2D mesh cells.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports RasMapperLib.Oxy
Imports System.Drawing
Imports System.Windows.Forms
Imports Utility.DataTableExtensions
Imports Utility
Imports Utility.Extensions
''' <summary>
''' Rows of this layer are the structures. Layers derived from it reuse the same row index as fid,
''' so the accessors here serve them too.
''' </summary>
Public Class StructureLayer
    Inherits PolylineFeatureLayer
    Implements IGeometryLayer, INodeConnectionLayer, IProvideWidth, IEnforceBreaklineLayer, IStructureLayer

#Region "Constants"

    ''' <summary>
    ''' One key that names both the static plot option added in GetStaticPlotOptions and the render
    ''' override set in LoadDefaultAttributeColumns, which ties the option to the polygon drawing.
    ''' </summary>
    Public Const sPlotAsPolygon As String = "Plot as Polygon"

    Public Const sInlineStructure As String = "Inline Structure"
    Public Const sLateralStructure As String = "Lateral Structure"

    Public Const sSA2DConnection As String = "SA/2D Connection"

    Public Const sStructures As String = "Structures"

    ''' <summary>
    ''' The three weir columns are declared FreeRange, so users can edit them. The remaining managed
    ''' columns are GrayedOut and only display structure information.
    ''' </summary>
    Private Const sWeirWidth As String = "Weir Width"
    Private Const sWeirUSSlope As String = "Weir US Slope"
    Private Const sWeirDSSlope As String = "Weir DS Slope"

    Private Const sCulverts As String = "Culverts"
    Private Const sGates As String = "Gates"
    Private Const sRCPoints As String = "RC Points"

    Private Const sOutletTimeSeries As String = "Outlet Time Series"

    Private Const sSNNID As String = "SNET Node Index"

    ''' <summary>
    ''' The upstream and downstream side descriptors. A type of "2D" together with the SA/2D name is
    ''' what GetStructureUSMesh and GetStructureDSMesh use to find a mesh.
    ''' </summary>
    Private Const sUSType As String = "US Type"
    Private Const sUSRiver As String = "US River"
    Private Const sUSReach As String = "US Reach"
    Private Const sUSRiverStation As String = "US River Station"
    Private Const sUSSA2D As String = "US SA/2D"
    Private Const sDSType As String = "DS Type"
    Private Const sDSRiver As String = "DS River"
    Private Const sDSReach As String = "DS Reach"
    Private Const sDSRiverStation As String = "DS River Station"
    Private Const sDSSA2D As String = "DS SA/2D"
    ''' <summary>
    ''' The column that caches the list returned by ReadResultVariables. See GetTimeSeriesVariables.
    ''' </summary>
    Private Const sTSVariables As String = "Time Series Variables"

#End Region

    ''' <summary>
    ''' Created in LoadDefaultAttributeColumns, so it stays Nothing until the default columns have
    ''' been loaded.
    ''' </summary>
    Private _polygonRenderModifier As RenderPolylineAsPolygonModifier(Of StructureLayer)

    ''' <summary>
    ''' The base layer gets the fixed layer name and the geometry's source file. The geometry itself
    ''' is kept for result access and for the 2D flow area lookup.
    ''' </summary>
    Public Sub New(geometry As RASGeometry)
        MyBase.New(sStructures, geometry.SourceFilename)
        _Geometry = geometry
    End Sub

    Public Overrides Property SimpleFeatureTypeName As String = "Structure"

    Private _Geometry As RASGeometry
    Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry
        Get
            Return _Geometry
        End Get
    End Property

    Public Overrides ReadOnly Property DefaultLayerName As String
        Get
            Return sStructures
        End Get
    End Property

    ''' <summary>
    ''' Neither flag is changed anywhere in this class, so the layer always reports that it uses a
    ''' brush and never allows editing.
    ''' </summary>
    Private _UsesBrush As Boolean = True
    Public Overrides ReadOnly Property UsesBrush As Boolean
        Get
            Return _UsesBrush
        End Get
    End Property
    Private _AllowEditing As Boolean = False
    Public Overrides ReadOnly Property AllowEditing As Boolean
        Get
            Return _AllowEditing
        End Get
    End Property

    ''' <summary>
    ''' Each breakline spacing setting has a table column name and a separate disk name, exposed
    ''' through IEnforceBreaklineLayer. Only near repeats uses the same text for both.
    ''' </summary>
    Private _NearSpacingColumnName As String = "Near Spacing"
    Public ReadOnly Property NearSpacingColumnName As String Implements IEnforceBreaklineLayer.NearSpacingColumnName
        Get
            Return _NearSpacingColumnName
        End Get
    End Property
    Private _NearSpacingDiskName As String = "Cell Spacing Near"
    Public ReadOnly Property NearSpacingDiskName As String Implements IEnforceBreaklineLayer.NearSpacingDiskName
        Get
            Return _NearSpacingDiskName
        End Get
    End Property
    Private _FarSpacingColumnName As String = "Far Spacing"
    Public ReadOnly Property FarSpacingColumnName As String Implements IEnforceBreaklineLayer.FarSpacingColumnName
        Get
            Return _FarSpacingColumnName
        End Get
    End Property
    Private _FarSpacingDiskName As String = "Cell Spacing Far"
    Public ReadOnly Property FarSpacingDiskName As String Implements IEnforceBreaklineLayer.FarSpacingDiskName
        Get
            Return _FarSpacingDiskName
        End Get
    End Property

    Private _NearRepeatsColumnName As String = "Near Repeats"
    Public ReadOnly Property NearRepeatsColumnName As String Implements IEnforceBreaklineLayer.NearRepeatsColumnName
        Get
            Return _NearRepeatsColumnName
        End Get
    End Property
    Private _NearRepeatsDiskName As String = "Near Repeats"
    Public ReadOnly Property NearRepeatsDiskName As String Implements IEnforceBreaklineLayer.NearRepeatsDiskName
        Get
            Return _NearRepeatsDiskName
        End Get
    End Property

    ''' <summary>
    ''' Column order matters here. The base and common columns come first, then the weir inputs, the
    ''' read-only info columns, the breakline columns and the hidden cache. The polygon modifier is
    ''' built last, because it refers to the weir width column by name.
    ''' </summary>
    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()

        Me.InitializeCommonColumns()

        AddManagedAttributeColumn(sWeirWidth, sWeirWidth, GetType(Single), Nothing, DataColumnViewState.FreeRange)
        AddManagedAttributeColumn(sWeirUSSlope, sWeirUSSlope, GetType(Single), Nothing, DataColumnViewState.FreeRange)
        AddManagedAttributeColumn(sWeirDSSlope, sWeirDSSlope, GetType(Single), Nothing, DataColumnViewState.FreeRange)
        '  Data columns for showing structure info
        AddManagedAttributeColumn(sCulverts, sCulverts, GetType(Integer), Nothing, DataColumnViewState.GrayedOut)
        AddManagedAttributeColumn(sGates, sGates, GetType(Integer), Nothing, DataColumnViewState.GrayedOut)
        AddManagedAttributeColumn(sRCPoints, sRCPoints, GetType(Integer), Nothing, DataColumnViewState.GrayedOut)

        AddManagedAttributeColumn(sOutletTimeSeries, "Outlet TS", GetType(String), Nothing, DataColumnViewState.GrayedOut)

        AddManagedAttributeColumn(sSNNID, "SNN ID", GetType(Integer), Nothing, DataColumnViewState.GrayedOut)

        AddManagedAttributeColumn(sUSType, sUSType, GetType(String), Nothing, DataColumnViewState.GrayedOut)
        AddManagedAttributeColumn(sUSRiver, sUSRiver, GetType(String), Nothing, DataColumnViewState.GrayedOut)
        AddManagedAttributeColumn(sUSReach, sUSReach, GetType(String), Nothing, DataColumnViewState.GrayedOut)
        AddManagedAttributeColumn(sUSRiverStation, "US RS", GetType(String), Nothing, DataColumnViewState.GrayedOut)
        AddManagedAttributeColumn(sUSSA2D, sUSSA2D, GetType(String), Nothing, DataColumnViewState.GrayedOut)

        AddManagedAttributeColumn(sDSType, sDSType, GetType(String), Nothing, DataColumnViewState.GrayedOut)
        AddManagedAttributeColumn(sDSRiver, sDSRiver, GetType(String), Nothing, DataColumnViewState.GrayedOut)
        AddManagedAttributeColumn(sDSReach, sDSReach, GetType(String), Nothing, DataColumnViewState.GrayedOut)
        AddManagedAttributeColumn(sDSRiverStation, "DS RS", GetType(String), Nothing, DataColumnViewState.GrayedOut)
        AddManagedAttributeColumn(sDSSA2D, sDSSA2D, GetType(String), Nothing, DataColumnViewState.GrayedOut)


        Me.InitializeBreaklineColumns()
        ' Invisible because it holds a list object rather than a displayable value. It is filled
        ' lazily by GetTimeSeriesVariables.
        AddAttributeColumn(sTSVariables, GetType(List(Of TimeSeriesVariable)), viewState:=DataColumnViewState.Invisible)

        ' Polylines are widened into polygons using the Weir Width column. GetWidth reads the same
        ' column, with NaN where no value can be read.
        _polygonRenderModifier = New RenderPolylineAsPolygonModifier(Of StructureLayer)(Me, {sWeirWidth}, True)

        ' Registered as a before-normal-render override, so the polygon is drawn under the usual
        ' polyline when the Plot as Polygon option is on.
        SetRenderOverride(sPlotAsPolygon, _polygonRenderModifier, FeatureLayer.RenderOverrideType.BeforeNormalRender)
    End Sub


    Public Const HDFGroupName As String = "Geometry/Structures"
    Private ReadOnly Property IGeometryLayer_HDFGroupName As String Implements IGeometryLayer.HDFGroupName
        Get
            Return HDFGroupName
        End Get
    End Property

    ''' <summary>
    ''' Loads only when the group and both the Centerline Info and Attributes datasets exist.
    ''' Otherwise the layer is left unchanged. Geometry is read first, then the managed attribute
    ''' columns for those features.
    ''' </summary>
    Protected Sub HDFLoadFeatureTable(hr As H5Assist.H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
        If hr.ExistsAsGroup(HDFGroupName) AndAlso
            hr.ExistsAsDataset("Geometry/Structures/Centerline Info") AndAlso
            hr.ExistsAsDataset("Geometry/Structures/Attributes") Then
            HDF5Storage.ReadPolyFeatures(Me, hr, "Geometry/Structures/Centerline", False, False)

            ReadManagedColumns(hr, "Geometry/Structures/Attributes")
        End If
    End Sub
    ''' <summary>
    ''' A layer with no features deletes the whole group, so structures removed from the layer are
    ''' not left in the file. Otherwise the geometry is written before the managed columns,
    ''' mirroring the load order.
    ''' </summary>
    Protected Sub HDFSaveFeatureTable(hw As H5Assist.H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
        If Me.FeatureCount = 0 Then
            hw.Delete(HDFGroupName)
        Else
            hw.CreateGroup(HDFGroupName)

            HDF5Storage.WritePolylineFeatures(Me, hw, "Geometry/Structures/Centerline")

            WriteManagedColumns(hw, "Geometry/Structures/Attributes")
        End If
    End Sub


    ''' <summary>
    ''' Adds Plot as Polygon, off by default, after the base options.
    ''' </summary>
    Public Overrides Function GetStaticPlotOptions() As List(Of PlotOption)
        Dim plotOps = MyBase.GetStaticPlotOptions()

        plotOps.Add(New PlotOption(sPlotAsPolygon, "", False))

        Return plotOps
    End Function


    ''' <summary>
    ''' For each feature of the element layer, GetStructureIndex gives the structure row in this
    ''' layer. That row's upstream and downstream meshes are then intersected with the element's US
    ''' and DS segments. The cell lists are stored on the element layer. The result is True only if
    ''' every checked segment was fully covered by mesh cells.
    ''' </summary>
    Public Function ComputeSetConnectivity(Of T As {PolylineFeatureLayer, IPolylineStructureElementLayer, IGeometryLayer}) _
                    (lyr As T, Optional ByVal prog As Global.Utility.Progress.ProgressReporter = Nothing) As Boolean
        ' A missing reporter is replaced by ProgressReporter.None so that ReportError can be
        ' called unconditionally below.
        If prog Is Nothing Then prog = Global.Utility.Progress.ProgressReporter.None


        Dim bError As Boolean = False

        ' The loop does not stop at the first error. Every element gets its cell lists set, and
        ' all coverage problems are reported in one pass.
        For i = 0 To lyr.FeatureCount - 1

            Dim structureID = lyr.GetStructureIndex(i)

            Dim USMesh = Me.GetStructureUSMesh(structureID)
            Dim DSMesh = Me.GetStructureDSMesh(structureID)


            Dim listUS As List(Of MeshFV2D.ProfileCellRange) = Nothing
            If USMesh IsNot Nothing Then
                Dim seg = lyr.GetUSSegment(i)
                listUS = USMesh.CellsUnderSegment(seg)

                ' Coverage check: the station spans of the returned cell ranges must add up to the
                ' segment length within 0.001. Example: a 50-unit segment whose ranges cover 0-20
                ' and 20-49.5 sums to 49.5, so the gap of 0.5 is reported as an error.
                If System.Math.Abs(listUS.Sum(Function(a) a.StationEnd - a.StationStart) - seg.Length) > 0.001 Then
                    prog.ReportError(lyr.GetFeatureName(i) & " on structure " & Me.GetFeatureName(structureID) & " does not entirely intersect the upstream area " & Me.GetUSSA2DName(structureID))
                    bError = True
                End If

            End If
            ' This runs outside the mesh check. A side with no 2D mesh stores Nothing, and a
            ' partly covered segment still stores its partial list.
            lyr.SetUSCellList(i, listUS)

            Dim listDS As List(Of MeshFV2D.ProfileCellRange) = Nothing
            If DSMesh IsNot Nothing Then
                Dim seg = lyr.GetDSSegment(i)

                listDS = DSMesh.CellsUnderSegment(seg)

                ' The same 0.001 coverage test as upstream, applied to the downstream segment and
                ' the DS SA/2D area.
                If System.Math.Abs(listDS.Sum(Function(a) a.StationEnd - a.StationStart) - seg.Length) > 0.001 Then
                    prog.ReportError(lyr.GetFeatureName(i) & " on structure " & Me.GetFeatureName(structureID) & " does not entirely intersect the downstream area " & Me.GetDSSA2DName(structureID))
                    bError = True
                End If

            End If
            lyr.SetDSCellList(i, listDS)
        Next

        ' The return value only signals failure; details have already gone to the progress
        ' reporter.
        Return Not bError
    End Function


    ''' <summary>
    ''' The base menu items are added first, and the structure plot items are appended after them.
    ''' </summary>
    Protected Overrides Sub OnFeatureRightClicked(fid As Integer, hitPt As PointM, cms As ContextMenuStrip)
        MyBase.OnFeatureRightClicked(fid, hitPt, cms)
        StructureLayerBaseRightClick(Me, fid, hitPt, cms)
    End Sub

    ''' <summary>
    ''' Counts the layers derived from this one (lateral, inline, bridge, SA/2D views) that are in an edit session.
    ''' </summary>
    Public Property IsEditingDataSemaphore As Integer = 0

    ''' <summary>
    ''' The structure items of the right-click menu, shared by this layer and the layers derived from it
    ''' (they show rows of this layer, so fid is the same).
    ''' </summary>
    Public Sub StructureLayerBaseRightClick(lyr As FeatureLayer, fid As Integer, hitPt As PointM, cms As ContextMenuStrip)
        ' Items are added only for a result file whose results are loaded, because every variable
        ' read and every date array below comes from Geometry.Results.
        If Me.Geometry.IsResultFile AndAlso Me.Geometry.Results IsNot Nothing Then
            ' Builds one submenu for a group of variables. Flow variables are gathered into one
            ' combined plot entry, stage variables into another, and each remaining variable gets
            ' its own entry. A group with nothing to plot is still added, but disabled.
            Dim plotVariableGroup As Action(Of ToolStripMenuItem, String, List(Of TimeSeriesVariable), DateTime()) = _
                             Sub(parent As ToolStripMenuItem, name As String, tsvs As List(Of TimeSeriesVariable), dates As DateTime())
                                 Dim tsi As New ToolStripMenuItem(name)

                                 If tsvs IsNot Nothing Then
                                     Dim unitsEqual As Func(Of String, String, Boolean) = Function(s1 As String, s2 As String) String.Equals(s1, s2, StringComparison.CurrentCultureIgnoreCase)
                                     ' A variable counts as flow when its units are cfs, m3/s or
                                     ' cms, compared case-insensitively in the current culture.
                                     Dim flowvars = (From tt In tsvs Where unitsEqual(tt.Units, "cfs") OrElse unitsEqual(tt.Units, "m3/s") OrElse unitsEqual(tt.Units, "cms")).ToList
                                     ' Stage is detected by name, not by units. A variable that
                                     ' matches both tests appears in both the Flow and the Stage
                                     ' plot.
                                     Dim stagevars = (From tt In tsvs Where tt.VariableName.ToLower.Contains("stage")).ToList
                                     If flowvars.Count > 0 Then
                                         tsi.DropDownItems.Add("  Flow", Nothing, Sub(ob As Object, ev As EventArgs) Me.PlotTimeSeriesVariables(fid, dates, "Flow", flowvars))
                                     End If
                                     If stagevars.Count > 0 Then
                                         tsi.DropDownItems.Add("  Stage", Nothing, Sub(ob As Object, ev As EventArgs) Me.PlotTimeSeriesVariables(fid, dates, "Stage", stagevars))
                                     End If
                                     ' The loop variable var is declared inside the loop body, so
                                     ' each click handler captures its own variable rather than
                                     ' the last one.
                                     For ivar = 0 To tsvs.Count - 1
                                         Dim var = tsvs(ivar)
                                         If Not flowvars.Contains(var) AndAlso Not stagevars.Contains(var) Then
                                             tsi.DropDownItems.Add("  " & var.VariableName, Nothing, Sub(ob As Object, ev As EventArgs) Me.PlotTimeSeriesVariable(fid, dates, var))
                                         End If
                                     Next
                                 End If

                                 parent.DropDownItems.Add(tsi)
                                 If Not tsi.HasDropDownItems Then tsi.Enabled = False
                             End Sub

            ' The top-level Plot Structure Variables entry appears only when structure variables
            ' exist. Breaching and weir groups are read only in that case.
            Dim strvars = Me.ReadResultVariables(fid)

            If Not strvars.IsNullOrEmpty Then
                Dim plotBase As New ToolStripMenuItem("  Plot Structure Variables", Nothing)
                cms.Items.Add(plotBase)

                Dim brchvars = Me.ReadBreachingVariables(fid)

                Dim weirvars = Me.ReadWeirVariables(fid)

                ' All three groups share the results profile dates as their time axis.
                plotVariableGroup.Invoke(plotBase, "Structure Variables", strvars, Geometry.Results.ProfileDateTimes)

                plotVariableGroup.Invoke(plotBase, "Breaching Variables", brchvars, Geometry.Results.ProfileDateTimes)

                plotVariableGroup.Invoke(plotBase, "Weir Variables", weirvars, Geometry.Results.ProfileDateTimes)

            End If

        End If
    End Sub

    Private Sub PlotFlowHydrograph(fid As Integer)

        Dim sTitle As String = "Flow Across " & GetFeatureName(fid).InSingleQuotes()

        ' Reads the per-interface flows and sums them into a single series per time step. Nothing
        ' means the dataset could not be found.
        Dim data = ReadAggregatedFlowHydrograph(fid)

        If data Is Nothing Then
            MessageBox.Show("Could not read structure flow data from disk.")
            Return
        End If

        ' Plots one named series against the results profile dates, in the shared flow units.
        Dim plot As New PlotTimeSeries("Flow Hydrograph", SharedData.RasMapper)
        plot.SetMultiTimeSeries({GetFeatureName(fid)}, "Flow", SharedData.FlowUnits,
                                 {Me.Geometry.Results.ProfileDateTimes},
                                 New List(Of Single())() From {data})
        plot.Show()
    End Sub

    ''' <summary>
    ''' Sums across the second dimension of the flow array. Example: with 3 time steps and 2
    ''' interfaces, a row of 10 and 5 becomes 15. The result has one value per row of the array.
    ''' </summary>
    Private Function ReadAggregatedFlowHydrograph(fid As Integer) As Single()
        Dim data As Single(,) = Nothing
        Me.ReadFlowHydrograph(fid, data)

        If data Is Nothing Then Return Nothing

        Dim aggFlow(data.GetLength(0) - 1) As Single

        For iTime = 0 To aggFlow.Length - 1
            Dim flow As Single = 0
            For [interface] = 0 To data.GetLength(1) - 1
                flow += data(iTime, [interface])
            Next
            aggFlow(iTime) = flow
        Next
        Return aggFlow
    End Function

    ''' <summary>
    ''' Leaves data untouched when the geometry is not a result file or the dataset is missing. The
    ''' caller therefore passes Nothing and tests for Nothing afterwards.
    ''' </summary>
    Private Sub ReadFlowHydrograph(fid As Integer, ByRef data As Single(,))

        If Geometry.IsResultFile Then
            Using h5r As New H5Assist.H5Reader(Geometry.Results.SourceFilename)

                Dim datasetName = ""

                ' Dataset selection follows the same three cases as GetStructureVariablesDataset:
                ' internal connection, external connection, or lateral structure.
                If Me.IsConnection(fid) Then
                    If Me.IsConnectionInternal(fid) Then
                        datasetName = Names.ResultsDatasets.Unsteady.TimeSeriesOutput.SA2DConnections.FlowSegments(Me.GetUSSA2DName(fid), GetFeatureName(fid))
                    Else
                        datasetName = Names.ResultsDatasets.Unsteady.TimeSeriesOutput.SA2DConnections.FlowSegments(GetFeatureName(fid))
                    End If
                Else
                    datasetName = Names.ResultsDatasets.Unsteady.TimeSeriesOutput.LateralStructures.FlowSegments(GetFeatureName(fid))
                End If


                If h5r.ExistsAsDataset(datasetName) Then
                    h5r.ReadDataset(datasetName, data)
                End If

            End Using

        End If

    End Sub


    Public Sub ComputeStructureIDs()

    End Sub

    ''' <summary>
    ''' Breach sections are drawn after the normal features so that they sit on top.
    ''' </summary>
    Public Overrides Sub PlotLayer(plot As Plot, g As Graphics)
        MyBase.PlotLayer(plot, g)

        ' Plot all breached sections for active Profile
        If Not Geometry.IsResultFile Then
            Exit Sub
        End If

        Dim checkedResMaps = Geometry.Results.FindAllMaps().Where(Function(m) m.Checked)
        ' Breaches are drawn only when exactly one results map is checked and it is a profile map,
        ' because a single profile index is needed to pick the breach width.
        If checkedResMaps.Count = 1 Then

            Dim resMap As RASResultsMap = checkedResMaps.First()

            If resMap.IsProfile Then

                Dim prIndex As Integer = resMap.ProfileIndex

                Dim breachStartStation As Single() = Nothing
                Dim breachEndStation As Single() = Nothing
                ' Returns NaN for every structure that has no usable breach data, so the loop
                ' below can simply skip those structures.
                Me.ReadAllBreachesStartEnd(prIndex, breachStartStation, breachEndStation)

                For iStruct = 0 To FeatureCount() - 1

                    Dim polyline = Me.GetPolyline(iStruct)
                    ' An invalid polyline is skipped before indexing the breach arrays. The arrays
                    ' still have one entry per feature, so the indexes stay aligned.
                    If RasMapperLib.Polyline.IsValidPolyline(polyline) Then

                        Dim breachStarti = breachStartStation(iStruct)
                        Dim breachEndi = breachEndStation(iStruct)

                        If Not Single.IsNaN(breachStarti) AndAlso
                           Not Single.IsNaN(breachEndi) Then

                            ' The breach stations are measured along the structure polyline, so a
                            ' subsection between them gives the breached span.
                            polyline.PolylineSubsection(breachStarti, breachEndi).PlotFeature(plot, g, _breachSymb)

                        End If

                    End If

                Next

            End If

        End If

    End Sub

    ''' <summary>
    ''' A red pen 5 wide, laid on the base symbology, used only for breach subsections.
    ''' </summary>
    Private _breachSymb As Symbology = DefaultSettings.Symbologies.Base.GetModified(New Pen(Brushes.Red, 5))

    ''' <summary>
    ''' Computes breach start and end stations for all structures at one profile, reading from a
    ''' single open file. Both arrays are Nothing when there are no features or the geometry is not
    ''' a result file.
    ''' </summary>
    Private Sub ReadAllBreachesStartEnd(profileIdx As Integer,
                                 ByRef breachStartStation() As Single,
                                 ByRef breachEndStation() As Single)


        breachStartStation = Nothing
        breachEndStation = Nothing


        If FeatureCount() = 0 Then Return


        If Not Geometry.IsResultFile Then Return


        ' NaN marks "no breach" for any structure that fails one of the checks below.
        ReDim breachStartStation(FeatureCount() - 1)
        ReDim breachEndStation(FeatureCount() - 1)
        For i = 0 To FeatureCount() - 1
            breachStartStation(i) = Single.NaN
            breachEndStation(i) = Single.NaN
        Next

        ' One reader is opened for the whole loop and passed to ReadBreachingVariables, so that
        ' call does not open the file again for each structure.
        Using h5r As New H5Assist.H5Reader(SourceFilename)

            For iStruct = 0 To FeatureCount() - 1

                Dim structurePath As String = Me.GetStructureVariablesDataset(iStruct)
                Dim breachPath = Me.GetBreachingVariablesDataset(iStruct)

                ' Get starting weir station for this structure
                ' Get the breach centerline 
                ' Get the "bottom width" time series for current profile
                ' breach start = bc - d_weir - b/2
                ' breach end = bc - d_weir + b/2

                If RasMapperLib.Polyline.IsValidPolyline(Me.GetPolyline(iStruct)) AndAlso
                    h5r.ExistsAsDataset(structurePath) AndAlso
                     h5r.ExistsAsDataset(breachPath) Then

                    Dim startingWeirStation As Single
                    ' Each attribute must be read successfully before moving on. The centerline
                    ' must also not be NaN, otherwise that structure keeps its NaN stations.
                    If h5r.TryReadAttributeScalar(structurePath, "Starting Weir Sta", startingWeirStation) Then
                        Dim breachCenterline As Single
                        If h5r.TryReadAttributeScalar(breachPath, "Centerline Breach", breachCenterline) AndAlso
                            Not Single.IsNaN(breachCenterline) Then

                            'Parse the series of breach structure variables
                            'get the bottom width time series
                            'get the width value at the current profile
                            Dim brchvars = Me.ReadBreachingVariables(iStruct, h5r)
                            If Not brchvars.IsNullOrEmpty Then
                                Dim bv = brchvars.FirstOrDefault(Function(tsv) tsv.VariableName = "Bottom-Width")
                                ' The profile index must fall within the Bottom-Width series. Only
                                ' a positive width produces a breach span.
                                If bv IsNot Nothing AndAlso Not bv.TimeSeries.IsNullOrEmpty AndAlso bv.TimeSeries.Count > profileIdx Then
                                    Dim bottomWidthInStruct = bv.TimeSeries(profileIdx)
                                    If Not Single.IsNaN(bottomWidthInStruct) AndAlso bottomWidthInStruct > 0 Then

                                        ' Example: centerline at 150, starting weir station 100,
                                        ' bottom width 20. That gives a start of 150 - 100 - 10 =
                                        ' 40 and an end of 60, measured from the start of the
                                        ' weir.
                                        Dim s1 = breachCenterline - startingWeirStation - (0.5F * bottomWidthInStruct)
                                        Dim s2 = breachCenterline - startingWeirStation + (0.5F * bottomWidthInStruct)

                                        breachStartStation(iStruct) = s1
                                        breachEndStation(iStruct) = s2
                                    End If
                                End If
                            End If

                        End If
                    End If

                End If
            Next

        End Using
    End Sub

    ''' <summary>
    ''' The same computation as ReadAllBreachesStartEnd, for one feature. It returns False at the
    ''' first missing item, and the ByRef stations are set only when it returns True.
    ''' </summary>
    Friend Function TryReadBreachStartEnd(fid As Integer, profileIdx As Integer,
                                           ByRef breachStartStation As Single, ByRef breachEndStation As Single) As Boolean
        Dim structurePath = GetStructureVariablesDataset(fid)
        Dim breachPath = GetBreachingVariablesDataset(fid)

        If Not RasMapperLib.Polyline.IsValidPolyline(Me.GetPolyline(fid)) Then
            Return False
        End If

        Using h5r As New H5Assist.H5Reader(SourceFilename)
            If Not h5r.ExistsAsDataset(structurePath) Then
                Return False
            End If
            If Not h5r.ExistsAsDataset(breachPath) Then
                Return False
            End If

            Dim startingWeirStation As Single
            If Not h5r.TryReadAttributeScalar(structurePath, "Starting Weir Sta", startingWeirStation) Then
                Return False
            End If

            Dim breachCenterline As Single
            If Not h5r.TryReadAttributeScalar(breachPath, "Centerline Breach", breachCenterline) Then
                Return False
            End If

            ' Unlike the all-structures version, a NaN centerline is taken as 0 here instead of
            ' ending the computation.
            If Single.IsNaN(breachCenterline) Then
                breachCenterline = 0
            End If

            'Parse the series of breach structure variables
            'get the bottom width time series
            'get the width value at the current profile
            Dim brchvars = Me.ReadBreachingVariables(fid, h5r)
            If brchvars.IsNullOrEmpty Then
                Return False
            End If

            Dim bv = brchvars.FirstOrDefault(Function(tsv) tsv.VariableName = "Bottom-Width")
            If bv Is Nothing Then
                Return False
            End If

            ' A width series that is empty or shorter than profileIdx + 1 gives no value for this
            ' profile.
            If bv.TimeSeries.IsNullOrEmpty OrElse bv.TimeSeries.Count <= profileIdx Then
                Return False
            End If

            Dim bottomWidthInStruct = bv.TimeSeries(profileIdx)
            If Single.IsNaN(bottomWidthInStruct) Then
                Return False
            End If

            If bottomWidthInStruct <= 0 Then
                Return False
            End If

            ' Example: centerline 30, starting weir station 10, width 8 gives stations 16 to 24.
            breachStartStation = breachCenterline - startingWeirStation - (0.5F * bottomWidthInStruct)
            breachEndStation = breachCenterline - startingWeirStation + (0.5F * bottomWidthInStruct)
            Return True
        End Using

    End Function

    ''' <summary>
    ''' The connection name wins when present. Otherwise the name joins river, reach and station
    ''' with single spaces, for example "River Reach 1200". This name feeds every result dataset
    ''' path, so changing it moves where results are read from.
    ''' </summary>
    Public Overrides Function GetFeatureName(fid As Integer) As String
        Dim connectionName As String = Me.GetConnectionName(fid)

        If Not String.IsNullOrEmpty(connectionName) Then
            Return connectionName
        End If

        Return Me.GetRiverName(fid) & " " & Me.GetReachName(fid) & " " & Me.GetRiverStationName(fid)
    End Function

    ''' <summary>
    ''' Used for labels; adds the structure type in parentheses after the name.
    ''' </summary>
    Public Overrides Function GetFeatureDisplayLabel(fid As Integer) As String
        Return GetFeatureName(fid) & " (" & Me.GetStructureType(fid) & ")"
    End Function

    ''' <summary>
    ''' Nothing for a geometry that is not a result file. Otherwise the variables are read from the
    ''' results file at the structure variables dataset path.
    ''' </summary>
    Public Function ReadResultVariables(fid As Integer) As List(Of TimeSeriesVariable)
        If Not Geometry.IsResultFile Then
            Return Nothing
        End If

        Return ReadVariableUnitDataset(Geometry.Results.SourceFilename, GetStructureVariablesDataset(fid))
    End Function

    ''' <summary>
    ''' When a reader is supplied, it is reused instead of opening the results file by name.
    ''' ReadAllBreachesStartEnd and TryReadBreachStartEnd rely on this.
    ''' </summary>
    Public Function ReadBreachingVariables(fid As Integer, Optional h5r As H5Assist.H5Reader = Nothing) As List(Of TimeSeriesVariable)
        If Not Geometry.IsResultFile Then
            Return Nothing
        End If

        If h5r Is Nothing Then
            Return ReadVariableUnitDataset(Geometry.Results.SourceFilename, GetBreachingVariablesDataset(fid))
        End If

        Return ReadVariableUnitDataset(h5r, GetBreachingVariablesDataset(fid))
    End Function

    Public Function ReadWeirVariables(fid As Integer) As List(Of TimeSeriesVariable)
        If Not Geometry.IsResultFile Then
            Return Nothing
        End If

        Return ReadVariableUnitDataset(Geometry.Results.SourceFilename, GetWeirVariablesDataset(fid))
    End Function

    ''' <summary>
    ''' The DSS variants read the same dataset path with the Base Output segment swapped for the DSS
    ''' one. If the base path has no Base Output text, the same base dataset is read.
    ''' </summary>
    Public Function ReadResultVariables_DSSHydrograph(fid As Integer) As List(Of TimeSeriesVariable)
        If Not Geometry.IsResultFile Then
            Return Nothing
        End If

        Dim datasetName = GetStructureVariablesDataset(fid)

        datasetName = datasetName.Replace("Base Output", "DSS Hydrograph Output")

        Return ReadVariableUnitDataset(Geometry.Results.SourceFilename, datasetName)
    End Function

    Public Function ReadBreachingVariables_DSSHydrograph(fid As Integer) As List(Of TimeSeriesVariable)
        If Not Geometry.IsResultFile Then
            Return Nothing
        End If

        Dim datasetName = GetBreachingVariablesDataset(fid)

        datasetName = datasetName.Replace("Base Output", "DSS Hydrograph Output")

        Return ReadVariableUnitDataset(Geometry.Results.SourceFilename, datasetName)
    End Function


    Public Function ReadWeirVariables_DSSHydrograph(fid As Integer) As List(Of TimeSeriesVariable)
        If Not Geometry.IsResultFile Then
            Return Nothing
        End If

        Dim datasetName = GetWeirVariablesDataset(fid)
        datasetName = datasetName.Replace("Base Output", "DSS Hydrograph Output")

        Return ReadVariableUnitDataset(Geometry.Results.SourceFilename, datasetName)
    End Function

    Public Function ReadResultVariables_DSSProfile(fid As Integer) As List(Of TimeSeriesVariable)
        If Not Geometry.IsResultFile Then
            Return Nothing
        End If

        Dim datasetName = GetStructureVariablesDataset(fid)

        datasetName = datasetName.Replace("Base Output", "DSS Profile Output")

        Return ReadVariableUnitDataset(Geometry.Results.SourceFilename, datasetName)
    End Function

    Public Function ReadBreachingVariables_DSSProfile(fid As Integer) As List(Of TimeSeriesVariable)
        If Not Geometry.IsResultFile Then
            Return Nothing
        End If

        Dim datasetName = GetBreachingVariablesDataset(fid)
        datasetName = datasetName.Replace("Base Output", "DSS Profile Output")

        Return ReadVariableUnitDataset(Geometry.Results.SourceFilename, datasetName)
    End Function

    Public Function ReadWeirVariables_DSSProfile(fid As Integer) As List(Of TimeSeriesVariable)
        If Not Geometry.IsResultFile Then
            Return Nothing
        End If

        Dim datasetName = GetWeirVariablesDataset(fid)
        datasetName = datasetName.Replace("Base Output", "DSS Profile Output")

        Return ReadVariableUnitDataset(Geometry.Results.SourceFilename, datasetName)
    End Function

    ''' <summary>
    ''' Three cases choose the path. An internal connection is qualified by its upstream SA/2D name
    ''' plus the feature name. An external connection uses the feature name only. Anything that is
    ''' not a connection is treated as a lateral structure.
    ''' </summary>
    Public Function GetStructureVariablesDataset(fid As Integer) As String
        If Me.IsConnection(fid) Then
            If Me.IsConnectionInternal(fid) Then
                Return Names.ResultsDatasets.Unsteady.TimeSeriesOutput.SA2DConnections.StructureVariables(Me.GetUSSA2DName(fid), Me.GetFeatureName(fid))
            Else
                Return Names.ResultsDatasets.Unsteady.TimeSeriesOutput.SA2DConnections.StructureVariables(Me.GetFeatureName(fid))
            End If
        Else
            Return Names.ResultsDatasets.Unsteady.TimeSeriesOutput.LateralStructures.StructureVariables(Me.GetFeatureName(fid))
        End If
    End Function

    Public Function GetBreachingVariablesDataset(fid As Integer) As String
        If Me.IsConnection(fid) Then
            If Me.IsConnectionInternal(fid) Then
                Return Names.ResultsDatasets.Unsteady.TimeSeriesOutput.SA2DConnections.BreachingVariables(Me.GetUSSA2DName(fid), Me.GetFeatureName(fid))
            Else
                Return Names.ResultsDatasets.Unsteady.TimeSeriesOutput.SA2DConnections.BreachingVariables(Me.GetFeatureName(fid))
            End If
        Else
            Return Names.ResultsDatasets.Unsteady.TimeSeriesOutput.LateralStructures.BreachingVariables(Me.GetFeatureName(fid))
        End If
    End Function

    Public Function GetWeirVariablesDataset(fid As Integer) As String
        If Me.IsConnection(fid) Then
            If Me.IsConnectionInternal(fid) Then
                Return Names.ResultsDatasets.Unsteady.TimeSeriesOutput.SA2DConnections.WeirVariables(Me.GetUSSA2DName(fid), Me.GetFeatureName(fid))
            Else
                Return Names.ResultsDatasets.Unsteady.TimeSeriesOutput.SA2DConnections.WeirVariables(Me.GetFeatureName(fid))
            End If
        Else
            Return Names.ResultsDatasets.Unsteady.TimeSeriesOutput.LateralStructures.WeirVariables(Me.GetFeatureName(fid))
        End If
    End Function

    ''' <summary>
    ''' Uses the same three-way choice as the dataset paths, giving the enclosing results group.
    ''' </summary>
    Public Function GetResultGroupName(fid As Integer) As String
        If Me.IsConnection(fid) Then
            If Me.IsConnectionInternal(fid) Then
                Return Names.ResultsDatasets.Unsteady.TimeSeriesOutput.SA2DConnections.GroupName(GetUSSA2DName(fid), GetFeatureName(fid))
            Else
                Return Names.ResultsDatasets.Unsteady.TimeSeriesOutput.SA2DConnections.GroupName(GetFeatureName(fid))
            End If
        Else
            Return Names.ResultsDatasets.Unsteady.TimeSeriesOutput.LateralStructures.GroupName(GetFeatureName(fid))
        End If
    End Function

    ''' <summary>
    ''' A feature is a connection when it has any non-empty connection name. GetFeatureName uses the
    ''' same test.
    ''' </summary>
    Public Function IsConnection(fid As Integer) As Boolean
        Return Not String.IsNullOrEmpty(Me.GetConnectionName(fid))
    End Function

    ''' <summary>
    ''' Example: an upstream name of Area1 and a downstream name of AREA1 count as internal, because
    ''' the comparison is case-insensitive in the current culture. If either name is empty, the
    ''' result is False.
    ''' </summary>
    Public Function IsConnectionInternal(fid As Integer) As Boolean
        '' SA To SA/2D connections are internal if the USSA2DName matches the DSSA2Dname.  External if otherwise
        Dim usSA2DName = Me.GetUSSA2DName(fid)
        If String.IsNullOrEmpty(usSA2DName) Then Return False

        Dim dsSA2DName = Me.GetDSSA2DName(fid)
        If String.IsNullOrEmpty(dsSA2DName) Then Return False

        Return String.Equals(usSA2DName, dsSA2DName, StringComparison.CurrentCultureIgnoreCase)
    End Function

    ''' <summary>
    ''' The Get accessors read through FeatureTable.GetString, passing an empty string as the
    ''' fallback. The Set accessors write straight into the feature row.
    ''' </summary>
    Public Function GetUSType(fid As Integer) As String
        Return Me.FeatureTable.GetString(fid, sUSType, "")
    End Function
    Public Sub SetUSType(fID As Integer, typeName As String)
        Me.FeatureRow(fID)(sUSType) = typeName
    End Sub
    Public Function GetDSType(fid As Integer) As String
        Return Me.FeatureTable.GetString(fid, sDSType, "")
    End Function
    Public Sub SetDSType(fID As Integer, typeName As String)
        Me.FeatureRow(fID)(sDSType) = typeName
    End Sub

    Public Function GetUSRiverName(fid As Integer) As String
        Return Me.FeatureTable.GetString(fid, sUSRiver, "")
    End Function
    Public Sub SetUSRiverName(fID As Integer, rivName As String)
        Me.FeatureRow(fID)(sUSRiver) = rivName
    End Sub
    Public Function GetDSRiverName(fid As Integer) As String
        Return Me.FeatureTable.GetString(fid, sDSRiver, "")
    End Function
    Public Sub SetDSRiverName(fID As Integer, rivName As String)
        Me.FeatureRow(fID)(sDSRiver) = rivName
    End Sub
    Public Function GetUSReachName(fid As Integer) As String
        Return Me.FeatureTable.GetString(fid, sUSReach, "")
    End Function
    Public Sub SetUSReachName(fID As Integer, rchName As String)
        Me.FeatureRow(fID)(sUSReach) = rchName
    End Sub

    Public Function GetDSReachName(fid As Integer) As String
        Return Me.FeatureTable.GetString(fid, sDSReach, "")
    End Function
    Public Sub SetDSReachName(fID As Integer, rchName As String)
        Me.FeatureRow(fID)(sDSReach) = rchName
    End Sub
    Public Function GetUSRiverStationName(fid As Integer) As String
        Return Me.FeatureTable.GetString(fid, sUSRiverStation, "")
    End Function
    Public Sub SetUSRiverStationName(fID As Integer, rsName As String)
        Me.FeatureRow(fID)(sUSRiverStation) = rsName
    End Sub
    Public Function GetDSRiverStationName(fid As Integer) As String
        Return Me.FeatureTable.GetString(fid, sDSRiverStation, "")
    End Function
    Public Sub SetDSRiverStationName(fID As Integer, rsName As String)
        Me.FeatureRow(fID)(sDSRiverStation) = rsName
    End Sub
    Public Function GetUSSA2DName(fid As Integer) As String
        Return Me.FeatureTable.GetString(fid, sUSSA2D, "")
    End Function
    Public Sub SetUSSA2DName(fID As Integer, sa2DName As String)
        Me.FeatureRow(fID)(sUSSA2D) = sa2DName
    End Sub
    Public Function GetDSSA2DName(fid As Integer) As String
        Return Me.FeatureTable.GetString(fid, sDSSA2D, "")
    End Function
    Public Sub SetDSSA2DName(fID As Integer, sa2DName As String)
        Me.FeatureRow(fID)(sDSSA2D) = sa2DName
    End Sub

    ''' <summary>
    ''' Linear scan that returns the first row whose river, reach, station and connection all
    ''' compare equal, or -1 when none match.
    ''' </summary>
    Public Function GetStructureID(river As String, reach As String, rs As String, connection As String) As Integer
        For i = 0 To FeatureCount() - 1
            If Me.GetRiverName(i) = river AndAlso
                Me.GetReachName(i) = reach AndAlso
                Me.GetRiverStationName(i) = rs AndAlso
                Me.GetConnectionName(i) = connection Then
                Return i
            End If
        Next

        Return -1
    End Function

    ''' <summary>
    ''' Falls back to NaN when a width cannot be read. The polygon render modifier draws from the
    ''' same Weir Width column.
    ''' </summary>
    Public Function GetWidth(fid As Integer) As Single Implements IProvideWidth.GetWidth
        Return Me.FeatureTable.GetSingle(fid, sWeirWidth, Single.NaN)
    End Function

    Public Sub SetWeirWidth(fID As Integer, weirWidth As Single)
        Me.FeatureRow(fID)(sWeirWidth) = weirWidth
    End Sub

    ''' <summary>
    ''' Lazy cache. The first call for a row reads the variables from the results file and stores
    ''' them in the hidden column. Later calls return the stored list.
    ''' </summary>
    Public Function GetTimeSeriesVariables(fid As Integer) As List(Of TimeSeriesVariable)
        Dim dbval = Me.FeatureRow(fid)(sTSVariables)

        If dbval Is Nothing OrElse IsDBNull(dbval) Then
            'First time calling through with our without users asking for it, load it from Result file
            Dim vars = ReadResultVariables(fid)
            SetTimeSeriesVariables(fid, vars)

            Return vars
        Else
            ' TryCast gives Nothing if the cell holds anything other than a variable list.
            Return TryCast(dbval, List(Of TimeSeriesVariable))
        End If
    End Function

    Public Sub SetTimeSeriesVariables(fid As Integer, vars As List(Of TimeSeriesVariable))
        Me.FeatureRow(fid)(sTSVariables) = vars
    End Sub
    ''' <summary>
    ''' Built from the same four fields that GetStructureID compares.
    ''' </summary>
    Public Function GetStructureIdentifier(fid As Integer) As StructureIdentifier Implements IStructureLayer.GetStructureIdentifier
        Return New StructureIdentifier(Me.GetRiverName(fid), Me.GetReachName(fid), Me.GetRiverStationName(fid), Me.GetConnectionName(fid))
    End Function

    ''' <summary>
    ''' Returns the first row whose identifier matches under StructureIdentifier.Matches, or -1 when
    ''' none match.
    ''' </summary>
    Public Function FindStructure(s As StructureIdentifier) As Integer
        For i = 0 To FeatureCount() - 1
            If GetStructureIdentifier(i).Matches(s) Then
                Return i
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Resolves a mesh only when the upstream type, trimmed, equals "2D". The upstream SA/2D name
    ''' is then looked up in the geometry's 2D flow area layer. Nothing is returned when the type
    ''' differs, the layer is absent, or the name is not found.
    ''' </summary>
    Public Function GetStructureUSMesh(fid As Integer) As MeshFV2D

        Dim typeName = Me.GetUSType(fid)

        If String.IsNullOrEmpty(typeName) Then Return Nothing

        If typeName.Trim <> "2D" Then Return Nothing

        Dim tinName = Me.GetUSSA2DName(fid)

        ' The null-conditional operator also covers a layer built without a geometry.
        Dim sa2d = Geometry?.D2FlowArea

        If sa2d Is Nothing Then Return Nothing

        Dim faFID = sa2d.GetFeatureByName(tinName)

        ' A negative index means no flow area has that name.
        If faFID < 0 Then Return Nothing

        Return sa2d.Mesh(faFID)

    End Function

    ''' <summary>
    ''' The downstream counterpart of GetStructureUSMesh. It applies the same "2D" type test and
    ''' name lookup, using the DS type and DS SA/2D columns.
    ''' </summary>
    Public Function GetStructureDSMesh(fid As Integer) As MeshFV2D

        Dim typeName = Me.GetDSType(fid)

        If String.IsNullOrEmpty(typeName) Then Return Nothing

        If typeName.Trim <> "2D" Then Return Nothing

        Dim tinName = Me.GetDSSA2DName(fid)

        Dim sa2d = Geometry?.D2FlowArea

        If sa2d Is Nothing Then Return Nothing

        Dim faFID = sa2d.GetFeatureByName(tinName)

        If faFID < 0 Then Return Nothing

        Return sa2d.Mesh(faFID)

    End Function

End Class
