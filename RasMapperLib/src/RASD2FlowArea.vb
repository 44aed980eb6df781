' Manages the 2D flow-area meshes of one geometry. It loads each mesh and its attribute row from
' the geometry HDF file and saves them back. It rebuilds meshes from perimeters, draw points and
' breaklines, and builds the hydraulic property tables from terrain and land cover: face area,
' wetted perimeter and Manning's n against elevation, and cell volume against elevation. Per-mesh
' state lives in the feature table (tolerances plus invisible up-to-date, recomputed and
' partial-mesh columns); the NotifyMeshInputsChanged overloads clear it, ComputeMeshesFromInputs
' sets it, and HDFSaveFeatureTable reads it to decide what to write. EnsurePropertyTables decides
' through ContainsCurrentTables, which compares attributes written by CreatePropertyTables with
' the current geometry, while the remaining members build menus, highlighting, exports and
' time-series plots that read results and stored tables back.
Imports RasMapperLib.Oxy
Imports RasMapperLib.Names.ResultsDatasets.Unsteady
Imports TablesStatus = RasMapperLib.Mesh.TablesStatus
Imports PropertyTablesState = RasMapperLib.Mesh.PropertyTablesState

''' <summary>
''' Each feature is a MeshFV2D, and the feature index, mesh index and feature-table row index are
''' the same number throughout, so every per-mesh accessor below takes that one index.
''' </summary>
Public Class RASD2FlowArea
    Inherits MeshFeatureLayer
    Implements IGeometryLayer

    ''' <summary>
    ''' Shared by every instance of the layer; in this class only the debug context menu reads or
    ''' flips it.
    ''' </summary>
    Public Shared EnableTestMagnetizationChanges As Boolean = True
    ''' <summary>
    ''' Shared setting that the debug context menu edits; that menu only accepts values strictly
    ''' between 0 and 1.
    ''' </summary>
    Public Shared BlankingRatio As Single = 0.4F
    Public Shared FaceCollapseBreaklineRatio As Single = 0.4F

    ''' <summary>
    ''' These strings are used both as feature-table column names and as HDF attribute names on each
    ''' mesh group: CreatePropertyTables writes the tolerances under them and
    ''' ShouldRecomputePropertiesFromFilterToleranceChanges reads them back, so renaming one makes
    ''' every stored table look changed.
    ''' </summary>
    Public Const sManningsN As String = "Manning's n"
    Public Const sCellVolumeTol As String = "Cell Volume Tolerance"
    Public Const sCellMinAreaFraction As String = "Cell Minimum Area Fraction"
    Public Const sFaceProfileTol As String = "Face Profile Tolerance"
    Public Const sFaceElevAreaTol As String = "Face Area Elevation Tolerance"
    Public Const sFaceAreaConveyanceRatioTol As String = "Face Area Conveyance Ratio"
    Public Const sFaceLaminarDepth As String = "Laminar Depth"
    ''' <summary>
    ''' Invisible column that holds a PartialMesh object, the local mesh PlotLayer draws while the
    ''' full mesh is out of date or failed.
    ''' </summary>
    Private Const sPartialMesh As String = "Partial Mesh"

    ''' <summary>
    ''' Plot option name that PlotLayer tests for to colour faces by their stored Manning's n.
    ''' </summary>
    Public Const sPlotNValues As String = "Plot n Values"
    ''' <summary>
    ''' Invisible Boolean column; True means HDFSaveFeatureTable must write this mesh. It is set
    ''' when a feature is added and when a mesh is rebuilt, and cleared after loading.
    ''' </summary>
    Public Const sMeshHasBeenRecomputed As String = "Mesh Recomputed"
    ''' <summary>
    ''' Invisible Boolean column; True while the mesh matches its perimeter, points and breaklines.
    ''' The NotifyMeshInputsChanged overloads clear it, and StartEditing clears it for incomplete
    ''' meshes.
    ''' </summary>
    Private Const sCurrentComputedMeshUpToDate As String = "Current Computed Mesh Up to Date"

    ''' <summary>
    ''' Root HDF group for every mesh; MakeMeshGroupName repeats this path as a literal while
    ''' ReadTable builds paths from this constant, so both must stay identical.
    ''' </summary>
    Public Const HDFGroupName As String = "Geometry/2D Flow Areas"
    Private ReadOnly Property IGeometryLayer_HDFGroupName As String Implements IGeometryLayer.HDFGroupName
        Get
            Return HDFGroupName
        End Get
    End Property

    ''' <summary>
    ''' Returns DefaultCellMinAreaFraction (0.01) when the shared units are US customary and 0.003
    ''' otherwise; OnFeatureChanged seeds new meshes with it and the validation message quotes it.
    ''' </summary>
    Public Shared Function DefaultCellVolFilterTol() As Single
        Const jDefaultCellVolFilterTol As Single = 0.003F
        Return If(
            SharedData.EnumUnits.USCustomary = SharedData.Units, DefaultCellMinAreaFraction, jDefaultCellVolFilterTol)
    End Function

    ''' <summary>
    ''' Returns DefaultCellMinAreaFraction (0.01) under US customary units and 0.003 otherwise; used
    ''' as the seed for new meshes and in the validation message.
    ''' </summary>
    Public Shared Function DefaultFaceProfileFilterTol() As Single
        Const jDefaultFaceProfileAreaFilterTol As Single = 0.003F
        Return If(
            SharedData.EnumUnits.USCustomary = SharedData.Units, DefaultCellMinAreaFraction, jDefaultFaceProfileAreaFilterTol)
    End Function

    ''' <summary>
    ''' Returns DefaultCellMinAreaFraction (0.01) under US customary units and 0.003 otherwise; used
    ''' as the seed for new meshes and in the validation message.
    ''' </summary>
    Public Shared Function DefaultFaceAreaElevFilterTol() As Single
        Const jDefaultFaceAreaElevFilterTol As Single = 0.003F
        Return If(
            SharedData.EnumUnits.USCustomary = SharedData.Units, DefaultCellMinAreaFraction, jDefaultFaceAreaElevFilterTol)
    End Function

    ''' <summary>
    ''' Returns 0.2 under US customary units and DefaultMannValue (0.06) otherwise; new meshes get
    ''' this laminar depth.
    ''' </summary>
    Public Shared Function DefaultLaminarDepthTol() As Single
        Const jDefaultLaminarDepth As Single = 0.2F
        Return If(
            SharedData.EnumUnits.USCustomary = SharedData.Units, jDefaultLaminarDepth, DefaultMannValue)
    End Function

    ''' <summary>
    ''' Manning's n given to a new mesh; CreatePropertyTables also substitutes it when a row's value
    ''' is NaN, and it stays on every face that land cover and regions do not override.
    ''' </summary>
    Public Const DefaultMannValue As Single = 0.06F
    Public Const DefaultFaceConveyanceTol As Single = 0.02F
    ''' <summary>
    ''' Lower bound that HasFatalPropertyTableStates enforces on the face area conveyance ratio; a
    ''' value below it or above 1 blocks table computation.
    ''' </summary>
    Public Const MinimumFaceConveyanceTol As Single = 0.0001F
    ''' <summary>
    ''' Seed for new meshes' minimum area fraction and, under US customary units, the value the
    ''' three filter-tolerance defaults above return.
    ''' </summary>
    Public Const DefaultCellMinAreaFraction As Single = 0.01F

    ''' <summary>
    ''' Hit-test state: HighlightMouseMove and RightClickContextMenuStripItems set these,
    ''' HighlightPaint draws from them, and LoadContextMenuItems passes them to the property-table
    ''' menu; -1 means nothing active.
    ''' </summary>
    Private _activeMeshID As Integer = -1
    Private _activeCellIndex As Integer = -1
    Private _activeFacePointIndex As Integer = -1
    Private _activeFaceIndex As Integer = -1

    ''' <summary>
    ''' These three flags start False and nothing in this class changes them, so the overriding
    ''' properties always report False.
    ''' </summary>
    Private _AllowExportAsShapefile As Boolean = False
    Public Overrides ReadOnly Property AllowExportAsShapefile() As Boolean
        Get
            Return Me._AllowExportAsShapefile
        End Get
    End Property

    Private _AllowExportAsPoints As Boolean = False
    Public Overrides ReadOnly Property AllowExportAsPoints() As Boolean
        Get
            Return Me._AllowExportAsPoints
        End Get
    End Property

    Private _CanFeaturesBeCopied As Boolean = False
    Public Overrides ReadOnly Property CanFeaturesBeCopied() As Boolean
        Get
            Return Me._CanFeaturesBeCopied
        End Get
    End Property

    Private _Geometry As RASGeometry
    Public ReadOnly Property Geometry() As RASGeometry Implements IGeometryLayer.Geometry
        Get
            Return Me._Geometry
        End Get
    End Property

    Public Overrides Property SimpleFeatureTypeName As String = "2D Area"

    Private _AllowEditing As Boolean = False
    Public Overrides ReadOnly Property AllowEditing() As Boolean
        Get
            Return Me._AllowEditing
        End Get
    End Property

    Public Overrides ReadOnly Property DefaultLayerName As String
        Get
            Return "2D Flow Areas"
        End Get
    End Property

    ''' <summary>
    ''' The layer's source file is the geometry's file, so every H5Reader and H5Writer opened on
    ''' SourceFilename below works on the geometry HDF.
    ''' </summary>
    Public Sub New(ByVal geometry As RASGeometry)
        MyBase.New("2D Flow Areas", geometry.SourceFilename)
        Me._Geometry = geometry

    End Sub

    ''' <summary>
    ''' Columns added through AddManagedAttributeColumn are the ones ReadManagedColumns fills on
    ''' load; the three invisible columns carry per-mesh runtime state read and written by the
    ''' accessor methods at the end of the class.
    ''' </summary>
    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()
        Dim manningGroup As New DataColumnGroup("Node Information", True)
        AddManagedAttributeColumn("Name", "Name", GetType(String), manningGroup, DataColumnViewState.FreeRange)
        AddManagedAttributeColumn(sManningsN, "Mann", GetType(Single), manningGroup, DataColumnViewState.FreeRange)

        Dim tolGroup As New DataColumnGroup("Tolerances", True)
        AddManagedAttributeColumn(sCellVolumeTol, "Cell Vol Tol", GetType(Single), tolGroup, DataColumnViewState.FreeRange)
        AddManagedAttributeColumn(sCellMinAreaFraction, "Cell Min Area Fraction", GetType(Single), tolGroup, DataColumnViewState.FreeRange)
        AddManagedAttributeColumn(sFaceProfileTol, "Face Profile Tol", GetType(Single), tolGroup, DataColumnViewState.FreeRange)
        AddManagedAttributeColumn(sFaceElevAreaTol, "Face Area Tol", GetType(Single), tolGroup, DataColumnViewState.FreeRange)
        AddManagedAttributeColumn(sFaceAreaConveyanceRatioTol, "Face Conv Ratio", GetType(Single), tolGroup, DataColumnViewState.FreeRange)
        AddManagedAttributeColumn(sFaceLaminarDepth, sFaceLaminarDepth, GetType(Single), tolGroup, DataColumnViewState.FreeRange)

        ' This column stores an object rather than a plain value, so GetPartialMesh has to handle
        ' DBNull as well as Nothing.
        AddAttributeColumn(sPartialMesh, GetType(PartialMesh), Nothing, DataColumnViewState.Invisible)
        AddAttributeColumn(sCurrentComputedMeshUpToDate, GetType(Boolean), Nothing, DataColumnViewState.Invisible)
        AddAttributeColumn(sMeshHasBeenRecomputed, GetType(Boolean), Nothing, DataColumnViewState.Invisible)

    End Sub

#Region "Geometry I/O"

    ''' <summary>
    ''' Reads two layouts: with an Attributes dataset there is one row per mesh; without it the
    ''' Names-based layout is read by HDFLoadFeatureTable_503. Any exception stops loading and its
    ''' message replaces ErrorMessage, keeping the meshes already added.
    ''' </summary>
    Protected Sub HDFLoadFeatureTable(hr As H5Assist.H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
        Try
            If Not hr.ExistsAsGroup(HDFGroupName) Then Return
            Dim locAttributes = HDFGroupName & "/Attributes"
            If hr.ExistsAsDataset(locAttributes) Then
                ' The first dimension of Attributes is the mesh count. Placeholder meshes are
                ' added first so ReadManagedColumns has one row per mesh to fill, and the names it
                ' fills are then used to locate each mesh group.
                Dim numMeshes As Integer = CInt(hr.GetDatasetDimensions(locAttributes)(0))
                For i = 0 To numMeshes - 1
                    AddFeature(MeshFV2D.NullMesh)
                Next

                ReadManagedColumns(hr, locAttributes)

                For i = 0 To numMeshes - 1
                    ' Names are trimmed only to find the group; a missing group yields NullMesh so
                    ' the feature count still equals the dataset's row count.
                    Dim meshName As String = GetFeatureName(i).Trim()
                    Dim meshFV As MeshFV2D = Nothing
                    If hr.ExistsAsGroup(HDFGroupName & "/" & meshName) Then
                        meshFV = New MeshFV2D(hr, meshName, Nothing)
                    Else
                        meshFV = MeshFV2D.NullMesh
                    End If
                    ' An incomplete mesh does not stop the load; its status text is appended so
                    ' every failing mesh is reported together.
                    If meshFV.MeshCompletionState <> RasMapperLib.Mesh.MeshStatus.Complete Then ErrorMessage &= meshFV.StatusMessage & Environment.NewLine
                    SetFeature(i, meshFV)
                Next
            Else
                HDFLoadFeatureTable_503(hr)
            End If

            ' Meshes just read are treated as matching their inputs and as already saved, so the
            ' next save writes none of them unless something changes them.
            For i As Integer = 0 To FeatureCount - 1
                SetMeshUpToDate(i, True)
                SetMeshHasBeenRecomputed(i, False)
            Next
        Catch ex As Exception
            ErrorMessage = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Older layout: names come from a Names dataset and tolerances from separate Manning's n and
    ''' Tolerances datasets. Meshes are added in name order, which has to match those datasets' row
    ''' order for the columns to land on the right meshes.
    ''' </summary>
    Protected Sub HDFLoadFeatureTable_503(hr As H5Assist.H5Reader)
        Dim locNames = HDFGroupName & "/Names"

        If hr.ExistsAsDataset(locNames) Then
            Dim meshNames() As String = Nothing
            hr.ReadDataset(locNames, meshNames)
            ' Names are trimmed before they are used as group paths here, whereas
            ' HDFSaveFeatureTable uses the names untrimmed.
            For i = 0 To meshNames.Count - 1
                meshNames(i) = meshNames(i).Trim()
            Next

            For Each meshName In meshNames
                Dim meshFV As MeshFV2D = Nothing
                If hr.ExistsAsGroup(HDFGroupName & "/" & meshName) Then
                    meshFV = New MeshFV2D(hr, meshName, Nothing)
                Else
                    meshFV = MeshFV2D.NullMesh
                End If
                If meshFV.MeshCompletionState <> RasMapperLib.Mesh.MeshStatus.Complete Then ErrorMessage &= meshFV.StatusMessage & Environment.NewLine
                AddFeature(meshFV)
            Next
            ' Columns are read only after all features exist, so each dataset row lands on an
            ' existing feature row. The Tolerances dataset fills four columns; Cell Minimum Area
            ' Fraction and Laminar Depth are not read from this layout.
            HDF5Storage.ReadStringColumn(Me, hr, locNames, "Name", Nothing)
            HDF5Storage.ReadColumns(Me, hr, HDFGroupName & "/Manning's n", sManningsN)
            HDF5Storage.ReadColumns(Me, hr, HDFGroupName & "/Tolerances", sCellVolumeTol, sFaceProfileTol, sFaceElevAreaTol, sFaceAreaConveyanceRatioTol)
        End If
    End Sub

    ''' <summary>
    ''' The order of steps matters: names are made unique before any group path is built from them,
    ''' and out-of-date meshes are rebuilt before the attribute table is written, so the table and
    ''' the mesh groups describe the same meshes.
    ''' </summary>
    Protected Sub HDFSaveFeatureTable(hw As H5Assist.H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
        If Me.FeatureCount = 0 Then
            ' With no meshes the whole group is removed, taking every mesh group and its tables
            ' with it.
            hw.Delete(HDFGroupName)
            Return
        End If

        EnsureAllFeaturesHaveUniqueNames()
        ComputeOutOfDateMeshes(True)

        If Not hw.ExistsAsGroup(HDFGroupName) Then hw.CreateGroup(HDFGroupName)

        Dim locAttributes = HDFGroupName & "/Attributes"
        ' The layer's manager is merged with the perimeter layer's manager, so the Attributes
        ' dataset holds both layers' managed columns, one row per mesh.
        Me.DatatableManager.Merge(Geometry.MeshPerimeters.DatatableManager).Write(hw, locAttributes, Me.FeatureTable)

        ' Taken once before the loop so every mesh saved in this pass records the same timestamp.
        Dim dssnow = Utility.DSS.ConvertToDSSDateTime(DateTime.Now)

        For meshIdx = 0 To FeatureCount - 1
            Dim meshFV = Me.Mesh(meshIdx)
            ' A missing or incomplete mesh has its group removed instead of being saved, so a
            ' later load finds no group and substitutes NullMesh.
            If meshFV Is Nothing OrElse Not meshFV.IsComplete Then
                'If the mesh is missing or incomplete, delete it from the .hdf file.
                Dim meshName = Me.GetFeatureName(meshIdx)
                If hw.ExistsAsGroup(HDFGroupName & "/" & meshName) Then hw.Delete(HDFGroupName & "/" & meshName)
                Continue For
            End If

            ' Only meshes flagged as recomputed are written; the others keep the groups already in
            ' the file.
            If GetMeshHasBeenRecomputed(meshIdx) Then
                Dim meshName = Me.GetFeatureName(meshIdx) 'Do not trim meshnames. If we do, .HDF datasets don't seem to always reference the correct dataset.
                meshFV.SaveMesh(hw, meshName, dssnow, Nothing)
            End If
        Next
    End Sub

#End Region

    ''' <summary>
    ''' For each added feature a Nothing mesh is replaced by NullMesh and every tolerance column
    ''' gets its default, so a fresh mesh passes the checks in HasFatalPropertyTableStates. The
    ''' recomputed flag makes the next save write it. Mesh caches are cleared after every change
    ''' type, not only additions.
    ''' </summary>
    Protected Overrides Sub OnFeatureChanged(ByVal args As FeatureChangedEventArgs)
        MyBase.OnFeatureChanged(args)
        If args.ChangeType = FeatureChangedType.FeatureAdded Then 'Set mesh layer default attributes
            For Each featureIdx In args.FeatureIndicesChanged
                If Me.Feature(featureIdx) Is Nothing Then Me.SetFeature(featureIdx, MeshFV2D.NullMesh)

                SetManningsN(featureIdx, DefaultMannValue)

                SetFilterTolCellVol(featureIdx, DefaultCellVolFilterTol)
                SetFilterCellMinAreaFrac(featureIdx, DefaultCellMinAreaFraction)
                SetFilterTolFaceProfile(featureIdx, DefaultFaceProfileFilterTol)
                SetFilterTolFaceElevArea(featureIdx, DefaultFaceAreaElevFilterTol)

                SetFaceAreaConveyanceRatioTol(featureIdx, DefaultFaceConveyanceTol)
                SetFaceLaminarDepth(featureIdx, DefaultLaminarDepthTol)

                SetMeshHasBeenRecomputed(featureIdx, True)
            Next
        End If

        SharedData.ClearAllMeshCaches()

    End Sub

    ''' <summary>
    ''' Adds the Manning's n option that PlotLayer looks up by its name.
    ''' </summary>
    Public Overrides Function GetStaticPlotOptions() As List(Of PlotOption)
        GetStaticPlotOptions = MyBase.GetStaticPlotOptions()
        GetStaticPlotOptions.Add(New PlotOption(sPlotNValues, "", False))
    End Function

    ''' <summary>
    ''' Stores 1 or 0 as an integer attribute on the root group. The geometry file is opened for
    ''' writing here, so the change goes to disk at once instead of waiting for a save.
    ''' </summary>
    Public Sub SetPinnedPropertyTables(value As Boolean)
        Using hw As New H5Assist.H5Writer(SourceFilename, True, False)
            If Not hw.ExistsAsGroup(HDFGroupName) Then hw.CreateGroup(HDFGroupName)
            Dim i As Integer = 0
            If value Then
                i = 1
            Else
                i = 0
            End If
            hw.WriteAttribute(HDFGroupName, "Pin Property Tables", i)
        End Using
    End Sub

    ''' <summary>
    ''' Every failure path answers False: no file, no group, no attribute, or any exception while
    ''' reading. Only a stored nonzero value counts as pinned.
    ''' </summary>
    Public Function GetPinnedPropertyTables() As Boolean
        If Not IO.File.Exists(SourceFilename) Then Return False
        Try
            Using hr As New H5Assist.H5Reader(SourceFilename)
                If Not hr.ExistsAsGroup(HDFGroupName) Then Return False
                Dim attPinnedPropertyTables As Integer = 0
                If hr.TryReadAttributeScalar(HDFGroupName, "Pin Property Tables", attPinnedPropertyTables) Then
                    If attPinnedPropertyTables = 0 Then Return False
                    Return True
                Else
                    Return False
                End If
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

#Region "Property Tables"

    ''' <summary>
    ''' Checks and computes if necessary the mesh tables for all mesh areas. 
    ''' </summary>
    ''' <returns>True if computation, or confirmation that tables are current, was successful, false if errors</returns>
    Public Function EnsurePropertyTables(Optional ByVal forceRecompute As Boolean = False,
                 Optional verboseMessages As Boolean = True,
                 Optional simpleTables As Boolean = False) As Boolean

        ' With no meshes there is nothing to check, which counts as success.
        If Me.FeatureCount = 0 Then Return True

        ' Pinned tables bypass every check, forced recomputes included, so a pinned file keeps its
        ' tables whatever changes in tolerances, terrain or land cover.
        If GetPinnedPropertyTables() Then
            SharedData.ReportMessage("Did not recompute property tables - Tables are pinned. You may unpin via RasMapper or deleting this geometry .hdf file.", False, False)
            Return True
        End If

        Dim terrain = Geometry.Terrain

        ' Meshes are handled in index order, and the first one in a fatal or not-applicable state
        ' ends the call with False, leaving later meshes unchecked and unbuilt.
        For featureIdx = 0 To FeatureCount() - 1
            Dim meshFV As MeshFV2D = Me.Mesh(featureIdx)
            Dim featureName As String = GetFeatureName(featureIdx)

            '' The fatal states are checked every time; if the tables look good they are burned in.

            Dim tableState As PropertyTablesState = ContainsCurrentTables(featureIdx)
            ' NotApplicable is treated like a fatal error: it is reported as an error and stops
            ' the loop.
            If tableState.Status = TablesStatus.FatalError OrElse tableState.Status = TablesStatus.NotApplicable Then
                SharedData.ReportMessage(featureName & ": " & tableState.Message, False, True)
                Return False
            Else
                Dim shouldRecompute As Boolean = False

                ' When forced, Good tables are rebuilt as well as OutOfDate ones;
                ' CantRecomputeUseOldTables still keeps the old tables, because the files needed
                ' to rebuild are gone.
                If forceRecompute Then
                    Select Case tableState.Status
                        Case TablesStatus.Good,
                            TablesStatus.OutOfDate
                            shouldRecompute = True
                        Case TablesStatus.CantRecomputeUseOldTables
                            SharedData.ReportMessageGreen("NOTE! " & featureName & ": " & tableState.Message, False, True)
                            shouldRecompute = False
                    End Select
                Else '' not forcing recompute.

                    ' Unforced, only OutOfDate leads to a rebuild; a Good state only prints its
                    ' message when verboseMessages is set.
                    If tableState.Status = TablesStatus.OutOfDate Then
                        shouldRecompute = True

                    ElseIf tableState.Status = TablesStatus.CantRecomputeUseOldTables Then
                        '' Can't recompute. Will just burn in whatever we have.
                        SharedData.ReportMessageGreen("NOTE! " & featureName & ": " & tableState.Message, False, False)
                        shouldRecompute = False

                    Else
                        If verboseMessages Then
                            SharedData.ReportMessage(featureName & ": " & tableState.Message, False, False)
                        End If

                        shouldRecompute = False
                    End If


                End If

                If shouldRecompute Then
                    If terrain Is Nothing Then Throw New Exception("The geometry needs to be associated with a Terrain layer to compute tables. Go to the GIS Tools\RAS Mapper window and right click on this geometry in the leftpanel and select 'Manage Geometry Associations ...' ")

                    SharedData.ReportMessage("Computing 2D Flow Area '" & featureName & "' tables: " & tableState.Message, False, False)

                    Dim tablesTime = System.Diagnostics.Stopwatch.StartNew()
                    Using New WaitCursor(SharedData.RasMapper)
                        ' The progress style follows the host: with no map window output goes to
                        ' the console, a visible window gets a popup with its own progress, and a
                        ' hidden window routes progress through SharedData messages.
                        If SharedData.RasMapper Is Nothing Then
                            CreatePropertyTables(featureIdx, Global.Utility.Progress.ProgressReportingType.None, simpleTables)
                        ElseIf SharedData.RasMapper.Visible Then
                            CreatePropertyTables(featureIdx, Global.Utility.Progress.ProgressReportingType.PopupWindow, simpleTables)
                        Else
                            CreatePropertyTables(featureIdx, Global.Utility.Progress.ProgressReportingType.SharedDataReportMessage, simpleTables)
                        End If
                    End Using

                    tablesTime.Stop()
                    ' Milliseconds are divided by 1000 and shown with two decimals, e.g. 12345 ms
                    ' prints as 12.35 sec.
                    SharedData.ReportMessage("2D Flow Area '" & featureName & "' tables complete " & Format(tablesTime.ElapsedMilliseconds / 1000.0, "0.00") & " sec", False, False)

                End If
            End If
        Next

        Return True

    End Function

    ''' <summary>
    ''' Checks whether the property tables of a mesh are current and whether they can be recomputed.
    ''' </summary>
    Public Function ContainsCurrentTables(meshIdx As Integer) As PropertyTablesState

        ' Fatal input states win outright; otherwise the verified state of the stored tables is
        ' computed whether or not a rebuild is possible, and the two answers are combined below.
        Dim fatalStatus As PropertyTablesState = Nothing
        If HasFatalPropertyTableStates(meshIdx, fatalStatus) Then Return fatalStatus

        Dim whyCantWeCompute As String = ""
        Dim canCompute As Boolean = CanComputePropertyTables(whyCantWeCompute)
        Dim propertyStatus As PropertyTablesState = CheckPropertyTablesVerifiableStates(meshIdx, Geometry.Terrain)

        ' Combination: when a rebuild is possible the verified state is returned unchanged; when
        ' it is not, Good tables become CantRecomputeUseOldTables, and OutOfDate or any other
        ' state becomes FatalError carrying both reasons.
        If canCompute Then
            Return propertyStatus
        ElseIf propertyStatus.Status = TablesStatus.Good Then
            Return New PropertyTablesState(TablesStatus.CantRecomputeUseOldTables,
                "Cannot recompute 2D property tables because: " & whyCantWeCompute & vbCrLf &
                "Existing tables appear to match this geometry, so we'll use those.")
        ElseIf propertyStatus.Status = TablesStatus.OutOfDate Then
            Return New PropertyTablesState(TablesStatus.FatalError,
                "Cannot recompute 2D property tables because: " & whyCantWeCompute & vbCrLf &
                "Existing tables DO NOT match this geometry because: " & propertyStatus.Message)
        Else
            Return New PropertyTablesState(TablesStatus.FatalError,
                "Cannot recompute 2D property tables because: " & whyCantWeCompute)
        End If

    End Function

    ''' <summary>
    ''' Checks only whether the property tables can't be computed at all (fatal states),
    ''' with no concern for whether tables are current.
    ''' </summary>
    Private Function HasFatalPropertyTableStates(
        meshIdx As Integer, ByRef status As PropertyTablesState) As Boolean

        ' A result file gets NotApplicable, which EnsurePropertyTables reports as an error and
        ' stops on.
        If Geometry.IsResultFile Then
            status = New PropertyTablesState(TablesStatus.NotApplicable,
                                        "Cannot recompute 2D property tables - This is a result, not a geometry. N/A.")
            Return True
        End If

        'Check that terrain is assigned
        If Geometry.Terrain Is Nothing OrElse String.IsNullOrEmpty(Geometry.TerrainFilename) Then
            status = New PropertyTablesState(TablesStatus.FatalError,
                     "Cannot recompute 2D property tables - No terrain is associated with this geometry." & vbCrLf &
                     "                                       Go to the GIS Tools\RAS Mapper window and right click on this geometry in the left " & vbCrLf &
                     "                                       panel and select 'Manage Geometry Associations ...' ")
            Return True
        End If

        ' An incomplete mesh is fatal rather than out of date, so EnsurePropertyTables stops
        ' instead of trying to build tables for it.
        If Not Me.Mesh(meshIdx).IsComplete Then
            status = New PropertyTablesState(TablesStatus.FatalError,
                    "Mesh " & StringExtensionMethods.InSingleQuotes(Me.GetFeatureName(meshIdx)) & " was not created successfully.")
            Return True
        End If

        ' The getters return NaN for an empty table cell, so a missing tolerance fails the IsNaN
        ' tests below instead of passing as zero.
        Dim cellVolumeTol = GetFilterTolCellVol(meshIdx)
        Dim cellMinAreaFrac = GetFilterCellMinAreaFrac(meshIdx)

        Dim faceProfileTol = GetFilterTolFaceProfile(meshIdx)
        Dim faceElevAreaTol = GetFilterTolFaceElevArea(meshIdx)
        Dim faceAreaConveyanceTol = GetFaceAreaConveyanceRatioTol(meshIdx)
        Dim faceLaminarDepth = GetFaceLaminarDepth(meshIdx)

        ' Every invalid tolerance is collected before returning, so the message lists all the
        ' problems at once.
        Dim sb As New Text.StringBuilder
        Dim inputsGood As Boolean = True
        If cellVolumeTol < 0 OrElse Single.IsNaN(cellVolumeTol) Then
            sb.AppendLine("Cell Volume Tolerance must be >= 0. (0=Off, Default=" & DefaultCellVolFilterTol().ToString & ")")
            inputsGood = False
        End If

        If faceProfileTol < 0 OrElse Single.IsNaN(faceProfileTol) Then
            sb.AppendLine("Face Profile Tolerance must be >= 0. (0=Off, Default=" & DefaultFaceProfileFilterTol().ToString & ")")
            inputsGood = False
        End If

        If faceElevAreaTol < 0 OrElse Single.IsNaN(faceElevAreaTol) Then
            sb.AppendLine("Face Area Elevation Tolerance must be >= 0. (0=Off, Default=" & DefaultFaceAreaElevFilterTol().ToString & ")")
            inputsGood = False
        End If

        ' Unlike the others this value is a fraction of cell area and is capped at 1: 1.5 is
        ' rejected, while 0 turns the bottom cut-off off.
        If cellMinAreaFrac < 0 OrElse cellMinAreaFrac > 1 OrElse Single.IsNaN(cellMinAreaFrac) Then
            sb.AppendLine("Cell Minimum Area Fraction must be between 0 and 1. (0=Off, Default=" & DefaultCellMinAreaFraction.ToString & ")")
            inputsGood = False
        End If

        ' The valid range is MinimumFaceConveyanceTol to 1 inclusive, so 0 is rejected here even
        ' though other tolerances use 0 for off.
        If (faceAreaConveyanceTol < MinimumFaceConveyanceTol OrElse faceAreaConveyanceTol > 1.0F OrElse Single.IsNaN(faceAreaConveyanceTol)) Then
            sb.AppendLine("Face Area Conveyance Ratio must be between " & MinimumFaceConveyanceTol.ToString & " and 1. (Default=" & DefaultFaceConveyanceTol.ToString & ")")
            inputsGood = False
        End If

        If faceLaminarDepth < 0 OrElse Single.IsNaN(faceLaminarDepth) Then
            sb.AppendLine("Laminar Depth must be >=0. (0=Off, Default=" & DefaultLaminarDepthTol().ToString & ")")
            inputsGood = False
        End If

        If Not inputsGood Then
            status = New PropertyTablesState(TablesStatus.FatalError, sb.ToString)
            Return True
        End If

        ' False means no fatal state, and status is left untouched.
        Return False
    End Function

    ''' <summary>
    ''' Checks that the source files behind terrain and land cover still exist. It is called only
    ''' from ContainsCurrentTables after HasFatalPropertyTableStates has ruled out a missing
    ''' terrain, which is why terrain is used without a null check. whyCantWeCompute is written only
    ''' when the answer is False.
    ''' </summary>
    Private Function CanComputePropertyTables(ByRef whyCantWeCompute As String) As Boolean

        Dim terrain As TerrainLayer = Geometry.Terrain
        Dim landCover As LandCover = Geometry.LandCover
        Dim canCompute As Boolean = True
        Dim errMsgBuilder As New Text.StringBuilder

        'Check terrain file(s) exist
        If Not terrain.AllSourceFilesExist Then
            canCompute = False
            errMsgBuilder.AppendLine("Terrain file(s) are missing.")
        End If

        'Check land cover file(s) exist
        Dim landCoverFilename = Geometry.LandCoverFilename

        ' Land cover is optional: an empty filename passes, but a named one whose file or layer is
        ' missing blocks computation.
        If Not String.IsNullOrEmpty(landCoverFilename) Then
            If IO.File.Exists(landCoverFilename) AndAlso landCover IsNot Nothing Then
                If Not landCover.AllSourceFilesExist Then
                    canCompute = False
                    errMsgBuilder.AppendLine("Land cover file(s) are missing.")
                End If
            Else
                canCompute = False
                errMsgBuilder.AppendLine("Land cover file(s) are missing.")
            End If
        End If

        If canCompute = False Then
            whyCantWeCompute = errMsgBuilder.ToString()
        End If

        Return canCompute
    End Function

    ''' <summary>
    ''' Compares each tolerance and Manning's n stored as an attribute on the mesh group with the
    ''' row's current value; any difference makes the tables out of date and is described in msg.
    ''' </summary>
    Private Function ShouldRecomputePropertiesFromFilterToleranceChanges(
        hr As H5Assist.H5Reader, meshIdx As Integer, ByRef msg As String) As Boolean

        Dim meshName As String = GetFeatureName(meshIdx)
        Dim meshgroupname As String = MeshFV2D.MakeMeshGroupName(meshName)
        Dim shouldRecompute = False
        Dim changeMsg As String = "Tolerances have changed."

        ' A missing attribute reads as NaN, and NaN compares unequal to everything, so it always
        ' counts as a change. Example: a stored 0.003 against a current 0.005 adds the line "Cell
        ' Volume Tolerance changed from '0.003' to '0.005'".
        Dim tol = Sub(tolName As String, cur As Single)
                      Dim hTol = hr.TryReadSingleAttributeScalar(meshgroupname, tolName, Single.NaN)
                      If hTol <> cur Then
                          changeMsg = changeMsg & Environment.NewLine & tolName & " changed from " & InSingleQuotes(hTol.ToString) & " to " & InSingleQuotes(cur.ToString)
                          shouldRecompute = True
                      End If
                  End Sub

        tol(sCellVolumeTol, GetFilterTolCellVol(meshIdx))
        tol(sFaceProfileTol, GetFilterTolFaceProfile(meshIdx))
        tol(sFaceElevAreaTol, GetFilterTolFaceElevArea(meshIdx))
        tol(sFaceAreaConveyanceRatioTol, GetFaceAreaConveyanceRatioTol(meshIdx))
        tol(sCellMinAreaFraction, GetFilterCellMinAreaFrac(meshIdx))
        tol(sFaceLaminarDepth, GetFaceLaminarDepth(meshIdx))
        ' Manning's n is compared too, since CreatePropertyTables writes it into every face row of
        ' the tables.
        tol(sManningsN, GetManningsN(meshIdx))

        If shouldRecompute Then
            msg = changeMsg
        Else
            msg = ""
        End If

        Return shouldRecompute
    End Function

    ''' <summary>
    ''' Checks run in a fixed order and the first failure is returned as OutOfDate: file present,
    ''' tables present, tolerances unchanged, terrain name and date unchanged, land cover name and
    ''' date unchanged, then the land cover region hash.
    ''' </summary>
    Private Function CheckPropertyTablesVerifiableStates(meshIdx As Integer, terrain As TerrainLayer) As PropertyTablesState

        Dim landCover As LandCover = Geometry.LandCover
        Dim meshName As String = GetFeatureName(meshIdx)
        Dim terrainFileName As String = Geometry.TerrainFilename

        ' A geometry not yet written to disk has no tables.
        If Not IO.File.Exists(SourceFilename) Then
            Return New PropertyTablesState(TablesStatus.OutOfDate, "HDF geometry file does not exist.")
        End If

        Using hr As New H5Assist.H5Reader(SourceFilename)
            Dim meshgroupname As String = MeshFV2D.MakeMeshGroupName(meshName)

            ' First check that hdf file contains cell volume - area tables.
            ' If it doesn't contain those tables, there is no point in checking the other tables.            
            Dim reqDset = meshgroupname & "/Cells Volume Elevation Info"
            ' Only the cell volume info dataset is tested as the sign that tables exist; without
            ' it nothing else is checked.
            If Not hr.ExistsAsGroup(meshgroupname) OrElse Not hr.ExistsAsDataset(reqDset) Then
                Return New PropertyTablesState(TablesStatus.OutOfDate, "Property tables do not exist.")
            End If

            ' Check if any of the user input filter settings has changed
            Dim msg = ""
            If ShouldRecomputePropertiesFromFilterToleranceChanges(hr, meshIdx, msg) Then
                Return New PropertyTablesState(TablesStatus.OutOfDate, msg)
            End If

            ' Missing attributes come back as empty strings, which count as tables without terrain
            ' information.
            Dim prevTerrainFilename As String = hr.TryReadStringAttributeScalar(meshgroupname, "Terrain Filename", "")
            Dim prevTerrainDate As String = hr.TryReadStringAttributeScalar(meshgroupname, "Terrain File Date", "")
            If prevTerrainFilename = "" OrElse prevTerrainDate = "" Then
                Return New PropertyTablesState(TablesStatus.OutOfDate, "Property tables don't have associated terrain information.")
            End If

            ' Doing some backwards-compatible namechecking here.
            If prevTerrainFilename <> Utilities.Path.MakeRelative(terrain.SourceFilename, Me.SourceFilename) AndAlso
                prevTerrainFilename <> IO.Path.GetFileName(terrainFileName) Then
                ' The stored name passes when it equals either the terrain path relative to this
                ' file (the form CreatePropertyTables writes) or the bare file name from
                ' Geometry.TerrainFilename; only when both differ is the terrain treated as
                ' changed.
                Return New PropertyTablesState(TablesStatus.OutOfDate, "Associated terrain has been changed.")
            End If

            ' The terrain file's timestamp, converted by ConvertToDSSDateTime, must equal the
            ' stored date string; the check is skipped when the terrain file does not exist.
            If IO.File.Exists(terrain.SourceFilename) AndAlso Utility.DSS.ConvertToDSSDateTime(FileDateTime(terrain.SourceFilename)) <> prevTerrainDate Then
                'Terrain File has been updated
                Return New PropertyTablesState(TablesStatus.OutOfDate, "Associated terrain has been updated.")
            End If

            ' If the user changed the landcover to no landcover after making tables which included landcover, we need to 
            ' redo the tables.

            Dim landCoverFilename As String = Geometry.LandCoverFilename
            ' Both land cover attributes read as empty when CreatePropertyTables built the tables
            ' without a land cover, since it deletes them first.
            Dim landCoverPrevFilename As String = hr.TryReadStringAttributeScalar(meshgroupname, "Land Cover Filename", "")
            Dim landCoverPrevDate As String = hr.TryReadStringAttributeScalar(meshgroupname, "Land Cover File Date", "")

            ' No land cover now: tables built with one are out of date; otherwise they are current
            ' and the region hash is not consulted.
            If String.IsNullOrEmpty(landCoverFilename) Then
                If landCoverPrevFilename <> "" Then
                    Return New PropertyTablesState(TablesStatus.OutOfDate,
                                                   "Property tables were previously computed with a " &
                                                   "Manning's n layer, but the current geometry " &
                                                   "isn't associated with one.")
                End If

                Return New PropertyTablesState(TablesStatus.Good, "Mesh property tables are current.")

            ElseIf IO.File.Exists(landCoverFilename) AndAlso landCover IsNot Nothing Then
                'Check filename compare and check date 
                If Utilities.Path.MakeRelative(
                        landCover.SourceFilename, Me.SourceFilename) <> landCoverPrevFilename Then

                    ' Note that this comparison would not catch the case where landCoverFilename was changed from
                    ' absolute to relative (or vice-versa) while the geometry is at a different location.

                    Return New PropertyTablesState(TablesStatus.OutOfDate,
                                                   "Associated Manning's n layer has changed.")
                End If

                ' With the land cover layer loaded, both its path relative to this file and its
                ' date string must match what CreatePropertyTables stored.
                If landCover.SourceFileDateString <> landCoverPrevDate Then
                    Return New PropertyTablesState(TablesStatus.OutOfDate,
                                               "Associated Manning's n layer data has been updated.")
                End If

            Else
                'Check filename compare and check for hash change
                If Utilities.Path.MakeRelative(landCoverFilename, SharedData.RasMapFilename) <> landCoverPrevFilename Then
                    ' Here a land cover is named but its file or layer is unavailable, so only the
                    ' name is compared, made relative to SharedData.RasMapFilename rather than to
                    ' this file.
                    Return New PropertyTablesState(TablesStatus.OutOfDate, "Associated Manning's n layer has changed.")
                End If

            End If

            'Check Land Cover Regions Hash
            Dim regionsHash = New Utility.Hash()
            ' The hash covers the land cover region polygons, which override face n values;
            ' CreatePropertyTables stores the same hash, and only when it used a land cover.
            Geometry.LandCoverRegions.MD5HashAppend(regionsHash)

            Dim hashOrig = regionsHash.HashBytes
            Dim storedHash() As Byte = Nothing
            hr.TryReadAttribute(meshgroupname, "Property Tables LC Hash", storedHash)

            ' An absent or empty stored hash counts as changed regions.
            If storedHash.IsNullOrEmpty Then
                Return New PropertyTablesState(TablesStatus.OutOfDate,
                                               "Manning's n regions have been added or changed.")
            ElseIf Not Utility.Hash.HashEquals(storedHash, hashOrig) Then
                Return New PropertyTablesState(TablesStatus.OutOfDate,
                                                   "Manning's n regions have changed.")
            End If

            Return New PropertyTablesState(TablesStatus.Good, "Mesh property tables are current.")
        End Using

    End Function

    ''' <summary>
    ''' Forces the recomputation of the property tables, even if the tolerances did not change.
    ''' With simpleTables the tables are computed without subgrid detail.
    ''' </summary>
    Private Sub ForceComputeTables(Optional ByVal simpleTables As Boolean = False)
        ' Without a terrain the user is asked to associate one and the call ends; tables are built
        ' on a later request.
        If Geometry.Terrain Is Nothing Then
            MsgBox("Terrain not specified for this geometry - associate a terrain with this geometry and then try to recompute again.")
            Geometry.AssociateTerrain()
            Return
        End If

        ' A forced, non-verbose run; exceptions are reported to the message log instead of
        ' reaching the menu handler.
        Try
            EnsurePropertyTables(True, False, simpleTables)
        Catch ex As Exception
            SharedData.ReportMessage("Error computing 2D Flow area tables:", False, False)
            SharedData.ReportMessage(ex.Message, False, False)
        End Try
    End Sub

    ''' <summary>
    ''' Assumes that the tables do not exist and performs the creation of all 2D Flow Area property tables on the grids.
    ''' </summary>
    Private Sub CreatePropertyTables(meshIdx As Integer, progressType As Global.Utility.Progress.ProgressReportingType, Optional simpleTables As Boolean = False)
        ' Turns the reporting type into a ProgressReporter. The popup case gives the work to
        ' SimpleComputeWindow, which supplies its own reporter and calls the public overload
        ' itself, so this method returns without calling it again.
        Dim meshName As String = GetFeatureName(meshIdx)
        Dim progress As Global.Utility.Progress.ProgressReporter = Global.Utility.Progress.ProgressReporter.None

        If progressType = Global.Utility.Progress.ProgressReportingType.None Then
            ' The mesh name in parentheses is added to each message so output from different
            ' meshes can be told apart.
            progress = Global.Utility.Progress.ProgressReporter.ConsoleWriteRasParseable.WithMessageModifier("", InParentheses(meshName))
        ElseIf progressType = Global.Utility.Progress.ProgressReportingType.SharedDataReportMessage Then
            ' Progress goes to the shared progress reporter and messages to
            ' SharedData.ReportMessage, with FatalError messages flagged as errors.
            progress = New Global.Utility.Progress.ActionProgressReporter(SharedData.GetProgressReporter(""), Sub(msg, msgType) SharedData.ReportMessage(msg, False, msgType = Global.Utility.Progress.MessageType.FatalError)).WithMessageModifier("", InParentheses(meshName))
        ElseIf progressType = Global.Utility.Progress.ProgressReportingType.PopupWindow Then
            SimpleComputeWindow.Compute(
                Sub(rep) CreatePropertyTables(meshIdx, rep, simpleTables),
                "Computing Property Tables for " & meshName,
                SharedData.RasMapper, False)

            Return
        End If

        CreatePropertyTables(meshIdx, progress, simpleTables)

    End Sub

    ''' <summary>
    ''' Assumes that the tables do not exist and performs the creation of all 2D Flow Area property tables on the grids.
    ''' </summary>
    Public Sub CreatePropertyTables(meshIdx As Integer, Optional reporter As Global.Utility.Progress.ProgressReporter = Nothing,
                                    Optional simpleTables As Boolean = False)
        ' Builds every table of one mesh in four steps: terrain profiles per face, a Manning's n
        ' per face from the mesh default, land cover and regions, face area/perimeter/n tables,
        ' then cell volume tables. Everything goes into the mesh group of the geometry file, and
        ' face and cell minimum elevations are also stored on meshFV.
        Dim meshName As String = GetFeatureName(meshIdx)
        Dim meshFV = Me.Mesh(meshIdx)

        If reporter Is Nothing Then
            ' A null reporter becomes the no-op reporter so the steps can report without checks.
            reporter = Global.Utility.Progress.ProgressReporter.None
        End If

        Dim terrain = Geometry.Terrain
        Dim landCover = Geometry.LandCover

        ' Turns off H5Reader logging before the many reads and writes below.
        H5Assist.H5Reader.SetLogging(False)

        ' Tolerances are read once; the same values are both written as attributes and used in the
        ' steps, so what is stored matches what was applied.
        Dim cellVolCompTol As Single = GetFilterTolCellVol(meshIdx)
        Dim cellMinAreaFrac As Single = GetFilterCellMinAreaFrac(meshIdx)
        Dim profileCompTol As Single = GetFilterTolFaceProfile(meshIdx)
        Dim areaElevCompTol As Single = GetFilterTolFaceElevArea(meshIdx)
        Dim convRatio As Single = GetFaceAreaConveyanceRatioTol(meshIdx)

        Dim laminarDepth As Single = GetFaceLaminarDepth(meshIdx)

        Using hw As New H5Assist.H5Writer(SourceFilename, True, False)
            Dim meshgroupname As String = MeshFV2D.MakeMeshGroupName(meshName)

            '' Land cover attributes are only written again when a land cover is used below.
            hw.DeleteAttribute(meshgroupname, "Land Cover Filename")
            ' Land cover attributes are deleted first and rewritten in step 2 only when a land
            ' cover is actually used; otherwise stale values would make
            ' CheckPropertyTablesVerifiableStates compare against a land cover these tables did
            ' not use.
            hw.DeleteAttribute(meshgroupname, "Land Cover File Date")
            hw.DeleteAttribute(meshgroupname, "Property Tables LC Hash")

            ' Stored relative to the geometry file, one of the two forms
            ' CheckPropertyTablesVerifiableStates accepts.
            hw.WriteAttribute(meshgroupname, "Terrain Filename",
                                   Utilities.Path.MakeRelative(terrain.SourceFilename, Me.SourceFilename))

            hw.WriteAttribute(meshgroupname, "Terrain File Date", terrain.SourceFileDateString)

            hw.WriteAttribute(meshgroupname, sCellVolumeTol, cellVolCompTol)
            hw.WriteAttribute(meshgroupname, sFaceProfileTol, profileCompTol)
            hw.WriteAttribute(meshgroupname, sFaceElevAreaTol, areaElevCompTol)
            hw.WriteAttribute(meshgroupname, sFaceAreaConveyanceRatioTol, convRatio)
            hw.WriteAttribute(meshgroupname, sCellMinAreaFraction, cellMinAreaFrac)
            hw.WriteAttribute(meshgroupname, sFaceLaminarDepth, laminarDepth)

            Dim manning As Single = GetManningsN(meshIdx)
            ' An empty Manning's n cell falls back to the default, and the attribute records the
            ' value actually used.
            If Single.IsNaN(manning) Then manning = DefaultMannValue
            hw.WriteAttribute(meshgroupname, sManningsN, manning)

            '' Step 1: Face Profiles.

            Dim locProfileWatch As New Stopwatch
            Dim locFaceValues As New Stopwatch
            Dim locResampleSW As New Stopwatch
            Dim locCellValues As New Stopwatch
            Dim totalSW = Stopwatch.StartNew()

            ' The four step messages are numbered 1/4 to 4/4; each step restarts progress at 0 and
            ' ends at 100.
            locProfileWatch.Start()
            reporter.ReportMessage("Processing 2D Face Profiles (1/4)", Global.Utility.Progress.MessageType.Minor)
            reporter.ReportProgress(0)

            ' Returns one terrain profile per face, simplified with profileCompTol; the callback's
            ' values already span 0 to 100.
            Dim profs() = meshFV.ComputeFaceProfiles(terrain, profileCompTol,
                                      Sub(i) reporter.ReportProgress(i)
            ) '' note reporter.ReportProgress(i) already has range of 0 - 100.

            locProfileWatch.Stop()

            reporter.ReportProgress(100)

            ' Default Mann Value for this area

            Dim manCV(meshFV.Faces.Count - 1) As Single
            ' Every face starts with the mesh-wide n; the land cover and region passes overwrite
            ' only faces where they find a value.
            Utility.Math.ArraySetAll(manCV, manning)

            '' Step 2: Landcover. Samples the land cover at each face midpoint and looks up the Manning's n values.

            reporter.ReportMessage("Processing 2D Manning's n layer (2/4)", Global.Utility.Progress.MessageType.Minor)
            reporter.ReportProgress(0)

            ' Land cover is used only when the layer exists and its source file is present;
            ' otherwise every face keeps the mesh-wide n and no land cover attributes are written.
            If landCover IsNot Nothing AndAlso landCover.SourceFileExists Then
                'Mannings layer
                Dim manningsRegions = Geometry.LandCoverRegions
                Dim manningsNTables = Geometry.LandCoverManningsN
                ' Brings the n lookup tables up to date before GetManningsFromTable is called
                ' below.
                manningsNTables.EnsureCurrentData()

                hw.WriteAttribute(meshgroupname, "Land Cover Filename",
                                   Utilities.Path.MakeRelative(landCover.SourceFilename, Me.SourceFilename))

                hw.WriteAttribute(meshgroupname, "Land Cover File Date", landCover.SourceFileDateString)

                ' This hash of the region polygons is what CheckPropertyTablesVerifiableStates
                ' recomputes and compares later.
                Dim lcHash As New Utility.Hash
                manningsRegions.MD5HashAppend(lcHash)
                hw.WriteAttribute(meshgroupname, "Property Tables LC Hash", lcHash.HashBytes())

                '' Sample the face points for the underlying land cover index

                Dim facePointSamples As PointM() = New PointM(meshFV.Faces.Count - 1) {}
                ' Face midpoints are the sample locations; faceValueCV keeps the raw land cover
                ' byte of each face so the region pass can look it up again with a region index.
                Dim faceValueCV As Byte() = New Byte(meshFV.FaceCount - 1) {}

                Using vctReader As New TiffAssist.ByteTiffReader(landCover.SourceFilename)

                    Dim vctRaster As RasterM = ImageLayer.TiffTileRaster(vctReader)

                    ' The index is built on the land cover raster; its bins are used below as tile
                    ' numbers of that raster, each listing the faces whose midpoints fall in it.
                    Dim centroidIndex As SpatialIndex(Of Integer) = New SpatialIndex(Of Integer)(vctRaster)

                    ' ProgressMod gives the stride between progress reports; this first pass
                    ' covers 0 to 50 percent.
                    Dim modulus = Utility.Math.ProgressMod(meshFV.Faces.Count)

                    '' loop over each face, get its middle, add its location to the
                    '' spatial index
                    For i As Integer = 0 To meshFV.Faces.Count - 1
                        If i Mod modulus = 0 Then
                            reporter.ReportProgress(CInt(50.0F * i / meshFV.Faces.Count))
                        End If

                        facePointSamples(i) = meshFV.FaceSegment(i).MidPoint()
                        centroidIndex.AddInBounds(facePointSamples(i), i)
                    Next

                    '' Sample the point locations for the underlying RegionIndex

                    Dim retValues() As Byte = Nothing
                    ' Second pass, 50 to 100 percent: one tile read per non-empty bin, so the
                    ' raster is read once per tile that holds faces rather than once per face.
                    modulus = Utility.Math.ProgressMod(centroidIndex.Bins.Count)
                    For row As Integer = 0 To centroidIndex.Bins.Count - 1
                        If row Mod modulus = 0 Then
                            reporter.ReportProgress(50 + CInt(50.0F * row / centroidIndex.Bins.Count))
                        End If

                        Dim perCellRegionSampleIdxs As List(Of Integer) = centroidIndex.Bins(row)

                        'Skip any rows without relevant centroids
                        If perCellRegionSampleIdxs.IsNullOrEmpty Then Continue For

                        ' GetTileFillOOB reads that tile into retValues, and SetCellTileRasterM
                        ' describes the same tile as a grid so CellIndex turns a midpoint into an
                        ' offset in retValues.
                        vctReader.GetTileFillOOB(0, row, 0, retValues)
                        Dim windowAlgRasterM As RasterM = New RasterM()
                        vctRaster.SetCellTileRasterM(row, 256, windowAlgRasterM)

                        For Each faceIdx As Integer In perCellRegionSampleIdxs
                            Dim idxCV As Integer = windowAlgRasterM.CellIndex(facePointSamples(faceIdx))
                            Dim valueCV As Byte = retValues(idxCV)
                            faceValueCV(faceIdx) = valueCV

                            ' Region -1 asks for the base land cover n; Single.MaxValue means no
                            ' entry and leaves the face's current value.
                            Dim manNValue = manningsNTables.GetManningsFromTable(faceValueCV(faceIdx), -1)
                            If manNValue <> Single.MaxValue Then manCV(faceIdx) = manNValue
                        Next

                    Next
                End Using

                ' now, the regions override the values of the faces they contain
                Dim extentRatio As Extent = meshFV.GetExtent.Ratio(1.01)

                ' The extent is slightly enlarged (Ratio 1.01) and every face midpoint goes in, so
                ' each region can find candidate faces by extent before the exact containment
                ' test.
                Dim faceLookupIndex As New DistinctSpatialIndex(extentRatio, meshFV.FaceCount, 4096)

                ' put all facepoints into the spatial index
                For i As Integer = 0 To meshFV.FaceCount - 1
                    faceLookupIndex.Add(facePointSamples(i), i)
                Next

                '' For each polygon, find the midpoints which reside on it, 
                '' compute the development tin for the polygon,
                '' test each midpoint, then set the manning value

                For polyIds As Integer = 0 To Geometry.LandCoverRegions.FeatureCount - 1
                    ' Regions are applied in feature order after the raster pass, so a region
                    ' value replaces the land cover value and a later region replaces an earlier
                    ' one where they overlap. Invalid polygons are skipped.
                    Dim poly As Polygon = Geometry.LandCoverRegions.Polygon(polyIds)

                    If Not poly.IsValid Then
                        Continue For
                    End If

                    ' The extent query gives candidates only; the development TIN test below
                    ' decides whether a midpoint is really inside.
                    Dim polyFaceIdxs As List(Of Integer) = faceLookupIndex.GetElements(poly.ComputeExtent(), True)

                    If polyFaceIdxs.IsNullOrEmpty Then
                        Continue For
                    End If

                    Dim polygonTin As DevelopmentTin = PolygonFeatureLayer.ComputeDevelopmentTIN(poly)

                    For j As Integer = 0 To polyFaceIdxs.Count - 1
                        Dim faceNodeIndex As Integer = polyFaceIdxs(j)

                        If polygonTin.ContainsPoint(facePointSamples(faceNodeIndex)) Then
                            ' The region index together with the face's land cover byte selects n;
                            ' Single.MaxValue again means no entry and the face keeps its value.
                            Dim faceManningsValue As Single = manningsNTables.GetManningsFromTable(faceValueCV(faceNodeIndex), polyIds)
                            If faceManningsValue <> Single.MaxValue Then manCV(faceNodeIndex) = faceManningsValue
                        End If
                    Next
                Next
            End If

            reporter.ReportProgress(100)

            ' Step 3: Area / Elevation / Wetted Perimeter
            locFaceValues.Start()
            reporter.ReportMessage("Processing 2D Face Tables (3/4)", Global.Utility.Progress.MessageType.Minor)
            reporter.ReportProgress(0)

            ' Four datasets are streamed: per-face info (start row, row count), the shared values
            ' rows, the minimum elevation and the low elevation centroid. Info rows point into the
            ' values rows, e.g. face 0 with 12 rows gets (0, 12) and face 1 with 8 rows gets (12,
            ' 8).
            Using pf As New HDFBufferedWriter(Of Integer)(hw, meshgroupname & "/Faces Area Elevation Info", meshFV.Faces.Count,
                                                          2, "Face", {"Starting Index", "Count"})
                Using pA As New HDFBufferedWriter(Of Single)(hw, meshgroupname & "/Faces Area Elevation Values", 0,
                                                          4, "row", {"Z", "Area", "Wetted Perimeter", sManningsN})
                    Using fmin As New HDFBufferedWriter(Of Single)(hw, meshgroupname & "/Faces Minimum Elevation", meshFV.Faces.Count,
                                                              1, "Face", {"Minimum Elevation"})

                        Using fLowZ As New HDFBufferedWriter(Of Single)(hw, meshgroupname & "/Faces Low Elevation Centroid", meshFV.Faces.Count,
                                                                        1, "Face", {"Centroid station for bottom 5% of the face area"})

                            Dim modf = Utility.Math.ProgressMod(meshFV.Faces.Count)

                            For iface = 0 To meshFV.Faces.Count - 1

                                If iface Mod modf = 0 Then reporter.ReportProgress(CInt(100.0F * iface / meshFV.Faces.Count))

                                Dim face = meshFV.Faces(iface)
                                Dim faceProfile = profs(iface)
                                ' The slot is released as soon as it is read to keep memory down;
                                ' later faces' slots are still filled, which the empty-profile
                                ' report below relies on.
                                profs(iface) = Nothing '' reclaim the profile slot.

                                ' An empty profile means the terrain does not reach this face. The
                                ' error lists this face and each later face whose profile is also
                                ' empty (earlier slots are already cleared), then aborts the whole
                                ' build.
                                If faceProfile.Count = 0 Then
                                    Dim faceIdxs As New Text.StringBuilder()
                                    faceIdxs.Append(iface.ToString)
                                    For jj = iface + 1 To meshFV.Faces.Count - 1
                                        '' Not a perfect list of remaining faces
                                        If profs(jj).Count = 0 Then
                                            faceIdxs.Append(", ")
                                            faceIdxs.Append(jj.ToString)
                                        End If
                                    Next
                                    Throw New Exception("Unable to compute face tables. The terrain associated with this geometry does not completely cover the 2D Flow Area '" & meshName & "'. See face(s) #(" & faceIdxs.ToString & ")")
                                End If

                                'Face Area, Width, Elev table

                                Dim t = New ProfileHydraulicPropertiesTable(faceProfile, areaElevCompTol, convRatio, laminarDepth, False)
                                ' The table is built from the profile with the area tolerance,
                                ' conveyance ratio and laminar depth; centroidval is the station
                                ' of the centroid of the lowest 5% of the face area.
                                Dim centroidval As Single = t.ComputeCentroidAtArea(0.05F)
                                fLowZ.AddRow(centroidval)

                                ' The first table row is the lowest, so its elevation is the face
                                ' minimum; step 4 reads it back through meshFV.Faces when
                                ' extending cell tables down to their faces.
                                face.MinimumElevation = t.HydrProp.First.Elevation

                                fmin.AddRow(face.MinimumElevation)

                                ' The start index is the count of value rows already written,
                                ' which is exactly where this face's rows begin.
                                pf.AddRow(pA.RowsWritten, t.HydrProp.Count)

                                For Each prop In t.HydrProp
                                    ' Each row repeats the face's n, so n is stored per elevation
                                    ' even though it is constant along the table.
                                    pA.AddRow(New Single() {prop.Elevation, prop.Area, prop.WettedPerimeter, manCV(iface)})
                                Next

                                meshFV.SetFaceMinElevation(iface, face.MinimumElevation)
                            Next
                        End Using
                    End Using
                End Using
            End Using

            ' Releases the profile array before the cell pass allocates its own buffers.
            profs = Nothing
            GC.Collect()
            locFaceValues.Stop()

            reporter.ReportProgress(100)

            ' Step 4: Preprocess cell information.

            reporter.ReportMessage("Processing 2D Cells (4/4)", Global.Utility.Progress.MessageType.Minor)
            reporter.ReportProgress(0)

            ' Buffers reused for the terrain sample and the mask of every cell.
            Dim vb(10000 - 1) As Single
            ' Both buffers match the 10000 passed to ComputeRasterM below; the loops index them up
            ' to Cols*Rows, so each cell raster must stay within 10000 samples.
            Dim maskb(10000 - 1) As Boolean
            Dim cellSortedPoints As List(Of SegmentM) = Nothing

            ' Reset for every cell to that cell's elevation range; cellHisto and
            ' cellHistoCorrected are likewise reused across cells.
            Dim cellMinimumHisto As New Histogram(256)
            Dim cellHisto As New Point2DCollection

            Dim cellHistoCorrected As New Point2DCollection

            ' The terrain HDF reader and one open FloatTiffReader per raster file are shared by
            ' all cells so each file is opened once; the Finally below disposes the readers.
            Using trr As New H5Assist.H5Reader(terrain.SourceFilename)

                ' Create a terrain cache for the raster files.

                Dim dictTerrain As New Dictionary(Of String, TiffAssist.FloatTiffReader)()
                For n As Integer = 0 To terrain.RasterFileCount - 1
                    Dim rasterFilename As String = terrain(n)
                    ' A missing raster file aborts the build, after the readers already opened are
                    ' disposed.
                    If Not IO.File.Exists(rasterFilename) Then
                        dictTerrain.DisposeAll()
                        Throw New Exception("Error resampling terrain. File '" & rasterFilename & "' does not exist.")
                    End If

                    dictTerrain.Add(rasterFilename, New TiffAssist.FloatTiffReader(rasterFilename))
                Next

                Try

                    Using pC As New HDFBufferedWriter(Of Integer)(hw, meshgroupname & "/Cells Volume Elevation Info", meshFV.CellCount,
                                                          2, "Cell", {"Starting Index", "Count"})
                        Using pV As New HDFBufferedWriter(Of Single)(hw, meshgroupname & "/Cells Volume Elevation Values", 0,
                                                          2, "row", {"Elevation", "Volume"})

                            Using pS As New HDFBufferedWriter(Of Single)(hw, meshgroupname & "/Cells Surface Area", meshFV.CellCount,
                                                          1, "Cell", {"Surface Area"})

                                Dim cellmaskswatch As New Stopwatch()
                                Dim modc = Utility.Math.ProgressMod(meshFV.CellCount)
                                For icell = 0 To meshFV.CellCount - 1
                                    If icell Mod modc = 0 Then reporter.ReportProgress(CInt(100.0F * icell / meshFV.CellCount))

                                    Dim cell = meshFV.Cell(icell)

                                    Dim cellPolygon As Polygon = meshFV.CellPolygon(icell)

                                    ' The polygon area is the reference: the raster only
                                    ' approximates the cell, so the sampled totals are rescaled to
                                    ' it below.
                                    Dim cpArea As Double = cellPolygon.Area

                                    cellHistoCorrected.Clear()

                                    ' A cell with one face or none gets no table and a NaN minimum
                                    ' in the Else branch below.
                                    If cell.Faces.Count > 1 Then
                                        locCellValues.Start()
                                        ' Cleared so no sample keeps a mark from the previous
                                        ' cell's mask.
                                        Array.Clear(maskb, 0, maskb.Count)

                                        Dim cellRaster As RasterM = RasterM.ComputeRasterM(10000, cellPolygon.MaxX, cellPolygon.MinX, cellPolygon.MaxY, cellPolygon.MinY)

                                        locCellValues.Stop()

                                        locResampleSW.Start()
                                        terrain.Resample(cellRaster, vb, cellSortedPoints, trr, dictTerrain)
                                        locResampleSW.Stop()

                                        locCellValues.Start()

                                        cellmaskswatch.Start()
                                        cellPolygon.Rasterize(cellRaster, maskb)
                                        cellmaskswatch.Stop()

                                        '' Find min/max values from masked zone
                                        Dim maxElev As Single = Single.MinValue
                                        Dim minElev As Single = Single.MaxValue
                                        ' Min and max over masked samples, skipping samples equal
                                        ' to -9999.
                                        For idx As Integer = 0 To cellRaster.Cols * cellRaster.Rows - 1
                                            If maskb(idx) Then
                                                Dim terrainElev As Single = vb(idx)
                                                If terrainElev <> -9999.0F Then
                                                    If terrainElev > maxElev Then maxElev = terrainElev
                                                    If terrainElev < minElev Then minElev = terrainElev
                                                End If
                                            End If
                                        Next

                                        ' A flat cell (max equal to min), or one with no usable
                                        ' samples, skips the histogram and gets a single point at
                                        ' minElev.
                                        If maxElev > minElev Then
                                            cellMinimumHisto.Reset(minElev, maxElev)

                                            ' Each sample stands for CellSize squared of area,
                                            ' e.g. 2 x 2 = 4 per sample.
                                            Dim cellArea As Double = cellRaster.CellSize * cellRaster.CellSize
                                            ' Runs of equal consecutive elevations are counted and
                                            ' added in one AddArea call; the first flush passes
                                            ' zero area at Single.MinValue because cellCount is
                                            ' still 0.
                                            Dim prevElev As Single = Single.MinValue
                                            Dim cellCount As Integer = 0

                                            '' Sum areas of each cell.
                                            For idx As Integer = 0 To cellRaster.Cols * cellRaster.Rows - 1
                                                Dim terrainElev As Single = vb(idx)

                                                If maskb(idx) AndAlso terrainElev <> -9999.0F Then
                                                    If terrainElev = prevElev Then
                                                        cellCount += 1
                                                    Else
                                                        'Elev Count
                                                        cellMinimumHisto.AddArea(prevElev, cellArea * cellCount)

                                                        prevElev = terrainElev
                                                        cellCount = 1
                                                    End If
                                                End If
                                            Next

                                            '' do last cell
                                            cellMinimumHisto.AddArea(prevElev, cellArea * cellCount)

                                            ' cellHisto holds cumulative area (X) against
                                            ' elevation (Y); ratio rescales X so the top equals
                                            ' the polygon area, e.g. polygon 1000 against a
                                            ' sampled 960 gives a ratio of about 1.0417.
                                            cellMinimumHisto.ComputeCumulativeValues(cellHisto)
                                            Dim ratio As Single = CSng(cpArea / cellHisto.Last().X)

                                            cellHisto.RatioX(ratio)

                                            ' handle bottom
                                            cellHistoCorrected.Clear()
                                            ' Volume is integrated upward: each step adds the
                                            ' elevation rise times the mean of the two areas, so
                                            ' (200,100),(600,101),(1000,102) becomes
                                            ' (0,minElev),(400,101),(1200,102).
                                            cellHistoCorrected.Add(0.0F, minElev)

                                            Dim lastX As Single = 0.0F
                                            For ii As Integer = 1 To cellHisto.Count - 1
                                                Dim midx As Single = CSng(0.5 * (cellHisto(ii - 1).X + cellHisto(ii).X))
                                                Dim delY As Single = cellHisto(ii).Y - cellHisto(ii - 1).Y

                                                lastX += delY * midx

                                                cellHistoCorrected.Add(lastX, cellHisto(ii).Y)
                                            Next

                                            '' Simplify this if filtering is turned on
                                            If cellVolCompTol > 0 Then
                                                ' Simplifies the volume curve with cellVolCompTol; 0
                                                ' keeps every point.
                                                cellHistoCorrected = cellHistoCorrected.Filter(cellVolCompTol, Nothing)
                                            End If

                                            '' Cut off the bottom of the volume elevation table below the
                                            '' minimum area fraction of the cell.
                                            If cellMinAreaFrac > 0 Then
                                                ' Trims the bottom of the table where little of the
                                                ' cell is wet: volume divided by depth above the
                                                ' first point is an average area, and at the first
                                                ' point where it exceeds pctArea the previous
                                                ' segment is cut by the line of constant area
                                                ' pctArea starting at the bottom.
                                                Dim pctArea As Double = cpArea * cellMinAreaFrac
                                                For ii As Integer = 1 To cellHistoCorrected.Count - 1
                                                    ' Example: cpArea 1000 and fraction 0.01 give
                                                    ' pctArea 10; with (0,100),(1,100.5),(30,101), point
                                                    ' 1 gives 2 and point 2 gives 30, so segment
                                                    ' (1,100.5)-(30,101) meets the line through (0,100)
                                                    ' and (10,101) at about (5.83,100.58).
                                                    If (cellHistoCorrected(ii).X / (cellHistoCorrected(ii).Y - cellHistoCorrected(0).Y)) > pctArea Then
                                                        ' If the first step already exceeds the fraction
                                                        ' there is nothing to trim.
                                                        If ii = 1 Then Exit For

                                                        Dim p1 As SegmentM = New SegmentM(New PointM(CDbl(cellHistoCorrected(ii - 1).X), CDbl(cellHistoCorrected(ii - 1).Y)), New PointM(CDbl(cellHistoCorrected(ii).X),
                                                                                          CDbl(cellHistoCorrected(ii).Y)))
                                                        Dim p2 As SegmentM = New SegmentM(New PointM(0D, CDbl(cellHistoCorrected(0).Y)), New PointM((cellHistoCorrected(ii).Y - cellHistoCorrected(0).Y) *
                                                                                          pctArea, CDbl(cellHistoCorrected(ii).Y)))

                                                        Dim intersectX As Double = 0
                                                        Dim intersectY As Double = 0
                                                        ' Without an intersection within 0.01 the table is
                                                        ' left unchanged.
                                                        If Not p1.Intersects(p2, intersectX, intersectY, 0.01) Then
                                                            Exit For
                                                        End If

                                                        'Once we get there, we stop
                                                        If ii > 2 Then cellHistoCorrected.RemoveRange(1, ii - 2)
                                                        ' Points 1 to ii-2 have been removed, so index 1 now
                                                        ' holds the old point ii-1, which the intersection
                                                        ' replaces; the table then runs bottom,
                                                        ' intersection, old point ii.
                                                        cellHistoCorrected(1) = New Point2D(CSng(intersectX), CSng(intersectY))
                                                        Exit For
                                                    End If
                                                Next
                                            End If
                                        Else
                                            cellHistoCorrected.Clear()
                                            cellHistoCorrected.Add(0.0F, minElev)
                                        End If

                                        If cellHistoCorrected.Count > 0 Then

                                            ' always extend minimum out to the lowest face elevation
                                            Dim minMidFaceElev As Single = Single.MaxValue
                                            ' The table bottom is lowered to the lowest minimum
                                            ' elevation among the cell's faces, so the cell table
                                            ' reaches at least as low as its lowest face.
                                            For Each faceIdx In cell.Faces
                                                minMidFaceElev = Math.Min(minMidFaceElev, meshFV.Faces(faceIdx).MinimumElevation)
                                            Next

                                            If minMidFaceElev < cellHistoCorrected(0).Y Then
                                                cellHistoCorrected.AssignY(0, minMidFaceElev)
                                            End If

                                            ' Simple tables replace the curve with a single point
                                            ' at the mean masked elevation, dropping subgrid
                                            ' detail.
                                            If simpleTables Then
                                                Dim totalZ As Double = 0
                                                Dim cellCounter As Integer = 0

                                                For idx As Integer = 0 To cellRaster.Cols * cellRaster.Rows - 1
                                                    If maskb(idx) AndAlso vb(idx) <> -9999.0F Then
                                                        totalZ += vb(idx)
                                                        cellCounter += 1
                                                    End If
                                                Next

                                                Dim meanZ As Double = totalZ / cellCounter

                                                cellHistoCorrected.Clear()
                                                cellHistoCorrected.Add(0.0, meanZ)
                                            End If
                                        End If
                                        ' The cell minimum is the first table elevation, or NaN
                                        ' when there is no table.
                                        If cellHistoCorrected.Count > 0 Then
                                            cell.MinimumElevation = cellHistoCorrected.First.Y
                                        Else
                                            cell.MinimumElevation = Single.NaN
                                        End If
                                        locCellValues.Stop()
                                    Else
                                        cell.MinimumElevation = Single.NaN
                                        cellHistoCorrected.Clear()

                                    End If

                                    ' Same layout as the faces: start row and count, then
                                    ' (elevation, volume) rows. Cells without a table get a count
                                    ' of 0, which ReadTable turns into Nothing.
                                    pC.AddRow(pV.RowsWritten, cellHistoCorrected.Count)
                                    For Each volPt In cellHistoCorrected
                                        pV.AddRow(volPt.Y, volPt.X) ' elev, volume
                                    Next

                                    ' The polygon area is written for every cell, including those
                                    ' without a table.
                                    pS.AddRow(CSng(cpArea))

                                    meshFV.SetCellMinElevation(icell, cell.MinimumElevation)
                                Next

                            End Using
                        End Using
                    End Using

                    ' Simple mode writes the face datasets again under the same names as step 3:
                    ' one row per face at the face minimum raised to the higher adjacent cell
                    ' minimum, zero area, the face length as wetted perimeter and the face n.
                    If simpleTables Then
                        '' A single area entry per face at the face minimum elevation.

                        Using pf As New HDFBufferedWriter(Of Integer)(hw, meshgroupname & "/Faces Area Elevation Info", meshFV.Faces.Count,
                                                  2, "Face", {"Starting Index", "Count"})
                            Using pA As New HDFBufferedWriter(Of Single)(hw, meshgroupname & "/Faces Area Elevation Values", 0,
                                                          4, "row", {"Z", "Area", "Wetted Perimeter", sManningsN})
                                Using fmin As New HDFBufferedWriter(Of Single)(hw, meshgroupname & "/Faces Minimum Elevation", meshFV.Faces.Count,
                                                                       1, "Face", {"Minimum Elevation"})
                                    For iface = 0 To meshFV.Faces.Count - 1
                                        Dim face = meshFV.Faces(iface)

                                        ' NaN cell minima are ignored, e.g. a face minimum of
                                        ' 100.2 with cells at 100.5 and NaN gives 100.5.
                                        Dim facemin As Single = face.MinimumElevation

                                        'adjust minimum face if one of the cells is higher 
                                        If Not Single.IsNaN(meshFV.Cell(face.cellA).MinimumElevation) Then facemin = Math.Max(facemin, meshFV.Cell(face.cellA).MinimumElevation)
                                        If Not Single.IsNaN(meshFV.Cell(face.cellB).MinimumElevation) Then facemin = Math.Max(facemin, meshFV.Cell(face.cellB).MinimumElevation)

                                        fmin.AddRow(facemin)
                                        pf.AddRow(pA.RowsWritten, 1)
                                        pA.AddRow(facemin, 0.0F, CSng(meshFV.FacePolylineLength(iface)), manCV(iface))

                                    Next
                                End Using
                            End Using
                        End Using
                    End If

                Catch ex As Exception
                    SharedData.ReportMessage("Property Tables error: " & ex.Message, False, False)
                    ' Rethrown so EnsurePropertyTables and its caller see the failure; the Finally
                    ' still disposes the raster readers.
                    Throw '' push the exception back up
                Finally
                    dictTerrain.DisposeAll()
                End Try

            End Using

            reporter.ReportProgress(100)

            ' Marks the mesh's cell minima as set; the values were stored per cell by
            ' SetCellMinElevation above.
            meshFV.CellMinimumElevationSet(True)

            ' Cell minima get their own dataset, named through CellMinimumDataset so readers build
            ' the same path.
            Using pC As New HDFBufferedWriter(Of Single)(hw, CellMinimumDataset(meshgroupname), meshFV.CellCount, 1, "Cell",
                                                         {"Minimum Elevation"})
                For ic = 0 To meshFV.CellCount - 1
                    Dim cell = meshFV.Cell(ic)
                    pC.AddRow(cell.MinimumElevation)
                Next
            End Using

            totalSW.Stop()

            Dim lastComputed As String = Utility.DSS.ConvertToDSSDateTime(DateTime.Now)

            ' Written last, once every table and attribute above is in place.
            hw.WriteAttribute(meshgroupname, "Property Tables Last Computed", lastComputed)
        End Using ' of HDF5 Writer

    End Sub

#Region "Read Property tables"
    Public Function MakeMeshGroupName(meshIdx As Integer) As String
        Return MakeMeshGroupName(GetFeatureName(meshIdx))
    End Function

    ''' <summary>
    ''' Must produce the same path as HDFGroupName plus "/" plus the name, which ReadTable builds
    ''' independently.
    ''' </summary>
    Public Shared Function MakeMeshGroupName(meshname As String) As String
        Return "Geometry/2D Flow Areas/" & meshname
    End Function

    Public Function ReadAverageCellElevation(meshIdx As Integer) As Single()
        Return ReadAverageCellElevation(GetFeatureName(meshIdx))
    End Function

    ''' <summary>
    ''' A plain mean of the table's elevations, not weighted by volume or area; a missing or empty
    ''' table gives NaN and a single point gives its own elevation.
    ''' </summary>
    Public Function ReadAverageCellElevation(meshname As String) As Single()
        Dim cellTables As List(Of Point2DCollection) = Me.ReadCellVolumeTables(meshname)
        Dim avgElev(cellTables.Count - 1) As Single
        For i = 0 To cellTables.Count - 1
            Dim table = cellTables(i)

            If table Is Nothing OrElse table.Count = 0 Then
                avgElev(i) = Single.NaN
            ElseIf table.Count = 1 Then
                avgElev(i) = table.First.Y
            Else
                avgElev(i) = table.Average(Function(p2D) p2D.Y)
            End If
        Next
        Return avgElev
    End Function

    Public Function ReadCellVolumeTables(meshIdx As Integer, Optional cellIndexes() As Integer = Nothing) As List(Of Point2DCollection)
        Return ReadCellVolumeTables(GetFeatureName(meshIdx), cellIndexes)
    End Function

    Public Function ReadCellVolumeTables(meshName As String, Optional cellIndexes() As Integer = Nothing) As List(Of Point2DCollection)
        ' Cell value rows are (elevation, volume), so X is volume and Y elevation.
        Return ReadTable(meshName, "Cells Volume Elevation", 1, 0, cellIndexes)
    End Function

    Public Function ReadFaceAreaTables(meshIdx As Integer, Optional faceIndexes() As Integer = Nothing) As List(Of Point2DCollection)
        Return ReadFaceAreaTables(GetFeatureName(meshIdx), faceIndexes)
    End Function

    Public Function ReadFaceAreaTables(meshName As String, Optional faceIndexes() As Integer = Nothing) As List(Of Point2DCollection)
        ' Face value rows are (Z, area, wetted perimeter, n); the column index picks area,
        ' perimeter or n as X, always with Z as Y.
        Return ReadTable(meshName, "Faces Area Elevation", 1, 0, faceIndexes)
    End Function

    Public Function ReadFacePerimeterTables(meshIdx As Integer, Optional faceIndexes() As Integer = Nothing) As List(Of Point2DCollection)
        Return ReadFacePerimeterTables(GetFeatureName(meshIdx), faceIndexes)
    End Function

    Public Function ReadFacePerimeterTables(meshName As String, Optional faceIndexes() As Integer = Nothing) As List(Of Point2DCollection)
        Return ReadTable(meshName, "Faces Area Elevation", 2, 0, faceIndexes)
    End Function

    Public Function ReadFaceMannValues(meshIdx As Integer, Optional faceIndexes() As Integer = Nothing) As Single()
        Return ReadFaceMannValues(GetFeatureName(meshIdx), faceIndexes)
    End Function

    Public Function ReadFaceMannValues(meshName As String, Optional faceIndexes() As Integer = Nothing) As Single()
        Dim mannTables As List(Of Point2DCollection) = Me.ReadFaceManningsNTables(meshName, faceIndexes)
        ' n is constant along a face's table, so the first point's X is the face's value.
        Return (From col In mannTables Select col.First.X).ToArray
    End Function

    Public Function ReadFaceManningsNTables(meshIdx As Integer, Optional faceIndexes() As Integer = Nothing) As List(Of Point2DCollection)
        Return ReadFaceManningsNTables(GetFeatureName(meshIdx), faceIndexes)
    End Function

    Public Function ReadFaceManningsNTables(meshName As String, Optional faceIndexes() As Integer = Nothing) As List(Of Point2DCollection)
        Return ReadTable(meshName, "Faces Area Elevation", 3, 0, faceIndexes)
    End Function

    Public Function ReadFaceConveyanceTables(meshIdx As Integer, Optional faceIndexes() As Integer = Nothing) As List(Of Point2DCollection)
        Return ReadFaceConveyanceTables(GetFeatureName(meshIdx), faceIndexes)
    End Function

    ''' <summary>
    ''' Combines three reads of the same faces: K = factor/n * A * (A/WP)^(2/3), factor 1.486 for US
    ''' customary and 1 otherwise. Example: n 0.06, A 10, WP 5 give R 2 and R^(2/3) about 1.587, so
    ''' K is about 264.6 in SI and 393.2 in US customary.
    ''' </summary>
    Public Function ReadFaceConveyanceTables(meshName As String, Optional faceIndexes() As Integer = Nothing) As List(Of Point2DCollection)
        If String.IsNullOrEmpty(meshName) Then Return Nothing

        Dim areaCollections As List(Of Point2DCollection) = Me.ReadFaceAreaTables(meshName, faceIndexes)
        Dim pcCollections As List(Of Point2DCollection) = Me.ReadFacePerimeterTables(meshName, faceIndexes)
        Dim nCollections As List(Of Point2DCollection) = Me.ReadFaceManningsNTables(meshName, faceIndexes)
        Dim convCollections As New List(Of Point2DCollection)(capacity:=areaCollections.Count)

        For i = 0 To areaCollections.Count - 1
            convCollections.Add(New Point2DCollection)
            For j = 0 To areaCollections(i).Count - 1
                '                Conveyance (K) = (1.486 / n) * A * (A / WP) ^ (2/3) in English 
                '                Conveyance (K) = (1.0 / n) * A * (A / WP) ^ (2/3) in SI

                Dim factor As Single
                If SharedData.EnumUnits.USCustomary = SharedData.Units Then
                    factor = 1.486F
                Else
                    factor = 1.0F
                End If

                Dim conv As Single = 0

                ' All three tables come from the same value rows, so index j is the same elevation
                ' in each; the output keeps that elevation as Y.
                Dim elev As Single = nCollections(i)(j).Y
                Dim mann As Single = nCollections(i)(j).X
                Dim area As Single = areaCollections(i)(j).X
                Dim wp As Single = pcCollections(i)(j).X

                Dim hydRadius As Single = area / wp

                ' A zero wetted perimeter gives zero conveyance.
                If wp > 0 Then
                    conv = CSng(factor / mann * area * (hydRadius ^ (2.0 / 3.0)))
                Else
                    conv = 0
                End If

                convCollections(i).Add(New Point2D(conv, elev))
            Next

        Next
        Return convCollections

    End Function

    ''' <summary>
    ''' Reads the "&lt;prefix&gt; Info" (start row, count per element) and "&lt;prefix&gt; Values"
    ''' datasets and returns one collection per element, Nothing where the count is 0. Without
    ''' cellIndexes the whole values dataset is read once and sliced; with them only the listed
    ''' elements' rows are read, in the given order.
    ''' </summary>
    Private Function ReadTable(meshName As String, groupPrefix As String, xcol As Integer, ycol As Integer, Optional cellIndexes() As Integer = Nothing) As List(Of Point2DCollection)
        ' Returns Nothing when the file or the mesh group is absent, so callers must handle a
        ' Nothing list as well as Nothing entries.
        If Not IO.File.Exists(Me.SourceFilename) Then Return Nothing

        Dim meshgroupname As String = HDFGroupName & "/" & meshName
        Dim infoName As String = String.Concat(meshgroupname, "/", groupPrefix, " ", "Info")
        Dim valueName As String = String.Concat(meshgroupname, "/", groupPrefix, " ", "Values")

        Using hr As New H5Assist.H5Reader(Me.SourceFilename)

            If Not hr.ExistsAsGroup(meshgroupname) Then Return Nothing

            Dim cellCollections As New List(Of Point2DCollection)

            Dim indexing(,) As Integer = New Integer(0, 0) {}
            hr.ReadDataset(infoName, indexing)

            If cellIndexes Is Nothing Then
                Dim values(,) As Single = Nothing
                hr.ReadDataset(valueName, values)

                Dim valueCount As Integer = values.GetLength(1)
                cellCollections.Capacity = indexing.GetLength(0)

                For i As Integer = 0 To indexing.GetLength(0) - 1
                    Dim pc As Point2DCollection = Nothing
                    Dim startIdx As Integer = indexing(i, 0)
                    Dim numberVal As Integer = indexing(i, 1)

                    If numberVal > 0 Then
                        Dim volValues(numberVal - 1, valueCount - 1) As Single
                        ' BlockCopy counts bytes, 4 per Single: with 4 values per row, start row 5
                        ' begins at byte 80 and 12 rows copy 192 bytes.
                        Buffer.BlockCopy(values, startIdx * valueCount * 4, volValues, 0, volValues.Length * 4)
                        pc = New Point2DCollection(volValues, xcol, ycol)
                    End If
                    cellCollections.Add(pc)
                Next
            Else
                cellCollections.Capacity = cellIndexes.Count
                For Each cellIdx In cellIndexes
                    Dim pc As Point2DCollection = Nothing
                    ' cellIdx indexes the info rows directly, so it must be below the element
                    ' count.
                    If indexing(cellIdx, 1) > 0 Then
                        Dim volValues(,) As Single = New Single(0, 0) {}
                        hr.ReadRows(meshgroupname & "/" & groupPrefix & " Values", indexing(cellIdx, 0), indexing(cellIdx, 1), volValues)
                        pc = New Point2DCollection(volValues, xcol, ycol)
                    End If
                    cellCollections.Add(pc)
                Next
            End If

            Return cellCollections
        End Using

    End Function

    Public Function CellMinimumDataset(meshIdx As Integer) As String
        Return CellMinimumDataset(Me.MakeMeshGroupName(meshIdx))
    End Function

    ''' <summary>
    ''' Path of the dataset CreatePropertyTables writes the cell minimum elevations to.
    ''' </summary>
    Public Shared Function CellMinimumDataset(meshgroup As String) As String
        Return meshgroup & "/" & "Cells Minimum Elevation"
    End Function

#End Region '' Read property tables

#End Region ' property table

#Region "Right Click"

    Private Enum MeshExportType
        Point
        Points
        Polygon
    End Enum

    ''' <summary>
    ''' Finds the mesh and cell under the click and builds the cell menu. The first mesh whose
    ''' perimeter contains the point gets OnFeatureRightClicked items; the first non-virtual cell
    ''' containing the point then gets highlighting plus plot, property-table and find items, and
    ''' the method returns, so at most one cell is handled.
    ''' </summary>
    Public Overrides Sub RightClickContextMenuStripItems(row As Integer, col As Integer, point As PointM, nearDistance As Double, cms As ContextMenuStrip)
        ' Hover state is cleared first so a click outside every cell leaves nothing active.
        _activeMeshID = -1
        _activeCellIndex = -1
        _activeFacePointIndex = -1
        _activeFaceIndex = -1

        For meshId As Integer = 0 To Me.FeatureTable.Rows.Count - 1
            Dim meshFV As MeshFV2D = Me.Mesh(meshId)

            If meshFV.MBROverlaps(point) Then
                Dim perimeter As Polygon = meshFV.Perimeter
                ' Falls back to the perimeter layer's polygon when the mesh has no valid perimeter
                ' of its own.
                If perimeter Is Nothing OrElse Not perimeter.IsValid Then perimeter = Me.Geometry.MeshPerimeters.Polygon(meshId)

                If Not perimeter Is Nothing AndAlso perimeter.Contains(point) Then
                    OnFeatureRightClicked(meshId, point, cms)

                    Dim meshSpatialIndex = SharedData.GetMeshCellSpatialIndex(meshFV)
                    Dim env As Extent = New Extent(point, nearDistance, nearDistance)

                    Dim cellIdxs = meshSpatialIndex.GetDistinctElements(env)

                    For Each cellIdx As Integer In cellIdxs
                        Dim activeFaceIndex As Integer
                        Dim activeFacePointIndex As Integer
                        Dim id As Integer
                        Dim activeCellIndex As Integer

                        ' Virtual cells are not selectable.
                        If cellIdx >= meshFV.NonVirtualCellCount Then Continue For

                        Dim cell As Polygon = meshFV.CellPolygon(cellIdx)

                        If cell Is Nothing OrElse
                            Not cell.IsValid OrElse
                            Not cell.Contains(point) Then Continue For

                        Dim minFPDist As Double = 0.0
                        Dim minFDist As Double = 0.0

                        _activeMeshID = meshId
                        _activeCellIndex = cellIdx
                        _activeFacePointIndex = meshFV.NearestFacePointInCell(cellIdx, point, minFPDist)
                        _activeFaceIndex = meshFV.NearestFaceInCell(cellIdx, point, minFDist)

                        ' Copied into locals because the menu lambdas run later, after
                        ' HighlightMouseMove may have overwritten the fields.
                        id = _activeMeshID
                        activeCellIndex = _activeCellIndex
                        activeFaceIndex = _activeFaceIndex
                        activeFacePointIndex = _activeFacePointIndex

                        Dim mapper = SharedData.RasMapper

                        If Not mapper Is Nothing AndAlso Not mapper.Raster Is Nothing Then
                            Dim cellRaster = mapper.Raster
                            Dim dx As Double = cellRaster.CellSize

                            ' Distances are measured in map raster cells: within 10 cells the
                            ' nearest face point is highlighted, else within 10 cells the nearest
                            ' face, else the cell. With cell size 2, a face point 15 units away
                            ' (7.5 cells) wins.
                            Dim fpCells = minFPDist / dx
                            Dim fCells = minFDist / dx

                            If fpCells < 10 Then
                                HighlightFacePoint(meshFV, activeFacePointIndex)
                            ElseIf fCells < 10 Then
                                HighlightFace(id, activeFaceIndex)
                            Else
                                HighlightCell(id, activeCellIndex)
                            End If
                        Else
                            HighlightCell(id, activeCellIndex)
                        End If

                        'Plot Time Series if 2D flow area has unsteady results
                        If (Me.Geometry.IsResultFile AndAlso Me.Geometry.Results.UnsteadyHydraulics) Then
                            Dim mnuPlot As New ToolStripMenuItem("  Plot Time Series", My.Resources.PlotHydrograph_16)
                            cms.Items.Add(mnuPlot)

                            If activeCellIndex <> -1 Then
                                Dim res = Geometry.Results
                                If res IsNot Nothing Then
                                    ' Dataset names use the mesh name from the results geometry
                                    ' for this index.
                                    Dim d2Name = res.Geometry.D2FlowArea.GetFeatureName(id)

                                    Dim wsDataset = TimeSeriesOutput.FlowAreas.WaterSurface(d2Name)
                                    Dim depthDataset = TimeSeriesOutput.FlowAreas.Depth(d2Name)
                                    Dim shearDataset = TimeSeriesOutput.FlowAreas.ShearStress(d2Name)

                                    mnuPlot.DropDownItems.Add("Cell: Water Surface", Nothing, Sub(o, e) PlotCellTimeSeries(id, activeCellIndex, wsDataset, "Water Surface", SharedData.LengthUnits))
                                    mnuPlot.DropDownItems.Add("Cell: Depth", Nothing, Sub(o, e) PlotCellTimeSeries(id, activeCellIndex, depthDataset, "Depth", SharedData.LengthUnits))
                                    mnuPlot.DropDownItems.Add("Cell: Shear Stress", Nothing, Sub(o, e) PlotCellTimeSeries(id, activeCellIndex, shearDataset, "Shear Stress", SharedData.ShearUnits))
                                End If
                            End If

                            If activeFacePointIndex <> -1 Then
                                mnuPlot.DropDownItems.Add("Face Point: Velocity", Nothing, Sub(o, e) PlotFacePointVelocityTimeSeries(id, activeFacePointIndex))
                            End If

                            If activeFaceIndex <> -1 Then
                                mnuPlot.DropDownItems.Add("Face: Normal-Velocity", Nothing, Sub(o, e) PlotFaceVelocityTimeSeries(id, activeFaceIndex))
                                mnuPlot.DropDownItems.Add("Face: Flow", Nothing, Sub(o, e) PlotFaceFlowTimeSeries(id, activeFaceIndex))
                                If SharedData.DebugMode Then

                                    mnuPlot.DropDownItems.Add("Face: Flow Check (Debug)", Nothing, Sub(ob, ev) ProcessFaceFlowDifferences(id, activeFaceIndex))
                                End If

                            End If

                            If SharedData.DebugMode Then
                                mnuPlot.DropDownItems.Add("Mesh: Flow Check (Debug)", Nothing, Sub(ob, ev) ProcessFaceFlowDifferences(id))
                            End If
                        End If

                        ' Property table items are added for geometry and result files alike.
                        AddPropertyTableContextMenuItems(cms, id, activeCellIndex, activeFaceIndex, activeFacePointIndex, True)

                        Dim mnuFind As New ToolStripMenuItem("  Find", My.Resources.Search_16)
                        cms.Items.Add(mnuFind)
                        mnuFind.DropDownItems.Add("Cell", Nothing, Sub(ob, ev) FindCellDialog(id))
                        mnuFind.DropDownItems.Add("Face", Nothing, Sub(ob, ev) FindFaceDialog(id))
                        mnuFind.DropDownItems.Add("Face Point", Nothing, Sub(ob, ev) FindFacePointDialog(id))

                        Return
                    Next'' each cellindex
                End If ''point is located within meshperimeter
            End If ''point is located within mbr of mesh2d
        Next '' Each Mesh2d

    End Sub

    ''' <summary>
    ''' Adds the editor and recompute items for geometry files only. Recompute is disabled when not
    ''' editing or when the mesh is up to date, and its text says so; the editor item is disabled
    ''' when not editing.
    ''' </summary>
    Protected Overrides Sub OnFeatureRightClicked(fid As Integer, hitPt As PointM, cms As ContextMenuStrip)
        MyBase.OnFeatureRightClicked(fid, hitPt, cms)

        If Me.Geometry.IsResultFile Then Return

        Dim editorItem = New ToolStripMenuItem("  Edit 2D Area Properties", My.Resources.Edit_table_16, Sub(ob, ev)
                                                                                                          Dim editorDialog As New D2Editor(Geometry, GetFeatureName(fid))
                                                                                                          editorDialog.ShowDialog()
                                                                                                      End Sub)
        cms.Items.Add(editorItem)

        Dim recomputeItemText As String = "  Recompute Mesh"

        Dim meshWasUpToDate As Boolean = False
        If GetMeshUpToDate(fid) = True Then
            recomputeItemText = recomputeItemText & " (Up to date)"
            meshWasUpToDate = True
        End If

        Dim recomputeItem = New ToolStripMenuItem(recomputeItemText, My.Resources.MeshRecompute_16, Sub(ob, ev) ComputeMeshesFromInputs(New Integer() {fid}, True))
        cms.Items.Add(recomputeItem)
        If Not Me.Geometry.IsEditingData Then editorItem.Enabled = False
        If Not Me.Geometry.IsEditingData OrElse meshWasUpToDate Then recomputeItem.Enabled = False


        If SharedData.DebugMode Then
            cms.Items.Add(New ToolStripMenuItem("  Sanity Check Mesh (Debug)", My.Resources.info, Sub(ob, ev)
                                                                                                    System.Windows.Forms.MessageBox.Show(Me.Mesh(fid).SanityCheck.ToString)
                                                                                                End Sub))
            cms.Items.Add(New ToolStripMenuItem("  Debug Export Mesh Steps (Debug)", My.Resources.info, Sub(ob, ev) Me.Mesh(fid).DebugExportAll()))
        End If
    End Sub

    ''' <summary>
    ''' Result files append the plan's short ID to the menu title.
    ''' </summary>
    Protected Friend Overrides Function GetCMSTitle(fid As Integer) As String
        Dim title As String = MyBase.GetCMSTitle(fid)
        If Me.Geometry.IsResultFile Then title = title & "  (" & Me.Geometry.Results.PlanShortID & ")"
        Return title
    End Function

    ''' <summary>
    ''' Builds the layer menu. The editing items are inserted at positions 4 to 6, which needs the
    ''' base menu plus the separator to hold at least four items at that point.
    ''' </summary>
    Protected Overrides Sub LoadContextMenuItems(sender As Object, e As System.ComponentModel.CancelEventArgs)
        MyBase.LoadContextMenuItems(sender, e)

        ContextMenuStrip.Items.Add(New ToolStripSeparator)

        If Not Me.Geometry.IsResultFile Then
            If Me.Geometry.IsEditingData Then
                Dim d2editoritem = New ToolStripMenuItem("2D Flow Area Editor", My.Resources.Edit_table_16, Sub(ob, ev)
                                                                                                                Using editorDialog As New D2Editor(Geometry, "")
                                                                                                                    editorDialog.ShowDialog()
                                                                                                                End Using
                                                                                                            End Sub)

                Dim recomputeItem = New ToolStripMenuItem("Force Recompute of All Meshes", My.Resources.MeshRecompute_16, Sub(ob, ev) Me.ComputeMeshesFromInputs(Nothing, True))

                Dim breaklines = Geometry.BreakLines
                Dim regions = Geometry.MeshRegions
                ' The count in the text is selected regions plus selected breaklines; the item is
                ' disabled below when that is zero.
                Dim enforceable = New ToolStripMenuItem(
                    "Enforce Selected Breaklines and Regions " & InParentheses((
                                regions.SelectedFeatures.Count +
                                breaklines.SelectedFeatures.Count).ToString),
                    Nothing, Sub(ob, ev)

                                 ' Regenerates mesh points only for the selected breaklines and
                                 ' regions.
                                 EditLayers.PointGenerator.RegenerateMeshPoints(Me.Geometry,
                                                                    breaklines.SelectedFeatures.CopyFIDs,
                                                                    regions.SelectedFeatures.CopyFIDs,
                                                                    Nothing,
                                                                    New Integer() {})

                             End Sub)

                ContextMenuStrip.Items.Insert(4, d2editoritem)
                ContextMenuStrip.Items.Insert(5, recomputeItem)
                ContextMenuStrip.Items.Insert(6, enforceable)

                If (breaklines.SelectedFeatures.Count + regions.SelectedFeatures.Count) < 1 Then
                    enforceable.Enabled = False
                End If
            End If

            ContextMenuStrip.Items.Add("Compute 2D Flow Areas Hydraulic Tables", Nothing,
                                       Sub(ob, ev) mnuForceComputeTables())


            If SharedData.DebugMode Then
                ContextMenuStrip.Items.Add("Compute Simple 2D Flow Areas Hydraulic Tables (no subgrid)", Nothing,
                                           Sub(ob, ev) mnuSimplifyPropertyTables())

                If GetPinnedPropertyTables() Then
                    ContextMenuStrip.Items.Add("Unpin 2D Flow Area Hydraulic Tables (Will Recompute) (DEBUG)", Nothing,
                                           Sub(ob, ev) SetPinnedPropertyTables(False))
                Else
                    ContextMenuStrip.Items.Add("Pin 2D Flow Area Hydraulic Tables (Won't Recompute) (DEBUG)", Nothing,
                                           Sub(ob, ev) SetPinnedPropertyTables(True))
                End If

                ContextMenuStrip.Items.Add("Toggle Breakline Magnetization Test (DEBUG): " &
                                           InParentheses(EnableTestMagnetizationChanges.ToString),
                                           Nothing, Sub(ob, ev) EnableTestMagnetizationChanges = Not EnableTestMagnetizationChanges)

                ContextMenuStrip.Items.Add("Breakline Blanking Ratio (DEBUG): " & InParentheses(BlankingRatio.ToString()), Nothing,
                                           Sub(ob, ev)
                                               ' Text that is not a number, or a value outside the
                                               ' open range 0 to 1, leaves the ratio unchanged.
                                               Dim result As String = InputBox("Blanking ratio (0-1)", "Blanking Ratio", BlankingRatio.ToString)
                                               Dim newBlanking As Single

                                               If Single.TryParse(result, newBlanking) AndAlso
                                                   newBlanking > 0 AndAlso newBlanking < 1 Then
                                                   BlankingRatio = newBlanking
                                               End If
                                           End Sub)
            End If
        End If


        ' Uses whatever the last hover left in the active fields, possibly -1; PlotPropertyTable
        ' then falls back to index 0.
        AddPropertyTableContextMenuItems(ContextMenuStrip, _activeMeshID, _activeCellIndex, _activeFaceIndex, _activeFacePointIndex, False)
        _mnuExport.DropDownItems.Add(New ToolStripSeparator())
        _mnuExport.DropDownItems.Add("Create Point Shapefile for 2D Cells", Nothing, AddressOf mnuCreatePointShapefile)
        _mnuExport.DropDownItems.Add("Create Polygon Shapefile for 2D Cells", Nothing, AddressOf mnuCreatePolygonShapefile)
        _mnuExport.DropDownItems.Add("Create Multi-Point Shapefile for 2D Cells", Nothing, AddressOf mnuCreatePointsShapefile)
        _mnuExport.DropDownItems.Add("Create Flow Paths Shapefile for 2D meshes", Nothing, AddressOf mnuCreateFlowPathShapefile)

        If SharedData.DebugMode AndAlso Geometry.IsResultFile Then

            ' Debug export: each mesh becomes a TIN layer with the terrain's symbology, saved in
            ' the chosen folder as "<mesh>_TIN.grd" with its result children, and added to the
            ' map.
            Dim exportItem = New ToolStripMenuItem(
                "Export 2D Mesh and Results to SMS ADCIRC files (DEBUG)",
                Nothing, Sub(ob, ev)
                             '' create a tin layer with the same rendering as the terrain
                             Dim terrain As TerrainLayer = Geometry.Terrain

                             If terrain Is Nothing OrElse Not terrain.AllSourceFilesExist Then
                                 MessageBox.Show("Please associate this geometry with a valid terrain first.")
                                 Return
                             End If

                             Dim fsBrowser As New FolderSelectDialog()
                             fsBrowser.InitialDirectory = IO.Path.GetDirectoryName(Geometry.SourceFilename)
                             fsBrowser.Title = "Select Export Directory"

                             fsBrowser.ShowDialog()

                             ' An empty selection means the dialog was cancelled.
                             If String.IsNullOrEmpty(fsBrowser.SelectedFolder) Then
                                 Return '' clicked cancel
                             End If

                             For i = 0 To FeatureCount - 1

                                 Dim meshName As String = GetFeatureName(i)

                                 Dim tin As New SMSFeatureLayer(meshName & " TIN")
                                 tin.AddFeature(Me.Mesh(i).ExportAsTIN(terrain))
                                 tin.SetFeatureName(0, meshName)
                                 tin.Checked = True

                                 Dim smsfilename As String = IO.Path.Combine(fsBrowser.SelectedFolder, meshName & "_TIN.grd")
                                 tin.SourceFilename = smsfilename
                                 tin.Symbology = terrain.Symbology.Clone()
                                 tin.ChangeSymbology(New PointSymbol(PointSymbolType.Circle, 4, Color.Black, Color.Black))
                                 tin.ChangeSymbology(New Pen(Brushes.Black, 1))
                                 tin.Save()

                                 If Me.Geometry.IsResultFile Then
                                     tin.SaveResultChildren(Geometry.Results, i)
                                 End If

                                 SharedData.RasMapper.MapLayersGroup.Nodes.Add(tin)
                             Next

                             SharedData.ReportMessage(FeatureCount.ToString & " meshes exported to SMS layers.", False, False)
                             SharedData.RASMapperReplot(Nothing)

                         End Sub)

            _mnuExport.DropDownItems.Add(exportItem)
        End If
    End Sub

    ''' <summary>
    ''' Adds the Plot Property Table submenu bound to the given indices; with no meshes the item is
    ''' present but disabled. useSubItemSpacing indents the text to line up with the cell menu.
    ''' </summary>
    Private Sub AddPropertyTableContextMenuItems(cms As ContextMenuStrip, meshIdx As Integer, cellIdx As Integer, faceIdx As Integer, facePointIdx As Integer, Optional useSubItemSpacing As Boolean = False)
        Dim mnuText As String = "Plot Property Table"
        If useSubItemSpacing Then mnuText = "  " & mnuText

        Dim mnuTab As New ToolStripMenuItem(mnuText, My.Resources.HydraulicTables_16)
        cms.Items.Add(mnuTab)

        'If we don't have a Mesh2D yet, disable this stuff.
        If Me.Meshes.Count = 0 Then
            mnuTab.Enabled = False
            Return
        End If

        mnuTab.DropDownItems.Add("Cell: Volume - Elevation", Nothing, Sub(ob, ev) PlotCellVol(meshIdx, cellIdx))
        mnuTab.DropDownItems.Add("Face: Area - Elevation", Nothing, Sub(ob, ev) PlotFaceArea(meshIdx, faceIdx))
        mnuTab.DropDownItems.Add("Face: Wetted Perimeter - Elevation", Nothing, Sub(ob, ev) PlotFaceWettedPerimeter(meshIdx, faceIdx))
        mnuTab.DropDownItems.Add("Face: Manning's n - Elevation", Nothing, Sub(ob, ev) PlotFaceManningsN(meshIdx, faceIdx))
        mnuTab.DropDownItems.Add("Face: Conveyance - Elevation", Nothing, Sub(ob, ev) PlotFaceConveyance(meshIdx, faceIdx))

        mnuTab.DropDownItems.Add("Face: Profile", Nothing, Sub(ob, ev) PlotFaceProfile(meshIdx, faceIdx))


        If SharedData.DebugMode Then

            mnuTab.DropDownItems.Add("Face: Calculation (and Intermediate Step) Plots",
                                     Nothing, Sub(ob, ev) PlotFacePropertTableComputations(meshIdx, faceIdx))
        End If
    End Sub

    Private Sub mnuCreatePolygonShapefile(ByVal sender As Object, ByVal e As EventArgs)
        CreateMeshesShapefile(MeshExportType.Polygon)
    End Sub

    Private Sub mnuCreatePointShapefile(ByVal sender As Object, ByVal e As EventArgs)
        CreateMeshesShapefile(MeshExportType.Point)
    End Sub

    Private Sub mnuCreatePointsShapefile(ByVal sender As Object, ByVal e As EventArgs)
        CreateMeshesShapefile(MeshExportType.Points)
    End Sub

    ''' <summary>
    ''' One point per non-virtual cell at the cell's point, with the mesh name, cell index and the
    ''' cell's minimum elevation as attributes.
    ''' </summary>
    Private Function ExportMeshPoints() As PointFeatureLayer
        Dim indexID As String = "Cell Index"
        Dim feaNameCol As String = "Mesh Name"
        Dim elevCol As String = "Min Elev"
        Dim handlerPoint = New PointFeatureLayer("Mesh Points")

        ' Add columns
        Dim row As DataRow
        handlerPoint.AddAttributeColumn(feaNameCol, GetType(String), Nothing, DataColumnViewState.FreeRange)
        handlerPoint.AddAttributeColumn(indexID, GetType(Integer), Nothing, DataColumnViewState.FreeRange)
        handlerPoint.AddAttributeColumn(elevCol, GetType(Single), Nothing, DataColumnViewState.FreeRange)

        Using New WaitCursor(SharedData.RasMapper)
            For m = 0 To FeatureCount - 1
                Dim meshName As String = GetFeatureName(m)
                Dim meshFV As MeshFV2D = Me.Mesh(m)
                For iCell = 0 To meshFV.NonVirtualCellCount - 1
                    Dim cell = meshFV.Cell(iCell)
                    row = handlerPoint.AddFeature(New Point(cell.Point.X, cell.Point.Y))
                    row(feaNameCol) = meshName
                    row(indexID) = iCell
                    row(elevCol) = cell.MinimumElevation
                Next
            Next
        End Using

        Return handlerPoint
    End Function

    ''' <summary>
    ''' One multipoint feature per mesh holding all of its non-virtual cell points.
    ''' </summary>
    Private Function ExportMeshMultipoint() As MultiPointFeatureLayer
        Dim feaNameCol As String = "Mesh Name"
        Dim handlerMPoint = New MultiPointFeatureLayer("Mesh Points")

        ' Add columns
        Dim row As DataRow
        handlerMPoint.AddAttributeColumn(feaNameCol, GetType(String), Nothing, DataColumnViewState.FreeRange)

        For m = 0 To FeatureCount - 1
            Dim meshName As String = GetFeatureName(m)
            Dim meshFV As MeshFV2D = Me.Mesh(m)

            Dim cellPoints As New PointMs
            cellPoints.Capacity = meshFV.NonVirtualCellCount ' Save some memory
            For iCell = 0 To meshFV.NonVirtualCellCount - 1
                Dim cell = meshFV.Cell(iCell)
                cellPoints.Add(cell.Point.X, cell.Point.Y)
            Next
            row = handlerMPoint.AddFeature(New Points(cellPoints))
            row(feaNameCol) = meshName
        Next

        Return handlerMPoint
    End Function

    ''' <summary>
    ''' One polygon per non-virtual cell, tagged with mesh name and cell index.
    ''' </summary>
    Private Function ExportMeshPolygons() As PolygonFeatureLayer
        Dim indexID As String = "Cell Index"
        Dim feaNameCol As String = "Mesh Name"
        Dim handle = New PolygonFeatureLayer("Mesh Polygons")

        ' Add columns
        Dim row As DataRow
        handle.AddAttributeColumn(indexID, GetType(Integer), Nothing, DataColumnViewState.FreeRange)
        handle.AddAttributeColumn(feaNameCol, GetType(String), Nothing, DataColumnViewState.FreeRange)

        For m = 0 To FeatureCount - 1

            Dim meshName As String = GetFeatureName(m)
            Dim meshFV As MeshFV2D = Me.Mesh(m)

            ' Add the cell polygons
            For iCell = 0 To meshFV.NonVirtualCellCount - 1
                Dim cell = meshFV.Cell(iCell)
                Dim cellpoly As Polygon = meshFV.CellPolygon(iCell)

                row = handle.AddFeature(cellpoly)
                row(feaNameCol) = meshName
                row(indexID) = iCell
            Next
        Next

        Return handle
    End Function

    ''' <summary>
    ''' Asks for the file name first and returns on cancel before building any layer; the saved
    ''' layer is named after the file and added to the map.
    ''' </summary>
    Private Sub CreateMeshesShapefile(meshExport As MeshExportType)
        Dim ShpName As String = ""
        Select Case meshExport
            Case MeshExportType.Point
                ShpName = "Mesh cell point Shapefile name"
            Case MeshExportType.Points
                ShpName = "Mesh cell points Shapefile name"
            Case MeshExportType.Polygon
                ShpName = "Mesh cell polygon Shapefile name"
        End Select

        Dim filename As String = Layer.GetExportFilename(ShpName, "Shapefile (*.shp)|*.shp")
        If String.IsNullOrEmpty(filename) Then Return

        Dim fl As FeatureLayer = Nothing

        Select Case meshExport
            Case MeshExportType.Point
                fl = ExportMeshPoints()

            Case MeshExportType.Points
                fl = ExportMeshMultipoint()

            Case MeshExportType.Polygon
                fl = ExportMeshPolygons()

        End Select

        fl.Name = System.IO.Path.GetFileNameWithoutExtension(filename)
        fl.SourceFilename = filename
        fl.Save()
        SharedData.RasMapper.MapLayersGroup.Nodes.Add(fl)
    End Sub

    Private Sub mnuCreateFlowPathShapefile(ByVal sender As Object, ByVal e As EventArgs)
        mnuCreateFlowPathShapefile()
    End Sub

    ''' <summary>
    ''' Writes one polyline per cell, virtual cells included: an arrow to the downstream cell, or
    ''' three closed loops inside a sink cell.
    ''' </summary>
    Public Sub mnuCreateFlowPathShapefile()
        Dim filename As String = Layer.GetExportFilename("Mesh Flow Paths Shapefile name", "Shapefile (*.shp)|*.shp")
        If String.IsNullOrEmpty(filename) Then Return

        Dim handlerPolyline As New PolylineFeatureLayer("Mesh Points")

        Dim meshColName = "Mesh Name"
        Dim meshDnstrmCol = "Upstream Cell Index"
        Dim upsDnstrmCol = "Downstream Cell Index"
        Dim sinkCellCol = "Sink Cell Index"

        handlerPolyline.AddAttributeColumn(meshColName, GetType(String), Nothing, DataColumnViewState.FreeRange)
        handlerPolyline.AddAttributeColumn(meshDnstrmCol, GetType(Integer), Nothing, DataColumnViewState.FreeRange)
        handlerPolyline.AddAttributeColumn(upsDnstrmCol, GetType(Integer), Nothing, DataColumnViewState.FreeRange)
        handlerPolyline.AddAttributeColumn(sinkCellCol, GetType(Integer), Nothing, DataColumnViewState.FreeRange)

        For i As Integer = 0 To FeatureCount - 1
            Dim meshName As String = GetFeatureName(i)
            Dim meshFV As MeshFV2D = Me.Mesh(i)

            Dim paths = meshFV.ComputeFlowPaths()
            For cellIdx As Integer = 0 To meshFV.CellCount - 1

                Dim c = meshFV.Cell(cellIdx)
                Dim pline As Polyline = Nothing
                Dim struct As MeshFV2D.CellFlowPathStruct = paths(cellIdx)

                ' A cell that is its own sink has no downstream cell to point at.
                If struct.SinkCell = cellIdx Then
                    ' This structure is a sink cell.
                    ' There is no downstream cell defined.
                    ' Create three loops inside the cell through all of its faces.
                    Dim loopPoints As New PointMs
                    Dim partIndex As New List(Of Integer)
                    ' Loop jj passes through the points 25%, 50% and 75% of the way from the cell
                    ' point to each face's face point, and each loop is closed by repeating its
                    ' first point.
                    For Each jj As Integer In {1, 2, 3}
                        partIndex.Add(loopPoints.Count)

                        For Each faceIdx As Integer In c.Faces
                            Dim face = meshFV.Faces(faceIdx)

                            Dim s As New SegmentM(c.Point.ToPointM, Nothing)

                            Dim fp As RasMapperLib.Mesh.FacePoint
                            ' The face point is taken from side A when this cell is the face's
                            ' cellA, otherwise from side B.
                            If face.cellA = cellIdx Then
                                fp = meshFV.FacePoints(face.fpA)
                                s.B = fp.Point.ToPointM
                            Else
                                fp = meshFV.FacePoints(face.fpB)
                                s.B = fp.Point.ToPointM
                            End If

                            loopPoints.Add(s.PointAtFraction((jj * 0.25)))
                        Next
                        loopPoints.Add(loopPoints(partIndex.Last))
                    Next
                    pline = New Polyline(loopPoints, partIndex)
                Else
                    ' Add an arrow from this cell to the downstream cell.

                    Dim sm As New SegmentM(c.Point, meshFV.Cell(struct.DownstreamCell).Point)
                    ' Trimmed 2% at each end, e.g. a 100-unit segment keeps 2 to 98.
                    sm.Scale(0.02, 1 - 0.02)

                    pline = New Polyline(sm.CreateArrow())
                End If

                Dim row = handlerPolyline.AddFeature(pline)
                row(meshColName) = meshName
                ' "Upstream Cell Index" holds this cell and "Downstream Cell Index" the cell its
                ' path leads to.
                row(meshDnstrmCol) = cellIdx
                row(upsDnstrmCol) = struct.DownstreamCell
                row(sinkCellCol) = struct.SinkCell
            Next
        Next

        handlerPolyline.Name = System.IO.Path.GetFileNameWithoutExtension(filename)
        handlerPolyline.SourceFilename = filename
        handlerPolyline.Save()
        SharedData.RasMapper.MapLayersGroup.Nodes.Add(handlerPolyline)
    End Sub

#End Region '' Right Click

#Region "Unsteady Velocity Postprocessing"

    ''' <summary>
    ''' Path of the face velocity dataset for this mesh inside a results file.
    ''' </summary>
    Public Function GetFaceVelocityDatasetName(fID As Integer) As String
        Return "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/2D Flow Areas/" & Me.GetFeatureName(fID) & "/Face Velocity"
    End Function

    ''' <summary>
    ''' Most of the time, ComputeOutOfDateMeshes is what you want instead.
    ''' </summary>
    ''' <returns></returns>
    Public Function GetOutOfDateMeshes() As List(Of Integer)
        ' Indices of meshes whose up-to-date flag is cleared.
        Dim indexes As New List(Of Integer)
        For meshIdx = 0 To FeatureCount - 1
            If Not GetMeshUpToDate(meshIdx) Then indexes.Add(meshIdx)
        Next
        Return indexes
    End Function

    ''' <remarks>
    ''' The primary entry point from ui.
    ''' </remarks>
    Public Sub ComputeOutOfDateMeshes(Optional showProgress As Boolean = True)
        ' Rebuilds only meshes whose up-to-date flag is cleared; HDFSaveFeatureTable calls this
        ' before writing.
        Dim indexes As List(Of Integer) = GetOutOfDateMeshes()
        ComputeMeshesFromInputs(indexes, showProgress)
    End Sub

    ''' <remarks>
    ''' The primary entry point from ui.
    ''' </remarks>
    Public Sub ComputeMeshesFromInputs(Optional meshIdxs As IEnumerable(Of Integer) = Nothing, Optional showProgress As Boolean = True)
        ' Nothing means every mesh. The method returns early with no meshes or fewer than two draw
        ' points, before any flag changes.
        SharedData.ClearAllMeshCaches()

        If meshIdxs Is Nothing Then
            meshIdxs = Enumerable.Range(0, Me.FeatureCount)
        End If

        If meshIdxs.Count = 0 Then Return

        'Valid Draw Points
        Dim drawpts As New PointMs
        ' Every draw point feature is gathered into one collection; each mesh then keeps those
        ' inside its perimeter's development TIN.
        For Each l In Geometry.MeshPoints.Points
            l.CopyTo(drawpts)
        Next
        If drawpts.Count <= 1 Then Return

        Dim perimLayer = Geometry.MeshPerimeters

        For Each meshIdx In meshIdxs
            ' Flagged as recomputed and its partial mesh dropped before building, so even a mesh
            ' that fails below is handled at the next save (its group removed) and redrawn.
            SetMeshHasBeenRecomputed(meshIdx, True)
            SetPartialMesh(meshIdx, Nothing)

            Dim pts As New PointMs
            Dim perim As Polygon = perimLayer.Polygon(meshIdx)

            ' Without a valid perimeter or development TIN the feature becomes Nothing and its
            ' up-to-date flag is not set.
            If Not Polygon.IsValidPolygon(perim) Then
                'No Perimeter.
                SetFeature(meshIdx, Nothing)
                Continue For
            End If

            Dim locDevTin = perimLayer.GetDevelopmentTin(meshIdx)
            If locDevTin Is Nothing Then
                'MeshPerimeterLayer.GetDevelopmentTin sets it's own error message
                SetFeature(meshIdx, Nothing)
                Continue For
            End If

            For idx = 0 To drawpts.Count - 1
                Dim pt = drawpts(idx)
                If locDevTin.ContainsPoint(pt) Then pts.Add(pt)
            Next

            Dim ebl As Polyline = GetEnforceableBreaklines()

            Dim meshFV As MeshFV2D = Nothing
            If showProgress Then
                ' The window title shows the point count in thousands rounded by CInt, e.g. 12,345
                ' points show as "12k cells".
                SimpleComputeWindow.Compute(
                    Sub(reporter) meshFV = New MeshFV2D(perim, pts, ebl, reporter),
                    "Computing " & InSingleQuotes(Me.GetFeatureName(meshIdx)) & " (" & CInt(pts.Count / 1000.0).ToString & "k cells)",
                    SharedData.RasMapper, False)
            Else
                meshFV = New MeshFV2D(perim, pts, ebl, Nothing)
            End If

            ' Only a mesh that was built is marked up to date.
            SetFeature(meshIdx, meshFV)
            SetMeshUpToDate(meshIdx, True)
        Next

        'Redraw
        SharedData.RASMapperReplot(Nothing)
    End Sub

    ''' <summary>
    ''' Combines breaklines, mesh region outlines and structure lines into one multi-part polyline,
    ''' skipping invalid ones; both full and partial meshes are built from it.
    ''' </summary>
    Private Function GetEnforceableBreaklines() As Polyline
        Dim handler As New PolylineFeatureLayer("bl")
        For Each l In Geometry.BreakLines.Polylines
            If Not Polyline.IsValidPolyline(l) Then Continue For
            handler.AddFeature(l)
        Next
        For Each p In Geometry.MeshRegions.Polygons
            If Not Polyline.IsValidPolyline(p) Then Continue For
            handler.AddFeature(p)
        Next
        For Each struc In Geometry.Structures.Polylines
            If Not Polyline.IsValidPolyline(struc) Then Continue For
            handler.AddFeature(struc)
        Next
        Return handler.CopyToMultiPartPolyline
    End Function


    ''' <summary>
    ''' Builds small local meshes around the view so an out-of-date mesh can still be drawn. The
    ''' build box extends the view by a quarter of its width left and right and a quarter of its
    ''' height top and bottom, e.g. a 1000 x 600 view becomes 1500 x 900.
    ''' </summary>
    Private Sub RecomputePartialMeshes(viewBox As Extent)
        Dim halfWidth As Double = viewBox.Width * 0.5
        Dim halfHeight As Double = viewBox.Height * 0.5

        Dim ebox As Extent = viewBox.Extend(halfWidth * 0.5, halfWidth * 0.5, halfHeight * 0.5, halfHeight * 0.5)

        Dim lyr = Geometry.MeshPerimeters
        If lyr Is Nothing Then Return

        Dim ptLayer = Geometry.MeshPoints
        If ptLayer Is Nothing Then Return

        ' Only the first draw point feature is used here, while ComputeMeshesFromInputs gathers
        ' all of them.
        Dim origPts As Points = If(
            ptLayer.FeatureCount = 0,
            New Points(New PointM() {}),
            ptLayer.Points(0))

        Dim slices = GetEnforceableBreaklines()

        Dim clipped As PointMs = Nothing

        Dim viewPoly As Polygon = ebox.ToPolygon()
        For i As Integer = 0 To FeatureCount - 1

            Dim perim As Polygon = lyr.Polygon(i)
            If perim Is Nothing OrElse Not Polygon.IsValidPolygon(perim) Then
                SetPartialMesh(i, Nothing)
                Continue For
            End If

            ' Meshes not touching the view keep whatever partial mesh they already have.
            If Not perim.AreaIntersects(viewBox) Then Continue For

            Dim pMesh = GetPartialMesh(i)
            ' A partial mesh whose extent still covers the view is reused, so panning within the
            ' enlarged box does not rebuild it.
            If pMesh IsNot Nothing AndAlso pMesh.ValidExtent.Contains(viewBox) Then
                '' No need to recompute
                Continue For
            End If

            SetPartialMesh(i, Nothing)

            Dim clipPoly = GeoProcessing.IntersectPolygon(perim, viewPoly, 1000.0)
            If clipPoly Is Nothing Then Continue For

            Dim devTin = PolygonFeatureLayer.ComputeDevelopmentTIN(clipPoly)
            If devTin Is Nothing Then Continue For

            ' Points inside the build box are collected once, for the first mesh that needs them,
            ' and shared with the rest.
            If clipped Is Nothing Then
                clipped = New PointMs
                For k As Integer = 0 To origPts.Count - 1
                    Dim pt = origPts.PointM(k)
                    If ebox.Contains(pt) Then clipped.Add(pt)
                Next
            End If

            ' More than 10000 points in the box skips the local build, leaving this mesh without a
            ' partial mesh.
            If clipped.Count > 10000 Then Continue For

            Dim clipPts As New PointMs
            For k As Integer = 0 To clipped.Count - 1
                Dim pt = clipped(k)
                If devTin.ContainsPoint(pt) Then clipPts.Add(pt)
            Next
            Dim p As New MeshFV2D(clipPoly, clipPts, slices, Nothing)

            ' The stored extent is the enlarged box, which is what the reuse test above compares
            ' against.
            SetPartialMesh(i, New PartialMesh(p, ebox, Date.Now))

        Next

    End Sub

    ''' <summary>
    ''' Incomplete meshes are marked out of date, so editing shows them as needing a rebuild and
    ''' ComputeOutOfDateMeshes picks them up.
    ''' </summary>
    Public Overrides Sub StartEditing()
        MyBase.StartEditing()

        For i = 0 To FeatureCount() - 1
            If Not Me.Mesh(i).IsComplete Then
                SetMeshUpToDate(i, False)
            End If
        Next

        Expand() 'Pop it open in the left panel
    End Sub

    ''' <summary>
    ''' Draws each mesh by state: an up-to-date complete mesh, optionally with n colours; an
    ''' up-to-date incomplete one with its errors while editing or a local partial mesh otherwise;
    ''' an out-of-date one through its partial mesh or its hatched perimeter and known errors.
    ''' Per-mesh messages are collected and shown as the lower overlay.
    ''' </summary>
    Public Overrides Sub PlotLayer(plot As Plot, g As Graphics)
        Dim partialMeshesRecomputed As Boolean = False

        ' Partial meshes are rebuilt at most once per paint, when the first mesh needs a fallback.
        Dim GetFallBackMesh = Function(midx As Integer) As MeshFV2D
                                  If Not partialMeshesRecomputed Then
                                      Me.RecomputePartialMeshes(plot.Raster.ComputeExtent)
                                      partialMeshesRecomputed = True
                                  End If

                                  Dim pm As PartialMesh = Me.GetPartialMesh(midx)
                                  If pm Is Nothing Then Return Nothing

                                  Return pm.Mesh
                              End Function

        Dim msgX = New Text.StringBuilder


        Dim errorSymbology = SharedData.LayerSymbology.Errors

        ' Error points are drawn at size 12; the fallback copy uses orange and is used for
        ' out-of-date meshes without a partial mesh.
        errorSymbology = errorSymbology.GetModified(errorSymbology.PointSymbol.GetModified(12))
        Dim fallbackSymbology = errorSymbology.GetModified(errorSymbology.PointSymbol.GetModified(Color.Orange))


        ' The suffix text depends on whether the layer is being edited.
        Dim statusSuffix = If(Me.IsEditingData, "   [Full Mesh Out-of-Date]", "   [Failed to Load. Start Editing to Recompute Mesh]")

        For i = 0 To FeatureCount - 1
            Dim meshFV = Me.Mesh(i)
            If meshFV Is Nothing Then Continue For

            Dim upToDate = GetMeshUpToDate(i)
            If upToDate Then
                meshFV.PlotFeature(plot, g, Me.Symbology, SelectedPlotOptions)

                If meshFV.IsComplete Then
                    If SharedData.DebugMode AndAlso IsEditingData Then
                        msgX.AppendLine(GetFeatureName(i) & ": No Errors [DEBUG MODE]")
                    ElseIf SelectedPlotOptions.Contains(sPlotNValues) Then
                        ' Render Mann values

                        Dim indexes = SharedData.GetMeshFaceSpatialIndex(meshFV).GetDistinctElements(plot.Raster.ComputeExtent)
                        ' More than 10000 visible faces skips n colouring for this mesh.
                        If indexes.Count > 10000 Then
                            Continue For
                        End If

                        ' Geometry files may rebuild their tables first so the n values match
                        ' current inputs; result files use their stored tables as they are.
                        If Not Geometry.IsResultFile Then EnsurePropertyTables(False, False, False)
                        Dim regions As List(Of Point2DCollection) = ReadFaceManningsNTables(GetFeatureName(i), indexes.ToArray())
                        Dim sf As SurfaceFill = Geometry.LandCoverManningsN.Symbology.SurfaceFill

                        ' One pen per distinct n value, disposed once all faces are drawn.
                        Dim penCache As New Dictionary(Of Single, Pen)
                        For iRegions As Integer = 0 To indexes.Count - 1
                            Dim tblIdx As Integer = indexes(iRegions)
                            Dim face As SegmentM = meshFV.FaceSegment(tblIdx)
                            ' The tables come back in the order of indexes, so iRegions pairs each
                            ' face with its own table.
                            Dim mann As Single = regions(iRegions).FirstOrDefault.X

                            Dim facePen As Pen = Nothing
                            If Not penCache.ContainsKey(mann) Then
                                Dim faceColor = sf.Color(mann)
                                facePen = New Pen(faceColor, 3)

                                penCache(mann) = facePen
                            Else
                                facePen = penCache(mann)
                            End If
                            g.DrawLine(facePen, plot.Raster.CreatePixelPoint(face.A), plot.Raster.CreatePixelPoint(face.B))
                        Next

                        For Each kvp In penCache
                            kvp.Value.Dispose()
                        Next

                    End If
                Else
                    If Me.IsEditingData Then
                        meshFV.PlotMeshErrors(plot, g, errorSymbology, False)
                        msgX.AppendLine(GetFeatureName(i) & ": " & meshFV.GetMeshErrorMessage)
                    Else
                        Dim fbMesh = GetFallBackMesh(i)
                        If Not fbMesh Is Nothing Then
                            fbMesh.PlotFeature(plot, g, Me.Symbology, SelectedPlotOptions)

                            If Not fbMesh.IsComplete Then
                                fbMesh.PlotMeshErrors(plot, g, errorSymbology, False)
                                msgX.AppendLine(GetFeatureName(i) & ": " & fbMesh.GetMeshErrorMessage & "   [Displaying Local Mesh]" & statusSuffix)
                            Else
                                Dim extraText = ""
                                If meshFV.BadIndexes.Count > 0 Then extraText = " " & meshFV.BadIndexes.Count.ToString & " errors in the full mesh."
                                msgX.AppendLine(GetFeatureName(i) & ": " & "[No errors in Local Mesh." & extraText & "]" & statusSuffix)
                            End If
                        Else
                            'Even if the mesh is null, show the perimeter 
                            Dim perimeter = Geometry.MeshPerimeters.Polygon(i)
                            If perimeter IsNot Nothing Then perimeter.PlotHatched(plot, g, Me.Symbology.Pen)

                            If Not meshFV.IsComplete Then
                                meshFV.PlotMeshErrors(plot, g, errorSymbology, False)
                                msgX.AppendLine(GetFeatureName(i) & ": " & meshFV.GetMeshErrorMessage & statusSuffix)
                            Else
                                msgX.AppendLine(GetFeatureName(i) & ": " & statusSuffix)
                            End If
                        End If
                    End If
                End If
            Else

                Dim fbMesh = GetFallBackMesh(i)
                If Not fbMesh Is Nothing Then
                    fbMesh.PlotFeature(plot, g, Me.Symbology, SelectedPlotOptions)
                    If Not fbMesh.IsComplete Then
                        fbMesh.PlotMeshErrors(plot, g, errorSymbology, False)
                        msgX.AppendLine(GetFeatureName(i) & ": " & fbMesh.GetMeshErrorMessage & "   [Displaying Local Mesh]" & statusSuffix)
                    Else
                        Dim extraText = ""
                        If meshFV.BadIndexes.Count > 0 Then extraText = " " & meshFV.BadIndexes.Count.ToString & " errors in the full mesh."
                        msgX.AppendLine(GetFeatureName(i) & ": " & "[No errors in Local Mesh." & extraText & "]" & statusSuffix)
                    End If
                Else
                    'Even if the mesh is null, show the perimeter 
                    Dim perimeter = Geometry.MeshPerimeters.Polygon(i)
                    If perimeter IsNot Nothing Then perimeter.PlotHatched(plot, g, Me.Symbology.Pen)

                    If Not meshFV.IsComplete Then
                        meshFV.PlotMeshErrors(plot, g, fallbackSymbology, False)
                        msgX.AppendLine(GetFeatureName(i) & ": " & meshFV.GetMeshErrorMessage & statusSuffix)
                    Else
                        msgX.AppendLine(GetFeatureName(i) & ": [No known errors]" & statusSuffix)
                    End If
                End If
            End If
        Next

        ' The null-conditional skips the overlay when there is no map window.
        SharedData.RasMapper?.SetLowerErrorMessageOverlay(msgX.ToString)
    End Sub

#Region "Property Tables Plot"
    ''' <summary>
    ''' Each plot method draws the chosen table and highlights the element it belongs to.
    ''' </summary>
    Public Sub PlotCellVol(meshIdx As Integer, cellIdx As Integer)
        PlotPropertyTable(MeshTablesPlot.PlotType.CellVolumeElevation, meshIdx, cellIdx)
        HighlightCell(meshIdx, cellIdx)
    End Sub

    Public Sub PlotFaceArea(meshIdx As Integer, faceIdx As Integer)
        PlotPropertyTable(MeshTablesPlot.PlotType.FaceAreaElevation, meshIdx, faceIdx)
        HighlightFace(meshIdx, faceIdx)
    End Sub

    Public Sub PlotFaceWettedPerimeter(meshIdx As Integer, faceIdx As Integer)
        PlotPropertyTable(MeshTablesPlot.PlotType.FaceWettedPerimeter, meshIdx, faceIdx)
        HighlightFace(meshIdx, faceIdx)
    End Sub

    Public Sub PlotFaceManningsN(meshIdx As Integer, faceIdx As Integer)
        PlotPropertyTable(MeshTablesPlot.PlotType.FaceManningsN, meshIdx, faceIdx)
        HighlightFace(meshIdx, faceIdx)
    End Sub

    Public Sub PlotFaceConveyance(meshIdx As Integer, faceIdx As Integer)
        PlotPropertyTable(MeshTablesPlot.PlotType.FaceConveyance, meshIdx, faceIdx)
        HighlightFace(meshIdx, faceIdx)
    End Sub

    Public Sub PlotFaceProfile(meshIdx As Integer, faceIdx As Integer)
        PlotPropertyTable(MeshTablesPlot.PlotType.FaceProfile, meshIdx, faceIdx)
        HighlightFace(meshIdx, faceIdx)
    End Sub

    ''' <summary>
    ''' Builds one face's table in memory with the last argument True and highlights the face;
    ''' nothing is written to the file. A fatal state is shown instead and ends the call.
    ''' </summary>
    Public Sub PlotFacePropertTableComputations(meshIdx As Integer, faceIdx As Integer)
        Dim status As PropertyTablesState = Nothing
        If HasFatalPropertyTableStates(meshIdx, status) Then
            MessageBox.Show("Can't compute property tables: " & status.Message)
            Return
        End If

        Dim areaElevCompTol = GetFilterTolFaceElevArea(meshIdx)
        Dim convRatio = GetFaceAreaConveyanceRatioTol(meshIdx)
        Dim laminarDepth = GetFaceLaminarDepth(meshIdx)
        Dim pCompTol = GetFilterTolFaceProfile(meshIdx)

        Dim p As Profile = Me.Mesh(meshIdx).GetSingleFaceProfile(Geometry.Terrain, faceIdx, pCompTol)
        Dim t = New ProfileHydraulicPropertiesTable(p, areaElevCompTol, convRatio, laminarDepth, True)

        HighlightFace(meshIdx, faceIdx)
    End Sub

    ''' <summary>
    ''' Index -1 falls back to 0 so the plot has something to show; geometry files make sure their
    ''' tables are current first.
    ''' </summary>
    Private Sub PlotPropertyTable(mode As MeshTablesPlot.PlotType, meshID As Integer, index As Integer)

        'Make sure we have something to plot
        If meshID = -1 Then meshID = 0
        If index = -1 Then index = 0

        If Me.FeatureCount > 0 Then

            If Not Geometry.IsResultFile Then EnsurePropertyTables(False, False, False)

            Dim plot1 As New MeshTablesPlot(Me, meshID, mode, index)
            plot1.Show()
        End If

    End Sub
#End Region ' Property Tables Plot

#Region "Unsteady Plot"
    ''' <summary>
    ''' Readies the results post-processor, reads the cell's series and plots column 0 against the
    ''' profile times.
    ''' </summary>
    Private Sub PlotCellTimeSeries(meshIdx As Integer, cellIdx As Integer, datasetName As String, yAxisName As String, units As String)
        Dim res As RASResults = Geometry.Results
        Dim vals(,) As Single = Nothing
        With res.GetPostProcessor
            .EnsurePostProcessPopup()

            res.ReadUnsteadyTimeSeries(datasetName, cellIdx, vals, True)

            Dim plot1 As New PlotTimeSeries(res.Name, SharedData.RasMapper)
            Dim locTimes(vals.GetLength(0) - 1) As Single
            For i = 0 To vals.GetLength(0) - 1
                locTimes(i) = vals(i, 0)
            Next
            plot1.SetTimeSeries("Cell: " & cellIdx.ToString, yAxisName, units, res.ProfileDateTimes, locTimes)
            plot1.Show()
            HighlightCell(meshIdx, cellIdx)
        End With

    End Sub

    ''' <summary>
    ''' For each profile the normal velocities of every face meeting the face point are read, and
    ''' the mesh turns them into a velocity vector whose magnitude is plotted.
    ''' </summary>
    Private Sub PlotFacePointVelocityTimeSeries(meshID As Integer, facePointIdx As Integer)
        'Only Plot for unsteady flow
        Dim res As RASResults = Geometry.Results
        Dim meshFV = Me.Meshes.ElementAtOrDefault(meshID)

        meshFV.EnsureVelocityComputesReady()

        'Normal velocity values
        Dim fp As RasMapperLib.Mesh.FacePoint = meshFV.FacePoints(facePointIdx)
        Dim normalDS = res.Geometry.D2FlowArea.GetFaceVelocityDatasetName(meshID)

        Dim vals(,) As Single = Nothing
        With res.GetPostProcessor
            .EnsurePostProcessPopup()

            res.ReadUnsteadyTimeSeries(normalDS, fp.Faces.ToList, vals)

            'Calculate velocity magnitude for the face point
            Dim faceVal(0 To res.ProfileDates.Count - 1) As Double
            ' vals is indexed [profile, face], with faces in the order of fp.Faces.
            Dim faceNorm(0 To vals.GetLength(1) - 1) As Single

            For i As Integer = 0 To faceVal.Count - 1
                For j As Integer = 0 To faceNorm.Count - 1
                    faceNorm(j) = vals(i, j)
                Next
                faceVal(i) = meshFV.ComputeFacePointVelocity_FacePerpLeastSquares_Weighted_Local(facePointIdx, faceNorm).Magnitude
            Next
            Dim plot1 As New PlotTimeSeries(res.Name, SharedData.RasMapper)
            plot1.SetTimeSeries("Face Point: " & facePointIdx.ToString, "Velocity", SharedData.VelocityUnits, res.ProfileDateTimes, faceVal)
            plot1.Show()
            HighlightFacePoint(meshFV, facePointIdx)
        End With
    End Sub

    Private Sub ProcessFaceFlowDifferences(meshIdx As Integer)
        Dim m = Meshes.ElementAtOrDefault(meshIdx)

        For f As Integer = 0 To m.FaceCount - 1
            ProcessFaceFlowDifferences(meshIdx, m, f)
        Next
    End Sub

    Public Sub ProcessFaceFlowDifferences(meshIdx As Integer, fIdx As Integer)
        ProcessFaceFlowDifferences(meshIdx, Me.Mesh(meshIdx), fIdx)
    End Sub

    ''' <summary>
    ''' Compares engine and post-processed flows per profile, skipping perimeter faces and profiles
    ''' where either flow is zero; tracks the largest relative error (absolute error over engine
    ''' flow), the largest absolute error and their sum. Engine 100 against post-processed 97 gives
    ''' 3%.
    ''' </summary>
    Private Sub ProcessFaceFlowDifferences(meshIdx As Integer, meshFV As MeshFV2D, fIdx As Integer, Optional pctErrThreshold As Single = 0.01F)
        If meshFV.FaceIsPerimeter(fIdx) Then Return

        Dim engineFlows() As Single = GetSummedFaceFlowTimeSeries_ComputeEngine(meshIdx, fIdx)
        Dim postProcessedFlows() As Single = GetSummedFaceFlowTimeSeries_PostProcessed(meshIdx, fIdx)

        Dim maxPctErr As Single = 0
        Dim maxPctErrEngineFlow As Single = 0
        Dim maxAbsErr As Single = 0
        Dim sumError As Single = 0

        For idx As Integer = 0 To engineFlows.Count - 1

            Dim engineFlow = engineFlows(idx)
            Dim postProcFlow = postProcessedFlows(idx)

            'Only compare where both the engine and the post processed flows are nonzero.
            If engineFlow <> 0 AndAlso postProcFlow <> 0 Then
                Dim absErr = Math.Abs(engineFlow - postProcFlow)
                maxAbsErr = Math.Max(maxAbsErr, absErr)
                sumError += absErr

                Dim ratioErr As Single = Math.Abs(absErr / engineFlow)
                If ratioErr > maxPctErr Then
                    maxPctErr = ratioErr
                    maxPctErrEngineFlow = engineFlow
                End If
            End If
        Next

        If maxPctErr > pctErrThreshold Then
            Dim tempString As String = fIdx.ToString & ": " &
                Math.Round(maxPctErr * 100.0, 2).ToString & "% error @ " &
                maxPctErrEngineFlow.ToString & " " & SharedData.FlowUnits & ". (MaxABSErr=" &
                maxAbsErr.ToString & ", Sum=" & sumError.ToString & ")"
        End If
    End Sub

    ''' <summary>
    ''' Index -1 means no face was found, so nothing is plotted.
    ''' </summary>
    Private Sub PlotFaceVelocityTimeSeries(meshIdx As Integer, faceIdx As Integer)
        If faceIdx = -1 Then Return
        'Only Plot for unsteady flow
        Dim res As RASResults = Geometry.Results

        'Normal velocity values
        Dim normalDS = res.Geometry.D2FlowArea.GetFaceVelocityDatasetName(meshIdx)

        Dim vals(,) As Single = Nothing
        With res.GetPostProcessor
            .EnsurePostProcessPopup()
            res.ReadUnsteadyTimeSeries(normalDS, faceIdx, vals, True)

            Dim plot1 As New PlotTimeSeries(res.Name, SharedData.RasMapper)
            Dim locTimes(vals.GetLength(0) - 1) As Single
            For i = 0 To vals.GetLength(0) - 1
                locTimes(i) = vals(i, 0)
            Next
            plot1.SetTimeSeries("Face: " & faceIdx.ToString, "Velocity", SharedData.VelocityUnits, res.ProfileDateTimes, locTimes)
            plot1.Show()
            HighlightFace(meshIdx, faceIdx)
        End With
    End Sub

    ''' <summary>
    ''' The post-processed series is plotted whenever it exists; the engine series only when it
    ''' exists and has a nonzero value.
    ''' </summary>
    Private Sub PlotFaceFlowTimeSeries(meshIdx As Integer, faceIdx As Integer)
        If faceIdx = -1 Then Return

        'Plot both the engine and the post processed results.
        Dim postProcessedFlows() As Single = GetSummedFaceFlowTimeSeries_PostProcessed(meshIdx, faceIdx)
        Dim engineFlows() As Single = GetSummedFaceFlowTimeSeries_ComputeEngine(meshIdx, faceIdx)

        Dim y As New List(Of Single())
        Dim titles As New List(Of String)
        Dim dts As New List(Of IList(Of Date))

        If Not postProcessedFlows Is Nothing Then
            y.Add(postProcessedFlows)
            titles.Add(Geometry.Results.Name & " [Post Processed]")
            dts.Add(Geometry.Results.ProfileDateTimes)
        End If

        If Not engineFlows Is Nothing AndAlso engineFlows.Length > 0 AndAlso engineFlows.Any(Function(v As Single) Not v = 0) Then
            y.Add(engineFlows)
            titles.Add(Geometry.Results.Name & " [Compute Engine]")
            dts.Add(Geometry.Results.ProfileDateTimes)
        End If

        Dim locTitle As String = "Flow across Face " & faceIdx.ToString & " on " & InSingleQuotes(GetFeatureName(meshIdx))
        Dim plot1 As New PlotTimeSeries(locTitle, SharedData.RasMapper)
        plot1.SetMultiTimeSeries(titles, "Flow", SharedData.FlowUnits, dts, y)
        plot1.Show()

        HighlightFace(meshIdx, faceIdx)
    End Sub

    ''' <summary>
    ''' Single-face form with no negation; the accumulated volume is discarded.
    ''' </summary>
    Public Function GetSummedFaceFlowTimeSeries_ComputeEngine(meshIdx As Integer, faceIdx As Integer) As Single()
        Dim volumeAggregation As Single() = Nothing
        Return GetSummedFaceFlowTimeSeries_ComputeEngine(meshIdx, {faceIdx}.ToList, {False}.ToList(), volumeAggregation)
    End Function

    ''' <summary>
    ''' Sums the face flows written by the compute engine.
    ''' Using the real face flow from the engine allows to correctly aggregate any incidental artefacts,
    ''' especially in junction cases where the faces themselves have variable length.
    ''' </summary>
    ''' <param name="meshIdx"></param>
    ''' <param name="uniqueFaces"></param>
    ''' <param name="shouldNegateFaceFlows"></param>
    ''' <param name="volume_aggregation"></param>
    ''' <returns></returns>
    Public Function GetSummedFaceFlowTimeSeries_ComputeEngine(meshIdx As Integer, uniqueFaces As List(Of Integer), shouldNegateFaceFlows As List(Of Boolean), ByRef volume_aggregation As Single()) As Single()
        Dim m = Me.Meshes.ElementAtOrDefault(meshIdx)

        ' flow sums the selected faces per profile, negating the flagged ones; volume_aggregation
        ' is a running total of trapezoids between consecutive profiles. The two lists run in
        ' parallel, and face indices must be distinct because the previous flow is cached by face
        ' index.
        Dim flow(Me.Geometry.Results.ProfileCount - 1) As Single
        volume_aggregation = New Single(Me.Geometry.Results.ProfileCount - 1) {}

        Dim faceFlow_All(,) As Single = Nothing

        With Me.Geometry.Results
            Using hr As New H5Assist.H5Reader(.SourceFilename)
                Dim dset = TimeSeriesOutput.FlowAreas.FaceFlow(Me.GetFeatureName(meshIdx))
                ' Returns Nothing when the results file has no face flow dataset;
                ' volume_aggregation has already been reset by then.
                If Not hr.ExistsAsDataset(dset) Then Return Nothing
                ' The whole [profile, face] dataset is read once and indexed in memory.
                hr.ReadDataset(dset, faceFlow_All)
            End Using

            Dim deltaVolumeCached As New Dictionary(Of Integer, Single)
            Dim scale = .MappingDTSeconds
            For i As Integer = 0 To .ProfileCount - 1
                If i > 0 Then
                    volume_aggregation(i) = volume_aggregation(i - 1)
                End If
                For iFace = 0 To uniqueFaces.Count - 1

                    Dim faceIdx As Integer = uniqueFaces(iFace)
                    Dim negate As Boolean = shouldNegateFaceFlows(iFace)
                    Dim face_flow = faceFlow_All(i, faceIdx)

                    If negate Then
                        face_flow *= -1
                    End If

                    flow(i) += face_flow

                    If i > 0 Then
                        Dim prevFlow As Single = deltaVolumeCached(faceIdx)
                        Dim lowerFlow As Single
                        Dim higherFlow As Single
                        ' Trapezoid: lower*dt + dt*(higher-lower)/2 equals dt times the mean of
                        ' the two flows, e.g. 10 and 20 with dt 60 add 900.
                        If prevFlow > face_flow Then
                            lowerFlow = face_flow
                            higherFlow = prevFlow
                        Else
                            lowerFlow = prevFlow
                            higherFlow = face_flow
                        End If

                        '' Trapezoidal Segment
                        volume_aggregation(i) += CSng(lowerFlow * scale + 0.5 * scale * (higherFlow - lowerFlow))
                    End If

                    ' Cached for the next profile's trapezoid.
                    deltaVolumeCached(faceIdx) = face_flow

                Next
            Next

        End With

        Return flow
    End Function

    ''' <summary>
    ''' Single-face form with no negation.
    ''' </summary>
    Public Function GetSummedFaceFlowTimeSeries_PostProcessed(meshIdx As Integer, fidx As Integer) As Single()
        Return GetSummedFaceFlowTimeSeries_PostProcessed(meshIdx, {fidx}.ToList, {False}.ToList())
    End Function

    ''' <summary>
    ''' Sums the face flows computed from the post processed water surfaces and face velocities.
    ''' </summary>
    ''' <param name="meshIdx"></param>
    ''' <param name="uniqueFaces"></param>
    ''' <param name="shouldNegateFaceFlows"></param>
    ''' <param name="volume_aggregation"></param>
    ''' <param name="faceWSAvg"></param>
    ''' <returns></returns>
    Public Function GetSummedFaceFlowTimeSeries_PostProcessed(meshIdx As Integer, uniqueFaces As List(Of Integer), shouldNegateFaceFlows As List(Of Boolean),
                                   Optional ByRef volume_aggregation As Single() = Nothing,
                                   Optional ByRef faceWSAvg() As Single = Nothing) As Single()

        ' Two global result settings are switched for the extraction and restored just before
        ' returning: the minimum WS plot tolerance to 0 and SharedData.FaceWSMode to a fixed
        ' FaceWSMethod.
        Dim downstreamZeroFlowTolerance As Single = RASResults.MinWSPlotTolerance
        RASResults.MinWSPlotTolerance = 0 'Turn off hack for iffy velocity data when extracting results
        Dim pp_mode As SharedData.FaceWSMethod = SharedData.FaceWSMode
        SharedData.FaceWSMode = SharedData.FaceWSMethod.Ben

        Dim m = Me.Meshes.ElementAtOrDefault(meshIdx)

        Dim flow(Geometry.Results.ProfileCount - 1) As Single         '' Solution
        volume_aggregation = New Single(Geometry.Results.ProfileCount - 1) {}
        faceWSAvg = New Single(Geometry.Results.ProfileCount - 1) {}
        Dim wsSum(Geometry.Results.ProfileCount - 1) As Single
        Dim wsCount(Geometry.Results.ProfileCount - 1) As Integer

        ' Area tables for every face are read and inverted to X elevation, Y area, so Query can
        ' look up area from a water surface elevation.
        Dim areaCurves As List(Of Point2DCollection) = Me.ReadFaceAreaTables(meshIdx)

        For Each col In areaCurves
            col.InvertXY()
        Next

        Dim faceWSELCache0 As Dictionary(Of Integer, RasMapperLib.Mesh.FaceValues()) = Me.GetFaceWSELTimeSeries(meshIdx, uniqueFaces)

        Dim faceVelocityCache0 As Dictionary(Of Integer, Single()) = Me.GetFaceVelocityTimeSeries(meshIdx, uniqueFaces)

        Dim scale = Geometry.Results.MappingDTSeconds
        Dim deltaVolumeCached As New Dictionary(Of Integer, Single)

        For i As Integer = 0 To Geometry.Results.ProfileCount - 1

            If i > 0 Then
                volume_aggregation(i) = volume_aggregation(i - 1)
            End If

            For iFace = 0 To uniqueFaces.Count - 1
                Dim faceIdx As Integer = uniqueFaces(iFace)
                Dim negate As Boolean = shouldNegateFaceFlows(iFace)

                ' A face without a hydraulic connection carries no flow unless it is on the
                ' perimeter.
                Dim wsFaceValues As RasMapperLib.Mesh.FaceValues = faceWSELCache0(faceIdx)(i)
                Dim isPerimeterFace As Boolean = m.FaceIsPerimeter(faceIdx)

                Dim face_flow As Single = 0.0F
                If Not wsFaceValues.HydraulicConnection AndAlso Not isPerimeterFace Then

                    face_flow = 0

                Else
                    Dim maxv As Single
                    ' The face water surface is the higher of the two sides, ignoring a -9999
                    ' side; both -9999 leaves the flow at 0.
                    If wsFaceValues.ValueA = -9999.0F Then
                        maxv = wsFaceValues.ValueB
                    ElseIf wsFaceValues.ValueB = -9999.0F Then
                        maxv = wsFaceValues.ValueA
                    Else
                        maxv = Math.Max(wsFaceValues.ValueA, wsFaceValues.ValueB)
                    End If

                    If maxv <> -9999.0F Then
                        Dim areaTables As Point2DCollection = areaCurves(faceIdx)

                        Dim found2 As Boolean, aboveRange As Boolean

                        Dim area As Single = areaTables.Query(maxv, found2, aboveRange)

                        ' Above the table top, area grows by face length times the extra height,
                        ' e.g. top 105, WS 106 and length 50 add 50.
                        If aboveRange Then
                            Dim delH As Single = maxv - areaTables.Last.X
                            Dim faceLen As Single = CSng(m.FacePolylineLength(faceIdx))
                            area += delH * faceLen
                        End If

                        ' Only faces with a usable water surface count toward the average.
                        wsSum(i) += maxv
                        wsCount(i) += 1
                        face_flow = area * faceVelocityCache0(faceIdx)(i)
                        If negate Then face_flow *= -1
                    End If

                    flow(i) += face_flow

                    ' Same trapezoid as the engine version, dt times the mean of the previous and
                    ' current flow.
                    If i > 0 Then
                        Dim prevFlow As Single = deltaVolumeCached(faceIdx)
                        Dim lowerFlow As Single
                        Dim higherFlow As Single
                        If prevFlow > face_flow Then
                            lowerFlow = face_flow
                            higherFlow = prevFlow
                        Else
                            lowerFlow = prevFlow
                            higherFlow = face_flow
                        End If

                        '' Trapezoidal Segment of time.
                        volume_aggregation(i) += CSng(lowerFlow * scale + 0.5 * scale * (higherFlow - lowerFlow))

                    End If
                End If

                ' Cached in every branch, so an unconnected face enters the next trapezoid as zero
                ' flow.
                deltaVolumeCached(faceIdx) = face_flow


            Next
        Next

        'Average face water surface for each profile.
        For i = 0 To Geometry.Results.ProfileCount - 1
            Dim c As Integer = wsCount(i)
            Dim d As Single = wsSum(i)
            ' -9999 when no face had a usable water surface in that profile.
            If c = 0 Then
                faceWSAvg(i) = -9999.0F
            Else
                faceWSAvg(i) = d / c
            End If
        Next

        SharedData.FaceWSMode = pp_mode
        RASResults.MinWSPlotTolerance = downstreamZeroFlowTolerance '' Turn downstreamZeroFlowTolerance back on
        Return flow
    End Function

    ''' <summary>
    ''' Reads the WS series of every cell around the faces once, then for each profile builds a
    ''' cell-to-WS map and computes sloping face values for all faces; the result maps face index to
    ''' one FaceValues per profile.
    ''' </summary>
    Private Function GetFaceWSELTimeSeries(meshIdx As Integer, uniqueFaces As List(Of Integer)) As Dictionary(Of Integer, RasMapperLib.Mesh.FaceValues())
        Dim m As MeshFV2D = Me.Meshes.ElementAtOrDefault(meshIdx)
        Dim r As RASResults = Geometry.Results

        'get the cell indexes around the faces
        Dim cells As List(Of Integer) = m.UniqueCellsAroundFaces(uniqueFaces)

        Dim fvaluescache As New Dictionary(Of Integer, RasMapperLib.Mesh.FaceValues())

        Dim wsSeries As New RasMapperLib.Render.WaterSurfaceTimeSeries(r, Nothing)
        Dim cellTimeSeries As Dictionary(Of Integer, Single()) = wsSeries.Read2DCellTimeseries(meshIdx, cells)

        Dim currentWSByCellIdx As New Dictionary(Of Integer, Single)
        For Each faceIdx As Integer In uniqueFaces
            Dim fvalues(0 To r.ProfileCount - 1) As RasMapperLib.Mesh.FaceValues
            fvaluescache(faceIdx) = fvalues
        Next

        For t As Integer = 0 To r.ProfileCount - 1
            For Each kvp As KeyValuePair(Of Integer, Single()) In cellTimeSeries
                currentWSByCellIdx(kvp.Key) = kvp.Value(t)
            Next

            Dim slopingFaces As List(Of RasMapperLib.Mesh.FaceValues) = RasMapperLib.Render.SlopingFactors.ComputeSlopingWSFaceFactors(m, currentWSByCellIdx, uniqueFaces)

            For iFace As Integer = 0 To uniqueFaces.Count - 1
                Dim fIdx As Integer = uniqueFaces(iFace)
                Dim sloping As RasMapperLib.Mesh.FaceValues = slopingFaces(iFace)
                fvaluescache(fIdx)(t) = sloping
            Next
        Next

        Return fvaluescache
    End Function

    ''' <summary>
    ''' Returns face index mapped to that face's velocity per profile.
    ''' </summary>
    Private Function GetFaceVelocityTimeSeries(meshIdx As Integer, uniqueFaces As List(Of Integer)) As Dictionary(Of Integer, Single())
        Dim res As RASResults = Geometry.Results

        Dim pfv As RasMapperLib.Render.VelocityTimeSeries = New RasMapperLib.Render.VelocityTimeSeries(res, Nothing)
        Return pfv.Read2DFaceTimeseries(meshIdx, uniqueFaces)

    End Function

#End Region ' Plot Unsteady

#End Region ' Unsteady

#Region "Hotpoints Plot"
    ''' <summary>
    ''' Index -1 means nothing active, so nothing is highlighted.
    ''' </summary>
    Private Sub HighlightCell(meshIdx As Integer, cellIdx As Integer)
        If (meshIdx = -1) OrElse (cellIdx = -1) Then Return
        HighlightCell(Me.Mesh(meshIdx), cellIdx)
    End Sub

    Private Sub HighlightFace(meshIdx As Integer, faceIdx As Integer)
        If (meshIdx = -1) OrElse (faceIdx = -1) Then Return
        HighlightFace(Me.Mesh(meshIdx), faceIdx)
    End Sub

    Private Sub HighlightFacePoint(meshIdx As Integer, fpIndex As Integer)
        If (meshIdx = -1) OrElse (fpIndex = -1) Then Return
        HighlightFacePoint(Me.Mesh(meshIdx), fpIndex)
    End Sub

    Private Sub HighlightCell(meshFV As MeshFV2D, cellIdx As Integer)
        If meshFV Is Nothing Then Return
        SharedData.RASMapperHighlight(meshFV.CellPolyline(cellIdx))
    End Sub

    Private Sub HighlightFace(meshFV As MeshFV2D, faceIdx As Integer)
        If meshFV Is Nothing Then Return
        SharedData.RASMapperHighlight(meshFV.FaceSegments(faceIdx).ToList)
    End Sub

    Private Sub HighlightFacePoint(meshFV As MeshFV2D, fpIndex As Integer)
        If meshFV Is Nothing Then Return
        SharedData.RASMapperHighlight(meshFV.FacePoints(fpIndex).PointM)
    End Sub

    ''' <summary>
    ''' Hover hit test in priority order: face points within nearDistance, then faces, then cells
    ''' containing the point; the first hit sets the active mesh and element and returns True.
    ''' _activeMeshID is only overwritten on a hit, never cleared here.
    ''' </summary>
    Public Overrides Function HighlightMouseMove(row As Integer, col As Integer, point As PointM, nearDistance As Double) As Boolean
        Dim sw = Stopwatch.StartNew()
        _activeCellIndex = -1
        _activeFacePointIndex = -1
        _activeFaceIndex = -1

        Dim table = Me.FeatureTable()

        For meshIdx As Integer = 0 To Me.FeatureCount - 1
            Dim meshFV As MeshFV2D = Me.Mesh(meshIdx)

            ' Meshes that cannot be read are skipped.
            If Not meshFV.IsReadable Then Continue For

            If meshFV.MBROverlaps(point) Then
                Dim fpSpatialIndex = SharedData.GetMeshFacePointSpatialIndex(meshFV)
                Dim env As New Extent(point, nearDistance, nearDistance)

                '=> First try FPs
                Dim idxs As List(Of Integer) = fpSpatialIndex.GetDistinctElements(env)
                Dim pointX, pointY As Double
                For Each pointIdx As Integer In idxs
                    meshFV.FacePointXY(pointIdx, pointX, pointY)
                    If point.CloseTo(pointX, pointY, nearDistance) Then
                        _activeMeshID = meshIdx
                        _activeFacePointIndex = pointIdx
                        sw.Stop()
                        Return True
                    End If
                Next

                '=> Then hit Faces
                idxs = SharedData.GetMeshFaceSpatialIndex(meshFV).GetDistinctElements(env)

                For Each faceIdx In idxs
                    Dim seg = meshFV.FaceSegment(faceIdx)

                    If seg.SpatialSelect(point, nearDistance) Then
                        _activeMeshID = meshIdx
                        _activeFaceIndex = faceIdx
                        sw.Stop()
                        Return True
                    End If
                Next

                '=> Then hit Cells
                Dim meshSpatialIndex = SharedData.GetMeshCellSpatialIndex(meshFV)
                Dim cellIdxs = meshSpatialIndex.GetDistinctElements(env)

                For Each cellIdx In cellIdxs
                    Dim cell As Polygon = meshFV.CellPolygon(cellIdx)
                    If cell Is Nothing OrElse
                        Not cell.Contains(point) Then Continue For

                    _activeMeshID = meshIdx
                    _activeCellIndex = cellIdx
                    sw.Stop()
                    Return True
                Next
            End If

        Next

        Return False
    End Function

    ''' <summary>
    ''' Draws the active element in the same priority, face point then face then cell, each only
    ''' when its index is within the active mesh's counts. Returns True whenever a valid mesh is
    ''' active, even if nothing was drawn.
    ''' </summary>
    Public Overrides Function HighlightPaint(plot As Plot, g As Graphics, row As Integer, col As Integer, point As PointM, nearDistance As Double, Optional ByRef balloonText As String = "") As Boolean
        'Only draw things if we have an active face or facepoint in one of the meshes
        If _activeMeshID = -1 OrElse _activeMeshID >= FeatureCount Then Return False
        Dim meshFV As MeshFV2D = Me.Mesh(_activeMeshID)

        Dim pix As RasterM = plot.Raster

        If (_activeFacePointIndex >= 0 AndAlso _activeFacePointIndex < meshFV.FacePointCount) Then
            Dim pt As Point2Double = meshFV.FacePoints(_activeFacePointIndex).Point
            If plot.Raster.Contains(pt) Then
                Dim pp = pix.CreatePixelPoint(pt)

                pt.PlotGraphic(pix, g, Me.Symbology.GetHighlightSymbology)
            End If
        ElseIf (_activeFaceIndex >= 0) AndAlso _activeFaceIndex < meshFV.FaceCount Then
            meshFV.FaceSegment(_activeFaceIndex).PlotGraphic(pix, g, SharedData.HighlightPen)
        ElseIf (_activeCellIndex >= 0) AndAlso (_activeCellIndex < meshFV.CellCount) Then
            Dim cell As Polygon = meshFV.CellPolygon(_activeCellIndex)
            cell.PlotHighlightedFeature(plot, g, Me.Symbology)
        End If

        Return True
    End Function

    ''' <summary>
    ''' Input must be a whole number within the mesh's cell range; anything else does nothing.
    ''' </summary>
    Private Sub FindCellDialog(meshID As Integer)
        Dim meshFV As MeshFV2D = Me.Mesh(meshID)
        Dim answer = InputBox("Enter the Cell number (0-" & Format(meshFV.CellCount - 1) & "):", "Find Cell", "")

        Dim i As Integer
        If Not String.IsNullOrWhiteSpace(answer) AndAlso Integer.TryParse(answer, i) AndAlso i >= 0 And i < meshFV.CellCount Then
            SharedData.RASMapperZoom(meshFV.CellExtent(i), 25)
            SharedData.RASMapperHighlight(meshFV.CellPolyline(i))
        End If
    End Sub

    Private Sub FindFaceDialog(meshID As Integer)
        Dim meshFV As MeshFV2D = Me.Mesh(meshID)
        Dim answer = InputBox("Enter the Face number (0-" & Format(meshFV.FaceCount - 1) & "):", "Find Face", "")

        Dim i As Integer
        If Not String.IsNullOrWhiteSpace(answer) AndAlso Integer.TryParse(answer, i) AndAlso i >= 0 And i < meshFV.FaceCount Then

            Dim l = meshFV.FaceSegments(i).ToList

            SharedData.RASMapperZoom(l, 5)
            SharedData.RASMapperHighlight(l)
        End If
    End Sub

    Private Sub FindFacePointDialog(meshID As Integer)
        Dim meshFV As MeshFV2D = Me.Mesh(meshID)
        Dim answer = InputBox("Enter the Face Point number (0-" & Format(meshFV.FacePointCount - 1) & "):", "Find Face Point", "")

        Dim i As Integer
        If Not String.IsNullOrWhiteSpace(answer) AndAlso Integer.TryParse(answer, i) AndAlso i >= 0 And i < meshFV.FacePointCount Then
            Dim fp As RasMapperLib.Mesh.FacePoint = meshFV.FacePoints(i)
            ' Zooms to every face segment that meets the face point.
            SharedData.RASMapperZoom(fp.Faces.Select(Function(idx) meshFV.FaceSegments(idx)).SelectMany(Function(seg) seg).ToList, 5)
            SharedData.RASMapperHighlight(fp.PointM())
        End If
    End Sub

    ''' <summary>
    ''' With one mesh or none, mesh 0 is used without asking.
    ''' </summary>
    Private Sub FaceProfilePlotDialog(ob As Object, ev As EventArgs)
        Dim meshCount As Integer = FeatureCount()
        Dim meshIdx As Integer = 0
        If meshCount <= 1 OrElse (Integer.TryParse(InputBox("Enter the Mesh number (0-" & Format(FeatureCount() - 1) & "):", "Which Mesh?", ""), meshIdx) AndAlso meshIdx < FeatureCount() AndAlso meshIdx >= 0) Then
            Dim meshFV As MeshFV2D = Me.Mesh(meshIdx)
            Dim answer = InputBox("Enter the Face number (0-" & Format(meshFV.FaceCount - 1) & "):", "Which Face?", "")

            Dim faceIdx As Integer
            If Not String.IsNullOrWhiteSpace(answer) AndAlso Integer.TryParse(answer, faceIdx) AndAlso faceIdx >= 0 AndAlso faceIdx < meshFV.FaceCount Then
                Dim faceProfile As Profile = meshFV.GetSingleFaceProfile(Geometry.Terrain, faceIdx, GetFilterTolFaceProfile(meshIdx))
                Dim plot1 As New PlotTimeSeries("Face profile plot", SharedData.RasMapper)
                plot1.SetProfileSeries("Face " & faceIdx.ToString, "Station", SharedData.LengthUnits, "Elevation", SharedData.LengthUnits, faceProfile, OxyPlot.OxyColors.Black)
                plot1.Show()
            End If
        End If
    End Sub

#End Region

#Region "Mesh Tables Context Menu"
    Private Sub mnuForceComputeTables()
        ForceComputeTables()
    End Sub

    Private Sub mnuSimplifyPropertyTables()
        ForceComputeTables(True)
    End Sub
#End Region ' Mesh Tables Context Menu

#Region "Other Plot Components"
    Public Sub PlotErrors(plot As Plot, g As Graphics)
        For Each m In Meshes()
            m.PlotMeshErrors(plot, g, Me.Symbology, True)
        Next
    End Sub

    Public Overrides Function GetFeatureEditor() As EditLayers.FeatureEditor
        Return New EditLayers.MeshEditor(Me)
    End Function
#End Region

#Region "Settings"

    ''' <summary>
    ''' Face locations come from cached face centroids when that adjustment is enabled and the
    ''' centroids could be cached, otherwise from face midsides, whose cache is filled first.
    ''' </summary>
    Public Function GetFaceLocationFunc(meshIdx As Integer) As Func(Of Integer, Point2Double)

        Dim meshFV = Meshes.ElementAtOrDefault(meshIdx)

        'Set up face location resolver function
        Dim fname = Me.GetFeatureName(meshIdx)
        Dim fpResolver As Func(Of Integer, Point2Double)


        If RASResults.UseFaceCentroidAdjustment AndAlso
            meshFV.EnsureFaceCentroidCached(Me, fname) Then

            fpResolver = Function(fidx As Integer) New Point2Double(meshFV.FaceCentroidPoint(fidx))
        Else
            meshFV.EnsureFaceMidsideCached()
            fpResolver = Function(fIdx As Integer) (meshFV.GetFaceMidSide(fIdx).Point)
        End If

        Return fpResolver
    End Function

    ''' <summary>
    ''' The tolerance getters below return NaN for an empty cell, which HasFatalPropertyTableStates
    ''' rejects.
    ''' </summary>
    Public Function GetFilterTolCellVol(fid As Integer) As Single
        Return FeatureTable.GetSingle(fid, sCellVolumeTol, Single.NaN)
    End Function

    Public Sub SetFilterTolCellVol(fid As Integer, value As Single)
        FeatureRow(fid)(sCellVolumeTol) = value
    End Sub

    Public Function GetFilterCellMinAreaFrac(fid As Integer) As Single
        Return FeatureTable.GetSingle(fid, sCellMinAreaFraction, Single.NaN)
    End Function

    Public Sub SetFilterCellMinAreaFrac(fid As Integer, value As Single)
        FeatureRow(fid)(sCellMinAreaFraction) = value
    End Sub

    Public Function GetFilterTolFaceProfile(fid As Integer) As Single
        Return FeatureTable.GetSingle(fid, sFaceProfileTol, Single.NaN)
    End Function

    Public Sub SetFilterTolFaceProfile(fid As Integer, value As Single)
        FeatureRow(fid)(sFaceProfileTol) = value
    End Sub

    Public Function GetFilterTolFaceElevArea(fid As Integer) As Single
        Return FeatureTable.GetSingle(fid, sFaceElevAreaTol, Single.NaN)
    End Function

    Public Sub SetFilterTolFaceElevArea(fid As Integer, value As Single)
        FeatureRow(fid)(sFaceElevAreaTol) = value
    End Sub


    Public Function GetFaceAreaConveyanceRatioTol(fid As Integer) As Single
        Return FeatureTable.GetSingle(fid, sFaceAreaConveyanceRatioTol, Single.NaN)
    End Function

    Public Sub SetFaceAreaConveyanceRatioTol(fid As Integer, value As Single)
        FeatureRow(fid)(sFaceAreaConveyanceRatioTol) = value
    End Sub

    Public Function GetFaceLaminarDepth(fid As Integer) As Single
        Return FeatureTable.GetSingle(fid, sFaceLaminarDepth, Single.NaN)
    End Function

    Public Sub SetFaceLaminarDepth(fid As Integer, value As Single)
        FeatureRow(fid)(sFaceLaminarDepth) = value
    End Sub


    Public Function GetManningsN(ByVal fid As Integer) As Single
        Return FeatureTable.GetSingle(fid, sManningsN, Single.NaN)
    End Function

    Public Sub SetManningsN(ByVal fid As Integer, ByVal value As Single)
        FeatureRow(fid)(sManningsN) = value
    End Sub

#End Region

#Region "Notifications"

    ''' <summary>
    ''' Applies the single-mesh notification to every mesh.
    ''' </summary>
    Public Sub NotifyMeshInputsChanged()
        For meshId As Integer = 0 To FeatureCount - 1
            NotifyMeshInputsChanged(meshId)
        Next
    End Sub

    ''' <summary>
    ''' Triggers a notification to the mesh that it's input data (mesh interior values)
    ''' has changed and that the Mesh is currently out of date
    ''' </summary>
    ''' <param name="fid">Feature ID of mesh area</param>
    Public Sub NotifyMeshInputsChanged(ByVal fid As Integer)
        ' Ignored unless editing. Clears the up-to-date flag and drops the partial mesh so the
        ' next paint builds a fresh local mesh.
        If IsEditingData = False Then Return

        GetMeshUpToDate(fid)
        SetMeshUpToDate(fid, False)
        SetPartialMesh(fid, Nothing)
    End Sub

    Public Sub NotifyMeshInputsChanged(pgon As Polygon)
        NotifyMeshInputsChanged(DirectCast(pgon, Polyline))
    End Sub

    ''' <summary>
    ''' Meshes already out of date are notified again without a geometry test; the others only when
    ''' the line lies within or crosses the mesh perimeter.
    ''' </summary>
    Public Sub NotifyMeshInputsChanged(pline As Polyline)
        If Me.IsEditingData = False Then Return

        For meshId As Integer = 0 To FeatureCount - 1
            If GetMeshUpToDate(meshId) = False Then
                NotifyMeshInputsChanged(meshId)
                Continue For
            End If

            Dim perim As Polygon = Me.Mesh(meshId).Perimeter

            If Not Polygon.IsValidPolygon(perim) OrElse
                Not Polyline.IsValidPolyline(pline) OrElse
                Not perim.ContainsOrIntersects(pline) Then Continue For

            NotifyMeshInputsChanged(meshId)
        Next
    End Sub

    ''' <summary>
    ''' Notifies meshes already out of date, and otherwise only the meshes whose perimeter contains
    ''' the point.
    ''' </summary>
    Public Sub NotifyMeshInputsChanged(pt As PointM)
        If Me.IsEditingData = False Then Return

        For meshId As Integer = 0 To FeatureCount - 1
            If GetMeshUpToDate(meshId) = False Then
                NotifyMeshInputsChanged(meshId)
                Continue For
            End If

            Dim perim As Polygon = Me.Mesh(meshId).Perimeter
            If Not Polygon.IsValidPolygon(perim) OrElse
                Not perim.Contains(pt) Then Continue For

            NotifyMeshInputsChanged(meshId)
        Next
    End Sub

    ''' <summary>
    ''' Tests points against the perimeter layer's development TIN rather than the mesh's own
    ''' perimeter; one contained point is enough.
    ''' </summary>
    Public Sub NotifyMeshInputsChanged(pts As IEnumerable(Of PointM))
        If Me.IsEditingData = False Then Return

        For meshId As Integer = 0 To FeatureCount - 1
            If GetMeshUpToDate(meshId) = False Then
                NotifyMeshInputsChanged(meshId)
                Continue For
            End If

            Dim perim As Polygon = Me.Geometry.MeshPerimeters.Polygon(meshId)
            If Not Polygon.IsValidPolygon(perim) Then Continue For


            Dim tin As DevelopmentTin = Me.Geometry.MeshPerimeters.GetDevelopmentTin(meshId)
            For Each pt In pts
                If tin.ContainsPoint(pt) Then
                    NotifyMeshInputsChanged(meshId)
                    Exit For
                End If
            Next
        Next
    End Sub

#End Region

#Region "Partial Meshes and Clipping"

    ''' <summary>
    ''' DBNull or Nothing gives Nothing, and a value of another type also gives Nothing through
    ''' TryCast.
    ''' </summary>
    Public Function GetPartialMesh(fid As Integer) As PartialMesh
        Dim obVal As Object = Me.FeatureRow(fid)(sPartialMesh)
        If IsDBNull(obVal) OrElse obVal Is Nothing Then Return Nothing

        Return TryCast(obVal, PartialMesh)
    End Function

    Public Sub SetPartialMesh(fid As Integer, value As PartialMesh)
        Me.FeatureRow(fid)(sPartialMesh) = value
    End Sub

#End Region

#Region "Mesh Status"

    ''' <summary>
    ''' Up to date means the mesh matches its inputs; has-been-recomputed means it still has to be
    ''' written by HDFSaveFeatureTable.
    ''' </summary>
    Public Function GetMeshUpToDate(fid As Integer) As Boolean
        Return Me.FeatureTable.GetBoolean(fid, sCurrentComputedMeshUpToDate)
    End Function

    Public Sub SetMeshUpToDate(fid As Integer, value As Boolean)
        Me.FeatureRow(fid)(sCurrentComputedMeshUpToDate) = value
    End Sub

    Public Function GetMeshHasBeenRecomputed(fid As Integer) As Boolean
        Return Me.FeatureTable.GetBoolean(fid, sMeshHasBeenRecomputed)
    End Function

    Public Sub SetMeshHasBeenRecomputed(fid As Integer, value As Boolean)
        Me.FeatureRow(fid)(sMeshHasBeenRecomputed) = value
    End Sub

#End Region


End Class
