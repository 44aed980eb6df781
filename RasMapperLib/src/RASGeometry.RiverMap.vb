' Builds a RiverMap summary of the geometry (storage areas, 2D flow meshes, junctions, river
' reaches, banklines, cross sections, flow path lines and river stationing points) and attaches
' validation errors to each entry. The work runs in stages. Connection nodes are registered first
' so reaches can be linked to them by name. Each river then gets connectivity checks and,
' optionally, combined polylines, stationing and cached segment lengths. Cross sections are then
' attached to reaches and their stations are computed from those cached values. Later passes sort
' the cross sections and check reach lengths, station order, duplicate user stations and bankline
' crossings. Any exception clears Valid and stores the message, but the partly built map is still
' returned.
Option Strict On

Imports System.IO.MemoryMappedFiles
Imports System.Runtime.InteropServices

Imports RasMapperLib.HECWCFServices
Imports Geospatial.GDALAssist
Imports RasMapperLib.Mapping

Partial Public Class RASGeometry : Inherits Layer



    ''' <summary>
    ''' The map is returned even when building fails, so callers must check Valid. When
    ''' loadSpatialIntersectionData is False, several steps are skipped: duplicate-point checks,
    ''' combined river polylines, user stationing, cached segment lengths, all intersection checks
    ''' for cross sections, and the bankline/flow path check. HasSpatialData records which mode was
    ''' used.
    ''' </summary>
    Public Function CreateRiverMap(Optional loadSpatialIntersectionData As Boolean = True) As RiverMap
        Dim w As New Stopwatch
        w.Start()
        Dim m As New RiverMap
        m.HasSpatialData = loadSpatialIntersectionData
        ' Valid is cleared only in the Catch block. Errors added to individual entries never
        ' change it.
        m.Valid = True

        Try
            'StorageAreas
            For i = 0 To _StorageArea.FeatureCount - 1
                ' ID is the feature index in the storage area layer. Later code uses it to fetch
                ' that feature's polygon again.
                Dim SA As New RiverMap.StorageArea
                SA.ID = i
                SA.Name = _StorageArea.GetFeatureName(i)
                m.StorageAreas.Add(SA)

                ' Each storage area also becomes a D2Connection with the same name so reaches can
                ' attach to it by name. Meshes are added to the same list after storage areas. If
                ' a storage area and a mesh share a name, FirstOrDefault lookups always resolve to
                ' the storage area.
                Dim C As New RiverMap.D2Connection
                C.Name = SA.Name
                C.ID = SA.ID
                m.D2Connections.Add(C)

                ' Polygon validity is checked in both modes. The duplicate-point check below runs
                ' only when spatial data is requested.
                Dim poly = StorageArea.Polygon(SA.ID)
                If poly.IsValid = False Then
                    SA.AddError("Invalid polygon.")
                End If

                If loadSpatialIntersectionData Then
                    If poly.HasConsecutiveIdenticalPoints() Then
                        SA.AddError("Polygon has duplicate points - consider filtering.")
                    End If
                End If

            Next

            For i As Integer = 0 To _D2FlowArea.FeatureCount - 1
                Dim Mesh As New RiverMap.Mesh
                Mesh.Name = _D2FlowArea.GetFeatureName(i)
                Mesh.ID = i


                Dim d2Flow As MeshFV2D = _D2FlowArea.Meshes()(i)
                ' A missing mesh is replaced by NullMesh so the count and size properties below
                ' can be read without a null check.
                If d2Flow Is Nothing Then d2Flow = MeshFV2D.NullMesh
                Mesh.CellCount = d2Flow.CellCount
                Mesh.NonVirtualCellCount = d2Flow.NonVirtualCellCount
                Mesh.FaceCount = d2Flow.FaceCount
                Mesh.FacePointCount = d2Flow.FacePointCount
                Mesh.CellAverageSize = d2Flow.CellAverageSize

                ' An incomplete mesh stores its own status message as the error text.
                If d2Flow.IsComplete() = False Then
                    Mesh.AddError(d2Flow.StatusMessage)
                End If

                m.Meshes.Add(Mesh)

                ' Connection IDs are per-layer indices, so a mesh and a storage area can hold the
                ' same ID. Reaches are matched to connections by Name only.
                Dim C As New RiverMap.D2Connection
                C.Name = Mesh.Name
                C.ID = Mesh.ID
                m.D2Connections.Add(C)

                ' The perimeter polygon is fetched with the same index as the flow area, which
                ' relies on both layers keeping the same feature order.
                With MeshPerimeters.Polygon(i)
                    If .IsValid = False Then
                        Mesh.AddError("Invalid perimeter polygon.")

                    End If
                    If loadSpatialIntersectionData Then
                        If .HasConsecutiveIdenticalPoints Then
                            Mesh.AddError("Polygon has duplicate points - consider filtering.")
                        End If
                    End If
                End With


            Next

            For i As Integer = 0 To _Junctions.FeatureCount - 1
                Dim Junction As New RiverMap.Junction
                Junction.Name = _Junctions.GetFeatureName(i)
                Junction.ID = i

                ' A name is compared only against junctions already added. For names A, B, A, only
                ' the third junction gets the error, and later name lookups bind reaches to the
                ' first A.
                If m.Junctions.Where(Function(j) j.Name = Junction.Name).Count > 0 Then
                    Junction.AddError("Identical Junction name.")
                End If

                m.Junctions.Add(Junction)
            Next

            ' A feature with an empty river or reach name is skipped entirely and never appears in
            ' the map.
            For i As Integer = 0 To _River.FeatureCount - 1
                Dim RiverName = _River.GetRiverName(i)
                Dim ReachName = _River.GetReachName(i)
                If String.IsNullOrEmpty(RiverName) Then Continue For
                If String.IsNullOrEmpty(ReachName) Then Continue For

                ' Rivers are created the first time one of their reaches is seen, so reaches are
                ' grouped under one River object per distinct name.
                Dim m_River = m.Rivers.FirstOrDefault(Function(ref) ref.Name = RiverName)
                If m_River Is Nothing Then
                    m_River = New RiverMap.River
                    m_River.Name = RiverName
                    m.Rivers.Add(m_River)
                End If

                Dim PL = River.GetPolyline(i)
                Dim reach As New RiverMap.Reach
                reach.River = m_River
                ' ID is the river layer feature index. It is used later to fetch the reach
                ' polyline again and to compare against the polyline index from cross-section
                ' intersections.
                reach.ID = i
                reach.Length = PL.Length()
                reach.SegmentCount = PL.SegmentCount
                reach.Name = ReachName
                ' The check runs before the reach is added, so the first reach of a duplicated
                ' name stays clean and each later one is flagged.
                If m_River.Reaches.FirstOrDefault(Function(rch) rch.Name = reach.Name) IsNot Nothing Then
                    reach.AddError("Multiple identical Reaches on this River.")
                End If
                If Not PL.IsValid Then
                    reach.AddError("Invalid polyline")
                End If

                If loadSpatialIntersectionData Then
                    If PL.HasConsecutiveIdenticalPoints Then
                        reach.AddError("Polyline has duplicate points - consider filtering.")
                    End If
                End If

                m_River.Reaches.Add(reach)


                'Set Upstream node
                Dim up_name As String = River.GetUpstreamName(i)
                ' A reach whose upstream end is a junction flows out of it, so the reach joins
                ' that junction's DSReaches. The branches are tried in this order: junction, then
                ' 2D area or storage area, then external. Any other kind falls through to
                ' MissingConnection.
                If _River.UpstreamIsJunction(i) Then
                    Dim Junction = m.Junctions.FirstOrDefault(Function(j) j.Name = up_name)
                    If Junction Is Nothing Then
                        reach.AddError("Missing upstream Junction " + up_name.InSingleQuotes)
                        ' A MissingConnection placeholder means UpstreamConnection is never
                        ' Nothing once this block finishes, whether or not an error is recorded.
                        reach.UpstreamConnection = New RiverMap.MissingConnection
                    Else
                        reach.UpstreamConnection = Junction
                        Junction.DSReaches.Add(reach)
                    End If
                ElseIf River.UpstreamIs2DArea(i) OrElse River.UpstreamIsStorageArea(i) Then
                    Dim Conx = m.D2Connections.FirstOrDefault(Function(c) c.Name = up_name)
                    If Conx Is Nothing Then
                        reach.AddError("Missing upstream Mesh/SA " + up_name.InSingleQuotes)
                        reach.UpstreamConnection = New RiverMap.MissingConnection
                    Else
                        reach.UpstreamConnection = Conx
                        Conx.DSReaches.Add(reach)
                    End If
                ElseIf River.UpstreamIsExternal(i) Then
                    reach.UpstreamConnection = New RiverMap.ExternalConnection
                Else
                    ' An unrecognised upstream kind gets a MissingConnection without any error
                    ' message.
                    reach.UpstreamConnection = New RiverMap.MissingConnection
                End If

                'Set downstream Node
                Dim dn_name As String = River.GetDownstreamName(i)
                ' This mirrors the upstream logic: a reach ending at a junction or connection is
                ' added to that node's USReaches.
                If River.DownstreamIsJunction(i) Then
                    Dim Junction = m.Junctions.FirstOrDefault(Function(j) j.Name = dn_name)
                    If Junction Is Nothing Then
                        reach.AddError("Missing downstream Junction " + dn_name.InSingleQuotes)
                        reach.DownstreamConnection = New RiverMap.MissingConnection
                    Else
                        reach.DownstreamConnection = Junction
                        Junction.USReaches.Add(reach)
                    End If
                ElseIf River.DownstreamIs2DArea(i) OrElse River.DownstreamIsStorageArea(i) Then
                    Dim Conx = m.D2Connections.FirstOrDefault(Function(c) c.Name = dn_name)
                    If Conx Is Nothing Then
                        reach.AddError("Missing downstream Mesh/SA " + dn_name.InSingleQuotes)
                        reach.DownstreamConnection = New RiverMap.MissingConnection
                    Else
                        reach.DownstreamConnection = Conx
                        Conx.USReaches.Add(reach)
                    End If
                ElseIf River.DownstreamIsExternal(i) Then
                    reach.DownstreamConnection = New RiverMap.ExternalConnection
                Else
                    reach.DownstreamConnection = New RiverMap.MissingConnection
                End If

            Next

            Dim reach_bnds As New List(Of Double())
            For Each mapRiver In m.Rivers
                ' Any reach not returned by this ordering is flagged as disconnected. The count
                ' comparison lets the per-reach Contains scan run only when the counts differ.
                Dim reachesDS_to_US = mapRiver.GetReachesDownstreamToUpstream

                If reachesDS_to_US.Count <> mapRiver.Reaches.Count Then
                    For Each reach In mapRiver.Reaches
                        If reachesDS_to_US.Contains(reach) = False Then
                            reach.AddError("Disconnected from river-line " + mapRiver.Name.InSingleQuotes)
                        End If
                    Next
                End If

                If loadSpatialIntersectionData Then

                    ' The combined polyline is built from m, so every reach and its connections
                    ' must be in place first. The user stationing and cumulative segment lengths
                    ' cached here are read by the cross-section loop when it computes distances
                    ' and river stations.
                    mapRiver.CombinedPolyline = River.GetCombinedRiverPolyline(mapRiver.Name, m)
                    mapRiver.UserStationing = UserStationingComputer.LoadRiverStationing(Me, mapRiver.Name, Nothing, m)
                    mapRiver.CumulativeSegLengths = mapRiver.CombinedPolyline.CumulativeSegmentLengths()

                    For Each reach In mapRiver.Reaches
                        ' Caching per-reach cumulative lengths allows the faster DistanceAlongFast
                        ' call to be used for each cross section on the reach.
                        reach.CumulativeSegLengths = River.GetPolyline(reach.ID).CumulativeSegmentLengths()
                    Next
                End If

            Next

            'junctions
            For Each jct In m.Junctions
                ' The first matching branch wins, and Continue For skips the per-river checks. For
                ' example, 1 upstream and 1 downstream reach gives "needs at least 3", 2 and 2
                ' gives the multiple-reaches error, and 2 upstream with 1 downstream passes on to
                ' the checks below.
                If jct.USReaches.Count = 0 AndAlso jct.DSReaches.Count = 0 Then
                    jct.AddError("No Reaches connected.")
                    Continue For
                ElseIf jct.USReaches.Count = 0 Then
                    jct.AddError("No upstream Reaches connected.")
                    Continue For
                ElseIf jct.DSReaches.Count = 0 Then
                    jct.AddError("No downstream Reaches connected.")
                    Continue For
                ElseIf jct.USReaches.Count > 1 AndAlso jct.DSReaches.Count > 1 Then
                    jct.AddError("Junction has multiple upstream and downstream Reaches.")
                    Continue For
                ElseIf jct.USReaches.Count = 1 AndAlso jct.DSReaches.Count = 1 Then
                    jct.AddError("Junction needs at least 3 Reaches.")
                    Continue For
                End If

                ' Reaches are compared by River object identity, which equals river name because
                ' rivers were grouped by name. A river with two upstream reaches here produces the
                ' message once per matching reach. The downstream count is evaluated only for
                ' rivers that also have an upstream reach at this junction.
                For Each reach In jct.USReaches
                    If jct.USReaches.Where(Function(r) r.River Is reach.River).Count > 1 Then
                        jct.AddError("Multiple upstream connections to Rivers with the same name - " + reach.River.Name.InSingleQuotes)
                    End If
                    If jct.DSReaches.Where(Function(r) r.River Is reach.River).Count > 1 Then
                        jct.AddError("Multiple downstream connections to Rivers with the same name - " + reach.River.Name.InSingleQuotes)
                    End If
                Next
            Next


            For i As Integer = 0 To _BankLines.FeatureCount - 1
                Dim PL = _BankLines.GetPolyline(i)

                ' ID is the bankline layer index. NPoints and Length come straight from the
                ' polyline.
                Dim bankLine As New RiverMap.Bankline
                bankLine.ID = i
                bankLine.NPoints = PL.Count
                bankLine.Length = PL.Length

                m.Banklines.Add(bankLine)

                If Not PL.IsValid Then
                    bankLine.AddError("Invalid polyline")
                End If

                If loadSpatialIntersectionData Then
                    If PL.HasConsecutiveIdenticalPoints Then
                        bankLine.AddError("Polyline has duplicate points - consider filtering.")
                    End If
                End If

            Next

            'XSs
            For i As Integer = 0 To XS.FeatureCount - 1
                ' The cross section's Name is its river station text. The numeric station is
                ' parsed from it further down.
                Dim RiverName = XS.GetRiverName(i)
                Dim ReachName = XS.GetReachName(i)
                Dim riverStation = XS.GetRiverStationName(i)
                Dim nodeName = XS.GetNodeName(i)
                Dim nodeDesc = XS.GetNodeDescription(i)

                Dim m_xs As New RiverMap.CrossSection
                m_xs.ID = i
                m_xs.Name = riverStation
                m_xs.Description = nodeDesc

                Dim leftBank = XS.GetLeftBankStation(i)
                Dim rightBank = XS.GetRightBankStation(i)
                Dim leftobLength = XS.GetLeftOverbankLength(i)
                Dim rightobLength = XS.GetRightOverbankLength(i)
                Dim channelLength = XS.GetChannelLength(i)
                m_xs.LeftBankStation = leftBank
                m_xs.RightBankStation = rightBank
                m_xs.LeftOBLength = leftobLength
                m_xs.RightOBLength = rightobLength
                m_xs.ChannelLength = channelLength

                m.CrossSections.Add(m_xs)

                ' NaN means the bank station was never set. The errors are added after the cross
                ' section is already in the map, so it stays listed either way.
                If Single.IsNaN(leftBank) Then
                    m_xs.AddError("Left Bank Station not defined.")
                End If
                If Single.IsNaN(rightBank) Then
                    m_xs.AddError("Right Bank Station not defined.")
                End If

                ' Null is normalised to empty so EndsWith is safe. An empty string then fails
                ' TryParse and is reported as incorrectly named.
                If String.IsNullOrEmpty(riverStation) Then
                    riverStation = ""
                End If

                ' A single trailing asterisk is removed before parsing, so "1234.5*" parses as
                ' 1234.5.
                If riverStation.EndsWith("*") Then
                    riverStation = riverStation.Remove(riverStation.Length - 1)
                End If

                ' TryParse writes directly into RiverStationUser. On failure it is set to NaN,
                ' which the later station-ordering check skips.
                If Not Double.TryParse(riverStation, m_xs.RiverStationUser) Then
                    m_xs.RiverStationUser = Double.NaN
                    m_xs.AddError("Incorrectly named XS")
                End If


                'The RiverStationUser will be an integer or a rounded value, so the RiverStation needs to be computed.

                Dim plXS = XS.GetPolyline(i)
                ' Polyline validity is checked in both modes. Every check below that measures
                ' along the polyline needs spatial data.
                If Not plXS.IsValid Then
                    m_xs.AddError("Invalid polyline")
                End If

                If loadSpatialIntersectionData Then

                    Dim xsProf = XS.GetProfileProperties(i)
                    Dim xsLen = plXS.Length
                    Dim profLen = XS.GetProfileProperties(i).LastStation
                    ' This is the length mismatch relative to the polyline length. For example, a
                    ' 1000-unit polyline with a profile ending at station 1015 gives 0.015, which
                    ' exceeds the 1% limit below.
                    Dim diff = Math.Abs((xsLen - profLen) / xsLen)

                    If plXS.HasConsecutiveIdenticalPoints Then
                        m_xs.AddError("Polyline has duplicate points - consider filtering.")
                    End If

                    If Math.Abs(diff) > 0.01 Then
                        'Underlying method relies on either PL or m_PL being digitized in such a way that when they are intersected
                        '(in the XSBankIntersectVertex tuple) they are at the right station.  We perform a QA check here, should it be needed.
                        m_xs.AddError("XS Profile length is different than Polyline length (>1%)")
                    End If

                    ' lb & rb
                    If Not Single.IsNaN(leftBank) AndAlso Not Single.IsNaN(rightBank) Then
                        ' verify that left/rightbank stations match the XS's bankline intersections
                        Dim bankIntersections As List(Of PolylineIntersection) = XSIntersectBanks(i)
                        ' Intersections are ordered along the B polyline, whose points are
                        ' measured along this cross section below. The first one is therefore
                        ' nearer the start of the cross section and is taken as the left bank.
                        Dim bankIntersectionsSorted As List(Of PolylineIntersection) = bankIntersections.OrderBy(Function(pi) pi.BSegmentIndex).ThenBy(Function(pi) pi.BFraction).ToList

                        If bankIntersectionsSorted.Count < 2 Then
                            m_xs.AddError("XS intersects < 2 banklines")
                        ElseIf bankIntersectionsSorted.Count > 2 Then
                            m_xs.AddError("XS intersects > 2 banklines")
                        Else
                            ' verify that lb & rb match xs bankline intersections
                            Dim lbIntersection = bankIntersectionsSorted(0)
                            Dim rbIntersection = bankIntersectionsSorted(1)
                            ' These are distances along the cross-section polyline, not fractions.
                            ' They are compared with the bank stations after the profile's first
                            ' station is subtracted.
                            Dim lbPercent = plXS.DistanceAlong(lbIntersection.BPointOnPolyline)
                            Dim rbPercent = plXS.DistanceAlong(rbIntersection.BPointOnPolyline)

                            Dim lbStation = leftBank - xsProf.FirstStation
                            Dim rbStation = rightBank - xsProf.FirstStation

                            ' For example, a left bank at 150 with a first station of 100 gives
                            ' 50. An intersection found 50.4 along the polyline gives a relative
                            ' difference of 0.008, which passes.
                            Dim lbDiff As Double = Math.Abs((lbStation - lbPercent) / lbPercent)
                            Dim rbDiff As Double = Math.Abs((rbStation - rbPercent) / rbPercent)

                            If Math.Abs(lbDiff) > 0.01 Then
                                m_xs.AddError("Left Bank Station point is different than the bankline intersection (>1%)")
                            End If

                            If Math.Abs(rbDiff) > 0.01 Then
                                m_xs.AddError("Right Bank Station point is different than the bankline intersection (>1%)")
                            End If


                        End If

                    End If


                End If

                'associated river reach
                If String.IsNullOrEmpty(RiverName) OrElse String.IsNullOrEmpty(ReachName) Then
                    ' Without a river and reach name, both stations are forced to Double.MinValue,
                    ' overriding any parsed value. Because Reach stays Nothing, the cross section
                    ' never joins a reach list and later ordering checks never see it.
                    m_xs.Reach = Nothing
                    m_xs.RiverStationUser = Double.MinValue
                    m_xs.ChannelStation = Double.MinValue
                    m_xs.AddError("No associated River Reach")
                Else
                    ' The cross section joins its reach's list in feature order. SortCrossSections
                    ' puts the list in order later.
                    Dim m_reach = m.GetReach(RiverName, ReachName)
                    If m_reach Is Nothing Then
                        m_xs.AddError("Associated Reach not found.")
                    Else
                        m_xs.Reach = m_reach
                        m_reach.CrossSections.Add(m_xs)

                        If loadSpatialIntersectionData Then
                            'compute the intersection of the XS with the river
                            Dim pis = XSIntersectRiver(i)

                            If Not pis.Count = 1 Then
                                m_xs.AddError("XS must intersect exactly one Reach.")
                            Else

                                Dim pi = pis.First
                                Dim riverPolyIndex = pi.APolylineIndex
                                ' APolylineIndex is a river layer feature index, the same
                                ' numbering used for reach IDs, so unequal values mean the cross
                                ' section crosses a different reach.
                                If m_reach IsNot Nothing AndAlso m_reach.ID <> riverPolyIndex Then
                                    m_xs.AddError("XS doesn't intersect the associated Reach.")
                                Else

                                    Dim riverPolyline As Polyline = River.GetPolyline(riverPolyIndex)
                                    ' ChannelStation is the distance along the cross-section
                                    ' polyline to the point where it crosses the river line.
                                    Dim chanStation = XS.GetPolyline(pi.BPolylineIndex).DistanceAlong(pi.BPointOnPolyline)
                                    m_xs.ChannelStation = chanStation
                                    If m_reach IsNot Nothing Then
                                        ' This uses the cumulative lengths cached in the per-river
                                        ' pass, so it needs spatial data to have been loaded.
                                        Dim DistanceFromTopOfReach = riverPolyline.DistanceAlongFast(pi.APointOnPolyline, m_reach.CumulativeSegLengths)
                                        m_xs.DistanceFromTopOfReach = DistanceFromTopOfReach


                                        ' ok here we go.  Complex.  In order to compute RS using the new method, we need to identify
                                        ' the segment index of the 0-th equivalent point.  We need to find the corresponding starting
                                        ' segment for this River in the combined river-reach polyline.

                                        Dim riverCP As Polyline = m_reach.River.CombinedPolyline
                                        If riverCP Is Nothing OrElse Not riverCP.IsValid Then
                                            m_xs.RiverStationComputed_WithRMM = 0.0 ' Lowest possible value that won't break stuff
                                        Else
                                            ' The reach's first segment index within the combined
                                            ' river polyline is added to the reach-local segment
                                            ' index. For example, a reach starting at combined
                                            ' segment 12, crossed on its own segment 3, maps to
                                            ' combined segment 15 with the same fraction. A value
                                            ' of -1 leaves the computed station and end distance
                                            ' unset.
                                            Dim iFirstSegStart As Integer = m_reach.River.ReachStartingSegmentIndex(m_reach)
                                            If iFirstSegStart <> -1 Then
                                                Dim chanPt As New PointOnPolyline(pi.APointOnPolyline.PointM, iFirstSegStart + pi.ASegmentIndex, pi.AFraction)
                                                m_xs.RiverStationComputed_WithRMM = RASXS.ComputeRSUnrounded(riverCP, chanPt, m_reach.River.UserStationing, m_reach.River.CumulativeSegLengths)
                                                ' The distance from the river's end is the combined
                                                ' length minus the distance along it. Both use the
                                                ' river's cached cumulative lengths.
                                                m_xs.DistanceFromEndOfRiver = riverCP.Length - riverCP.DistanceAlongFast(chanPt, m_reach.River.CumulativeSegLengths)
                                            End If
                                        End If

                                    End If

                                    ' Direction is checked only when the cross section crosses
                                    ' exactly its own reach.
                                    If XS.IsBackwards(i) Then
                                        m_xs.AddError("XS is reversed (must draw left->right downstream)")
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

            Next

            'FlowPathLines
            For i As Integer = 0 To FlowPathLines.FeatureCount - 1

                ' Flow path line IDs are layer indices. The bankline check at the end uses them to
                ' fetch the polylines again.
                Dim PL = FlowPathLines.GetPolyline(i)

                Dim flowLine As New RiverMap.FlowPathLine
                flowLine.ID = i
                flowLine.NPoints = PL.Count
                flowLine.Length = PL.Length

                If Not PL.IsValid Then
                    flowLine.AddError("Invalid polyline")
                End If

                If loadSpatialIntersectionData Then
                    If PL.HasConsecutiveIdenticalPoints Then
                        flowLine.AddError("Polyline has duplicate points - consider filtering.")
                    End If
                End If

                m.FlowPathLines.Add(flowLine)
            Next

            For Each mapRiver In m.Rivers

                For Each reach In mapRiver.Reaches
                    ' Cross sections are sorted before the count and length checks, so "last"
                    ' below means last in sorted order.
                    reach.SortCrossSections()
                    If reach.CrossSections.Count < 2 Then
                        reach.AddError("Each Reach must have at least 2 XSs.")
                    End If

                    For i As Integer = 0 To reach.CrossSections.Count - 1
                        Dim xsec As RiverMap.CrossSection = reach.CrossSections(i)
                        Dim leftLength = xsec.LeftOBLength
                        Dim rightLength = xsec.RightOBLength
                        Dim chanLength = xsec.ChannelLength
                        ' The last cross section in sorted order is exempt from the reach-length
                        ' checks. On every other one, NaN, zero or negative lengths are reported
                        ' as not defined.
                        If i <> reach.CrossSections.Count - 1 Then
                            If Single.IsNaN(chanLength) OrElse chanLength <= 0 Then
                                xsec.AddError("Channel Reach Length not defined.")
                            End If
                            If Single.IsNaN(leftLength) OrElse leftLength <= 0 Then
                                xsec.AddError("Left Reach Length not defined.")
                            End If
                            If Single.IsNaN(rightLength) OrElse rightLength <= 0 Then
                                xsec.AddError("Right Reach Length not defined.")
                            End If
                        End If
                    Next

                Next

            Next

            ' check XS River Station ordering
            For Each mapRiver In m.Rivers
                ' prevRS carries across all reaches of a river, so stations must strictly decrease
                ' from upstream to downstream along the whole river. For 500, 400, 400, the third
                ' is flagged. NaN stations are skipped and leave prevRS unchanged.
                Dim prevRS As Double = Double.MaxValue
                For Each reach In mapRiver.GetReachesUpstreamToDownstream
                    For Each xsec In reach.CrossSections
                        Dim rs As Double = xsec.RiverStationUser
                        If Not Double.IsNaN(rs) Then
                            If rs >= prevRS Then
                                xsec.AddError("XS naming error - River Station out of order.")
                            End If
                            prevRS = rs
                        End If
                    Next
                Next
            Next

            ' river stationing
            For Each mapRiver In m.Rivers
                ' The list is rebuilt for each river, so duplicates are detected only within one
                ' river. Stationing points whose river matches no map river are never added to
                ' RiverStations.
                Dim userStationList As New List(Of Single)
                Dim riverName = mapRiver.Name
                For i = 0 To RiverStationing.FeatureCount - 1
                    Dim riv = RiverStationing.GetRiver(i)
                    Dim reach = RiverStationing.GetReach(i)

                    Dim userStation As Single = RiverStationing.GetUserStation(i)

                    If riv = riverName Then
                        Dim reachstation As New RiverMap.RiverStation(riverName, userStation)
                        reachstation.ID = i
                        reachstation.Name = ""
                        m.RiverStations.Add(reachstation)

                        ' Each new station is compared with every earlier one on the same river.
                        ' For example, 100.0005 after 100.0 is flagged, and a station close to
                        ' several earlier ones gets one error for each.
                        For Each existingStation As Single In userStationList
                            ' check user station separation
                            If Math.Abs(userStation - existingStation) < 0.001 Then
                                reachstation.AddError("Duplicate User Station Values (within .001)")
                            End If
                        Next
                        userStationList.Add(userStation)
                    End If

                Next

            Next

            ' check intersection between bankline and flowpathline
            If loadSpatialIntersectionData Then
                For Each FlowPathLine As RiverMap.FlowPathLine In m.FlowPathLines
                    Dim flowLine As Polyline = FlowPathLines.GetPolyline(FlowPathLine.ID)
                    ' Missing polylines and polylines with one point or fewer cannot intersect, so
                    ' they are skipped.
                    If flowLine Is Nothing OrElse flowLine.Count <= 1 Then Continue For

                    Dim bankIntersections As List(Of PolylineIntersection) = BankLines.SpatialIntersect(flowLine)

                    If bankIntersections.Count > 0 Then
                        ' group in case of multi-intersection
                        Dim BankLineIntersectionGroups = bankIntersections.GroupBy(Function(pl) pl.APolylineIndex)

                        For Each grp In BankLineIntersectionGroups
                            m.AddIntersectionError(BankLines, FlowPathLines, grp.Key, FlowPathLine.ID,
                                               New PointMs(grp.Select(Function(pi) pi.Point)),
                                               New GeometryError("Bankline intersected FlowPathLine", "", GeometryErrorLevel.Fatal))

                        Next
                    End If

                Next

            End If


        Catch ex As Exception
            ' Whatever was built before the exception stays in the map. Only Valid and
            ' InvalidMessage record the failure.
            m.Valid = False
            m.InvalidMessage = ex.Message
        End Try

        w.Stop()
        Return m


    End Function

End Class
