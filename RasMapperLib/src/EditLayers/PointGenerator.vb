' Regenerates the mesh computation points of a 2D geometry by filling each perimeter and each
' region with a square or hexagonal grid at its cell size, then rebuilding rows of points parallel
' to breaklines and region boundaries. A run first builds a package per polygon (polygon,
' development TIN and segment spatial index). It then builds protection zones around inactive
' breaklines and regions that carry the one-cell radius option, and every later delete or add is
' filtered through those zones. Points live in feature 0 of the mesh points layer, and deletions
' are lists of indices into that feature, each batch computed against the current list and applied
' in one call. A second shared entry point only deletes the points inside a given polygon.
Namespace EditLayers

Public Class PointGenerator

#Region "Constants"

    ''' <summary>
    ''' Index of the single multipoint feature that holds every mesh point; the modify notice uses
    ''' it, while other members address the same feature with a literal 0.
    ''' </summary>
    Private Const PointLayerFID As Integer = 0

#End Region
#Region " Classes "

    ''' <summary>
    ''' Holds spatial packages for the three most common activities
    '''     - Break Polygon DMZ
    '''     - Mesh Region Expansion
    '''     - Break Line processing
    ''' </summary>
    Private Class PolygonSpatialPackage
        ''' <summary>
        ''' Polygon plus its development TIN (used for point-in-polygon tests) and its segment
        ''' spatial index (used for boundary-distance tests); the generate and delete routines take
        ''' all three together.
        ''' </summary>
        Public Polygon As Polygon
        Public DevelopmentTIN As DevelopmentTin
        Public SegmentSpatialIndex As SpatialIndex(Of Integer)
        Public Extent As Extent
        Public Sub New(pgon As Polygon, devTin As DevelopmentTin, segSpIdx As SpatialIndex(Of Integer))
            Me.Polygon = pgon
            Me.DevelopmentTIN = devTin
            Me.SegmentSpatialIndex = segSpIdx
            ' The extent is computed once here, so it is not updated if the Polygon field is later
            ' replaced.
            Me.Extent = pgon.ComputeExtent
        End Sub

        ''' <summary>
        ''' A package counts only when the polygon passes the library's validity check and both
        ''' helper structures exist; packages that fail are stored as Nothing by the callers.
        ''' </summary>
        Public Function IsValid() As Boolean
            Return RasMapperLib.Polygon.IsValidPolygon(Me.Polygon) AndAlso DevelopmentTIN IsNot Nothing AndAlso SegmentSpatialIndex IsNot Nothing
        End Function

    End Class

    ''' <summary>
    ''' Per-polygon grid settings: the cell size, the distance from the boundary inside which grid
    ''' points are rejected, and the hexagon flag, which shifts odd rows.
    ''' </summary>
    Private Class GeneratePointParameters
        Public CellSize As Double
        Public DistanceBuffer As Double
        Public GenerateAsHexagon As Boolean
        Public Sub New(cs As Double, distBuf As Double, genAsHex As Boolean)
            CellSize = cs
            DistanceBuffer = distBuf
            GenerateAsHexagon = genAsHex
        End Sub

        Public Function IsValid() As Boolean
            ' NaN or non-positive cell size, or a NaN or negative buffer, rejects the settings.
            ' For example, a cell size of 0.0003 gives a buffer of 0.25 * 0.0003 - 0.0001 =
            ' -0.000025, which fails here.
            If Double.IsNaN(CellSize) OrElse CellSize <= 0 OrElse Double.IsNaN(DistanceBuffer) OrElse DistanceBuffer < 0 Then
                Return False
            End If
            Return True
        End Function
    End Class

    ''' <summary>
    ''' Splits groups per breakline
    '''     - Outside and Inside of the breakline
    '''     - Width of the breakline.
    '''     - # of points at prescribed spacing along the breakline at either side
    '''     - The First two will remain fixed - Computed in one step and saved for the mesh.
    '''     - Last will change with each primary offset positioning
    ''' </summary>
    Private Class BreaklineParameters
        'Properties specified from breakline, regardless of inside/outside
        Public NearSpacing, FarSpacingOutside, FarSpacingInside As Single
        ''' <summary>
        ''' Number of extra rows at the near spacing, after the first row, on each side of the line;
        ''' SetSanitizeNearRepeats keeps it at zero or above.
        ''' </summary>
        Public NearRepeats As Integer
        ''' <summary>
        ''' Line resampled at the near spacing; the deletion sweep and point rows are built from its
        ''' vertices.
        ''' </summary>
        Public DiscretizedBreakline As Polyline
        ''' <summary>
        ''' Either a breakline polyline or a region Polygon; later steps test its runtime type to
        ''' choose ring or open-line handling.
        ''' </summary>
        Public OriginalFeature As Polyline
        ''' <summary>
        ''' Read only by BuildDMZ, which builds a protection zone for the feature when this is True.
        ''' </summary>
        Public EnforceOneCellRadius As Boolean

        ''' <summary>
        ''' Set by NeedsExtraPoints_Step2 for open lines only; region rings keep the default False,
        ''' so they never get end-extension points.
        ''' </summary>
        Public AddBeforeFirstSegment As Boolean
        Public AddAfterLastSegment As Boolean

        ''' <summary>
        ''' Parallel lists: entry k of the offsets is the distance of row k from the line, and entry
        ''' k of the factors is how many discretized vertices, or what fraction of a segment, one
        ''' point in that row spans.
        ''' </summary>
        Public CellOffsetsOutside As List(Of Single)
        Public CellOffsetsInside As List(Of Single)
        Public CellSizeFactorsOutside As List(Of Integer)
        Public CellSizeFactorsInside As List(Of Integer)

        Public Sub New()

        End Sub

        ''' <summary>
        ''' NaN, zero or negative, and Single.MaxValue all count as unset; only then is the spacing
        ''' replaced, so a second call with another fallback applies only if the first fallback was
        ''' also unset.
        ''' </summary>
        Public Sub OverwriteNearSpacingIfBad(replaceSpacing As Single)
            If Single.IsNaN(NearSpacing) OrElse NearSpacing <= 0 OrElse NearSpacing = Single.MaxValue Then
                NearSpacing = replaceSpacing
            End If
        End Sub
        Public Sub OverwriteFarOutsideSpacingIfBad(replaceSpacing As Single)
            If Single.IsNaN(FarSpacingOutside) OrElse FarSpacingOutside <= 0 OrElse FarSpacingOutside = Single.MaxValue Then
                FarSpacingOutside = replaceSpacing
            End If
        End Sub
        Public Sub OverwriteFarInsideSpacingIfBad(replaceSpacing As Single)
            If Single.IsNaN(FarSpacingInside) OrElse FarSpacingInside <= 0 OrElse FarSpacingInside = Single.MaxValue Then
                FarSpacingInside = replaceSpacing
            End If
        End Sub
        ''' <summary>
        ''' Negative counts and Integer.MaxValue become zero, so the repeat loop in
        ''' ComputeOffsetSpacing never runs for them.
        ''' </summary>
        Public Sub SetSanitizeNearRepeats(nearRepeatCount As Integer)
            If nearRepeatCount < 0 OrElse nearRepeatCount = Integer.MaxValue Then
                Me.NearRepeats = 0
            Else
                Me.NearRepeats = nearRepeatCount
            End If
        End Sub

        ''' <summary>
        ''' All three spacings must be set and positive; a fallback that was itself zero leaves a
        ''' spacing invalid and the line is dropped.
        ''' </summary>
        Public Function IsParametersValid() As Boolean
            If Single.IsNaN(NearSpacing) OrElse NearSpacing <= 0 OrElse NearSpacing = Single.MaxValue Then
                Return False
            ElseIf Single.IsNaN(FarSpacingOutside) OrElse FarSpacingOutside <= 0 OrElse FarSpacingOutside = Single.MaxValue Then
                Return False
            ElseIf Single.IsNaN(FarSpacingInside) OrElse FarSpacingInside <= 0 OrElse FarSpacingInside = Single.MaxValue Then
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Also requires both geometries, so a line counts only after DiscretizeLine has run.
        ''' </summary>
        Public Function IsValid() As Boolean
            If OriginalFeature Is Nothing OrElse DiscretizedBreakline Is Nothing Then
                Return False
            Else
                Return IsParametersValid()
            End If
        End Function

        Public Function GetCellOffsets(isOutside As Boolean) As List(Of Single)
            If isOutside Then
                Return CellOffsetsOutside
            Else
                Return CellOffsetsInside
            End If
        End Function

        Public Function GetCellSizeFactors(isOutside As Boolean) As List(Of Integer)
            If isOutside Then
                Return CellSizeFactorsOutside
            Else
                Return CellSizeFactorsInside
            End If
        End Function

        Public Function GetFarSpacing(isOutside As Boolean) As Single
            If isOutside Then
                Return Me.FarSpacingOutside
            Else
                Return Me.FarSpacingInside
            End If
        End Function

        ''' <summary>
        ''' Stores the list references themselves, so lists filled by the caller after this call are
        ''' the lists the parameters hold.
        ''' </summary>
        Public Sub SetFarOffsets(offsets As List(Of Single), offsetFactors As List(Of Integer), isOutside As Boolean)
            If isOutside Then
                Me.CellOffsetsOutside = offsets
                Me.CellSizeFactorsOutside = offsetFactors
            Else
                Me.CellOffsetsInside = offsets
                Me.CellSizeFactorsInside = offsetFactors
            End If
        End Sub

    End Class

#End Region 'Classes

#Region "Properties"
    ''' <summary>
    ''' Largest blanking distance used so far in this run. GenerateMeshPointsAddBLPoint uses it as
    ''' the search radius, so an earlier point with a larger blanking distance than the current one
    ''' is still found.
    ''' </summary>
    Private _maxBlankingDistance As Double = 0
    ''' <summary>
    ''' Shared flag; once debug mode sets it, nothing shown resets it.
    ''' </summary>
    Private Shared _trackingDebug As Boolean = False
    ''' <summary>
    ''' Debug layers are shared across instances, so every run writes into the same layers.
    ''' </summary>
    Private Shared _protectionPolys As New PolygonFeatureLayer("Protection Polygons")
    Private Shared _deleteOutsidePolys As New PolygonFeatureLayer("Deletion Polygons (Outside)")
    Private Shared _deleteInsidePolys As New PolygonFeatureLayer("Deletion Polygons (Inside)")
    Private Shared _deleteOutsideTris As New PolygonFeatureLayer("Deletion TINs (Outside)")
    Private Shared _deleteInsideTris As New PolygonFeatureLayer("Deletion TINs (Inside)")
    Private Shared _protectionTINs As New TinFeatureLayer("Protection TINs")

#End Region

#Region "Constructors"
    ''' <summary>
    ''' Builds a fresh generator so the cached layers, packages and protection zones belong to this
    ''' run only; a Nothing list means every feature of that layer.
    ''' </summary>
    Public Shared Sub RegenerateMeshPoints(
        geom As RASGeometry,
        Optional activeBlines As IList(Of Integer) = Nothing,
        Optional activeRegions As IList(Of Integer) = Nothing,
        Optional activePerims As IList(Of Integer) = Nothing,
        Optional regeneratePerims As IList(Of Integer) = Nothing)

        Dim pg As New PointGenerator(geom)
        pg.RegenerateMeshPoints(activeBlines, activeRegions, activePerims, regeneratePerims)
    End Sub

    ''' <summary>
    ''' Saves the computation points that RegenerateMeshPoints changed, for an editor of a layer that
    ''' regenerates them, unless the points' own edit session saves them. That editor's write to the
    ''' shared geometry file would otherwise make the points layer reload the old points from it.
    ''' </summary>
    Public Shared Sub SaveRegeneratedPoints(geom As RASGeometry)
        ' A Nothing geometry or points layer makes this do nothing, and so does a points layer
        ' that is in its own edit session.
        Dim pts = geom?.MeshPoints
        If pts IsNot Nothing AndAlso Not pts.IsEditingData Then pts.Save()
    End Sub

    ''' <summary>
    ''' Runs only in debug mode; it turns on tracking and shows the zones and deletion areas of the
    ''' latest run.
    ''' </summary>
    Private Sub EnableDebugRegions()
        If SharedData.DebugMode Then
            _trackingDebug = True
            _deleteOutsideTris.IsDebugLayer = True
            _deleteInsideTris.IsDebugLayer = True
            _protectionPolys.IsDebugLayer = True
            _deleteOutsidePolys.IsDebugLayer = True
            _deleteInsidePolys.IsDebugLayer = True
            _protectionTINs.IsDebugLayer = True

            ' Clearing first means the debug layers show only the geometry from this run.
            _deleteOutsideTris.DeleteAllFeatures()
            _deleteInsideTris.DeleteAllFeatures()
            _protectionPolys.DeleteAllFeatures()
            _deleteOutsidePolys.DeleteAllFeatures()
            _deleteInsidePolys.DeleteAllFeatures()
            _protectionTINs.DeleteAllFeatures()

            ' AddIfNotContains keeps repeated runs from adding the same layer to the map group
            ' twice.
            SharedData.RasMapper.MapLayersGroup.AddIfNotContains(_protectionPolys)
            SharedData.RasMapper.MapLayersGroup.AddIfNotContains(_deleteOutsidePolys)
            SharedData.RasMapper.MapLayersGroup.AddIfNotContains(_deleteInsidePolys)
            SharedData.RasMapper.MapLayersGroup.AddIfNotContains(_protectionTINs)
            SharedData.RasMapper.MapLayersGroup.AddIfNotContains(_deleteOutsideTris)
            SharedData.RasMapper.MapLayersGroup.AddIfNotContains(_deleteInsideTris)

        End If

    End Sub

    ''' <summary>
    ''' Caches the geometry's layers and tolerance; EnableDebugRegions must run before BuildDMZ,
    ''' because BuildDMZ checks the tracking flag.
    ''' </summary>
    Private Sub New(geom As RASGeometry)
        _geom = geom

        _tolerance = _geom.FilterToleranceXY
        _blineLayer = _geom.BreakLines
        _regionLayer = _geom.MeshRegions
        _perimLayer = _geom.MeshPerimeters
        _ptsLayer = _geom.MeshPoints
        EnableDebugRegions()
    End Sub
#End Region

#Region "Main Entry Point"
    ''' <summary>
    ''' Order matters here. Protection zones must exist before any deletion or generation, because
    ''' both consult them. Perimeters are filled first, then each region clears and refills its
    ''' overlap with each perimeter. Breaklines run last so the grid steps cannot clear their rows.
    ''' Any exception ends the run without the modify notice or the replot and is passed on.
    ''' </summary>
    Private Sub RegenerateMeshPoints(
        Optional activeBlines As IList(Of Integer) = Nothing,
        Optional activeRegions As IList(Of Integer) = Nothing,
        Optional activePerims As IList(Of Integer) = Nothing,
        Optional regeneratePerims As IList(Of Integer) = Nothing)
        'We should run this with only one multipoint per layer
        If _ptsLayer.FeatureCount > 1 Then
            ' Every index list below refers to feature 0, so a second multipoint feature would
            ' leave its points outside all deletes and adds.
            Throw New Exception("Can't call this function with multiple multipoints")
        End If
        If _ptsLayer.FeatureCount = 0 Then
            ' An empty multipoint is added so that Points(0) and EditableFeature(0) exist for the
            ' later steps.
            _ptsLayer.AddFeature(New Points(New PointMs))
        End If
        ' Nothing means every feature is active. An empty list is kept as given, so passing an
        ' empty list is different from passing Nothing.
        If activeBlines Is Nothing Then activeBlines = Enumerable.Range(0, _blineLayer.FeatureCount).ToList
        If activeRegions Is Nothing Then activeRegions = Enumerable.Range(0, _regionLayer.FeatureCount).ToList
        If activePerims Is Nothing Then activePerims = Enumerable.Range(0, _perimLayer.FeatureCount).ToList
        If regeneratePerims Is Nothing Then regeneratePerims = Enumerable.Range(0, _perimLayer.FeatureCount).ToList

        ' Every grid and breakline step works per perimeter, so with no perimeter to process the
        ' run ends before building anything.
        If activePerims.Count = 0 AndAlso regeneratePerims.Count = 0 Then
            Exit Sub
        End If

        ' The packages must exist before BuildDMZ, which reads _perimeterSpatialPackages to decide
        ' which perimeters get zones.
        BuildSpatialPackages(activeBlines, activeRegions, activePerims, regeneratePerims)
        BuildDMZ(activeBlines, activeRegions, activePerims, regeneratePerims)

        ' Perimeter fill deletes every point in and near the perimeter, so it has to come before
        ' the region passes that refill parts of it.
        For Each perimIdx In regeneratePerims
            GeneratePerimeterPoints(perimIdx, True)
        Next

        ' Each active region is processed against each active perimeter; GenerateRegionPoints
        ' skips a pair whose packages are missing or whose areas do not overlap.
        For Each perimIdx In activePerims
            For Each regionIdx In activeRegions
                GenerateRegionPoints(regionIdx, perimIdx, True)
            Next
        Next

        ' Breakline rows are placed after all grids, so their deletions act on the final grid
        ' points.
        EnforceBreaklines(activeBlines, activeRegions, activePerims)

        ' Only reached when every step succeeds; the map is then redrawn.
        _geom.MeshPoints.NotifyFeatureModified(PointLayerFID)
        SharedData.RASMapperReplot(Nothing)

    End Sub

    ''' <summary>
    ''' Layers and tolerance cached from the geometry by the constructor.
    ''' </summary>
    Private _geom As RASGeometry
    Private _tolerance As Double
    Private _blineLayer As RASBreakLines
    Private _regionLayer As MeshRegionLayer
    Private _perimLayer As MeshPerimeterLayer
    Private _ptsLayer As MeshPointLayer

#End Region

#Region "Region Expansion, Perimeter Shrinking"
    ''' <summary>
    ''' Indexed by perimeter feature id and sized to the full layer; entries stay Nothing for
    ''' perimeters outside the active and regenerate lists, and for perimeters that failed
    ''' validation.
    ''' </summary>
    Private _perimeterSpatialPackages() As PolygonSpatialPackage
    ''' <summary>
    ''' Indexed by region feature id; only active regions with a valid package are filled.
    ''' </summary>
    Private _regionSpatialPackages() As PolygonSpatialPackage
    ''' <summary>
    ''' One list of zone packages per perimeter id, built by BuildDMZ; it stays Nothing for
    ''' perimeters without a valid package.
    ''' </summary>
    Private _protectionZones() As List(Of PolygonSpatialPackage)
    ''' <summary>
    ''' Segments of every inactive breakline and inactive region ring. Sight-line checks use it so
    ''' new or deleted points do not reach across features that this run leaves alone.
    ''' </summary>
    Private _inactiveBreaklineSegmentSpatialIndex As SpatialIndex(Of SegmentM)

    ''' <summary>
    ''' Builds the packages for the perimeters and regions in play, then the inactive-segment index
    ''' used by CheckInactiveBreaklines.
    ''' </summary>
    Private Sub BuildSpatialPackages(
        activeBlines As IList(Of Integer),
        activeRegions As IList(Of Integer),
        activePerims As IList(Of Integer),
        regeneratePerims As IList(Of Integer))

        ' ReDim without Preserve, so the arrays are recreated and every entry starts as Nothing.
        ReDim _perimeterSpatialPackages(_perimLayer.FeatureCount - 1)
        ReDim _regionSpatialPackages(_regionLayer.FeatureCount - 1)
        ' A perimeter needs a package if it is either filled with a grid or used for regions and
        ' breaklines, so the two lists are united and duplicates collapse.
        Dim recomputePerims As List(Of Integer) = Enumerable.Union(activePerims, regeneratePerims).ToList
        For i As Integer = 0 To _perimLayer.FeatureCount - 1
            If recomputePerims.Contains(i) Then
                Dim perfPkg As PolygonSpatialPackage = GetPolygonConstraint(_perimLayer, i)
                If perfPkg Is Nothing OrElse Not perfPkg.IsValid Then
                    _perimeterSpatialPackages(i) = Nothing
                Else
                    _perimeterSpatialPackages(i) = perfPkg
                End If
            End If
        Next
        For i As Integer = 0 To _regionLayer.FeatureCount - 1
            If activeRegions.Contains(i) Then
                Dim regPkg As PolygonSpatialPackage = GetPolygonConstraint(_regionLayer, i)
                If regPkg Is Nothing OrElse Not regPkg.IsValid Then
                    _regionSpatialPackages(i) = Nothing
                Else
                    _regionSpatialPackages(i) = regPkg
                End If
            End If
        Next

        Dim inactiveBlines As New HashSet(Of Integer)
        Dim inactiveRegions As New HashSet(Of Integer)
        For i As Integer = 0 To _blineLayer.FeatureCount - 1
            If Not activeBlines.Contains(i) Then inactiveBlines.Add(i)
        Next
        For i As Integer = 0 To _regionLayer.FeatureCount - 1
            If Not activeRegions.Contains(i) Then inactiveRegions.Add(i)
        Next
        ' The index extent is the union of every inactive feature extent; it stays Nothing when
        ' there are no valid inactive features.
        Dim onlyActiveFeatBounds As Extent = Nothing
        For Each ibId In inactiveBlines
            Dim bl As Polyline = _blineLayer.GetPolyline(ibId)
            If Polyline.IsValidPolyline(bl) Then
                Dim blEx As Extent = bl.ComputeExtent
                ' Extents with null values are left out of the union so they cannot spoil the
                ' bounds.
                If Not blEx.HasNullValues Then
                    If onlyActiveFeatBounds Is Nothing Then
                        onlyActiveFeatBounds = blEx
                    Else
                        onlyActiveFeatBounds = onlyActiveFeatBounds.UnionXY(blEx)
                    End If
                End If
            End If
        Next
        For Each ibId In inactiveRegions
            ' Region polygons are read as polylines here so that their boundary segments, not
            ' their areas, are indexed.
            Dim bl As Polyline = _regionLayer.Polygon(ibId)
            If Polyline.IsValidPolyline(bl) Then
                Dim blEx As Extent = bl.ComputeExtent
                If Not blEx.HasNullValues Then
                    If onlyActiveFeatBounds Is Nothing Then
                        onlyActiveFeatBounds = blEx
                    Else
                        onlyActiveFeatBounds = onlyActiveFeatBounds.UnionXY(blEx)
                    End If
                End If
            End If
        Next
        ' With no inactive bounds the index field is not assigned, and CheckInactiveBreaklines
        ' then passes every sight line.
        If onlyActiveFeatBounds IsNot Nothing AndAlso Not onlyActiveFeatBounds.HasNullValues Then
            _inactiveBreaklineSegmentSpatialIndex = New SpatialIndex(Of SegmentM)(onlyActiveFeatBounds, 4096)
            For Each ibId In inactiveBlines
                Dim bl As Polyline = _blineLayer.GetPolyline(ibId)
                If Polyline.IsValidPolyline(bl) Then
                    For i As Integer = 0 To bl.SegmentCount - 1
                        Dim seg = bl.Segment(i)
                        _inactiveBreaklineSegmentSpatialIndex.Add(seg, seg)
                    Next
                End If
            Next
            For Each ibId In inactiveRegions
                Dim bl As Polyline = _regionLayer.Polygon(ibId)
                If Polyline.IsValidPolyline(bl) Then
                    For i As Integer = 0 To bl.SegmentCount - 1
                        Dim seg = bl.Segment(i)
                        _inactiveBreaklineSegmentSpatialIndex.Add(seg, seg)
                    Next
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Protection zones come from the inactive features, so points next to breaklines and regions
    ''' that this run does not touch are neither deleted nor crowded.
    ''' </summary>
    Private Sub BuildDMZ(
        activeBlines As IList(Of Integer),
        activeRegions As IList(Of Integer),
        activePerims As IList(Of Integer),
        regeneratePerims As IList(Of Integer))

        ' Zones are indexed like the perimeters; a perimeter without a valid package keeps a
        ' Nothing entry.
        ReDim _protectionZones(_perimLayer.FeatureCount - 1)
        Dim inactiveBlines As New HashSet(Of Integer)
        Dim inactiveRegions As New HashSet(Of Integer)
        For i As Integer = 0 To _blineLayer.FeatureCount - 1
            If Not activeBlines.Contains(i) Then inactiveBlines.Add(i)
        Next
        For i As Integer = 0 To _regionLayer.FeatureCount - 1
            If Not activeRegions.Contains(i) Then inactiveRegions.Add(i)
        Next

        For i As Integer = 0 To _protectionZones.Count - 1
            Dim pkg As PolygonSpatialPackage = _perimeterSpatialPackages(i)
            If pkg IsNot Nothing AndAlso pkg.IsValid Then
                Dim minSpacing As Single = _perimLayer.GetCellSize(i)
                ' An unset perimeter cell size becomes 0, so features whose own spacings are unset
                ' get a zero spacing, fail validation in DiscretizeBreaklines_Step1 and get no
                ' zone.
                If Single.IsNaN(minSpacing) OrElse minSpacing <= 0 OrElse minSpacing = Single.MaxValue Then minSpacing = 0

                Dim result As New List(Of PolygonSpatialPackage)
                _protectionZones(i) = result
                ' The inactive sets are passed where DiscretizeBreaklines_Step1 expects active
                ' ones, so it discretizes exactly the features this run leaves alone that lie
                ' within this perimeter.
                Dim bLineParams() As BreaklineParameters = DiscretizeBreaklines_Step1(inactiveBlines, inactiveRegions, pkg.Polygon, minSpacing)
                If Not bLineParams.All(Function(pl) pl Is Nothing) Then
                    For fId As Integer = 0 To bLineParams.Count - 1
                        Dim bLineParam = bLineParams(fId)
                        ' Only features with the one-cell radius option get a zone; its width is
                        ' the near spacing, already capped at the discretized length.
                        If bLineParam Is Nothing OrElse Not bLineParam.EnforceOneCellRadius Then Continue For
                        Dim sp As Double = bLineParam.NearSpacing

                        Dim bufPgons As Polygon()
                        ' A region ring is buffered by plus and minus the near spacing. An open
                        ' line gets one offset polygon on each side, at the near spacing.
                        If TypeOf bLineParam.OriginalFeature Is Polygon Then
                            Dim pgon As Polygon = bLineParam.OriginalFeature
                            Dim innerBuf As Polygon = GeoProcessing.BufferPolygon(pgon, sp, 1000.0)
                            Dim outerBuf As Polygon = GeoProcessing.BufferPolygon(pgon, -sp, 1000.0)
                            bufPgons = {innerBuf, outerBuf}
                        Else
                            Dim ipg As Polygon = Nothing
                            Dim opg As Polygon = Nothing
                            bLineParam.OriginalFeature.GetOffsetPolygons(CSng(sp), CSng(sp), opg, ipg)
                            bufPgons = {ipg, opg}
                        End If
                        ' The two pieces become one multipart polygon, so a single containment
                        ' test covers both sides.
                        Dim dmz As Polygon = Polygon.MergeToMultipartPolygon(bufPgons)
                        If dmz IsNot Nothing Then
                            Dim dmzPkg As PolygonSpatialPackage = GetPolygonConstraint(dmz)
                            If dmzPkg IsNot Nothing Then
                                result.Add(dmzPkg)
                                ' With tracking on, the zone and its TIN are also written to the
                                ' debug layers.
                                If SharedData.DebugMode AndAlso _trackingDebug Then
                                    _protectionPolys.AddFeature(dmz)
                                    _protectionTINs.AddFeature(dmzPkg.DevelopmentTIN.MakeCleanTin)
                                End If
                            End If
                        End If

                    Next
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reuses the segment index and development TIN that the layer already holds for this feature;
    ''' if any piece is missing it returns Nothing rather than a partial package.
    ''' </summary>
    Private Function GetPolygonConstraint(pfl As PolygonFeatureLayer, pgonId As Integer) As PolygonSpatialPackage
        Dim pgon As Polygon = pfl.Polygon(pgonId)
        If Not Polygon.IsValidPolygon(pgon) Then
            Return Nothing
        End If
        Dim segSpIdx As SpatialIndex(Of Integer) = pfl.GetSegmentSpatialIndex(pgonId)
        If segSpIdx Is Nothing Then
            Return Nothing
        End If
        Dim devTin As DevelopmentTin = pfl.GetDevelopmentTin(pgonId)
        If devTin Is Nothing Then
            Return Nothing
        End If
        Return New PolygonSpatialPackage(pgon, devTin, segSpIdx)
    End Function

    ''' <summary>
    ''' Builds the segment index and development TIN from scratch for a polygon that belongs to no
    ''' layer, such as a buffered zone.
    ''' </summary>
    Private Function GetPolygonConstraint(pgon As Polygon) As PolygonSpatialPackage
        If Not Polygon.IsValidPolygon(pgon) Then
            Return Nothing
        End If
        Dim segSpIdx As SpatialIndex(Of Integer) = pgon.GenerateSegmentSpatialIndex
        If segSpIdx Is Nothing Then
            Return Nothing
        End If
        Dim devTin As DevelopmentTin = PolygonFeatureLayer.ComputeDevelopmentTIN(pgon)
        If devTin Is Nothing Then
            Return Nothing
        End If
        Return New PolygonSpatialPackage(pgon, devTin, segSpIdx)
    End Function

    ''' <summary>
    ''' An unset or non-positive layer cell size falls back to the given value; with the default NaN
    ''' fallback the result fails IsValid and the caller skips the feature.
    ''' </summary>
    Private Function GetLayerParameters(lyr As MeshPolygonLayer, fid As Integer, Optional cellSizeFallback As Double = Double.NaN) As GeneratePointParameters
        Dim cs As Double = lyr.GetCellSize(fid)
        If Double.IsNaN(cs) OrElse cs <= 0 Then
            cs = cellSizeFallback
        End If
        ' Grid points closer than a quarter cell to the boundary are rejected. For example, a 100
        ' cell gives 24.9999; the small subtraction keeps the value just under the quarter.
        Dim bf As Double = 0.25 * cs - 0.0001
        Dim hex As Boolean = lyr.GetGenerateAsHexagon(fid)
        Return New GeneratePointParameters(cs, bf, hex)
    End Function

    ''' <summary>
    ''' Clears the perimeter, then fills it with its own grid; generation passes the perimeter id so
    ''' only that perimeter's zones are consulted.
    ''' </summary>
    Private Sub GeneratePerimeterPoints(perimeterFID As Integer, deleteExisting As Boolean)
        Dim bPoly As PolygonSpatialPackage = _perimeterSpatialPackages(perimeterFID)
        If bPoly IsNot Nothing Then
            Dim params As GeneratePointParameters = GetLayerParameters(_perimLayer, perimeterFID)
            If params.IsValid Then
                If deleteExisting Then
                    ' Deletion uses the same quarter-cell distance as generation, so old points
                    ' just outside the boundary go as well.
                    DeletePointsInternal(bPoly, _ptsLayer.GetMeshEditingPoints.GetPointSpatialIndex, params.DistanceBuffer)
                End If
                GeneratePointsInternal(bPoly, Nothing, params, perimeterFID)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Refills the overlap of a region and a perimeter at the region's cell size, falling back to
    ''' the perimeter's cell size when the region has none.
    ''' </summary>
    Private Sub GenerateRegionPoints(regionFID As Integer, perimeterFID As Integer, deleteExisting As Boolean)
        Dim bPoly As PolygonSpatialPackage = _perimeterSpatialPackages(perimeterFID)
        Dim rPoly As PolygonSpatialPackage = _regionSpatialPackages(regionFID)

        ' Pairs without both packages or without overlapping areas are skipped, so a region
        ' outside a perimeter leaves that perimeter's points alone.
        If bPoly IsNot Nothing AndAlso rPoly IsNot Nothing AndAlso bPoly.Polygon.AreaIntersects(rPoly.Polygon) Then
            Dim cellParams As GeneratePointParameters = GetLayerParameters(_regionLayer, regionFID, _perimLayer.GetCellSize(perimeterFID))
            If cellParams.IsValid Then
                If deleteExisting Then
                    ' Only points inside both the region and the perimeter TINs are deleted, so
                    ' perimeter points outside the region stay.
                    DeletePointsOverlappingConstraintsInternal(New PolygonSpatialPackage() {rPoly, bPoly}, New Double() {cellParams.DistanceBuffer, cellParams.DistanceBuffer})
                End If
                ' The perimeter is the constraint, so region grid points are added only where they
                ' also fall inside the perimeter.
                GeneratePointsInternal(rPoly, New PolygonSpatialPackage() {bPoly}, cellParams, perimeterFID)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Lays a grid over the key polygon's extent and keeps the cells that pass the key polygon and
    ''' constraint tests, then adds them through the protection-zone filter.
    ''' </summary>
    Private Sub GeneratePointsInternal(keyPolygon As PolygonSpatialPackage, constraints As IList(Of PolygonSpatialPackage), pointParams As GeneratePointParameters, Optional perimeterIdx As Integer = -1)
        Dim cs As Double = pointParams.CellSize
        Dim bf As Double = pointParams.DistanceBuffer
        Dim hex As Boolean = pointParams.GenerateAsHexagon

        Dim regionExtent As Extent = keyPolygon.Polygon.ComputeExtent
        If constraints Is Nothing Then constraints = New List(Of PolygonSpatialPackage)
        ' Cell centres start half a cell in from the extent's top-left corner.
        Dim startFirstLeftX As Double = regionExtent.Left + 0.5 * cs
        Dim startFirstTopY As Double = regionExtent.Top - 0.5 * cs
        ' Rounding up covers the whole extent. For example, a width of 1000 with cell 300 gives 4
        ' columns at offsets 150, 450, 750 and 1050; the last lies outside and fails the TIN test.
        Dim numColumns As Integer = CInt(Math.Ceiling(regionExtent.Width / cs))
        Dim numRows As Integer = CInt(Math.Ceiling(regionExtent.Height / cs))
        Dim result As New PointMs
        For rw As Integer = 0 To numRows - 1
            Dim hexOffsetX As Double = 0.0
            ' Odd rows shift half a cell right, which gives a hexagonal pattern.
            If hex AndAlso rw Mod 2 = 1 Then
                hexOffsetX = 0.5 * cs
            End If
            For col As Integer = 0 To numColumns - 1
                Dim cellPt As New PointM(startFirstLeftX + (cs * col) + hexOffsetX, startFirstTopY - (cs * rw))
                ' A cell must be inside the key polygon's TIN and must not be flagged by
                ' PointCloseToPerimeter at the buffer distance.
                If keyPolygon.DevelopmentTIN.ContainsPoint(cellPt) AndAlso Not keyPolygon.Polygon.PointCloseToPerimeter(cellPt, bf, keyPolygon.SegmentSpatialIndex) Then
                    Dim passesAllConstraints As Boolean = False
                    ' With no constraints every cell that passes the key test is kept.
                    If constraints.Count = 0 Then
                        passesAllConstraints = True
                    Else
                        ' The loop stops at the first constraint that accepts the cell, so passing
                        ' one constraint is enough.
                        For Each constraint In constraints
                            If constraint.DevelopmentTIN.ContainsPoint(cellPt) AndAlso Not constraint.Polygon.PointCloseToPerimeter(cellPt, bf, constraint.SegmentSpatialIndex) Then
                                passesAllConstraints = True
                                Exit For
                            End If
                        Next
                    End If
                    If passesAllConstraints Then
                        result.Add(cellPt)
                    End If
                End If
            Next
        Next
        ' perimeterIdx selects which perimeter's zones filter the new points.
        GenerateWithProtectionZones(result, perimeterIdx)
    End Sub
#End Region

#Region "Delete Points Only"
    ''' <summary>
    ''' Standalone delete. It builds no protection zones, so DeleteWithProtectionZones removes every
    ''' point it is given here.
    ''' </summary>
    Public Shared Sub DeletePoints(geom As RASGeometry, poly As Polygon)
        Dim ptGen As New PointGenerator(geom)
        ptGen.DeletePoints(poly)
    End Sub
    Private Sub DeletePoints(perim As Polygon)
        Dim ptLayer As MeshPointLayer = _geom.MeshPoints
        ' Does nothing for an invalid polygon or an empty point set.
        If Not Polygon.IsValidPolygon(perim) OrElse ptLayer.FeatureCount = 0 OrElse ptLayer.GetMeshEditingPoints.Count = 0 Then
            Exit Sub
        End If
        ' The area tolerance from the polygon sets both the TIN factory tolerance and the delete
        ' distance buffer.
        Dim areaTol As Double = PolygonFeatureLayer.GetAreaTolerance(perim)
        Dim triFac As New DelaunayTINFactory(areaTol)
        Dim devTin As DevelopmentTin = triFac.ComputeTIN(perim, Nothing, Nothing, Nothing, False, Double.NaN, Nothing, Nothing, Nothing, Nothing, Double.NaN)
        DeletePointsInternal(perim, devTin, ptLayer.GetMeshEditingPoints.GetPointSpatialIndex, areaTol)
    End Sub
#End Region

#Region "Delete Points (Inactive)"

#Region "Keep All"
    ''' <summary>
    ''' Overload that takes its polygon and TIN from a package.
    ''' </summary>
    Private Sub DeletePointsInternal(pgonConstraint As PolygonSpatialPackage, multiPointSpatialIndex As SpatialIndex(Of Integer), deleteDistanceBuffer As Double)
        DeletePointsInternal(pgonConstraint.Polygon, pgonConstraint.DevelopmentTIN, multiPointSpatialIndex, deleteDistanceBuffer)
    End Sub
    ''' <summary>
    ''' Deletes the points inside the polygon's TIN and the points within the buffer distance of its
    ''' boundary, using the spatial index to avoid testing every point.
    ''' </summary>
    Private Sub DeletePointsInternal(perim As Polygon, devTin As DevelopmentTin, multiPointSpatialIndex As SpatialIndex(Of Integer), deleteDistanceBuffer As Double)
        Dim ptLayer As MeshPointLayer = _geom.MeshPoints
        If ptLayer.FeatureCount = 0 Then Exit Sub

        Dim multiPointList As Points = ptLayer.GetMeshEditingPoints
        If multiPointList.Count = 0 Then Exit Sub

        Dim onlyInsideBinIdxs As List(Of Integer) = Nothing
        Dim edgeBufferBinIdxs As List(Of Integer) = Nothing
        ' Splits the index bins into those wholly inside the buffered polygon and those straddling
        ' its edge.
        multiPointSpatialIndex.GetBinRangeBuffered(perim, deleteDistanceBuffer, onlyInsideBinIdxs, edgeBufferBinIdxs)
        Dim pointsToDelete As New List(Of Integer)

        ' Points in fully inside bins are taken without a test.
        For Each binIdx In onlyInsideBinIdxs
            pointsToDelete.AddRange(multiPointSpatialIndex.Bins(binIdx))
        Next
        ' Only points in edge bins pay for the TIN test and the distance test.
        For Each binIdx In edgeBufferBinIdxs
            For Each multiPointIdx In multiPointSpatialIndex.Bins(binIdx)
                Dim pi As PointM = multiPointList(multiPointIdx)
                If (devTin.ContainsPoint(pi) OrElse perim.DistanceToPoint(pi) < deleteDistanceBuffer) Then
                    pointsToDelete.Add(multiPointIdx)
                End If
            Next
        Next
        ' The protection-zone filter has the last word on every deletion.
        DeleteWithProtectionZones(pointsToDelete)
    End Sub
#End Region

#Region "Delete points that fall inside of every constraint polygon"
    ''' <summary>
    ''' Collects the points that lie inside the TIN of every constraint. A point is marked as soon
    ''' as one TIN does not contain it, and the unmarked points are the ones deleted.
    ''' </summary>
    Private Sub DeletePointsOverlappingConstraintsInternal(constraints As IList(Of PolygonSpatialPackage), deleteDistanceBuffers As IList(Of Double))
        Dim multiPointList As Points = _geom.MeshPoints.GetMeshEditingPoints
        If multiPointList.Count = 0 OrElse ListExtensionMethods.IsNullOrEmpty(constraints) Then Exit Sub

        ' One flag per point; a set flag means some constraint TIN does not contain that point.
        Dim shouldDelete As New BitArray(multiPointList.Count)

        For Each pkg In constraints
            Dim devTin As DevelopmentTin = pkg.DevelopmentTIN

            For i As Integer = 0 To multiPointList.PointMCount - 1
                ' Once a point is outside one constraint, the later TINs skip it.
                If shouldDelete(i) = True Then Continue For
                Dim multiPoint As PointM = multiPointList.PointM(i)
                If Not devTin.ContainsPoint(multiPoint) Then
                    shouldDelete(i) = True
                End If
            Next
        Next
        ' The flags are inverted here: unflagged points were inside every TIN.
        Dim pointsToDelete As New List(Of Integer)
        For i As Integer = 0 To shouldDelete.Count - 1
            If shouldDelete(i) = False Then
                pointsToDelete.Add(i)
            End If
        Next
        DeleteWithProtectionZones(pointsToDelete)
    End Sub

    ''' <summary>
    ''' Deletes the points that lie inside all constraints, or within each constraint's distance
    ''' buffer of its boundary, narrowing the candidate bins constraint by constraint.
    ''' </summary>
    Private Sub DeletePointsInternal_SpIdx(constraints As IList(Of PolygonSpatialPackage), multiPointSpatialIndex As SpatialIndex(Of Integer), deleteDistanceBuffers As IList(Of Double))
        Dim multiPointList As Points = _geom.MeshPoints.GetMeshEditingPoints
        If multiPointList.Count = 0 OrElse ListExtensionMethods.IsNullOrEmpty(constraints) Then Exit Sub

        'We want to delete points that fall inside of the constraint polygons


        Dim inBins As New List(Of Integer)
        Dim edgeBins As New List(Of Integer)


        ' The first constraint seeds the bin lists; each later one keeps only the bins that stay
        ' inside or near the edge for all constraints so far.
        For i As Integer = 0 To constraints.Count - 1
            Dim pkg As PolygonSpatialPackage = constraints(i)
            Dim poly As Polygon = pkg.Polygon
            Dim locInBins As List(Of Integer) = Nothing
            Dim locEdgeBins As List(Of Integer) = Nothing
            multiPointSpatialIndex.GetBinRangeBuffered(poly, deleteDistanceBuffers(i), locInBins, locEdgeBins)
            If i = 0 Then
                inBins.AddRange(locInBins)
                edgeBins.AddRange(locEdgeBins)
            Else
                Dim locOnlyInBin As New List(Of Integer)
                Dim locOnlyEdgeBin As New List(Of Integer)
                Dim locInBoth As New List(Of Integer)

                ' A bin inside so far stays inside only if this constraint also puts it inside; if
                ' this constraint has it on the edge it moves to the edge list, otherwise it
                ' drops.
                For Each bId In inBins
                    If locInBins.Contains(bId) Then
                        'Inside previous constraints in both
                    Else
                        If locEdgeBins.Contains(bId) Then
                            locOnlyInBin.Add(bId)
                            locInBoth.Add(bId)
                        Else
                            locOnlyInBin.Add(bId)
                        End If
                    End If
                Next
                ' An edge bin stays an edge bin if this constraint has it either inside or on the
                ' edge; otherwise none of its points can be in all constraints.
                For Each bid In edgeBins
                    If locInBins.Contains(bid) OrElse locEdgeBins.Contains(bid) Then
                        'Inside previous constraints in both
                    Else
                        locOnlyEdgeBin.Add(bid)
                    End If
                Next
                For Each bId In locOnlyInBin
                    inBins.Remove(bId)
                Next
                For Each bid In locOnlyEdgeBin
                    edgeBins.Remove(bid)
                Next
                For Each bid In locInBoth
                    edgeBins.Add(bid)
                Next
            End If
        Next
        ' No surviving bins means no point can lie in every constraint.
        If edgeBins.Count = 0 AndAlso inBins.Count = 0 Then
            Exit Sub
        End If

        ' Points in bins inside every constraint are taken without a test.
        Dim candidateIdxs As New List(Of Integer)
        For Each bid In inBins
            candidateIdxs.AddRange(multiPointSpatialIndex.Bins(bid))
        Next
        ' Edge-bin points are tested against each constraint in turn, and the first miss rejects
        ' the point.
        For Each bid In edgeBins
            Dim binPtIdxs As List(Of Integer) = multiPointSpatialIndex.Bins(bid)
            For Each ptidx In binPtIdxs
                Dim pt As PointM = multiPointList(ptidx)
                Dim inAll As Boolean = True
                For i = 0 To constraints.Count - 1
                    Dim devTin As DevelopmentTin = constraints(i).DevelopmentTIN
                    Dim poly As Polygon = constraints(i).Polygon

                    ' A point passes a constraint if its TIN contains it or it lies within that
                    ' constraint's buffer of the boundary.
                    If Not devTin.ContainsPoint(pt) AndAlso Not (poly.DistanceToPoint(pt) < deleteDistanceBuffers(i)) Then
                        inAll = False
                        Exit For
                    End If
                Next
                If inAll Then
                    candidateIdxs.Add(ptidx)
                End If
            Next
        Next
        DeleteWithProtectionZones(candidateIdxs)
    End Sub
#End Region

#Region "Protection Zones"
    ''' <summary>
    ''' Drops any index whose point lies inside a protection zone, then deletes the rest in one call
    ''' so every index still refers to the list as it stood.
    ''' </summary>
    Private Sub DeleteWithProtectionZones(removeIdxs As List(Of Integer), Optional onlyForPerimIdx As Integer = -1)
        If removeIdxs.Count = 0 Then Exit Sub

        Dim pts As Points = _ptsLayer.Points(0)
        Dim suspectIdx As New List(Of Integer)
        For i As Integer = 0 To removeIdxs.Count - 1
            Dim rIdx As Integer = removeIdxs(i)
            Dim rPnt As PointM = pts.PointM(rIdx)
            Dim canDelete As Boolean = True
            ' Zones are Nothing on the standalone DeletePoints path, so every index given is
            ' deleted there.
            If _protectionZones IsNot Nothing Then
                ' The default -1 checks the zones of every perimeter; a perimeter id checks only
                ' that perimeter's zones.
                If onlyForPerimIdx = -1 Then
                    For pzi As Integer = 0 To _protectionZones.Count - 1
                        Dim pkg = _protectionZones(pzi)
                        If pkg IsNot Nothing Then
                            For i1 As Integer = 0 To pkg.Count - 1
                                Dim pInfo = pkg(i1)
                                If pInfo.Polygon.Contains(rPnt) Then
                                    canDelete = False
                                    Exit For
                                End If
                            Next
                        End If
                    Next
                Else
                    ' With a perimeter id the lookup is direct, so that perimeter's zone list must
                    ' exist.
                    Dim pkg = _protectionZones(onlyForPerimIdx)
                    For i1 As Integer = 0 To pkg.Count - 1
                        Dim pInfo = pkg(i1)
                        If pInfo IsNot Nothing AndAlso pInfo.Polygon.Contains(rPnt) Then
                            canDelete = False
                            Exit For
                        End If
                    Next
                End If
            End If
            If canDelete Then
                suspectIdx.Add(rIdx)
            End If
        Next
        If suspectIdx.Count = 0 Then Exit Sub
        ' Indices point into feature 0, the same feature read above.
        _ptsLayer.EditableFeature(0).DeletePoints(suspectIdx)
    End Sub
#End Region

#End Region

#Region "Generate Point Buffers"
    ''' <summary>
    ''' Keeps only the generated points that lie outside the protection zones and appends them to
    ''' the end of feature 0, so the indices of existing points are unchanged.
    ''' </summary>
    Private Sub GenerateWithProtectionZones(generatedPts As List(Of PointM), Optional onlyForPerimIdx As Integer = -1)
        If generatedPts.Count = 0 Then Exit Sub
        Dim pts As Points = _ptsLayer.Points(0)
        Dim ptsToAdd As New PointMs
        Dim suspectIdx As New List(Of Integer)
        For i As Integer = 0 To generatedPts.Count - 1
            Dim rPnt As PointM = generatedPts(i)
            Dim canAdd As Boolean = True

            ' Zone lists are looked up across every perimeter when no perimeter id is given.
            If onlyForPerimIdx = -1 Then
                For pzi As Integer = 0 To _protectionZones.Count - 1
                    Dim pkg = _protectionZones(pzi)
                    If pkg IsNot Nothing Then
                        For i1 As Integer = 0 To pkg.Count - 1
                            Dim pInfo = pkg(i1)
                            If pInfo.Polygon.Contains(rPnt) Then
                                canAdd = False
                                Exit For
                            End If
                        Next
                    End If
                Next
            Else
                Dim pkg = _protectionZones(onlyForPerimIdx)
                If pkg Is Nothing Then
                    Continue For
                End If
                For i1 As Integer = 0 To pkg.Count - 1
                    If pkg(i1).Polygon.Contains(rPnt) Then
                        canAdd = False
                        Exit For
                    End If
                Next
            End If
            If canAdd Then
                ptsToAdd.Add(rPnt)
            End If
        Next
        ' Nothing passed the filter, so the points layer is not touched.
        If ptsToAdd.Count = 0 Then Exit Sub
        ' If the layer has no feature, the points become its first feature.
        If _ptsLayer.FeatureCount = 0 Then
            _ptsLayer.AddFeature(New PointsEditable(ptsToAdd))
            Exit Sub
        Else
            ' Appending at PointMCount leaves the order of existing points unchanged.
            Dim pts2 As PointsEditable = CType(_ptsLayer.EditableFeature(0), PointsEditable)
            pts2.InsertPoints(pts2.PointMCount, ptsToAdd)
        End If


    End Sub
#End Region

#Region "Enforce BreakLines"

    ''' <summary>
    ''' Runs the five breakline steps per active perimeter, collecting all deletions and additions
    ''' first and applying them only at the end.
    ''' </summary>
    Private Sub EnforceBreaklines(activeBlines As IEnumerable(Of Integer), activeRegions As IEnumerable(Of Integer), activePerims As IEnumerable(Of Integer))
        Dim multiPointList As Points = _ptsLayer.GetMeshEditingPoints
        ' One spatial index from the points before any change; every candidate index found for
        ' every perimeter refers to this same list.
        Dim pointSpIdx As SpatialIndex(Of Integer) = multiPointList.GetPointSpatialIndex

        ' A set, so a point found near several breaklines or perimeters is deleted once.
        Dim cellsToDelete As New HashSet(Of Integer)
        Dim cellsToAdd As New PointMs
        For Each prmFid In activePerims
            Dim feat As Polygon = _perimLayer.Polygon(prmFid)
            If Not Polygon.IsValidPolygon(feat) Then Continue For

            Dim cellSpacing As Single = _perimLayer.GetCellSize(prmFid)
            ' An unset perimeter cell size becomes 0, so only breaklines with their own valid
            ' spacings or an enclosing region with a cell size survive step 1.
            If Single.IsNaN(cellSpacing) OrElse cellSpacing <= 0 OrElse cellSpacing = Single.MaxValue Then cellSpacing = 0

            Dim perimPkg As PolygonSpatialPackage = _perimeterSpatialPackages(prmFid)
            If perimPkg Is Nothing Then Continue For
            Dim devTin As DevelopmentTin = perimPkg.DevelopmentTIN
            Dim segSpIdx As SpatialIndex(Of Integer) = perimPkg.SegmentSpatialIndex


            ' Array positions are feature ids: breaklines first, then regions offset by the
            ' breakline count; entries are Nothing for features left out.
            Dim bLineParams() As BreaklineParameters = DiscretizeBreaklines_Step1(activeBlines, activeRegions, feat, cellSpacing)
            If Not bLineParams.All(Function(pl) pl Is Nothing) Then
                ' Steps 2 and 3 fill in the end flags and row offsets that steps 4 and 5 read, so
                ' their order is fixed.
                NeedsExtraPoints_Step2(feat, bLineParams)
                ComputeOffsets_Step3(bLineParams)
                ' Step 4 is skipped when there are no existing points to remove.
                If pointSpIdx IsNot Nothing AndAlso multiPointList IsNot Nothing AndAlso multiPointList.Count > 0 Then
                    DeletePointsAroundBreaklines_Step4(bLineParams, multiPointList, pointSpIdx, cellsToDelete, devTin)
                End If
                GeneratePointsAroundBreaklines_Step5(bLineParams, feat, devTin, segSpIdx, cellsToAdd)
            End If
        Next
        ' Deletion is applied before additions so the collected indices still match the list they
        ' came from.
        DeleteWithProtectionZones(cellsToDelete.ToList)
        GenerateWithProtectionZones(cellsToAdd)
    End Sub

    ''' <summary>
    ''' Turns every active breakline and active region ring that touches the perimeter into
    ''' sanitized parameters and a line resampled at the near spacing.
    ''' </summary>
    Private Function DiscretizeBreaklines_Step1(activeBlines As IEnumerable(Of Integer),
                                               activeRegions As IEnumerable(Of Integer),
                                               perimeter As Polygon,
                                               meshCellSpacing As Single) As BreaklineParameters()

        ' One slot per breakline followed by one slot per region, so a region with id i sits at
        ' breakline count + i.
        Dim result(_blineLayer.FeatureCount + _regionLayer.FeatureCount - 1) As BreaklineParameters
        For bLineIdx As Integer = 0 To _blineLayer.FeatureCount - 1
            If Not activeBlines.Contains(bLineIdx) Then Continue For
            Dim bLine As Polyline = _blineLayer.GetPolyline(bLineIdx)
            If Not Polyline.IsValidPolyline(bLine) Then Continue For

            Dim bp As New BreaklineParameters
            bp.OriginalFeature = bLine
            ' Features that neither lie inside nor cross this perimeter are left out for it.
            If perimeter.ContainsOrIntersects(bLine) Then
                bp.NearSpacing = _blineLayer.GetNearSpacing(bLineIdx)
                bp.FarSpacingOutside = _blineLayer.GetFarSpacing(bLineIdx)
                Dim distOutside As Single = meshCellSpacing
                ' If either spacing is unset, the cell size of the first region found that
                ' contains the whole breakline becomes the fallback; a region with no cell size
                ' leaves the perimeter spacing.
                If bp.NearSpacing <= 0 OrElse Single.IsNaN(bp.NearSpacing) OrElse
                    bp.FarSpacingOutside <= 0 OrElse Single.IsNaN(bp.FarSpacingOutside) Then

                    'Get bounding region layer
                    Dim intersectRegionFids As List(Of Integer) = _regionLayer.SpatialQueryFIDs(bLine.ComputeExtent)

                    ' The loop stops at the first containing region, whether or not its cell size
                    ' was usable.
                    For Each rfid In intersectRegionFids
                        If _regionLayer.Polygon(rfid).Contains(bLine) Then
                            distOutside = _regionLayer.GetCellSize(rfid)
                            If distOutside <= 0 OrElse Single.IsNaN(distOutside) Then
                                distOutside = meshCellSpacing
                                Exit For
                            Else
                                Exit For
                            End If
                        End If
                    Next
                End If

                ' Only unset spacings are replaced. For example, near NaN and far 50 inside a
                ' region with cell 20 give near 20 and far 50.
                bp.OverwriteNearSpacingIfBad(distOutside)
                bp.OverwriteFarOutsideSpacingIfBad(distOutside)
                ' A breakline uses the same far spacing on both sides.
                bp.FarSpacingInside = bp.FarSpacingOutside
                bp.SetSanitizeNearRepeats(_blineLayer.GetNearRepeats(bLineIdx))
                bp.EnforceOneCellRadius = _blineLayer.GetEnforceOneCellProtectionRadius(bLineIdx)

                ' A single-vertex line or invalid spacings leave the slot as Nothing.
                If bLine.PointMCount > 1 AndAlso bp.IsParametersValid Then
                    bp.DiscretizedBreakline = bLine.DiscretizeLine(bp.NearSpacing)
                    Dim length As Double = bp.DiscretizedBreakline.Length
                    ' The near spacing is capped at the resampled length so that a short line
                    ' still gets a row at half its length or less.
                    bp.NearSpacing = CSng(Math.Min(bp.NearSpacing, length))

                    If bp.IsValid Then
                        result(bLineIdx) = bp
                    End If
                End If
            End If
        Next
        Dim regionOffset As Integer = _blineLayer.FeatureCount
        For i As Integer = 0 To _regionLayer.FeatureCount - 1
            Dim newIdx As Integer = regionOffset + i
            If Not activeRegions.Contains(i) Then Continue For
            Dim onlyPoly As Polygon = _regionLayer.Polygon(i)
            If Not Polygon.IsValidPolygon(onlyPoly) Then Continue For

            ' The ring is handled as a closed polyline; later steps recognise it by the Polygon
            ' type of OriginalFeature.
            Dim regionLine As Polyline = onlyPoly
            If perimeter.ContainsOrIntersects(regionLine) Then
                Dim bp As New BreaklineParameters()
                bp.OriginalFeature = onlyPoly

                ' Near spacing falls back first to the region cell size, then to the perimeter
                ' spacing.
                bp.NearSpacing = _regionLayer.GetNearSpacing(i)
                bp.OverwriteNearSpacingIfBad(_regionLayer.GetCellSize(i))
                bp.OverwriteNearSpacingIfBad(meshCellSpacing)

                ' Outside the region the far spacing falls back to the perimeter spacing.
                bp.FarSpacingOutside = _regionLayer.GetFarSpacing(i)
                bp.OverwriteFarOutsideSpacingIfBad(meshCellSpacing)

                ' Inside the region the rows grade toward the region's own cell size, falling back
                ' to the perimeter spacing.
                bp.FarSpacingInside = _regionLayer.GetCellSize(i)
                bp.OverwriteFarInsideSpacingIfBad(meshCellSpacing)

                bp.SetSanitizeNearRepeats(_regionLayer.GetNearRepeats(i))
                bp.EnforceOneCellRadius = _regionLayer.GetEnforceOneCellProtectionRadius(i)


                If bp.IsParametersValid Then
                    bp.DiscretizedBreakline = regionLine.DiscretizeLine(bp.NearSpacing)
                    Dim length As Double = bp.DiscretizedBreakline.Length
                    bp.NearSpacing = CSng(Math.Min(bp.NearSpacing, length))
                    ' Unlike a breakline, the region's outside far spacing is also capped at the
                    ' ring length.
                    bp.FarSpacingOutside = CSng(Math.Min(bp.FarSpacingOutside, length))

                    If bp.IsValid Then
                        result(newIdx) = bp
                    End If
                End If
            End If
        Next
        Return result

    End Function
#Region "Find if polyline needs extra points before after existing features"
    ''' <summary>
    ''' Decides for each open line whether its ends get extension points: an end close to another
    ''' line's segment gets none, so rows do not crowd where lines meet.
    ''' </summary>
    Private Sub NeedsExtraPoints_Step2(perimeter As Polygon, breaklineParams() As BreaklineParameters)
        Dim bcnt As Integer = breaklineParams.Count
        ' Segment index over every resampled line, keyed by line slot and segment number; Nothing
        ' slots contribute nothing.
        Dim spIdx As SpatialIndex(Of Tuple(Of Integer, Integer)) = SpatialIndex.GetSegmentSpatialIndex(
            breaklineParams.Select(Function(blp As BreaklineParameters) As Polyline
                                       If blp Is Nothing Then Return Nothing
                                       Return blp.DiscretizedBreakline
                                   End Function).ToList,
            perimeter.GetExtent)
        For i1 As Integer = 0 To bcnt - 1
            Dim bParam As BreaklineParameters = breaklineParams(i1)
            If bParam Is Nothing Then Continue For
            Dim bl As Polyline = bParam.DiscretizedBreakline
            ' Rings have no ends, so their flags stay False.
            If TypeOf bParam.OriginalFeature Is Polygon Then Continue For

            'Radius is 2 times the discretization spacing
            Dim radius As Double = bParam.NearSpacing * 2

            'Default, these are true.  We only set them to false if an
            'existing bline is within the radius (set above) of the start and end points.

            bParam.AddBeforeFirstSegment = True
            ' For example, with near spacing 10 any other line's segment closer than 20 to an end
            ' point turns that end's extension off.
            bParam.AddAfterLastSegment = True
            Dim firstPt As PointM = bl.First
            Dim lastPt As PointM = bl.Last
            Dim relPos As SegmentM.RelativePosition
            ' Only segments the index returns for the end point's location are tested, and the
            ' line's own segments are skipped.
            For Each elem In spIdx.GetElements(firstPt.X, firstPt.Y)
                If elem.Item1 <> i1 Then
                    Dim seg As SegmentM = breaklineParams(elem.Item1).DiscretizedBreakline.Segment(elem.Item2)
                    relPos = SegmentM.RelativePosition.Undefined
                    If seg.DistanceToPoint(firstPt, relPos) < radius Then
                        bParam.AddBeforeFirstSegment = False
                        Exit For
                    End If
                End If
            Next
            For Each elem In spIdx.GetElements(lastPt.X, lastPt.Y)
                If elem.Item1 <> i1 Then
                    Dim seg As SegmentM = breaklineParams(elem.Item1).DiscretizedBreakline.Segment(elem.Item2)
                    relPos = SegmentM.RelativePosition.Undefined
                    If seg.DistanceToPoint(lastPt, relPos) < radius Then
                        bParam.AddAfterLastSegment = False
                        Exit For
                    End If
                End If
            Next
        Next
    End Sub
#End Region

    ''' <summary>
    ''' Builds the row offsets and factors for both sides of every line, since inside and outside
    ''' can have different far spacings.
    ''' </summary>
    Private Sub ComputeOffsets_Step3(blineParams() As BreaklineParameters)
        For i As Integer = 0 To blineParams.Count - 1
            Dim blineParam As BreaklineParameters = blineParams(i)
            If blineParam Is Nothing Then Continue For
            ComputeOffsetSpacing(blineParam, True)
            ComputeOffsetSpacing(blineParam, False)
        Next
    End Sub

    ''' <summary>
    ''' Places rows at half the near spacing, then at each near repeat, then grades the spacing by
    ''' doubling or halving toward the far spacing for at most nine more rows.
    ''' </summary>
    Private Sub ComputeOffsetSpacing(params As BreaklineParameters, isOutside As Boolean)
        Dim cellOffsets As New List(Of Single)
        Dim cellPatternFactors As New List(Of Integer)
        Dim nearSpacing As Single = params.NearSpacing
        Dim nr As Integer = params.NearRepeats
        Dim farSpacing As Single = params.GetFarSpacing(isOutside)
        ' The lists are attached before they are filled; the If block assigns the same references
        ' again.
        params.SetFarOffsets(cellOffsets, cellPatternFactors, isOutside)
        If isOutside Then
            params.CellOffsetsOutside = cellOffsets
            params.CellSizeFactorsOutside = cellPatternFactors
        Else
            params.CellOffsetsInside = cellOffsets
            params.CellSizeFactorsInside = cellPatternFactors
        End If


        ' When the near spacing is coarser than the far spacing, the first rows use a factor equal
        ' to their ratio, rounded by CInt to the nearest integer with ties to even (25 / 10 gives
        ' 2).
        Dim nearCellRepeatFactor As Integer
        If nearSpacing <= farSpacing Then
            nearCellRepeatFactor = 1
        Else
            nearCellRepeatFactor = CInt(nearSpacing / farSpacing)
        End If
        ' First row at half the near spacing, so the line falls midway between the points on its
        ' two sides.
        cellOffsets.Add(nearSpacing * 0.5F)
        cellPatternFactors.Add(nearCellRepeatFactor)

        ' For example, near 10 with 2 repeats gives offsets 5, 15, 25, all with factor 1.
        For i1 As Integer = 1 To nr
            cellOffsets.Add(cellOffsets.Last + nearSpacing)
            cellPatternFactors.Add(nearCellRepeatFactor)
        Next
        Dim locFarSpacing As Single = nearSpacing
        Dim locRepeatFactor As Integer = nearCellRepeatFactor
        ' Continuing that example with far 40, growth gives 25 + 20 * 0.75 = 40 (factor 2), then
        ' 40 + 40 * 0.75 = 70 (factor 4), then stops at 80 > 40.
        For i1 As Integer = 0 To 8
            Dim addFac As Single
            If nearSpacing <= farSpacing Then
                locFarSpacing *= 2
                locRepeatFactor *= 2
                If locFarSpacing > farSpacing Then Exit For
                addFac = 0.75
            Else
                ' For near 40, far 10 and no repeats this gives offsets 20, 40, 50 with factors 4,
                ' 2, 1, stopping when the spacing drops below 10.
                locFarSpacing /= 2
                locRepeatFactor = CInt(locRepeatFactor / 2)
                If locFarSpacing < farSpacing Then Exit For
                addFac = 1.0
            End If
            cellOffsets.Add(cellOffsets.Last + (locFarSpacing * addFac))
            cellPatternFactors.Add(locRepeatFactor)
        Next
    End Sub

#Region "Delete Points Around Breakline"
    ''' <summary>
    ''' Using pattern Top right -> Top Mid -> Top Left -> Mid Left
    ''' Selects segments every other pattern spacing, boosting the buffer distance
    ''' depending on Cell Radius (1.5x near spacing), near point repeats (1.5 + x nearspacing)
    ''' </summary>
    ''' <param name="blineParams"></param>
    ''' <param name="cellPoints"></param>
    ''' <param name="ptsSpatialIndex"></param>
    ''' <param name="cellsToRemove"></param>
    ''' <param name="perimeterTIN"></param>
    Private Sub DeletePointsAroundBreaklines_Step4(
        blineParams() As BreaklineParameters,
        cellPoints As Points,
        ptsSpatialIndex As SpatialIndex(Of Integer),
        cellsToRemove As HashSet(Of Integer),
        perimeterTIN As DevelopmentTin)
        ' Both sides of each line add their points to the shared removal set; indices already in
        ' it are skipped later.
        For i As Integer = 0 To blineParams.Count - 1
            Dim blineParam As BreaklineParameters = blineParams(i)
            If blineParam Is Nothing Then Continue For
            DeletePointsAroundBreaklinesOneSide(blineParam, True, perimeterTIN, cellPoints, ptsSpatialIndex, cellsToRemove)
            DeletePointsAroundBreaklinesOneSide(blineParam, False, perimeterTIN, cellPoints, ptsSpatialIndex, cellsToRemove)
        Next
    End Sub

    ''' <summary>
    ''' Removes existing points within the sweep distance of one side of a line, handling the two
    ''' end segments apart from the middle so that points beyond the ends go only when end-extension
    ''' points will replace them.
    ''' </summary>
    Private Sub DeletePointsAroundBreaklinesOneSide(params As BreaklineParameters, isOutside As Boolean, perimeterTIN As DevelopmentTin, cellPoints As Points, ptsSpatialIndex As SpatialIndex(Of Integer), cellsToRemove As HashSet(Of Integer))
        Dim cellOffsets As List(Of Single) = params.GetCellOffsets(isOutside)
        Dim cellSizeFactors As List(Of Integer) = params.GetCellSizeFactors(isOutside)
        ' The sweep reaches the outermost row; the first row's offset (half the near spacing) sets
        ' the small distances.
        Dim sweepBufferSize As Double = cellOffsets.Last
        Dim smallBuff As Double = cellOffsets.First
        Dim isPolygon As Boolean = TypeOf params.OriginalFeature Is Polygon
        Dim bline As Polyline = params.DiscretizedBreakline
        Dim nearSpacing As Single = params.NearSpacing
        Dim nr As Integer = params.NearRepeats
        Dim farSpacing As Single = params.GetFarSpacing(isOutside)
        Dim addBeforeFirstSegment As Boolean = params.AddBeforeFirstSegment
        Dim addAfterLastSegment As Boolean = params.AddAfterLastSegment

        ' The largest factor minus one is the number of vertices the end segments span. For
        ' factors 1, 1, 1, 2, 4 that is 3.
        Dim cellSizeFactorMax As Integer = cellSizeFactors.Max - 1

        Dim firstLastSpecialSpatialIndex As Integer = 0
        Dim midLowerSpatialIndex As Integer = 0
        Dim midUpperSpatialIndex As Integer = 0
        Dim lastLastSpecialSpatialIndex As Integer = bline.Count - 1

        ' When spacing grows away from the line, the end segments span the widest row step,
        ' clamped to the line; otherwise they are the first and last single segments.
        If nearSpacing <= farSpacing Then
            midLowerSpatialIndex = Math.Min(cellSizeFactorMax, bline.Count - 1)
            midUpperSpatialIndex = Math.Max(0, bline.Count - 1 - cellSizeFactorMax)
        Else
            midLowerSpatialIndex = 1
            midUpperSpatialIndex = bline.Count - 2
        End If
        ' The end segments join vertex 0 to midLower and midUpper to the last vertex; the middle
        ' loop covers the segments in between.
        Dim firstDeleteSegment As New SegmentM(bline(firstLastSpecialSpatialIndex), bline(midLowerSpatialIndex))
        Dim lastDeleteSegment As New SegmentM(bline(midUpperSpatialIndex), bline(lastLastSpecialSpatialIndex))


        'Knock for-flow holes
        'When breaklines offset lines do not have the same number of segments on either side, flow is trapped 
        'in a very thin piece of segments between the breakline and offset breakline.
        'To help reduce the chance of delete bad points and trapping flow, the delete points algorithm 
        'should include an algorithm to capture cells that are at the end of a mesh region is two times large then the near spacing or 
        'contains greater that 1.5 the deadband radius.
        Dim SeveralFactorBuffer As Double = sweepBufferSize + (0.75 * farSpacing)

        ' The sweep distance is the outermost offset plus three quarters of the far spacing; for
        ' offsets ending at 70 with far 40 it is 100.
        Dim radialOriginalFeature As Polygon = Nothing
        If isPolygon Then
            Dim regionPoly As Polygon = params.OriginalFeature
            ' For a ring the buffer goes outward for the outside and inward for the inside, and is
            ' merged with the ring itself so the ring's interior is also covered.
            Dim bufVal As Double = SeveralFactorBuffer
            If Not isOutside Then
                bufVal *= -1
            End If
            radialOriginalFeature = GeoProcessing.BufferPolygon(regionPoly, bufVal, 1000.0)
            radialOriginalFeature = Polygon.MergeToMultipartPolygon({radialOriginalFeature, regionPoly})
        Else
            ' For an open line both sides use the same two-sided buffer.
            If isOutside Then
                radialOriginalFeature = GeoProcessing.BufferLine(params.OriginalFeature, SeveralFactorBuffer, 1000.0)
            Else
                radialOriginalFeature = GeoProcessing.BufferLine(params.OriginalFeature, SeveralFactorBuffer, 1000.0)
            End If
        End If

        If radialOriginalFeature Is Nothing Then Exit Sub
        Dim seg As SegmentM

        ' Candidates must lie inside this area's TIN as well as inside the perimeter TIN.
        Dim boundaryTIN As DevelopmentTin = PolygonFeatureLayer.ComputeDevelopmentTIN(radialOriginalFeature)
        If boundaryTIN Is Nothing Then
            Exit Sub
        End If
        If SharedData.DebugMode AndAlso _trackingDebug Then
            If isOutside Then
                _deleteOutsidePolys.AddFeature(radialOriginalFeature)
                boundaryTIN.ExportToPolygonFeatureLayer(_deleteOutsideTris)
            Else
                _deleteInsidePolys.AddFeature(radialOriginalFeature)
                boundaryTIN.ExportToPolygonFeatureLayer(_deleteInsideTris)
            End If
        End If

        ' Shared test for every candidate: it must be inside the perimeter and the swept area, and
        ' its line to the nearest point of the segment must not cross an inactive feature.
        Dim CheckPointRemove = Sub(ptCandidateIdx As Integer, origSeg As SegmentM)
                                   Dim pt As PointM = cellPoints(ptCandidateIdx)
                                   If perimeterTIN.ContainsPoint(pt) AndAlso boundaryTIN.ContainsPoint(pt) Then
                                       Dim dist As Double = 0
                                       Dim dumSeg As New SegmentM(pt, origSeg.NearestPoint(pt, dist))
                                       ' A sight line shorter than 1.5 times the first offset is
                                       ' not checked against inactive features.
                                       If Not CheckInactiveBreaklines(dumSeg, smallBuff * 1.5) Then Exit Sub
                                       cellsToRemove.Add(ptCandidateIdx)
                                   End If
                               End Sub

        ' Points before the first vertex go only within a quarter of the first offset unless
        ' extension points will be added there, in which case the full sweep applies.
        SpecialSegmentCheck(firstDeleteSegment, SegmentM.RelativePosition.BeforeA, addBeforeFirstSegment,
                                smallBuff * 0.25, SeveralFactorBuffer, cellPoints, ptsSpatialIndex, cellsToRemove,
                                CheckPointRemove)

        SpecialSegmentCheck(lastDeleteSegment, SegmentM.RelativePosition.AfterB, addAfterLastSegment,
                                  smallBuff * 0.25, SeveralFactorBuffer, cellPoints, ptsSpatialIndex, cellsToRemove,
                                  CheckPointRemove)

        Dim locCandidates As List(Of Integer)
        'Do Mid section
        For i As Integer = midLowerSpatialIndex To midUpperSpatialIndex - 1
            seg = bline.Segment(i)
            ' The index returns a rough candidate set; the exact distance test follows.
            locCandidates = ptsSpatialIndex.GetElements(seg, SeveralFactorBuffer)
            For Each ptCandidate In locCandidates
                If cellsToRemove.Contains(ptCandidate) Then Continue For
                Dim pt As PointM = cellPoints(ptCandidate)
                Dim relPos As SegmentM.RelativePosition = SegmentM.RelativePosition.Undefined
                Dim dist As Double = seg.DistanceToPoint(pt, relPos)
                If dist < SeveralFactorBuffer Then
                    CheckPointRemove(ptCandidate, seg)
                End If

            Next
        Next

    End Sub

    ''' <summary>
    ''' Classifies each candidate by where it projects onto the segment; points past the given end
    ''' obey the end rule, the rest the full sweep distance.
    ''' </summary>
    Private Sub SpecialSegmentCheck(seg As SegmentM, segRelPos As SegmentM.RelativePosition, addBeforeAfter As Boolean, minDeleteDistance As Double, maxDeleteDistance As Double, cellPoints As Points, ptsSpatialIndex As SpatialIndex(Of Integer), cellsToRemove As HashSet(Of Integer), TryCheckPointRemove As Action(Of Integer, SegmentM))

        ' relPos is set by DistanceToPoint for each candidate before it is compared.
        Dim candidates As List(Of Integer) = ptsSpatialIndex.GetElements(seg, maxDeleteDistance)
        Dim relPos As SegmentM.RelativePosition = SegmentM.RelativePosition.Undefined
        For Each candIdx As Integer In candidates
            If cellsToRemove.Contains(candIdx) Then Continue For
            Dim dist As Double = seg.DistanceToPoint(cellPoints(candIdx), relPos)
            If relPos = segRelPos Then

                ' With extensions, points past the end are cleared to the full sweep so the new
                ' end points have room; without them, only points almost on the end are removed.
                If addBeforeAfter Then
                    If dist < maxDeleteDistance Then
                        TryCheckPointRemove(candIdx, seg)
                    End If
                Else
                    ' For example, near spacing 10 gives a first offset of 5, so points beyond a
                    ' closed-off end go only within 1.25.
                    If dist < minDeleteDistance Then
                        TryCheckPointRemove(candIdx, seg)
                    End If
                End If

            Else
                If dist < maxDeleteDistance Then
                    TryCheckPointRemove(candIdx, seg)
                End If
            End If
        Next
    End Sub
#End Region

#Region "Generate Point Buffers At Breaklines"
    ''' <summary>
    ''' Places rows of points along every line, one row at a time across all lines, into a spatial
    ''' index built for this perimeter.
    ''' </summary>
    Private Sub GeneratePointsAroundBreaklines_Step5(blineParams() As BreaklineParameters, perimeter As Polygon, perimeterTIN As DevelopmentTin, perimeterSpatialIndex As SpatialIndex(Of Integer), newBreaklinePoints As PointMs)
        Dim BLCount As Integer = blineParams.Count
        Dim cellOffsetCount As Integer = 0
        Dim BLPointsSpatialIndex As SpatialIndex(Of Integer)
        'Get Max cell offsets count
        For i1 As Integer = 0 To BLCount - 1
            ' The row count is the longest offset list on either side of any line; shorter lists
            ' stop early in GenerateMeshPointsOneSide.
            Dim bp As BreaklineParameters = blineParams(i1)
            If bp Is Nothing Then Continue For
            Dim cellOffs As List(Of Single) = bp.CellOffsetsOutside
            If cellOffs IsNot Nothing Then
                cellOffsetCount = Math.Max(cellOffsetCount, cellOffs.Count)
            End If
            cellOffs = bp.CellOffsetsInside
            If cellOffs IsNot Nothing Then
                cellOffsetCount = Math.Max(cellOffsetCount, cellOffs.Count)
            End If
        Next
        ' A fresh index per perimeter, so blanking compares only with points placed for this
        ' perimeter.
        BLPointsSpatialIndex = New SpatialIndex(Of Integer)(perimeter, 4096)

        ' Row k of every line is placed before row k + 1 of any line; earlier points win the
        ' blanking test, so rows nearer a line take precedence over farther rows of neighbouring
        ' lines.
        For offIdx As Integer = 0 To cellOffsetCount - 1
            For blIdx As Integer = 0 To BLCount - 1
                Dim bp As BreaklineParameters = blineParams(blIdx)
                If bp Is Nothing Then Continue For
                GenerateMeshPointsOneSide(bp, True, offIdx, perimeter, perimeterTIN, perimeterSpatialIndex, newBreaklinePoints, BLPointsSpatialIndex)
                GenerateMeshPointsOneSide(bp, False, offIdx, perimeter, perimeterTIN, perimeterSpatialIndex, newBreaklinePoints, BLPointsSpatialIndex)
            Next
        Next

    End Sub

    ''' <summary>
    ''' Blanking distance of each accepted point, kept at the same index as the point in the output
    ''' list; both are appended together.
    ''' </summary>
    Private _blankMapping As New List(Of Double)

    ''' <summary>
    ''' Places one row on one side: a perpendicular is raised at each sampled position along the
    ''' line, and its outside or inside end becomes a candidate point.
    ''' </summary>
    Private Sub GenerateMeshPointsOneSide(params As BreaklineParameters, isOutside As Boolean, offsetStep As Integer, perimeter As Polygon, perimeterTIN As DevelopmentTin, perimeterSpatialIndex As SpatialIndex(Of Integer), newBreaklinePoints As PointMs, BLPointsSpatialIndex As SpatialIndex(Of Integer))
        Dim cellOffsets As List(Of Single) = params.GetCellOffsets(isOutside)
        Dim cellSizeFactors As List(Of Integer) = params.GetCellSizeFactors(isOutside)
        ' Sides with fewer rows simply stop at their last one.
        If offsetStep >= cellOffsets.Count Then
            Exit Sub
        End If

        Dim nearSpacing As Single = params.NearSpacing
        Dim farSpacing As Single = params.GetFarSpacing(isOutside)
        ' Candidates within a quarter of the near spacing of the perimeter boundary are rejected.
        Dim edgeBufferDistance As Double = nearSpacing * 0.25F
        Dim minCellSpacing As Single = Math.Min(nearSpacing, farSpacing)
        Dim curCellOffset As Double = cellOffsets(offsetStep)
        Dim curCellSizeFactor As Integer = cellSizeFactors(offsetStep)
        ' Along-line spacing for this row. For example, near 10 and far 40 at factor 4 gives 40.
        Dim maxDistBetweenPoints As Single = minCellSpacing * curCellSizeFactor
        Dim bnd As Polyline = params.DiscretizedBreakline

        Dim doAfterLast As Boolean = params.AddAfterLastSegment
        Dim doBeforeFirst As Boolean = params.AddBeforeFirstSegment
        ' For the first row the previous offset is its mirror on the other side, so the gap equals
        ' the near spacing.
        Dim prevCellOffset As Double = -curCellOffset
        If offsetStep > 0 Then
            prevCellOffset = cellOffsets(offsetStep - 1)
        End If

        'Should compute buffer distance so < half would be forced to be hit by points generated near edge.
        Dim blnkDist As Double = (Math.Min((curCellOffset - prevCellOffset), maxDistBetweenPoints))
        ' The blanking distance is the smallest of the gaps to the previous and next rows and the
        ' along-line spacing. For offsets 5, 15, 25, 40, 70 with factors 1, 1, 1, 2, 4, row 3 gets
        ' min(15, 20, 30) = 15.
        If offsetStep < cellOffsets.Count - 1 Then
            Dim nextCellOffset As Double = cellOffsets(offsetStep + 1)
            blnkDist = Math.Min(blnkDist, (nextCellOffset - curCellOffset))
        End If


        ' The result is then scaled by the flow area's blanking ratio.
        blnkDist *= RASD2FlowArea.BlankingRatio


        ' The instance-wide maximum grows with each row and is never reset in this run.
        _maxBlankingDistance = Math.Max(blnkDist, _maxBlankingDistance)

        ' With spacing that grows away from the line, points are taken every factor vertices;
        ' otherwise each segment is split into sub-segments.
        If nearSpacing <= farSpacing Then
            Dim cellSizeFact As Integer = curCellSizeFactor
            ' The limit keeps sIdx + factor inside the line. For 11 vertices and factor 4 the
            ' spans are 0 to 4 and 4 to 8.
            Dim limNearRA As Integer = bnd.Count - cellSizeFact - 1
            Dim lastSeg As SegmentM
            For sIdx As Integer = 0 To limNearRA Step cellSizeFact
                Dim currSeg As New SegmentM(bnd(sIdx), bnd(sIdx + cellSizeFact))
                ' The perpendicular is twice the row offset long, so each end lies at the row
                ' offset.
                Dim perpSeg As SegmentM = currSeg.PerpendicularSegment(curCellOffset * 2)
                GenerateMeshPointsAddBLPoint(perimeter, perimeterTIN, perimeterSpatialIndex, edgeBufferDistance, newBreaklinePoints, BLPointsSpatialIndex, blnkDist, perpSeg, isOutside)
                ' End extensions are added only on the first row. In this branch the first row
                ' always has factor 1, so sIdx does reach bnd.Count - 2. With a two-vertex line
                ' both tests match index 0, so both extension points are added.
                If offsetStep = 0 Then
                    If sIdx = 0 AndAlso doBeforeFirst Then
                        lastSeg = currSeg.StepBack
                        perpSeg = lastSeg.PerpendicularSegment(curCellOffset * 2)
                        GenerateMeshPointsAddBLPoint(perimeter, perimeterTIN, perimeterSpatialIndex, edgeBufferDistance, newBreaklinePoints, BLPointsSpatialIndex, blnkDist, perpSeg, isOutside)
                    End If
                    If sIdx = bnd.Count - 2 Then
                        If doAfterLast Then
                            lastSeg = currSeg.StepForward
                            perpSeg = lastSeg.PerpendicularSegment(curCellOffset * 2)
                            GenerateMeshPointsAddBLPoint(perimeter, perimeterTIN, perimeterSpatialIndex, edgeBufferDistance, newBreaklinePoints, BLPointsSpatialIndex, blnkDist, perpSeg, isOutside)
                        End If
                    End If
                End If
            Next
        Else
            ' Each segment is split into pieces of the row's along-line spacing. For near 40 and
            ' far 10, factors 4, 2, 1 give 1, 2 and 4 pieces.
            Dim interpSegCount As Integer = CInt(nearSpacing / maxDistBetweenPoints)
            For sIdx As Integer = 0 To bnd.Count - 2
                Dim locFullSeg As New SegmentM(bnd(sIdx), bnd(sIdx + 1))
                For locSegIdx As Integer = 0 To interpSegCount - 1
                    ' Portion takes a fraction range of the segment, so pieces are equal and cover
                    ' it end to end.
                    Dim interSeg As SegmentM = locFullSeg.Portion(locSegIdx / interpSegCount, (locSegIdx + 1) / interpSegCount)
                    Dim perpSeg As SegmentM = interSeg.PerpendicularSegment(curCellOffset * 2)
                    GenerateMeshPointsAddBLPoint(perimeter, perimeterTIN, perimeterSpatialIndex, edgeBufferDistance, newBreaklinePoints, BLPointsSpatialIndex, blnkDist, perpSeg, isOutside)
                    If offsetStep = 0 Then
                        If sIdx = 0 AndAlso doBeforeFirst Then
                            Dim beforeSeg As SegmentM = interSeg.StepBack

                            perpSeg = beforeSeg.PerpendicularSegment(curCellOffset * 2)
                            GenerateMeshPointsAddBLPoint(perimeter, perimeterTIN, perimeterSpatialIndex, edgeBufferDistance, newBreaklinePoints, BLPointsSpatialIndex, blnkDist, perpSeg, isOutside)
                        End If
                        If sIdx = bnd.Count - 2 Then
                            If doAfterLast Then
                                perpSeg = interSeg.StepForward.PerpendicularSegment(curCellOffset * 2)
                                GenerateMeshPointsAddBLPoint(perimeter, perimeterTIN, perimeterSpatialIndex, edgeBufferDistance, newBreaklinePoints, BLPointsSpatialIndex, blnkDist, perpSeg, isOutside)
                            End If
                        End If
                    End If

                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Accepts one candidate unless it leaves the perimeter, sits too near an already placed point,
    ''' or its line back to the breakline crosses an inactive feature.
    ''' </summary>
    Private Sub GenerateMeshPointsAddBLPoint(perimeter As Polygon, perimeterTIN As DevelopmentTin, perimeterSpatialIndex As SpatialIndex(Of Integer), edgeBufferDistance As Double, BLPoints As PointMs, BLPointsSpatialIndex As SpatialIndex(Of Integer), blankingDistance As Double, seg As SegmentM, isOutside As Boolean)

        Dim pt As PointM
        ' The perpendicular's A end is taken as the outside and its B end as the inside.
        If isOutside Then
            pt = seg.A
        Else
            pt = seg.B
        End If


        ' Points outside the perimeter TIN or within the edge buffer of its boundary are dropped
        ' first.
        If Not perimeterTIN.ContainsPoint(pt) OrElse perimeter.PointCloseToPerimeter(pt, edgeBufferDistance, perimeterSpatialIndex) Then
            Exit Sub
        End If
        ' The search uses the largest blanking distance so far, so earlier points whose own
        ' distance exceeds the current one are found.
        Dim bpSearch As List(Of Integer) = BLPointsSpatialIndex.GetElements(pt.X, pt.Y, _maxBlankingDistance, True)

        For Each searchIdx As Integer In bpSearch
            Dim checkPt As PointM = BLPoints(searchIdx)
            ' The larger of the two blanking distances wins, so a wide-spaced row cannot crowd a
            ' point placed earlier, and the reverse also holds.
            If checkPt.DistanceTo(pt) < Math.Max(blankingDistance, _blankMapping(searchIdx)) Then
                Exit Sub
            End If
        Next

        ' The sight line runs from the candidate to the perpendicular's midpoint.
        If CheckInactiveBreaklines(New SegmentM(pt, seg.MidPoint), blankingDistance) Then
            BLPointsSpatialIndex.Add(pt, BLPoints.Count)
            ' Added in the same order as the point so the index stays aligned with BLPoints.
            _blankMapping.Add(blankingDistance)
            BLPoints.Add(pt)
        End If
    End Sub

    ''' <summary>
    ''' True means the line is clear: there are no inactive features, the line is shorter than the
    ''' given distance, or no indexed segment intersects it within 0.01.
    ''' </summary>
    Private Function CheckInactiveBreaklines(losSegment As SegmentM, oneRingDistance As Double) As Boolean

        If _inactiveBreaklineSegmentSpatialIndex Is Nothing Then Return True

        ' Short lines pass untested, so points very close to a line are not blocked by inactive
        ' features.
        If losSegment.Length < oneRingDistance Then Return True

        Dim locSegs As List(Of SegmentM) = _inactiveBreaklineSegmentSpatialIndex.GetElements(losSegment)
        For Each locSeg In locSegs
            ' One crossing is enough to block the line.
            If locSeg.Intersects(losSegment, 0.01) Then
                Return False
            End If
        Next

        Return True
    End Function
#End Region

#End Region
End Class
End Namespace
