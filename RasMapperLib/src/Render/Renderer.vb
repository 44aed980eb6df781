' Turns hydraulic results into per-pixel raster values for a base renderer class. The constructor
' captures geometry and result-file handles. A shared dispatcher picks a map-type computer, and
' the reader helpers pull rows or columns of named datasets through H5Assist caches. Those
' per-mesh arrays are averaged or regressed onto cells or facepoints, then painted into output
' arrays indexed by map point. Flat cells get one value each, while sloping cells blend facepoint
' and face values with weights stored on each map point. When clip data is given, painting skips
' dry cells and pixels whose clip depth is too small.
Imports RasMapperLib.Mapping
Imports RASMapperLib.Mesh
Imports RasMapperLib.SharedData
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.TextBox
Imports RasMapperLib.Render

Namespace Render
    ''' <summary>
    ''' Holds the geometry, mesh and result-file state that every painting and reading helper below
    ''' reads. Its only constructor is protected, so instances are built from within the type
    ''' hierarchy. The constructor must finish before any helper runs, because the helpers index
    ''' _d2FlowArea.Meshes and read MinWSPlotTolerance without checking them.
    ''' </summary>
    Public Class Renderer

        ''' <summary>
        ''' HDF Cache for the rendering
        ''' </summary>
        Protected _cache As H5Assist.Caching.CacheCollection

        ''' <summary>
        ''' _result and the four geometry handles below are set once in the constructor. The mesh
        ''' index used by map-point structures, per-mesh dataset lists and per-mesh value arrays is
        ''' always the index into _d2FlowArea.Meshes.
        ''' </summary>
        Protected _result As RASResults
        Protected _geometry As RASGeometry
        Protected _d2FlowArea As RASD2FlowArea
        Protected _XSIS As RASXSInterpolationSurface
        Protected _XS As RASXS
        ''' <summary>
        ''' Assigned only when the constructor is called with needsVelocityFlowData set; otherwise
        ''' it stays Nothing. Compute1DFromSubsections dereferences it for every painted point, so
        ''' it can only be used after that flag was passed.
        ''' </summary>
        Protected _flowDistribution As FlowDistributionData
        ''' <summary>
        ''' Holds one entry per 2D flow area feature, in feature-index order, so position i matches
        ''' mesh i. The Names builders turn it into one dataset path per mesh, and
        ''' ReadMappedMeshProfile uses its length as the mesh count when no map points are given.
        ''' </summary>
        Protected _d2FlowAreaNames As String()
        Protected _hdfFilename As String
        ''' <summary>
        ''' Used as the file for a new column cache whenever ReadTimeSeries is called without one.
        ''' </summary>
        Protected _postProcessFilename As String
        ''' <summary>
        ''' Copied from RASResults once at construction, so later changes to the shared value do not
        ''' reach this instance. A cell counts as dry when its water surface is at or below its
        ''' minimum elevation plus this amount. With a minimum elevation of 100.0 and a tolerance of
        ''' 0.01, a surface of 100.005 is skipped and 100.02 is painted.
        ''' </summary>
        Protected MinWSPlotTolerance As Single
        Protected _postProcessor As PostProcessor

        ''' <summary>
        ''' Runs a fixed order of steps: set up the cache, capture the geometry handles, load the
        ''' feature tables, copy the mesh names, resolve the file names and check that the results
        ''' file exists. The two flags then pull in velocity and post-process data only when a
        ''' derived renderer needs them.
        ''' </summary>
        Protected Sub New(res As RASResults, cache As H5Assist.Caching.CacheCollection, needsVelocityFlowData As Boolean, needsPostProcessFile As Boolean)
            ' A Nothing cache is replaced by a new, empty collection, so the _cache field is never
            ' Nothing after construction.
            Me._cache = If(cache Is Nothing, New H5Assist.Caching.CacheCollection(), cache)
            ' Called on the H5Reader type rather than on an instance, so the logging switch is not
            ' scoped to this renderer.
            H5Assist.H5Reader.SetLogging(False)

            Me._result = res
            Me._geometry = Me._result.Geometry
            Me._d2FlowArea = Me._geometry.D2FlowArea
            Me._XSIS = _geometry.XSInterpolationSurface
            Me._XS = _geometry.XS

            'load tables for rendering
            Me._geometry.XS.FeatureTable()
            ' The return values are discarded. The calls are made only so that each table is built
            ' before any painting or reading helper touches features.
            Me._geometry.XSInterpolationSurface.FeatureTable()
            Me._geometry.D2FlowArea.FeatureTable()
            Me._geometry.BankLines.FeatureTable()
            Me._geometry.River.FeatureTable()
            Me._geometry.StorageArea.FeatureTable()
            Me._geometry.Junctions.FeatureTable()

            'geometry values
            ReDim Me._d2FlowAreaNames(Me._result.Geometry.D2FlowArea.FeatureCount - 1)
            ' ReDim to FeatureCount - 1 yields an empty array when there are no 2D flow areas, so
            ' this loop then does nothing and later name builders receive no meshes.
            For i = 0 To Me._d2FlowAreaNames.Count - 1
                Me._d2FlowAreaNames(i) = Me._result.Geometry.D2FlowArea.GetFeatureName(i)
            Next

            ' The results file path comes from the result object. It is checked below, but only
            ' after the post processor has already been obtained from the same result.
            Me._hdfFilename = Me._result.SourceFilename
            Me._postProcessor = Me._result.GetPostProcessor()
            Me._postProcessFilename = Me._postProcessor.Filename
            ' Instance copy of the shared tolerance. Every dry-cell test in this class reads this
            ' field, not the shared value.
            Me.MinWSPlotTolerance = RASResults.MinWSPlotTolerance

            ' A missing results file stops construction with a plain Exception that carries only
            ' the file name, not the full path.
            If Not File.Exists(Me._hdfFilename) Then
                Throw New Exception("Results file " & Path.GetFileName(Me._hdfFilename) & " not found. Please rerun results.")
            End If

            ' Runs after the existence check, so geometry data is only loaded for a results file
            ' that is present.
            Me.LoadGeometryData()

            'Get flow distribution
            If needsVelocityFlowData Then
                ' Needed by Compute1DFromSubsections, which reads averaged station values from
                ' this object.
                Me._flowDistribution = Me._result.FlowDistribution()

                'Activate cache
                For Each mesh As MeshFV2D In Me._d2FlowArea.Meshes
                    ' Every mesh of the 2D flow area is prepared, not only the meshes that a later
                    ' map covers.
                    mesh.EnsureVelocityComputesReady()
                Next
            End If

            'Activate cache
            If needsPostProcessFile Then
                ' Only renderers that ask for post-process data pay for preparing it.
                ' ReadTimeSeries still reads _postProcessFilename either way.
                Me._postProcessor.EnsurePostProcessPopup()
            End If
        End Sub

        ''' <summary>
        ''' The base implementation has no computer and returns Nothing, so callers must treat
        ''' Nothing as "this map type has no per-profile computer". Derived renderers override it to
        ''' return a function that maps a set of map points and a Single buffer to result values.
        ''' </summary>
        Public Overridable Function GetProfileComputer(profile As Integer) As Func(Of RasMapperLib.RASGeometryMapPoints, Single(), Single())
            Return Nothing
        End Function


        ''' <summary>
        ''' Maps a map type to the shared GetComputer of its renderer, forwarding the cache and the
        ''' buffer rent/return delegates unchanged. Elevation and Depth both pass a trailing False,
        ''' while Velocity takes no such argument.
        ''' </summary>
        Public Shared Function GetSimplifiedComputer(cache As H5Assist.Caching.CacheCollection,
                                                     pfIndex As Integer,
                                                     mapType As Mapping.MapTypes,
                                                     results As RASResults,
                                                     GetReusableBuffer As Func(Of Single()),
                                                     ReturnReusableBuffer As Action(Of Single())) As Func(Of RasMapperLib.RASGeometryMapPoints, Single(), Single())
            Select Case mapType
                Case MapTypes.Elevation
                    Return WaterSurfaceRenderer.GetComputer(results,
                                                            pfIndex,
                                                            cache,
                                                            GetReusableBuffer,
                                                            ReturnReusableBuffer,
                                                            False)
                Case MapTypes.Depth
                    Return DepthRenderer.GetComputer(results,
                                                     pfIndex,
                                                     cache,
                                                     GetReusableBuffer,
                                                     ReturnReusableBuffer,
                                                     False)
                Case MapTypes.Velocity
                    Return VelocityRenderer.GetComputer(results,
                                                        pfIndex,
                                                        cache,
                                                        GetReusableBuffer,
                                                        ReturnReusableBuffer)
                ' Both depth-and-velocity map types use the same computer. They differ only in the
                ' DepthVelocityMethod passed: DepthTimesVelocity here and
                ' DepthTimesVelocitySquared in the next case.
                Case MapTypes.DepthTimesVelocity
                    Return DepthAndVelocityRenderer.GetComputer(results,
                                                                pfIndex,
                                                                DepthVelocityMethod.DepthTimesVelocity,
                                                                cache,
                                                                GetReusableBuffer,
                                                                ReturnReusableBuffer)
                Case MapTypes.DepthTimesVelocitySquared
                    Return DepthAndVelocityRenderer.GetComputer(results,
                                                                pfIndex,
                                                                DepthVelocityMethod.DepthTimesVelocitySquared,
                                                                cache,
                                                                GetReusableBuffer,
                                                                ReturnReusableBuffer)
                ' Any other map type has no simplified computer, so the caller receives Nothing
                ' and must check for it before invoking.
                Case Else
                    Return Nothing
            End Select
        End Function

#Region "Rendering Support Functions"

        ''' <summary>
        ''' For each mesh that the map points touch, the key is the mesh index and the value pairs
        ''' the flat map (Item1) with the sloping map (Item2). Both maps paint into the same X, Y
        ''' and magnitude arrays. meshCellWS must hold an entry for every key, because the flat
        ''' overload indexes its water surfaces without a Nothing check. Meshes are handled one
        ''' after another, and each call runs its cells in parallel.
        ''' </summary>
        Protected Sub ComputeFromFacePerpendicular2DValues(meshFaceVectors As Single()(),
                                                          meshCellWS As Single()(),
                                                          mps As RASGeometryMapPoints,
                                                          clipPixelDepths As Single(),
                                                          valueX As Single(),
                                                          valueY As Single(),
                                                          valueMagnitude As Single())

            For Each kvp In mps.JoinedMappedMeshes
                Dim i = kvp.Key
                Dim flatMap = kvp.Value.Item1
                Dim slopeMap = kvp.Value.Item2
                Dim cellWaterSurfaces = meshCellWS(i)
                Dim faceVectors = meshFaceVectors(i)

                'Flat and Sloped common code.
                ComputeFromFacePerpValues(flatMap, faceVectors, valueX, valueY, valueMagnitude, cellWaterSurfaces, clipPixelDepths)
                ComputeFromFacePerpValues(slopeMap, faceVectors, valueX, valueY, valueMagnitude, cellWaterSurfaces, clipPixelDepths)
            Next
        End Sub

        ''' <summary>
        ''' Paints mesh-wide per-cell input values onto the map points, starting one task per flat
        ''' map and one per sloping map. Flat maps get a constant value per cell. Sloping maps first
        ''' turn cell values into facepoint values. All tasks write into the same output array.
        ''' </summary>
        Protected Sub ComputeFromCellValues(mps As RASGeometryMapPoints,
                                            meshCellInputValues As Single()(),
                                            meshCellWaterSurfaces As Single()(),
                                            output As Single(),
                                            Optional clipPixelDepths As Single() = Nothing)
            ' If either per-mesh array is missing, the call returns at once and leaves output
            ' exactly as the caller passed it.
            If meshCellWaterSurfaces Is Nothing Then Return
            If meshCellInputValues Is Nothing Then Return

            Dim taskList As New List(Of Tasks.Task)

            ' cellWaterSurfaces and cellInputs are declared inside the loop body, so each started
            ' task captures its own mesh's arrays rather than those of the last iteration.
            For Each flatMap In mps.FlatMapped2DAreas
                Dim cellWaterSurfaces = meshCellWaterSurfaces(flatMap.MeshIndex)
                Dim cellInputs = meshCellInputValues(flatMap.MeshIndex)
                ' The cell water surfaces are passed as clipCellWSEL, so dry cells of flat maps
                ' are skipped instead of painted with their input value.
                taskList.Add(Tasks.Task.Factory.StartNew(
                          Sub() Me.ComputeCellValuesFlat(flatMap, cellInputValues:=cellInputs, output:=output, clipPixelDepth:=clipPixelDepths, clipCellWSEL:=cellWaterSurfaces)
                    ))
            Next

            For Each slopedMap In mps.SlopingMapped2DAreas
                Dim cellWaterSurfaces = meshCellWaterSurfaces(slopedMap.MeshIndex)
                Dim cellInputs = meshCellInputValues(slopedMap.MeshIndex)
                ' Sloping maps go through the private overload, which derives per-facepoint values
                ' from the cell values before painting.
                taskList.Add(Tasks.Task.Factory.StartNew(
                          Sub() Me.ComputeFromCellValues(slopedMap, cellInputValues:=cellInputs, cellWaterSurfaces:=cellWaterSurfaces, output:=output, clipPixelDepths:=clipPixelDepths)
                    ))
            Next
            ' Blocks until every started task has finished. An exception thrown inside any task
            ' comes out here wrapped in an AggregateException, and output may already hold partial
            ' results.
            Tasks.Task.WaitAll(taskList.ToArray)
        End Sub

        ''' <summary>
        ''' An empty or missing sloping map does nothing. Otherwise SlopingFactors receives the cell
        ''' water surfaces and cell inputs together with slopedFPValues, which starts as Nothing.
        ''' The result is then painted as per-cell facepoint values, with the same water surfaces
        ''' used as the dry-cell clip.
        ''' </summary>
        Private Sub ComputeFromCellValues(slopedArea As SlopingMeshMap, cellInputValues As Single(), cellWaterSurfaces As Single(), output As Single(), Optional clipPixelDepths As Single() = Nothing)
            If slopedArea Is Nothing OrElse slopedArea.Cells.Count = 0 Then Exit Sub

            Dim slopedFPValues As Single()() = Nothing
            SlopingFactors.ComputeSlopingVariableFPValues(Me._d2FlowArea, slopedArea, cellWaterSurfaces, cellInputValues, slopedFPValues)
            ComputeFromFacepointValues(slopedArea, slopedFPValues, output, clipPixelDepths, cellWaterSurfaces)
        End Sub

        ''' <summary>
        ''' Gives every map point of a flat cell the single value cellInputValues(cellIndex), so the
        ''' input array must be sized to the mesh's cells and not to the map. The dry-cell test runs
        ''' only when clipCellWSEL is supplied, and the pixel clip applies only when clipPixelDepth
        ''' is supplied.
        ''' </summary>
        Protected Sub ComputeCellValuesFlat(flatArea As FlatMeshMap, cellInputValues As Single(), output As Single(), Optional clipPixelDepth As Single() = Nothing, Optional clipCellWSEL As Single() = Nothing)
            If flatArea Is Nothing OrElse flatArea.Cells.Count = 0 Then Exit Sub

            Dim meshIdx = flatArea.MeshIndex
            Dim mesh = Me._d2FlowArea.Meshes(meshIdx)
            ' Cells are processed in parallel. Each cell writes only the output entries listed in
            ' its own map points.
            Parallel.ForEach(Of FlatCellMap)(flatArea.Cells, Sub(flatCell)
                                                                 If clipCellWSEL IsNot Nothing Then
                                                                     Dim cell = mesh.Cell(flatCell.Index)
                                                                     If clipCellWSEL(flatCell.Index) <= cell.MinimumElevation + Me.MinWSPlotTolerance Then Exit Sub
                                                                 End If
                                                                 SimplePaint(flatCell, cellInputValues(flatCell.Index), output, clipPixelDepth)
                                                             End Sub)
        End Sub

        ''' <summary>
        ''' Vector counterpart of the flat cell painter: the same dry-cell and pixel rules, with a
        ''' whole Vector2D copied to each covered output entry. The pixel clip stays a Single array
        ''' of depths.
        ''' </summary>
        Protected Sub ComputeCellValuesFlat(flatArea As FlatMeshMap,
                                            cellInputValues As Vector2D(),
                                            output As Vector2D(),
                                            Optional clipPixelDepth As Single() = Nothing,
                                            Optional clipCellWSEL As Single() = Nothing)
            If flatArea Is Nothing OrElse flatArea.Cells.Count = 0 Then Exit Sub

            Dim meshIdx = flatArea.MeshIndex
            Dim mesh = Me._d2FlowArea.Meshes(meshIdx)
            Parallel.ForEach(Of FlatCellMap)(flatArea.Cells, Sub(flatCell)
                                                                 If clipCellWSEL IsNot Nothing Then
                                                                     Dim cell = mesh.Cell(flatCell.Index)
                                                                     If clipCellWSEL(flatCell.Index) <= cell.MinimumElevation + Me.MinWSPlotTolerance Then Exit Sub
                                                                 End If
                                                                 SimplePaint(flatCell, cellInputValues(flatCell.Index), output, clipPixelDepth)
                                                             End Sub)
        End Sub

        ''' <summary>
        ''' Despite taking a sloping map, this overload paints one constant value per cell across
        ''' all of that cell's map points, with no facepoint blending. It uses the same optional
        ''' dry-cell and pixel clipping as the flat overloads.
        ''' </summary>
        Protected Sub ComputeCellValuesFlat(slopedArea As SlopingMeshMap, cellInputValues As Single(), output As Single(), Optional clipPixelDepth As Single() = Nothing, Optional clipCellWSEL As Single() = Nothing)
            If slopedArea Is Nothing OrElse slopedArea.Cells.Count = 0 Then Exit Sub

            Dim meshIdx = slopedArea.MeshIndex
            Dim mesh = Me._d2FlowArea.Meshes(meshIdx)
            Parallel.ForEach(Of SlopingCellMap)(slopedArea.Cells, Sub(flatCell)
                                                                      If clipCellWSEL IsNot Nothing Then
                                                                          Dim cell = mesh.Cell(flatCell.Index)
                                                                          If clipCellWSEL(flatCell.Index) <= cell.MinimumElevation + Me.MinWSPlotTolerance Then Exit Sub
                                                                      End If
                                                                      SimplePaint(flatCell, cellInputValues(flatCell.Index), output, clipPixelDepth)
                                                                  End Sub)
        End Sub

        ''' <summary>
        ''' Takes one value per facepoint for the whole mesh. For each wet cell it extracts the
        ''' three or four facepoint values that belong to that cell, then blends them per pixel with
        ''' the weights stored on each map point.
        ''' </summary>
        Protected Sub ComputeFromFacepointValues(slopedArea As SlopingMeshMap, fpValues As Single(), output As Single(), Optional clipPixelDepth As Single() = Nothing, Optional clipCellWSEL As Single() = Nothing)
            If slopedArea Is Nothing OrElse slopedArea.Cells.Count = 0 Then Exit Sub

            Dim meshIdx = slopedArea.MeshIndex
            Dim mesh = Me._d2FlowArea.Meshes(meshIdx)
            Parallel.ForEach(Of SlopingCellMap)(slopedArea.Cells, Sub(mapCell)
                                                                      If clipCellWSEL IsNot Nothing Then
                                                                          Dim cell = mesh.Cell(mapCell.Index)
                                                                          If clipCellWSEL(mapCell.Index) <= cell.MinimumElevation + Me.MinWSPlotTolerance Then Exit Sub
                                                                      End If
                                                                      '  fpLocalValues Should only contain the values for either 3 or 4 facepoints. Should be specific to the current cell.
                                                                      Dim fpLocalValues = mesh.GetFPLocalValues(mapCell.Index, fpValues)
                                                                      FacepointWeightedPaint(mapCell, fpLocalValues, output, clipPixelDepth)
                                                                  End Sub)
        End Sub
        ''' <summary>
        ''' Vector form of the facepoint painter. Facepoints whose vector equals Vector2D.NoData are
        ''' left out of the weighted sum.
        ''' </summary>
        Protected Sub ComputeFromFacepointValues(slopedArea As SlopingMeshMap, fpValues As Vector2D(), output As Vector2D(), Optional clipPixelDepth As Single() = Nothing, Optional clipCellWSEL As Single() = Nothing)
            If slopedArea Is Nothing OrElse slopedArea.Cells.Count = 0 Then Exit Sub

            Dim meshIdx = slopedArea.MeshIndex
            Dim mesh = Me._d2FlowArea.Meshes(meshIdx)
            Parallel.ForEach(Of SlopingCellMap)(slopedArea.Cells, Sub(mapCell)
                                                                      If clipCellWSEL IsNot Nothing Then
                                                                          Dim cell = mesh.Cell(mapCell.Index)
                                                                          If clipCellWSEL(mapCell.Index) <= cell.MinimumElevation + Me.MinWSPlotTolerance Then Exit Sub
                                                                      End If
                                                                      '  fpLocalValues Should only contain the values for either 3 or 4 facepoints. Should be specific to the current cell.
                                                                      Dim fpLocalValues = mesh.GetFPLocalValues(mapCell.Index, fpValues)
                                                                      FacepointWeightedPaint(mapCell, fpLocalValues, output, clipPixelDepth)
                                                                  End Sub)
        End Sub

        ''' <summary>
        ''' Same flow as the whole-mesh overload, but the facepoint data is jagged (one array per
        ''' facepoint). GetFPLocalValues picks from it the entries that belong to the current cell.
        ''' </summary>
        Protected Sub ComputeFromFacepointValues(slopedArea As SlopingMeshMap, fpValuesPerCell As Single()(), output As Single(), Optional clipPixelDepth As Single() = Nothing, Optional clipCellWSEL As Single() = Nothing)
            If slopedArea Is Nothing OrElse slopedArea.Cells.Count = 0 Then Exit Sub

            Dim meshIdx = slopedArea.MeshIndex
            Dim mesh = Me._d2FlowArea.Meshes(meshIdx)
            Parallel.ForEach(Of SlopingCellMap)(slopedArea.Cells, Sub(mapCell)
                                                                      If clipCellWSEL IsNot Nothing Then
                                                                          Dim cell = mesh.Cell(mapCell.Index)
                                                                          If clipCellWSEL(mapCell.Index) <= cell.MinimumElevation + Me.MinWSPlotTolerance Then Exit Sub
                                                                      End If
                                                                      '  fpLocalValues Should only contain the values for either 3 or 4 facepoints. Should be specific to the current cell.
                                                                      Dim fpLocalValues = mesh.GetFPLocalValues(mapCell.Index, fpValuesPerCell)
                                                                      FacepointWeightedPaint(mapCell, fpLocalValues, output, clipPixelDepth)
                                                                  End Sub)
        End Sub

        ''' <summary>
        ''' Like the jagged facepoint painter, but it can shift each cell's facepoint values toward
        ''' the cell water surface before blending.
        ''' </summary>
        Protected Sub ComputeFromFacepointValuesWithDownwardFPAdjustment(slopedArea As SlopingMeshMap, fpValuesPerCell As Single()(), output As Single(), Optional clipPixelDepth As Single() = Nothing, Optional clipCellWSEL As Single() = Nothing)
            If slopedArea Is Nothing OrElse slopedArea.Cells.Count = 0 Then Exit Sub

            Dim meshIdx = slopedArea.MeshIndex
            Dim mesh = Me._d2FlowArea.Meshes(meshIdx)
            Parallel.ForEach(Of SlopingCellMap)(slopedArea.Cells, Sub(mapCell)
                                                                      If clipCellWSEL IsNot Nothing Then
                                                                          Dim cell = mesh.Cell(mapCell.Index)
                                                                          If clipCellWSEL(mapCell.Index) <= cell.MinimumElevation + Me.MinWSPlotTolerance Then Exit Sub
                                                                      End If
                                                                      '  fpLocalValues Should only contain the values for either 3 or 4 facepoints. Should be specific to the current cell.
                                                                      Dim fpLocalValues = mesh.GetFPLocalValues(mapCell.Index, fpValuesPerCell)
                                                                      ' The shift happens only when a water-surface array
                                                                      ' was supplied and the global
                                                                      ' FacepointAdjustmentMode is DragAverage. Without
                                                                      ' water surfaces there is no target value to shift
                                                                      ' toward.
                                                                      If clipCellWSEL IsNot Nothing AndAlso FacepointAdjustmentMode = FacepointAdjustmentMethod.DragAverage Then DownwardAdjustFPValues(clipCellWSEL(mapCell.Index), fpLocalValues)
                                                                      FacepointWeightedPaint(mapCell, fpLocalValues, output, clipPixelDepth)
                                                                  End Sub)
        End Sub

        ''' <summary>
        ''' Paints sloping cells from jagged facepoint values, but flattens a cell to its own water
        ''' surface when the shared ShallowBehaviorMode asks for it. clipCellWSEL is required here,
        ''' because it is indexed for every cell and supplies both the dry test and the flat value.
        ''' No pixel clip is taken.
        ''' </summary>
        Protected Sub ComputeFromFacepointValuesWithShallowConsiderations(slopedArea As SlopingMeshMap, faceValues As FaceValues(), fpValuesPerCell As Single()(), output As Single(), clipCellWSEL As Single())
            If slopedArea Is Nothing OrElse slopedArea.Cells.Count = 0 Then Exit Sub

            Dim meshIdx = slopedArea.MeshIndex
            Dim mesh = Me._d2FlowArea.Meshes(meshIdx)
            Parallel.ForEach(Of SlopingCellMap)(slopedArea.Cells, Sub(mapCell)
                                                                      Dim cell = mesh.Cell(mapCell.Index)
                                                                      Dim cellWS = clipCellWSEL(mapCell.Index)
                                                                      ' Dry cells are skipped before the face checks, so
                                                                      ' their map points keep whatever output already
                                                                      ' held.
                                                                      If cellWS <= cell.MinimumElevation + Me.MinWSPlotTolerance Then Exit Sub

                                                                      'Special Shallowconsideration for this point.
                                                                      Dim currCellAllStencilsRedToHorizonals As Boolean = True
                                                                      ' The flag starts True and becomes False as soon as
                                                                      ' any face of the cell is hydraulically connected
                                                                      ' with a connection other than DownhillShallow. A
                                                                      ' cell whose faces are all disconnected or
                                                                      ' DownhillShallow keeps True, and so does a cell
                                                                      ' with no faces.
                                                                      For i = 0 To cell.Faces.Count - 1
                                                                          Dim fidx = cell.Faces(i)
                                                                          Dim fv = faceValues(fidx)
                                                                          If fv.IsHydraulicallyConnected And fv.HydraulicConnection <> HydraulicConnection.DownhillShallow Then
                                                                              currCellAllStencilsRedToHorizonals = False
                                                                          End If
                                                                      Next

                                                                      ' Under ReduceToHorizontal, a qualifying cell gets
                                                                      ' its water surface written to every map point, and
                                                                      ' the facepoint path is not run for it.
                                                                      If SharedData.ShallowBehaviorMode = SharedData.ShallowBehavior.ReduceToHorizontal AndAlso currCellAllStencilsRedToHorizonals = True Then
                                                                          For Each mapPoint In mapCell.MapPoints
                                                                              output(mapPoint.Index) = cellWS
                                                                          Next
                                                                          Exit Sub
                                                                      End If
                                                                      '  fpLocalValues Should only contain the values for either 3 or 4 facepoints. Should be specific to the current cell.
                                                                      Dim fpLocalValues = mesh.GetFPLocalValues(mapCell.Index, fpValuesPerCell)
                                                                      ' This adjustment reads the global
                                                                      ' FacepointAdjustmentMode and is applied whenever
                                                                      ' DragAverage is set, since cellWS is always
                                                                      ' available in this method.
                                                                      If SharedData.FacepointAdjustmentMode = SharedData.FacepointAdjustmentMethod.DragAverage Then DownwardAdjustFPValues(cellWS, fpLocalValues)

                                                                      ' Called without a pixel clip, so every map point of
                                                                      ' a wet, non-flattened cell is written.
                                                                      FacepointWeightedPaint(mapCell, fpLocalValues, output)
                                                                  End Sub)
        End Sub

        ''' <summary>
        ''' Takes facepoint values that are already local to each cell, indexed by cell, so no
        ''' GetFPLocalValues lookup is made. Inside each cell, the pixels are split across SmartFor
        ''' chunks, which nests that parallel loop inside the per-cell Parallel.ForEach.
        ''' </summary>
        Protected Sub ComputeFromFacepointValuesPixelParallelCellLocal(slopedArea As SlopingMeshMap, cellFPLocalValues As Single()(), output As Single(), Optional clipPixelDepth As Single() = Nothing, Optional clipCellWSEL As Single() = Nothing)
            If slopedArea Is Nothing OrElse slopedArea.Cells.Count = 0 Then Exit Sub

            Dim meshIdx = slopedArea.MeshIndex
            Dim mesh = Me._d2FlowArea.Meshes(meshIdx)
            Parallel.ForEach(Of SlopingCellMap)(slopedArea.Cells, Sub(mapCell)
                                                                      If clipCellWSEL IsNot Nothing Then
                                                                          Dim cell = mesh.Cell(mapCell.Index)
                                                                          If clipCellWSEL(mapCell.Index) <= cell.MinimumElevation + Me.MinWSPlotTolerance Then Exit Sub
                                                                      End If
                                                                      '  fpLocalValues Should only contain the values for either 3 or 4 facepoints. Should be specific to the current cell.
                                                                      Dim fpLocalValues = cellFPLocalValues(mapCell.Index)
                                                                      FacepointWeightedPaintParallel(mapCell, fpLocalValues, output, clipPixelDepth)
                                                                  End Sub)
        End Sub

        ''' <summary>
        ''' Averages the facepoint values from surrounding faces on a surface area.
        ''' </summary>
        Protected Function AverageFaceScalarsToFacepointValuesSA(mesh As MeshFV2D, faceScalarValues As Single(), Optional fpList As List(Of Integer) = Nothing) As Single()
            ' The result covers every facepoint of the mesh. It is filled with -9999 first, so
            ' facepoints outside fpList keep that marker, which the facepoint painters skip.
            Dim fpAveragedValues(mesh.FacePointCount - 1) As Single
            Utility.Math.ArraySetAll(fpAveragedValues, -9999.0F)
            ' Nothing or an empty list both mean "average every facepoint". The cell helpers below
            ' treat an empty list differently.
            If fpList.IsNullOrEmpty Then
                Utility.Parallel.SmartFor(mesh.FacePointCount, Sub(start, finish)
                                                                   For fpIdx = start To finish
                                                                       Dim fp = mesh.FacePoints(fpIdx)
                                                                       Dim sumValues As Single = 0.0F
                                                                       For i = 0 To fp.Faces.Count - 1
                                                                           Dim faceIdx = fp.Faces(i)
                                                                           sumValues += faceScalarValues(faceIdx)
                                                                       Next
                                                                       ' Plain mean of the attached face values: faces
                                                                       ' holding 2, 4 and 6 give 4. A facepoint with no
                                                                       ' attached faces divides 0 by 0 and stores NaN.
                                                                       fpAveragedValues(fpIdx) = sumValues / fp.Faces.Count
                                                                   Next
                                                               End Sub, 4000)
            Else
                ' Only the listed facepoint indices are computed. SmartFor passes inclusive start
                ' and finish positions into the list, not facepoint indices.
                Utility.Parallel.SmartFor(fpList.Count, Sub(start, finish)
                                                            For fpIdx2 = start To finish
                                                                Dim fpIdx = fpList(fpIdx2)
                                                                Dim fp = mesh.FacePoints(fpIdx)
                                                                Dim sumValues As Single = 0.0F
                                                                For i = 0 To fp.Faces.Count - 1
                                                                    Dim faceIdx = fp.Faces(i)
                                                                    sumValues += faceScalarValues(faceIdx)
                                                                Next
                                                                fpAveragedValues(fpIdx) = sumValues / fp.Faces.Count
                                                            Next
                                                        End Sub, 4000)
            End If
            Return fpAveragedValues
        End Function

        Protected Function AverageFaceVectorsToFacepointValuesSA(mesh As MeshFV2D, faceVectors As Vector2D(), Optional fpList As List(Of Integer) = Nothing) As Vector2D()
            ' Each slot starts as a default Vector2D, not -9999 or NoData, so facepoints left out
            ' of fpList keep that default value.
            Dim fpAveragedVectors As Vector2D() = Enumerable.Range(0, mesh.FacePointCount).Select(Function(i) New Vector2D()).ToArray()
            If fpList.IsNullOrEmpty Then
                Utility.Parallel.SmartFor(mesh.FacePointCount, Sub(start, finish)
                                                                   For fpIdx = start To finish
                                                                       Dim fp = mesh.FacePoints(fpIdx)
                                                                       Dim contribCount = fp.Faces.Count
                                                                       Dim sumVX As Single = 0.0F
                                                                       Dim sumVY As Single = 0.0F
                                                                       For i = 0 To contribCount - 1
                                                                           Dim faceIdx = fp.Faces(i)
                                                                           sumVX += faceVectors(faceIdx).X
                                                                           sumVY += faceVectors(faceIdx).Y
                                                                       Next
                                                                       ' The X and Y components are averaged separately:
                                                                       ' face vectors (1,0) and (3,2) give (2,1).
                                                                       fpAveragedVectors(fpIdx) = New Vector2D(sumVX / contribCount, sumVY / contribCount)
                                                                   Next
                                                               End Sub, 4000)
            Else
                Utility.Parallel.SmartFor(fpList.Count, Sub(start, finish)
                                                            For fpIdx2 = start To finish
                                                                Dim fpIdx = fpList(fpIdx2)
                                                                Dim fp = mesh.FacePoints(fpIdx)
                                                                Dim contribCount = fp.Faces.Count
                                                                Dim sumVX As Single = 0.0F
                                                                Dim sumVY As Single = 0.0F
                                                                For i = 0 To contribCount - 1
                                                                    Dim faceIdx = fp.Faces(i)
                                                                    sumVX += faceVectors(faceIdx).X
                                                                    sumVY += faceVectors(faceIdx).Y
                                                                Next
                                                                fpAveragedVectors(fpIdx) = New Vector2D(sumVX / contribCount, sumVY / contribCount)
                                                            Next
                                                        End Sub, 4000)
            End If

            Return fpAveragedVectors

        End Function

        ''' <summary>
        ''' Estimates a value at each facepoint by a planar regression over its attached faces. Each
        ''' face contributes its location (from the mesh's face-location function) and its value.
        ''' The regression is built around the facepoint's own point and read back with SolveZ.
        ''' Unlike a plain mean, this follows a sloped trend in the face values.
        ''' </summary>
        Protected Function AverageFaceScalarsToFacepointValuesPZ(meshIdx As Integer, faceScalarValues As Single(), Optional slopedArea As SlopingMeshMap = Nothing) As Single()
            'faceScalarValues is a whole mesh value dataset for all of the respective faces.
            Dim mesh = Me._d2FlowArea.Meshes(meshIdx)
            Dim fpAveragedValues(mesh.FacePointCount - 1) As Single
            ' Returns each face's location for this mesh, taking a face index as its argument.
            ' Regression inputs use it so that every face value is paired with where it sits.
            Dim fpCoordFunc = Me._d2FlowArea.GetFaceLocationFunc(meshIdx)
            Utility.Math.ArraySetAll(fpAveragedValues, -9999.0F)

            ' When the sloping map lists unique facepoints, only those are fitted. All others keep
            ' -9999, and the facepoint painters ignore them.
            If slopedArea Is Nothing OrElse slopedArea.UniqueFacePoints.IsNullOrEmpty Then
                Utility.Parallel.SmartFor(mesh.FacePointCount, Sub(start, finish)
                                                                   For fpIdx = start To finish
                                                                       Dim fp = mesh.FacePoints(fpIdx)
                                                                       Dim reg As New PlanarRegressionZ(fp.Point)
                                                                       For Each faceIdx In fp.Faces
                                                                           reg.Add(fpCoordFunc(faceIdx), faceScalarValues(faceIdx))
                                                                       Next
                                                                       Dim value = CSng(reg.SolveZ)
                                                                       fpAveragedValues(fpIdx) = value
                                                                   Next
                                                               End Sub, 4000)
            Else
                Utility.Parallel.SmartFor(slopedArea.UniqueFacePoints.Count, Sub(start, finish)
                                                                                 For fpIdx2 = start To finish
                                                                                     Dim fpIdx = slopedArea.UniqueFacePoints(fpIdx2)
                                                                                     Dim fp = mesh.FacePoints(fpIdx)
                                                                                     Dim reg As New PlanarRegressionZ(fp.Point)
                                                                                     For Each faceIdx In fp.Faces
                                                                                         reg.Add(fpCoordFunc(faceIdx), faceScalarValues(faceIdx))
                                                                                     Next
                                                                                     Dim value = CSng(reg.SolveZ)
                                                                                     fpAveragedValues(fpIdx) = value
                                                                                 Next
                                                                             End Sub, 4000)
            End If

            Return fpAveragedValues
        End Function

        ''' <summary>
        ''' Allocates one slot per non-virtual cell, filled with -9999. It then averages only the
        ''' listed cells, or all slots when uniqueCells is Nothing, so unlisted cells keep the
        ''' marker.
        ''' </summary>
        Protected Function AverageFaceScalarsToCellValues(mesh As MeshFV2D, faceScalarValues As Single(), Optional uniqueCells As List(Of Integer) = Nothing) As Single()
            Dim cellAveragedElevs(mesh.NonVirtualCellCount - 1) As Single
            Utility.Math.ArraySetAll(cellAveragedElevs, -9999.0F)
            AverageFaceScalarsToCellValues(mesh, faceScalarValues, cellAveragedElevs, uniqueCells)
            Return cellAveragedElevs
        End Function

        Protected Function AverageFaceVectorsToCellValues(mesh As MeshFV2D, faceVectors As Vector2D(), Optional uniqueCells As List(Of Integer) = Nothing) As Vector2D()
            ' Vector counterpart of the cell averaging. Cells that are not computed keep a default
            ' Vector2D instead of a marker value.
            Dim cellAveragedVectors As Vector2D() = Enumerable.Range(0, mesh.NonVirtualCellCount).Select(Function(i) New Vector2D()).ToArray()
            AverageFaceScalarsToCellValues(mesh, faceVectors, cellAveragedVectors, uniqueCells)
            Return cellAveragedVectors
        End Function

        ''' <summary>
        ''' Writes into a caller-supplied array. When uniqueCells is Nothing, outCellVals.Count sets
        ''' the range of cell indices to compute, from 0 to Count - 1, so the array length decides
        ''' which cells are covered.
        ''' </summary>
        Protected Sub AverageFaceScalarsToCellValues(mesh As MeshFV2D, faceScalarValues As Single(), outCellVals As Single(), Optional uniqueCells As List(Of Integer) = Nothing)
            ComputeCellValuesInternal(outCellVals.Count, uniqueCells, Sub(cIdx)
                                                                          Dim cell = mesh.Cell(cIdx)
                                                                          Dim faceCount = cell.Faces.Count
                                                                          Dim sumValues As Single = 0.0F
                                                                          For i = 0 To faceCount - 1
                                                                              Dim fIdx = cell.Faces(i)
                                                                              sumValues += faceScalarValues(fIdx)
                                                                          Next
                                                                          ' Arithmetic mean over the cell's faces: values 2, 4
                                                                          ' and 9 give 5. A cell without faces gives NaN from
                                                                          ' 0/0.
                                                                          outCellVals(cIdx) = sumValues / faceCount
                                                                      End Sub)
        End Sub

        ''' <summary>
        ''' Same routine for vectors. faceCount is converted to Single so that the Vector2D division
        ''' by a Single applies.
        ''' </summary>
        Protected Sub AverageFaceScalarsToCellValues(mesh As MeshFV2D, faceVectors As Vector2D(), outCellVals As Vector2D(), Optional uniqueCells As List(Of Integer) = Nothing)
            ComputeCellValuesInternal(outCellVals.Count, uniqueCells, Sub(cIdx)
                                                                          Dim cell = mesh.Cell(cIdx)
                                                                          Dim faceCount = cell.Faces.Count
                                                                          Dim sumVs As New Vector2D()
                                                                          For i = 0 To faceCount - 1
                                                                              Dim fIdx = cell.Faces(i)
                                                                              sumVs += faceVectors(fIdx)
                                                                          Next
                                                                          outCellVals(cIdx) = sumVs / CSng(faceCount)
                                                                      End Sub)
        End Sub

        ''' <summary>
        ''' Like the averaging helper, but each computed cell holds the largest absolute value among
        ''' its faces. Unlisted cells keep -9999.
        ''' </summary>
        Protected Function MaximumABSFaceScalarsToCellValues(mesh As MeshFV2D, faceScalarValues As Single(), Optional uniqueCells As List(Of Integer) = Nothing) As Single()
            Dim cellMaxElevs(mesh.NonVirtualCellCount - 1) As Single
            Utility.Math.ArraySetAll(cellMaxElevs, -9999.0F)
            MaximumABSFaceScalarsToCellValues(mesh, faceScalarValues, cellMaxElevs, uniqueCells)
            Return cellMaxElevs
        End Function

        Protected Sub MaximumABSFaceScalarsToCellValues(mesh As MeshFV2D, faceScalarValues As Single(), outCellVals As Single(), Optional uniqueCells As List(Of Integer) = Nothing)
            ComputeCellValuesInternal(outCellVals.Count, uniqueCells, Sub(cIdx)
                                                                          Dim cell = mesh.Cell(cIdx)
                                                                          Dim faceCount = cell.Faces.Count
                                                                          ' The running maximum starts at 0, so results are
                                                                          ' never negative: faces -3, 2 and 1 give 3, and a
                                                                          ' cell with no faces gives 0.
                                                                          Dim maxVal As Single = 0.0F
                                                                          For i = 0 To faceCount - 1
                                                                              Dim fIdx = cell.Faces(i)
                                                                              Dim v = Math.Abs(faceScalarValues(fIdx))
                                                                              If maxVal < v Then maxVal = v
                                                                          Next
                                                                          outCellVals(cIdx) = maxVal
                                                                      End Sub)
        End Sub
        ''' <summary>
        ''' Chooses between computing every cell and computing a listed subset. Only Nothing means
        ''' "all cells". An empty list runs the list path and computes nothing, which differs from
        ''' the facepoint helpers that treat empty as all.
        ''' </summary>
        Private Sub ComputeCellValuesInternal(cellCount As Integer, uniqueCells As List(Of Integer), ComputeCellValue As Action(Of Integer))
            If uniqueCells Is Nothing Then
                ComputeCellValuesInternal(cellCount, ComputeCellValue)
                Exit Sub
            Else
                ComputeCellValuesInternal(uniqueCells, ComputeCellValue)
            End If
        End Sub

        ''' <summary>
        ''' The list may name any cell indices. Duplicates are computed twice and write the same
        ''' result.
        ''' </summary>
        Private Sub ComputeCellValuesInternal(uniqueCells As List(Of Integer), ComputeCellValue As Action(Of Integer))
            Utility.Parallel.SmartFor(uniqueCells.Count,
                              Sub(start, finish)
                                  For uniqueCellIdx = start To finish
                                      Dim cIdx = uniqueCells(uniqueCellIdx)
                                      ComputeCellValue.Invoke(cIdx)
                                  Next
                              End Sub, 4000)
        End Sub

        ''' <summary>
        ''' Runs the delegate for every index from 0 to cellCount - 1 in SmartFor chunks. Each
        ''' delegate writes only its own cell slot, so the chunks do not overlap.
        ''' </summary>
        Private Sub ComputeCellValuesInternal(cellCount As Integer, ComputeCellValue As Action(Of Integer))
            Utility.Parallel.SmartFor(cellCount,
                              Sub(start, finish)
                                  For cIdx = start To finish
                                      ComputeCellValue.Invoke(cIdx)
                                  Next
                              End Sub, 4000)
        End Sub

        ''' <summary>
        ''' Paints flat cells with a value that the mesh derives from the cell's face values and
        ''' face locations. The dry test here reads CellMinimumElevation from the mesh, and runs
        ''' only when cell water surfaces are supplied.
        ''' </summary>
        Protected Sub ComputeFromFaceValues(flatArea As FlatMeshMap, faceValues As Single(), output As Single(), Optional cellWaterSurface As Single() = Nothing, Optional clipPixelDepth As Single() = Nothing)
            If flatArea Is Nothing OrElse flatArea.Cells.Count = 0 Then Exit Sub

            Dim meshIdx = flatArea.MeshIndex
            Dim mesh = Me._d2FlowArea.Meshes(meshIdx)
            Dim gFaceCen = Me._d2FlowArea.GetFaceLocationFunc(meshIdx)
            Parallel.ForEach(Of FlatCellMap)(flatArea.Cells, Sub(flatCell)
                                                                 If cellWaterSurface IsNot Nothing Then
                                                                     Dim mapIdx = flatCell.Index
                                                                     If cellWaterSurface(mapIdx) <= mesh.CellMinimumElevation(mapIdx) + Me.MinWSPlotTolerance Then Exit Sub
                                                                 End If
                                                                 Dim value = mesh.GetCellValueFromFaces(flatCell.Index, faceValues, gFaceCen)
                                                                 SimplePaint(flatCell, value, output, clipPixelDepth)
                                                             End Sub)
        End Sub

        ''' <summary>
        ''' For each mesh that the map points reach, it paints face scalars. Flat cells get
        ''' face-to-cell averages, and sloping cells get face-to-facepoint averages blended per
        ''' pixel. A mesh's water-surface entry may be Nothing, since both downstream paths check
        ''' for it before the dry test.
        ''' </summary>
        Protected Sub ComputeFromFaceScalarValues(mps As RASGeometryMapPoints,
                                                  meshFaceScalarValues As Single()(),
                                                  output As Single(),
                                                  meshCellWSEL As Single()(),
                                                  clipPixelDepths As Single())
            For Each kvp In mps.JoinedMappedMeshes
                Dim meshIdx = kvp.Key
                Dim mesh = Me._d2FlowArea.Meshes(meshIdx)
                Dim flatMap = kvp.Value.Item1
                Dim slopeMap = kvp.Value.Item2
                Dim clipCellWSELs = meshCellWSEL(meshIdx)
                Dim faceScalars = meshFaceScalarValues(meshIdx)
                ' The flat and sloping maps are checked here because the flat overload called next
                ' does not guard against a Nothing or empty map itself.
                If flatMap IsNot Nothing AndAlso flatMap.Cells.Count > 0 Then ComputeFromFaceScalarValues(flatMap, faceScalars, output, clipCellWSELs, clipPixelDepths)
                If slopeMap IsNot Nothing AndAlso slopeMap.Cells.Count > 0 Then ComputeFromFaceScalarValues(slopeMap, faceScalars, output, clipCellWSELs, clipPixelDepths)
            Next
        End Sub

        ''' <summary>
        ''' Takes FaceValues records instead of plain scalars. It has no dry-cell test, and pixels
        ''' are clipped only through SimplePaint when clipPixelDepths is supplied.
        ''' </summary>
        Private Sub ComputeFromFaceScalarValues(flatArea As FlatMeshMap, faceScalarValues As FaceValues(), output As Single(), clipPixelDepths As Single())
            If flatArea Is Nothing OrElse flatArea.Cells.Count = 0 Then Exit Sub

            Dim meshIdx = flatArea.MeshIndex
            Dim mesh = Me._d2FlowArea.Meshes(meshIdx)
            Dim gFaceCen = Me._d2FlowArea.GetFaceLocationFunc(meshIdx)

            Parallel.ForEach(Of FlatCellMap)(flatArea.Cells, Sub(flatCell)
                                                                 Dim value = mesh.GetCellValueFromFaces(flatCell.Index, faceScalarValues, gFaceCen)
                                                                 SimplePaint(flatCell, value, output, clipPixelDepths)
                                                             End Sub)
        End Sub

        ''' <summary>
        ''' Averages face scalars to the cells listed in the flat map, then paints each wet cell
        ''' with its average.
        ''' </summary>
        Protected Sub ComputeFromFaceScalarValues(flatArea As FlatMeshMap, faceScalarValues As Single(), output As Single(), cellWaterSurface As Single(), clipPixelDepths As Single())
            Dim meshId = flatArea.MeshIndex
            Dim mesh = Me._d2FlowArea.Meshes(meshId)
            ' Restricting the averaging to UniqueCells avoids computing the whole mesh. If
            ' UniqueCells is an empty list, no cell is averaged and every painted value is -9999.
            Dim cellAvgedValues = AverageFaceScalarsToCellValues(mesh, faceScalarValues, flatArea.UniqueCells)
            ComputeCellValuesFlat(flatArea, cellAvgedValues, output, clipPixelDepths, cellWaterSurface)
        End Sub

        ''' <summary>
        ''' Sloping form: face scalars are averaged onto facepoints, then blended per pixel with
        ''' each map point's facepoint weights.
        ''' </summary>
        Protected Sub ComputeFromFaceScalarValues(slopedArea As SlopingMeshMap, faceScalarValues As Single(), output As Single(), cellWaterSurface As Single(), clipPixelDepths As Single())
            If slopedArea Is Nothing OrElse slopedArea.Cells.Count = 0 Then Exit Sub

            Dim mesh = Me._d2FlowArea.Meshes(slopedArea.MeshIndex)
            ' Facepoints outside UniqueFacePoints stay at -9999. The scalar facepoint painter
            ' leaves those terms out of each pixel's sum.
            Dim fpAveratedValues = AverageFaceScalarsToFacepointValuesSA(mesh, faceScalarValues, slopedArea.UniqueFacePoints)
            ComputeFromFacepointValues(slopedArea, fpAveratedValues, output, clipPixelDepths, cellWaterSurface)
        End Sub

        ''' <summary>
        ''' WARNING: This sub routine should only work for 2D flow areas or storage areas! (Faces with 2 cells neighboring)
        ''' For Flatcell Paint Mappables.
        ''' This function assumes that meshCellWS and facePerpendicularValues has already been populated with data from the appropriate time index.
        ''' </summary>
        Protected Sub ComputeFromFacePerpValues(flatArea As FlatMeshMap, facePerpendicularValues As Single(), outputX As Single(), outputY As Single(), outputMagnitude As Single(), clipCellWSEL As Single(), clipPixelDepth As Single())
            If flatArea Is Nothing OrElse flatArea.Cells.Count = 0 Then Exit Sub

            Dim meshIdx = flatArea.MeshIndex
            Dim mesh = Me._d2FlowArea.Meshes(meshIdx)
            Parallel.ForEach(Of FlatCellMap)(flatArea.Cells, Sub(flatCell)
                                                                 Dim mapCellIdx = flatCell.Index
                                                                 Dim cell = mesh.Cell(mapCellIdx)
                                                                 ' Dry cells are skipped, so their pixels keep
                                                                 ' whatever the three output arrays held.
                                                                 If clipCellWSEL(mapCellIdx) <= cell.MinimumElevation + Me.MinWSPlotTolerance Then Exit Sub
                                                                 'Cycle through all the faces and get the velocity rotated from each one.
                                                                 Dim value = mesh.ComputeCellValue_FacePerpLeastSquares(mapCellIdx, facePerpendicularValues)
                                                                 SimplePaint(flatCell, value, outputX, outputY, outputMagnitude, clipPixelDepth)
                                                             End Sub)
        End Sub

        ''' <summary>
        ''' Sloping velocity painting. It builds sloping face factors from the cell water surfaces,
        ''' derives per-face velocities at each facepoint by least squares, then blends them per
        ''' pixel. cellWaterSurface and clipPixelDepths are both required, since neither is checked
        ''' for Nothing.
        ''' </summary>
        Protected Sub ComputeFromFacePerpValues(slopedArea As SlopingMeshMap, facePerpendicularValues As Single(), outputX As Single(), outputY As Single(), outputMagnitude As Single(), cellWaterSurface As Single(), clipPixelDepths As Single())
            If slopedArea Is Nothing OrElse slopedArea.Cells.Count = 0 Then Exit Sub

            Dim meshIdx = slopedArea.MeshIndex
            Dim mesh = Me._d2FlowArea.Meshes(meshIdx)

            'Create faceValue Vectors for the sloping search.
            Dim sFValues = SlopingFactors.ComputeSlopingWSFaceFactors(Me._d2FlowArea, cellWaterSurface, slopedArea)

            'Create variations on the Velocity
            Dim fpVels = mesh.ComputeSlopingFacepointVelocities_LeastSquares(facePerpendicularValues, sFValues, slopedArea)

            'Populate Sloping Cell Values
            Parallel.ForEach(Of SlopingCellMap)(slopedArea.Cells, Sub(slopedCell)
                                                                      Dim mapCellIdx = slopedCell.Index
                                                                      Dim cell = mesh.Cell(mapCellIdx)
                                                                      ' Dry cells are skipped before any facepoint
                                                                      ' velocities are gathered.
                                                                      If cellWaterSurface(mapCellIdx) <= cell.MinimumElevation + Me.MinWSPlotTolerance Then Exit Sub

                                                                      ' One velocity per face of the cell, read at the
                                                                      ' face's previous facepoint relative to this cell.
                                                                      ' Among that facepoint's velocities, the slot is the
                                                                      ' position of this face in its face list.
                                                                      Dim count = cell.Faces.Count
                                                                      Dim fpLocalVels(count - 1) As Vector2D
                                                                      For i = 0 To count - 1
                                                                          Dim fidx = cell.Faces(i)
                                                                          Dim fpPrevIdx = mesh.Faces(fidx).GetFPPrev(mapCellIdx)
                                                                          fpLocalVels(i) = fpVels(fpPrevIdx).Velocity(mesh.FacePoints(fpPrevIdx).Faces.IndexOf(fidx))
                                                                      Next

                                                                      ' Each pixel's velocity is the
                                                                      ' FPPrevWeights-weighted sum of the cell's facepoint
                                                                      ' velocities, in the same face order used to gather
                                                                      ' them.
                                                                      For Each cellPoint In slopedCell.MapPoints
                                                                          Dim pIdx = cellPoint.Index
                                                                          ' Pixels with no positive depth are not written at
                                                                          ' all.
                                                                          If clipPixelDepths(pIdx) <= 0 Then Continue For
                                                                          Dim velX As Single = 0.0F
                                                                          Dim velY As Single = 0.0F
                                                                          For i = 0 To count - 1
                                                                              Dim vel = fpLocalVels(i)
                                                                              velX += vel.X * cellPoint.FPPrevWeights(i)
                                                                              velY += vel.Y * cellPoint.FPPrevWeights(i)
                                                                          Next
                                                                          outputX(cellPoint.Index) = velX
                                                                          outputY(cellPoint.Index) = velY
                                                                          ' The magnitude is computed from the blended
                                                                          ' components: X = 3 and Y = 4 give 5.
                                                                          outputMagnitude(cellPoint.Index) = CSng(Math.Sqrt(velX * velX + velY * velY))
                                                                      Next
                                                                  End Sub)
        End Sub

        ''' <summary>
        ''' Blends facepoint velocities and per-side true face velocities for each pixel of the
        ''' sloping cells. The three optional precomputed arrays are reused only when their length
        ''' matches the mesh's face or facepoint count. Otherwise they are rebuilt here, so callers
        ''' can share them across calls to save work.
        ''' </summary>
        Protected Sub Render2D_NodeDonatedWeights(slopedArea As SlopingMeshMap, facePerpendicularValues As Single(), outputX As Single(), outputY As Single(), outputMagnitude As Single(), cellWaterSurface As Single(), clipPixelDepths As Single(), Optional faceWSValues As FaceValues() = Nothing, Optional faceTrueVels As Tuple(Of Vector2D, Vector2D)() = Nothing, Optional fpVels As FacePointVels() = Nothing)
            If slopedArea Is Nothing OrElse slopedArea.Cells.Count = 0 Then Exit Sub

            Dim meshIdx = slopedArea.MeshIndex
            Dim mesh = Me._d2FlowArea.Meshes(meshIdx)

            'Create Sloping Face Values
            If faceWSValues Is Nothing OrElse faceWSValues.Count <> mesh.FaceCount Then faceWSValues = SlopingFactors.ComputeSlopingWSFaceFactors(Me._d2FlowArea, cellWaterSurface, slopedArea)

            'Create Sloping true face Vectors
            If faceTrueVels Is Nothing OrElse faceTrueVels.Count <> mesh.FaceCount Then
                ' The face-velocity method comes from the shared VelocityRenderMode. True face
                ' velocities are always built, because the pixel blend below uses them whatever
                ' the facepoint mode is.
                If SharedData.VelocityRenderMode = VelocityRenderMethod.CIndependent Then
                    faceTrueVels = mesh.ComputeFaceTrueVelocities_CStencilIndependent(faceWSValues, facePerpendicularValues, slopedArea)
                ElseIf SharedData.VelocityRenderMode = VelocityRenderMethod.CAveraged Then
                    faceTrueVels = mesh.ComputeFaceTrueVelocities_CStencilAveraged(faceWSValues, facePerpendicularValues, slopedArea)
                ElseIf SharedData.VelocityRenderMode = VelocityRenderMethod.CandH Then
                    faceTrueVels = mesh.ComputeFaceTrueVelocities_CandHStencil(faceWSValues, facePerpendicularValues, slopedArea)
                Else
                    ' A velocity render mode other than the three handled here ends rendering with
                    ' NotImplementedException.
                    Throw New NotImplementedException
                End If
            End If

            'Create variations on the Velocity
            'Facepoint velocities linked to a Cell.
            If fpVels Is Nothing OrElse fpVels.Count <> mesh.FacePointCount Then
                ' The shared FacePointMode picks between least squares on face-perpendicular
                ' values and averaging the true face velocities. Any other mode throws.
                If FacePointMode = FacePointComputeMethod.FacePerpLeastSquaresWeighted Then
                    'Facepoint velocities linked to a Cell.
                    fpVels = mesh.ComputeSlopingFacepointVelocities_LeastSquares(facePerpendicularValues, faceWSValues, slopedArea)
                ElseIf FacePointMode = FacePointComputeMethod.FaceTrueVelocityWeighted Then
                    'This is Face Perpendicular into <Vector2D, Vector2D> into FacePointVels. True Down from Face Perp into Average True Vel to FacePointVels.
                    fpVels = mesh.ComputeSlopingFacepointVelocities_AvgTrueVels(faceTrueVels, faceWSValues, slopedArea)
                Else
                    Throw New NotImplementedException
                End If

            End If

            'Populate Sloping Cell Values
            Parallel.ForEach(Of SlopingCellMap)(slopedArea.Cells, Sub(slopedCell)
                                                                      Dim mapCellIdx = slopedCell.Index
                                                                      Dim cell = mesh.Cell(mapCellIdx)
                                                                      ' Dry cells are skipped and their pixels left
                                                                      ' unchanged.
                                                                      If cellWaterSurface(mapCellIdx) <= cell.MinimumElevation + Me.MinWSPlotTolerance Then Exit Sub

                                                                      Dim count = cell.Faces.Count
                                                                      'True face velocities on the side of this cell.
                                                                      Dim faceLocalVels(count - 1) As Vector2D
                                                                      For i = 0 To count - 1
                                                                          Dim fidx = cell.Faces(i)
                                                                          ' Each face stores a velocity for each side. Item1
                                                                          ' belongs to cellA and Item2 to the other side, so
                                                                          ' the choice depends on which side this cell is on.
                                                                          If mapCellIdx = mesh.Faces(fidx).cellA Then
                                                                              faceLocalVels(i) = faceTrueVels(fidx).Item1
                                                                          Else
                                                                              faceLocalVels(i) = faceTrueVels(fidx).Item2
                                                                          End If
                                                                      Next

                                                                      'Facepoint velocities for this cell.
                                                                      Dim fpLocalVels(count - 1) As Vector2D
                                                                      For i = 0 To count - 1
                                                                          Dim fidx = cell.Faces(i)
                                                                          Dim fpPrevIdx = mesh.Faces(fidx).GetFPPrev(mapCellIdx)
                                                                          ' The facepoint velocity is looked up the same way
                                                                          ' as in ComputeFromFacePerpValues: the face's
                                                                          ' previous facepoint relative to this cell, at the
                                                                          ' slot of this face.
                                                                          fpLocalVels(i) = fpVels(fpPrevIdx).Velocity(mesh.FacePoints(fpPrevIdx).Faces.IndexOf(fidx))
                                                                      Next

                                                                      ' VelocityWeights holds 2 × count entries: the first
                                                                      ' count weigh facepoint velocities and the next
                                                                      ' count weigh face velocities. For a four-sided
                                                                      ' cell, weights 0–3 go with facepoints and weights
                                                                      ' 4–7 go with faces.
                                                                      For Each cellPoint In slopedCell.MapPoints
                                                                          Dim pIdx = cellPoint.Index
                                                                          ' Pixels with no positive clip depth are skipped.
                                                                          If clipPixelDepths(pIdx) <= 0 Then Continue For
                                                                          Dim velX As Single = 0.0F
                                                                          Dim velY As Single = 0.0F
                                                                          For i = 0 To count - 1
                                                                              Dim vel = fpLocalVels(i)
                                                                              velX += vel.X * cellPoint.VelocityWeights(i)
                                                                              velY += vel.Y * cellPoint.VelocityWeights(i)
                                                                          Next
                                                                          For i = 0 To count - 1
                                                                              Dim vel = faceLocalVels(i)
                                                                              velX += vel.X * cellPoint.VelocityWeights(count + i)
                                                                              velY += vel.Y * cellPoint.VelocityWeights(count + i)
                                                                          Next
                                                                          outputX(pIdx) = velX
                                                                          outputY(pIdx) = velY
                                                                          outputMagnitude(pIdx) = CSng(Math.Sqrt(velX * velX + velY * velY))
                                                                      Next
                                                                  End Sub)
        End Sub

        ''' <summary>
        ''' Shifts every facepoint value of one cell by the same amount, in place, moving their
        ''' average toward the cell water surface by a 1/n share of the gap. Values 10, 12 and 14
        ''' (average 12) with cellWS 15 get +1 each, giving 11, 13 and 15 (average 13).
        ''' </summary>
        Private Shared Sub DownwardAdjustFPValues(cellWS As Single, fpLocalValues As Single())
            Dim fpAvg As Single = 0.0

            'Average of all facepoint values.
            Dim cellFPCount = fpLocalValues.Length
            For i = 0 To cellFPCount - 1
                fpAvg += fpLocalValues(i)
            Next
            ' An empty array makes this 0/0, giving NaN, but then no value exists to change, so
            ' empty input has no effect.
            fpAvg = fpAvg / cellFPCount

            ' The gap is divided by the count again. The average therefore moves only part of the
            ' way, and with one facepoint it moves all the way to cellWS.
            Dim fpAvgDiff = (cellWS - fpAvg) / cellFPCount

            For i = 0 To cellFPCount - 1
                fpLocalValues(i) += fpAvgDiff
            Next
        End Sub

        ''' <summary>
        ''' Water-surface form of the node-donated blend. Each pixel sums the facepoint values
        ''' (first count weights) and this cell's side value of each face (next count weights).
        ''' There is no pixel clip, so every map point of a wet, non-flattened cell is written.
        ''' </summary>
        Protected Sub Render2D_NodeDonatedWeights_WaterSurface(slopedArea As SlopingMeshMap, faceWSValues As FaceValues(), facePointValues As Single()(), cellWaterSurface As Single(), output As Single())
            If slopedArea Is Nothing OrElse slopedArea.Cells.Count = 0 Then Exit Sub

            Dim meshIdx = slopedArea.MeshIndex
            Dim mesh = Me._d2FlowArea.Meshes(meshIdx)

            'Populate Sloping Cell Values
            Parallel.ForEach(Of SlopingCellMap)(slopedArea.Cells, Sub(mapCell)
                                                                      Dim mapCellIdx = mapCell.Index
                                                                      Dim cell = mesh.Cell(mapCellIdx)
                                                                      Dim cellWS As Single = cellWaterSurface(mapCellIdx)
                                                                      If cellWS <= cell.MinimumElevation + Me.MinWSPlotTolerance Then Exit Sub

                                                                      Dim count = cell.Faces.Count
                                                                      ' Starts True and turns False when any face is
                                                                      ' hydraulically connected with a connection other
                                                                      ' than DownhillShallow. This is the same test used
                                                                      ' in the shallow-considerations painter.
                                                                      Dim allHydroConnectedDegraded As Boolean = True
                                                                      Dim faceLocalValues(count - 1) As Single
                                                                      For i = 0 To count - 1
                                                                          Dim fidx = cell.Faces(i)
                                                                          Dim fv = faceWSValues(fidx)
                                                                          ' FaceValues carries one value per side. ValueA is
                                                                          ' used when this cell is the face's cellA, and
                                                                          ' ValueB otherwise.
                                                                          If mapCellIdx = mesh.Faces(fidx).cellA Then
                                                                              faceLocalValues(i) = fv.ValueA
                                                                          Else
                                                                              faceLocalValues(i) = fv.ValueB
                                                                          End If
                                                                          If fv.IsHydraulicallyConnected And fv.HydraulicConnection <> HydraulicConnection.DownhillShallow Then
                                                                              allHydroConnectedDegraded = False
                                                                          End If
                                                                      Next

                                                                      ' When the shared mode is ReduceToHorizontal and
                                                                      ' every face qualifies, the whole cell is painted
                                                                      ' flat at its water surface.
                                                                      If SharedData.ShallowBehaviorMode = SharedData.ShallowBehavior.ReduceToHorizontal AndAlso allHydroConnectedDegraded Then
                                                                          'Force the point to the same value as the cell
                                                                          For Each cellPoint In mapCell.MapPoints
                                                                              output(cellPoint.Index) = cellWS
                                                                          Next
                                                                          ' Inside the ForEach lambda, Return ends only the
                                                                          ' current cell. The other cells keep running.
                                                                          Return 'break from this interation.
                                                                      End If

                                                                      Dim fpValues(count - 1) As Single
                                                                      For i = 0 To count - 1
                                                                          Dim fidx = cell.Faces(i)
                                                                          Dim fpPrevIdx = mesh.Faces(fidx).GetFPPrev(mapCellIdx)
                                                                          ' facePointValues is jagged: the first index is the
                                                                          ' facepoint and the second is the position of the
                                                                          ' face in that facepoint's face list.
                                                                          fpValues(i) = facePointValues(fpPrevIdx)(mesh.FacePoints(fpPrevIdx).Faces.IndexOf(fidx))
                                                                      Next

                                                                      ' Adjust facepoint values.
                                                                      If SharedData.FacepointAdjustmentMode = SharedData.FacepointAdjustmentMethod.DragAverage Then
                                                                          ' The shared DragAverage mode shifts the gathered
                                                                          ' facepoint values toward cellWS before the pixels
                                                                          ' are blended.
                                                                          DownwardAdjustFPValues(cellWS, fpValues)
                                                                      End If

                                                                      ' The blend uses the same two-part VelocityWeights
                                                                      ' layout as the velocity painter, applied here to
                                                                      ' scalar values.
                                                                      For Each cellPoint In mapCell.MapPoints
                                                                          Dim pIdx = cellPoint.Index
                                                                          Dim value As Single = 0.0F
                                                                          For i = 0 To count - 1
                                                                              value += fpValues(i) * cellPoint.VelocityWeights(i)
                                                                          Next
                                                                          For i = 0 To count - 1
                                                                              value += faceLocalValues(i) * cellPoint.VelocityWeights(count + i)
                                                                          Next
                                                                          output(pIdx) = value
                                                                      Next
                                                                  End Sub)
        End Sub

        ''' <summary>
        ''' Runs the same steps as the water-surface variant: per-side face values, the shallow
        ''' test, gathering facepoint values, optional DragAverage shift and the two-part weight
        ''' blend. Under ReduceToHorizontal it also writes cellWS itself into the output, whatever
        ''' quantity the other values carry.
        ''' </summary>
        Protected Sub Render2D_NodeDonatedWeights_Arbitrary(slopedArea As SlopingMeshMap, faceWSValues As FaceValues(), facePointValues As Single()(), cellWaterSurface As Single(), output As Single())
            If slopedArea Is Nothing OrElse slopedArea.Cells.Count = 0 Then Exit Sub

            Dim meshIdx = slopedArea.MeshIndex
            Dim mesh = Me._d2FlowArea.Meshes(meshIdx)

            'Populate Sloping Cell Values
            Parallel.ForEach(Of SlopingCellMap)(slopedArea.Cells, Sub(mapCell)
                                                                      Dim mapCellIdx = mapCell.Index
                                                                      Dim cell = mesh.Cell(mapCellIdx)
                                                                      Dim cellWS = cellWaterSurface(mapCellIdx)
                                                                      If cellWS <= cell.MinimumElevation + Me.MinWSPlotTolerance Then Exit Sub

                                                                      Dim count = cell.Faces.Count
                                                                      Dim allHydroConnectedDegraded As Boolean = True
                                                                      Dim faceLocalValues(count - 1) As Single
                                                                      For i = 0 To count - 1
                                                                          Dim fidx = cell.Faces(i)
                                                                          Dim fv = faceWSValues(fidx)
                                                                          If mapCellIdx = mesh.Faces(fidx).cellA Then
                                                                              faceLocalValues(i) = fv.ValueA
                                                                          Else
                                                                              faceLocalValues(i) = fv.ValueB
                                                                          End If
                                                                          If fv.IsHydraulicallyConnected And fv.HydraulicConnection <> HydraulicConnection.DownhillShallow Then
                                                                              allHydroConnectedDegraded = False
                                                                          End If
                                                                      Next

                                                                      If SharedData.ShallowBehaviorMode = SharedData.ShallowBehavior.ReduceToHorizontal AndAlso allHydroConnectedDegraded Then
                                                                          For Each mapPoint In mapCell.MapPoints
                                                                              output(mapPoint.Index) = cellWS
                                                                          Next
                                                                          Exit Sub
                                                                      End If

                                                                      'Existing method for Paint Weight
                                                                      Dim fpValues(count - 1) As Single
                                                                      For i = 0 To count - 1
                                                                          Dim fidx = cell.Faces(i)
                                                                          Dim fpPrevIdx = mesh.Faces(fidx).GetFPPrev(mapCellIdx)
                                                                          fpValues(i) = facePointValues(fpPrevIdx)(mesh.FacePoints(fpPrevIdx).Faces.IndexOf(fidx))
                                                                      Next

                                                                      If SharedData.FacepointAdjustmentMode = SharedData.FacepointAdjustmentMethod.DragAverage Then
                                                                          DownwardAdjustFPValues(cellWS, fpValues)
                                                                      End If

                                                                      'Map Points have precomputed link with one or more cells.
                                                                      For Each mapPoint In mapCell.MapPoints
                                                                          Dim mapPointIdx = mapPoint.Index
                                                                          Dim value As Single = 0.0F
                                                                          For i = 0 To count - 1
                                                                              value += fpValues(i) * mapPoint.VelocityWeights(i)
                                                                          Next
                                                                          For i = 0 To count - 1
                                                                              value += faceLocalValues(i) * mapPoint.VelocityWeights(count + i)
                                                                          Next
                                                                          output(mapPointIdx) = value
                                                                      Next
                                                                  End Sub)

        End Sub

        ''' <summary>
        ''' Gives each pixel of a wet sloping cell the value of one face: the face with the largest
        ''' face weight in the second half of VelocityWeights. No blending happens, so values step
        ''' at the face boundaries.
        ''' </summary>
        Protected Sub Render2D_NodeDonatedWeights_FaceTriangles(slopedArea As SlopingMeshMap, faceValues As Single(), cellWaterSurface As Single(), output As Single(), clipPixelDepths As Single())
            If slopedArea Is Nothing OrElse slopedArea.Cells.Count = 0 Then Exit Sub

            Dim meshIdx = slopedArea.MeshIndex
            Dim mesh = Me._d2FlowArea.Meshes(meshIdx)

            'Populate Sloping Cell Values
            Parallel.ForEach(Of SlopingCellMap)(slopedArea.Cells, Sub(mapCell)
                                                                      Dim mapCellIdx = mapCell.Index
                                                                      Dim cell = mesh.Cell(mapCellIdx)
                                                                      Dim cellWaterSurfaceVal = cellWaterSurface(mapCellIdx)
                                                                      If cellWaterSurfaceVal <= cell.MinimumElevation + Me.MinWSPlotTolerance Then Exit Sub

                                                                      Dim numberOfFaces As Integer = cell.Faces.Count

                                                                      'Single value paint of the output image.
                                                                      For Each cellPoint In mapCell.MapPoints
                                                                          Dim cellPointIdx = cellPoint.Index
                                                                          ' The pixel clip here compares against
                                                                          ' MinWSPlotTolerance rather than zero, so very
                                                                          ' shallow pixels are also left unwritten.
                                                                          If clipPixelDepths(cellPointIdx) <= Me.MinWSPlotTolerance Then Continue For
                                                                          Dim strongest As Single = 0.0
                                                                          Dim strongestIdx As Integer = 0
                                                                          ' Only a strictly greater weight replaces the
                                                                          ' current best, so ties keep the earlier face. If
                                                                          ' every face weight is 0 or less, the first face of
                                                                          ' the cell is used.
                                                                          For i = 0 To numberOfFaces - 1
                                                                              Dim strength = cellPoint.VelocityWeights(numberOfFaces + i)
                                                                              If strength > strongest Then
                                                                                  strongest = strength
                                                                                  strongestIdx = i
                                                                              End If
                                                                          Next
                                                                          Dim faceIdx = cell.Faces(strongestIdx)
                                                                          ' Single Value per point.
                                                                          output(cellPointIdx) = faceValues(faceIdx)
                                                                      Next
                                                                  End Sub)
        End Sub

        ''' <summary>
        ''' Blends a cell's facepoint values per pixel with FPPrevWeights, leaving out values equal
        ''' to -9999. Weights are not renormalised: values 5, -9999 and 7 with weights 0.5, 0.3 and
        ''' 0.2 give 2.5 + 1.4 = 3.9.
        ''' </summary>
        Private Shared Sub FacepointWeightedPaint(slopedCell As SlopingCellMap, fpLocalValues As Single(), output As Single(), Optional clipPixelDepth As Single() = Nothing)
            For Each cellPoint In slopedCell.MapPoints
                'If this is a good point write this otherwise get out.
                If clipPixelDepth IsNot Nothing AndAlso clipPixelDepth(cellPoint.Index) <= 0 Then Continue For
                Dim val As Single = 0.0
                Dim count As Integer = 0
                For i = 0 To fpLocalValues.Count - 1
                    Dim wsel = fpLocalValues(i)
                    If wsel <> -9999 Then
                        count += 1
                        val += cellPoint.FPPrevWeights(i) * wsel
                    End If
                Next
                ' If every facepoint value is -9999, the pixel is left untouched, not set to 0.
                If count > 0 Then
                    output(cellPoint.Index) = val
                End If
            Next
        End Sub

        ''' <summary>
        ''' Vector counterpart: NoData vectors are left out of the sum, and a pixel with no usable
        ''' facepoint keeps its earlier value.
        ''' </summary>
        Private Shared Sub FacepointWeightedPaint(slopedCell As SlopingCellMap, fpLocalValues As Vector2D(), output As Vector2D(), Optional clipPixelDepth As Single() = Nothing)
            For Each cellPoint In slopedCell.MapPoints
                'If this is a good point write this otherwise get out.
                If clipPixelDepth IsNot Nothing AndAlso clipPixelDepth(cellPoint.Index) <= 0 Then Continue For
                Dim val As Vector2D = New Vector2D()
                Dim count As Integer = 0
                For i = 0 To fpLocalValues.Count - 1
                    Dim vel = fpLocalValues(i)
                    If vel <> Vector2D.NoData Then
                        count += 1
                        val += cellPoint.FPPrevWeights(i) * vel
                    End If
                Next
                If count > 0 Then
                    output(cellPoint.Index) = val
                End If
            Next
        End Sub

        ''' <summary>
        ''' Same sentinel and clip rules as the scalar blend, but the pixels of one cell are split
        ''' into SmartFor chunks. Each pixel writes only its own output slot.
        ''' </summary>
        Private Shared Sub FacepointWeightedPaintParallel(slopedCell As SlopingCellMap, fpLocalValues As Single(), output As Single(), Optional clipPixelDepth As Single() = Nothing)
            Utility.Parallel.SmartFor(slopedCell.MapPoints.Count,
                             Sub(start, finish)
                                 For piIdx = start To finish
                                     Dim cellPoint = slopedCell.MapPoints(piIdx)
                                     'If this is a good point write this otherwise get out.
                                     If clipPixelDepth IsNot Nothing AndAlso clipPixelDepth(cellPoint.Index) <= 0 Then Continue For
                                     Dim val As Single = 0.0
                                     Dim count As Integer = 0
                                     For i = 0 To fpLocalValues.Count - 1
                                         Dim wsel = fpLocalValues(i)
                                         If wsel <> -9999 Then
                                             count += 1
                                             val += cellPoint.FPPrevWeights(i) * wsel
                                         End If
                                     Next
                                     If count > 0 Then
                                         output(cellPoint.Index) = val
                                     End If
                                 Next
                             End Sub,
                             256)
        End Sub

        ''' <summary>
        ''' Writes the X and Y components of the blended vector into two separate Single arrays.
        ''' Pixels whose facepoints are all NoData are skipped.
        ''' </summary>
        Private Sub FacepointWeightedPaint(slopedCell As SlopingCellMap, fpLocalValues As Vector2D(), output1 As Single(), output2 As Single(), Optional clipPixelDepth As Single() = Nothing)
            For Each cellPoint In slopedCell.MapPoints
                'If this is a good point write this otherwise get out.
                If clipPixelDepth IsNot Nothing AndAlso clipPixelDepth(cellPoint.Index) <= 0 Then Continue For
                Dim val1 As Single = 0.0
                Dim val2 As Single = 0.0
                Dim count As Integer = 0
                For i = 0 To fpLocalValues.Count - 1
                    Dim vel = fpLocalValues(i)
                    If vel <> Vector2D.NoData Then
                        count += 1
                        val1 += cellPoint.FPPrevWeights(i) * vel.X
                        val2 += cellPoint.FPPrevWeights(i) * vel.Y
                    End If
                Next
                If count > 0 Then
                    output1(cellPoint.Index) = val1
                    output2(cellPoint.Index) = val2
                End If
            Next
        End Sub

        ''' <summary>
        ''' For flat cells, MapPoints holds output indices directly. Without a clip array, every
        ''' listed pixel is written. With one, only pixels with a positive depth are written.
        ''' </summary>
        Protected Shared Sub SimplePaint(Of T)(flatCell As FlatCellMap, value As T, output As T(), clipPixelDepth As Single())
            If clipPixelDepth Is Nothing Then
                SimplePaint(flatCell, value, output)
                Exit Sub
            End If

            For Each mi In flatCell.MapPoints
                If clipPixelDepth(mi) > 0 Then
                    output(mi) = value
                End If
            Next
        End Sub

        ''' <summary>
        ''' Writes the value to every listed pixel, with no depth test.
        ''' </summary>
        Protected Shared Sub SimplePaint(Of T)(flatCell As FlatCellMap, value As T, output As T())
            For Each mi In flatCell.MapPoints
                output(mi) = value
            Next
        End Sub

        ''' <summary>
        ''' In a sloping cell, map points are objects, and their Index field is the output slot.
        ''' Clipping follows the same rule as the flat form.
        ''' </summary>
        Protected Shared Sub SimplePaint(slopedCell As SlopingCellMap, value As Single, output As Single(), clipPixelDepth As Single())
            If clipPixelDepth Is Nothing Then
                SimplePaint(slopedCell, value, output)
                Exit Sub
            End If

            For Each cellPoint In slopedCell.MapPoints
                If clipPixelDepth(cellPoint.Index) > 0 Then
                    output(cellPoint.Index) = value
                End If
            Next
        End Sub

        Protected Shared Sub SimplePaint(slopedCell As SlopingCellMap, value As Single, output As Single())
            For Each cellPoint In slopedCell.MapPoints
                output(cellPoint.Index) = value
            Next
        End Sub

        ''' <summary>
        ''' Writes X, Y and the Euclidean magnitude of one cell vector to each covered pixel. A
        ''' Nothing clip array means every pixel is written.
        ''' </summary>
        Private Shared Sub SimplePaint(flatCell As FlatCellMap, value As Vector2D, outputX As Single(), outputY As Single(), outputMagnitude As Single(), Optional clipPixelDepth As Single() = Nothing)
            For Each mi In flatCell.MapPoints
                If clipPixelDepth Is Nothing OrElse clipPixelDepth(mi) > 0 Then
                    Dim velX = value.X
                    Dim velY = value.Y
                    outputX(mi) = velX
                    outputY(mi) = velY
                    outputMagnitude(mi) = (CType(Math.Sqrt(velX * velX + velY * velY), Single))
                End If
            Next
        End Sub

#End Region

#Region "Data Pre-Loading"

        ''' <summary>
        ''' Called from the constructor after the results file is known to exist. It rebuilds the
        ''' same interpolation-surface feature table that the constructor already requested.
        ''' </summary>
        Private Sub LoadGeometryData()
            'Geometry
            Me._geometry.XSInterpolationSurface.FeatureTable()
        End Sub

        ''' <summary>
        ''' Builds the water-surface dataset paths for the run type. Unsteady runs get maximum,
        ''' minimum and time-series paths for the cross-section, storage-area and per-mesh 2D
        ''' outputs. Steady runs get only profile paths. A run flagged as neither returns an empty
        ''' Names object.
        ''' </summary>
        Protected Function GetWaterSurfaceDatasetNames() As Names
            Dim WaterSurfaceDatasetNames As New Names
            If Me._result.UnsteadyHydraulics Then
                WaterSurfaceDatasetNames.Max1D = "Results/Unsteady/Output/Output Blocks/Base Output/Summary Output/Cross Sections/Maximum Water Surface"
                WaterSurfaceDatasetNames.Max1DRow = 0
                WaterSurfaceDatasetNames.MaxSA = "Results/Unsteady/Output/Output Blocks/Base Output/Summary Output/Storage Areas/Maximum Water Surface"
                WaterSurfaceDatasetNames.MaxSARow = 0
                ' 2D paths are built per mesh from _d2FlowAreaNames, so their order matches the
                ' mesh indices used elsewhere.
                WaterSurfaceDatasetNames.Max2D = RasMapperLib.Names.ResultsDatasets.Unsteady.SummaryOutput.FlowAreas.MaxWaterSurface.Name(Me._d2FlowAreaNames)
                WaterSurfaceDatasetNames.Max2DRow = 0

                WaterSurfaceDatasetNames.Min1D = "Results/Unsteady/Output/Output Blocks/Base Output/Summary Output/Cross Sections/Minimum Water Surface"
                WaterSurfaceDatasetNames.Min1DRow = 0
                WaterSurfaceDatasetNames.MinSA = "Results/Unsteady/Output/Output Blocks/Base Output/Summary Output/Storage Areas/Minimum Water Surface"
                WaterSurfaceDatasetNames.MinSARow = 0
                WaterSurfaceDatasetNames.Min2D = RasMapperLib.Names.ResultsDatasets.Unsteady.SummaryOutput.FlowAreas.MinWaterSurface.Name(Me._d2FlowAreaNames)
                WaterSurfaceDatasetNames.Min2DRow = 0
                WaterSurfaceDatasetNames.Profile1D = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Cross Sections/Water Surface"
                WaterSurfaceDatasetNames.ProfileSA = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Storage Areas/Water Surface"
                WaterSurfaceDatasetNames.Profile2D = RasMapperLib.Names.ResultsDatasets.Unsteady.TimeSeriesOutput.FlowAreas.WaterSurface(Me._d2FlowAreaNames)
            ElseIf Me._result.SteadyHydraulics Then
                ' Steady results have no 2D water-surface profile, so Profile2D is set to Nothing
                ' explicitly. Callers must check it before reading.
                WaterSurfaceDatasetNames.Profile1D = "Results/Steady/Output/Output Blocks/Base Output/Steady Profiles/Cross Sections/Water Surface"
                WaterSurfaceDatasetNames.ProfileSA = "Results/Steady/Output/Output Blocks/Base Output/Steady Profiles/Storage Areas/Water Surface"
                WaterSurfaceDatasetNames.Profile2D = Nothing
            End If
            Return WaterSurfaceDatasetNames
        End Function

        ''' <summary>
        ''' All three ByRef outputs are replaced with new Names objects on every call, even when the
        ''' run is neither unsteady nor steady. Callers therefore never see their earlier objects.
        ''' </summary>
        Protected Sub GetVelocityDatasetNames(ByRef velNames As Names, ByRef flowNames As Names, ByRef wsNames As Names)

            velNames = New Names()
            flowNames = New Names
            wsNames = New Names

            If Me._result.UnsteadyHydraulics Then
                'Load 1D Summary Info.
                velNames.Max1D = "Results/Unsteady/Output/Output Blocks/Base Output/Summary Output/Cross Sections/Maximum Velocity Flow Distribution"
                velNames.Max1DRow = 0

                wsNames.Max1D = "Results/Unsteady/Output/Output Blocks/Base Output/Summary Output/Cross Sections/Maximum Water Surface"
                wsNames.Max1DRow = 0

                ''''''Velocities
                'Load 2D Summary Info.
                velNames.Max2D = RasMapperLib.Names.ResultsDatasets.Unsteady.SummaryOutput.FlowAreas.MaxFaceVelocity.Name(Me._d2FlowAreaNames)
                velNames.Max2DRow = 0

                wsNames.Max2D = RasMapperLib.Names.ResultsDatasets.Unsteady.SummaryOutput.FlowAreas.MaxWaterSurface.Name(Me._d2FlowAreaNames)
                wsNames.Max2DRow = 0

                '''''' Minimums
                'Load 1D min summary info.
                velNames.Min1D = "Results/Unsteady/Output/Output Blocks/Base Output/Summary Output/Cross Sections/Minimum Velocity Flow Distribution"
                velNames.Min1DRow = 0
                'Don't use the WSEL. It is attached to the minimum channel velocity. Not the min vel of the cross section.
                wsNames.Min1D = "Results/Unsteady/Output/Output Blocks/Base Output/Summary Output/Cross Sections/Minimum Channel Velocity"
                wsNames.Min1DRow = 1

                'Load 2D min Summary info.
                velNames.Min2D = RasMapperLib.Names.ResultsDatasets.Unsteady.SummaryOutput.FlowAreas.MinFaceVelocity.Name(Me._d2FlowAreaNames)
                velNames.Min2DRow = 0

                wsNames.Min2D = RasMapperLib.Names.ResultsDatasets.Unsteady.SummaryOutput.FlowAreas.MinWaterSurface.Name(Me._d2FlowAreaNames)
                wsNames.Min2DRow = 0

                ''''''Flows
                'Load 1D time series for Flow and Water Surface.
                flowNames.Profile1D = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Cross Sections/Flow"
                wsNames.Profile1D = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Cross Sections/Water Surface"

                'Load 2D time series for Velocity and Water Surface.
                wsNames.Profile2D = RasMapperLib.Names.ResultsDatasets.Unsteady.TimeSeriesOutput.FlowAreas.WaterSurface(Me._d2FlowAreaNames)
                ' The 2D time-series velocity is per-face data, as the FaceVelocity name builder
                ' implies, while its water-surface companion above is built by the WaterSurface
                ' builder.
                velNames.Profile2D = RasMapperLib.Names.ResultsDatasets.Unsteady.TimeSeriesOutput.FlowAreas.FaceVelocity(Me._d2FlowAreaNames)

            ElseIf Me._result.SteadyHydraulics Then
                ' Steady runs set only flow and water-surface profile paths. All velocity names
                ' stay empty.
                wsNames.Profile1D = "Results/Steady/Output/Output Blocks/Base Output/Steady Profiles/Cross Sections/Water Surface"
                flowNames.Profile1D = "Results/Steady/Output/Output Blocks/Base Output/Steady Profiles/Cross Sections/Flow"
            End If
        End Sub

        ''' <summary>
        ''' Only unsteady runs get channel and total velocity time-series paths. Otherwise both
        ''' outputs are returned empty.
        ''' </summary>
        Protected Sub GetVelocity1DDatasetNames(ByRef velChanNames As Names, ByRef velTotalNames As Names)

            velChanNames = New Names()
            velTotalNames = New Names

            If Me._result.UnsteadyHydraulics Then
                velChanNames.Profile1D = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Cross Sections/Velocity Channel"
                velTotalNames.Profile1D = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Cross Sections/Velocity Total"
            End If
        End Sub

        ''' <summary>
        ''' Fills flow and matching water-surface dataset paths for cross sections by run type. In
        ''' the summary entries, the water-surface names point into the flow datasets at a different
        ''' row.
        ''' </summary>
        Protected Sub GetFlowDatasetNames(ByRef flowNames As Names, ByRef wsNames As Names)
            flowNames = New Names
            wsNames = New Names

            If Me._result.UnsteadyHydraulics Then
                'Load 1D Summary Info.
                flowNames.Max1D = "Results/Unsteady/Output/Output Blocks/Base Output/Summary Output/Cross Sections/Maximum Flow"
                flowNames.Max1DRow = 0
                ' The water-surface name reuses the Maximum Flow dataset with row 1, while the
                ' flow name reads row 0 of that same dataset. The Min entries below follow the
                ' same pattern.
                wsNames.Max1D = "Results/Unsteady/Output/Output Blocks/Base Output/Summary Output/Cross Sections/Maximum Flow"
                wsNames.Max1DRow = 1

                'Load 1D min summary info.
                flowNames.Min1D = "Results/Unsteady/Output/Output Blocks/Base Output/Summary Output/Cross Sections/Minimum Flow"
                flowNames.Min1DRow = 0
                wsNames.Min1D = "Results/Unsteady/Output/Output Blocks/Base Output/Summary Output/Cross Sections/Minimum Flow"
                wsNames.Min1DRow = 1

                ''''''Flows
                'Load 1D time series for Flow and Water Surface.
                flowNames.Profile1D = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Cross Sections/Flow"
                wsNames.Profile1D = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Cross Sections/Water Surface"


            ElseIf Me._result.SteadyHydraulics Then
                flowNames.Profile1D = "Results/Steady/Output/Output Blocks/Base Output/Steady Profiles/Cross Sections/Flow"
                wsNames.Profile1D = "Results/Steady/Output/Output Blocks/Base Output/Steady Profiles/Cross Sections/Water Surface"

            End If
        End Sub

        ''' <summary>
        ''' Only unsteady runs fill these. They give the per-mesh water-surface path and the two
        ''' per-mesh face Laplacian component paths, and steady runs get three empty Names.
        ''' </summary>
        Protected Sub GetLPSurfaceDatasetNames(ByRef wsNames As Names, ByRef lpUNames As Names, ByRef lpVNames As Names)

            wsNames = New Names
            lpUNames = New Names
            lpVNames = New Names

            If Me._result.UnsteadyHydraulics Then
                'Load 2D time series for Velocity and Water Surface.
                wsNames.Profile2D = RasMapperLib.Names.ResultsDatasets.Unsteady.TimeSeriesOutput.FlowAreas.WaterSurface(Me._d2FlowAreaNames)
                lpUNames.Profile2D = RasMapperLib.Names.ResultsDatasets.Unsteady.TimeSeriesOutput.FlowAreas.FaceLaplacianU(Me._d2FlowAreaNames)
                lpVNames.Profile2D = RasMapperLib.Names.ResultsDatasets.Unsteady.TimeSeriesOutput.FlowAreas.FaceLaplacianV(Me._d2FlowAreaNames)
            End If
        End Sub

        ''' <summary>
        ''' Collects both end facepoints of every face listed in the sloping map, with the HashSet
        ''' removing shared endpoints. The list order is not sorted. A missing map or empty face
        ''' list returns Nothing rather than an empty list.
        ''' </summary>
        Protected Function Get1RingFPsAroundFaces(mesh As MeshFV2D, slopedArea As SlopingMeshMap) As List(Of Integer)
            If slopedArea Is Nothing OrElse slopedArea.UniqueFaces.IsNullOrEmpty Then Return Nothing
            Dim uniqueFPs As New HashSet(Of Integer)
            For Each fIdx In slopedArea.UniqueFaces
                Dim face = mesh.Faces(fIdx)
                uniqueFPs.Add(face.fpA)
                uniqueFPs.Add(face.fpB)
            Next
            Return uniqueFPs.ToList
        End Function

#End Region

#Region "TimeSeries Data Access"

        ''' <summary>
        ''' Prepares one series per input of the map points, each set to initialValue across as many
        ''' slots as there are profile names.
        ''' </summary>
        Protected Sub TimeSeriesInitialize(Of T As Structure)(mps As RASGeometryMapPoints, initialValue As T, ByRef array As T()())
            ' The outer array is rebuilt only when its length differs from InputCount. With a
            ' matching length, the existing inner arrays are handed to ArraySetAll again.
            If array Is Nothing OrElse array.Count <> mps.InputCount Then
                ReDim array(mps.InputCount - 1)

            End If

            Dim initialSize = Me._result.ProfileNames.Count
            For mapPointIdx = 0 To mps.InputCount - 1
                Utility.Math.ArraySetAll(array(mapPointIdx), initialValue, initialSize)
            Next
        End Sub

        ''' <summary>
        ''' Reads one row (for example, one time step) of each mapped mesh's dataset through the row
        ''' cache. The returned array has one slot per dataset, and meshes not covered by the map
        ''' points stay Nothing, so callers must test each slot.
        ''' </summary>
        Protected Function ReadMappedMeshProfile(meshDatasets As List(Of String), readRow As Integer, rowCache As H5Assist.Caching.H5RowCache(Of Single), Optional mps As RASGeometryMapPoints = Nothing) As Single()()
            If meshDatasets Is Nothing OrElse meshDatasets.Count = 0 Then Return Nothing

            Dim mappedMeshSeriesData(meshDatasets.Count - 1)() As Single
            Dim meshes As List(Of Integer)
            If mps IsNot Nothing Then
                meshes = mps.AllMappedMeshIndexes().ToList
            Else
                ' Without map points, every mesh up to the count of _d2FlowAreaNames is read, so
                ' meshDatasets must have at least that many entries.
                meshes = Enumerable.Range(0, Me._d2FlowAreaNames.Count).ToList
            End If

            For Each meshIdx In meshes
                mappedMeshSeriesData(meshIdx) = rowCache.EnsureGetRow(meshDatasets(meshIdx), readRow)
            Next
            Return mappedMeshSeriesData
        End Function

        Protected Function ReadMappedXSProfile(mps As RASGeometryMapPoints, dataset As String, rowCache As H5Assist.Caching.H5RowCache(Of Single)) As Dictionary(Of Integer, Single())
            Dim xsProfiles As New Dictionary(Of Integer, Single())
            For Each interpSurface In mps.MappedXSISs
                Dim xisId = interpSurface.ID
                Dim upXSId = Me._XSIS.GetUpstreamXSID(xisId)
                Dim dnXSId = Me._XSIS.GetDownstreamXSID(xisId)
                ' Adjacent surfaces share boundary ids, so each id is read once: surfaces bounded
                ' by ids 3–4 and 4–5 cause three reads, not four. The id also serves as the row
                ' index in the dataset.
                If Not xsProfiles.ContainsKey(upXSId) Then xsProfiles(upXSId) = rowCache.EnsureGetRow(dataset, upXSId)
                If Not xsProfiles.ContainsKey(dnXSId) Then xsProfiles(dnXSId) = rowCache.EnsureGetRow(dataset, dnXSId)
            Next
            Return xsProfiles
        End Function

        ''' <summary>
        ''' Reads a row for every feature id from 0 to FeatureCount - 1, whatever the map covers.
        ''' </summary>
        Protected Function ReadMappedXSProfile(dataset As String, rowCache As H5Assist.Caching.H5RowCache(Of Single)) As Dictionary(Of Integer, Single())
            Dim xsProfiles As New Dictionary(Of Integer, Single())
            For xsId = 0 To Me._XS.FeatureCount - 1
                xsProfiles(xsId) = rowCache.EnsureGetRow(dataset, xsId)
            Next
            Return xsProfiles
        End Function

        ''' <summary>
        ''' Same id collection as the profile reader, but it reads whole columns through the column
        ''' cache. Each entry is therefore one id's values across all rows.
        ''' </summary>
        Protected Function ReadMappedXSTimeseries(mps As RASGeometryMapPoints, dataset As String, colCache As H5Assist.Caching.H5ColumnCache(Of Single)) As Dictionary(Of Integer, Single())
            Dim XSTimeSeries As New Dictionary(Of Integer, Single())
            For Each interpSurface In mps.MappedXSISs
                Dim xisId = interpSurface.ID
                Dim upXSId = Me._XSIS.GetUpstreamXSID(xisId)
                Dim dnXSId = Me._XSIS.GetDownstreamXSID(xisId)
                If Not XSTimeSeries.ContainsKey(upXSId) Then XSTimeSeries(upXSId) = colCache.EnsureGetColumn(dataset, upXSId)
                If Not XSTimeSeries.ContainsKey(dnXSId) Then XSTimeSeries(dnXSId) = colCache.EnsureGetColumn(dataset, dnXSId)
            Next
            Return XSTimeSeries
        End Function

        ''' <summary>
        ''' Reads one column per requested index into a dictionary keyed by column. A repeated index
        ''' is simply read again and stored under the same key.
        ''' </summary>
        Public Function ReadTimeSeries(Of T As Structure)(dataset As String, columns As IEnumerable(Of Integer), Optional colCache As H5Assist.Caching.H5ColumnCache(Of T) = Nothing) As Dictionary(Of Integer, T())
            ' Without a caller-supplied cache, a new cache on the post-process file is created for
            ' each call, so separate calls share nothing cached.
            If colCache Is Nothing Then colCache = New H5Assist.Caching.H5ColumnCache(Of T)(Me._postProcessFilename)
            Dim timeSeries As New Dictionary(Of Integer, T())
            For Each col In columns
                timeSeries(col) = colCache.EnsureGetColumn(dataset, col)
            Next
            Return timeSeries
        End Function

        Public Function ReadTimeSeries(Of T As Structure)(dataset As String, column As Integer, Optional colCache As H5Assist.Caching.H5ColumnCache(Of T) = Nothing) As T()
            If colCache Is Nothing Then colCache = New H5Assist.Caching.H5ColumnCache(Of T)(Me._postProcessFilename)
            Return colCache.EnsureGetColumn(dataset, column)
        End Function

        ''' <summary>
        ''' One column per mapped storage-area map, keyed by its ID, which also serves as the column
        ''' index.
        ''' </summary>
        Protected Function ReadMappedSATimeseries(mps As RASGeometryMapPoints, dataset As String, colCache As H5Assist.Caching.H5ColumnCache(Of Single)) As Dictionary(Of Integer, Single())
            Dim SATimeSeries As New Dictionary(Of Integer, Single())
            For Each saMap In mps.MappedSAs
                SATimeSeries(saMap.ID) = colCache.EnsureGetColumn(dataset, saMap.ID)
            Next
            Return SATimeSeries
        End Function

        ''' <summary>
        ''' Map the cells to the data indices 
        ''' and return the 2D dictionary for easy access...
        ''' key is mesh index in d2flowarea, and then the second 
        ''' dictionary is the cell index and the xyz index for the 
        ''' 3D time series.
        ''' </summary>
        Protected Function ReadMapped2DCellTimeseries(mps As RASGeometryMapPoints, meshDatasets As List(Of String), colCache As H5Assist.Caching.H5ColumnCache(Of Single)) As Dictionary(Of Integer, Dictionary(Of Integer, Single()))

            ' A cell that appears more than once under a mesh is fetched again and written to the
            ' same key, so the final dictionary has one entry per distinct cell.
            Dim timeSeries As New Dictionary(Of Integer, Dictionary(Of Integer, Single()))

            For Each meshIdx In mps.AllMappedMeshIndexes
                Dim meshSeries As New Dictionary(Of Integer, Single())
                For Each flatCell In mps.AllMappedCells(meshIdx)
                    meshSeries(flatCell.Index) = colCache.EnsureGetColumn(meshDatasets(meshIdx), flatCell.Index)
                Next
                timeSeries(meshIdx) = meshSeries
            Next
            Return timeSeries
        End Function

        ''' <summary>
        ''' Read the cells and their neighboring facepoint bound faces.
        ''' </summary>
        Protected Function ReadMappedAndConnected2DCellTimeseries(mps As RASGeometryMapPoints, meshDatasets As List(Of String), colCache As H5Assist.Caching.H5ColumnCache(Of Single)) As Dictionary(Of Integer, Dictionary(Of Integer, Single()))
            ' Besides each mapped cell's own column, it fetches the columns of the cells reached
            ' through the faces around each of that cell's facepoints. This gives callers the
            ' neighbours' series as well.
            Dim timeSeries As New Dictionary(Of Integer, Dictionary(Of Integer, Single()))
            For Each meshIdx In mps.AllMappedMeshIndexes
                Dim mesh = Me._d2FlowArea.Meshes(meshIdx)
                Dim meshSeries As New Dictionary(Of Integer, Single())

                For Each flatCell In mps.AllMappedCells(meshIdx)
                    Dim flatCellIdx = flatCell.Index
                    If Not meshSeries.ContainsKey(flatCellIdx) Then meshSeries(flatCellIdx) = colCache.EnsureGetColumn(meshDatasets(meshIdx), flatCellIdx)

                    'Cycle through all the facepoints with in the cell
                    For Each fpIdx In mesh.CellFacePoints(flatCellIdx)
                        Dim fp = mesh.FacePoints(fpIdx)
                        'Look at each attached face.
                        For Each faceIdx In fp.Faces
                            Dim face = mesh.Faces(faceIdx)
                            Dim nextCellIdx As Integer = -1
                            ' For each face at the facepoint, cellA is taken when the facepoint is
                            ' the face's fpA, and cellB otherwise. This picks the cell on one side
                            ' as the facepoint is circled.
                            If face.fpA = fpIdx Then
                                nextCellIdx = face.cellA
                            Else
                                nextCellIdx = face.cellB
                            End If
                            ' A neighbour index of -1 means there is no cell on that side, so
                            ' nothing is read.
                            If nextCellIdx <> -1 Then
                                If Not meshSeries.ContainsKey(nextCellIdx) Then meshSeries(nextCellIdx) = colCache.EnsureGetColumn(meshDatasets(meshIdx), nextCellIdx)
                            End If
                        Next

                    Next
                    ' The same dictionary object is stored again for each cell, so the result is
                    ' unchanged. A mesh with no mapped cells never reaches this line and has no
                    ' entry.
                    timeSeries(meshIdx) = meshSeries
                Next
            Next
            Return timeSeries
        End Function

        ''' <summary>
        ''' Read the cells and their neighboring facepoint bound faces.
        ''' </summary>
        Protected Function ReadMappedAndConnected2DFaceTimeseries(mps As RASGeometryMapPoints, meshDatasets As List(Of String), colCache As H5Assist.Caching.H5ColumnCache(Of Single)) As Dictionary(Of Integer, Dictionary(Of Integer, Single()))
            ' Collects face columns rather than cell columns. For each side of a mapped cell it
            ' takes the next facepoint and reads every face meeting there, which covers the faces
            ' one ring out from the cell.
            Dim timeSeries As New Dictionary(Of Integer, Dictionary(Of Integer, Single()))
            For Each meshIdx In mps.AllMappedMeshIndexes
                Dim mesh = Me._d2FlowArea.Meshes(meshIdx)
                Dim meshSeries As New Dictionary(Of Integer, Single())

                For Each flatCell In mps.AllMappedCells(meshIdx)

                    'Cycle through all the faces and the next point around (one point) to get the neighboring faces. Then pull them into the map.
                    Dim cellFaces = mesh.CellFaces(flatCell.Index)
                    For i = 0 To cellFaces.Length - 1
                        Dim currentFace = cellFaces(i)
                        ' GetFPNext is relative to the current cell, so the facepoint chosen
                        ' depends on which side of the face the cell lies.
                        Dim nextFpIdx = mesh.Faces(currentFace).GetFPNext(flatCell.Index)
                        'Look at each attached face. Check the values in the face.
                        For Each nextFaceIdx In mesh.FacePoints(nextFpIdx).Faces
                            If Not meshSeries.ContainsKey(nextFaceIdx) Then meshSeries(nextFaceIdx) = colCache.EnsureGetColumn(meshDatasets(meshIdx), nextFaceIdx)
                        Next
                    Next
                Next
                ' Set after the cell loop, so every mapped mesh gets an entry, even an empty one.
                ' This differs from the cell reader above.
                timeSeries(meshIdx) = meshSeries
            Next
            Return timeSeries
        End Function

        ''' <summary>
        ''' Reads each distinct column once. Duplicate indices in the list are skipped after the
        ''' first read.
        ''' </summary>
        Protected Function Read2DColumns(columns As List(Of Integer), dataset As String, colCache As H5Assist.Caching.H5ColumnCache(Of Single)) As Dictionary(Of Integer, Single())
            Dim columnData As New Dictionary(Of Integer, Single())
            For Each columnIdx In columns
                If Not columnData.ContainsKey(columnIdx) Then columnData(columnIdx) = colCache.EnsureGetColumn(dataset, columnIdx)
            Next
            Return columnData
        End Function

        ''' <summary>
        ''' Paints values along each mapped interpolation surface by looking up averaged subsection
        ''' values on its upstream and downstream bounding features and blending them with each
        ''' point's Z weight. It needs _flowDistribution, so the constructor must have been called
        ''' with needsVelocityFlowData.
        ''' </summary>
        Protected Sub Compute1DFromSubsections(xsSubsectionValues As Dictionary(Of Integer, Single()), mps As RASGeometryMapPoints, clipDepths As Single(), output As Single())
            Parallel.ForEach(Of MappedXSIS)(mps.MappedXSISs,
                                            Sub(interpSurface)
                                                Dim xsIdUp = Me._XSIS.GetUpstreamXSID(interpSurface.ID)
                                                Dim xsIdDown = Me._XSIS.GetDownstreamXSID(interpSurface.ID)
                                                Dim xsSeriesUp = xsSubsectionValues(xsIdUp)
                                                Dim xsSeriesDown = xsSubsectionValues(xsIdDown)
                                                ' The station computers convert a map point's M
                                                ' coordinate into a station for that id. Each end of
                                                ' the surface has its own converter.
                                                Dim xsStaCompUp = Me._XS.GetStationComputer(xsIdUp)
                                                Dim xsStaCompDown = Me._XS.GetStationComputer(xsIdDown)
                                                Utility.Parallel.SmartFor(interpSurface.MapPoints.Count,
                                                                    Sub(start, finish)
                                                                        For i = start To finish
                                                                            Dim pnt = interpSurface.MapPoints(i)
                                                                            ' Points with no positive clip depth are left
                                                                            ' unwritten.
                                                                            If clipDepths(pnt.Index) <= 0 Then Continue For

                                                                            Dim pUp = _flowDistribution.AveragedMValue(xsIdUp, xsStaCompUp(pnt.M), xsSeriesUp)
                                                                            Dim pDown = _flowDistribution.AveragedMValue(xsIdDown, xsStaCompDown(pnt.M), xsSeriesDown)
                                                                            ' Z weights the upstream value and 1 - Z weights the
                                                                            ' downstream value: with pUp = 2, pDown = 4 and Z =
                                                                            ' 0.25, the output is 0.5 + 3 = 3.5.
                                                                            output(pnt.Index) = pUp * pnt.Z + pDown * (1 - pnt.Z)
                                                                        Next
                                                                    End Sub, 4000)
                                            End Sub
                                           )
        End Sub

#End Region

    End Class

End Namespace
