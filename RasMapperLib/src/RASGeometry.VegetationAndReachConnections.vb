' Builds cross-section vegetation-region polygons, rebuilds the connections at each reach end,
' reads a geometry's short ID from its HDF file and routes menu and editor events to the layer's
' methods. CreateXSVegetationRegions caches M-mappers and left/right Z contours for each
' interpolation-surface TIN. It then contours each cross section's strip-M slices on the left and
' right TINs and joins the two halves into one polygon per slice. EvaluateReachConnections first
' clears every reach connection and groups nearby reach endpoints into junctions, reusing the
' nearest earlier junction where there is one. It then links the remaining reach ends to 2D flow
' areas, storage areas or an external boundary. The event handlers are thin wrappers that delegate
' to methods and shared services.
Imports RASMapperLib.Utility.Geometry
Imports Utility
Imports RasMapperLib.Utility

Partial Public Class RASGeometry
    Inherits Layer

    ''' <summary>
    ''' Create a feature layer of the vegetation regions of the XS on this layer
    ''' Each Vegetation region is the intersection of a polygon representing the flow area defined 
    ''' by the intersection of the LOB and Channel material regions and the vegetation strips
    ''' </summary>
    Public Function CreateXSVegetationRegions() As FeatureLayer
        Dim sXSID = "XSID"
        Dim sLeftStaColumnName = "Left Sta"
        Dim sRightStaColumnName = "Right Sta"
        Dim sStripColumnName = "Strip"
        ' Each output polygon carries the river, reach and station copied from its cross-section
        ' row, the cross-section index, a strip label, and the stations where its slice edges fall
        ' along the cutline.
        Dim vegRegionsFL As New PolygonFeatureLayer("XS Vegetation Regions")
        vegRegionsFL.AddAttributeColumn(sRiver, GetType(String), Nothing, DataColumnViewState.FreeRange)
        vegRegionsFL.AddAttributeColumn(sReach, GetType(String), Nothing, DataColumnViewState.FreeRange)
        vegRegionsFL.AddAttributeColumn(sRiverStation, GetType(String), Nothing, DataColumnViewState.FreeRange)
        vegRegionsFL.AddAttributeColumn(sXSID, GetType(Integer), Nothing, DataColumnViewState.FreeRange)
        vegRegionsFL.AddAttributeColumn(sStripColumnName, GetType(String), Nothing, DataColumnViewState.FreeRange)
        vegRegionsFL.AddAttributeColumn(sLeftStaColumnName, GetType(Single), Nothing, DataColumnViewState.FreeRange)
        vegRegionsFL.AddAttributeColumn(sRightStaColumnName, GetType(Single), Nothing, DataColumnViewState.FreeRange)

        With XS
            Dim iLOBGID() As Integer = Nothing
            Dim iROBGID() As Integer = Nothing
            Dim xsis = XSInterpolationSurface
            ' The surface must exist before FeatureCount, Feature and XSIDsToISIDMap are read
            ' below.
            xsis.EnsureInterpolationSurface()
            ' Fills two per-cross-section arrays with the interpolation-surface feature index on
            ' the left and right sides, where -1 means that side has no surface.
            xsis.XSIDsToISIDMap(iLOBGID, iROBGID)

            ' The mapper and the two Z-contour polygons are computed once per surface TIN, so a
            ' TIN shared by several cross sections is not contoured again; ls keeps the TIN region
            ' with Z from 0 to 0.5 and rs the region from 0.5 to 1.
            Dim rms(xsis.FeatureCount - 1) As RASXSInterpolationSurface.StreamMtoStripM
            Dim ls(xsis.FeatureCount - 1) As Polygon
            Dim rs(xsis.FeatureCount - 1) As Polygon
            For i = 0 To xsis.FeatureCount - 1
                Dim tinLR = DirectCast(xsis.Feature(i), Tin)
                rms(i) = New RASXSInterpolationSurface.StreamMtoStripM(tinLR)
                ls(i) = GeoProcessing.ContourTINZ(tinLR, 0.0F, 0.5F, Double.NaN, 1000.0)
                rs(i) = GeoProcessing.ContourTINZ(tinLR, 0.5F, 1.0F, Double.NaN, 1000.0)
            Next

            ' The same tolerance serves as the contour tolerance and as the minimum spacing when
            ' points from the two halves are joined.
            Dim DX As Double = FilterToleranceXY
            For i = 0 To .FeatureCount - 1
                Dim r As DataRow = .FeatureTable().Rows(i)

                Dim cutLine = .GetPolyline(i)

                ''L polygons
                Dim tinL As Tin = Nothing
                Dim rmStripL As RASXSInterpolationSurface.StreamMtoStripM = Nothing
                Dim lContourL As Polygon = Nothing
                ' With no left surface, tinL stays Nothing, so no left polygon is contoured and
                ' only the right half can produce a region.
                If iLOBGID(i) <> -1 Then
                    tinL = DirectCast(xsis.Feature(iLOBGID(i)), Tin)
                    rmStripL = rms(iLOBGID(i))
                    lContourL = ls(iLOBGID(i))
                End If

                ''R polygons
                Dim tinR As Tin = Nothing
                Dim rmStripR As RASXSInterpolationSurface.StreamMtoStripM = Nothing
                Dim lContourR As Polygon = Nothing
                If iROBGID(i) <> -1 Then
                    tinR = xsis.Tin(iROBGID(i))
                    rmStripR = rms(iROBGID(i))
                    lContourR = rs(iROBGID(i))
                End If

                Dim stripCount = 0
                Dim htps = .GetHydraulicTableParameters(i)

                ' The three sections cover one continuous strip-M range from -2 to 2: LOB -2 to
                ' -1, Channel -1 to 1, ROB 1 to 2.
                For iSection = 0 To 2
                    Dim nSubSlices As Integer
                    Dim leftStripM As Single
                    Dim rightStripM As Single
                    Dim sStrip As String = ""
                    Select Case iSection
                        Case 0
                            nSubSlices = htps.LOBSlices
                            leftStripM = -2
                            rightStripM = -1
                            sStrip = "LOB"
                        Case 1
                            nSubSlices = htps.ChannelSlices
                            leftStripM = -1
                            rightStripM = 1
                            sStrip = "Channel"
                        Case 2
                            nSubSlices = htps.ROBSlices
                            leftStripM = 1
                            rightStripM = 2
                            sStrip = "ROB"
                    End Select
                    If nSubSlices > 0 Then
                        ' Splits the section evenly; for example, a Channel with 4 slices gives
                        ' deltaM = 2 / 4 = 0.5 and sub-slices -1..-0.5, -0.5..0, 0..0.5 and
                        ' 0.5..1. The nSubSlices > 0 test keeps a zero slice count from dividing
                        ' by zero.
                        Dim deltaM As Single = (rightStripM - leftStripM) / (nSubSlices)
                        Dim mStrip As Single = leftStripM
                        For iSubSlice = 0 To nSubSlices - 1
                            Dim mStripR = mStrip + deltaM
                            Dim vsL As Polygon = Nothing
                            Dim vsR As Polygon = Nothing

                            If tinL IsNot Nothing Then
                                ' Contours the area of the left TIN whose mapped strip-M value
                                ' lies between the slice bounds, then clips it to the left Z
                                ' contour, so only the TIN's left portion is kept.
                                vsL = GeoProcessing.ContourTIN(tinL, mStrip, mStripR, Function(ptm As PointM) rmStripL.MStrip(ptm), DX, 1000.0)
                            End If
                            If vsL IsNot Nothing Then
                                vsL = GeoProcessing.IntersectPolygon(vsL, lContourL, 1000.0)
                            End If
                            If tinR IsNot Nothing Then
                                vsR = GeoProcessing.ContourTIN(tinR, mStrip, mStripR, Function(ptm As PointM) rmStripR.MStrip(ptm), DX, 1000.0)
                            End If
                            If vsR IsNot Nothing Then
                                vsR = GeoProcessing.IntersectPolygon(vsR, lContourR, 1000.0)
                            End If

                            ' Both stations are computed even when no polygon results, but they
                            ' are stored only with a feature.
                            Dim leftStaAlongCutline = .ComputeStation(i, mStrip)
                            Dim rightStaAlongCutline = .ComputeStation(i, mStripR)

                            Dim vs As Polygon = Nothing
                            ' When only one side produced a polygon it is used as it is; when both
                            ' did, their boundaries are joined into a single ring.
                            If vsL IsNot Nothing OrElse vsR IsNot Nothing Then
                                If vsR Is Nothing Then
                                    vs = vsL
                                ElseIf vsL Is Nothing Then
                                    vs = vsR
                                Else
                                    ' Locates the cutline points at the slice's start and end
                                    ' stations and snaps each onto both polygons. The left
                                    ' boundary is taken from end to start, then the right boundary
                                    ' from start to end, so the points run continuously around one
                                    ' ring that crosses the cutline at both slice edges.
                                    Dim pStartCL = .PointOnCutline(i, leftStaAlongCutline)
                                    Dim pEndCL = .PointOnCutline(i, rightStaAlongCutline)
                                    Dim startL = vsL.NearestPointOnPolyline(pStartCL.PointM, 0)
                                    Dim endL = vsL.NearestPointOnPolyline(pEndCL.PointM, 0)
                                    Dim startR = vsR.NearestPointOnPolyline(pStartCL.PointM, 0)
                                    Dim endR = vsR.NearestPointOnPolyline(pEndCL.PointM, 0)
                                    Dim pts As New PointMs()
                                    vsL.PointsBetweenInclusive(endL, startL, pts)
                                    vsR.PointsBetweenInclusive(startR, endR, pts)
                                    ' Drops points closer together than DX, such as the
                                    ' near-duplicate points where the two halves meet at the
                                    ' cutline.
                                    pts.FilterXY(DX)
                                    vs = New Polygon(pts)
                                End If
                            End If

                            If vs IsNot Nothing Then
                                Dim stripRow = vegRegionsFL.AddFeature(vs)
                                stripRow(sRiver) = r(sRiver)
                                stripRow(sReach) = r(sReach)
                                stripRow(sRiverStation) = r(sRiverStation)
                                stripRow(sXSID) = i
                                ' The label is 1-based, so the second channel sub-slice is named
                                ' "Channel 2".
                                stripRow(sStripColumnName) = sStrip & " " & Format(iSubSlice + 1)
                                stripRow(sLeftStaColumnName) = leftStaAlongCutline
                                stripRow(sRightStaColumnName) = rightStaAlongCutline
                            End If
                            ' The next slice's lower bound is found by adding deltaM again rather
                            ' than from the slice index.
                            mStrip += deltaM
                            stripCount += 1
                        Next
                    End If
                Next
            Next
        End With

        Return vegRegionsFL
    End Function

    ''' <summary>
    ''' jxnList receives the indexes of new junctions that had no earlier junction nearby; because
    ''' it is ByRef, a caller passing Nothing gets back the new list.
    ''' </summary>
    Public Sub EvaluateReachConnections(Optional ByRef jxnList As List(Of Integer) = Nothing)
        ' DX is the neighbourhood distance within which reach endpoints are grouped into one
        ' junction.
        Dim DX As Double = 30
        If jxnList Is Nothing Then jxnList = New List(Of Integer)

        With River
            Dim jLayer = Junctions
            If .FeatureCount <> 0 Then
                'remove all connections from River objects
                For i = 0 To .FeatureCount - 1
                    ' Every reach loses its old connections first, so none from earlier geometry
                    ' survive, even when there is only one reach.
                    .ClearUpstreamConnection(i)
                    .ClearDownstreamConnection(i)
                Next
                ' With fewer than two reaches, no junctions are rebuilt and the existing junction
                ' layer is left untouched.
                If .FeatureCount > 1 Then
                    'find all junctions from the River objects
                    Dim nsi As New Global.Utility.Spatial.NeighborhoodSpatialIndex(Of Tuple(Of Integer, Boolean))(DX)
                    For i = 0 To .FeatureCount - 1
                        Dim pl = .GetPolyline(i)
                        ' Reaches with no polyline or fewer than two points add no endpoints and
                        ' so join no junction.
                        If pl IsNot Nothing AndAlso pl.Count >= 2 Then
                            Dim pt As PointM = Nothing
                            pt = pl.FirstPointM
                            nsi.Add(New Global.Utility.Spatial.Point(pt.X, pt.Y), New Tuple(Of Integer, Boolean)(i, True))
                            pt = pl.LastPointM
                            nsi.Add(New Global.Utility.Spatial.Point(pt.X, pt.Y), New Tuple(Of Integer, Boolean)(i, False))
                        End If
                    Next
                    ' The existing junctions are copied before the layer is emptied, so their
                    ' features can still be found and carried over to the new junctions.
                    Dim jUndo = New RASJunction
                    jLayer.CopyTo(jUndo)
                    'purge existing jxns
                    jLayer.DeleteAllFeatures()

                    For Each neighborhood In nsi.Neighborhoods
                        ' A junction needs three or more endpoints in one neighbourhood; two ends
                        ' meeting make none. For example, ends at (0,0), (10,0) and (0,20) give a
                        ' junction at (3.33, 6.67), the mean of their coordinates.
                        If neighborhood.Items.Count >= 3 Then
                            Dim jNameList As New List(Of Tuple(Of Integer, Boolean))
                            Dim xSum As Double = 0
                            Dim ySum As Double = 0
                            For Each it In neighborhood.Items
                                xSum += it.Item1.X
                                ySum += it.Item1.Y
                                jNameList.Add(it.Item2)
                            Next
                            Dim n As Integer = neighborhood.Items.Count
                            Dim xj As New PointM(xSum / n, ySum / n)
                            jLayer.AddFeature(New Point(xj))
                            Dim iJFound = -1
                            Dim distNearestJ As Double = Double.MaxValue
                            Dim maxSearchDist As Single
                            maxSearchDist = 60F
                            ' Among the earlier junctions within 60 units of the new point, the
                            ' one at the smallest distance is chosen.
                            Dim nearbyJunctions = jUndo.SpatialQueryFIDs(xj, maxSearchDist)
                            For Each iFID In nearbyJunctions
                                Dim pTest = jUndo.Point(iFID).PointM
                                Dim dist = pTest.DistanceTo(xj)
                                If dist < distNearestJ Then
                                    distNearestJ = dist
                                    iJFound = iFID
                                End If
                            Next
                            ' The new junction is always the last feature added, at index
                            ' FeatureCount - 1; a matched earlier junction is transferred to that
                            ' index, otherwise the index is recorded in jxnList.
                            If iJFound >= 0 Then
                                Dim newJ = jLayer.FeatureCount - 1
                                jUndo.TransferJunctionTo(jLayer, iJFound, newJ)
                            Else
                                jxnList.Add(jLayer.FeatureCount - 1)
                            End If
                            ' The name is read only after the transfer step, then assigned to each
                            ' reach end in the group according to whether it is an upstream or
                            ' downstream end.
                            Dim jName = jLayer.GetFeatureName(jLayer.FeatureCount - 1)
                            For Each jn In jNameList
                                Dim reachIndex = jn.Item1
                                Dim bIsUpstream = jn.Item2
                                If bIsUpstream Then
                                    .SetUpstreamJunction(reachIndex, jName)
                                Else
                                    .SetDownstreamJunction(reachIndex, jName)
                                End If
                            Next
                        End If
                    Next
                End If

                ' This pass runs for every reach, including when there is only one reach and no
                ' junctions were built.
                For i = 0 To .FeatureCount - 1
                    Dim pl = .GetPolyline(i)
                    ' A reach with an invalid polyline ends up with no connections, including any
                    ' junction set above.
                    If Not pl.IsValid Then
                        .ClearUpstreamConnection(i)
                        .ClearDownstreamConnection(i)
                    Else
                        ' Each valid 2D-area perimeter containing a reach end assigns that area's
                        ' name to the end; the index j addresses both D2FlowArea and
                        ' MeshPerimeters.
                        For j = 0 To D2FlowArea.FeatureCount - 1
                            Dim pj = MeshPerimeters.Polygon(j)
                            If pj.IsValid Then
                                Dim name = D2FlowArea.GetFeatureName(j)
                                If pj.Contains(pl.FirstPointM) Then
                                    .SetUpstreamD2FlowArea(i, name)
                                End If
                                If pj.Contains(pl.LastPointM) Then
                                    .SetDownstreamD2FlowArea(i, name)
                                End If
                            End If
                        Next
                        For j = 0 To StorageArea.FeatureCount - 1
                            Dim pj = StorageArea.Polygon(j)
                            If pj.IsValid Then
                                Dim name = StorageArea.GetFeatureName(j)
                                If pj.Contains(pl.FirstPointM) Then
                                    .SetUpstreamStorageArea(i, name)
                                End If
                                If pj.Contains(pl.LastPointM) Then
                                    .SetDownstreamStorageArea(i, name)
                                End If
                            End If
                        Next
                        ' An end still without a name after the junction, 2D-area and storage-area
                        ' checks becomes an external boundary.
                        If String.IsNullOrEmpty(.GetUpstreamName(i)) Then
                            .SetUpstreamExternal(i)
                        End If
                        If String.IsNullOrEmpty(.GetDownstreamName(i)) Then
                            .SetDownstreamExternal(i)
                        End If
                    End If
                Next
            End If
        End With

    End Sub

    ''' <summary>
    ''' Returns the Title attribute of the Geometry group, cleaned by EnsureFileCharacters. If the
    ''' file is missing or not valid HDF, sGeometry is returned unchanged. Any exception during the
    ''' read yields "Invalid Geometry".
    ''' </summary>
    Public Shared Function GeometryShortID(hdfFilename As String) As String
        Dim sGeomID = sGeometry
        Try
            If System.IO.File.Exists(hdfFilename) Then
                If H5Assist.H5Reader.IsValid(hdfFilename) Then
                    Using fh5 = New H5Assist.H5Reader(hdfFilename)
                        If fh5.ExistsAsGroup(sGeometry) Then
                            fh5.ReadAttributeScalar(sGeometry, "Title", sGeomID)
                        End If
                    End Using
                    sGeomID = RasMapperLib.Utilities.Path.EnsureFileCharacters(sGeomID)
                End If
            End If
        Catch ex As Exception
            sGeomID = "Invalid Geometry"
        End Try
        Return sGeomID
    End Function

    ''' <summary>
    ''' Applies the shared overload to this layer's own source file.
    ''' </summary>
    Public Function GeometryShortID() As String
        Return GeometryShortID(SourceFilename)
    End Function

    Private Sub EditorSettings_AutoUpdateAll(sender As Object, e As EventArgs)
        ' Passes the opposite of the current update-all setting.
        AutoUpdateAll(Not EditorSettings.GetUpdateAll())
    End Sub

    Private Sub EditorSettings_EvaluateGeometry(sender As Object, e As EventArgs)
        ValidateGeometry(True)
    End Sub

    Private Sub SaveAs_Clicked(o As Object, ev As System.EventArgs)
        ' Gathers the short IDs of all geometries found; the HashSet merges duplicates before the
        ' set is passed to SaveGeometryAs with this file's path.
        Dim geometries = FindAllGeometries()
        Dim oldGeomIDs As New HashSet(Of String)
        For Each g In geometries
            oldGeomIDs.Add(g.GeometryShortID())
        Next
        SharedData.SaveGeometryAs(Me.SourceFilename, oldGeomIDs)
    End Sub

    Private Sub DeleteGeometry_Click(o As Object, ev As System.EventArgs)
        Dim myID = GeometryShortID()
        ' The layer is removed and the map redrawn only when the prompt returns True; the ?. skips
        ' the tree redraw when no RasMapper instance is set.
        If SharedData.DeleteGeometryPrompt(myID, Me.SourceFilename) Then
            RemoveLayer()
            SharedData.RASMapperReplot(Nothing)
            SharedData.RasMapper?.RedrawAllTreeNodes()

        End If
    End Sub

    Private Sub CompleteForComputations_Click(ob As Object, ev As EventArgs)
        CompleteForComputations(Nothing)
    End Sub

    Private Sub mnuOpenFolderInWindowsExplorer_Click(ob As Object, ev As EventArgs)
        mnuOpenFolderInWindowsExplorer()
    End Sub

    Private Sub GeometrySaveDebug_Click(ob As Object, ev As EventArgs)
        ' The message holds the command name and this file's path, separated by a carriage return.
        SharedData.SendMessageVB6("SaveGeometryDebug" & vbCr & SourceFilename)
    End Sub

    Private Sub mnuCreateXSTerrainChannelAndOverbank_Click(ob As Object, ev As EventArgs)
        mnuCreateXSTerrainChannelAndOverbank()
    End Sub

    Private Sub mnuCreateXSTerrainChannelOnly_Click(ob As Object, ev As EventArgs)
        mnuCreateXSTerrainChannelOnly()
    End Sub

End Class
