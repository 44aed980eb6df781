' Builds an initial-condition snapshot for a target geometry by sampling one profile of an
' existing result, and writes that snapshot into HDF groups. ComputeFromExistingResult first runs
' the result's post-processor. It then fills, in this order, 2D mesh cell water surfaces and
' face-normal velocities, cross section flows and water surfaces, and storage area water surfaces,
' and numbers each stage in its progress messages. Points taken from the target geometry are
' mapped into the result's geometry, so the two geometries can differ. Save writes only the arrays
' that are non-empty and names the 2D groups from Geometry, so Geometry must be the geometry the
' arrays were computed for. -9999 marks a missing value throughout.
Imports H5Assist

Public Class InitialConditionState
    Public Geometry As RASGeometry
    Public CrossSectionWaterSurfaces As Single()
    Public CrossSectionFlows As Single()
    Public StorageAreaWaterSurfaces As Single()
    Public MeshCellWaterSurfaces As Single()()
    Public MeshFaceVelocities As Single()()

    ''' <summary>
    ''' Private, so instances come only from ComputeFromExistingResult; the arrays are stored by
    ''' reference as passed.
    ''' </summary>
    Private Sub New(geo As RASGeometry, xsws() As Single, xsf() As Single, saws() As Single, cellws()() As Single, facevel()() As Single)
        Me.Geometry = geo
        Me.CrossSectionWaterSurfaces = xsws
        Me.CrossSectionFlows = xsf
        Me.StorageAreaWaterSurfaces = saws
        Me.MeshCellWaterSurfaces = cellws
        Me.MeshFaceVelocities = facevel
    End Sub

    ''' <summary>
    ''' pfIdx selects the profile that is read from every result series: the renderers use it,
    ''' flows(PlanIDX) uses it and ReadXS_WSEL uses it.
    ''' </summary>
    Public Shared Function ComputeFromExistingResult(result As RASResults, pfIdx As Integer, forGeometry As RASGeometry, Optional prog As Global.Utility.Progress.ProgressReporter = Nothing) As InitialConditionState
        If prog Is Nothing Then prog = Global.Utility.Progress.ProgressReporter.None
        Try
            Dim PlanIDX As Integer = pfIdx
            Dim rslt As RASResults = result
            ' Post-processing must finish before the renderers below read results from rslt.
            rslt.GetPostProcessor.EnsurePostProcess()

            'set up the mapper for the mesh cell values using the water surface render
            Dim WSRend As New Render.WaterSurfaceRenderer(rslt)

            'velocity render for faces
            Dim VelRend As New Render.VelocityRenderer(rslt)

            ' There is one slot per 2D area, indexed like the D2FlowArea features; with zero areas
            ' these are empty arrays, which Save skips.
            Dim forMeshCellWaterSurfaces(forGeometry.D2FlowArea.FeatureCount - 1)() As Single
            Dim forMeshFaceFlux(forGeometry.D2FlowArea.FeatureCount - 1)() As Single

            ' i is the progress step number; it advances only after a stage has run, so the
            ' reported steps stay consecutive.
            Dim i As Integer = 1
            'if we have a 2D flow area, compute the mesh cells
            'compute at the cell centers
            If forGeometry.D2FlowArea IsNot Nothing AndAlso
                forGeometry.D2FlowArea.FeatureCount > 0 Then
                prog.ReportMessage("Step " & i.ToString & ": Computing 2D area water surface...")
                'collects results across the runs.
                For area = 0 To forGeometry.D2FlowArea.FeatureCount - 1
                    Dim mesh As MeshFV2D = forGeometry.D2FlowArea.Mesh(area)
                    Dim cellPs As New PointMs
                    ' Cell centers are added in mesh order, so area_results(k) belongs to cell k.
                    For icell = 0 To mesh.CellCount - 1
                        Dim cell = mesh.Cell(icell)
                        cellPs.Add(cell.Point.ToPointM())
                    Next

                    prog.ReportMessage("Step " & i.ToString & ".1: Mapping cell centers...")
                    Dim mappingResult As RASGeometryMapPoints = result.Geometry.MapPixels(cellPs)
                    Dim faceMidPointsM As New PointMs
                    For iface = 0 To mesh.FaceCount - 1
                        Dim faceA As Point2Double = mesh.FacePoints(mesh.Faces(iface).fpA).Point
                        Dim faceB As Point2Double = mesh.FacePoints(mesh.Faces(iface).fpB).Point
                        ' The face mid-point is the average of its two face points, e.g. (0,0) and
                        ' (10,4) give (5,2); the points are kept in face order so that results
                        ' line up with FaceNormal(iface).
                        Dim ptm As New PointM(0.5 * (faceA.X + faceB.X), 0.5 * (faceA.Y + faceB.Y))
                        faceMidPointsM.Add(ptm)
                    Next

                    prog.ReportMessage("Step " & i.ToString & ".2: Mapping face mid-points...")
                    Dim fmappingResult As RASGeometryMapPoints = result.Geometry.MapPixels(faceMidPointsM)

                    'compute results
                    Dim area_results() As Single = Nothing
                    WSRend.Compute(PlanIDX, mappingResult, area_results)

                    'terrain at face mid-points
                    prog.ReportMessage("Step " & i.ToString & ".3: Computing terrain at face mid-points...")
                    ' Terrain is sampled on the target geometry at the same mid-points and is
                    ' handed to the velocity renderer.
                    Dim faceTerrain() As Single = forGeometry.Terrain.ComputePointElevations(faceMidPointsM, True)

                    'face velocities
                    Dim face_results1() As Single = Nothing
                    Dim face_results2() As Single = Nothing
                    Dim face_resultsMag() As Single = Nothing
                    ' face_results1 and face_results2 are used as X and Y components, since they
                    ' are dotted with the face normal below.
                    VelRend.Compute(PlanIDX, fmappingResult, faceTerrain, face_results1, face_results2, face_resultsMag)
                    mesh.EnsureFaceNormals()
                    ' The array is sized from the velocity results; a face that fails the -9999
                    ' test keeps the default 0, not -9999.
                    Dim face_results_flux(face_results1.Count - 1) As Single
                    For iface = 0 To face_results_flux.Length - 1
                        Dim fn = mesh.FaceNormal(iface)
                        If face_results1(iface) <> -9999 AndAlso face_results2(iface) <> -9999 _
                            AndAlso fn.X <> -9999 AndAlso fn.Y <> -9999 Then
                            ' The flux is the velocity projected on the face normal, e.g. velocity
                            ' (2,1) with normal (0.6,0.8) gives 2·0.6 + 1·0.8 = 2.0.
                            face_results_flux(iface) = face_results1(iface) * fn.X + face_results2(iface) * fn.Y
                        End If
                    Next

                    forMeshCellWaterSurfaces(area) = area_results
                    forMeshFaceFlux(area) = face_results_flux
                Next
                i += 1
            End If

            Dim forCrossSectionFlow() As Single = Nothing
            Dim forCrossSectionWaterSurface() As Single = Nothing
            If forGeometry.River IsNot Nothing AndAlso forGeometry.XS IsNot Nothing AndAlso
                forGeometry.XS.FeatureCount > 0 Then

                prog.ReportMessage("Step " & i.ToString & ": Computing XS water surface...")
                ' Both arrays get one entry per target cross section; without a river or cross
                ' sections they stay Nothing and Save writes no cross section group.
                ReDim forCrossSectionFlow(forGeometry.XS.FeatureCount - 1)
                ReDim forCrossSectionWaterSurface(forGeometry.XS.FeatureCount - 1)
                ' Index of each cross section name in the result's geometry, looked up once. A repeated
                ' name keeps its first index; with no result cross sections the map stays empty.
                Dim resultXSByName As New Dictionary(Of String, Integer)
                If result.Geometry.XS IsNot Nothing Then
                    For jxs As Integer = 0 To result.Geometry.XS.FeatureCount - 1
                        Dim resultXSName As String = result.Geometry.XS.GetFeatureName(jxs).ToString
                        If Not resultXSByName.ContainsKey(resultXSName) Then resultXSByName.Add(resultXSName, jxs)
                    Next
                End If
                For ixs As Integer = 0 To forGeometry.XS.FeatureCount - 1
                    Dim flowList As List(Of Single()) = Nothing
                    Dim velList As List(Of Single()) = Nothing
                    Dim qeList As List(Of Single()) = Nothing
                    Dim stationList As List(Of Polyline) = Nothing
                    Dim showLoading As Boolean = True
                    Dim showNoFlowWarning As Boolean = False
                    Dim wasCancelled As Boolean = False
                    ' Computes the flow series at this cross section against the single result
                    ' rslt, so flowList(0) is that result's series.
                    RasMapperLib.Oxy.LinePlotter.ComputeFlowVolumeTimeSeries_NEW(
                            forGeometry.XS(ixs), New List(Of RASResults) From {rslt},
                            flowList, velList, qeList, stationList,
                            showLoading, showNoFlowWarning, wasCancelled)
                    ' A missing series records -9999 instead of raising.
                    If flowList Is Nothing OrElse flowList(0) Is Nothing Then
                        forCrossSectionFlow(ixs) = -9999
                    Else
                        Dim flows() As Single = flowList(0)
                        forCrossSectionFlow(ixs) = flows(PlanIDX)
                    End If

                    ' The result is read at the cross section with the same name in the result's
                    ' geometry; -9999 marks a cross section that the result does not have.
                    Dim xsName As String = forGeometry.XS.GetFeatureName(ixs).ToString
                    Dim resultXS As Integer
                    If resultXSByName.TryGetValue(xsName, resultXS) Then
                        forCrossSectionWaterSurface(ixs) = result.ReadXS_WSEL(resultXS, PlanIDX)
                    Else
                        forCrossSectionWaterSurface(ixs) = -9999
                    End If
                Next
                i += 1
            End If

            ' Each storage area appends exactly one value, either an average or -9999, so the list
            ' index matches the StorageArea feature index.
            Dim forStorageAreaWaterSurface As New List(Of Single)
            If forGeometry.StorageArea IsNot Nothing AndAlso forGeometry.StorageArea.FeatureCount > 0 Then
                prog.ReportMessage("Step " & i.ToString & ": Computing storage area water surface...")

                'storage pixels can be quite sparse, less than a cell, so
                ' compute at cell centers, then at multiples of 10, etc until
                ' we find something on the inside
                Dim gridsToTry() As Integer = {10000, 100000, 1000000}
                For iarea As Integer = 0 To forGeometry.StorageArea.FeatureCount - 1
                    Dim extents As Extent = forGeometry.StorageArea.Polygon(iarea).GetExtent()

                    Dim foundSomething As Boolean = False
                    For ipts As Integer = 0 To gridsToTry.Length - 1
                        ' Each pass builds a grid of the given size over the polygon's bounding
                        ' box; the first grid that yields any valid water surface wins, and finer
                        ' grids are tried only when a coarser one found nothing inside the
                        ' polygon.
                        Dim gridM As RasterM = RasterM.ComputeRasterM(gridsToTry(ipts), extents)

                        Dim allpts As New PointMs
                        For icell As Integer = 0 To gridM.CellCount - 1
                            Dim xi As Integer
                            Dim yi As Integer
                            gridM.Cell2DIndex(icell, xi, yi)
                            Dim ptm As PointM = gridM.CellCenter(xi, yi)
                            If forGeometry.StorageArea.Polygon(iarea).Contains(ptm) Then
                                allpts.Add(ptm)
                            End If
                        Next

                        Dim mappedSAPoints As RASGeometryMapPoints = result.Geometry.MapPixels(allpts)
                        Dim wsel() As Single = Nothing
                        WSRend.Compute(PlanIDX, mappedSAPoints, wsel)

                        Dim wsAvg As Single = 0.0!
                        Dim icount As Integer = 0
                        ' The average is taken over valid pixels only, e.g. {100, -9999, 102}
                        ' gives 202 / 2 = 101.
                        For ipix As Integer = 0 To wsel.Length - 1
                            If wsel(ipix) <> -9999 Then
                                wsAvg += wsel(ipix)
                                icount += 1
                            End If
                        Next
                        ' A zero count, which also covers the case where no grid point fell inside
                        ' the polygon, moves on to the next finer grid.
                        If icount <> 0 Then
                            wsAvg = wsAvg / icount
                            forStorageAreaWaterSurface.Add(wsAvg)
                            foundSomething = True
                            Exit For
                        End If
                    Next

                    ' All three grids failed, so -9999 keeps this area's slot.
                    If foundSomething = False Then
                        forStorageAreaWaterSurface.Add(-9999)
                    End If
                Next
            End If

            Return New InitialConditionState(forGeometry, forCrossSectionWaterSurface, forCrossSectionFlow,
                                             forStorageAreaWaterSurface.ToArray, forMeshCellWaterSurfaces, forMeshFaceFlux)
        Catch ex As Exception
            ' Any exception discards all partial work, so callers must check for Nothing.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Each category is written under groupName only when its array holds data; the default path
    ''' targets the unsteady initial-conditions group.
    ''' </summary>
    Sub Save(h5w As H5Writer, Optional groupName As String = "Event Conditions/Unsteady/Initial Conditions/")
        If Me.MeshCellWaterSurfaces IsNot Nothing AndAlso Me.MeshCellWaterSurfaces.Length > 0 Then
            For area As Integer = 0 To Me.MeshCellWaterSurfaces.Length - 1
                ' The area index is mapped to a feature name through Geometry, so
                ' MeshCellWaterSurfaces(area) must belong to the D2FlowArea feature at that index.
                Dim grpname As String = groupName & "2D Flow Areas/" & Me.Geometry.D2FlowArea.GetFeatureName(area).ToString & "/"
                h5w.CreateGroup(grpname)

                Dim datasetName As String = grpname & "Face Velocity"
                ' Each dataset is created at exactly the array length and is filled with a single
                ' append.
                h5w.Create1dExtendibleDataset(Of Single)(datasetName, Me.MeshFaceVelocities(area).Length)
                h5w.AddElements(Of Single)(datasetName, Me.MeshFaceVelocities(area))

                datasetName = grpname & "Water Surface"
                h5w.Create1dExtendibleDataset(Of Single)(datasetName, Me.MeshCellWaterSurfaces(area).Length)
                h5w.AddElements(Of Single)(datasetName, Me.MeshCellWaterSurfaces(area))
            Next
        End If

        If Me.CrossSectionFlows IsNot Nothing AndAlso Me.CrossSectionFlows.Length > 0 Then
            Dim grpname As String = groupName & "Cross Sections/"
            h5w.CreateGroup(grpname)

            Dim datasetName As String = grpname & "Flow"
            ' The dataset has one row with one column per cross section; the flow and water
            ' surface arrays have the same length because both were sized from the cross section
            ' count.
            h5w.Create2dExtendibleDataset(Of Single)(datasetName, 1, Me.CrossSectionFlows.Length)
            h5w.AddRow(datasetName, Me.CrossSectionFlows)

            datasetName = grpname & "Water Surface"
            h5w.Create2dExtendibleDataset(Of Single)(datasetName, 1, Me.CrossSectionWaterSurfaces.Length)
            h5w.AddRow(datasetName, Me.CrossSectionWaterSurfaces)
        End If

        If Me.StorageAreaWaterSurfaces IsNot Nothing AndAlso Me.StorageAreaWaterSurfaces.Length > 0 Then
            Dim grpname As String = groupName & "Storage Areas/"
            h5w.CreateGroup(grpname)

            Dim datasetName As String = grpname & "Water Surface"
            ' The dataset has one row with N columns, filled one column at a time with single
            ' values in StorageArea feature order.
            h5w.Create2dExtendibleDataset(Of Single)(datasetName, 1, Me.StorageAreaWaterSurfaces.Count)
            For i = 0 To Me.StorageAreaWaterSurfaces.Count - 1
                h5w.AddColumn(datasetName, {Me.StorageAreaWaterSurfaces(i)})
            Next
        End If
    End Sub

End Class
