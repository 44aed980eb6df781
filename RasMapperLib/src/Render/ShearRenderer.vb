' Computes shear stress at a set of map points from hydraulic results and writes one value per
' point into a caller's array. The constructor resolves dataset names, checks them against the
' results file and the post-process file, reads face Manning's n for every mesh and builds a depth
' renderer. Compute resolves names for the requested profile, presets no-data, gets pixel depths
' from the depth renderer and then takes one of two paths. For max/min profiles it maps shears
' already stored in the post-process file. For time steps it derives shear from flows, water
' surfaces, face velocities and hydraulic radius, with 2D values overwriting 1D values where both
' exist.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Xml.XPath
Imports RasMapperLib.Mapping
Imports RasMapperLib.Mesh
Imports RasMapperLib.Utility
Imports RasMapperLib.Utility.Math.GeoMath
Imports HDF.PInvoke
Imports H5Assist

Namespace Render
    ''' <summary>
    ''' Renders the Shear layer to an output file normally.
    ''' </summary>
    Public Class ShearRenderer
        Inherits Renderer

        Private Const UsePostProcessShear As Boolean = True

        ''' <summary>
        ''' Filled once by GetDatasetNames in the constructor; shear names are checked against the
        ''' post-process file, the other three against the results file.
        ''' </summary>
        Private ReadOnly _shearNames As Names
        Private ReadOnly _velNames As Names
        Private ReadOnly _flowNames As Names
        Private ReadOnly _wsNames As Names

        ''' <summary>
        ''' Row cache over the post-process file; it stays Nothing when that file is missing at
        ''' construction, and is then passed as-is to the shear and hydraulic radius reads.
        ''' </summary>
        Private ReadOnly _ppCache As H5RowCache(Of Single)

        ''' <summary>
        ''' One face Manning's n array per mesh, indexed by the same mesh index used for the mapped
        ''' mesh arrays, so each mesh's slice can go to ComputeFaceTrueShear.
        ''' </summary>
        Private ReadOnly _meshFaceManns As Single()()

        ''' <summary>
        ''' Supplies the pixel depths that every shear path receives as clipPixelDepths.
        ''' </summary>
        Private ReadOnly _depthRenderer As DepthRenderer

        ''' <summary>
        ''' Computes shear one time.
        ''' </summary>
        ''' <param name="res">Results.</param>
        ''' <param name="profile">Profile (<see cref="Integer.MaxValue"/> == Max).</param>
        ''' <param name="mps">Points to map to.</param>
        ''' <param name="shearStress">Output layer.</param>
        ''' <param name="cache">Optional.</param>
        Public Shared Sub Compute(res As RASResults, profile As Integer, mps As RASGeometryMapPoints, terrain As Single(), ByRef shearStress As Single(), Optional cache As CacheCollection = Nothing)
            ' Each call builds a new renderer, which rereads every mesh's Manning's values; for
            ' several profiles, keeping one instance and calling its Compute avoids repeating that
            ' work.
            Dim r As ShearRenderer = New ShearRenderer(res, cache)
            r.Compute(profile, mps, terrain, shearStress)
        End Sub

        Public Sub New(res As RASResults, Optional cache As CacheCollection = Nothing)
            MyBase.New(res, cache, True, True)

            ' Make sure we have the velocity and shear popups available.
            Me._postProcessor.EnsureHydraulicFacePropertiesPopup()
            Me._postProcessor.EnsureShearPopup()

            ' Assigns all four ByRef into the ReadOnly fields, which is allowed only in the
            ' constructor, and must come before the Validate calls that use them.
            GetDatasetNames(_shearNames, _velNames, _flowNames, _wsNames)

            _velNames.Validate(Me._hdfFilename)
            _flowNames.Validate(Me._hdfFilename)
            _wsNames.Validate(Me._hdfFilename)

            _shearNames.Validate(Me._postProcessFilename)

            ' Without this check the cache would be opened on a missing file; a missing file
            ' leaves _ppCache as Nothing.
            If IO.File.Exists(Me._postProcessFilename) Then
                Me._ppCache = New H5RowCache(Of Single)(Me._postProcessFilename)
            End If

            ' Build Mann's N values.
            Dim mC As Integer = Me._d2FlowArea.MeshCount
            ' With zero meshes this becomes ReDim(-1), an empty array, and the loop below does not
            ' run.
            ReDim _meshFaceManns(mC - 1)

            For i As Integer = 0 To mC - 1
                Dim fname As String = Me._d2FlowArea.GetFeatureName(i)
                Me._meshFaceManns(i) = Me._d2FlowArea.ReadFaceMannValues(fname, Nothing)
            Next

            ' Kept for the renderer's lifetime so each Compute reuses it rather than rebuilding
            ' depth state.
            Me._depthRenderer = New DepthRenderer(res, cache, 0)
        End Sub

        ''' <summary>
        ''' Per-profile dataset names and rows written by LoadAllNames on every Compute, so two
        ''' Compute calls on one instance must not overlap.
        ''' </summary>
        Private _ws1D As String
        Private _flow1D As String
        Private _shear1D As String

        Private _ws1DRow As Integer
        Private _flow1DRow As Integer
        Private _shear1DRow As Integer

        ''' <summary>
        ''' Only the datasets used later are resolved: no 2D flow is needed, and velocity is
        ''' resolved only in 2D because 1D velocity is derived from flows.
        ''' </summary>
        Private Sub LoadAllNames(profile As Integer)
            Me._wsNames.Get1D(profile, Me._ws1D, Me._ws1DRow)
            Me._wsNames.Get2D(profile, Me._ws2D, Me._ws2DRow)

            Me._velNames.Get2D(profile, Me._vel2D, Me._vel2DRow)

            Me._flowNames.Get1D(profile, Me._flow1D, Me._flow1DRow)

            Me._shearNames.Get1D(profile, Me._shear1D, Me._shear1DRow)

            Me._shearNames.Get2D(profile, Me._shear2D, Me._shear2DRow)
        End Sub

        ''' <summary>
        ''' Name lists handed to ReadMappedMeshProfile, whose result is an array indexed by mesh.
        ''' </summary>
        Private _ws2D As List(Of String)
        Private _vel2D As List(Of String)
        Private _shear2D As List(Of String)

        Private _ws2DRow As Integer
        Private _vel2DRow As Integer
        Private _shear2DRow As Integer

        ''' <summary>
        ''' Compute shear for a given profile.
        ''' </summary>
        ''' <param name="profile">Profile.</param>
        ''' <param name="mps">Map Points.</param>
        ''' <param name="shearStress">Output shear layer.</param>
        Public Sub Compute(profile As Integer, mps As RASGeometryMapPoints, terrain As Single(), ByRef shearStress As Single())
            ' Must run first, because both branches below read the name and row fields it sets.
            Me.LoadAllNames(profile)

            ' Presets the first InputCount entries to no-data so points no path writes keep -9999;
            ' entries past InputCount are only handled in the 2D time-step loop at the end.
            Math.ArraySetAll(shearStress, -9999.0F, mps.InputCount)

            Dim cache1 As H5RowCache(Of Single) = Me._cache.GetRowCache(Of Single)(Me._hdfFilename)

            Dim clipPixelDepths As Single() = Nothing

            ' Depths for the same profile are computed first so every shear path can clip against
            ' the same pixel depths.
            Me._depthRenderer.Compute(profile, mps, terrain, clipPixelDepths, False)

            ' Integer.MaxValue and Integer.MinValue select the stored max and min summaries; any
            ' other value, such as 5, is treated as a time-step row and takes the Else branch.
            If profile = Integer.MaxValue OrElse profile = Integer.MinValue Then
                ' Max 1D.
                If Not String.IsNullOrEmpty(Me._shear1D) Then
                    ' Max/min 1D shears come precomputed from the post-process cache and are
                    ' spread over the mapped cross sections by subsection.
                    Dim xsShears = Me.ReadMappedXSProfile(mps, Me._shear1D, Me._ppCache)
                    Me.Compute1DFromSubsections(xsShears, mps, clipPixelDepths, shearStress)
                End If

                ' Both the shear and the water surface name lists are needed, since the water
                ' surfaces are passed along with the face shears.
                If Not Me._shear2D.IsNullOrEmpty() AndAlso Not Me._ws2D.IsNullOrEmpty Then
                    ' Max 2D.
                    Dim wses As Single()() = Me.ReadMappedMeshProfile(_ws2D, Me._ws2DRow, cache1, mps)
                    Dim shears As Single()() = Nothing

                    ' Read from the post-process cache at the shear row, while the water surfaces
                    ' above are read from the results file cache.
                    shears = Me.ReadMappedMeshProfile(Me._shear2D, Me._shear2DRow, Me._ppCache, mps)

                    Me.ComputeFromFaceScalarValues(mps, shears, shearStress, wses, clipPixelDepths)
                End If
            Else
                ' Time series.
                If _ws1D IsNot Nothing AndAlso _flow1D IsNot Nothing AndAlso _flowDistribution IsNot Nothing Then
                    ' Run the 1D shear alg.
                    Dim flows As Single() = cache1.EnsureGetRow(_flow1D, Me._flow1DRow)
                    Dim ws As Single() = cache1.EnsureGetRow(_ws1D, Me._ws1DRow)
                    ComputeShearInternal1DFromFlow(flows, ws, mps, clipPixelDepths, shearStress)
                End If

                ' 2D time-step shear needs face velocities and water surfaces; the shear is
                ' computed here, not read from stored datasets.
                If Not Me._vel2D.IsNullOrEmpty() AndAlso Not Me._ws2D.IsNullOrEmpty Then
                    ' Run the 2D shear alg.
                    Dim wses As Single()() = Me.ReadMappedMeshProfile(_ws2D, Me._ws2DRow, cache1, mps)

                    ' Create a list of the hydraulic radius dataset names.
                    Dim hydrRadiusNames As List(Of String) = Global.RasMapperLib.Names.PostProcessDatasets.Profile.FlowAreas.HydraulicRadius(Me._d2FlowAreaNames)
                    Dim velocities As Single()() = Me.ReadMappedMeshProfile(Me._vel2D, Me._vel2DRow, cache1, mps)
                    ' Hydraulic radius is read from the post-process file at a row equal to
                    ' profile itself, not at a row resolved through a Names object.
                    Dim hydrRadii As Single()() = Me.ReadMappedMeshProfile(hydrRadiusNames, profile, Me._ppCache, mps)
                    ' Sized to the full output length, which may exceed InputCount, so the final
                    ' loop can index both arrays alike.
                    Dim shearVectors() As Vector2D = New Vector2D(shearStress.Count() - 1) {}

                    ' Every vector starts as NoData so the final loop can tell which points a 2D
                    ' path actually wrote; 4000 is the chunk size passed to SmartFor.
                    Parallel.SmartFor(shearStress.Count, Sub(start, finish)
                                                             For i As Integer = start To finish
                                                                 shearVectors(i) = Vector2D.NoData
                                                             Next
                                                         End Sub, 4000)

                    ' Sloped and flat mesh parts write their vectors into shearVectors at their
                    ' own map points.
                    ComputeShearInternal2D(mps, hydrRadii, wses, velocities, Me._meshFaceManns, shearVectors, clipPixelDepths)

                    ' A local copy is needed because Visual Basic does not allow a ByRef parameter
                    ' to be used inside a lambda.
                    Dim shearOut As Single() = shearStress

                    ' Writes the magnitude of the vector where one was written; elsewhere the 1D
                    ' result or preset no-data stays, and entries past InputCount get -9999.
                    Parallel.SmartFor(shearStress.Count, Sub(start, finish)
                                                             For i As Integer = start To finish
                                                                 If shearVectors(i) <> Vector2D.NoData Then
                                                                     shearOut(i) = shearVectors(i).Magnitude
                                                                 ElseIf i >= mps.InputCount Then
                                                                     shearOut(i) = -9999.0F
                                                                 End If
                                                             Next
                                                         End Sub, 4000)
                End If
            End If
        End Sub

        Private Sub ComputeShearInternal1DFromFlow(xsFlows() As Single, xsWSELs() As Single, mps As RASGeometryMapPoints, clipDepths As Single(), values As Single())
            ' Surfaces run in parallel, each with its own VelocityComputer1D, because UpdateXSIS
            ' loads per-surface state; each writes into the shared values array only at its own
            ' map points.
            System.Threading.Tasks.Parallel.ForEach(mps.MappedXSISs, Sub(interpSurface As MappedXSIS)
                                                                         Dim velComp As VelocityComputer1D = New VelocityComputer1D(Me._flowDistribution, Me._XS, Me._XSIS)
                                                                         velComp.UpdateXSIS(interpSurface.ID, xsWSELs, xsFlows)
                                                                         velComp.ComputeShear(interpSurface.MapPoints, clipDepths, values)
                                                                     End Sub)
        End Sub

        Private Sub ComputeShearInternal2D(mps As RASGeometryMapPoints, meshHydrRadius As Single()(), meshCellWaterSurfaces As Single()(), meshFacePerpendicularVelocities As Single()(), meshFaceMann As Single()(), outShear() As Vector2D, clipPixelDepths As Single())
            ' For each mesh, the sloped and flat parts are handled separately, each with that
            ' mesh's slices of water surface, velocity, Manning's n and hydraulic radius.
            For Each keyValuePair As KeyValuePair(Of Integer, Tuple(Of FlatMeshMap, SlopingMeshMap)) In mps.JoinedMappedMeshes()
                Dim meshIndex As Integer = keyValuePair.Key
                Dim flatArea As FlatMeshMap = keyValuePair.Value.Item1
                Dim slopedArea As SlopingMeshMap = keyValuePair.Value.Item2
                Dim cellWaterSurface As Single() = meshCellWaterSurfaces(meshIndex)
                Dim facePerpendicularVelocities As Single() = meshFacePerpendicularVelocities(meshIndex)
                Dim faceMann As Single() = meshFaceMann(meshIndex)
                Dim hydrRadius As Single() = meshHydrRadius(meshIndex)

                ' Empty or absent parts are skipped, so a mesh with only flat cells runs only the
                ' flat overload.
                If slopedArea IsNot Nothing AndAlso slopedArea.Cells.Count > 0 Then
                    ComputeShearInternal2D(slopedArea, cellWaterSurface, facePerpendicularVelocities, hydrRadius, faceMann, outShear, clipPixelDepths)
                End If

                If flatArea IsNot Nothing AndAlso flatArea.Cells.Count > 0 Then
                    ComputeShearInternal2D(flatArea, cellWaterSurface, facePerpendicularVelocities, hydrRadius, faceMann, outShear, clipPixelDepths)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Computes shears for a sloped mesh.
        ''' </summary>
        ''' <param name="slopedArea">Sloping area.</param>
        ''' <param name="cellWaterSurface">Cell water surface array.</param>
        ''' <param name="faceNormalVelocities">Face velocity array.</param>
        ''' <param name="hydrRadius">The hydraulic radius.</param>
        ''' <param name="outShear">Output shears.</param>
        ''' <param name="clipPixelDepths">Optional depths of pixels.</param>
        Private Sub ComputeShearInternal2D(slopedArea As SlopingMeshMap, cellWaterSurface As Single(), faceNormalVelocities As Single(), hydrRadius As Single(), faceMann As Single(), outShear() As Vector2D, clipPixelDepths As Single())
            Dim meshIndex As Integer = slopedArea.MeshIndex

            ' ElementAtOrDefault returns Nothing for an index past the mesh list instead of
            ' throwing.
            Dim mesh As MeshFV2D = Me._d2FlowArea.Meshes.ElementAtOrDefault(meshIndex)

            ' Compute face water surface.
            Dim faceWaterSurface As FaceValues() = SlopingFactors.ComputeSlopingWSFaceFactors(Me._d2FlowArea, cellWaterSurface, slopedArea)

            ' Consider facepoints around faces only.
            Dim facePoints As List(Of Integer) = Me.Get1RingFPsAroundFaces(mesh, slopedArea)

            ' Compute facepoint-normal velocities.
            Dim facepointVelocities As FacePointVels() = mesh.ComputeSlopingFacepointVelocities_LeastSquares(faceNormalVelocities, faceWaterSurface, facePoints)

            ' Compute face-true-velocity.
            Dim faceTrueVels As Vector2D() = mesh.ComputeFaceTrueVelocities(faceWaterSurface, facepointVelocities, slopedArea)

            ' Face shear vectors come from the true face velocities, Manning's n and hydraulic
            ' radius, limited to faces of the sloped area.
            Dim faceShears As Vector2D() = mesh.ComputeFaceTrueShear(faceTrueVels, faceMann, hydrRadius, slopedArea)

            ' Get facepoint averages of faces around each facepoint.
            Dim fpShear As Vector2D() = Me.AverageFaceVectorsToFacepointValuesSA(mesh, faceShears, slopedArea.UniqueFacePoints)

            ' Compute values on facepoints.
            Me.ComputeFromFacepointValues(slopedArea, fpShear, outShear, clipPixelDepths, cellWaterSurface)
        End Sub

        ''' <summary>
        ''' Computes shears for a flat mesh.
        ''' </summary>
        ''' <param name="flatArea">Mapped flat area.</param>
        ''' <param name="cellWaterSurface">Cell water surface.</param>
        ''' <param name="facePerpendicularVelocities">Face velocity array.</param>
        ''' <param name="hydrRadius">The hydraulic radius.</param>
        ''' <param name="faceMann">Face Mann's values. Optional - may be null.</param>
        ''' <param name="outShear">Output stresses.</param>
        ''' <param name="clipPixelDepths">Optional depths of flat pixels.</param>
        Private Sub ComputeShearInternal2D(flatArea As FlatMeshMap, cellWaterSurface As Single(), facePerpendicularVelocities As Single(), hydrRadius As Single(), faceMann As Single(), outShear() As Vector2D, clipPixelDepths As Single())
            Dim meshIndex As Integer = flatArea.MeshIndex

            ' Unlike the sloped overload, this indexes Mesh directly rather than through
            ' ElementAtOrDefault.
            Dim mesh As MeshFV2D = Me._d2FlowArea.Mesh(meshIndex)
            Dim meshName As String = Me._d2FlowArea.GetFeatureName(meshIndex)
            ' An empty sloping map, with no cells, lets the sloping face water-surface routine be
            ' reused for a purely flat area.
            Dim slopedArea As New SlopingMeshMap(meshIndex, New List(Of SlopingCellMap), Nothing, Nothing)

            ' Compute face water surface.
            Dim faceWaterSurface As FaceValues() = SlopingFactors.ComputeSlopingWSFaceFactors(Me._d2FlowArea, cellWaterSurface, slopedArea)

            ' Compute facepoint-normal velocities.
            Dim facepointVelocities As FacePointVels() = mesh.ComputeSlopingFacepointVelocities_LeastSquares(facePerpendicularVelocities, faceWaterSurface)

            ' Compute face-true-velocity.
            Dim faceTrueVels As Vector2D() = mesh.ComputeFaceTrueVelocities(faceWaterSurface, facepointVelocities, Nothing)

            ' Compute face shears.
            Dim faceTrueShears As Vector2D() = mesh.ComputeFaceTrueShear(faceTrueVels, faceMann, hydrRadius, Nothing)

            ' NOTE: We may have to go back to the Cell-based computation to avoid silly zero-velocity issues.

            ' Get cell average of faces around each cell.
            Dim cellShear As Vector2D() = Me.AverageFaceVectorsToCellValues(mesh, faceTrueShears, flatArea.UniqueCells())

            ' Compute values on cells.
            Me.ComputeCellValuesFlat(flatArea, cellShear, outShear, clipPixelDepths, cellWaterSurface)
        End Sub

        ''' <summary>
        ''' Gets datasets required.
        ''' </summary>
        ''' <param name="shearNames">Returns Shear names.</param>
        ''' <param name="velNames">Returns Velocity names.</param>
        ''' <param name="flowNames">Returns Flow names.</param>
        ''' <param name="wsNames">Returns Water Surface names.</param>
        Protected Sub GetDatasetNames(ByRef shearNames As Names, ByRef velNames As Names, ByRef flowNames As Names, ByRef wsNames As Names)
            ' All four are always created, so a run with neither unsteady nor steady hydraulics
            ' returns empty Names and Compute writes only no-data.
            flowNames = New Names
            wsNames = New Names
            velNames = New Names
            shearNames = New Names

            ' Unsteady results supply max/min water surfaces and shears for the summary profiles,
            ' plus time-series 1D flow and water surface and 2D face velocity and water surface
            ' for time steps.
            If Me._result.UnsteadyHydraulics Then
                ' Get max WS Name.
                wsNames.Max2D = Global.RasMapperLib.Names.ResultsDatasets.Unsteady.SummaryOutput.FlowAreas.MaxWaterSurface.Name(Me._d2FlowAreaNames)
                wsNames.Max2DRow = 0

                ' Max/min shear names point to post-process datasets, which is why _shearNames is
                ' checked against the post-process file.
                shearNames.Max1D = Global.RasMapperLib.Names.PostProcessDatasets.Profile.CrossSections.MaxShear()
                shearNames.Min1D = Global.RasMapperLib.Names.PostProcessDatasets.Profile.CrossSections.MinShear()

                shearNames.Max2D = Global.RasMapperLib.Names.PostProcessDatasets.Profile.FlowAreas.MaxShear(Me._d2FlowAreaNames)
                shearNames.Max2DRow = 0

                shearNames.Min2D = Global.RasMapperLib.Names.PostProcessDatasets.Profile.FlowAreas.MinShear(Me._d2FlowAreaNames)
                shearNames.Min2DRow = 0

                wsNames.Min2D = Global.RasMapperLib.Names.ResultsDatasets.Unsteady.SummaryOutput.FlowAreas.MinWaterSurface.Name(Me._d2FlowAreaNames)
                wsNames.Min2DRow = 0

                ' Fixed paths inside the results file; the 1D time-step branch reads these at the
                ' row that the Names object resolves.
                flowNames.Profile1D = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Cross Sections/Flow"
                wsNames.Profile1D = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Cross Sections/Water Surface"

                velNames.Profile2D = Global.RasMapperLib.Names.ResultsDatasets.Unsteady.TimeSeriesOutput.FlowAreas.FaceVelocity(Me._d2FlowAreaNames)
                wsNames.Profile2D = Global.RasMapperLib.Names.ResultsDatasets.Unsteady.TimeSeriesOutput.FlowAreas.WaterSurface(Me._d2FlowAreaNames)
            ElseIf Me._result.SteadyHydraulics Then
                ' Get name of profile timeseries.
                flowNames.Profile1D = "Results/Steady/Output/Output Blocks/Base Output/Steady Profiles/Cross Sections/Flow"
                ' Steady results set only 1D flow and water surface, so only the 1D shear path can
                ' produce values for steady runs.
                wsNames.Profile1D = "Results/Steady/Output/Output Blocks/Base Output/Steady Profiles/Cross Sections/Water Surface"
            End If
        End Sub
    End Class
End Namespace
