' Relates cross sections to river reaches, bank lines and flow paths through precomputed
' intersection lists, then turns distances along those polylines into bank stations, channel and
' overbank lengths, junction distances and river stations. Each intersection lookup is keyed
' either by the line feature's index (LSIntersections) or by the cross section's index
' (XSIntersections). In every result, the A side is the river, bank or flow-path line and the B
' side is the cross section. Computed values are rounded and written back into the XS, River and
' RiverStationing layers. The whole-geometry batch routines show a wait cursor, report progress
' and replot the map when done. Reach renaming pushes matching names onto cross sections, and two
' menu handlers export derived features to shapefiles.
Imports clipper_library
Imports System.Windows.Forms
Imports System.IO
Imports System.Data.OleDb
Imports System.Runtime.InteropServices.Marshal
Imports Utility.CollectionMethods
Imports System.Data
Imports Utility.Geometry
Imports Utility.ArrayUtils
Imports Utility.DataTableUtils
Imports System.Linq
Imports System.Runtime.InteropServices
Imports Utility.MathUtilities

Partial Public Class RASGeometry
    Inherits Layer

    ''' <summary>
    ''' Walks each river's reaches from downstream to upstream. Each cross section is named with its
    ''' station: the summed lengths of the reaches already passed plus its distance from the end of
    ''' its own reach polyline. For example, if the downstream reach is 1000 long and a cross
    ''' section sits 300 from the end of the next reach, its station is 1300, before the conversion
    ''' factor is applied.
    ''' </summary>
    Public Sub RenameCrossSections_OLD_NOT_USED()
        Dim rMap As Mapping.RiverMap = CreateRiverMap(True)

        ' Distances are multiplied by this factor before rounding, so station names are in the
        ' converted unit, not map units.
        Dim conversionFactor As Double = SharedData.RSConversionFactor()

        For Each river As Mapping.RiverMap.River In rMap.Rivers
            Dim sortedReaches As List(Of Mapping.RiverMap.Reach) = river.GetReachesDownstreamToUpstream()

            ' Reset for each river, so stationing restarts at zero on every river.
            Dim riverCumDistance As Double = 0.0

            For Each rch As Mapping.RiverMap.Reach In sortedReaches

                Dim rchPl As Polyline = _River.GetPolyline(rch.ID)
                Dim rchLength As Double = rchPl.Length

                Dim xsPoPs As List(Of PolylineIntersection) = RiverXSIntersections(rch.ID)

                ' Created inside the reach loop, so duplicate names are only detected within one
                ' reach.
                Dim stations As New HashSet(Of String)

                For Each pli As PolylineIntersection In xsPoPs

                    Dim rchIndex As Integer = pli.BPolylineIndex
                    Dim rchXSPoP As PointOnPolyline = pli.APointOnPolyline

                    ' Measured back from the polyline's end. On a 1000-long reach, a crossing 250
                    ' along from the start gives 750.
                    Dim measureFromRchEnd As Double = rchLength - rchPl.DistanceAlong(rchXSPoP)

                    Dim station As Double = riverCumDistance + measureFromRchEnd

                    ' Math.Round followed by ToString, so trailing zeros are dropped. With 2
                    ' places, 1234.5678 becomes "1234.57".
                    Dim sStation As String = Math.Round(station * conversionFactor, SharedData.RiverStationDecimalPlaces).ToString()

                    'Stations can be duplicated, we need to check that if this station already exists and if so, increase the precision
                    If stations.Contains(sStation) Then
                        ' Tries six precisions, from the base setting up to five more places, and
                        ' stops at the first name not yet used. For example, 1234.571 and 1234.574
                        ' collide at 2 places, so the second one becomes "1234.574".
                        For stationDecimalPlaces As Integer = SharedData.RiverStationDecimalPlaces To SharedData.RiverStationDecimalPlaces + 5

                            sStation = Math.Round(station * conversionFactor, stationDecimalPlaces).ToString()


                            If Not stations.Contains(sStation) Then Exit For

                        Next

                        ' If every precision still collides, this cross section keeps its current
                        ' name and is not added to the set.
                        If stations.Contains(sStation) Then
                            Continue For
                        End If
                    End If

                    stations.Add(sStation)

                    ' The B index of a river intersection is the cross section's feature index.
                    _XS.SetRiverStationName(rchIndex, sStation)

                Next

                ' Added only after all of this reach's cross sections are named, so upstream
                ' reaches are offset by the full length of every reach below them.
                riverCumDistance += rchLength

            Next

        Next

        SharedData.RasMapper.PlotLayers()
    End Sub

    ''' <summary>
    ''' Calls regenerate that suppresses feature layer events.
    ''' </summary>
    Public Sub RegenerateMeshPointsSuppressEvents(Optional ByVal activeBlines As IList(Of Integer) = Nothing, Optional ByVal activeRegions As IList(Of Integer) = Nothing, Optional ByVal activePerims As IList(Of Integer) = Nothing, Optional ByVal regeneratePerims As IList(Of Integer) = Nothing)
        ' The null-conditional call makes this a no-op when the mesh point layer has no feature
        ' editor.
        Dim mpe As EditLayers.MeshPointEditor = MeshPoints.FeatureEditor
        mpe?.RegenerateMeshPointsSuppressEvents(activeBlines, activeRegions, activePerims, regeneratePerims)
    End Sub

    ''' <summary>
    ''' Both ByRef outputs are replaced with new objects. Each point is a river/cross-section
    ''' crossing. Each profile entry pairs the distance along the river polyline with that cross
    ''' section's minimum channel elevation, in the order RiverXSIntersections returns them.
    ''' </summary>
    Public Sub GetInvertLine(rivID As Integer, ByRef xsIntersectionPoints As PointMs, ByRef invertLine As Profile)

        Dim channelLine As Polyline = River.GetPolyline(rivID)

        Dim xsPoPs As List(Of PolylineIntersection) = RiverXSIntersections(rivID)

        Dim tempXS As RASXS = XS

        invertLine = New Profile("Station", "Elevation")

        xsIntersectionPoints = New PointMs


        For Each pli As PolylineIntersection In xsPoPs
            xsIntersectionPoints.Add(pli.Point)

            Dim xsID As Integer = pli.BPolylineIndex
            ' The B index of the intersection is the cross section id used for the elevation
            ' lookup.
            Dim invert As Single = tempXS.GetMinChannelElevation(xsID)
            Dim dAlong As Double = channelLine.DistanceAlong(pli.APointOnPolyline)
            invertLine.Add(dAlong, invert)
        Next


    End Sub


    ''' <summary>
    ''' Returns the crossing points in the same order as the stored intersection list for this
    ''' reach.
    ''' </summary>
    Public Function GetRiverXSIntersectionPoints(rivIndex As Integer) As PointMs


        Dim points As New PointMs
        points.AddRange(RiverXSIntersections(rivIndex).Select(Function(pli) pli.Point).ToList)

        Return points


    End Function

    ''' <summary>
    ''' Distances are compared along the channel, not in a straight line. Returns the feature index
    ''' of the cross section whose river crossing is closest to rivPoP, or -1 when the reach has no
    ''' crossings or an invalid polyline.
    ''' </summary>
    Public Function FindNearestCrossSection(ByVal rivIndex As Integer, rivPoP As PointOnPolyline) As Integer

        Dim xsIntersections As List(Of PolylineIntersection) = RiverXSIntersections(rivIndex)

        If xsIntersections.IsNullOrEmpty() Then
            Return -1
        End If

        Dim pl As Polyline = River.GetPolyline(rivIndex)

        If Not Polyline.IsValidPolyline(pl) Then
            Return -1
        End If

        Dim constantDA As Single = pl.DistanceAlong(rivPoP)

        ' Sorted by segment then fraction, which is polyline order. The loop below pairs
        ' xsDistanceAlongs(i) with sortedIntersections(i), so both must come from this one ordered
        ' list.
        Dim sortedIntersections As List(Of PolylineIntersection) =
            xsIntersections _
                .OrderBy(Function(i) i.APointOnPolyline.SegmentIndex) _
                .ThenBy(Function(i) i.APointOnPolyline.Fraction) _
                .ToList()

        Dim xsDistanceAlongs As Single() =
            pl.DistancesAlongSorted(
            sortedIntersections.Select(Function(pli) pli.APointOnPolyline).ToList)


        Dim minDiff As Double = Double.MaxValue
        Dim indexOfMinDiff As Integer = -1

        For i As Integer = 0 To xsDistanceAlongs.Count - 1

            ' Example: with rivPoP at 500 and crossings at 420 and 610, the diffs are 80 and 110,
            ' so the first cross section wins. Because the test is strict, a tie keeps the earlier
            ' crossing.
            Dim diff As Single = Math.Abs(xsDistanceAlongs(i) - constantDA)

            If diff < minDiff Then

                minDiff = diff

                indexOfMinDiff = sortedIntersections(i).BPolylineIndex

            End If

        Next

        Return indexOfMinDiff

    End Function

    ''' <summary>
    ''' Writes one point per river/cross-section crossing, so a cross section that crosses two
    ''' reaches gives two points. Each point carries the cross section's river, reach and station
    ''' names. Nothing happens if the file dialog returns no name.
    ''' </summary>
    Private Sub mnuCreateXSRiverIntersections(ByVal sender As Object, ByVal e As EventArgs)

        Dim filename As String = GetExportFilename("XS-River Intersections Shapefile Name", "Shapefile (*.shp)|*.shp")

        If Not String.IsNullOrEmpty(filename) Then

            Dim pointLayer As New PointFeatureLayer("XS-River Intersections")
            pointLayer.AddAttributeColumn(sRiver, GetType(String))
            pointLayer.AddAttributeColumn(sReach, GetType(String))
            pointLayer.AddAttributeColumn(sRiverStation, GetType(String))

            ' Every river feature is scanned, and each reach's crossings come from the stored
            ' intersection list.
            For iRiv As Integer = 0 To River.FeatureCount - 1

                Dim xSPoPs As List(Of PolylineIntersection) = RiverXSIntersections(iRiv)

                For ipli As Integer = 0 To xSPoPs.Count - 1

                    Dim pli As PolylineIntersection = xSPoPs(ipli)
                    Dim iXS As Integer = pli.BPolylineIndex

                    Dim pt As Point = New Point(pli.Point)
                    Dim row As DataRow = pointLayer.AddFeature(pt)
                    row(sRiver) = XS.GetRiverName(iXS)
                    row(sReach) = XS.GetReachName(iXS)
                    row(sRiverStation) = XS.GetRiverStationName(iXS)

                Next

            Next

            ' The layer is saved to the chosen shapefile before it is added to the map tree.
            pointLayer.SourceFilename = filename
            pointLayer.Save()
            pointLayer.ChangeSymbology(New PointSymbol(PointSymbolType.Circle, 5, Color.Black, Color.Cyan))

            SharedData.RasMapper.MapLayersGroup.Nodes.Add(pointLayer)
        End If



    End Sub
    ''' <summary>
    ''' Thin accessors over the stored intersection sets. The LS lookups take the line feature
    ''' index, and the XS lookups take the cross-section index.
    ''' </summary>
    Public Function RiverXSIntersections(reachID As Integer) As List(Of PolylineIntersection)
        Return _XSsIntersectsRivers.LSIntersections(reachID)
    End Function

    Public Function XSIntersectRiver(xsid As Integer) As List(Of PolylineIntersection)
        Return _XSsIntersectsRivers.XSIntersections(xsid)
    End Function

    Public Function XSIntersectBanks(xsid As Integer) As List(Of PolylineIntersection)
        Return _XSsIntersectsBanks.XSIntersections(xsid)
    End Function

    Public Function BanklinesIntersectXS(bl As Integer) As List(Of PolylineIntersection)
        Return _XSsIntersectsBanks.LSIntersections(bl)
    End Function

    Public Function XSIntersectEdges(xsid As Integer) As List(Of PolylineIntersection)
        Return _XSsIntersectsEdges.XSIntersections(xsid)
    End Function

    Public Function XSIntersectFlowPaths(xsid As Integer) As List(Of PolylineIntersection)
        Return _XSsIntersectsFlowPaths.XSIntersections(xsid)
    End Function

    Public Function FlowPathsIntersectXS(fpl As Integer) As List(Of PolylineIntersection)
        Return _XSsIntersectsFlowPaths.LSIntersections(fpl)
    End Function


    ''' <summary>
    ''' Recomputes bank stations for every cross section under a wait cursor, then redraws the map
    ''' once at the end.
    ''' </summary>
    Public Sub EnforceBanklinesOnCrossSections()

        Using New WaitCursor(SharedData.RasMapper)

            SharedData.ReportMessage("Computing Bank Stations...")

            For xsid As Integer = 0 To XS.FeatureCount - 1

                EnforceBanklinesOnCrossSection(xsid)

            Next


            SharedData.ReportMessage("Computing Bank Stations... done", True)

        End Using


        SharedData.RasMapper.PlotLayers()
    End Sub
    ''' <summary>
    ''' Unlike the parameterless overload, this shows no cursor or progress and does not replot.
    ''' Callers must redraw themselves.
    ''' </summary>
    Public Sub EnforceBanklinesOnCrossSections(xsids As IList(Of Integer))

        For Each xsid As Integer In xsids

            EnforceBanklinesOnCrossSection(xsid)

        Next


    End Sub


    ''' <summary>
    ''' Acts only when the cross section crosses exactly two bank lines; otherwise its bank stations
    ''' stay as they were. Each crossing's distance along the cross section is rounded, and the
    ''' smaller is passed first. Example with 2 places: crossings at 312.456 and 87.2 give
    ''' SetBankStations(87.2, 312.46).
    ''' </summary>
    Public Sub EnforceBanklinesOnCrossSection(xsid As Integer)


        Dim xsBankPoPs As List(Of PolylineIntersection) = XSIntersectBanks(xsid)

        If xsBankPoPs.Count = 2 Then

            Dim xsPl As Polyline = XS.GetPolyline(xsid)

            Dim pli1 As PolylineIntersection = xsBankPoPs(0)
            Dim pli2 As PolylineIntersection = xsBankPoPs(1)

            Dim popBank1 As PointOnPolyline = pli1.BPointOnPolyline
            Dim popBank2 As PointOnPolyline = pli2.BPointOnPolyline

            Dim bankDist1 As Double = Math.Round(xsPl.DistanceAlong(popBank1), SharedData.HorizontalDecimalPlaces)
            Dim bankDist2 As Double = Math.Round(xsPl.DistanceAlong(popBank2), SharedData.HorizontalDecimalPlaces)

            If bankDist1 < bankDist2 Then
                XS.SetBankStations(xsid, bankDist1, bankDist2)
            Else

                XS.SetBankStations(xsid, bankDist2, bankDist1)
            End If


        End If
    End Sub


    ''' <summary>
    ''' rivMap is ByRef, so a map built here is handed back for reuse on later calls. A null or
    ''' empty id list returns before any map is built.
    ''' </summary>
    Public Sub ComputeReachLengthsForXSs(xsids As IList(Of Integer), Optional ByRef rivMap As Mapping.RiverMap = Nothing)

        If xsids.IsNullOrEmpty Then
            Return
        End If

        If rivMap Is Nothing Then
            rivMap = CreateRiverMap()
        End If

        Dim xs As Mapping.RiverMap.CrossSection = Nothing

        For Each xsid In xsids

            ' The result may be Nothing; ComputeReachLengthOnXS returns immediately in that case.
            xs = rivMap.GetCrossSection(xsid)

            ComputeReachLengthOnXS(xs)

        Next

    End Sub


    Public Sub ComputeReachLengthOnXS(cs As Mapping.RiverMap.CrossSection)

        If cs Is Nothing Then Return

        Dim downstreamCS As Mapping.RiverMap.CrossSection = cs.DownstreamCrossSection

        ' A cross section with no downstream neighbour gets NaN for the channel length and both
        ' overbank lengths.
        If downstreamCS Is Nothing Then
            _XS.SetChannelLength(cs.ID, Single.NaN)
            _XS.SetLeftOverbankLength(cs.ID, Single.NaN)
            _XS.SetRightOverbankLength(cs.ID, Single.NaN)
            Return
        End If

        ComputeReachLengthOnXS(cs.ID, downstreamCS.ID)

    End Sub

    ''' <summary>
    ''' An out-of-range xsid is ignored. An out-of-range downstream id sets all three lengths to
    ''' NaN.
    ''' </summary>
    Public Sub ComputeReachLengthOnXS(xsid As Integer, dsXSID As Integer)

        If xsid < 0 OrElse xsid > XS.FeatureCount - 1 Then Return

        If dsXSID < 0 OrElse dsXSID > XS.FeatureCount - 1 Then
            _XS.SetChannelLength(xsid, Single.NaN)
            _XS.SetLeftOverbankLength(xsid, Single.NaN)
            _XS.SetRightOverbankLength(xsid, Single.NaN)
            Return
        End If

        'XS Lengths are now computed as the linear distance between XSs on the downstream XS's intersecting FlowPath

        Dim xsFPLIntersections As List(Of PolylineIntersection) = XSIntersectFlowPaths(xsid)
        Dim xsRivIntersections As List(Of PolylineIntersection) = XSIntersectRiver(xsid)

        Dim dsXSFPLIntersections As List(Of PolylineIntersection) = XSIntersectFlowPaths(dsXSID)
        Dim dsXSRivIntersections As List(Of PolylineIntersection) = XSIntersectRiver(dsXSID)


        ' Channel length is set only when each cross section crosses exactly one river polyline
        ' and both cross the same one. Otherwise the method returns and leaves earlier values
        ' untouched.
        If xsRivIntersections.Count <> 1 OrElse dsXSRivIntersections.Count <> 1 Then Exit Sub
        Dim pi As PolylineIntersection = xsRivIntersections(0)
        Dim dsPI As PolylineIntersection = dsXSRivIntersections(0)

        If pi.APolylineIndex <> dsPI.APolylineIndex Then Exit Sub

        Dim pl As Polyline = _River.GetPolyline(pi.APolylineIndex)

        Dim dAlong As Double = pl.DistanceAlong(pi.APointOnPolyline)
        Dim dsDAlong As Double = pl.DistanceAlong(dsPI.APointOnPolyline)

        ' Example: crossings at 1200 and 850 along the reach give a channel length of 350, then
        ' rounding to the horizontal decimal places.
        Dim delta As Double = CSng(Math.Abs(dsDAlong - dAlong))

        delta = Math.Round(delta, SharedData.HorizontalDecimalPlaces)

        _XS.SetChannelLength(xsid, delta)


        ' Overbank lengths need exactly two flow-path crossings on each cross section. A count of
        ' one or more than two leaves them unchanged. A count of zero on either one copies the
        ' channel length to both overbanks.
        If xsFPLIntersections.Count > 2 Then Exit Sub
        If dsXSFPLIntersections.Count > 2 Then Exit Sub
        If xsFPLIntersections.Count = 1 Then Exit Sub
        If dsXSFPLIntersections.Count = 1 Then Exit Sub

        If xsFPLIntersections.Count = 0 OrElse dsXSFPLIntersections.Count = 0 Then
            _XS.SetLeftOverbankLength(xsid, delta)
            _XS.SetRightOverbankLength(xsid, delta)
            Exit Sub
        End If

        ' On both cross sections, the first flow-path crossing is taken as left and the second as
        ' right.
        Dim xsLFPLi As PolylineIntersection = xsFPLIntersections(0)
        Dim xsRFPLi As PolylineIntersection = xsFPLIntersections(1)
        Dim dsXSLFPLi As PolylineIntersection = dsXSFPLIntersections(0)
        Dim dsXSRFPLi As PolylineIntersection = dsXSFPLIntersections(1)

        ' When both left crossings lie on the same flow path, the length is the distance between
        ' them along that path. Otherwise the channel length is used, but only when it is
        ' positive.
        If xsLFPLi.APolylineIndex = dsXSLFPLi.APolylineIndex Then

            Dim lPl As Polyline = FlowPathLines.GetPolyline(xsLFPLi.APolylineIndex)

            Dim lDAlong As Double = lPl.DistanceAlong(xsLFPLi.APointOnPolyline)
            Dim dsLDAlong As Double = lPl.DistanceAlong(dsXSLFPLi.APointOnPolyline)

            Dim lDelta As Double = Math.Abs(dsLDAlong - lDAlong)

            lDelta = Math.Round(lDelta, SharedData.HorizontalDecimalPlaces)

            _XS.SetLeftOverbankLength(xsid, lDelta)

        ElseIf delta > 0 Then

            _XS.SetLeftOverbankLength(xsid, delta)

        End If

        ' Same rule for the right overbank, using the second crossing on each cross section.
        If xsRFPLi.APolylineIndex = dsXSRFPLi.APolylineIndex Then

            Dim lPl As Polyline = FlowPathLines.GetPolyline(xsRFPLi.APolylineIndex)

            Dim lDAlong As Double = lPl.DistanceAlong(xsRFPLi.APointOnPolyline)
            Dim dsLDAlong As Double = lPl.DistanceAlong(dsXSRFPLi.APointOnPolyline)

            Dim lDelta As Double = Math.Abs(dsLDAlong - lDAlong)

            lDelta = Math.Round(lDelta, SharedData.HorizontalDecimalPlaces)

            _XS.SetRightOverbankLength(xsid, lDelta)

        ElseIf delta > 0 Then

            _XS.SetRightOverbankLength(xsid, delta)

        End If

    End Sub

    ''' <summary>
    ''' Needs exactly one river crossing on each cross section, on the same reach. Stores the
    ''' distance from the polyline start to the upstream cross section, and from the downstream
    ''' cross section to the polyline end. Example: on a 5000-long reach with crossings at 150 and
    ''' 4800, the values are 150 and 200.
    ''' </summary>
    Public Sub ComputeJunctionDistanceOnReach(ByVal usXSID As Integer, ByVal dsXSID As Integer)

        If usXSID < 0 OrElse dsXSID < 0 OrElse usXSID > XS.FeatureCount - 1 OrElse dsXSID > XS.FeatureCount - 1 Then Exit Sub

        Dim usXSRivIntersections As List(Of PolylineIntersection) = XSIntersectRiver(usXSID)
        Dim dsXSRivIntersections As List(Of PolylineIntersection) = XSIntersectRiver(dsXSID)


        If usXSRivIntersections.Count <> 1 OrElse dsXSRivIntersections.Count <> 1 Then Exit Sub
        Dim pi As PolylineIntersection = usXSRivIntersections(0)
        Dim dsPI As PolylineIntersection = dsXSRivIntersections(0)

        If pi.APolylineIndex <> dsPI.APolylineIndex Then Exit Sub

        Dim riverPl As Polyline = _River.GetPolyline(pi.APolylineIndex)


        Dim usDistance As Double = riverPl.DistanceAlong(pi.APointOnPolyline)
        Dim dsDistance As Double = riverPl.Length - riverPl.DistanceAlong(dsPI.APointOnPolyline)

        River.SetUpstreamXSDistance(pi.APolylineIndex, usDistance)
        River.SetDownstreamXSDistance(pi.APolylineIndex, dsDistance)

    End Sub
    ''' <summary>
    ''' For each reach, consecutive cross sections are paired in the order rch.CrossSections holds
    ''' them, and the later one is used as downstream. The first and last cross sections then set
    ''' the reach's junction distances.
    ''' </summary>
    Public Sub ComputeAllJunctionLengths(Optional ByVal rivMap As Mapping.RiverMap = Nothing)

        Using New WaitCursor(SharedData.RasMapper)

            SharedData.ReportMessage("Computing Reach Lengths...")

            If rivMap Is Nothing Then
                rivMap = CreateRiverMap()
            End If

            For Each riv As Mapping.RiverMap.River In rivMap.Rivers
                For Each rch As Mapping.RiverMap.Reach In riv.Reaches

                    ' With n cross sections there are n-1 pairs, so a reach with zero or one has
                    ' no pairs.
                    For ixs As Integer = 0 To rch.CrossSections.Count - 2
                        Dim id1 As Integer = rch.CrossSections(ixs).ID
                        Dim id2 As Integer = rch.CrossSections(ixs + 1).ID

                        ComputeReachLengthOnXS(id1, id2)

                    Next

                    If rch.CrossSections.Count > 0 Then

                        ' With a single cross section, the same id is passed as both upstream and
                        ' downstream.
                        ComputeJunctionDistanceOnReach(rch.CrossSections.First.ID, rch.CrossSections.Last.ID)

                    End If

                Next


            Next

            SharedData.ReportMessage("Computing Reach Lengths... done", True)

        End Using

        SharedData.RasMapper.PlotLayers()

    End Sub

    ''' <summary>
    ''' Names are compared case-insensitively in the current culture. With pushing on, every reach
    ''' and cross section on the old river is moved to the new river name, and the reach name
    ''' changes only where it also matched. With pushing off, only this reach and the cross sections
    ''' matching both old names are renamed.
    ''' </summary>
    Public Sub RenameRiverReach(ByVal rivFID As Integer, ByVal newRivName As String, ByVal newReachName As String, ByVal pushRiverNameChangeToOtherReaches As Boolean)

        ' Read before any setter runs, so every comparison uses the old names.
        Dim origRiverName As String = River.GetRiverName(rivFID)
        Dim origReachName As String = River.GetReachName(rivFID)

        Dim comparer As Func(Of String, String, Boolean) = Function(s1 As String, s2 As String) String.Equals(s1, s2, StringComparison.CurrentCultureIgnoreCase)

        If pushRiverNameChangeToOtherReaches Then

            For ireach As Integer = 0 To River.FeatureCount - 1

                Dim rivName As String = River.GetRiverName(ireach)
                Dim reachName As String = River.GetReachName(ireach)

                If comparer(rivName, origRiverName) Then

                    River.SetRiverName(ireach, newRivName)

                    If comparer(reachName, origReachName) Then
                        River.SetReachName(ireach, newReachName)
                    End If

                End If

            Next

            For ixs As Integer = 0 To XS.FeatureCount - 1

                Dim rivName As String = XS.GetRiverName(ixs)
                Dim reachName As String = XS.GetReachName(ixs)

                If comparer(rivName, origRiverName) Then

                    XS.SetRiverName(ixs, newRivName)

                    If comparer(reachName, origReachName) Then
                        XS.SetReachName(ixs, newReachName)
                    End If

                End If

            Next

        Else

            River.SetRiverName(rivFID, newRivName)
            River.SetReachName(rivFID, newReachName)

            For ixs As Integer = 0 To XS.FeatureCount - 1

                Dim rivName As String = XS.GetRiverName(ixs)
                Dim reachName As String = XS.GetReachName(ixs)

                If comparer(rivName, origRiverName) AndAlso comparer(reachName, origReachName) Then

                    XS.SetRiverName(ixs, newRivName)
                    XS.SetReachName(ixs, newReachName)

                End If

            Next

        End If

    End Sub

    ''' <summary>
    ''' Re-associates every river stationing point in turn.
    ''' </summary>
    Public Sub UpdateRiverStationingAssociations()

        For ifeat As Integer = 0 To RiverStationing.FeatureCount - 1

            UpdateRiverStationingAssociations(ifeat)

        Next
    End Sub
    ''' <summary>
    ''' Snaps the point to the nearest valid river polyline. The tolerance is 30 in SI units and 100
    ''' otherwise. Example in SI: if the nearest river is 45 away, the point's river, reach and
    ''' station are cleared to empty names and 0.
    ''' </summary>
    Public Sub UpdateRiverStationingAssociations(rsFid As Integer)

        Dim maxDist As Single = 0
        If SharedData.Units = SharedData.EnumUnits.SIUnits Then
            maxDist = 30
        Else
            maxDist = 100
        End If
        Dim rsPM As PointM = RiverStationing.Point(rsFid).PointM


        Dim iRiv As Integer = -1
        Dim dist As Double = Double.MaxValue
        Dim nearestPoP As PointOnPolyline = Nothing
        For riverIndex As Integer = 0 To River.FeatureCount - 1
            Dim pl As Polyline = River.GetPolyline(riverIndex)
            If pl.IsValid Then
                Dim dChng As Double = 0
                Dim pop As PointOnPolyline = pl.NearestPointOnPolyline(rsPM, dChng)
                If dChng < dist Then
                    dist = dChng
                    iRiv = riverIndex
                    nearestPoP = pop
                End If
            End If
        Next

        ' A distance exactly equal to the tolerance still counts as a match.
        If iRiv = -1 OrElse dist > maxDist Then
            RiverStationing.SetRiver(rsFid, "", "", 0)
        Else

            Dim pl As Polyline = River.GetPolyline(iRiv)
            Dim rivName As String = River.GetRiverName(iRiv)
            Dim reachName As String = River.GetReachName(iRiv)
            ' The station is the raw distance from the polyline's start, with no unit conversion.
            Dim rs As Double = pl.DistanceAlong(nearestPoP)
            RiverStationing.SetRiver(rsFid, rivName, reachName, rs)
        End If

    End Sub

    ''' <summary>
    ''' Builds the vegetation region layer, saves it to the chosen shapefile, adds it to the map,
    ''' then copies the same features into the geometry's HDF5 file.
    ''' </summary>
    Private Sub mnuCreateXSVegetationRegions(ByVal sender As Object, ByVal e As EventArgs)

        Dim filename As String = GetExportFilename("XS Vegetation Regions Shapefile Name", "Shapefile (*.shp)|*.shp")

        If Not String.IsNullOrEmpty(filename) Then

            Dim layer As FeatureLayer = CreateXSVegetationRegions()

            layer.Name = Path.GetFileNameWithoutExtension(filename)
            layer.ChangeSymbology(New PointSymbol(PointSymbolType.Circle, 5, Color.Black, Color.Cyan))
            layer.SourceFilename = filename
            layer.Save()
            SharedData.RasMapper.MapLayersGroup.Nodes.Add(layer)

            WriteXSVegetationRegionsData(layer)

        End If

    End Sub

    Private Sub WriteXSVegetationRegionsData(layer As FeatureLayer)
        Using writer As New H5Assist.H5Writer(SourceFilename, True, False)
            Dim xsVegPrefix As String = "Geometry/Cross Sections/Vegetation Regions"
            ' The group is deleted and recreated, so a rerun replaces earlier region data instead
            ' of merging with it.
            If writer.ExistsAsGroup(xsVegPrefix) Then
                writer.Delete(xsVegPrefix)
            End If
            writer.CreateGroup(xsVegPrefix)

            ' Polygons, the XSID column and the left and right station columns are written as
            ' separate datasets under the same group.
            HDF5Storage.WritePolygonFeatures(layer, writer, xsVegPrefix + "/Regions")
            HDF5Storage.WriteColumns(layer, writer, xsVegPrefix + "/XSID", {"XSID"})
            HDF5Storage.WriteColumns(layer, writer, xsVegPrefix + "/Station Ranges",
                                     {"Left Sta",
                                      "Right Sta"})

        End Using
    End Sub


End Class
