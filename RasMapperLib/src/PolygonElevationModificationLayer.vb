' Holds terrain-modification polygons: each polygon carries an elevation value, a modification
' type, a control-point tolerance and two flags for boundary elevations, all stored as attribute
' columns, and owns a child layer of elevation control points. To change a raster, a set of
' profiles or a set of points, each polygon is turned into a TIN. The TIN's perimeter comes from a
' station/elevation profile, and control points inside the polygon become interior TIN points. The
' TIN is cached in a hidden column and reused until the elevation value, the control-point hash,
' the stored profile or either flag differs. Feature edits clear that cache, and control-point
' edits raise modified events for nearby polygons. The polygons and their managed attributes are
' saved under one HDF group named after the layer, and stored profiles are read back on load.
Imports System.ComponentModel
Imports System.Xml
Imports Utility.Extensions

Public Class PolygonElevationModificationLayer
    Inherits PolygonFeatureLayer
    Implements IElevationModificationLayer
    Implements IContainsControlPointsLayer
    Implements IHasProfileProperties


    ''' <summary>
    ''' Written as the type attribute of the layer's HDF group when the feature table is saved.
    ''' </summary>
    Public Const PolygonType As String = "Polygon"

    ''' <summary>
    ''' Flipped by the "Insert As Rectangle" context menu item; each time the menu is built, this
    ''' value sets that item's checked state.
    ''' </summary>
    Public InsertAsRectangle As Boolean = False

    Public Sub New(lyrName As String, terrainLayer As TerrainLayer)
        MyBase.New(lyrName)

        _associatedTerrainLayer = terrainLayer

        ' Every newly added polygon gets this tolerance in OnFeatureChanged. The setter is
        ' private, so this is the only place in the class that sets it.
        DefaultElevPtTol = 20

        ' The control-point layer gets two callbacks. GetLayerValueAtPoint samples the associated
        ' terrain, and GetElevationChangingPointOnAllPerimeters finds the nearby polygons. Its HDF
        ' path is concatenated once here from HDFGroup, so a later change to LayerName does not
        ' change it.
        ControlPoints = New ElevationControlPointLayer("Control Points", HDFGroup & "/Control Points", True, AddressOf GetLayerValueAtPoint, AddressOf GetElevationChangingPointOnAllPerimeters, False)
        ' Edits to control points are routed to ControlPointsChanged, which raises modified events
        ' on the polygons near each changed point.
        AddHandler ControlPoints.FeatureChanged, AddressOf ControlPointsChanged

        ' Registering the control points as a child node places them under this layer.
        Nodes.Add(ControlPoints)
    End Sub

#Region "Model Overrides"

    ''' <summary>
    ''' Supplies terrain elevations for boundary vertices and control points, and the terrain
    ''' profile along a perimeter. It is also returned by GetAssociatedTerrainLayer.
    ''' </summary>
    Private _associatedTerrainLayer As TerrainLayer
    Public ControlPoints As ElevationControlPointLayer

    ''' <summary>
    ''' The managed columns are the ones written and read by WriteManagedColumns and
    ''' ReadManagedColumns during save and load. The profile column and the hidden cache column are
    ''' plain attribute columns.
    ''' </summary>
    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()
        ' Runs before the Elevation Type column is registered with the ElevationModificationType
        ' type.
        ElevationModificationGroup.InitializeElevationModTypeSerializer()
        AddManagedAttributeColumn("Name", "Name", GetType(String), Nothing, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn("Elevation Value", "Elevation Value", GetType(Single), Nothing, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn("Elevation Type", "Elevation Type", GetType(ElevationModificationType), Nothing, DataColumnViewState.GrayedOut, False)
        AddManagedAttributeColumn(sElevPtTol, sElevPtTol, GetType(Single), Nothing, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn(sGenerateBoundryElevs, sGenerateBoundryElevs, GetType(Boolean), Nothing, DataColumnViewState.GrayedOut, False)
        AddManagedAttributeColumn(sUseShapeZ, sUseShapeZ, GetType(Boolean), Nothing, DataColumnViewState.GrayedOut, False)
        AddAttributeColumn(sProfile, GetType(IProfileInfo), Nothing, DataColumnViewState.GrayedOut)
        ' Invisible column that holds one CachedPolygon per feature. Nothing there means the TIN
        ' must be rebuilt on next use.
        AddAttributeColumn(sPolygonCache, GetType(CachedPolygon), Nothing, DataColumnViewState.Invisible)
    End Sub


    Public Const sPolygonCache As String = "Cached Polygon Info"

    Public Const sElevPtTol As String = "Elev Pt Tolerance"

    Public Const sGenerateBoundryElevs As String = "Generate Boundary Elevations"

    Public Const sUseShapeZ As String = "Use ShapeFile Z Elevations"

    ''' <summary>
    ''' Loads only when a source file exists. A missing group leaves the table empty, and any
    ''' exception is swallowed, so a file with an unexpected layout loads as an empty layer instead
    ''' of failing.
    ''' </summary>
    Protected Overrides Sub LoadFeatureTable()
        If Not String.IsNullOrEmpty(SourceFilename) AndAlso SourceFileExists Then
            Try
                Using hdf = New H5Assist.H5Reader(SourceFilename)

                    'Skip group if it doesn't exist.
                    If Not hdf.ExistsAsGroup(Me.HDFGroup) Then
                        Return
                    End If

                    'Polygons
                    HDF5Storage.ReadPolyFeatures(Me, hdf, HDFGroup & "/Polygon", False, False)

                    'read Profile
                    Dim profileGrpName = HDFGroup & "/Profile"
                    ' Profiles are stored by feature order, so the stored list is matched to
                    ' features by index alone.
                    Dim lstPfm = HDF5Storage.ReadProfileMetadata(hdf, profileGrpName)
                    'if fid count doesn't match stored profile count exactly, we need to find our place and insert the new pfs vcs
                    If lstPfm.Count <> FeatureCount() Then
                        'reset all profiles.
                        For fid = 0 To FeatureCount() - 1
                            SetProfile(fid, New Profile)
                        Next
                    End If
                    For fid = 0 To Math.Min(lstPfm.Count, FeatureCount()) - 1
                        SetProfile(fid, lstPfm(fid).GetProfile)
                    Next

                    'Load Attributes
                    Dim attrGrpName = HDFGroup & "/Attributes"
                    ' The attributes dataset is optional. Without it, the managed columns keep
                    ' their defaults.
                    If hdf.ExistsAsDataset(attrGrpName) Then
                        ReadManagedColumns(hdf, attrGrpName)
                    Else
                        ' Leaving here still disposes the reader through the Using block.
                        Return
                    End If

                End Using
            Catch ex As Exception
                'if anything goes wrong, we don't load the contents, simple ignore the error.
                'This should facilitate invalid updates if the data model changes.
            End Try
        End If
    End Sub

    Protected Overrides Function SaveFeatureTableInternal() As Boolean
        ' Nothing is written unless the feature table has been loaded, so an untouched layer never
        ' overwrites its file.
        If Not IsFeatureTableLoaded() Then Return False
        If String.IsNullOrEmpty(SourceFilename) Then Return False

        ' Forces an .hdf extension onto the stored file name before opening the writer.
        If Not SourceFilename.RoughlyEndsWith(".hdf") Then
            SourceFilename &= ".hdf"
        End If

        'If we have no polygons, we don't really have a file to worry about.
        If FeatureCount() = 0 AndAlso Not SourceFileExists Then
            Return True
        End If

        Using hdf = New H5Assist.H5Writer(SourceFilename)
            'Delete the group if there are no polygons, and return.
            If FeatureCount() = 0 AndAlso ControlPoints.FeatureCount() = 0 Then
                hdf.Delete(HDFGroup)
                Return True
            End If

            'Delete the group we are about to write over.
            hdf.Delete(HDFGroup)

            hdf.CreateGroup(HDFGroup)

            'Write attributes first.
            Dim attrGrpName = HDFGroup & "/Attributes"
            ' The managed columns go to a dataset under the group. LoadFeatureTable reads the same
            ' path back.
            WriteManagedColumns(hdf, attrGrpName)

            'Polygons
            HDF5Storage.WritePolygonFeatures(Me, hdf, HDFGroup & "/Polygon")

            'Write the type to the file.
            hdf.WriteAttribute(HDFGroup, XMLTypeAttr, PolygonType)
        End Using
        Return True

    End Function

    ''' <summary>
    ''' Control-point settings load only when the source file exists. The first child Layer element
    ''' whose name matches the control-point layer is loaded, and the rest are ignored.
    ''' </summary>
    Protected Overrides Sub XMLLoadChildren(xmlEl As XmlElement)
        If SourceFileExists Then
            If xmlEl IsNot Nothing Then
                'load Control Points metadata if any.
                Dim xmlNl = xmlEl.SelectNodes("Layer")
                For Each childEl As XmlElement In xmlNl
                    If String.Equals(Layer.GetLayerNameFromXML(childEl), ControlPoints.Name) Then
                        ControlPoints.XMLLoad(childEl)
                        Exit Sub
                    End If
                Next
            End If
        End If
    End Sub

    Protected Overrides Sub LoadContextMenuItems(sender As Object, e As CancelEventArgs)
        MyBase.LoadContextMenuItems(sender, e)

        ' Both priority moves go through EnsureCanEditPriority first. If it returns False, the
        ' layer does not move.
        ContextMenuStrip.Items.Add("Move Priority Up", Nothing, Sub(ob, ev)
                                                                    If ElevationModificationGroup.EnsureCanEditPriority(Me) Then
                                                                        SharedData.RasMapper.LayerMove(Me, RASMapper.MoveAction.Up)
                                                                    End If
                                                                End Sub)
        ContextMenuStrip.Items.Add("Move Priority Down", Nothing, Sub(ob, ev)
                                                                      If ElevationModificationGroup.EnsureCanEditPriority(Me) Then
                                                                          SharedData.RasMapper.LayerMove(Me, RASMapper.MoveAction.Down)
                                                                      End If
                                                                  End Sub)

        'Add the check item for inserting as rectangle.
        Dim ch As EventHandler = Sub(ob, ev)
                                     Dim tsi = CType(ob, ToolStripItem)
                                     InsertAsRectangle = Not InsertAsRectangle
                                     If InsertAsRectangle Then
                                         tsi.Image = My.Resources.Add
                                     Else
                                         tsi.Image = Nothing
                                     End If
                                 End Sub
        ' Finds the last item labelled "Edit Layer" or "Stop Editing", so the new item sits right
        ' after it. If neither exists, idx stays -1 and the item goes to the top of the menu.
        Dim idx As Integer = -1
        For i = 0 To ContextMenuStrip.Items.Count - 1
            If ContextMenuStrip.Items(i).Text = "Edit Layer" OrElse ContextMenuStrip.Items(i).Text = "Stop Editing" Then
                idx = i
            End If
        Next

        Dim tsm = New ToolStripMenuItem("Insert As Rectangle", Nothing, ch)
        ContextMenuStrip.Items.Insert(idx + 1, tsm)
        tsm.Checked = InsertAsRectangle

    End Sub

    Protected Overrides Sub OnFeatureRightClicked(fid As Integer, hitPt As PointM, cms As ContextMenuStrip)
        MyBase.OnFeatureRightClicked(fid, hitPt, cms)

        ' In debug mode only, the right-clicked polygon's TIN is built fresh through ComputeTin
        ' rather than taken from the cache, then exported.
        If SharedData.DebugMode Then
            cms.Items.Add(" Export as TIN (DEBUG)", Nothing, Sub(ob, ev)
                                                                 Dim exportTin = ComputeTin(fid)
                                                                 If exportTin IsNot Nothing Then SharedData.RasMapper.DebugExport(exportTin, "TIN: " & fid.ToString)
                                                             End Sub)
        End If
    End Sub

    Protected Overrides Function GetAssociatedTerrainLayer() As TerrainLayer
        Return _associatedTerrainLayer
    End Function

    Public Overrides Sub OnStartEditSession()
        MyBase.OnStartEditSession()
        ' Base session first, then the control points, so both layers enter editing together.
        ControlPoints.OnStartEditSession()
    End Sub

    Public Overrides Sub StopEditing(save As Boolean)
        MyBase.StopEditing(save)
        ' The same save flag goes to the control points, followed by their post-stop step, so both
        ' layers save or discard together.
        ControlPoints.StopEditing(save)
        ControlPoints.AfterStoppedEditing()
    End Sub

    ''' <summary>
    ''' Computes the profile generated by the perimeter of the modification polygon.  
    ''' Here is the priority:
    ''' If there are control points in/on the polygon.  Use those.
    ''' Then use control points on the perimeter.
    ''' Then use the terrain in/on the polygon.
    ''' </summary>
    Friend Function ComputePerimeterProfile(fid As Integer, ByRef internalCtrlPts As PointMs) As Profile
        ' Stations in the returned profile are distances along the perimeter, and Y values are
        ' elevations. Control points strictly inside the polygon do not go into the profile. They
        ' are returned through internalCtrlPts with their elevation as Z, to become interior TIN
        ' points.
        Dim pg = Polygon(fid)
        If Not pg.IsValid Then Return Nothing
        Dim pf = New Profile
        ' Stations are compared for exact equality. A station already taken by an earlier source
        ' (a nearby control point, then a vertex, then a terrain sample) is never overwritten by a
        ' later one.
        Dim usedStations = New HashSet(Of Double)
        Dim stationCache() As Double = Nothing
        Dim nonZeroCtrlPts As Boolean = False

        'make sure our internal control points holder is usable.
        If internalCtrlPts Is Nothing Then internalCtrlPts = New PointMs

        'Get the control points.
        Dim tol As Single = GetElevPtTolerance(fid)
        ' Searching a padded extent finds control points lying just outside the polygon that are
        ' still within the tolerance of its edge. For example, a tolerance of 20 pads the extent
        ' by 40.
        Dim queryExtent = Polygon(fid).ComputeExtent.Extend(tol * 2)
        Dim spIdx As SpatialIndex(Of Integer) = Nothing
        ' The extent and quadtree are refreshed before the query, so control points added since
        ' the last query are found.
        ControlPoints.ComputeExtent()
        ControlPoints.EnsureQuadtree(ControlPoints.Extent)
        Dim ctrlPtFids = ControlPoints.SpatialQueryFIDs(queryExtent)
        For i = 0 To ctrlPtFids.Count - 1
            Dim ctrlPt = ControlPoints(ctrlPtFids(i)).PointM
            Dim elev As Single = ControlPoints.GetElevation(ctrlPtFids(i))
            ' Control points without an elevation are ignored entirely: they are neither interior
            ' points nor perimeter stations.
            If Not Double.IsNaN(elev) Then 'If the elevation here is an actual value
                If pg.Contains(ctrlPt) Then
                    ctrlPt.Z = ControlPoints.GetElevation(ctrlPtFids(i))
                    internalCtrlPts.Add(ctrlPt)
                Else
                    'Some edge case may exist involving pts just ouside the perimeter
                    'within tolerance of the nearest point.  We want to filter that out.
                    Dim dist As Double = 0
                    Dim pol = pg.NearestPointOnPolyline(ctrlPt, tol, spIdx, dist)
                    ' A point outside the polygon counts only if it lies within the tolerance of
                    ' the edge, boundary generation is on and shape Z is off. Its elevation is
                    ' then pinned at the station of its nearest perimeter point.
                    If pol IsNot Nothing AndAlso GetGenerateBoundaryElevs(fid) AndAlso Not GetUseShapeFileZ(fid) AndAlso dist <= tol Then
                        Dim prfPt = pg.DistanceAlongFast(pol, stationCache)
                        If Not usedStations.Contains(prfPt) Then
                            pf.Add(prfPt, elev)
                            usedStations.Add(prfPt)
                            ' Only these near-perimeter points set the flag. Interior control
                            ' points never do, so boundary elevations are still generated when the
                            ' only control points are inside.
                            nonZeroCtrlPts = True
                        End If
                    End If
                End If
            End If
        Next

        'Add in the vertices of the perimeter.
        If (Not nonZeroCtrlPts AndAlso GetGenerateBoundaryElevs(fid)) OrElse GetUseShapeFileZ(fid) Then 'Only if we don't have internal pts, we WANT to set the boundary elevs.
            Dim pols = pg.CopyPointsAsPointOnPolyline
            Dim indices As New List(Of Integer)
            Dim newPtIdx As New List(Of Integer)
            For i = 0 To pg.Count - 1
                Dim newStation = pg.DistanceAlongFast(pols(i), stationCache)
                'Prevent double points at the same station.
                If Not usedStations.Contains(newStation) Then
                    ' Vertices sampled from terrain are added with z = 0 as a placeholder, and
                    ' their profile index is recorded so the real value can be filled in below.
                    Dim z As Single
                    If GetGenerateBoundaryElevs(fid) Then
                        indices.Add(i)
                        ' The recorded index is pf.Count before the add. This relies on Add
                        ' appending, because the index is read back before the profile is sorted
                        ' at the end.
                        newPtIdx.Add(pf.Count)
                    Else
                        z = pg(i).Z
                    End If
                    pf.Add(newStation, z)
                    usedStations.Add(newStation)
                End If
            Next

            'Only do this if we want to see the effects of the terrain on boundary elevations. 
            'Otherwise, all elevations are set with the dateum.
            'We compute the elevations in one call, because it is about 30 times faster.
            Dim ptArr(indices.Count - 1) As PointM
            For i = 0 To indices.Count - 1
                ptArr(i) = pg(indices(i))
            Next
            ' One batched terrain query with obstructions off, so other modification layers do not
            ' affect these boundary elevations.
            Dim terrainElevs = GetLayerValuesAtPoints(ptArr, False)
            For i = 0 To terrainElevs.Length - 1
                ' Keeps the vertex's station and replaces only its placeholder elevation.
                pf(newPtIdx(i)) = New Point2D(pf(newPtIdx(i)).X, terrainElevs(i))
            Next

            'Since no other points are in the polygon, I am going to put some in for shape.
            'I will not, however, do this if "Generate Boundary Elevations" is on AND we are using sthe Shapefile's z values for elevations.
            If Not nonZeroCtrlPts AndAlso GetGenerateBoundaryElevs(fid) AndAlso Not GetUseShapeFileZ(fid) Then
                Dim pgList = New List(Of Polyline)
                pgList.Add(pg)
                Dim tinProfiles = _associatedTerrainLayer.ComputeProfiles(pgList, 0.01F, Nothing, False)
                For j = 0 To tinProfiles(0).Count - 1
                    Dim station = tinProfiles(0)(j).X
                    If usedStations.Contains(station) Then Continue For
                    Dim elev = tinProfiles(0)(j).Y
                    pf.Add(station, elev)
                    usedStations.Add(station)
                Next
            End If
        End If

        'if we have no profile points at all (no intersecting control points and no perimeter points, just to a level).
        If pf.Count = 0 Then
            Dim elev = GetElevationModificationValue(fid)
            pf.Add(0, elev)
            pf.Add(pg.Length, elev)
        End If

        ' Control points, vertices and terrain samples were appended out of order, so the profile
        ' is sorted by station before use.
        pf.SortByStation()
        Return pf
    End Function

#End Region

#Region "Cached Polygon Stuff"

    ''' <summary>
    ''' Holds a polygon's built TIN together with the exact inputs it was built from, so Matches can
    ''' tell when a rebuild is needed.
    ''' </summary>
    Private Class CachedPolygon
        Public Elevation As Single
        Public DevTin As DevelopmentTin
        Public Tin As Tin
        Public PerimeterProfile As Profile
        Public UseBoundaryElevs As Boolean
        Public UseShapeZ As Boolean
        Public ControlPointHash() As Byte

        Public Sub New(devTin As DevelopmentTin, elevation As Single, ctrlPtHash() As Byte, perimeterProfile As Profile, useBoundaryElevs As Boolean, useShapeZ As Boolean)
            MyClass.DevTin = devTin
            ' The clean TIN is made once here, and every raster, profile and point query reuses
            ' it.
            Tin = devTin.MakeCleanTin
            MyClass.Elevation = elevation
            MyClass.ControlPointHash = ctrlPtHash
            MyClass.PerimeterProfile = perimeterProfile
            MyClass.UseBoundaryElevs = useBoundaryElevs
            MyClass.UseShapeZ = useShapeZ
        End Sub

        ''' <summary>
        ''' does the cachedPolygon agree with the data we have currently?
        ''' </summary>
        Public Function Matches(elev As Single, ctrlPtHash() As Byte, perimProfile As Profile, useBoundaryElevs As Boolean, useShapeZ As Boolean) As Boolean
            Dim pfMatches As Boolean = False
            If PerimeterProfile Is Nothing AndAlso perimProfile Is Nothing Then
                pfMatches = True
            ElseIf PerimeterProfile IsNot Nothing AndAlso perimProfile IsNot Nothing Then
                pfMatches = PerimeterProfile.SequenceEqual(perimProfile)
            End If
            Dim elevMatches As Boolean = False
            If Single.IsNaN(elev) AndAlso Single.IsNaN(Elevation) Then
                elevMatches = True
            ElseIf Not Single.IsNaN(elev) AndAlso Not Single.IsNaN(Elevation) Then
                elevMatches = (elev = Elevation)
            End If

            If elevMatches AndAlso
                Me.UseBoundaryElevs = useBoundaryElevs AndAlso
                Me.UseShapeZ = useShapeZ AndAlso
                Utility.Hash.HashEquals(ControlPointHash, ctrlPtHash) AndAlso
                pfMatches <> False Then
                Return True
            Else
                Return False
            End If
        End Function
    End Class
#End Region

#Region "Obstruction Against other Layers"

    ''' <summary>
    ''' Obstructs a given raster using this layer.
    ''' </summary>
    Public Sub ObstructRaster(raster As RasterM, values() As Single) Implements IElevationModificationLayer.ObstructRaster
        ' One scratch buffer for the whole raster, reused across polygons.
        Dim valueBuffer(raster.CellCount - 1) As Single
        ' The control-point hash is computed once and shared by every cache check in the loop.
        Dim controlPointHash() As Byte = ControlPoints.GetDataHash

        For fid = 0 To FeatureCount() - 1
            Dim pg As Polygon = Polygon(fid)
            If Not RasMapperLib.Polygon.IsValidPolygon(pg) Then Continue For
            ' A polygon with no Elevation Value leaves the raster untouched.
            If Single.IsNaN(GetElevationModificationValue(fid)) Then Continue For
            Dim mt As ElevationModificationType = GetElevationModificationType(fid)

            Dim pExtent = pg.ComputeExtent
            'If the plot doesn't overlap this raster, then don't bother doing anything.
            If Not raster.Overlaps(pExtent) Then Continue For

            Dim pc = EnsureGetPolygonCache(fid, controlPointHash)
            If pc Is Nothing Then Continue For
            ' Reset to -9999 before each rasterization, so cells the TIN does not cover carry
            ' -9999 rather than values left over from the previous polygon.
            Utility.Math.ArraySetAll(valueBuffer, -9999)
            pc.Tin.Rasterize(raster, valueBuffer)
            ' Only cells in the polygon's row/column range are combined. Polygons are applied in
            ' fid order, so each one sees the values written by earlier polygons.
            Dim affectedArea = raster.RowColRange(pExtent, True)
            ' Rows run in parallel. Each iteration writes only the cells of its own row, so no two
            ' threads touch the same index.
            Parallel.For(affectedArea.MinRow, affectedArea.MaxRow + 1, Sub(r)
                                                                           For c = affectedArea.MinCol To affectedArea.MaxCol
                                                                               Dim idx = raster.CellIndex(r, c)
                                                                               values(idx) = ElevationModificationGroup.GetReplacementValue(values(idx), mt, valueBuffer(idx))
                                                                           Next
                                                                       End Sub)
        Next
    End Sub

    ''' <summary>
    ''' Obstructs a given list of profiles using this layer.
    ''' </summary>
    Public Sub ObstructProfiles(polylines As IList(Of Polyline), profiles As IList(Of Profile)) Implements IElevationModificationLayer.ObstructProfiles
        ' One bit per profile, so each profile is sorted by station once, before the first polygon
        ' modifies it.
        Dim profileValuesAreSorted As New BitArray(profiles.Count)
        Dim spIdx = EnsureSpatialIndex()
        Dim pgCache As New Dictionary(Of Integer, Polygon)
        ' Per-polygon spatial indexes built by GetContainedSubsegments, kept across polylines so
        ' each polygon's index is built only once per call.
        Dim pgSpIdx As New Dictionary(Of Integer, SpatialIndex(Of Integer))

        Dim controlPointHash() As Byte = ControlPoints.GetDataHash

        For polyIdx = 0 To polylines.Count - 1
            ' Candidate polygons come from the layer's spatial index, and the extent test below
            ' narrows them further.
            Dim fids = spIdx.GetElements(polylines(polyIdx))
            For Each fid In fids
                Dim pg As Polygon = Polygon(fid)
                If Not RasMapperLib.Polygon.IsValidPolygon(pg) Then Continue For
                Dim mt As ElevationModificationType = GetElevationModificationType(fid)

                'buff the polygon if necessary
                If Not pgCache.ContainsKey(fid) Then pgCache(fid) = GeoProcessing.BufferPolygon(pg, 0.00001, 100000)
                pg = pgCache(fid)
                Dim pExtent = pg.ComputeExtent

                Dim pc = EnsureGetPolygonCache(fid, controlPointHash)
                If pc Is Nothing Then Continue For
                Dim results = New Profile() {Nothing}
                ' The TIN profile is computed along the whole polyline. The subsections replaced
                ' below take their values from it.
                pc.Tin.ComputeProfiles({polylines(polyIdx)}, results, 0)

                'If the profile does not overlap this polygon, then don't bother doing anything.
                Dim poly = polylines(polyIdx)
                ' This extent test comes after the TIN profile has been computed, so a polyline
                ' that misses the polygon still pays for that computation.
                If Not pExtent.Overlaps(poly) Then Continue For

                Dim thisProfile = profiles(polyIdx)
                Dim polyLength As Single = poly.Length
                Dim ctCache As SpatialIndex(Of Integer) = Nothing
                If pgSpIdx.ContainsKey(fid) Then ctCache = pgSpIdx(fid)

                If Not profileValuesAreSorted(polyIdx) Then
                    thisProfile.SortByStation()
                    profileValuesAreSorted(polyIdx) = True
                End If

                'if the polygon contains the whole thing...
                If pg.Contains(poly) Then
                    ' A fully contained polyline is replaced from station 0 to its full length.
                    ElevationModificationGroup.ReplaceProfileSubsection(thisProfile, polyLength, 0, polyLength, mt, results(0))
                    profiles(polyIdx) = thisProfile
                Else
                    ' Otherwise, only the inside pieces are replaced, each from its start station
                    ' (Item1) to its end station (Item2). ctCache is Nothing on the first call for
                    ' a polygon, and whatever the call leaves in it is stored for later polylines.
                    Dim pgSubsegments = pg.GetContainedSubsegments(poly, ctCache)
                    If Not pgSpIdx.ContainsKey(fid) Then pgSpIdx(fid) = ctCache

                    If Not pgSubsegments.IsNullOrEmpty Then
                        For Each subsegments In pgSubsegments
                            ElevationModificationGroup.ReplaceProfileSubsection(thisProfile, polyLength, subsegments.Item1, subsegments.Item2, mt, results(0))
                            profiles(polyIdx) = thisProfile
                        Next
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Obstructs a given array of points using this layer.
    ''' </summary>
    ''' <param name="points">The points to obstruct.</param>
    ''' <param name="valuesPerPoint">The value to obstruct against.  This is the other terrain, or -9999 if this is the ground terrain.</param>
    Public Sub ObstructPoints(points As IPoints, valuesPerPoint() As Single, pointSpIdx As SpatialIndex(Of Integer)) Implements IElevationModificationLayer.ObstructPoints
        ' An empty layer leaves every value as it is.
        If FeatureCount() = 0 Then Return

        'Get the fids for the sample of points.
        Dim fids = EnsureSpatialIndex.GetElementsAtPoints(points, True)

        ' Hashed once for the whole call, not per polygon.
        Dim controlPointHash() As Byte = ControlPoints.GetDataHash
        For fidIdx = 0 To fids.Count - 1

            Dim fid = fids(fidIdx)
            Dim pg As Polygon = Polygon(fid)
            If Not RasMapperLib.Polygon.IsValidPolygon(pg) Then Continue For
            Dim mt As ElevationModificationType = GetElevationModificationType(fid)

            Dim pc = EnsureGetPolygonCache(fid, controlPointHash)
            If pc Is Nothing Then Continue For
            Dim newValues() As Single = Nothing
            ' Every point starts at -9999. Points the TIN does not cover stay at -9999 and are
            ' skipped below, so only points inside the polygon's TIN change.
            Utility.Math.ArraySetAll(newValues, -9999, points.PointMCount)
            pc.Tin.ComputePointElevations(points, newValues)
            For ptIdx = 0 To points.PointMCount - 1
                If newValues(ptIdx) = -9999 Then Continue For
                valuesPerPoint(ptIdx) = ElevationModificationGroup.GetReplacementValue(valuesPerPoint(ptIdx), mt, newValues(ptIdx))
            Next
        Next
    End Sub

#End Region

#Region "Polygon Change handling"

    ''' <summary>
    ''' Added or modified polygons lose their cached TIN, so the next obstruction call rebuilds it.
    ''' Added polygons also get the layer's default tolerance.
    ''' </summary>
    Protected Overrides Sub OnFeatureChanged(args As FeatureChangedEventArgs)
        MyBase.OnFeatureChanged(args)

        'Make sure all caches are dumped!
        If args.ChangeType = FeatureChangedType.FeatureAdded OrElse args.ChangeType = FeatureChangedType.FeatureModified Then
            For Each fid In args.FeatureIndicesChanged
                SetPolygonCache(fid, Nothing)
            Next
        End If

        'we also need to update the elevation tolerance vals if we have new elevs.
        If args.ChangeType = FeatureChangedType.FeatureAdded Then
            For Each fid In args.FeatureIndicesChanged
                SetElevPtTolerance(fid, DefaultElevPtTol)
            Next
        End If
    End Sub

#Region "Cache Polygon Obstruction"


    ''' <summary>
    ''' Computes a Tin bounded by the entire polygon extent.
    ''' </summary>
    Public Function ComputeTin(fid As Integer) As Tin
        Dim devT = ComputeDevTin(fid)
        If devT Is Nothing Then Return Nothing
        Return devT.MakeCleanTin
    End Function

    ''' <summary>
    ''' Computes the development tin for the given polygon.
    ''' </summary>
    Private Function ComputeDevTin(fid As Integer, Optional ByRef perimeterProfile As Profile = Nothing) As DevelopmentTin
        If Not Polygon(fid).IsValid Then Return Nothing
        Dim elevValue = GetElevationModificationValue(fid)

        'Get the points for the polygon.  
        Dim ctrlPts As PointMs = Nothing
        ' Control points inside the polygon come back in ctrlPts and are passed to the TIN factory
        ' as interior points.
        perimeterProfile = ComputePerimeterProfile(fid, ctrlPts)

        'Make a new PointsM that is different from the original, so we don't obstruct results in the original.
        Dim profilePts = ComputePerimeterPointsFromPerimeterProfile(Me, fid, perimeterProfile)
        Dim perimeterPoly As New Polygon(profilePts)
        Dim tinFactory As New DelaunayTINFactory(0.01)
        Dim ext = profilePts.ComputeExtent.Ratio(3)
        Return tinFactory.ComputeTIN(perimeterPoly, Nothing, ctrlPts, Nothing, True, Double.NaN, Nothing, Nothing, Nothing, ext, Double.NaN)
    End Function

    ''' <summary>
    ''' Creates a set of points that is within 0.01m of the given profile and guaranteed to contain the vertices of the shape.
    ''' </summary>
    Friend Shared Function ComputePerimeterPointsFromPerimeterProfile(layer As FeatureLayer, fid As Integer, perimeterProfile As Profile) As PointMs
        Dim pg = CType(layer.Feature(fid), Polyline)
        If Not pg.IsValid Then Return Nothing
        pg.CopyPoints()
        Dim cumulativeLengths As Double() = Nothing
        'Densify the polygon
        pg = pg.MakePolylineZFromProfile(perimeterProfile, Nothing)

        'This will turn the vertices along the polygon back in to their true location along the profile.
        Dim polyDict = New Dictionary(Of PointM, PointOnPolyline)

        Dim polPts = pg.CopyPointsAsPointOnPolyline
        For i = 0 To polPts.Count - 1
            polyDict(polPts(i).PointM) = polPts(i)
        Next
        Dim newPts = pg.CopyPoints
        Dim postProcessingNeeded = New Dictionary(Of Integer, Single)
        For i = 0 To newPts.Count - 1
            Dim pt = newPts.PointM(i)
            Dim pol As PointOnPolyline
            If polyDict.ContainsKey(pt) Then
                pol = polyDict(pt)
            Else
                Dim dist As Double = 0
                pol = pg.NearestPointOnPolyline(pt, dist)
                polyDict.Add(pt, pol)
            End If
            Dim station As Single = pg.DistanceAlongFast(pol, cumulativeLengths)
            ' A station at or before the first profile station is moved one perimeter length
            ' ahead. A station past the last profile station keeps its value. Both cases are
            ' filled in after the loop from a two-point wrap-around profile.
            If station <= perimeterProfile.First.X Then
                postProcessingNeeded.Add(i, pg.Length + station)
            ElseIf station > perimeterProfile.Last.X Then
                postProcessingNeeded.Add(i, station)
            Else
                pt.Z = perimeterProfile.Query(station)
                newPts(i) = pt
            End If
        Next

        'Build a new linear ref here so we can do extrapolation in case we have to do loop dutty.
        Dim profileExt = New Profile
        profileExt.Add(perimeterProfile.Last)
        Dim firstDist As Double = 0
        Dim s = pg.DistanceAlongFast(pg.NearestPointOnPolyline(newPts(0), firstDist), cumulativeLengths)
        ' The wrap-around profile runs from the last profile point to the first profile point
        ' shifted by one perimeter length. For example, with a perimeter of 100 and a profile from
        ' (5, 10) to (90, 20), station 95 lies between (90, 20) and (105, 10), and station 2
        ' becomes 102.
        profileExt.Add(New Point2D(CSng(pg.Length) + perimeterProfile(0).X, perimeterProfile(0).Y))
        For Each item As KeyValuePair(Of Integer, Single) In postProcessingNeeded
            Dim pt = newPts.PointM(item.Key)
            pt.Z = profileExt.Query(item.Value)
            newPts(item.Key) = pt
        Next

        Return newPts
    End Function

#End Region

#End Region

    Public Overrides Function GetFeatureEditor() As EditLayers.FeatureEditor
        Return New EditLayers.PolygonElevationFeatureEditor(Me)
    End Function

    Public Overrides ReadOnly Property CanMoveToAnotherLevel As Boolean
        Get
            ' Backed by a field that nothing in this class changes from False.
            Return _CanMoveToAnotherLevel
        End Get
    End Property
    Private _CanMoveToAnotherLevel As Boolean = False
    Public Overrides ReadOnly Property CanMoveWithinLevel As Boolean
        Get
            Return _CanMoveWithinLevel
        End Get
    End Property
    Private _CanMoveWithinLevel As Boolean = False
    Public Overrides ReadOnly Property CanRename As Boolean
        Get
            ' Renaming is allowed only while the layer is being edited.
            Return If(IsEditing, True, False)
        End Get
    End Property
    Public Overrides ReadOnly Property CanRemove As Boolean
        Get
            ' Removal is allowed only while the layer is being edited.
            Return If(IsEditing, True, False)
        End Get
    End Property

#Region "Polygon Attributes"

    Public Overrides ReadOnly Property UsesParentSourceFilename As Boolean
        Get
            Return _UsesParentSourceFilename
        End Get
    End Property

    Private _UsesParentSourceFilename As Boolean = True

    Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean
        Get
            Return _ForwardEditRequestsToParent
        End Get
    End Property

    Private _ForwardEditRequestsToParent As Boolean = True

#End Region

#Region "Elevation Modifications"

    Private _defaultElevPtTol As Integer

    ''' <summary>
    ''' The default modifiaction tolerance for this file.  This is set on a per file basis.
    ''' </summary>
    Public Property DefaultElevPtTol As Integer
        Get
            Return _defaultElevPtTol
        End Get
        Private Set(value As Integer)
            _defaultElevPtTol = value
        End Set
    End Property

#End Region

    Public Overridable ReadOnly Property HDFGroup As String
        Get
            ' The group path is built from LayerName on every read. Saving, loading and deletion
            ' all use it.
            Return "/Modifications/" & LayerName
        End Get
    End Property

#Region "Polygon Cache"

    ''' <summary>
    ''' Returns the cached TIN when it still matches the polygon's current elevation, control-point
    ''' hash, stored profile and flags. Otherwise it builds and stores a new one. Returns Nothing
    ''' for an invalid polygon, and callers skip that polygon.
    ''' </summary>
    Private Function EnsureGetPolygonCache(polygonID As Integer, Optional controlPointHash() As Byte = Nothing) As CachedPolygon
        Dim pc = GetPolygonCache(polygonID)
        ' Callers that loop over many polygons pass the hash in, so it is not recomputed for each
        ' one.
        If controlPointHash Is Nothing Then
            controlPointHash = ControlPoints.GetDataHash
        End If

        If pc Is Nothing Then
            Dim newPc = ComputePolygonCache(polygonID, controlPointHash)
            SetPolygonCache(polygonID, newPc)
            Return newPc
        Else
            If pc.Matches(GetElevationModificationValue(polygonID), controlPointHash, GetProfile(polygonID), GetGenerateBoundaryElevs(polygonID), GetUseShapeFileZ(polygonID)) Then
                Return pc
            Else
                Dim newPc = ComputePolygonCache(polygonID, controlPointHash) 'we end up doubling the controlPtHash call...
                SetPolygonCache(polygonID, newPc)
                Return newPc
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns Nothing for an invalid polygon or when no TIN could be built. EnsureGetPolygonCache
    ''' stores that Nothing, so the next call tries again.
    ''' </summary>
    Private Function ComputePolygonCache(polygonID As Integer, Optional controlPointHash() As Byte = Nothing) As CachedPolygon
        If Not RasMapperLib.Polygon.IsValidPolygon(Polygon(polygonID)) Then Return Nothing
        Dim perimeterProfile As Profile = Nothing
        Dim devTin = ComputeDevTin(polygonID, perimeterProfile)
        If devTin Is Nothing Then Return Nothing
        If controlPointHash Is Nothing Then
            controlPointHash = ControlPoints.GetDataHash
        End If
        ' Writing the freshly computed perimeter profile back to the Profile column keeps the next
        ' Matches check from failing on the profile alone.
        SetProfile(polygonID, perimeterProfile)

        Return New CachedPolygon(devTin, GetElevationModificationValue(polygonID), controlPointHash, perimeterProfile, GetGenerateBoundaryElevs(polygonID), GetUseShapeFileZ(polygonID))
    End Function

    Private Function GetPolygonCache(fid As Integer) As CachedPolygon
        ' TryCast yields Nothing for an empty or DBNull cell, which EnsureGetPolygonCache treats
        ' as "build now".
        Return TryCast(FeatureRow(fid)(sPolygonCache), CachedPolygon)
    End Function

    Private Sub SetPolygonCache(fid As Integer, value As CachedPolygon)
        FeatureRow(fid)(sPolygonCache) = value
    End Sub

#End Region

    ''' <summary>
    ''' The dictionary maps polygon fids to points near their perimeters. Only points outside their
    ''' own polygon are drawn highlighted.
    ''' </summary>
    Public Sub PlotCross(plot As Plot, g As IGraphics, points As Dictionary(Of Integer, PointM), sym As Symbology) Implements IContainsControlPointsLayer.PlotCross
        For Each item As KeyValuePair(Of Integer, PointM) In points
            If Not Polygon(item.Key).Contains(item.Value) Then
                Call New Point(item.Value.X, item.Value.Y).PlotHighlightedFeature(plot, g, sym)
            End If
        Next
    End Sub

#Region "IProfileInfo capable"

    Public Const sProfile As String = "Profile"

    Public Function GetUseShapeFileZ(fid As Integer) As Boolean
        Return FeatureTable.GetBoolean(fid, sUseShapeZ)
    End Function

    Public Sub SetUseShapeFileZ(fid As Integer, value As Boolean)
        FeatureRow(fid)(sUseShapeZ) = value
    End Sub

    Public Function GetGenerateBoundaryElevs(fid As Integer) As Boolean
        Return FeatureTable.GetBoolean(fid, sGenerateBoundryElevs)
    End Function

    Public Sub SetGenerateBoundaryElevs(fid As Integer, value As Boolean)
        FeatureRow(fid)(sGenerateBoundryElevs) = value
    End Sub

    Public Function GetProfile(fid As Integer) As Profile Implements IHasProfileProperties.GetProfile
        Dim pfInfo = GetProfileProperties(fid)
        If pfInfo IsNot Nothing Then
            Return pfInfo.GetProfile
        Else
            Return Nothing
        End If
    End Function

    Public Sub SetProfile(fid As Integer, pf As Profile) Implements IHasProfileProperties.SetProfile
        Dim pfInfo As New InMemoryProfileInfo(pf)
        SetProfileProperties(fid, pfInfo)
    End Sub

    Private Function GetProfileProperties(fid As Integer) As IProfileInfo Implements IHasProfileProperties.GetProfileProperties
        Return TryCast(FeatureRow(fid)(sProfile), IProfileInfo)
    End Function

    Private Sub SetProfileProperties(fid As Integer, pfInfo As IProfileInfo) Implements IHasProfileProperties.SetProfileProperties
        FeatureRow(fid)(sProfile) = pfInfo
    End Sub

    Public Function GetElevPtTolerance(fid As Integer) As Single Implements IContainsControlPointsLayer.GetElevPtTolerance
        ' A missing tolerance reads as NaN. Every distance comparison against NaN is False, so
        ' such a polygon takes no control points from its perimeter.
        Return FeatureTable.GetSingle(fid, sElevPtTol, Single.NaN)
    End Function

    Public Sub SetElevPtTolerance(fid As Integer, value As Single)
        FeatureRow(fid)(sElevPtTol) = value
    End Sub

    Public Function GetElevationModificationValue(fid As Integer) As Single
        Return FeatureTable.GetSingle(fid, "Elevation Value", Single.NaN)
    End Function

    Public Sub SetElevationModificationValue(fid As Integer, value As Single)
        FeatureRow(fid)("Elevation Value") = value
    End Sub

    Public Function GetElevationModificationType(fid As Integer) As ElevationModificationType
        Dim v = FeatureRow(fid)("Elevation Type")
        ' An empty type cell is read as SetValue.
        If v Is Nothing OrElse IsDBNull(v) Then Return ElevationModificationType.SetValue

        Return CType(v, ElevationModificationType)
    End Function

    Public Sub SetElevationModificationType(fid As Integer, modType As ElevationModificationType)
        FeatureRow(fid)("Elevation Type") = modType
    End Sub

#End Region

#Region "Control Points Layer Support"

    'For Adding and removing control points.
    Private Function IContainsControlPointsLayer_FeatureCount() As Integer Implements IContainsControlPointsLayer.FeatureCount
        Return FeatureCount()
    End Function

    Public Function NearestPointOnPolyline(idx As Integer, pt As PointM) As PointOnPolyline Implements IContainsControlPointsLayer.NearestPointOnPolyline
        Dim pg = Polygon(idx)
        Dim dist As Double = 0
        Return pg.NearestPointOnPolyline(pt, dist)
    End Function

    ''' <summary>
    ''' Given the index of a control point, find all points along all perimeters that are within the elevPT tolerance.
    ''' </summary>
    ''' <param name="crtlPtFID">The (Control Point index, point).  Returns nothing if no Perimeter points are within.</param>
    Public Function GetElevationChangingPointOnAllPerimeters(crtlPtFID As Integer) As Dictionary(Of Integer, PointM) Implements IContainsControlPointsLayer.GetElevationChangingPointOnAllPerimeters
        Dim changeListing = New Dictionary(Of Integer, PointM)
        ' Out-of-range indices, such as those of control points already deleted, return an empty
        ' dictionary instead of failing.
        If crtlPtFID <= ControlPoints.FeatureCount - 1 Then

            ' Candidate polygons come from the spatial index at the control point's location. The
            ' exact distance check below decides the result.
            Dim fids = EnsureSpatialIndex.GetElements(ControlPoints(crtlPtFID).PointM)
            For i = 0 To fids.Count - 1
                Dim fid = fids(i)
                Dim poPt = NearestPointOnPolyline(fid, ControlPoints(crtlPtFID).PointM)
                'We have to double check the poPt distance.
                Dim newDist = poPt.PointM.DistanceTo(ControlPoints(crtlPtFID).PointM)
                Dim tol = GetElevPtTolerance(fid)
                If newDist < tol Then
                    changeListing.Add(fid, poPt.PointM)
                End If
            Next

        End If
        Return changeListing
    End Function

#End Region

#Region "Modifications"

    Public Function GetLayerValueAtPoint(pt As PointM, useObstructions As Boolean) As Single Implements IContainsControlPointsLayer.GetLayerValueAtPoint
        ' Samples the associated terrain at one point by wrapping it in a one-element array.
        Return _associatedTerrainLayer.ComputePointElevations(New PointM() {pt}, useObstructions)(0)
    End Function

    Public Function GetLayerValuesAtPoints(ptArr() As PointM, useObstructions As Boolean) As Single()
        Return _associatedTerrainLayer.ComputePointElevations(ptArr, useObstructions)
    End Function

#End Region

#Region "Tin Building with Control Point Values"

    ''' <summary>
    ''' Handles when a control point changes.
    ''' </summary>
    Public Sub ControlPointsChanged(sender As Object, args As FeatureChangedEventArgs) Implements IContainsControlPointsLayer.ControlPointsChanged
        ' All events are raised inside one consolidator scope that is disposed after the last
        ' changed control point.
        Using consolidator = New PlotLayerConsolidator(SharedData.RasMapper)
            For Each fid In args.FeatureIndicesChanged
                'This gets an array of all polygons that were changed becuase of the control point change.
                Dim inds = GetElevationChangingPointOnAllPerimeters(fid)

                Dim hs = New HashSet(Of Integer)(inds.Keys)
                ' Each changed control point raises a FeatureModified event for the polygons
                ' within tolerance, which runs OnFeatureChanged and clears their cached TINs. An
                ' empty set is raised when no polygon is near.
                ForceFeatureChange(New FeatureChangedEventArgs(hs, FeatureChangedType.FeatureModified), True)
            Next
        End Using
    End Sub

#End Region

#Region "AutoFill Polygons"

    Public Sub AutoFillPolygons(terrainLayer As TerrainLayer)
        Dim pgs As List(Of Feature) = Nothing
        ' Polygons are generated inside a progress window, and pgs is read only after Compute
        ' returns.
        SimpleComputeWindow.Compute(Sub(reporter As Global.Utility.Progress.ProgressReporter)
                                        pgs = AutoFillPolygonsInternal(terrainLayer, reporter)
                                    End Sub, "Generating Polygons..", SharedData.RasMapper, True)
        ' All generated polygons are added in one range call, so OnFeatureChanged sees them as one
        ' addition.
        AddFeatureRange(pgs)
    End Sub

    Private Function AutoFillPolygonsInternal(terrainLayer As TerrainLayer, Optional progressReporter As Global.Utility.Progress.ProgressReporter = Nothing) As List(Of Feature)
        If progressReporter Is Nothing Then progressReporter = Global.Utility.Progress.ProgressReporter.None
        ' Polygons are built from the terrain's level-0 stitch segments within the terrain extent.
        Dim stitches = terrainLayer.Level0Stitches
        Dim lst = MakePolygonsWithSegmentList(terrainLayer.Extent, stitches, progressReporter)

        'This autofill always uses Shape Zs.
        If FeatureEditor IsNot Nothing Then CType(FeatureEditor, EditLayers.PolygonElevationFeatureEditor).UseShapeFileZ = True

        Return lst
    End Function

#End Region

End Class
