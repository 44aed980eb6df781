' Builds and keeps current a PostProcessing.hdf file derived from unsteady RAS results. The base
' build copies cross-section, storage-area and 2D time series in column blocks. For water surfaces
' it also records each column's local extrema in time, as an offset/count table plus a flat list
' of time indices. Later passes add per-face hydraulic area, depth and radius, then per-face and
' per-subsection max/min depth-velocity, depth-velocity-squared and shear. Each Ensure method
' first asks a Needs check (VERSION attribute, timestamps, dataset existence). The Popup variants
' run the same work behind a progress window unless headless.
Imports H5Assist
Imports RasMapperLib.ArrivalTime
Imports RasMapperLib.Mesh
Imports RasMapperLib.Render
Imports System.IO
Imports Utility.Progress

''' <summary>
''' Holds one results object and the post-processing path derived from it. Every compute writes into
''' that single file, so later steps read datasets that earlier steps wrote there.
''' </summary>
Public Class PostProcessor

    ''' <summary>
    ''' Suffix appended, after a space, to a copied dataset path to name its flat list of extrema
    ''' time indices; IncreasingValuesDataset builds the name the same way.
    ''' </summary>
    Public Const sIncreasingValues As String = "Increasing Regions Values"
    ''' <summary>
    ''' Suffix for the companion table with one row per source column: offset into the values list,
    ''' number of extrema, and the ExtremaType of the first one.
    ''' </summary>
    Public Const sIncreasingInfo As String = "Increasing Regions Info"
    Public Const sIncreasingMinMaxWS As String = "Increasing Regions Min Max WS"
    Private _result As RASResults
    Private _geometry As RASGeometry
    ''' <summary>
    ''' Path of the results file that every H5Reader and H5RowCache in this class reads raw time
    ''' series from.
    ''' </summary>
    Private _resName As String
    ''' <summary>
    ''' Absolute post-processing file path; all writes, dataset-existence checks and version checks
    ''' target it.
    ''' </summary>
    Private _filename As String
    Private _XSRegions() As List(Of LocalExtrema) 'Stores the regions for each xs
    ''' <summary>
    ''' Written as the root VERSION attribute by CreatePostProcessBase. NeedsBaseFileUpdate compares
    ''' the trimmed attribute against it, so changing this string makes every existing post file
    ''' count as stale and be rebuilt.
    ''' </summary>
    Private Const POSTPROCESS_VERSION As String = "1.0"

    Public ReadOnly Property Filename As String
        Get
            Return _filename
        End Get
    End Property

    ''' <summary>
    ''' Captures geometry and the source file name from the results; no file is opened or created
    ''' until an Ensure method runs.
    ''' </summary>
    Public Sub New(res As RASResults)
        _result = res
        _geometry = res.Geometry
        _resName = res.SourceFilename
        ' GetFullPath makes the path absolute, so the Directory and File checks elsewhere resolve
        ' a relative OutputFolder once, here, against the current directory.
        _filename = IO.Path.GetFullPath(IO.Path.Combine(_result.OutputFolder, "PostProcessing.hdf"))
    End Sub

    ''' <summary>
    ''' Rebuilds the base file under a progress window only when NeedsBaseFileUpdate reports it
    ''' stale; the predicate is evaluated before any window opens.
    ''' </summary>
    Public Sub EnsurePostProcessPopup()
        EnsureIfPredicatePopup(Function() NeedsBaseFileUpdate(),
                               Sub(reporter) CreatePostProcessBase(reporter))

    End Sub

    ''' <summary>
    ''' Returns the post-processing file name.
    ''' </summary>
    Public Function EnsurePostProcess(Optional reporter As ProgressReporter = Nothing) As String

        If reporter Is Nothing Then
            reporter = ProgressReporter.None
        End If

        If NeedsBaseFileUpdate() Then
            CreatePostProcessBase(reporter)
        End If

        Return _filename
    End Function

#Region "Maximum Depth-Velocity"
    ''' <summary>
    ''' Only unsteady results qualify. The predicate is also True when the base file or the 2D
    ''' hydraulic face properties are missing, since the depth-velocity passes depend on them.
    ''' </summary>
    Public Sub EnsureMaxMinDVPopup()
        EnsureIfPredicatePopup(Function() _result.UnsteadyHydraulics AndAlso NeedsMaxMinDVorDVSq(True),
                               AddressOf EnsureDV)
    End Sub
    ''' <summary>
    ''' Runs the 2D pass, then the 1D pass. Each pass ensures the base file itself, so neither
    ''' relies on the other having run.
    ''' </summary>
    Public Sub EnsureDV(Optional reporter As ProgressReporter = Nothing)
        If reporter Is Nothing Then
            reporter = ProgressReporter.None()
        End If

        ' Steady results have no time series to reduce, so nothing is computed for them.
        If _result.UnsteadyHydraulics = True Then
            EnsureMaxMinDVorDVSq2D(True, reporter)
            EnsureMaxMinDVorDVSq1D(True, reporter)
        End If

    End Sub

#End Region
#Region "Maximum Depth-Velocity-Squared"
    Public Sub EnsureMaxMinDVSquaredPopup()
        EnsureIfPredicatePopup(Function() _result.UnsteadyHydraulics AndAlso NeedsMaxMinDVorDVSq(False),
                   AddressOf EnsureDVSquared)
    End Sub

    ''' <summary>
    ''' Same work as EnsureDV with isDV False, but the 1D pass runs before the 2D pass.
    ''' </summary>
    Public Sub EnsureDVSquared(Optional reporter As ProgressReporter = Nothing)
        If reporter Is Nothing Then
            reporter = ProgressReporter.None()
        End If
        If _result.UnsteadyHydraulics = True Then
            EnsureMaxMinDVorDVSq1D(False, reporter)
            EnsureMaxMinDVorDVSq2D(False, reporter)
        End If

    End Sub
#End Region

#Region "Shear"
    ''' <summary>
    ''' Opens the window only for unsteady results where the base file, the 1D shear pair or any
    ''' mesh's 2D shear output is missing.
    ''' </summary>
    Public Sub EnsureShearPopup()
        EnsureIfPredicatePopup(Function() _result.UnsteadyHydraulics AndAlso NeedsMaxMinShear(),
                               AddressOf EnsureShear)
    End Sub
    ''' <summary>
    ''' 1D shear first, then 2D; the 2D pass ensures hydraulic face properties, which shear needs
    ''' through HydraulicRadius.
    ''' </summary>
    Public Sub EnsureShear(Optional reporter As ProgressReporter = Nothing)
        If reporter Is Nothing Then
            reporter = ProgressReporter.None()
        End If
        If _result.UnsteadyHydraulics = True Then
            EnsureMaxShear1D(reporter)
            EnsureMaxMinShear2D(reporter)
        End If

    End Sub
#End Region

    ''' <summary>
    ''' Opens the progress window only when at least one 2D mesh lacks any of its three hydraulic
    ''' face datasets.
    ''' </summary>
    Public Sub EnsureHydraulicFacePropertiesPopup()
        EnsureIfPredicatePopup(Function() NeedsHydrFaceProperties().Count > 0,
               AddressOf EnsureHydraulicFaceProperties)

    End Sub

    ''' <summary>
    ''' The base file is ensured before the needed list is read. A base rebuild deletes the file, so
    ''' any face properties computed before it would be lost.
    ''' </summary>
    Public Sub EnsureHydraulicFaceProperties(Optional reporter As ProgressReporter = Nothing)
        If reporter Is Nothing Then
            reporter = ProgressReporter.None()
        End If
        Dim d2 = _geometry.D2FlowArea
        ' No 2D flow area, or one with no meshes, means nothing to compute; returning here also
        ' skips the base-file check.
        If d2 Is Nothing Then Return
        If d2.Meshes.Count = 0 Then Return
        EnsurePostProcess(reporter)

        Dim needed As List(Of Integer) = NeedsHydrFaceProperties()
        If needed.Count > 0 Then
            For Each m As Integer In needed
                reporter.ReportMessage("Processing Hydraulic Properties for " & d2.GetFeatureName(m), MessageType.Info)
                ComputePostProcessHydraulicFaceProperties(d2, m, reporter)
            Next
        End If
    End Sub

#Region "PostProcess"


    ''' <summary>
    ''' Central gate for the Popup methods: the predicate runs on the calling thread, and compute
    ''' runs only when it returns True. Headless sessions call compute directly with
    ''' ProgressReporter.None instead of SimpleComputeWindow.
    ''' </summary>
    Private Sub EnsureIfPredicatePopup(predicate As Func(Of Boolean), compute As Action(Of ProgressReporter))
        If predicate.Invoke Then
            If Not SharedData.IsHeadless Then 'If we are in headless mode, don't show the progress
                SimpleComputeWindow.Compute(compute,
                                        "Writing Post-Process file",
                                        SharedData.RasMapper,
                                        False)
            Else
                compute.Invoke(ProgressReporter.None)
            End If

        End If
    End Sub
    ''' <summary>
    ''' Decides whether the base file must be rebuilt, cheapest checks first. Steady results never
    ''' need it. A missing folder, a missing file, results newer than the file's last write, a
    ''' VERSION attribute other than POSTPROCESS_VERSION, or any exception while reading the
    ''' attribute each return True.
    ''' </summary>
    Public Function NeedsBaseFileUpdate() As Boolean

        If _result.SteadyHydraulics Then
            'If it's not unsteady then nothing to postprocess
            Return False
        End If

        If Not Directory.Exists(Path.GetDirectoryName(_filename)) Then
            Return True 'If output directory doesn't exist we need to do this
        End If

        If Not File.Exists(_filename) Then
            Return True
        End If

        ' A best available compute timestamp later than the file's last write time means the
        ' results were produced after this file was written, so every derived dataset in it is out
        ' of date.
        If (_result.GetBestAvailableComputeTimestamp > File.GetLastWriteTime(_filename)) Then
            Return True
        End If

        Try
            'VERSION check
            Dim s As String = ""
            Using r As New H5Reader(_filename)
                r.TryReadAttributeScalar("/", "VERSION", s)
            End Using
            If Not s.Trim = POSTPROCESS_VERSION Then
                Return True
            End If

        Catch ex As Exception
            Return True
        End Try
        'If we get to here then it's all good
        Return False


    End Function


    ''' <summary>
    ''' Rebuilds the base file from scratch: it deletes the file, stamps VERSION, then copies
    ''' cross-section water surface and flow, storage-area water surface and flow, and each 2D
    ''' area's water surface and face velocity. Only the water-surface copies keep local extrema. A
    ''' missing source dataset produces a warning, not a failure.
    ''' </summary>
    Private Sub CreatePostProcessBase(reporter As ProgressReporter)

        Dim outputFolder As String = IO.Path.GetDirectoryName(_filename)
        If Not Directory.Exists(outputFolder) Then
            Directory.CreateDirectory(outputFolder)
        End If

        ' Deleting first discards every derived dataset as well, so face properties and max/min
        ' outputs must be recomputed after any base rebuild. File.Delete does not throw when the
        ' file is absent.
        File.Delete(_filename)

        Dim sw As Stopwatch = Stopwatch.StartNew

        ' Writing the VERSION attribute creates the new file. The chunked copies below reopen it
        ' and append datasets.
        Using w As New H5Writer(_filename, True, False)
            w.WriteAttribute("/", "VERSION", POSTPROCESS_VERSION)
        End Using

        Dim total As Integer = 0
        If _geometry.XSInterpolationSurface.FeatureCount > 0 Then
            total += 3
        End If
        If _geometry.StorageArea.FeatureCount > 0 Then
            total += 1
        End If
        Dim d2f As RASD2FlowArea = _result.Geometry.D2FlowArea
        Dim d2fcount As Integer = d2f.FeatureCount
        total += 2 * d2fcount


        If _geometry.XSInterpolationSurface.FeatureCount > 0 Then
            ' Cross-section water surface reports into the first half of the progress range and
            ' flow into the second half, from offset 50.
            Dim newreporter As ProgressReporter = reporter.WithProgressModifier(0, 0.5F)
            reporter.ReportMessage("Writing 1D Data: Water-Surface", MessageType.Info)
            If Not PostProcessWithVerticalChunkingInternal("Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Cross Sections/Water Surface",
                                                    True, newreporter) Then
                reporter.ReportMessage("Warning: Unsteady XS Water-Surface dataset not found.", MessageType.Warning)
            End If


            newreporter = reporter.WithProgressModifier(50, 0.5F)
            reporter.ReportMessage("Writing 1D Data: Flow", MessageType.Info)
            If Not PostProcessWithVerticalChunkingInternal("Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Cross Sections/Flow",
                                                    False, newreporter) Then
                reporter.ReportMessage("Warning: Unsteady XS Flow dataset not found.", MessageType.Warning)
            End If

            ' Uncertainty output is copied without extrema and reports through the unscaled
            ' reporter.
            If _result.UncertaintyAnalysis Then
                If Not PostProcessWithVerticalChunkingInternal(RasMapperLib.Names.ResultsDatasets.Uncertainty.CrossSections, False, reporter) Then
                    reporter.ReportMessage("Warning: Uncertainty Analysis XS dataset not found.", MessageType.Warning)
                End If


            End If

        End If

        ' Storage-area copies ignore the return value, so a missing dataset is skipped without a
        ' warning.
        If _geometry.StorageArea.FeatureCount > 0 Then
            reporter.ReportMessage("Writing SA Data: Water-Surface", MessageType.Info)
            PostProcessWithVerticalChunkingInternal("Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Storage Areas/Water Surface",
                                                    True, reporter)
            reporter.ReportMessage("Writing SA Data: Inflow", MessageType.Info)
            PostProcessWithVerticalChunkingInternal("Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Storage Areas/Flow",
                                                    False, reporter)
        End If

        For ix As Integer = 0 To d2fcount - 1
            ' Each 2D area gets an equal share of the range, split into two halves. With 2 areas,
            ' area 0 uses offsets 0 and 25 and area 1 uses offsets 50 and 75, each with scale
            ' 0.25.
            Dim newreporter As ProgressReporter = reporter.WithProgressModifier(CInt(100 * ix / d2fcount), 0.5F / d2fcount)

            reporter.ReportMessage("Writing 2D Data: Water-Surface", MessageType.Info)
            If Not PostProcessWithVerticalChunkingInternal(RasMapperLib.Names.ResultsDatasets.Unsteady.TimeSeriesOutput.FlowAreas.WaterSurface(d2f.GetFeatureName(ix)),
                                                        True, newreporter) Then
                reporter.ReportMessage("Warning: 2D Water-Surface dataset not found.", MessageType.Warning)
            End If

            newreporter = reporter.WithProgressModifier(CInt(100 * ix / d2fcount + 50.0F / d2fcount), 0.5F / d2fcount)

            reporter.ReportMessage("Writing 2D Data: Velocity", MessageType.Info)
            If Not PostProcessWithVerticalChunkingInternal(RasMapperLib.Names.ResultsDatasets.Unsteady.TimeSeriesOutput.FlowAreas.FaceVelocity(
                                                               d2f.GetFeatureName(ix)),
                                                        False, newreporter) Then
                reporter.ReportMessage("Warning: 2D Face-Velocity dataset not found.", MessageType.Warning)
            End If
        Next

        sw.Stop()
        SharedData.ReportMessage("Creating Post Process completed [" & Format(sw.ElapsedMilliseconds, "") & " ms]", True, False)

    End Sub

#Region "Hydraulic FaceProperties"

    ''' <summary>
    ''' Lists the 2D mesh indices missing any of HydraulicArea, HydraulicDepth or HydraulicRadius.
    ''' Without a post file, every index from 0 to FeatureCount - 1 is returned. Otherwise a mesh
    ''' with area and depth present but radius absent is still listed.
    ''' </summary>
    Private Function NeedsHydrFaceProperties() As List(Of Integer)
        Dim result As New List(Of Integer)
        Dim d2 = _geometry.D2FlowArea
        If d2 Is Nothing Then Return result
        If d2.FeatureCount = 0 Then Return result

        If Not File.Exists(_filename) Then
            result = Enumerable.Range(0, d2.FeatureCount).ToList
        Else

            Using r As New H5Reader(_filename)
                For m As Integer = 0 To d2.Meshes.Count - 1
                    Dim mesh As MeshFV2D = d2.Meshes(m)
                    Dim area As String = Names.PostProcessDatasets.Profile.FlowAreas.HydraulicArea(
                                                                           d2.GetFeatureName(m))
                    Dim depth As String = Names.PostProcessDatasets.Profile.FlowAreas.HydraulicDepth(
                                                                           d2.GetFeatureName(m))
                    Dim rad As String = Names.PostProcessDatasets.Profile.FlowAreas.HydraulicRadius(
                                                                           d2.GetFeatureName(m))

                    If Not (r.ExistsAsDataset(area) AndAlso r.ExistsAsDataset(depth) AndAlso r.ExistsAsDataset(rad)) Then
                        result.Add(m)
                    End If
                Next

            End Using

        End If

        Return result

    End Function
    ''' <summary>
    ''' Recomputes the three per-face hydraulic datasets for one mesh, one row per profile. Each
    ''' step reads the mesh water-surface row and resolves each face's water surface. From the face
    ''' area and perimeter tables it derives area, hydraulic depth as area / top width, and
    ''' hydraulic radius as area / wetted perimeter.
    ''' </summary>
    Private Sub ComputePostProcessHydraulicFaceProperties(d2f As RASD2FlowArea, meshIdx As Integer, reporter As ProgressReporter)
        Dim mesh As MeshFV2D = d2f.Meshes(meshIdx)
        Dim meshName = d2f.GetFeatureName(meshIdx)

        Dim areaName As String = Names.PostProcessDatasets.Profile.FlowAreas.HydraulicArea(meshName)
        Dim depthName As String = Names.PostProcessDatasets.Profile.FlowAreas.HydraulicDepth(meshName)
        Dim radName As String = Names.PostProcessDatasets.Profile.FlowAreas.HydraulicRadius(meshName)

        ' ComputeMaxMinDVorSq and ComputeMaxMinShear2D later read these datasets by profile index,
        ' so each row here must match the results row with the same index.
        Dim steps As Integer = _result.ProfileCount

        'Chunking
        Dim chunkSteps As Integer = H5Reader.RowChunkSize(steps, mesh.FaceCount, 4 * 1024 * 1024, 4)

        ' Existing datasets are deleted and recreated empty, because AddRows below appends and
        ' would otherwise extend old rows.
        Using writer As New H5Writer(_filename, True, False)
            If writer.ExistsAsDataset(areaName) Then
                writer.Delete(areaName)
            End If
            If writer.ExistsAsDataset(depthName) Then
                writer.Delete(depthName)
            End If
            If writer.ExistsAsDataset(radName) Then
                writer.Delete(radName)
            End If
            writer.Create2dExtendibleDataset(areaName, GetType(Single), chunkSteps, mesh.FaceCount)
            writer.Create2dExtendibleDataset(depthName, GetType(Single), chunkSteps, mesh.FaceCount)
            writer.Create2dExtendibleDataset(radName, GetType(Single), chunkSteps, mesh.FaceCount)

            Dim faceAreas As List(Of Point2DCollection) = d2f.ReadFaceAreaTables(meshName, Nothing)
            Dim facePerims As List(Of Point2DCollection) = d2f.ReadFacePerimeterTables(meshName, Nothing)

            ' Single-row buffers of 1 x FaceCount are reused for every step and appended with
            ' AddRows, so memory holds one step per dataset.
            Dim atable(0, mesh.FaceCount - 1) As Single
            Dim htable(0, mesh.FaceCount - 1) As Single
            Dim rhtable(0, mesh.FaceCount - 1) As Single
            ' Face lengths depend only on geometry, so they are computed once, outside the time
            ' loop.
            Dim faceLengths(mesh.FaceCount - 1) As Single

            For f As Integer = 0 To mesh.FaceCount - 1
                faceLengths(f) = CSng(mesh.PointsOnFace(f).ComputeLength)
            Next

            ' Water-surface rows come from the results file, not from the post file.
            Dim r As New H5RowCache(Of Single)(_resName)
            Dim wsDataset As String = Names.ResultsDatasets.Unsteady.TimeSeriesOutput.FlowAreas.WaterSurface(
                                                                meshName)
            For i As Integer = 0 To steps - 1

                Dim lp = i
                Dim wsRow() As Single = r.EnsureGetRow(wsDataset, lp)
                ' Each iteration writes only column f of the shared buffers, so every face fills
                ' its own entries.
                Utility.Parallel.SmartFor(mesh.FaceCount,
                                  Sub(start, finish)
                                      For f As Integer = start To finish
                                          Dim fv As FaceValues = mesh.ComputeFaceWaterSurfaces(f, wsRow)
                                          If fv.IsHydraulicallyConnected Then
                                              Dim ws As Single = fv.ValueA
                                              Dim atable_vtable As Point2DCollection = faceAreas(f)
                                              Dim perimetertable As Point2DCollection = facePerims(f)
                                              Dim area As Single
                                              Dim topWidth As Single
                                              mesh.ComputeFaceAreaAndTopWidth(ws,
                                                                              faceLengths(f),
                                                                              atable_vtable,
                                                                              area,
                                                                              topWidth)

                                              Dim pr As Single = mesh.ComputeFacePerimeter(ws,
                                                                                           perimetertable)
                                              atable(0, f) = area
                                              ' Worked example: area 12 and top width 4 give a
                                              ' hydraulic depth of 3; a wetted perimeter of 8
                                              ' gives a hydraulic radius of 1.5.
                                              htable(0, f) = area / topWidth
                                              rhtable(0, f) = area / pr
                                          Else
                                              ' Disconnected faces are set to 0 explicitly,
                                              ' because the reused buffers would otherwise carry
                                              ' the previous step's values.
                                              atable(0, f) = 0
                                              htable(0, f) = 0
                                              rhtable(0, f) = 0
                                          End If
                                      Next
                                  End Sub,
                                  4000)
                writer.AddRows(areaName, atable, Integer.MinValue)
                writer.AddRows(depthName, htable, Integer.MinValue)
                writer.AddRows(radName, rhtable, Integer.MinValue)
                ' Progress is per step. With 8 steps, i = 2 reports CInt(37.5) = 38, because CInt
                ' rounds halves to even.
                reporter.ReportProgress(CInt(100 * (i + 1) / steps))
            Next
        End Using
    End Sub

    ''' <summary>
    ''' True when anything the DV or DV-squared passes would produce is missing: the base file, the
    ''' 1D cross-section pair, 2D hydraulic face properties, or any mesh's 2D max/min pair.
    ''' </summary>
    Private Function NeedsMaxMinDVorDVSq(isDV As Boolean) As Boolean
        If NeedsBaseFileUpdate() Then Return True

        If NeedsMaxMinDVorDVSq1D(isDV) Then Return True
        If NeedsHydrFaceProperties().Count > 0 Then Return True
        If NeedsMaxMinDVorDVSq2D(isDV).Count > 0 Then Return True

        Return False
    End Function

    ''' <summary>
    ''' Rebuilds the base first, because the Needs check below opens the post file and a later base
    ''' rebuild would delete this pass's output.
    ''' </summary>
    Private Sub EnsureMaxMinDVorDVSq1D(isDV As Boolean, reporter As ProgressReporter)
        If NeedsBaseFileUpdate() Then
            CreatePostProcessBase(reporter)
        End If

        If NeedsMaxMinDVorDVSq1D(isDV) Then
            ComputePostProcessMaxMinDVorDVSq1D(isDV, reporter)
        End If
    End Sub
    ''' <summary>
    ''' Returns False whenever there are no cross sections, even if the base file is stale.
    ''' Otherwise it returns True if the base is stale or if either the max or the min dataset is
    ''' absent.
    ''' </summary>
    Private Function NeedsMaxMinDVorDVSq1D(isDV As Boolean) As Boolean

        Dim xs As RASXS = _geometry.XS
        If xs Is Nothing Then Return False
        If xs.FeatureCount = 0 Then Return False
        If NeedsBaseFileUpdate() Then Return True

        Using reader As New H5Reader(_filename)
            Dim ds As String = ""
            Dim dsmin As String = ""
            If isDV Then
                ds = Names.PostProcessDatasets.Profile.CrossSections.MaxDV
                dsmin = Names.PostProcessDatasets.Profile.CrossSections.MinDV
            Else
                ds = Names.PostProcessDatasets.Profile.CrossSections.MaxDVSq
                dsmin = Names.PostProcessDatasets.Profile.CrossSections.MinDVSq
            End If

            'Can't use the generic ds name because there will be a lot of different datasets
            If reader.ExistsAsDataset(ds) AndAlso reader.ExistsAsDataset(dsmin) Then
                Return False
            Else
                Return True
            End If
        End Using

    End Function

    ''' <summary>
    ''' Reduces the cross-section water surface and flow series to a per-subsection max and min of
    ''' D*V (isDV True) or D*V^2. For each step and cross section, FlowDistribution turns the water
    ''' surface into interpolation data and spreads the flow over subsections. Running extremes are
    ''' kept per cross section, then packed into rectangular nRecords x maxSubsections datasets.
    ''' </summary>
    Private Sub ComputePostProcessMaxMinDVorDVSq1D(isDV As Boolean, reporter As ProgressReporter)

        Dim text As String = ""

        If isDV Then text = "Max/Min D*V" Else text = "Max/Min D*V^2"


        reporter.ReportMessage("Processing " & text & " for 1D areas", MessageType.Info)

        Dim xs As RASXS = _result.Geometry.XS
        Dim xsInterp As RASXSInterpolationSurface = _result.Geometry.XSInterpolationSurface

        Dim qDataset = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Cross Sections/Flow"
        Dim wsDataset = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Cross Sections/Water Surface"

        ' FlowDistribution supplies per-cross-section subsection data; j indexes both it and the
        ' columns of the result rows.
        Dim fdd As FlowDistributionData = _result.FlowDistribution

        Dim datasetName As String = ""
        Dim datasetNameMin As String = ""

        Dim nRecords As Integer = xs.FeatureCount
        If nRecords = 0 Then Return

        ' Jagged, one array per cross section, because subsection counts can differ; each inner
        ' array is allocated on the first step that reaches its cross section.
        Dim maxDVByProfile(nRecords - 1)() As Single
        Dim minDVByProfile(nRecords - 1)() As Single

        Dim cache As New H5RowCache(Of Single)(_resName)
        Dim steps As Integer = _result.ProfileNames.Count

        For i As Integer = 0 To steps - 1

            Dim wsRow() As Single = cache.EnsureGetRow(wsDataset, i)
            Dim qRow() As Single = cache.EnsureGetRow(qDataset, i)

            For j As Integer = 0 To nRecords - 1
                Dim wsInterp As FlowDistributionData.WSInterpData = fdd.ComputeWSInterpData(j, wsRow(j))

                Dim velocities() As Single = Nothing
                If isDV Then
                    velocities = fdd.ComputeDVAlongSubsections(j, wsInterp, qRow(j))
                Else
                    velocities = fdd.ComputeDVSqAlongSubsections(j, wsInterp, qRow(j))

                End If

                ' Max starts at 0 from the default Single array, so it records only values above
                ' 0. Min starts at Single.MaxValue, so the first value always replaces it.
                If maxDVByProfile(j) Is Nothing Then maxDVByProfile(j) = New Single(velocities.Count - 1) {}
                If minDVByProfile(j) Is Nothing Then
                    minDVByProfile(j) = New Single(velocities.Count - 1) {}
                    For kh As Integer = 0 To velocities.Count - 1
                        minDVByProfile(j)(kh) = Single.MaxValue
                    Next
                End If

                ' k indexes subsections. The arrays are sized from the first step's result, so
                ' later steps are expected to return the same count.
                For k As Integer = 0 To velocities.Count - 1
                    Dim v As Single = velocities(k)
                    If v > maxDVByProfile(j)(k) Then
                        maxDVByProfile(j)(k) = v
                    End If

                    If v < minDVByProfile(j)(k) Then
                        minDVByProfile(j)(k) = v
                    End If
                Next
            Next
            reporter.ReportProgress(CInt(100 * (i + 1) / steps))
        Next

        datasetName = ""
        datasetNameMin = ""
        If isDV Then
            datasetName = Names.PostProcessDatasets.Profile.CrossSections.MaxDV
            datasetNameMin = Names.PostProcessDatasets.Profile.CrossSections.MinDV
        Else
            datasetName = Names.PostProcessDatasets.Profile.CrossSections.MaxDVSq
            datasetNameMin = Names.PostProcessDatasets.Profile.CrossSections.MinDVSq

        End If

        'Now put it in the array format
        Dim maxCountSub As Integer = maxDVByProfile.Max(Function(arr) arr.Count)

        ' Packing example: if cross section 0 has 3 subsections and cross section 1 has 5, both
        ' arrays are 2 x 5 and row 0, columns 3 and 4, stay 0.
        Dim maxAry(nRecords - 1, maxCountSub - 1) As Single
        Dim minAry(nRecords - 1, maxCountSub - 1) As Single

        For j As Integer = 0 To maxDVByProfile.Count - 1
            Dim arr() As Single = maxDVByProfile(j)
            Dim arrmin() As Single = minDVByProfile(j)

            For k As Integer = 0 To arr.Count - 1
                maxAry(j, k) = arr(k)
                ' An entry still at Single.MaxValue was never updated, so it keeps the array
                ' default of 0 instead of being written as MaxValue.
                If arrmin(k) <> Single.MaxValue Then minAry(j, k) = arrmin(k)

            Next

        Next
        ' Any existing pair is deleted before WriteArray, so a rerun replaces it.
        Using writer As New H5Writer(_filename, True, False)
            If writer.ExistsAsDataset(datasetName) Then
                writer.Delete(datasetName)
            End If
            If writer.ExistsAsDataset(datasetNameMin) Then
                writer.Delete(datasetNameMin)
            End If
            writer.WriteArray(datasetName, maxAry)
            writer.WriteArray(datasetNameMin, minAry)

        End Using


        Return
    End Sub

    ''' <summary>
    ''' Ensures the hydraulic face properties first, because ComputeMaxMinDVorSq reads
    ''' HydraulicDepth from the post file and throws if it is missing. It then lists the meshes
    ''' lacking either the max or the min dataset and computes each one.
    ''' </summary>
    Private Sub EnsureMaxMinDVorDVSq2D(doDV As Boolean, reporter As ProgressReporter)
        Dim d2fa As RASD2FlowArea = _geometry.D2FlowArea
        If d2fa Is Nothing Then Return
        If d2fa.Meshes.Count = 0 Then Return

        EnsureHydraulicFaceProperties(reporter)

        ' Repeats NeedsMaxMinDVorDVSq2D's check, but only after the face properties are in place.
        Dim needed_DVorDVSq As New List(Of Integer)

        Using r As New H5Reader(_filename)
            For m As Integer = 0 To d2fa.Meshes.Count - 1
                Dim mesh As MeshFV2D = d2fa.Mesh(m)
                Dim name As String = d2fa.GetFeatureName(m)

                Dim maxDVds As String = ""
                Dim minDVds As String = ""
                If doDV Then
                    maxDVds = Names.PostProcessDatasets.Profile.FlowAreas.MaxDV(name)
                    minDVds = Names.PostProcessDatasets.Profile.FlowAreas.MinDV(name)
                Else
                    maxDVds = Names.PostProcessDatasets.Profile.FlowAreas.MaxDVSq(name)
                    minDVds = Names.PostProcessDatasets.Profile.FlowAreas.MinDVSq(name)
                End If

                If r.ExistsAsDataset(maxDVds) = False OrElse r.ExistsAsDataset(minDVds) = False Then
                    needed_DVorDVSq.Add(m)
                End If
            Next
        End Using


        Dim labelStr As String = ""
        ' The label names only the max, though both the max and the min dataset are written.
        If doDV = True Then labelStr = "Max DV"
        If doDV = False Then labelStr = "Max DV-Squared"

        For Each mi As Integer In needed_DVorDVSq
            reporter.ReportMessage("Processing " & labelStr & " for " & d2fa.GetFeatureName(mi), MessageType.Info)
            ComputeMaxMinDVorSq(d2fa, mi, doDV, reporter) 'Do a set
        Next

    End Sub
    ''' <summary>
    ''' Lists the 2D meshes missing the max or the min dataset for the chosen quantity; a mesh that
    ''' has only one of the pair is listed.
    ''' </summary>
    Private Function NeedsMaxMinDVorDVSq2D(doDV As Boolean) As List(Of Integer)
        Dim result As New List(Of Integer)

        Dim d2 = _geometry.D2FlowArea
        If d2 Is Nothing Then Return result
        If d2.Meshes.Count = 0 Then Return result

        Using r As New H5Reader(_filename)
            For m As Integer = 0 To d2.Meshes.Count - 1
                Dim mesh As MeshFV2D = d2.Meshes(m)
                Dim name As String = d2.GetFeatureName(m)

                Dim maxDVds As String = ""
                Dim minDVds As String = ""
                If doDV Then
                    maxDVds = Names.PostProcessDatasets.Profile.FlowAreas.MaxDV(name)
                    minDVds = Names.PostProcessDatasets.Profile.FlowAreas.MinDV(name)
                Else
                    maxDVds = Names.PostProcessDatasets.Profile.FlowAreas.MaxDVSq(name)
                    minDVds = Names.PostProcessDatasets.Profile.FlowAreas.MinDVSq(name)
                End If

                If r.ExistsAsDataset(maxDVds) = False OrElse r.ExistsAsDataset(minDVds) = False Then
                    result.Add(m)
                End If
            Next
        End Using
        Return result
    End Function


    ''' <summary>
    ''' Computes each face's max and min of |V|*D or |V|^2*D across all profiles for one mesh. Each
    ''' step reads face velocities and water surfaces from the results file and hydraulic depth from
    ''' the post file. It resolves face water surfaces, fits facepoint velocities by least squares,
    ''' and uses the mean of the two end facepoint velocities on each hydraulically connected face.
    ''' </summary>
    Private Sub ComputeMaxMinDVorSq(d2f As RASD2FlowArea, meshIdx As Integer, doDV As Boolean, reporter As ProgressReporter)
        Dim mesh As MeshFV2D = d2f.Meshes(meshIdx)
        Dim meshName = d2f.GetFeatureName(meshIdx)
        ' Called once before the loop, because every step below uses the mesh's velocity
        ' computations.
        mesh.EnsureVelocityComputesReady()

        Dim vds As String = Names.ResultsDatasets.Unsteady.TimeSeriesOutput.FlowAreas.FaceVelocity(meshName)

        Dim wsds As String = Names.ResultsDatasets.Unsteady.TimeSeriesOutput.FlowAreas.WaterSurface(meshName)
        Dim dpds As String = Names.PostProcessDatasets.Profile.FlowAreas.HydraulicDepth(meshName)

        ' Checked up front so the loop does not fail partway through; EnsureMaxMinDVorDVSq2D meets
        ' this precondition by calling EnsureHydraulicFaceProperties.
        Using r As New H5Reader(_filename)
            If r.ExistsAsDataset(dpds) = False Then
                Throw New Exception("Post-process file doesn't have the required datasets: Needs Hydraulic Depth")
            End If
        End Using

        'Initialize the maxs and mins
        Dim maxDVSq(0, mesh.FaceCount - 1) As Single 'Dims are time and face
        Dim minDVSq(0, mesh.FaceCount - 1) As Single 'Dims are time and face
        ' Min starts at Single.MaxValue and max starts at 0; faces never connected are reset to 0
        ' after the loop.
        For f As Integer = 0 To mesh.FaceCount - 1
            minDVSq(0, f) = Single.MaxValue
        Next

        Dim rr As New H5RowCache(Of Single)(_resName)
        ' A second cache, on the post file, because hydraulic depth is stored there and not in the
        ' results file.
        Dim rrPostProcess As New H5RowCache(Of Single)(_filename)
        Dim steps As Integer = _result.ProfileCount

        For j As Integer = 0 To steps - 1

            Dim lp = j
            Dim velocitiesRow() As Single = rr.EnsureGetRow(vds, lp)
            Dim wsRow() As Single = rr.EnsureGetRow(wsds, lp)
            Dim dpRow() As Single = rrPostProcess.EnsureGetRow(dpds, lp)

            ' fvs is filled in its own parallel pass first, because the least-squares solver takes
            ' the water surfaces of all faces at once.
            Dim fvs() As FaceValues = New FaceValues(mesh.FaceCount - 1) {}
            Utility.Parallel.SmartFor(mesh.FaceCount,
                              Sub(start, finish)
                                  For f As Integer = start To finish
                                      fvs(f) = mesh.ComputeFaceWaterSurfaces(f, wsRow)
                                  Next
                              End Sub,
                              100)
            Dim facept As FacePointVels() = mesh.ComputeSlopingFacepointVelocities_LeastSquares(velocitiesRow, fvs)

            Utility.Parallel.SmartFor(mesh.FaceCount,
                              Sub(start, finish)
                                  For f As Integer = start To finish
                                      Dim fcv As FaceValues = fvs(f)
                                      If fcv.IsHydraulicallyConnected Then
                                          Dim face As Face = mesh.Faces(f)
                                          Dim cellA As Cell = mesh.Cell(face.cellA)
                                          Dim fpA As FacePoint = mesh.FacePoints(face.fpA)
                                          Dim fpB As FacePoint = mesh.FacePoints(face.fpB)
                                          ' A facepoint holds one velocity per adjoining face;
                                          ' IndexOf finds this face's slot at each end point.
                                          Dim vA As Vector2D = facept(face.fpA).Velocity(fpA.Faces.IndexOf(f))
                                          Dim vB As Vector2D = facept(face.fpB).Velocity(fpB.Faces.IndexOf(f))
                                          ' Worked example: vA = (1, 2) and vB = (3, 2) average to
                                          ' (2, 2), magnitude about 2.83. With depth 1.5, D*V is
                                          ' about 4.24 and D*V^2 is 8 * 1.5 = 12.
                                          Dim v As New Vector2D((vA.X + vB.X) / 2, (vA.Y + vB.Y) / 2)
                                          Dim dp As Single = dpRow(f)
                                          Dim vAmag As Single = v.Magnitude
                                          Dim val As Single
                                          If doDV = True Then
                                              val = vAmag * dp
                                          Else
                                              val = vAmag * vAmag * dp
                                          End If
                                          ' Each iteration updates only index f, so parallel
                                          ' workers touch separate entries.
                                          If val > maxDVSq(0, f) Then
                                              maxDVSq(0, f) = val
                                          End If
                                          If val < minDVSq(0, f) Then
                                              minDVSq(0, f) = val
                                          End If
                                      End If
                                  Next
                              End Sub,
                              4000)
            reporter.ReportProgress(CInt((100 * (j + 1) / steps)))
        Next
        ' Faces that were never connected in any step still hold Single.MaxValue and are stored as
        ' 0.
        For f As Integer = 0 To mesh.FaceCount - 1
            If minDVSq(0, f) = Single.MaxValue Then minDVSq(0, f) = 0.0F
        Next

        Dim maxDVDsName As String = ""
        Dim minDVDsName As String = ""
        If doDV = True Then
            maxDVDsName = Names.PostProcessDatasets.Profile.FlowAreas.MaxDV(meshName)
            minDVDsName = Names.PostProcessDatasets.Profile.FlowAreas.MinDV(meshName)
        Else
            maxDVDsName = Names.PostProcessDatasets.Profile.FlowAreas.MaxDVSq(meshName)
            minDVDsName = Names.PostProcessDatasets.Profile.FlowAreas.MinDVSq(meshName)
        End If
        ' Written as 1 x FaceCount arrays, replacing any earlier pair.
        Using wr As New H5Writer(_filename, True, False)
            If wr.ExistsAsDataset(maxDVDsName) Then
                wr.Delete(maxDVDsName)
            End If
            If wr.ExistsAsDataset(minDVDsName) Then
                wr.Delete(minDVDsName)
            End If
            wr.WriteArray(maxDVDsName, maxDVSq)
            wr.WriteArray(minDVDsName, minDVSq)

        End Using
    End Sub

    ''' <summary>
    ''' True when the base file, the 1D shear pair, or any mesh's 2D shear pair or hydraulic face
    ''' properties is missing.
    ''' </summary>
    Private Function NeedsMaxMinShear() As Boolean
        If NeedsBaseFileUpdate() Then Return True

        If NeedsMaxShear1D() Then Return True
        If NeedsMaxMinShear2D().Count > 0 Then Return True

        Return False


    End Function
#Region "Shear"
    ''' <summary>
    ''' Base file first, since the Needs check below opens the post file and a later rebuild would
    ''' delete this pass's output.
    ''' </summary>
    Private Sub EnsureMaxShear1D(reporter As ProgressReporter)
        If NeedsBaseFileUpdate() Then
            'Ensure Computation of the base data needed for this step 
            CreatePostProcessBase(reporter)

        End If

        If NeedsMaxShear1D() Then
            reporter.ReportMessage("Processing Max/Min Shear for 1D areas", MessageType.Info)
            ComputeMaxMinShear1D(reporter)
        End If

        Return

    End Sub

    ''' <summary>
    ''' Same rules as NeedsMaxMinDVorDVSq1D, applied to the MaxShear and MinShear cross-section
    ''' datasets.
    ''' </summary>
    Private Function NeedsMaxShear1D() As Boolean

        Dim xs As RASXS = _geometry.XS
        If xs Is Nothing Then Return False
        If xs.FeatureCount = 0 Then Return False
        If NeedsBaseFileUpdate() Then Return True

        Using reader As New H5Reader(_filename)
            Dim ds As String = Names.PostProcessDatasets.Profile.CrossSections.MaxShear
            Dim dsmin As String = Names.PostProcessDatasets.Profile.CrossSections.MinShear
            'Can't use the generic ds name because there will be a lot of different datasets
            If reader.ExistsAsDataset(ds) AndAlso reader.ExistsAsDataset(dsmin) Then
                Return False
            Else
                Return True
            End If
        End Using

    End Function

    ''' <summary>
    ''' Same per-cross-section max/min reduction as the D*V pass, applied to the values
    ''' ComputeShearAlongSubsections returns for each subsection. MaxShear and MinShear are written
    ''' with the same zero padding and MaxValue handling.
    ''' </summary>
    Private Sub ComputeMaxMinShear1D(reporter As ProgressReporter)

        Dim xs As RASXS = _result.Geometry.XS
        Dim xsInterp As RASXSInterpolationSurface = _result.Geometry.XSInterpolationSurface

        Dim qDataset = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Cross Sections/Flow"
        Dim wsDataset = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Cross Sections/Water Surface"

        Dim fdd As FlowDistributionData = _result.FlowDistribution

        Dim nRecords As Integer = xs.FeatureCount
        If nRecords = 0 Then Return

        Dim maxShearByProfile(nRecords - 1)() As Single
        Dim minShearByProfile(nRecords - 1)() As Single

        Dim cache As New H5RowCache(Of Single)(_resName)
        Dim steps As Integer = _result.ProfileCount

        For i As Integer = 0 To steps - 1


            Dim wsRow() As Single = cache.EnsureGetRow(wsDataset, i)
            Dim qRow() As Single = cache.EnsureGetRow(qDataset, i)

            For j As Integer = 0 To nRecords - 1
                Dim wsInterp As FlowDistributionData.WSInterpData = fdd.ComputeWSInterpData(j, wsRow(j))


                Dim shears() As Single = fdd.ComputeShearAlongSubsections(j, wsInterp, qRow(j) * qRow(j))

                If maxShearByProfile(j) Is Nothing Then maxShearByProfile(j) = New Single(shears.Count - 1) {}
                If minShearByProfile(j) Is Nothing Then
                    minShearByProfile(j) = New Single(shears.Count - 1) {}
                    For kh As Integer = 0 To shears.Count - 1
                        minShearByProfile(j)(kh) = Single.MaxValue
                    Next
                End If

                For k As Integer = 0 To shears.Count - 1
                    Dim v As Single = shears(k)
                    If v > maxShearByProfile(j)(k) Then
                        maxShearByProfile(j)(k) = v
                    End If

                    If v < minShearByProfile(j)(k) Then
                        minShearByProfile(j)(k) = v
                    End If
                Next
            Next
            reporter.ReportProgress(CInt(100 * (i + 1) / steps))
        Next

        Dim maxShearDs As String = Names.PostProcessDatasets.Profile.CrossSections.MaxShear
        Dim minShearDs As String = Names.PostProcessDatasets.Profile.CrossSections.MinShear

        'Now put it in the array format
        Dim maxCountSub As Integer = maxShearByProfile.Max(Function(arr) arr.Count)

        Dim maxAry(nRecords - 1, maxCountSub - 1) As Single
        Dim minAry(nRecords - 1, maxCountSub - 1) As Single

        For j As Integer = 0 To maxShearByProfile.Count - 1
            Dim arr() As Single = maxShearByProfile(j)
            Dim arrmin() As Single = minShearByProfile(j)

            For k As Integer = 0 To arr.Count - 1
                maxAry(j, k) = arr(k)
                If arrmin(k) <> Single.MaxValue Then minAry(j, k) = arrmin(k)

            Next
        Next
        Using wr As New H5Writer(_filename, True, False)
            If wr.ExistsAsDataset(maxShearDs) Then
                wr.Delete(maxShearDs)
            End If
            If wr.ExistsAsDataset(minShearDs) Then
                wr.Delete(minShearDs)
            End If
            wr.WriteArray(maxShearDs, maxAry)
            wr.WriteArray(minShearDs, minAry)

        End Using

        Return
    End Sub
    ''' <summary>
    ''' If any mesh lacks hydraulic face properties, every mesh index is returned, since 2D shear
    ''' needs HydraulicRadius. Otherwise only meshes lacking the max or the min shear dataset are
    ''' listed.
    ''' </summary>
    Private Function NeedsMaxMinShear2D() As List(Of Integer)
        Dim result As New List(Of Integer)

        Dim d2 = _geometry.D2FlowArea
        If d2 Is Nothing Then Return result
        If d2.Meshes.Count = 0 Then Return result


        If NeedsHydrFaceProperties().Count > 0 Then
            Return Enumerable.Range(0, d2.MeshCount).ToList
        End If

        Using r As New H5Reader(_filename)
            For m As Integer = 0 To d2.Meshes.Count - 1
                Dim mesh As MeshFV2D = d2.Meshes(m)
                Dim name As String = d2.GetFeatureName(m)

                Dim maxShearDs As String = Names.PostProcessDatasets.Profile.FlowAreas.MaxShear(name)
                Dim minShearDs As String = Names.PostProcessDatasets.Profile.FlowAreas.MinShear(name)

                If r.ExistsAsDataset(maxShearDs) = False OrElse r.ExistsAsDataset(minShearDs) = False Then
                    result.Add(m)
                End If
            Next
        End Using

        Return result

    End Function


    ''' <summary>
    ''' Face properties are ensured before the list is built, so NeedsMaxMinShear2D reads a file
    ''' that already has HydraulicRadius and returns only meshes missing shear output.
    ''' </summary>
    Private Sub EnsureMaxMinShear2D(reporter As ProgressReporter)

        Dim d2fa As RASD2FlowArea = _geometry.D2FlowArea
        If d2fa Is Nothing Then Return
        If d2fa.Meshes.Count = 0 Then Return

        EnsureHydraulicFaceProperties(reporter)

        Dim needed_Shear2D As List(Of Integer) = NeedsMaxMinShear2D()

        For Each mi As Integer In needed_Shear2D
            reporter.ReportMessage("Processing Max/Min Shear for " & d2fa.GetFeatureName(mi), MessageType.Info)
            ComputeMaxMinShear2D(d2fa, mi, reporter) 'Do a set
        Next

    End Sub

    ''' <summary>
    ''' Computes each face's max and min shear magnitude for one mesh across all profiles. Each step
    ''' derives sloping face factors from the water surfaces, least-squares facepoint velocities and
    ''' face velocities. Face shear vectors then come from those velocities, the face roughness
    ''' values and the post file's hydraulic radius row; only magnitudes are compared.
    ''' </summary>
    Private Sub ComputeMaxMinShear2D(d2f As RASD2FlowArea, meshIdx As Integer, reporter As ProgressReporter)


        Dim mesh As MeshFV2D = d2f.Mesh(meshIdx)
        Dim meshName = d2f.GetFeatureName(meshIdx)

        mesh.EnsureVelocityComputesReady()

        Dim vds As String = Names.ResultsDatasets.Unsteady.TimeSeriesOutput.FlowAreas.FaceVelocity(meshName)
        Dim wsds As String = Names.ResultsDatasets.Unsteady.TimeSeriesOutput.FlowAreas.WaterSurface(meshName)


        Dim hrds As String = Names.PostProcessDatasets.Profile.FlowAreas.HydraulicRadius(meshName)


        ' Fails fast if HydraulicRadius is missing; EnsureMaxMinShear2D creates it beforehand.
        Using r As New H5Reader(_filename)
            If r.ExistsAsDataset(hrds) = False Then
                Throw New Exception("Post-process file doesn't have the required datasets: Needs Hydraulic Radius")
            End If
        End Using

        Dim maxShear(0, mesh.FaceCount - 1) As Single 'Dims are time and face
        Dim minShear(0, mesh.FaceCount - 1) As Single 'Dims are time and face
        For f As Integer = 0 To mesh.FaceCount - 1
            minShear(0, f) = Single.MaxValue
        Next

        Dim rr As New H5RowCache(Of Single)(_resName)
        Dim rrPostProcess As New H5RowCache(Of Single)(_filename)
        Dim steps As Integer = _result.ProfileCount
        ' Roughness depends only on the mesh, so it is read once and reused at every step.
        Dim roughness() As Single = d2f.ReadFaceMannValues(meshName, Nothing)
        For i As Integer = 0 To steps - 1


            Dim velocitiesRow() As Single = rr.EnsureGetRow(vds, i)
            Dim wsRow() As Single = rr.EnsureGetRow(wsds, i)
            Dim hrRow() As Single = rrPostProcess.EnsureGetRow(hrds, i)

            Dim faceFactors As FaceValues() = SlopingFactors.ComputeSlopingWSFaceFactors(mesh, wsRow)
            Dim facept As FacePointVels() = mesh.ComputeSlopingFacepointVelocities_LeastSquares(velocitiesRow, faceFactors)
            Dim facept_vel As Vector2D() = mesh.ComputeFaceTrueVelocities(faceFactors, facept, Nothing)


            Dim shears() As Single = mesh.ComputeFaceTrueShear(facept_vel, roughness, hrRow, Nothing).Select(Function(vec) vec.Magnitude).ToArray

            ' Unlike the depth-velocity pass, every face is compared at every step, with no
            ' connectivity test.
            Utility.Parallel.SmartFor(mesh.FaceCount,
                              Sub(start, finish)
                                  For f As Integer = start To finish
                                      Dim val As Single = shears(f)
                                      If val > maxShear(0, f) Then
                                          maxShear(0, f) = val
                                      End If
                                      If val < minShear(0, f) Then
                                          minShear(0, f) = val
                                      End If
                                  Next
                              End Sub,
                              4000)
            reporter.ReportProgress(CInt(100 * (i + 1) / steps))
        Next


        Dim maxShearDs As String = Names.PostProcessDatasets.Profile.FlowAreas.MaxShear(meshName)
        Dim minShearDs As String = Names.PostProcessDatasets.Profile.FlowAreas.MinShear(meshName)


        Using wr As New H5Writer(_filename, True, False)
            If wr.ExistsAsDataset(maxShearDs) Then
                wr.Delete(maxShearDs)
            End If
            If wr.ExistsAsDataset(minShearDs) Then
                wr.Delete(minShearDs)
            End If

            wr.WriteArray(maxShearDs, maxShear)
            wr.WriteArray(minShearDs, minShear)

        End Using

    End Sub

#End Region

#End Region

    ''' <summary>
    ''' Builds a post file for another results file, placed beside it, only when that file does not
    ''' exist yet; no VERSION, timestamp or staleness check is made. It copies cross-section water
    ''' surface and flow, then each 2D area's water surface and face velocity, keeping extrema only
    ''' for water surfaces. Feature counts and names come from this instance's geometry.
    ''' </summary>
    Public Sub EnsureChildPostProcess(resultsFile As String)

        Dim childPostFilename As String = GetChildPostProcessFilename(resultsFile)
        Dim outputFolder As String = IO.Path.GetDirectoryName(childPostFilename)
        If Not Directory.Exists(outputFolder) Then
            Directory.CreateDirectory(outputFolder)
        End If

        If Not File.Exists(childPostFilename) Then

            Dim sw As Stopwatch = New Stopwatch
            sw.Start()
            SharedData.ReportMessage("Creating Post Process file", False, False)

            'OK for the 1D - just get the results
            If _geometry.XSInterpolationSurface.FeatureCount > 0 Then
                SharedData.ReportMessage("Creating Post Process file [writing 1D Data]", True, False)
                PostProcessChildWithVerticalChunking(resultsFile,
                                                    childPostFilename,
                                                    "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Cross Sections/Water Surface",
                                                    True)
                PostProcessChildWithVerticalChunking(resultsFile,
                                                    childPostFilename,
                                                    "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Cross Sections/Flow",
                                                    False)
            End If

            Dim d2f As RASD2FlowArea = _result.Geometry.D2FlowArea
            For ix As Integer = 0 To d2f.FeatureCount - 1
                Dim meshName = d2f.GetFeatureName(ix)
                SharedData.ReportMessage("Creating Post Process file [writing 2D Data'" & meshName & "']", False, False)

                PostProcessChildWithVerticalChunking(resultsFile,
                                                        childPostFilename,
                                                        Names.ResultsDatasets.Unsteady.TimeSeriesOutput.FlowAreas.WaterSurface(
                                                            meshName),
                                                        True)

                PostProcessChildWithVerticalChunking(resultsFile,
                                                        childPostFilename,
                                                        Names.ResultsDatasets.Unsteady.TimeSeriesOutput.FlowAreas.FaceVelocity(
                                                            meshName),
                                                        False)

            Next

            sw.Stop()
            SharedData.ReportMessage("Creating Post Process completed [" & Format(sw.ElapsedMilliseconds, "") & " ms]", True, False)

        End If
    End Sub
    ''' <summary>
    ''' Example: Runs\Plan.p01.hdf gives Runs\Plan\PostProcessing.hdf. The file name is cut at its
    ''' first dot, and EnsureChildPostProcess creates the folder.
    ''' </summary>
    Public Shared Function GetChildPostProcessFilename(resultsFile As String) As String
        Dim directory As String = Path.GetDirectoryName(resultsFile)
        Dim namePart = Path.GetFileName(resultsFile).Split("."c)(0)
        namePart += "\PostProcessing.hdf"
        Return directory & System.IO.Path.DirectorySeparatorChar & namePart
    End Function

    ''' <summary>
    ''' Public entry point. It ensures the base file, which may delete and rebuild it, before
    ''' copying one more dataset, and returns False when the results file lacks that dataset.
    ''' </summary>
    Public Function PostProcessWithVerticalChunking(dataset As String,
                                                    storeLocalExtrema As Boolean,
                                                    Optional reporter As ProgressReporter = Nothing) As Boolean
        If reporter Is Nothing Then reporter = ProgressReporter.None

        EnsurePostProcess(reporter)
        Return PostProcessWithVerticalChunkingInternal(dataset, storeLocalExtrema, reporter)
    End Function
    ''' <summary>
    ''' Copies one time-by-column dataset from the results file into the post file under the same
    ''' path, reading blocks of whole columns (all time rows for a range of columns) and appending
    ''' them. When storeLocalExtrema is set, each column's turning points in time also go into the
    ''' sparse info/values pair. Returns False without opening the post file when the source dataset
    ''' is absent.
    ''' </summary>
    Private Function PostProcessWithVerticalChunkingInternal(dataset As String,
                                                    storeLocalExtrema As Boolean,
                                                    Optional reporter As ProgressReporter = Nothing) As Boolean
        If reporter Is Nothing Then reporter = ProgressReporter.None


        Using readerPreprocess As New H5Reader(_resName)
            If Not readerPreprocess.ExistsAsDataset(dataset) Then
                Return False
            End If


            Dim sw As Stopwatch = Stopwatch.StartNew()

            If Not Directory.Exists(Path.GetDirectoryName(_filename)) Then
                Directory.CreateDirectory(Path.GetDirectoryName(_filename))
            End If
            Using writer As New H5Writer(_filename, True, False)
                ' dims(0) is taken as the time-step count (rows) and dims(1) as the column count,
                ' nProfiles.
                Dim dims = readerPreprocess.GetDatasetDimensions(dataset)

                Dim nTimeSteps As Integer = CInt(dims(0))
                Dim nProfiles As Integer = CInt(dims(1))

                'Chunking for the vertical setup
                Dim chunkProfiles As Integer = H5Reader.ColumnChunkSize(nTimeSteps, nProfiles, 50 * 1024 * 1024, 4)
                ' chunkProfiles sizes the in-memory read block from a 50 MB budget of 4-byte
                ' values; chunkTimes comes from a 1 MB budget and is passed when the new dataset
                ' is created.
                Dim chunkTimes As Integer = H5Reader.ColumnChunkSize(nTimeSteps, nProfiles, 1 * 1024 * 1024, 4)

                Dim data(nTimeSteps - 1, chunkProfiles - 1) As Single
                ' Example: 250 columns read 100 at a time give 3 chunks starting at 0, 100 and
                ' 200, with the last one reading 50 columns.
                Dim nChunks As Integer = CInt(Math.Ceiling(CDbl(nProfiles) / chunkProfiles))

                writer.Create2dExtendibleDataset(dataset, GetType(Single), nTimeSteps, chunkTimes)

                Dim regionValues As String = IncreasingValuesDataset(dataset)
                Dim regionInfo As String = IncreasingInfoDataset(dataset)
                If storeLocalExtrema Then
                    ' The info table has 3 Int32 columns per source column: first index into the
                    ' values list, number of extrema, and the ExtremaType of the first one. The
                    ' values list holds time-row indices.
                    writer.Create2dExtendibleDataset(regionInfo, GetType(Int32), Math.Min(50000, nProfiles), 3)
                    writer.Create1dExtendibleDataset(regionValues, GetType(Int32), Math.Max(1000, Math.Min(50000, (nProfiles * 4))))
                End If

                ' fileOffset persists across chunks, so info offsets index the whole values
                ' dataset, not only the current block's slice.
                Dim fileOffset As Integer = 0

                For floop As Integer = 0 To nChunks - 1
                    Dim starti As Integer = floop * chunkProfiles
                    Dim howmany As Integer = Math.Min(chunkProfiles, nProfiles - starti)
                    readerPreprocess.ReadColumns(dataset, starti, howmany, data)
                    writer.AddColumns(dataset, data)

                    If storeLocalExtrema = True Then


                        Dim nT As Integer = data.GetLength(1)
                        Dim nTime As Integer = data.GetLength(0)
                        ' One extrema list per column in the block: t walks columns and i walks
                        ' time rows.
                        Dim firstTimeArray(nT - 1) As List(Of LocalExtrema)
                        For t As Integer = 0 To nT - 1
                            Dim thisExtremes As New List(Of LocalExtrema)
                            'At the first step - we need to add the minima or maxima - we
                            'can't yet tell
                            Dim type As Slope
                            ' The first two rows set the starting trend, so at least two time
                            ' steps are needed. An initial rise records time 0 as a minimum; a
                            ' fall records it as a maximum.
                            If data(1, t) >= data(0, t) Then 'Positive Slope
                                type = Slope.Increasing
                                thisExtremes.Add(New LocalExtrema(ExtremaType.Minima, 0))
                            Else
                                type = Slope.Decreasing
                                thisExtremes.Add(New LocalExtrema(ExtremaType.Maxima, 0))
                            End If
                            For i As Integer = 1 To nTime - 1
                                Dim val As Single = data(i, t)
                                Dim lastval As Single = data(i - 1, t)
                                ' Equal values count as rising. Trace for a column 1, 3, 2, 2, 4:
                                ' the first pair rises, so Minima at 0. Then 3 keeps rising; 2
                                ' falls after a rise, so Maxima at 1. The second 2 counts as
                                ' rising after a fall, so Minima at 2, and 4 keeps rising.
                                If val >= lastval Then
                                    If type <> Slope.Increasing Then 'Just changed so add in
                                        thisExtremes.Add(New LocalExtrema(ExtremaType.Minima, i - 1))
                                        type = Slope.Increasing
                                    End If
                                ElseIf type = Slope.Increasing Then  'decreasing 
                                    thisExtremes.Add(New LocalExtrema(ExtremaType.Maxima, i - 1))
                                    type = Slope.Decreasing
                                End If
                            Next
                            'Now either put in the final maximum, or the final minimum based
                            'on what the final trend was
                            If thisExtremes.Last.Extrema = ExtremaType.Maxima Then
                                'We already had a max at the end
                                thisExtremes.Add(New LocalExtrema(ExtremaType.Maxima, nTime - 1))
                            Else
                                thisExtremes.Add(New LocalExtrema(ExtremaType.Minima, nTime - 1))
                            End If
                            firstTimeArray(t) = thisExtremes
                        Next

                        ' Flat buffer sized to the total number of extrema in this block.
                        Dim sparseData() As Int32 = New Int32(firstTimeArray.Sum(Function(e) e.Count) - 1) {}

                        Dim sparseRegions(nT - 1, 2) As Integer 'First_Sparse_Index, #-of-sparse-values, Start-extrema 
                        Dim sparseCount As Integer = 0
                        ' Example: a block whose two columns have 3 and 4 extrema, starting at
                        ' fileOffset 0, writes info rows (0, 3, type) and (3, 4, type) and seven
                        ' time indices, leaving fileOffset at 7 for the next block.
                        For x As Integer = 0 To nT - 1
                            sparseRegions(x, 0) = fileOffset  'Where the region data starts
                            sparseRegions(x, 1) = firstTimeArray(x).Count 'How many data values 
                            sparseRegions(x, 2) = CInt(firstTimeArray(x)(0).Extrema)

                            For sl As Integer = 0 To firstTimeArray(x).Count - 1
                                sparseData(sparseCount + sl) = firstTimeArray(x)(sl).Time
                            Next
                            sparseCount += firstTimeArray(x).Count
                            fileOffset += firstTimeArray(x).Count
                        Next

                        ' Both tables are appended per block, so info rows stay in source-column
                        ' order across all blocks.
                        writer.AddRows(regionInfo, sparseRegions, Integer.MinValue)
                        writer.AddElements(regionValues, sparseData, Integer.MinValue)


                    End If

                    reporter.ReportProgress(CInt(100 * (floop + 1) / nChunks))
                Next

            End Using


            sw.Stop()


            Return True
        End Using
    End Function

    ''' <summary>
    ''' Shared counterpart of PostProcessWithVerticalChunkingInternal for any pair of results and
    ''' post files. It uses the same column-block copy and sparse extrema layout, without progress
    ''' reporting or output-folder creation. The values dataset's chunk size here is Math.Min(50000,
    ''' nProfiles * 4), with no 1000 floor.
    ''' </summary>
    Private Shared Function PostProcessChildWithVerticalChunking(resultsFilename As String,
                                                    postProcessFilename As String,
                                                     dataset As String,
                                                    storeLocalExtrema As Boolean) As Boolean


        Using readerPreprocess As New H5Reader(resultsFilename)
            If Not readerPreprocess.ExistsAsDataset(dataset) Then
                Return False
            End If

            Dim sw As Stopwatch = Stopwatch.StartNew()

            Using writer As New H5Writer(postProcessFilename, True, False)
                Dim dims = readerPreprocess.GetDatasetDimensions(dataset)

                Dim nTimeSteps As Integer = CInt(dims(0))
                Dim nProfiles As Integer = CInt(dims(1))

                'Chunking for the vertical setup
                Dim chunkProfiles As Integer = H5Reader.ColumnChunkSize(nTimeSteps, nProfiles, 50 * 1024 * 1024, 4)
                Dim chunkTimes As Integer = H5Reader.ColumnChunkSize(nTimeSteps, nProfiles, 1 * 1024 * 1024, 4)

                Dim data(nTimeSteps - 1, chunkProfiles - 1) As Single
                Dim nChunks As Integer = CInt(Math.Ceiling(CDbl(nProfiles) / chunkProfiles))

                writer.Create2dExtendibleDataset(dataset, GetType(Single), nTimeSteps, chunkTimes)

                ' Names are built inline with the same space-separated suffixes as
                ' IncreasingInfoDataset and IncreasingValuesDataset, so both files share one
                ' layout.
                Dim regionValues As String = dataset & " " & sIncreasingValues
                Dim regionInfo As String = dataset & " " & sIncreasingInfo
                If storeLocalExtrema Then
                    writer.Create2dExtendibleDataset(regionInfo, GetType(Int32), Math.Min(50000, nProfiles), 3)
                    writer.Create1dExtendibleDataset(regionValues, GetType(Int32), Math.Min(50000, (nProfiles * 4)))
                End If

                Dim fileOffset As Integer = 0

                For floop As Integer = 0 To nChunks - 1
                    Dim starti As Integer = floop * chunkProfiles
                    Dim howmany As Integer = Math.Min(chunkProfiles, nProfiles - starti)
                    readerPreprocess.ReadColumns(dataset, starti, howmany, data)
                    writer.AddColumns(dataset, data)

                    If storeLocalExtrema = True Then


                        ' Same extrema detection and offset bookkeeping as in
                        ' PostProcessWithVerticalChunkingInternal.
                        Dim nT As Integer = data.GetLength(1)
                        Dim nTime As Integer = data.GetLength(0)
                        Dim firstTimeArray(nT - 1) As List(Of LocalExtrema)
                        For t As Integer = 0 To nT - 1
                            Dim thisExtremes As New List(Of LocalExtrema)
                            'At the first step - we need to add the minima or maxima - we
                            'can't yet tell
                            Dim type As Slope
                            If data(1, t) >= data(0, t) Then 'Positive Slope
                                type = Slope.Increasing
                                thisExtremes.Add(New LocalExtrema(ExtremaType.Minima, 0))
                            Else
                                type = Slope.Decreasing
                                thisExtremes.Add(New LocalExtrema(ExtremaType.Maxima, 0))
                            End If
                            For i As Integer = 1 To nTime - 1
                                Dim val As Single = data(i, t)
                                Dim lastval As Single = data(i - 1, t)
                                If val >= lastval Then
                                    If type <> Slope.Increasing Then 'Just changed so add in
                                        thisExtremes.Add(New LocalExtrema(ExtremaType.Minima, i - 1))
                                        type = Slope.Increasing
                                    End If
                                ElseIf type = Slope.Increasing Then  'decreasing 
                                    thisExtremes.Add(New LocalExtrema(ExtremaType.Maxima, i - 1))
                                    type = Slope.Decreasing
                                End If
                            Next
                            'Now either put in the final maximum, or the final minimum based
                            'on what the final trend was
                            If thisExtremes.Last.Extrema = ExtremaType.Maxima Then
                                'We already had a max at the end
                                thisExtremes.Add(New LocalExtrema(ExtremaType.Maxima, nTime - 1))
                            Else
                                thisExtremes.Add(New LocalExtrema(ExtremaType.Minima, nTime - 1))
                            End If
                            firstTimeArray(t) = thisExtremes
                        Next

                        Dim sparseData() As Int32 = New Int32(firstTimeArray.Sum(Function(e) e.Count) - 1) {}

                        Dim sparseRegions(nT - 1, 2) As Integer 'First_Sparse_Index, #-of-sparse-values, Start-extrema 
                        Dim sparseCount As Integer = 0
                        For x As Integer = 0 To nT - 1
                            sparseRegions(x, 0) = fileOffset  'Where the region data starts
                            sparseRegions(x, 1) = firstTimeArray(x).Count 'How many data values 
                            sparseRegions(x, 2) = CInt(firstTimeArray(x)(0).Extrema)

                            For sl As Integer = 0 To firstTimeArray(x).Count - 1
                                sparseData(sparseCount + sl) = firstTimeArray(x)(sl).Time
                            Next
                            sparseCount += firstTimeArray(x).Count
                            fileOffset += firstTimeArray(x).Count
                        Next

                        writer.AddRows(regionInfo, sparseRegions, Integer.MinValue)
                        writer.AddElements(regionValues, sparseData, Integer.MinValue)

                    End If

                Next
            End Using


            sw.Stop()
            Return True
        End Using

    End Function

#End Region

#Region "Read Values"

    ''' <summary>
    ''' Loads the cross-section extrema once and caches them in _XSRegions; later calls do nothing,
    ''' even if the post file has been rebuilt since. Skipped when there are no
    ''' interpolation-surface features.
    ''' </summary>
    Public Sub EnsureXSRegionsLoaded()
        If _XSRegions Is Nothing AndAlso
           _geometry.XSInterpolationSurface.FeatureCount > 0 Then
            ReadExtrema1D()
        End If
    End Sub

    ''' <summary>
    ''' Ensures the base file, then reads the cross-section water-surface info table and values list
    ''' and parses them into one extrema list per cross section.
    ''' </summary>
    Private Sub ReadExtrema1D()

        EnsurePostProcess(Nothing)
        Dim rgnInfo_XSWS As String = IncreasingInfoDataset("Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Cross Sections/Water Surface")
        Dim rgnValues_XSWS As String = IncreasingValuesDataset("Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Cross Sections/Water Surface")

        Dim quickIDSurfRgn(,) As Int32 = Nothing
        Dim quickIDSurfVals() As Int32 = Nothing
        Using r As New H5Reader(_filename)
            r.ReadDataset(rgnInfo_XSWS, quickIDSurfRgn)
            r.ReadDataset(rgnValues_XSWS, quickIDSurfVals)
        End Using

        _XSRegions = ParseLocalExtrema(quickIDSurfRgn, quickIDSurfVals)


    End Sub
    ''' <summary>
    ''' Returns one list per info row, that is, per source column of the water-surface dataset.
    ''' </summary>
    Private Function ParseLocalExtrema(rgnInfo(,) As Int32, rgnValues() As Int32) As List(Of LocalExtrema)()

        Dim output(rgnInfo.GetLength(0) - 1) As List(Of LocalExtrema)
        For i As Integer = 0 To output.Count - 1
            output(i) = ParseLocalExtremaRow(rgnInfo, rgnValues, i)
        Next
        Return output

    End Function

    ''' <summary>
    ''' Rebuilds one column's extrema from its info row. Example: row (3, 4, Minima) reads values(3)
    ''' through values(6); the first entry takes the stored type and each following one takes
    ''' SwapType of the previous type.
    ''' </summary>
    Private Function ParseLocalExtremaRow(rgnInfo(,) As Int32, rgnValues() As Int32, row As Integer) As List(Of LocalExtrema)
        Dim result As New List(Of LocalExtrema)

        Dim type As ExtremaType = CType(rgnInfo(row, 2), ExtremaType)
        Dim start As Integer = rgnInfo(row, 0)
        For i As Integer = start To rgnInfo(row, 0) + rgnInfo(row, 1) - 1
            result.Add(New LocalExtrema(type, rgnValues(i)))
            type = type.SwapType
        Next
        Return result

    End Function
    ''' <summary>
    ''' Same decoding for an info row already extracted as a 3-element array.
    ''' </summary>
    Private Function ParseLocalExtremaRow(rgnInfo() As Int32, rgnValues() As Int32) As List(Of LocalExtrema)
        Dim result As New List(Of LocalExtrema)

        Dim type As ExtremaType = CType(rgnInfo(2), ExtremaType)
        Dim start As Integer = rgnInfo(0)
        For i As Integer = start To rgnInfo(0) + rgnInfo(1) - 1
            result.Add(New LocalExtrema(type, rgnValues(i)))
            type = type.SwapType
        Next
        Return result

    End Function
    ''' <summary>
    ''' Indexes _XSRegions directly, so EnsureXSRegionsLoaded must have run first; xs is the column
    ''' index in the cross-section water-surface dataset.
    ''' </summary>
    Public Function GetXSExtrema(xs As Integer) As List(Of LocalExtrema)
        Return _XSRegions(xs)
    End Function

    ''' <summary>
    ''' Builds the sparse-table name from a copied dataset path by appending a space and the
    ''' matching suffix constant, the same way the writers name them.
    ''' </summary>
    Private Function IncreasingInfoDataset(originalDataset As String) As String
        Return originalDataset & " " & sIncreasingInfo
    End Function
    Private Function IncreasingValuesDataset(originalDataset As String) As String
        Return originalDataset & " " & sIncreasingValues
    End Function

#End Region

End Class
