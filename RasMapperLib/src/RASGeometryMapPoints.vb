Imports HDF5DotNet
Imports ProtoBuf
Imports RasMapperLib.Mapping
Imports RasMapperLib.Mesh
Imports ParticleTracking

''' <summary>
''' Holds the results of only the most recent query, because each public Compute method first clears
''' MappedSAs, MappedXSISs and the mesh map lists; callers must read the results before starting
''' another query.
''' </summary>
Public Class RASGeometryMapPoints

    Private _geometry As RASGeometry
    ''' <summary>
    ''' The three feature collections are captured once in the constructor, and every pass reads
    ''' features through these fields.
    ''' </summary>
    Private _SA As RASStorageArea
    Private _D2 As RASD2FlowArea
    Private _XSIS As RASXSInterpolationSurface
    Private _tolerance As Double

    ''' <summary>
    ''' Entries are appended in feature order, and a new entry starts only when the feature index
    ''' differs from the ID of the last entry.
    ''' </summary>
    Public MappedXSISs As New List(Of MappedXSIS)
    Public MappedSAs As New List(Of SAMap)
    ''' <summary>
    ''' A raster query adds one FlatMeshMap and one SlopingMeshMap for each mesh it processes,
    ''' possibly with empty cell lists; a point query adds only sloping maps, and only for meshes
    ''' that received points.
    ''' </summary>
    Private _flatAreas As New List(Of FlatMeshMap)
    Private _slopingAreas As New List(Of SlopingMeshMap)
    ''' <summary>
    ''' Pool of SlopingCellPoint objects carried over from the previous raster query;
    ''' BensWeightsSquareCellREUSE overwrites their index and weight arrays instead of allocating
    ''' new points.
    ''' </summary>
    Private _reusableSquarePixels As New List(Of SlopingCellPoint)
    ''' <summary>
    ''' Number of pool entries already handed out in the current raster pass; it is reset at the
    ''' start of Rasterize2DFlowAreasWithSpatialIndex and advanced under a lock by the borrow
    ''' function.
    ''' </summary>
    Private _reusablePixelsInUse As Integer = 0

    Private _stopWatch As Stopwatch
    ''' <summary>
    ''' Records which kind of query ran last; Raster and InputCount branch on it, and the raster
    ''' helpers depend on the Raster property, which returns a value only while this is
    ''' QueryType.Raster.
    ''' </summary>
    Private _queryType As QueryType
    Private _raster As RasterM = Nothing
    ''' <summary>
    ''' Number of input points of the last point query; it is -1 until a point query runs.
    ''' </summary>
    Private _pointCount As Integer = -1

    ''' <summary>
    ''' Amount added to each pixel index of a reused sloping point when the new raster is the
    ''' previous one shifted by whole cells.
    ''' </summary>
    Private _indexSlide As Integer = 0
    ''' <summary>
    ''' Set to True only by ComputeForRaster, when the new raster matches the previous one in size
    ''' and overlaps it; _translatableCells then holds, per mesh index, the previous sloping cell
    ''' maps whose extent lies inside both rasters.
    ''' </summary>
    Private _canTranslate As Boolean = False
    Private _translatableCells As Dictionary(Of Integer, SlopingCellMap)()


    ''' <summary>
    ''' Linear search through every flat cell map and then every sloping cell map for the given
    ''' location index, returning a readable path to the first match; the cost grows with the total
    ''' number of mapped locations.
    ''' </summary>
    Public Function Search(searchPixelIdx As Integer) As String
        ' Flat
        For meshIdx As Integer = 0 To _flatAreas.Count - 1
            Dim meshMap As FlatMeshMap = _flatAreas(meshIdx)
            For cellIdx As Integer = 0 To meshMap.Cells.Count - 1
                Dim cellMap As FlatCellMap = meshMap.Cells(cellIdx)
                For i As Integer = 0 To cellMap.MapPoints.Count - 1
                    If cellMap.MapPoints(i) = searchPixelIdx Then
                        Return "Flat Mesh[" + meshIdx.ToString + "].Cells[" + cellIdx.ToString + "].MapPoints[" + i.ToString + "]"
                    End If
                Next
            Next
        Next
        ' Sloping
        For meshIdx As Integer = 0 To _slopingAreas.Count - 1
            Dim meshMap As SlopingMeshMap = _slopingAreas(meshIdx)
            For cellIdx As Integer = 0 To meshMap.Cells.Count - 1
                Dim cellMap As SlopingCellMap = meshMap.Cells(cellIdx)
                For i As Integer = 0 To cellMap.MapPoints.Count - 1
                    If cellMap.MapPoints(i).Index = searchPixelIdx Then
                        Return "Sloping Mesh[" + meshIdx.ToString + "].Cells[" + cellIdx.ToString + "].MapPoints[" + i.ToString + "]"
                    End If
                Next
            Next
        Next
        Return "Not found"

    End Function


    ''' <summary>
    ''' Gets mesh map information at each modelling mesh.  Mapping info at each mesh is divided by (1) mesh cell resolution
    ''' (flat vs. sloping) and (2) type of mapping (pixel ID -or- faces/face points)
    ''' </summary>
    ''' <returns></returns>
    Public Function FlatMapped2DAreas() As List(Of FlatMeshMap)
        Return _flatAreas
    End Function

    Public Function SlopingMapped2DAreas() As List(Of SlopingMeshMap)
        Return _slopingAreas
    End Function

    ''' <summary>
    ''' Takes mesh indexes from both map lists; a raster query gives each mesh both a flat and a
    ''' sloping map, so Distinct removes the repeats, and the result is in ascending order.
    ''' </summary>
    Public Function AllMappedMeshIndexes() As IEnumerable(Of Integer)
        Dim meshIdxs As New List(Of Integer)
        meshIdxs.AddRange(_slopingAreas.Select(Function(mesh) mesh.MeshIndex))
        meshIdxs.AddRange(_flatAreas.Select(Function(mesh) mesh.MeshIndex))
        Return meshIdxs.Distinct.OrderBy(Function(idx) idx)
    End Function

    ''' <summary>
    ''' Pairs each mesh's flat and sloping maps by mesh index, and either tuple item is Nothing when
    ''' that kind of map is absent; if one list holds two maps with the same index, the later one
    ''' replaces the earlier.
    ''' </summary>
    Public Function JoinedMappedMeshes() As Dictionary(Of Integer, Tuple(Of FlatMeshMap, SlopingMeshMap))
        Dim joinedMeshes As New Dictionary(Of Integer, Tuple(Of FlatMeshMap, SlopingMeshMap))

        ' add all flat meshes
        For Each flatMesh As FlatMeshMap In FlatMapped2DAreas()
            joinedMeshes(flatMesh.MeshIndex) = New Tuple(Of FlatMeshMap, SlopingMeshMap)(flatMesh, Nothing)
        Next

        ' now add or join the sloped meshes
        For Each slopeMesh As SlopingMeshMap In SlopingMapped2DAreas()
            If joinedMeshes.ContainsKey(slopeMesh.MeshIndex) Then
                ' Already exists but no sloped mesh map.  Join this one.
                Dim temp = joinedMeshes(slopeMesh.MeshIndex)
                ' Tuples are immutable, so a new tuple is built that keeps the existing flat map
                ' and adds this sloping map.
                temp = New Tuple(Of FlatMeshMap, SlopingMeshMap)(temp.Item1, slopeMesh)
                joinedMeshes(slopeMesh.MeshIndex) = temp
            Else
                ' add a new one that only has slopemesh map
                joinedMeshes(slopeMesh.MeshIndex) = New Tuple(Of FlatMeshMap, SlopingMeshMap)(Nothing, slopeMesh)
            End If
        Next
        Return joinedMeshes

    End Function

    ''' <summary>
    ''' Yields the flat cells as stored, then the sloping cells converted to FlatCellMap with only
    ''' their point indexes, so the weights are dropped; only the first map of each kind with the
    ''' given mesh index is read.
    ''' </summary>
    Public Iterator Function AllMappedCells(meshIdx As Integer) As IEnumerable(Of FlatCellMap)
        Dim flatMesh As FlatMeshMap = _flatAreas.FirstOrDefault(Function(md) md.MeshIndex = meshIdx)
        Dim slopeMesh As SlopingMeshMap = _slopingAreas.FirstOrDefault(Function(md) md.MeshIndex = meshIdx)

        If flatMesh IsNot Nothing Then
            For Each flatCell In flatMesh.Cells
                Yield flatCell
            Next
        End If

        If slopeMesh IsNot Nothing Then
            For Each slopeCell In slopeMesh.Cells
                Yield New FlatCellMap(slopeCell.Index, slopeCell.MapPoints.Select(Function(cellpoint) cellpoint.Index).ToList)
            Next
        End If
    End Function

    ''' <summary>
    ''' Returns True at the first cell that holds any location, checking sloping maps first; the
    ''' empty cell lists that raster queries can add do not count.
    ''' </summary>
    Public Function HasMapped2DCells() As Boolean
        For Each mesh As SlopingMeshMap In SlopingMapped2DAreas
            For Each cell In mesh.Cells
                If cell.MapPoints.Count > 0 Then Return True
            Next
        Next

        For Each mesh As FlatMeshMap In FlatMapped2DAreas
            For Each cell In mesh.Cells
                If cell.MapPoints.Count > 0 Then Return True
            Next
        Next
        Return False
    End Function

    Public Function HasMappedStorageAreas() As Boolean
        For Each sa In MappedSAs
            If sa.MapPoints.Count > 0 Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' A MappedXSIS is created only immediately before a location is added to it, so a nonempty
    ''' list means at least one location was mapped.
    ''' </summary>
    Public Function HasMapped1DAreas() As Boolean
        Return MappedXSISs.Count > 0
    End Function

    ''' <summary>
    ''' The query type starts as None, so Raster returns Nothing and InputCount returns -1 until a
    ''' Compute method runs.
    ''' </summary>
    Sub New(geometry As RASGeometry)
        _geometry = geometry
        _tolerance = geometry.FilterToleranceTIN
        _queryType = QueryType.None
        _SA = _geometry.StorageArea
        _D2 = _geometry.D2FlowArea
        _XSIS = _geometry.XSInterpolationSurface
    End Sub

    ''' <summary>
    ''' Runs the action synchronously and returns its elapsed wall time in milliseconds.
    ''' </summary>
    Private Function TimeIt(action As Action) As Long
        Dim sw = Stopwatch.StartNew()
        action.Invoke()
        sw.Stop()
        Return sw.ElapsedMilliseconds
    End Function

    ''' <summary>
    ''' Empties the result lists but leaves the reuse pool and the translation state alone, so
    ''' ComputeForRaster can collect both from the old sloping maps before calling this.
    ''' </summary>
    Private Sub ClearStoredLists()
        MappedSAs.Clear()
        MappedXSISs.Clear()
        _flatAreas.Clear()
        _slopingAreas.Clear()
    End Sub

    Public ReadOnly Property Raster As RasterM
        Get
            ' Returns Nothing after a point or line query, even though a raster may have been
            ' stored earlier.
            If _queryType = QueryType.Raster Then Return _raster
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property InputCount As Integer
        Get
            ' For a raster query the input count is the pixel count; for example, a CellMaxIndex
            ' of 9999 gives 10000.
            If _queryType = QueryType.Points Then
                Return _pointCount
            ElseIf _raster IsNot Nothing AndAlso _queryType = QueryType.Raster Then

                Return _raster.CellMaxIndex + 1
            ElseIf _queryType = QueryType.Line Then
                Throw New NotImplementedException
            Else
                Return -1
            End If
        End Get
    End Property

    ''' <summary>
    ''' Total number of mapped locations across all four result lists: claimed pixels for a raster
    ''' query, matched point indexes for a point query.
    ''' </summary>
    Public ReadOnly Property MappedPixelCount As Integer
        Get
            Dim t As Integer = 0

            If MappedXSISs IsNot Nothing Then
                t += MappedXSISs.Sum(Function(xsis) xsis.MapPoints.Count)
            End If

            If MappedSAs IsNot Nothing Then
                t += MappedSAs.Sum(Function(sa) sa.MapPoints.Count)
            End If

            If _flatAreas IsNot Nothing Then
                t += _flatAreas.Sum(Function(area) area.Cells.Sum(Function(cell) cell.MapPoints.Count))
            End If

            If _slopingAreas IsNot Nothing Then
                t += _slopingAreas.Sum(Function(area) area.Cells.Sum(Function(cell) cell.MapPoints.Count))
            End If

            Return t
        End Get
    End Property

    ''' <summary>
    ''' Maps every pixel of the raster to the feature that claims it. Before clearing the old
    ''' results, it decides how the previous raster query's sloping maps can be reused. If the new
    ''' raster matches the old one in cell size, dimensions and row and column counts, and overlaps
    ''' it by more than an edge, cells lying in both rasters are translated. In every other case,
    ''' the point objects of square cells go into the reuse pool.
    ''' </summary>
    Public Sub ComputeForRaster(raster As RasterM)
        _canTranslate = False
        If _queryType = QueryType.Raster AndAlso Me._raster IsNot Nothing Then
            ' Any one of these differences rules out translation, as do rasters that only touch
            ' along an edge; a raster identical to the previous one passes and is translated with
            ' a slide of zero.
            If _raster.CellSize <> raster.CellSize OrElse
                _raster.Width <> raster.Width OrElse
                _raster.Height <> raster.Height OrElse
                _raster.Rows <> raster.Rows OrElse
                _raster.Cols <> raster.Cols OrElse
                Not _raster.Overlaps(raster) OrElse
                _raster.MaxX = raster.MinX OrElse
                raster.MaxX = _raster.MinX OrElse
                _raster.MaxY = raster.MinY OrElse
                raster.MaxY = _raster.MinY Then
                ' Only the points of square cells are pooled, because BensWeightsSquareCellREUSE
                ' is the only consumer, and it writes four face point weights and eight velocity
                ' weights into each point.
                Dim polygonPixels As New List(Of SlopingCellPoint)
                For Each sArea In _slopingAreas
                    Dim mesh As MeshFV2D = _D2.Mesh(sArea.MeshIndex)
                    If mesh.IsComplete Then
                        ' The square cell flags are cached on the mesh before SquareCells is read.
                        mesh.EnsureSquareCellsCached()
                        For Each cell In sArea.Cells
                            If mesh.SquareCells(cell.Index) Then
                                polygonPixels.AddRange(cell.MapPoints)
                            End If
                        Next
                    End If
                Next

                _canTranslate = False
                _translatableCells = Nothing

                _reusableSquarePixels = polygonPixels
            Else
                ' CAN TRANSLATE!
                _canTranslate = True
                ' Turns the offset between the raster corners into a change of flat pixel index.
                ' Example: previous MaxX 100 and new MaxX 90 with cell size 10 give xSlide 1; new
                ' MaxY 120 and previous MaxY 100 give ySlide 2; with 50 columns the slide is 2 *
                ' 50 + 1 = 101. The Double quotients are rounded to Integer on assignment.
                Dim xSlide As Integer = (_raster.MaxX - raster.MaxX) / raster.CellSize
                Dim ySlide As Integer = (raster.MaxY - _raster.MaxY) / raster.CellSize
                _indexSlide = ySlide * _raster.Cols + xSlide

                Dim sw = Stopwatch.StartNew
                ' Holds one dictionary per mesh index; meshes that are not visited below get an
                ' empty dictionary in the loop that follows, so
                ' ComputeSlopedCellsSquareOptimization can look up any mesh index.
                _translatableCells = New Dictionary(Of Integer, SlopingCellMap)(_D2.FeatureCount - 1) {}
                Dim borderAreas As New List(Of SlopingCellPoint)
                For Each sArea In _slopingAreas
                    Dim mesh As MeshFV2D = _D2.Feature(sArea.MeshIndex)
                    If mesh.IsComplete Then
                        mesh.EnsureSquareCellsCached()
                        Dim translateCandidates As New Dictionary(Of Integer, SlopingCellMap)
                        For Each smc In sArea.Cells
                            Dim meshCellIdx As Integer = smc.Index
                            Dim meshCellExt As Extent = mesh.CellExtent(meshCellIdx)
                            If meshCellExt IsNot Nothing Then
                                ' A cell is translated only when its whole extent lies inside both
                                ' rasters, so all of its old pixels still exist in the new raster;
                                ' square cells that cross an edge give their points to the pool
                                ' instead.
                                If raster.Contains(meshCellExt) AndAlso _raster.Contains(meshCellExt) Then
                                    translateCandidates.Add(meshCellIdx, smc)
                                ElseIf mesh.SquareCells(smc.Index) Then
                                    borderAreas.AddRange(smc.MapPoints)
                                End If
                            End If
                        Next
                        _translatableCells(sArea.MeshIndex) = translateCandidates
                    End If
                Next

                For i = 0 To _D2.FeatureCount - 1
                    If _translatableCells(i) Is Nothing Then
                        _translatableCells(i) = New Dictionary(Of Integer, SlopingCellMap)
                    End If
                Next
                sw.Stop()

                _reusableSquarePixels = borderAreas
            End If

        Else
            ' There was no earlier raster query, so there is nothing to translate or reuse.
            _reusableSquarePixels = New List(Of SlopingCellPoint)
        End If

        ' This is set before the rasterizing helpers run, because they read the Raster property,
        ' which returns Nothing for any other query type.
        _queryType = QueryType.Raster

        ' This must follow the reuse step above, which reads the old _slopingAreas.
        ClearStoredLists()
        ' With no features the stored raster is not replaced and all result lists stay empty.
        If _XSIS.FeatureCount + _SA.FeatureCount + _D2.FeatureCount = 0 Then
            Return
        End If
        _raster = New RasterM(raster)
        ' Holds one bit per pixel, and the first pass to set a bit owns that pixel; calling the
        ' mesh, storage and surface passes in this order gives mesh cells priority over storage
        ' polygons, and both over the surfaces.
        Dim mask As New BitArray(raster.Rows * raster.Cols)
        Dim rasterizePolygons As RasterizePolygon = Nothing

        If raster.Overlaps(_D2.Extent) Then Rasterize2DFlowAreasWithSpatialIndex(rasterizePolygons, mask)
        If raster.Overlaps(_SA.Extent) Then RasterizeStorageAreas(rasterizePolygons, mask)
        If raster.Overlaps(_XSIS.Extent) AndAlso _XSIS.FeatureCount > 0 Then
            RasterizeCrossSectionRegions(mask)
        End If

    End Sub

    Private _mappedPixels As BitArray
    ''' <summary>
    ''' Mapped pixel mask.  Only for 1D results mapping.
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property MappedPixels As BitArray
        Get
            Return _mappedPixels
        End Get
    End Property

    ''' <summary>
    ''' Maps only the interpolation surfaces and writes the claimed pixels into _mappedPixels, which
    ''' callers read through MappedPixels; the mesh and storage lists stay empty, and the reuse pool
    ''' and translation state are not touched.
    ''' </summary>
    Public Sub ComputeFor1D(raster As RasterM)
        _queryType = QueryType.Raster
        ClearStoredLists()

        If _XSIS.FeatureCount = 0 Then
            Return
        End If
        _raster = New RasterM(raster)
        _mappedPixels = New BitArray(raster.Rows * raster.Cols)

        If raster.Overlaps(_XSIS.Extent) AndAlso _XSIS.FeatureCount > 0 Then
            RasterizeCrossSectionRegions(_mappedPixels)
        End If
    End Sub

    ''' <summary>
    ''' Rasterizes each Polygon feature in index order, so each unclaimed pixel goes to the first
    ''' polygon that covers it; features of other types are skipped, and the rasterizer is created
    ''' at the first overlapping polygon.
    ''' </summary>
    Private Sub RasterizeStorageAreas(rasterizePolygons As RasterizePolygon, mask As BitArray)
        For i = 0 To _SA.FeatureCount - 1
            If TypeOf _SA.Feature(i) IsNot Polygon Then
                Continue For
            End If
            Dim poly As Polygon = _SA.Feature(i)
            If Raster.Overlaps(poly) Then
                If rasterizePolygons Is Nothing Then
                    rasterizePolygons = New RasterizePolygon(Raster)
                End If
                ' The callback receives a flat pixel index. Pixels already taken by mesh cells or
                ' earlier polygons are ignored, and a new SAMap is opened when this polygon has no
                ' entry at the end of the list.
                rasterizePolygons.ComputeCells(poly, Sub(n)
                                                         If mask(n) = False Then
                                                             If MappedSAs.Count = 0 OrElse MappedSAs.Last.ID <> i Then
                                                                 MappedSAs.Add(New SAMap(i))
                                                             End If
                                                             MappedSAs.Last.MapPoints.Add(n)
                                                             mask(n) = True
                                                         End If
                                                     End Sub)
            End If
        Next
    End Sub

    ''' <summary>
    ''' For each complete mesh that overlaps the raster, finds candidate cells through the mesh's
    ''' cached cell spatial index and splits them by area. Flat cells are mapped to plain pixel
    ''' lists and sloped cells to weighted points, and one flat and one sloping map are appended for
    ''' the mesh. Flat cells run first, so they win the claim on pixels they share with sloped
    ''' cells.
    ''' </summary>
    Private Sub Rasterize2DFlowAreasWithSpatialIndex(rasterizePolygons As RasterizePolygon, mask As BitArray)
        If rasterizePolygons Is Nothing Then
            rasterizePolygons = New RasterizePolygon(_raster)
        End If

        ' All meshes in this pass share the pool, so the counter is reset once here rather than
        ' once per mesh.
        _reusablePixelsInUse = 0
        For meshIdx = 0 To _D2.FeatureCount - 1
            Dim mesh As MeshFV2D = _D2.Mesh(meshIdx)
            If Not mesh.IsComplete OrElse Not _raster.Overlaps(mesh) Then Continue For

            Dim spatialExtent As DistinctSpatialIndex = SharedData.GetMeshCellSpatialIndex(mesh)
            Dim meshCellAreas = SharedData.GetMeshCellAreas(mesh)

            Dim nearbyCells As List(Of Integer) = Nothing

            TimeIt(Sub() nearbyCells = spatialExtent.GetDistinctElements(_raster.MinX, _raster.MaxX, _raster.MinY, _raster.MaxY))


            Dim flatResults As New List(Of FlatCellMap)
            Dim slopeResults As New List(Of SlopingCellMap)

            Dim flatCells As List(Of Integer) = Nothing
            Dim uniqueFPs As List(Of Integer) = Nothing
            Dim slopedCells As List(Of Integer) = Nothing
            Dim uniqueFaces As List(Of Integer) = Nothing
            ' flatCells and slopedCells are assigned by reference, and either one may be the
            ' nearbyCells list itself.
            SplitCellsOnThreshold(mesh, nearbyCells, meshCellAreas, flatCells, slopedCells)

            TimeIt(Sub() flatResults = ComputeRasterizedPixelLocations(flatCells, mesh, mask))

            ' The unique lists are passed by reference and replaced with new lists, or Nothing, on
            ' each call, so the FlatMeshMap keeps its own lists when the same variables are reused
            ' for the sloping map below.
            TimeIt(Sub() ComputeUniqueFacesAndFacepoints(flatResults.Select(Function(fm) fm.Index).ToList, mesh, uniqueFPs, uniqueFaces))

            _flatAreas.Add(New FlatMeshMap(meshIdx, flatResults, uniqueFaces, uniqueFPs))

            TimeIt(Sub() slopeResults = ComputeSlopedCellsSquareOptimization(slopedCells, meshIdx, mask))
            TimeIt(Sub() ComputeUniqueFacesAndFacepoints(slopeResults.Select(Function(scm) scm.Index).ToList, mesh, uniqueFPs, uniqueFaces))

            _slopingAreas.Add(New SlopingMeshMap(meshIdx, slopeResults, uniqueFaces, uniqueFPs))

        Next
    End Sub

    ''' <summary>
    ''' Splits cells by area against cellSize² × MeshFV2D.PixelRenderingCutoff: cells at or below
    ''' that threshold are flat and larger cells are sloped; with cell size 2 the threshold is 4 ×
    ''' the cutoff. The mesh's minimum and maximum cell sizes let the whole list go to one side
    ''' without testing each cell.
    ''' </summary>
    Private Sub SplitCellsOnThreshold(mesh As MeshFV2D, nearbyCells As List(Of Integer), areas As Single(), ByRef flatCells As List(Of Integer), ByRef slopedCells As List(Of Integer))
        Dim pixelSize As Single = CSng(_raster.CellSize)
        Dim cellPixThresholdArea As Single = pixelSize * pixelSize * MeshFV2D.PixelRenderingCutoff

        Dim meshMaxCellArea As Double = mesh.CellMaximumSize
        Dim meshMinCellArea As Double = mesh.CellMinimumSize
        ' If either bound is NaN, the bounds are widened so that neither shortcut fires and each
        ' cell is tested on its own area.
        If Double.IsNaN(meshMaxCellArea) OrElse Double.IsNaN(meshMinCellArea) Then
            meshMaxCellArea = Double.MaxValue
            meshMinCellArea = 0
        End If
        If meshMinCellArea > cellPixThresholdArea Then
            flatCells = New List(Of Integer)
            slopedCells = nearbyCells
            Return
        End If
        If meshMaxCellArea < cellPixThresholdArea Then
            flatCells = nearbyCells
            slopedCells = New List(Of Integer)
            Return
        End If

        ' areas is indexed by cell index, so every candidate index must fall within the mesh's
        ' cell area array.
        flatCells = nearbyCells.Where(Function(a) areas(a) <= cellPixThresholdArea).ToList
        slopedCells = nearbyCells.Where(Function(a) areas(a) > cellPixThresholdArea).ToList
    End Sub

    ''' <summary>
    ''' Marks pixel n as taken and returns True, or returns False when it was already taken. The
    ''' cells are mapped in parallel and share the mask, so the test and set are made under its lock.
    ''' </summary>
    Private Shared Function ClaimPixel(mask As BitArray, n As Integer) As Boolean
        SyncLock mask
            If mask(n) Then Return False
            mask(n) = True
            Return True
        End SyncLock
    End Function

    ''' <summary>
    ''' Maps flat cells to plain pixel lists in parallel. Each worker thread keeps its own
    ''' rasterizer and output list, and the list is added to the bag the first time that thread
    ''' runs, which is detected through IsValueCreated before Value creates it. The order of the
    ''' returned cells follows thread scheduling, not candidateCells.
    ''' </summary>
    Private Function ComputeRasterizedPixelLocations(candidateCells As List(Of Integer), mesh As MeshFV2D, mask As BitArray) As List(Of FlatCellMap)
        Dim threadRasterizer As New Threading.ThreadLocal(Of RasterizePolygon)(Function() New RasterizePolygon(_raster))
        Dim threadCellMappings As New Threading.ThreadLocal(Of List(Of FlatCellMap))(Function() New List(Of FlatCellMap))

        Dim rasterCell As New RasterizeRectangle(_raster)
        mesh.EnsureSquareCellsCached()
        Dim allMapped As New Concurrent.ConcurrentBag(Of List(Of FlatCellMap))
        Parallel.ForEach(candidateCells,
             Sub(cIdx)
                 Dim alreadyCreated As Boolean = threadCellMappings.IsValueCreated
                 Dim cellMappings = threadCellMappings.Value
                 If alreadyCreated = False Then
                     allMapped.Add(cellMappings)
                 End If
                 Dim mappedPixels As New List(Of Integer) ' per cell
                 ' Square cells skip polygon rasterizing: RasterizeRectangle returns the column
                 ' and row bounds of the cell, and every pixel in that block is tried. When
                 ' ComputeCells returns False the cell is skipped.
                 If mesh.SquareCells(cIdx) Then
                     Dim cellPts As List(Of Integer) = mesh.CellFacePoints(cIdx)
                     Dim faceCoords As List(Of Point2Double) = cellPts.Select(Function(fpidx) mesh.FacePoints(fpidx).Point).ToList
                     Dim leftPixeI, rightPixelI, topPixelJ, bottomPixelJ As Integer
                     If Not rasterCell.ComputeCells(faceCoords, leftPixeI, rightPixelI, topPixelJ, bottomPixelJ) Then
                         Return
                     End If
                     For j = topPixelJ To bottomPixelJ
                         ' CellIndex(j, 0) is the flat index of the row's first pixel, so adding i
                         ' gives the pixel in column i.
                         Dim rowBaseIdx As Integer = _raster.CellIndex(j, 0)
                         For i = leftPixeI To rightPixelI
                             Dim pIdx = rowBaseIdx + i
                             If ClaimPixel(mask, pIdx) Then mappedPixels.Add(pIdx)
                         Next
                     Next
                 Else

                     Dim rasterizer = threadRasterizer.Value

                     Dim faceCoords As List(Of Segment2Double) = mesh.CellSegment2DoubleList(cIdx)
                     rasterizer.ComputeCells(faceCoords, Sub(n)
                                                             If ClaimPixel(mask, n) Then mappedPixels.Add(n)
                                                         End Sub)
                 End If

                 ' A cell whose pixels were all taken by other cells produces no map.
                 If mappedPixels.Count <> 0 Then
                     cellMappings.Add(New FlatCellMap(cIdx, mappedPixels))
                 End If
             End Sub)

        Dim allMappedPixels As New List(Of FlatCellMap)
        For Each cm In allMapped
            allMappedPixels.AddRange(cm)
        Next

        ' The thread-local holders are disposed only after the per-thread lists have been copied
        ' out, and the bag still references those lists.
        threadRasterizer.Dispose()
        threadCellMappings.Dispose()
        Return allMappedPixels
    End Function

    ''' <summary>
    ''' Maps sloped cells to weighted points in parallel. Each cell takes the first route that
    ''' applies: reuse of a translated map from the previous raster, bilinear weights on pooled
    ''' point objects for square cells, or polygon rasterizing followed by two-face or cross-product
    ''' weights. The per-thread output lists are gathered through a ConcurrentBag, as in
    ''' ComputeRasterizedPixelLocations.
    ''' </summary>
    Private Function ComputeSlopedCellsSquareOptimization(slopedCells As List(Of Integer), meshIdx As Integer, mask As BitArray) As List(Of SlopingCellMap)
        Dim mesh As MeshFV2D = _D2.Mesh(meshIdx)
        Dim targetRaster As RasterM = Me.Raster
        Dim rASterize As New RasterizeTriangle(targetRaster) 'background
        mesh.EnsureSquareCellsCached()
        Dim threadCellPixelMappings As New Threading.ThreadLocal(Of List(Of SlopingCellMap))(Function() New List(Of SlopingCellMap))
        Dim threadRasterizer As New Threading.ThreadLocal(Of RasterizePolygon)(Function() New RasterizePolygon(Me.Raster))
        Dim allTasksCellpixelMappings As New Concurrent.ConcurrentBag(Of List(Of SlopingCellMap))

        Dim areaTolerance As Single = CSng(mesh.AreaTolerance)

        ' Ok now what IF I take the hit ONCE to generate ALL backgrounds
        ' Upside is reduced memory footprint by fact that I can reuse lists
        ' Downside is I have to allocate for EVERY cell ALL background lists.
        Dim reusePoint As New Object
        ' borrowPixels reserves a contiguous block of numNeeded pool entries and returns its
        ' starting offset, or -1 when the pool lacks room. Example: with a pool of 100 and 90 in
        ' use, a request for 16 returns -1 and the caller allocates fresh points, while a request
        ' for 10 returns 90 and leaves all 100 in use.
        Dim reusePixelCount As Integer = _reusableSquarePixels.Count
        Dim borrowPixels As Func(Of Integer, Integer) = Function(numNeeded)
                                                            SyncLock reusePoint
                                                                If reusePixelCount - _reusablePixelsInUse >= numNeeded Then
                                                                    Dim ret = _reusablePixelsInUse
                                                                    _reusablePixelsInUse += numNeeded
                                                                    Return ret
                                                                Else
                                                                    Return -1
                                                                End If
                                                            End SyncLock
                                                        End Function

        ' Translate results
        Dim cellResults As Dictionary(Of Integer, SlopingCellMap) = Nothing
        ' This matters only when ComputeForRaster set _canTranslate; the dictionary for this mesh
        ' holds the previous cell maps keyed by cell index.
        If _canTranslate Then cellResults = _translatableCells(meshIdx)

        Parallel.ForEach(slopedCells,
         Sub(cIdx)
             Dim mCell As Mesh.Cell = mesh.Cell(cIdx)

             ' Cells that the mesh marks as virtual get no pixels.
             If mesh.CellIsVirtual(cIdx) Then
                 Return
             End If

             Dim alreadyCreated As Boolean = threadCellPixelMappings.IsValueCreated
             Dim cellPixelMappings = threadCellPixelMappings.Value
             If alreadyCreated = False Then
                 allTasksCellpixelMappings.Add(cellPixelMappings)
             End If

             ' A translated cell reuses its previous SlopingCellMap: each point's index is shifted
             ' by _indexSlide, marked in the mask under its lock, and written back. Points whose
             ' shifted index falls outside the mask are neither marked nor written back.
             If _canTranslate Then
                 Dim cellMap As SlopingCellMap = Nothing
                 cellResults.TryGetValue(cIdx, cellMap)
                 If cellMap IsNot Nothing Then
                     Dim mapPoints = cellMap.MapPoints
                     For iPt = 0 To mapPoints.Count - 1
                         Dim scp = mapPoints(iPt)
                         scp.Index += _indexSlide
                         If scp.Index >= 0 AndAlso scp.Index < mask.Length Then
                             SyncLock mask
                                 mask(scp.Index) = True
                             End SyncLock
                             mapPoints(iPt) = scp
                         End If
                     Next
                     cellPixelMappings.Add(cellMap)
                     Return
                 End If
             End If

             ' Square cells get bilinear weights computed directly from each pixel's position
             ' within the cell's corner bounds; Nothing or an empty list means this cell claimed
             ' no pixel.
             If mesh.SquareCells(cIdx) Then

                 Dim results = BensWeightsSquareCellREUSE(mesh, cIdx, targetRaster, borrowPixels, mask)

                 If results.IsNullOrEmpty() = False Then
                     cellPixelMappings.Add(New SlopingCellMap(cIdx, results))
                 End If
             Else
                 ' Other cells are rasterized as polygons, and pixels already claimed are left out
                 ' before any weights are computed.
                 Dim rasterizer = threadRasterizer.Value
                 Dim mappedCells As New List(Of Integer)
                 Dim cptr As New PointM(mCell.Point.X, mCell.Point.Y)
                 Dim polygon = mesh.CellPolygon(cIdx)
                 rasterizer.ComputeCells(polygon, Sub(n)
                                                      If ClaimPixel(mask, n) Then mappedCells.Add(n)
                                                  End Sub)
                 If mappedCells.Count = 0 Then Return
                 ' Holds one slot per claimed pixel, filled by index in the parallel chunks below,
                 ' so no locking is needed; a cell with fewer than two faces gets no map.
                 Dim pScm(mappedCells.Count - 1) As SlopingCellPoint

                 If mCell.Faces.Count >= 2 Then
                     ' With two faces, the weights come from the two face points of the first
                     ' face, and each point is weighted by the other's share of the distance sum,
                     ' so the nearer point gets more. Example: dist0 3 and dist1 1 give n0 0.75
                     ' and n1 0.25, so the weights are 0.25 and 0.75. The explicit zero branches
                     ' also cover both distances being zero, where the division would be 0/0.
                     If mCell.Faces.Count = 2 Then
                         ' Simple case, handle it...
                         Dim fc = mesh.Faces(mCell.Faces(0))
                         Dim fp0 = mesh.FacePoints(fc.GetFPPrev(cIdx))
                         Dim fp1 = mesh.FacePoints(fc.GetFPNext(cIdx))
                         Dim fpPM0 = fp0.PointM()
                         Dim fpPM1 = fp1.PointM()
                         Utility.Parallel.SmartFor(mappedCells.Count,
                                      Sub(start, finish)
                                          For i = start To finish
                                              Dim weights(1) As Single
                                              Dim velWeights(3) As Single

                                              Dim pixelIdx = mappedCells(i)
                                              Dim ptPM = _raster.CellCenter(pixelIdx)
                                              Dim dist0 As Single = ptPM.DistanceTo(fpPM0)
                                              Dim dist1 As Single = ptPM.DistanceTo(fpPM1)

                                              If dist0 = 0 Then
                                                  weights(0) = 1
                                                  weights(1) = 0
                                              ElseIf dist1 = 0 Then
                                                  weights(0) = 0
                                                  weights(1) = 1
                                              Else
                                                  Dim sum = dist0 + dist1
                                                  Dim n0 = dist0 / sum
                                                  Dim n1 = dist1 / sum
                                                  weights(0) = 1 - n0
                                                  weights(1) = 1 - n1
                                              End If
                                              ' Only the first two of the four velocity weights
                                              ' are set here; the face entries stay zero.
                                              velWeights(0) = weights(0)
                                              velWeights(1) = weights(1)

                                              pScm(i) = New SlopingCellPoint(pixelIdx, weights, velWeights)
                                          Next
                                      End Sub, 256)

                     Else
                         Utility.Parallel.SmartFor(mappedCells.Count,
                                  Sub(start, finish)
                                      Dim weights As Single() = Nothing
                                      Dim slopeWeights As Single() = Nothing
                                      ' Each chunk gets its own scratch buffer sized to the face
                                      ' count, because BensWeights writes cross products and
                                      ' donation amounts into it.
                                      Dim cellBuffer As New PixelComputeBuffer(mCell.Faces.Count)
                                      For iCell = start To finish
                                          Dim pixelIdx = mappedCells(iCell)
                                          BensWeights(_raster.CellCenter(pixelIdx), mesh, cIdx, areaTolerance, cellBuffer, weights, slopeWeights)

                                          pScm(iCell) = New SlopingCellPoint(pixelIdx, weights, slopeWeights)
                                      Next
                                  End Sub, 256)

                     End If
                     cellPixelMappings.Add(New SlopingCellMap(cIdx, pScm.ToList))
                 End If

             End If

         End Sub)

        ' Sizing the final list to the total cell count up front avoids regrowing it while the
        ' per-thread lists are appended.
        Dim numTotalCells = allTasksCellpixelMappings.Sum(Function(list) list.Count)
        Dim finalCellList As New List(Of SlopingCellMap)(numTotalCells)
        For Each cellList In allTasksCellpixelMappings
            finalCellList.AddRange(cellList)
        Next


        threadCellPixelMappings.Dispose()
        threadRasterizer.Dispose()
        Return finalCellList
    End Function

    ''' <summary>
    ''' Scratch arrays for a cell with Count face points. Because this is a Structure, it is copied
    ''' when passed, but the copies share the same arrays, so writes made by callees land in the
    ''' caller's buffer.
    ''' </summary>
    Private Structure PixelComputeBuffer
        Public Sub New(nFacepoints As Integer)
            Resize(nFacepoints)
        End Sub

        Public CWCanGive() As Single
        Public CCWCanGive() As Single
        Public XProducts() As Single
        Public Count As Integer

        ''' <summary>
        ''' ReDim allocates new arrays, so Resize discards any earlier contents.
        ''' </summary>
        Public Sub Resize(nFacepoints As Integer)
            ReDim CWCanGive(nFacepoints - 1)
            ReDim CCWCanGive(nFacepoints - 1)
            ReDim XProducts(nFacepoints - 1)
            Count = nFacepoints
        End Sub
    End Structure

    ''' <summary>
    ''' Computes bilinear face point weights for every unclaimed pixel of an axis-aligned square
    ''' cell, plus velocity weights from Donate. Face points 0 and 2 are taken as opposite corners
    ''' to find the cell's bounds. Each face point is classed by its quadrant around the cell
    ''' centre, so its weight lands in its own slot whatever order the corners come in. Point
    ''' objects come from the pool when a block can be borrowed, and from a fresh list otherwise.
    ''' </summary>
    Private Function BensWeightsSquareCellREUSE(mesh As MeshFV2D, cIdx As Integer, backgroundRaster As RasterM,
                                                borrowReusablePixels As Func(Of Integer, Integer), mask As BitArray) As List(Of SlopingCellPoint)
        Dim cScm As New List(Of SlopingCellPoint)
        Dim cPt As Point2Double = mesh.Cell(cIdx).Point
        Dim fpList As List(Of Point2Double) = mesh.CellFacePoints(cIdx).Select(Function(fpidx) mesh.FacePoints(fpidx).Point).ToList
        Dim minx As Double = Math.Min(fpList(0).X, fpList(2).X)
        Dim maxy As Double = Math.Max(fpList(0).Y, fpList(2).Y)
        Dim maxx As Double = Math.Max(fpList(0).X, fpList(2).X)
        Dim miny As Double = Math.Min(fpList(0).Y, fpList(2).Y)
        Dim cellSize As Double = (CSng(maxx - minx))
        Dim xDenom As Double = maxx - minx
        Dim yDenom As Double = maxy - miny
        Dim fpOrder(3) As Integer
        ' fpOrder(0) gets the corner left of and below the centre, fpOrder(1) the corner left and
        ' above, fpOrder(3) the corner right and below, and fpOrder(2) the remaining corner; a
        ' corner level with the centre on one axis takes the first test it satisfies.
        For i = 0 To 3
            Dim fp = fpList(i)
            If fp.X <= cPt.X AndAlso fp.Y <= cPt.Y Then
                fpOrder(0) = i
            ElseIf fp.X <= cPt.X AndAlso fp.Y >= cPt.Y Then
                fpOrder(1) = i
            ElseIf fp.X >= cPt.X AndAlso fp.Y <= cPt.Y Then
                fpOrder(3) = i
            Else
                fpOrder(2) = i
            End If
        Next

        Dim rastCell As New RasterizeRectangle(backgroundRaster)

        Dim iMin, iMax, jMin, jMax As Integer
        rastCell.ComputeCells(fpList, iMin, iMax, jMin, jMax)

        ' A cell lying wholly outside the raster returns Nothing, and the caller treats Nothing
        ' and an empty list alike.
        If iMax < 0 Then
            Return Nothing 'false
        End If
        If iMin >= backgroundRaster.Cols Then
            Return Nothing 'false
        End If
        If jMax < 0 Then
            Return Nothing 'false
        End If
        If jMin >= backgroundRaster.Rows Then
            Return Nothing 'false
        End If

        ' Bounds that overhang the raster are clipped, so only real pixels are visited and np, the
        ' block size borrowed from the pool, counts only existing pixels.
        If iMin < 0 Then iMin = 0
        If iMax >= backgroundRaster.Cols Then iMax = backgroundRaster.Cols - 1
        If jMin < 0 Then jMin = 0
        If jMax >= backgroundRaster.Rows Then jMax = backgroundRaster.Rows - 1

        ' compute the desired points
        Dim nw As Integer = iMax - iMin + 1
        Dim nh As Integer = jMax - jMin + 1
        Dim np As Integer = nw * nh

        ' Each pixel of the clipped block has a fixed slot at reusedPointIdx + row offset × nw +
        ' column offset, so slots are reserved even for pixels that turn out to be claimed
        ' already.
        Dim reusedPointIdx As Integer = borrowReusablePixels.Invoke(np)
        Dim reuseLst As List(Of SlopingCellPoint)

        If reusedPointIdx = -1 Then
            reuseLst = New List(Of SlopingCellPoint)
            reusedPointIdx = 0
            For nSCP = 0 To np - 1
                ' Fresh points carry a four-entry weight array and an eight-entry velocity array,
                ' matching four face points and four faces; the placeholder values are overwritten
                ' for every point that is returned.
                reuseLst.Add(New SlopingCellPoint(-1, New Single() {1, 2, 3, 4}, New Single() {1, 2, 3, 4, 5, 6, 7, 8}))
            Next
        Else
            reuseLst = _reusableSquarePixels
        End If


        ' we need a base location for the weights, the bottom left cell (min x min y)
        Dim gridx As Double = backgroundRaster.CellCenterX(iMin)
        Dim gridy As Double = backgroundRaster.CellCenterY(jMin)
        ' nx and ny give the first pixel centre's fractional position across the cell, and dp and
        ' dq the step per pixel; dq is negative, so q falls as the row index j grows. Example: a
        ' cell spanning x 0 to 10 with its first pixel centre at 2.5 and pixel size 5 gives nx
        ' 0.25 and dp 0.5.
        Dim nx As Double = (gridx - minx) / xDenom
        Dim ny As Double = (gridy - miny) / yDenom
        Dim dp As Double = backgroundRaster.CellSize / xDenom
        Dim dq As Double = -1 * backgroundRaster.CellSize / yDenom

        Dim pcBuf As New PixelComputeBuffer(4)

        Dim nArr(iMax - iMin) As Double
        Dim nArrInv(iMax - iMin) As Double
        ' Column fractions are computed once per column and clamped to the range 0.00001 to
        ' 0.99999, so no weight comes out as exactly 0 or 1, even for pixel centres on or beyond
        ' the cell edge.
        For i = iMin To iMax
            Dim n As Double = nx + dp * (i - iMin)
            If n <= 0 Then n = 0.00001
            If n >= 1.0 Then n = 0.99999
            nArr(i - iMin) = n
            nArrInv(i - iMin) = 1 - n
        Next

        For j = jMin To jMax
            Dim qIdx = j - jMin
            Dim q As Double = ny + dq * (j - jMin)
            If q <= 0 Then q = 0.00001
            If q >= 1 Then q = 0.99999
            Dim qI As Double = 1 - q
            For i = iMin To iMax
                Dim pIdx = i - iMin
                Dim sqPtIdx = qIdx * nw + pIdx
                Dim cellIdx = backgroundRaster.CellIndex(j, i)
                ' Only pixels that this call claims use their slot, and the weight arrays of the
                ' pooled point are overwritten in place.
                If ClaimPixel(mask, cellIdx) Then
                    Dim scp = reuseLst(reusedPointIdx + sqPtIdx)
                    scp.Index = cellIdx
                    Dim weights = scp.FPPrevWeights
                    Dim velWeights = scp.VelocityWeights
                    Dim p As Double = nArrInv(i - iMin)
                    Dim pI As Double = nArr(i - iMin)
                    ' Example of the bilinear weights: with n 0.25 and q 0.5, p is 0.75 and qI is
                    ' 0.5, so the lower-left and upper-left corners get 0.375 each and the
                    ' upper-right and lower-right corners get 0.125 each, summing to 1.
                    weights(fpOrder(0)) = CSng(p * qI) ' w(qi,pi-1) = W(i-1, j) 'W44
                    weights(fpOrder(1)) = CSng(p * q) ' w(q,p-1) = W(i-1, j+1)  'W41
                    weights(fpOrder(2)) = CSng(pI * q) ' w(q,p)  = W(i,j+1)    'W11
                    weights(fpOrder(3)) = CSng(pI * qI) ' w(qi,p)  = W(i,j)    'W14
                    ' Donate derives the velocity weights from these four weights, using pcBuf,
                    ' which is reused for every pixel of this cell.
                    Donate(weights, velWeights, pcBuf)
                    cScm.Add(scp)
                End If
            Next
        Next

        Return cScm
    End Function


    ''' <summary>
    ''' Computes face point weights for a point inside a polygon cell, plus the matching velocity
    ''' weights. Each face contributes the cross product of the point with its two face points. A
    ''' face point's raw weight is the product of those cross products over every face except faces
    ''' i and i-1, times a cross product built from the face points of faces i and i-1. The raw
    ''' weights are then divided by their sum so that they total 1.
    ''' </summary>
    Private Sub BensWeights(point As PointM, mesh As MeshFV2D, cIdx As Integer, areaTolerance As Single, buf As PixelComputeBuffer, ByRef fpWeights As Single(), ByRef velocityWeights As Single())
        Dim c As Mesh.Cell = mesh.Cell(cIdx)
        Dim nFace As Integer = c.Faces.Count
        Dim nFacePts As Integer = nFace
        ' First compute the x products
        Dim xProducts As Single() = GetPixelXProducts(mesh, cIdx, point, buf)

        For i = 0 To xProducts.Length - 1
            If xProducts(i) = 0 Then xProducts(i) = 0.00001 ' <<== dirty fix to prevent NaN for points'
        Next

        ' Initialize
        Dim rawWeights(nFacePts - 1) As Double
        Dim sumW As Double = 0

        For i = 0 To nFacePts - 1

            ' Faces i and i-1 are left out of the product, and for i = 0 the previous index wraps
            ' to the last face.
            Dim jPrev As Integer = i
            Dim jNext As Integer = i - 1
            If jNext = -1 Then jNext = nFacePts - 1

            ' product of the cross products of all other triangles, skipping the two that touch this facepoint
            Dim product As Double = 1
            For k = 0 To nFacePts - 1
                If k <> jPrev AndAlso k <> jNext Then
                    product *= xProducts(k)
                End If
            Next

            ' use cross product of vectors around triangle from the two facepoints
            ' fp1 and fp2 and the cell center
            '
            '                  fp0 (x11, x12)
            '                / \
            '               /   \
            '      ((x21 - x11) * (x12 - x22)) - ((x22 - x12) * (x11 - x21)) 
            '             /       \
            '     fp1 (x21, x22) - fp2 (x31, x32)
            '
            Dim productIdx As Integer = i
            Dim product2Idx As Integer = i - 1
            If product2Idx = -1 Then product2Idx = nFacePts - 1
            Dim fc1 As Integer = c.Faces(productIdx)
            Dim fc2 As Integer = c.Faces(product2Idx)
            Dim fpp As Integer = mesh.Faces(fc2).GetFPPrev(cIdx)
            Dim fpn As Integer = mesh.Faces(fc2).GetFPNext(cIdx)
            Dim fpc As Integer = mesh.Faces(fc1).GetFPNext(cIdx)

            Dim p1 As Point2Double = mesh.FacePoints(fpp).Point
            Dim p2 As Point2Double = mesh.FacePoints(fpn).Point
            Dim p3 As Point2Double = mesh.FacePoints(fpc).Point
            Dim wi As Double = product * Utilities.Vector.CrossProduct(p2, p3, p1)
            rawWeights(i) = wi
            sumW += wi

        Next

        ' ReDim replaces the ByRef arrays, so each call hands the caller new arrays.
        ReDim fpWeights(nFacePts - 1)
        Dim anyOverWeighted As Boolean = False
        For i = 0 To nFacePts - 1
            ' A negative raw weight sets the flag; in that case negative weights become zero and
            ' the rest are rescaled to sum to 1. Example: normalized weights 0.6, 0.5 and -0.1
            ' become 0.6/1.1, 0.5/1.1 and 0; if the remaining weights sum to zero, no rescaling
            ' happens.
            If rawWeights(i) < 0 Then
                anyOverWeighted = True
            End If
            fpWeights(i) = CSng(rawWeights(i) / sumW)
        Next

        ' The velocity weights hold nFace face point entries followed by nFace face entries, and
        ' Donate fills both halves.
        ReDim velocityWeights(nFace * 2 - 1)

        If anyOverWeighted Then
            Dim sumOverWeights As Single = 0
            For i = 0 To fpWeights.Count - 1
                If fpWeights(i) < 0 Then fpWeights(i) = 0 Else sumOverWeights += fpWeights(i)
            Next

            If sumOverWeights <> 0 Then
                For i = 0 To nFacePts - 1
                    fpWeights(i) /= sumOverWeights
                    velocityWeights(i) = fpWeights(i)
                Next
            End If
        End If

        Donate(fpWeights, velocityWeights, buf)

    End Sub

    ''' <summary>
    ''' Moves part of each face point's weight onto the faces beside it to form velocity weights.
    ''' First, each face point computes what it can offer each neighbour: its weight times that
    ''' neighbour's share of the two neighbours' combined weight. Then, for the face between face
    ''' points i and i+1, the smaller of the two offers is taken from both face points, and twice
    ''' that amount goes to slot nFP + i, so the total is kept. Example: four weights of 0.25 give
    ''' offers of 0.125, so each face point ends at 0 and each face at 0.25.
    ''' </summary>
    Private Sub Donate(fpWeights As Single(), velocityWeights As Single(), buf As PixelComputeBuffer)
        Dim nFP = buf.Count
        Dim cwCanGive = buf.CWCanGive
        Dim ccwCanGive = buf.CCWCanGive

        For i = 0 To nFP - 1
            Dim fpPrev As Integer
            fpPrev = i - 1
            If fpPrev = -1 Then
                fpPrev = nFP - 1
            End If
            Dim fpNext As Integer
            fpNext = i + 1
            If fpNext = nFP Then
                fpNext = 0
            End If
            Dim wT = fpWeights(i)
            Dim fpPrevWt = fpWeights(fpPrev)
            Dim fpNextWt = fpWeights(fpNext)
            Dim sumAdjacentWts = fpPrevWt + fpNextWt
            ' This guards the division when both neighbours weigh zero.
            If sumAdjacentWts <> 0 Then
                Dim ratio As Single = wT / sumAdjacentWts
                cwCanGive(i) = ratio * fpPrevWt
                ccwCanGive(i) = ratio * fpNextWt
            End If

            ' The first pass copies the face point weights, which the second pass then reduces.
            velocityWeights(i) = fpWeights(i)
        Next


        For i = 0 To nFP - 1
            Dim fpprevIdx As Integer = i
            Dim fpnextIdx As Integer = i + 1
            If fpnextIdx = nFP Then fpnextIdx = 0

            Dim fpprevWT = fpWeights(fpprevIdx)
            Dim fpnextWT = fpWeights(fpnextIdx)

            Dim prevCanGiveNext = ccwCanGive(fpprevIdx)
            Dim nextCanGivePrev = cwCanGive(fpnextIdx)
            Dim donateTotalBoth As Single = Math.Min(prevCanGiveNext, nextCanGivePrev)

            velocityWeights(fpprevIdx) -= donateTotalBoth
            velocityWeights(fpnextIdx) -= donateTotalBoth

            velocityWeights(nFP + i) = donateTotalBoth * 2


        Next

    End Sub

    ''' <summary>
    ''' Fills buf.XProducts with one cross product per face, formed from the point and that face's
    ''' previous and next face points relative to the cell. It returns the buffer's own array, so
    ''' the next call on the same buffer overwrites the result.
    ''' </summary>
    Private Function GetPixelXProducts(mesh As MeshFV2D, cIdx As Integer, p As PointM, buf As PixelComputeBuffer) As Single()
        Dim c As Mesh.Cell = mesh.Cell(cIdx)
        Dim nFace As Integer = c.Faces.Count
        Dim xProducts = buf.XProducts

        Dim pt As New Point2Double(p)
        For i = 0 To nFace - 1
            Dim fcIdx As Integer = c.Faces(i)
            Dim f As Face = mesh.Faces(fcIdx)
            Dim fpPrevIdx As Integer = f.GetFPPrev(cIdx)
            Dim fpNextIdx As Integer = f.GetFPNext(cIdx)

            Dim fpPrev As Point2Double = mesh.FacePoints(fpPrevIdx).Point
            Dim fpNext As Point2Double = mesh.FacePoints(fpNextIdx).Point

            xProducts(i) = CSng(Utilities.Vector.CrossProduct(pt, fpPrev, fpNext))
        Next
        Return xProducts
    End Function

    ''' <summary>
    ''' Works like the single-point overload, but reads only the first point of the list and the
    ''' first buffer.
    ''' </summary>
    Private Function GetPixelXProducts(mesh As MeshFV2D, cIdx As Integer, points As List(Of PointM), buf As PixelComputeBuffer()) As Single()
        Dim c As Mesh.Cell = mesh.Cell(cIdx)
        Dim nFace As Integer = c.Faces.Count
        Dim xProducts = buf(0).XProducts

        Dim p As PointM = points.First
        Dim pt As New Point2Double(p)
        For i = 0 To nFace - 1
            Dim fcIdx As Integer = c.Faces(i)
            Dim f As Face = mesh.Faces(fcIdx)
            Dim fpPrevIdx As Integer = f.GetFPPrev(cIdx)
            Dim fpNextIdx As Integer = f.GetFPNext(cIdx)

            Dim fpPrev As Point2Double = mesh.FacePoints(fpPrevIdx).Point
            Dim fpNext As Point2Double = mesh.FacePoints(fpNextIdx).Point

            xProducts(i) = CSng(Utilities.Vector.CrossProduct(pt, fpPrev, fpNext))
        Next
        Return xProducts
    End Function

    ''' <summary>
    ''' Collects the face points of the given cells, plus every face attached to those face points.
    ''' Both lists are set to Nothing when the cell list is empty or covers more than a tenth of the
    ''' mesh; for a 5000-cell mesh that limit is 500 cells, so 501 cells give Nothing.
    ''' </summary>
    Private Sub ComputeUniqueFacesAndFacepoints(cellList As List(Of Integer), mesh As MeshFV2D, ByRef uniqueFPs As List(Of Integer), ByRef uniqueFaces As List(Of Integer))
        If cellList.Count > mesh.CellCount * 0.1 OrElse cellList.Count = 0 Then
            uniqueFPs = Nothing
            uniqueFaces = Nothing
            Return
        End If

        uniqueFPs = New List(Of Integer)
        uniqueFaces = New List(Of Integer)

        Dim fpHash As New HashSet(Of Integer)
        Dim fcHash As New HashSet(Of Integer)
        For Each cidx In cellList
            Dim c = mesh.Cell(cidx)
            Dim fpList = mesh.CellFacePoints(cidx)
            For Each fpidx In fpList
                Dim added = fpHash.Add(fpidx)
                ' Faces are looked up only for a face point seen for the first time, so a face
                ' point shared by several cells is expanded only once.
                If added Then
                    Dim fp As FacePoint = mesh.FacePoints(fpidx)
                    For Each fc In fp.Faces
                        fcHash.Add(fc)
                    Next
                End If
            Next
        Next
        uniqueFPs = fpHash.ToList
        uniqueFaces = fcHash.ToList
    End Sub
    ''' <summary>
    ''' Rasterizes each interpolation surface's triangle network in the order given by
    ''' GetRenderOrder. Each unclaimed pixel inside a triangle goes to that surface, together with
    ''' the interpolated z, m and stream direction reported by ComputeCellsZMandDirection, so
    ''' surfaces earlier in the render order win overlapping pixels.
    ''' </summary>
    Private Sub RasterizeCrossSectionRegions(mask As BitArray)
        Dim rast As RasterizeTriangle = New RasterizeTriangle(Me.Raster)
        For Each xsisIdx In _XSIS.GetRenderOrder
            Dim mtn = _XSIS.GetNormalizedMTIN(xsisIdx)
            If Me.Raster.Overlaps(mtn) = False Then Continue For

            For iTri As Integer = 0 To mtn.TriangleCount - 1
                Dim pmA, pmB, pmC As PointM
                mtn.TrianglePointMs(iTri, pmA, pmB, pmC)
                rast.ComputeCellsZMandDirection(pmA, pmB, pmC, Sub(n, z, m, streamNX, streamNY)
                                                                   If mask(n) = False Then
                                                                       ' The pixels of one surface arrive consecutively, so
                                                                       ' a new MappedXSIS is opened only when the surface
                                                                       ' index changes.
                                                                       If MappedXSISs.Count = 0 OrElse Me.MappedXSISs.Last.ID <> xsisIdx Then
                                                                           MappedXSISs.Add(New MappedXSIS(xsisIdx))
                                                                       End If
                                                                       MappedXSISs.Last.Add(n, z, m, streamNX, streamNY)
                                                                       mask(n) = True

                                                                   End If
                                                               End Sub)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Computes the same bilinear weights as BensWeightsSquareCellREUSE for every pixel of the
    ''' clipped block, but with new arrays per pixel and no mask test. Here the velocity weights are
    ''' reciprocals normalized to sum to 1, not the Donate split. Example: n 0.25 and q 0.5 give
    ''' reciprocals 2, 4, 2 and 1.333 for the upper-right, upper-left, lower-left and lower-right
    ''' corners, summing to 9.333.
    ''' </summary>
    Private Function BensWeightsSquareCell_OLD_NOREUSE(mesh As MeshFV2D, cIdx As Integer, backgroundRaster As RasterM) As List(Of SlopingCellPoint)
        Dim cScm As New List(Of SlopingCellPoint)
        Dim cPt As Point2Double = mesh.Cell(cIdx).Point
        Dim fpList As List(Of Point2Double) = mesh.CellFacePoints(cIdx).Select(Function(fpidx) mesh.FacePoints(fpidx).Point).ToList
        Dim minx As Double = Math.Min(fpList(0).X, fpList(2).X)
        Dim maxy As Double = Math.Max(fpList(0).Y, fpList(2).Y)
        Dim maxx As Double = Math.Max(fpList(0).X, fpList(2).X)
        Dim miny As Double = Math.Min(fpList(0).Y, fpList(2).Y)
        Dim cellSize As Double = (CSng(maxx - minx))
        Dim xDenom As Double = maxx - minx
        Dim yDenom As Double = maxy - miny
        Dim fpOrder(3) As Integer
        For i = 0 To 3
            Dim fp = fpList(i)
            If fp.X <= cPt.X AndAlso fp.Y <= cPt.Y Then
                fpOrder(0) = i
            ElseIf fp.X <= cPt.X AndAlso fp.Y >= cPt.Y Then
                fpOrder(1) = i
            ElseIf fp.X >= cPt.X AndAlso fp.Y <= cPt.Y Then
                fpOrder(3) = i
            Else
                fpOrder(2) = i
            End If
        Next

        Dim rastCell As New RasterizeRectangle(backgroundRaster)

        Dim iMin, iMax, jMin, jMax As Integer
        rastCell.ComputeCells(fpList, iMin, iMax, jMin, jMax)

        If iMax < 0 Then
            Return Nothing 'false
        End If
        If iMin >= backgroundRaster.Cols Then
            Return Nothing 'false
        End If
        If jMax < 0 Then
            Return Nothing 'false
        End If
        If jMin >= backgroundRaster.Rows Then
            Return Nothing 'false
        End If

        If iMin < 0 Then iMin = 0
        If iMax >= backgroundRaster.Cols Then iMax = backgroundRaster.Cols - 1
        If jMin < 0 Then jMin = 0
        If jMax >= backgroundRaster.Rows Then jMax = backgroundRaster.Rows - 1


        ' we need a base location for the weights, the bottom left cell (min x min y)
        Dim gridx As Double = backgroundRaster.CellCenterX(iMin)
        Dim gridy As Double = backgroundRaster.CellCenterY(jMin)
        Dim nx As Double = (gridx - minx) / xDenom
        Dim ny As Double = (gridy - miny) / yDenom
        Dim dp As Double = backgroundRaster.CellSize / xDenom
        Dim dq As Double = -1 * backgroundRaster.CellSize / yDenom

        Dim nArr(iMax - iMin) As Double
        Dim nArrInv(iMax - iMin) As Double
        For i = iMin To iMax
            Dim n As Double = nx + dp * (i - iMin)
            If n <= 0 Then n = 0.00001
            If n >= 1.0 Then n = 0.99999
            nArr(i - iMin) = n
            nArrInv(i - iMin) = 1 - n
        Next

        For j = jMin To jMax
            Dim q As Double = ny + dq * (j - jMin)
            If q <= 0 Then q = 0.00001
            If q >= 1 Then q = 0.99999
            Dim qI As Double = 1 - q
            For i = iMin To iMax
                Dim p As Double = nArrInv(i - iMin)
                Dim pI As Double = nArr(i - iMin)
                Dim w(3) As Single
                Dim velWeights(3) As Single
                w(fpOrder(0)) = CSng(p * qI) ' w(qi,pi-1) = W(i-1, j) 'W44
                w(fpOrder(1)) = CSng(p * q) ' w(q,p-1) = W(i-1, j+1)  'W41
                w(fpOrder(2)) = CSng(pI * q) ' w(q,p)  = W(i,j+1)    'W11
                w(fpOrder(3)) = CSng(pI * qI) ' w(qi,p)  = W(i,j)    'W14

                velWeights(fpOrder(2)) = CSng(1 / qI)
                velWeights(fpOrder(1)) = CSng(1 / pI)
                velWeights(fpOrder(0)) = CSng(1 / q)
                velWeights(fpOrder(3)) = CSng(1 / p)

                Dim sumVelocityWeights = velWeights(0) + velWeights(1) + velWeights(2) + velWeights(3)
                velWeights(0) /= sumVelocityWeights
                velWeights(1) /= sumVelocityWeights
                velWeights(2) /= sumVelocityWeights
                velWeights(3) /= sumVelocityWeights

                cScm.Add(New SlopingCellPoint(backgroundRaster.CellIndex(j, i), w, velWeights))
            Next
        Next
        Return cScm
    End Function

    ''' <summary>
    ''' Wraps a single point in a list so it goes through the point query; afterwards InputCount is
    ''' 1.
    ''' </summary>
    Sub ComputeForPoint(point As PointM)
        Dim pts As New PointMs
        pts.Add(point)
        ComputeForPoints(pts)
    End Sub

    ''' <summary>
    ''' Maps each point to the first feature that contains it: mesh cells first, then storage
    ''' polygons, then interpolation surfaces. All three passes share one BitArray, so later passes
    ''' skip points already taken, and point indexes in the results refer to positions in points.
    ''' </summary>
    Sub ComputeForPoints(points As IPoints, Optional reportTime As Boolean = False, Optional reporter As Global.Utility.Progress.ProgressReporter = Nothing)
        If reporter Is Nothing Then reporter = Global.Utility.Progress.ProgressReporter.None()

        _queryType = QueryType.Points
        _raster = Nothing
        _pointCount = points.PointMCount
        ClearStoredLists()

        ' The results stay empty when there are no points or no features, while InputCount still
        ' reports the point count.
        If points.PointMCount = 0 OrElse _XSIS.FeatureCount + _SA.FeatureCount + _D2.FeatureCount = 0 Then Return

        Dim ptsExtent As Extent = points.ComputeExtent

        Dim nPoints As Integer = points.PointMCount
        Dim pointIsMapped As New BitArray(points.PointMCount)

        ' The spatial index covers only the part of the points' extent that lies inside the
        ' geometry, and if the two do not meet, nothing is mapped.
        Dim searchChildExtent As Extent = ptsExtent.IntersectionXY(_geometry.Extent)

        If searchChildExtent IsNot Nothing Then

            ' A zero width or height, as with a single point or points lying in an axis-aligned
            ' line, is replaced by Offset(0.01, 0.01) before the index is built on it.
            If searchChildExtent.Width = 0 OrElse searchChildExtent.Height = 0 Then
                searchChildExtent = searchChildExtent.Offset(0.01, 0.01)
            End If

            ' The points are indexed once, and all three passes share that index.
            Dim spatialExtent As New DistinctSpatialIndex(searchChildExtent, points.PointMCount - 1, 4096)
            spatialExtent.AddRangeInBounds(points)

            Compute2DPointsSloped(points, spatialExtent, pointIsMapped, reportTime, reporter)
            ComputeSAPoints(points, spatialExtent, pointIsMapped, reportTime)
            ComputeXSISPoints(points, spatialExtent, pointIsMapped, reportTime)
        End If

    End Sub

    ''' <summary>
    ''' Tests every unclaimed point against each polygon whose bounding box meets the indexed area;
    ''' here the spatial index supplies only its extent, so each polygon scans all points.
    ''' </summary>
    Private Sub ComputeSAPoints(ipts As IPoints, spatialExtent As DistinctSpatialIndex, mask As BitArray, reportTime As Boolean)
        If _SA.Extent Is Nothing OrElse Not _SA.Extent.MBROverlaps(spatialExtent.Extent) Then Return

        If reportTime Then MeasureTimeStart()

        For iPoly As Integer = 0 To _SA.FeatureCount - 1
            Dim poly As Polygon = _SA.Feature(iPoly)
            If Not poly.MBROverlaps(spatialExtent.Extent) Then
                Continue For
            End If

            For iPt = 0 To ipts.PointMCount - 1
                If mask(iPt) Then Continue For
                Dim pt As PointM = ipts.PointM(iPt)
                If poly.Contains(pt) Then
                    ' Points are visited polygon by polygon, so each polygon's points gather in a
                    ' single SAMap entry.
                    If MappedSAs.Count = 0 OrElse MappedSAs.Last.ID <> iPoly Then MappedSAs.Add(New SAMap(iPoly))
                    MappedSAs.Last.MapPoints.Add(iPt)
                    mask(iPt) = True
                End If
            Next
        Next

        If reportTime Then MeasureTimeStop("Finding points in Storage Area")
    End Sub

    ''' <summary>
    ''' For each complete mesh that meets the indexed area, finds the cell holding each unclaimed
    ''' point through the mesh's cached cell spatial index and a fuzzy containment test. It then
    ''' converts the per-cell point lists into weighted maps with BensWeights, producing only
    ''' sloping maps whatever the cell size.
    ''' </summary>
    Private Sub Compute2DPointsSloped(ipts As IPoints, spatialExtent As DistinctSpatialIndex, mask As BitArray, reportTime As Boolean, Optional reporter As Global.Utility.Progress.ProgressReporter = Nothing)
        If reportTime Then MeasureTimeStart()

        If reporter Is Nothing Then reporter = Global.Utility.Progress.ProgressReporter.None()

        If _D2.Extent Is Nothing OrElse Not _D2.Extent.MBROverlaps(spatialExtent.Extent) Then Return

        Dim nMeshes As Integer = _D2.FeatureCount
        For iMesh = 0 To nMeshes - 1
            Dim mesh As MeshFV2D = _D2.Mesh(iMesh)
            If (Not mesh.IsComplete) OrElse (Not mesh.MBROverlaps(spatialExtent.Extent)) Then Continue For

            Dim cellMasterSpatialIndex As DistinctSpatialIndex = SharedData.GetMeshCellSpatialIndex(mesh)
            Dim sloppedCellIdxMaps As New Dictionary(Of Integer, FlatCellMap)
            Dim percLoadWhole As Single = CSng(iMesh) / nMeshes
            Dim nPts As Integer = ipts.PointMCount
            For iPt = 0 To nPts - 1
                If mask(iPt) Then Continue For
                Dim pt As PointM = ipts.PointM(iPt)
                ' The first candidate cell whose polygon contains the point within 0.00001 takes
                ' it, and Exit For stops the search there.
                Dim ptCellList As List(Of Integer) = cellMasterSpatialIndex.GetElements(pt.X, pt.Y)
                For Each cIdx In ptCellList
                    Dim mCell As Mesh.Cell = mesh.Cell(cIdx)
                    Dim poly = mesh.CellPolygon(cIdx)
                    If poly IsNot Nothing AndAlso poly.ContainsFuzzy(pt.X, pt.Y, 0.00001) Then
                        If sloppedCellIdxMaps.ContainsKey(cIdx) Then
                            sloppedCellIdxMaps(cIdx).MapPoints.Add(iPt)
                        Else
                            sloppedCellIdxMaps.Add(cIdx, New FlatCellMap(cIdx, New List(Of Integer)({iPt})))
                        End If
                        mask(iPt) = True
                        Exit For
                    End If
                Next
                ' Every 1000th point reports overall progress, with each mesh weighted equally.
                ' Example: with 4 meshes, at point 1000 of 4004 in mesh 1 it reports 100 × (0.25 +
                ' 0.25 / 4) = 31.25. A cancel request returns at once, and the current mesh's map
                ' is not added.
                If iPt Mod 1000 = 0 Then
                    Dim perc = (CSng(iPt + 1) / nPts)
                    reporter.ReportProgress(100 * (percLoadWhole + (perc / nMeshes)))
                    If reporter.CancelRequested Then
                        Return
                    End If

                End If
            Next
            ' A mesh that received no points gets no map.
            If sloppedCellIdxMaps.Count > 0 Then

                Dim slopedCellMaps As List(Of SlopingCellMap) = ConvertFlatToSloped(mesh, ipts, sloppedCellIdxMaps.Values.ToList)

                ' compute the range of unique faces and facepoints to attach to this flat map set.
                Dim uniqueFPs As List(Of Integer) = Nothing
                Dim uniqueFaces As List(Of Integer) = Nothing
                ComputeUniqueFacesAndFacepoints(sloppedCellIdxMaps.Values.Select(Function(ss) ss.Index).ToList, mesh, uniqueFPs, uniqueFaces)
                _slopingAreas.Add(New SlopingMeshMap(iMesh, slopedCellMaps, uniqueFaces, uniqueFPs))
            End If
        Next

        If reportTime Then MeasureTimeStop("Finding points in 2D Flow Areas")
    End Sub

    ''' <summary>
    ''' Turns each cell's point index list into SlopingCellPoints by running BensWeights at each
    ''' point, reusing one buffer sized to the cell's face count for all points of that cell.
    ''' </summary>
    Private Function ConvertFlatToSloped(mesh As MeshFV2D, ipts As IPoints, flatVals As List(Of FlatCellMap)) As List(Of SlopingCellMap)
        Dim newList As New List(Of SlopingCellMap)
        Dim areaTol As Single = mesh.AreaTolerance
        For Each cellFlat In flatVals
            Dim newScp As New List(Of SlopingCellPoint)
            Dim cellBuffer As New PixelComputeBuffer(mesh.Cell(cellFlat.Index).Faces.Count)
            For Each ptIdx In cellFlat.MapPoints
                Dim fpW As Single() = Nothing, velW As Single() = Nothing
                BensWeights(ipts.PointM(ptIdx), mesh, cellFlat.Index, areaTol, cellBuffer, fpW, velW)
                newScp.Add(New SlopingCellPoint(ptIdx, fpW, velW))
            Next
            newList.Add(New SlopingCellMap(cellFlat.Index, newScp))
        Next
        Return newList
    End Function
    ''' <summary>
    ''' Maps unclaimed points to mesh cells using exact polygon containment, grouping point indexes
    ''' per cell in a dictionary, and stores flat maps with no face or face point lists.
    ''' </summary>
    Private Sub Compute2DPointsFlat(ipts As IPoints, ext As Extent, mask As BitArray)
        If _D2.Extent Is Nothing OrElse Not _D2.Extent.MBROverlaps(ext) Then Return
        For iMesh = 0 To _D2.FeatureCount - 1
            Dim mesh As MeshFV2D = _D2.Mesh(iMesh)
            If (Not mesh.IsComplete) OrElse (Not mesh.MBROverlaps(ext)) Then Continue For

            Dim cellIndex = SharedData.GetMeshCellSpatialIndex(mesh)
            Dim flatCellIdxMaps As New Dictionary(Of Integer, FlatCellMap)
            For iPt = 0 To ipts.PointMCount - 1
                If mask(iPt) Then Continue For
                Dim pt As PointM = ipts.PointM(iPt)
                Dim ptList As List(Of Integer) = cellIndex.GetElements(pt.X, pt.Y)
                For Each cIdx In ptList
                    Dim mCell As Mesh.Cell = mesh.Cell(cIdx)
                    Dim poly = mesh.CellPolygon(cIdx)
                    If poly IsNot Nothing AndAlso poly.Contains(pt) Then
                        If flatCellIdxMaps.ContainsKey(cIdx) Then flatCellIdxMaps(cIdx).MapPoints.Add(iPt) Else flatCellIdxMaps.Add(cIdx, New FlatCellMap(cIdx, New List(Of Integer)({iPt})))
                        mask(iPt) = True
                    End If
                Next
            Next
            If flatCellIdxMaps.Count > 0 Then _flatAreas.Add(New FlatMeshMap(iMesh, flatCellIdxMaps.Values.ToList, Nothing, Nothing))
        Next
    End Sub

    ''' <summary>
    ''' For each triangle network that meets the indexed area, gathers candidate points from the
    ''' shared index and loads them into a smaller SpatialIndex over that network. Each unclaimed
    ''' point is then tested against each triangle's extent and shape, and ComputeZM interpolates
    ''' two values at the point, which are stored as singles with the point index. Earlier surfaces
    ''' take priority.
    ''' </summary>
    Private Sub ComputeXSISPoints(ipts As IPoints, spatialExtent As DistinctSpatialIndex, mask As BitArray, reportTime As Boolean)
        If _XSIS.Extent Is Nothing OrElse Not _XSIS.Extent.MBROverlaps(spatialExtent.Extent) Then Return

        If reportTime Then MeasureTimeStart()
        Dim nxsis As Integer = _XSIS.FeatureCount
        For iXSIS As Integer = 0 To nxsis - 1
            Dim mtn As Tin = _XSIS.GetNormalizedMTIN(iXSIS)
            If Not mtn.MBROverlaps(spatialExtent.Extent) Then Continue For

            Dim searchAreaIndexes As List(Of Integer) = spatialExtent.GetElements(mtn, True)
            Dim spatialIndex As New SpatialIndex(Of Integer)(mtn, 64)
            For Each ptidx In searchAreaIndexes
                spatialIndex.AddInBounds(ipts.PointM(ptidx), ptidx)
            Next

            For iTri As Integer = 0 To mtn.TriangleCount - 1

                Dim ts As Extent = mtn.TriangleExtent(iTri)
                For Each iPt In spatialIndex.GetElements(ts, True)
                    If mask(iPt) Then Continue For
                    Dim pt As PointM = ipts.PointM(iPt)
                    If Not ts.Contains(pt) Then Continue For
                    Dim ts2 = mtn.TriangleShape(iTri)
                    ts2.tolerance = 0.0001
                    Dim x, y As Double
                    If ts2.ComputeZM(pt.X, pt.Y, x, y) Then
                        If MappedXSISs.Count = 0 OrElse MappedXSISs.Last.ID <> iXSIS Then MappedXSISs.Add(New MappedXSIS(iXSIS))
                        MappedXSISs.Last.Add(iPt, CSng(x), CSng(y))
                        mask(iPt) = True
                    End If
                Next
            Next
        Next

        If reportTime Then MeasureTimeStop("Finding points in XS Interpolation Surface Regions")
    End Sub

    ''' <summary>
    ''' Starts a new timing run, creating the stopwatch on first use and zeroing it on later calls.
    ''' </summary>
    Sub MeasureTimeStart()
        If _stopWatch Is Nothing Then
            _stopWatch = New Stopwatch
        Else
            _stopWatch.Reset()
        End If
        _stopWatch.Start()
    End Sub

    ''' <summary>
    ''' Stops the stopwatch, and the elapsed time stays in _stopWatch until the next
    ''' MeasureTimeStart.
    ''' </summary>
    Sub MeasureTimeStop(label As String)
        _stopWatch.Stop()
    End Sub

    ''' <summary>
    ''' Marks a line query and clears the results; it returns False when the geometry has no
    ''' features, so ComputeForLine exits with intersections unchanged.
    ''' </summary>
    Private Function LineInitialize() As Boolean
        _queryType = QueryType.Line
        ClearStoredLists()

        If _XSIS.FeatureCount + _SA.FeatureCount + _D2.FeatureCount = 0 Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Samples a polyline at each crossing of a boundary, mesh face or surface edge, and at its own
    ''' vertices. Points are optionally added so no gap exceeds maxSegmentLen, and the samples are
    ''' then mapped as a point query. intersections receives the samples in order along the line,
    ''' and point i of the results refers to intersections(i).
    ''' </summary>
    Sub ComputeForLine(pline As Polyline, ByRef intersections As List(Of PointOnPolyline), Optional maxSegmentLen As Double = Double.NaN)
        If LineInitialize() = False Then Return
        intersections = ComputeGeometryIntersections(pline)

        If Not Double.IsNaN(maxSegmentLen) Then
            SubsampleIntersections(pline, intersections, maxSegmentLen)
        End If

        ComputeForPoints(New PointMs(intersections.Select(Function(pop) pop.PointM)))
    End Sub

    ''' <summary>
    ''' Also samples the line wherever cutTerrain's profile has a point, treating each profile X as
    ''' a distance along the line, then re-sorts all samples by distance along the line.
    ''' </summary>
    Sub ComputeForLine(pline As Polyline, cutTerrain As TerrainLayer, ByRef intersections As List(Of PointOnPolyline), Optional maxSegmentLen As Double = Double.NaN)
        If LineInitialize() = False Then Return
        intersections = ComputeGeometryIntersections(pline)

        If cutTerrain IsNot Nothing Then
            Dim prof As Profile = cutTerrain.ComputeProfile(pline, CSng(_geometry.FilterToleranceXY))
            intersections.AddRange(prof.Select(Function(p) pline.PointAtDistance(p.X)))
            intersections = intersections.OrderBy(Function(pop) pline.DistanceAlong(pop)).ToList
        End If

        If Not Double.IsNaN(maxSegmentLen) Then
            SubsampleIntersections(pline, intersections, maxSegmentLen)
        End If

        ComputeForPoints(New PointMs(intersections.Select(Function(pop) pop.PointM)))
    End Sub

    ''' <summary>
    ''' Merges caller-supplied points with the crossings, sorts once, optionally subsamples, and
    ''' then drops any point within dedupeLength of the last point kept. Example: with dedupeLength
    ''' 0.01, two points 0.005 apart keep only the first. The test uses straight-line distance
    ''' between the points, not distance along the line.
    ''' </summary>
    Sub ComputeForLine(pline As Polyline, extraPoints As List(Of PointOnPolyline), ByRef intersections As List(Of PointOnPolyline), Optional maxSegmentLen As Double = Double.NaN, Optional dedupeLength As Double = 0.01)
        If LineInitialize() = False Then Return
        intersections = ComputeGeometryIntersections(pline, False)
        intersections.AddRange(extraPoints)
        intersections = PointOnPolyline.Sort(intersections)

        If Not Double.IsNaN(maxSegmentLen) Then
            SubsampleIntersections(pline, intersections, maxSegmentLen)
        End If

        If dedupeLength > 0 AndAlso Not Double.IsNaN(dedupeLength) Then
            Dim deduped As New List(Of PointOnPolyline)
            deduped.Add(intersections.First)
            For i = 1 To intersections.Count - 1
                Dim lastPoint = deduped.Last
                Dim newPoint = intersections(i)
                If newPoint.PointM.DistanceTo(lastPoint.PointM) > dedupeLength Then deduped.Add(newPoint)
            Next
            intersections = deduped
        End If
        ComputeForPoints(New PointMs(intersections.Select(Function(pop) pop.PointM)))
    End Sub

    ''' <summary>
    ''' Adds evenly spaced points inside every gap longer than maxSegLength, measured along the
    ''' line, and then re-sorts. Example: a 25-unit gap with a limit of 10 gives nAdd 3 and spacing
    ''' 8.33, adding points at 8.33, 16.67 and 25 past the gap start, so the last one lands at the
    ''' same distance as the gap's end point.
    ''' </summary>
    Public Sub SubsampleIntersections(pline As Polyline, ByRef intersections As List(Of PointOnPolyline), maxSegLength As Double)
        Dim morePoints As New List(Of PointOnPolyline)
        For i = 0 To intersections.Count - 2
            Dim popA = intersections(i)
            Dim popB = intersections(i + 1)

            Dim cumDistA = pline.DistanceAlong(popA)
            Dim segLen = pline.DistanceAlong(popB) - cumDistA
            If segLen > maxSegLength Then
                Dim nAdd As Integer = Math.Ceiling(segLen / maxSegLength)
                If nAdd > 0 Then
                    Dim increment = segLen / nAdd
                    For nEx = 1 To nAdd
                        Dim pop As PointOnPolyline = pline.PointAtDistance(cumDistA + nEx * increment)
                        morePoints.Add(pop)
                    Next
                End If
            End If
        Next
        intersections.AddRange(morePoints)
        intersections = PointOnPolyline.Sort(intersections)
    End Sub

    ''' <summary>
    ''' Collects candidate sample points along the line. Interior mesh faces and surface triangle
    ''' edges contribute their exact crossings. Each crossing of a mesh perimeter face or storage
    ''' polygon instead contributes a pair of points FilterToleranceXY before and after it along the
    ''' line, so the samples fall on both sides of that boundary. All vertices of the line are added
    ''' too, and sorting is optional because one ComputeForLine overload sorts after adding its own
    ''' points.
    ''' </summary>
    Private Function ComputeGeometryIntersections(pline As Polyline, Optional ensureSorted As Boolean = True) As List(Of PointOnPolyline)
        Dim lineExtent As Extent = pline.ComputeExtent()
        Dim lineLength As Double = pline.Length
        Dim tol As Double = _geometry.FilterToleranceXY

        Dim result As New List(Of PointOnPolyline)

        For iDef As Integer = 0 To _D2.FeatureCount - 1
            ' Faces near the line come from the mesh's cached face spatial index.
            Dim mesh = _D2.Meshes(iDef)
            If Not mesh.IsComplete Then Continue For
            Dim mpExt = mesh.Perimeter.ComputeExtent
            If Not lineExtent.MBROverlaps(mpExt) Then Continue For

            Dim fcIdxs = SharedData.GetMeshFaceSpatialIndex(mesh).GetElements(pline)
            For Each fc In fcIdxs
                Dim segments = mesh.FaceSegments(fc).ToList
                If mesh.FaceIsPerimeter(fc) Then
                    For Each seg In segments
                        Dim lineIntersects As List(Of PointIntersect) = pline.GetLineIntersectionMulti(seg)
                        For Each pop In lineIntersects.Select(Function(pi) pi.APointOnPolyline)
                            Dim cumDist = pline.DistanceAlong(pop)

                            ' This needs some thought... as I've written it now, it has a maximum extent to the: radius + 2 * tolerancefilterxy * lineLengthPixels at conservative resolution
                            ' Chances are pixels on the boundaries in which a line is most likely to wander out of and back into a polygon over is extremely small
                            ' After careful consideration, I don't think a point even at tolerance is necessary.
                            ' I'm thinking simply distance tolerance along line = tolerancefilterxy * lineLengthPixels at conservative resolution is fine
                            ' and adding both points on either end.  The worst case of a rouge pixel is still a tolerancefilterxy * 2 shift in the line to its nearest points.
                            Dim fracX1, fracX2 As Double
                            ' Fractions are clamped to the range 0 to 1, so bracket points near
                            ' the line's ends stay on the line. Example: length 100, tolerance 0.5
                            ' and a crossing at distance 30 give fractions 0.305 and 0.295.
                            fracX1 = (cumDist + tol) / lineLength
                            fracX2 = (cumDist - tol) / lineLength
                            If fracX2 < 0 Then fracX2 = 0
                            If fracX1 > 1 Then fracX1 = 1

                            result.Add(pline.PointAtFraction(fracX1))
                            result.Add(pline.PointAtFraction(fracX2))

                        Next
                    Next
                Else
                    For Each seg In segments
                        result.AddRange(pline.GetLineIntersectionMulti(seg).Select(Function(pi) pi.APointOnPolyline))
                    Next
                End If
            Next
        Next

        For iSA = 0 To _SA.FeatureCount - 1
            Dim sa As Polygon = _SA.Polygon(iSA)
            Dim saext = sa.ComputeExtent
            If Not lineExtent.MBROverlaps(saext) Then Continue For
            For Each pop In pline.GetLineIntersectionMulti(sa).Select(Function(pi) pi.APointOnPolyline)
                Dim cumDist = pline.DistanceAlong(pop)

                ' This needs some thought... as I've written it now, it has a maximum extent to the: radius + 2 * tolerancefilterxy * lineLengthPixels at conservative resolution
                ' Chances are pixels on the boundaries in which a line is most likely to wander out of and back into a polygon over is extremely small
                ' After careful consideration, I don't think a point even at tolerance is necessary.
                ' I'm thinking simply distance tolerance along line = tolerancefilterxy * lineLengthPixels at conservative resolution is fine
                ' and adding both points on either end.  The worst case of a rouge pixel is still a tolerancefilterxy * 2 shift in the line to its nearest points.
                Dim fracX1, fracX2 As Double
                fracX1 = (cumDist + tol) / lineLength
                fracX2 = (cumDist - tol) / lineLength
                If fracX2 < 0 Then fracX2 = 0
                If fracX1 > 1 Then fracX1 = 1

                result.Add(pline.PointAtFraction(fracX1))
                result.Add(pline.PointAtFraction(fracX2))

            Next
        Next

        For iXSS As Integer = 0 To _XSIS.FeatureCount - 1
            Dim mtn As Tin = _XSIS.GetNormalizedMTIN(iXSS)
            ' A temporary edge index is built for each surface on every call, unlike the cached
            ' mesh indexes.
            Dim spatialIndex As New DistinctSpatialIndex(mtn.ComputeExtent, mtn.EdgeCount, 4096)
            For iEdge As Integer = 0 To mtn.EdgeCount - 1
                Dim seg As SegmentM = mtn.Edge(iEdge)
                spatialIndex.Add(seg, iEdge)
            Next
            Dim searchAreaIndexes As List(Of Integer) = spatialIndex.GetElements(pline)
            For Each idxEdge In searchAreaIndexes
                result.AddRange(pline.GetLineIntersectionMulti(mtn.Edge(idxEdge)).Select(Function(pi) pi.APointOnPolyline))
            Next
        Next

        ' Each vertex except the last is added as a PointOnPolyline at segment i with offset 0,
        ' and the last vertex comes from LastPointOnPolyline.
        For i = 0 To pline.Count - 2
            result.Add(New PointOnPolyline(pline.PointM(i), i, 0))
        Next
        result.Add(pline.LastPointOnPolyline)

        Dim sorted As List(Of PointOnPolyline)
        If ensureSorted Then
            sorted = PointOnPolyline.Sort(result)
        Else
            sorted = result
        End If
        Return sorted
    End Function
    ''' <summary>
    ''' Finds the ranges of distance along the line that lie inside valid mesh perimeters and,
    ''' separately, inside valid storage polygons, using each polygon's entry and exit points;
    ''' ranges from successive polygons are merged into the running lists with CombineBlockRange.
    ''' </summary>
    Private Sub ComputeBlockRanges(pline As Polyline, ByRef blocked2d As List(Of Tuple(Of Single, Single)), ByRef blockedSA As List(Of Tuple(Of Single, Single)))
        Dim lineExt As Extent = pline.ComputeExtent
        blocked2d = New List(Of Tuple(Of Single, Single))

        For Each mesh As Global.RasMapperLib.MeshFV2D In _D2.Meshes
            If mesh.IsComplete = False Then Continue For
            Dim perimExt As Extent = mesh.Perimeter.ComputeExtent
            If lineExt.MBROverlaps(perimExt) = False Then Continue For
            Dim mpoly As Polygon = mesh.Perimeter
            If Polygon.IsValidPolygon(mpoly) = False Then Continue For

            Dim entryExits As List(Of Tuple(Of PointOnPolyline, PointOnPolyline)) = mpoly.EntryExitPoints(pline)
            Dim blockedRanges As IEnumerable(Of Tuple(Of Single, Single)) = entryExits.Select(Function(tup) New Tuple(Of Single, Single)(pline.DistanceAlong(tup.Item1), pline.DistanceAlong(tup.Item2)))

            blocked2d = CombineBlockRange(blocked2d, blockedRanges.ToList)

        Next

        blockedSA = New List(Of Tuple(Of Single, Single))
        For i = 0 To _SA.FeatureCount - 1
            Dim p As Polygon = _SA.Polygon(i)
            If Polygon.IsValidPolygon(p) = False Then Continue For

            Dim ext As Extent = p.ComputeExtent
            If pline.MBROverlaps(ext) = False Then Continue For

            Dim entryExits As List(Of Tuple(Of PointOnPolyline, PointOnPolyline)) = p.EntryExitPoints(pline)
            Dim blockedRanges As IEnumerable(Of Tuple(Of Single, Single)) = entryExits.Select(Function(tup) New Tuple(Of Single, Single)(pline.DistanceAlong(tup.Item1), pline.DistanceAlong(tup.Item2)))

            blockedSA = CombineBlockRange(blockedSA, blockedRanges.ToList)

        Next

    End Sub

    ''' <summary>
    ''' Merges two lists of (start, end) ranges after sorting each by start, walking both lists as
    ''' in a merge. Two ranges where one ends exactly where the other starts are joined, e.g. (0,5)
    ''' and (5,9) give (0,9). If the two ranges do not overlap, the earlier one is emitted and only
    ''' its list advances. Overlapping ranges emit one range from the earlier start to the end of
    ''' the later-starting range, e.g. (0,5) and (3,9) give (0,9). Equal starts that are not joined
    ''' at an end throw ArgumentException.
    ''' </summary>
    Private Function CombineBlockRange(c1List As List(Of Tuple(Of Single, Single)), c2List As List(Of Tuple(Of Single, Single))) As List(Of Tuple(Of Single, Single))
        Dim combined As New List(Of Tuple(Of Single, Single))
        c1List = c1List.OrderBy(Function(tup) tup.Item1).ToList
        c2List = c2List.OrderBy(Function(tup) tup.Item1).ToList
        Dim taC1 As Integer = 0
        Dim taC2 As Integer = 0

        While True
            ' Once either list is used up, the rest of the other list is copied over unchanged.
            If taC1 = c1List.Count Then
                combined.AddRange(c2List.GetRange(taC2, c2List.Count - taC2))
                Exit While
            End If
            If taC2 = c2List.Count Then
                combined.AddRange(c1List.GetRange(taC1, c1List.Count - taC1))
                Exit While
            End If

            Dim n1d1 As Single = c1List(taC1).Item1
            Dim n1d2 As Single = c1List(taC1).Item2
            Dim n2d1 As Single = c2List(taC2).Item1
            Dim n2d2 As Single = c2List(taC2).Item2

            If n2d1 = n1d2 Then
                combined.Add(New Tuple(Of Single, Single)(n1d1, n2d2))
                taC1 += 1
                taC2 += 1

            ElseIf n1d1 = n2d2 Then
                combined.Add(New Tuple(Of Single, Single)(n2d1, n1d2))
                taC1 += 1
                taC2 += 1

            ElseIf n1d1 > n2d2 Then
                'n1 comes "after/ahead/higher" than n2... so n2 is added
                combined.Add(New Tuple(Of Single, Single)(n2d1, n2d2))
                taC2 += 1

            ElseIf n2d1 > n1d2 Then
                'n2 is greater but n1 is lower so n1 is added first 
                combined.Add(New Tuple(Of Single, Single)(n1d1, n1d2))
                taC1 += 1

            ElseIf n1d1 > n2d1 Then
                ' n1 is begins higher/later than n2, and n2 is lower than n1 end, so n2d1 to n1d2 is removed and replaced (and this unaccounted for section from the next block is appended
                combined.Add(New Tuple(Of Single, Single)(n2d1, n1d2))
                taC1 += 1
                taC2 += 1

            ElseIf n2d1 > n1d1 Then
                combined.Add(New Tuple(Of Single, Single)(n1d1, n2d2))
                taC1 += 1
                taC2 += 1
            Else
                Throw New ArgumentException


            End If
        End While
        Return combined
    End Function

    ''' <summary>
    ''' Kind of the last query; Line is set only while a line query is being prepared, before it
    ''' hands over to the point query.
    ''' </summary>
    Private Enum QueryType As Integer
        None = 0
        Raster = 1
        Points = 2
        Line = 3
    End Enum

End Class
