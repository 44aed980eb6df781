Imports RasMapperLib.Mapping

Public Class UserStationingComputer

#Region "Public-Facing Interface (Core Logic)"
    
#Region "Constructors and Loaders"
    Private _keyPolyline As Polyline

    Public Sub New(ByVal pline As Polyline)
        _keyPolyline = pline.Clone()
        ResetScale()
    End Sub

    ''' <summary>
    ''' Leaves the polyline unset and no markers. Clone and Load fill both.
    ''' </summary>
    Protected Sub New()
    End Sub

    Public Function Clone() As UserStationingComputer
        Dim comp As New UserStationingComputer
        comp._keyPolyline = _keyPolyline.Clone
        ' Add builds new entries, so changes to user stations on the copy leave this instance
        ' untouched.
        For Each ent In MileMarkers
            comp.Add(ent.Station, ent.UserStation, ent.Point)
        Next
        Return comp
    End Function

    Public Shared Function Load(ByVal pline As Polyline, ByVal stations As Double(), ByVal userStations As Double()) As UserStationingComputer
        Dim comp As New UserStationingComputer
        comp._keyPolyline = pline.Clone
        ' Stations must be ascending and userStations at least as long as stations.
        For icounter As Integer = 0 To stations.Length - 1
            comp.Add(stations(icounter), userStations(icounter), pline.PointAtDistance(stations(icounter)))
        Next
        Return comp
    End Function

    Public Shared Function LoadReachStationing(ByVal geom As RASGeometry, ByVal rivId As Integer) As UserStationingComputer
        Dim River = geom.River
        Dim rivStations = geom.RiverStationing

        ' Get key polyline
        Dim pline = River.GetPolyline(rivId)

        ' Get the currently selected reach info.
        Dim rivName = River.GetRiverName(rivId)
        Dim rchName = River.GetReachName(rivId)

        ' Get the set of stationing markers for the reach of interest.
        Dim markers As New List(Of Tuple(Of Double, Double))
        For iStat = 0 To rivStations.FeatureCount - 1

            Dim rsrName = rivStations.GetRiver(iStat)
            Dim rsrRch = rivStations.GetReach(iStat)

            If rsrName = rivName AndAlso rsrRch = rchName Then
                markers.Add(New Tuple(Of Double, Double)(rivStations.GetDistanceAlongReach(iStat), rivStations.GetUserStation(iStat)))
            End If
        Next

        ' Sort the markers so that we can begin constructing the scale of the user stationing computer.
        markers = markers.OrderBy(Function(a) a.Item1).ToList

        ' Go ahead and pre-load the keyPolyline
        Return Load(River.GetPolyline(rivId), markers.Select(Function(tup) tup.Item1).ToArray, markers.Select(Function(tup) tup.Item2).ToArray)
    End Function

    Public Shared Function LoadRiverStationing(ByVal geom As RASGeometry, ByVal rivName As String, Optional ByVal injectTempStations As List(Of Tuple(Of Double, Double)) = Nothing, Optional ByVal rivMap As RiverMap = Nothing) As UserStationingComputer
        Dim River = geom.River
        Dim rivStations = geom.RiverStationing
        If rivMap Is Nothing Then
            rivMap = geom.CreateRiverMap(False)
        End If

        ' Get the set of stationing markers for the reach of interest.
        Dim markers As New List(Of Tuple(Of Double, Double))

        Dim matchingRivers = rivMap.Rivers.Where(Function(r) r.Name = rivName).ToList
        ' Returns Nothing unless the name matches exactly one river.
        If matchingRivers.Count <> 1 Then
            Return Nothing
        End If

        Dim rivRecord = matchingRivers.First

        ' Get key polyline
        Dim pline = rivRecord.CombinedPolyline
        ' The combined polyline is cached on the river record for later calls.
        If pline Is Nothing Then
            pline = River.GetCombinedRiverPolyline(rivName, rivMap)
            rivRecord.CombinedPolyline = pline
        End If

        If pline Is Nothing OrElse pline.Count <= 1 Then
            Return Nothing
        End If

        For iStat = 0 To rivStations.FeatureCount - 1
            Dim rsrName = rivStations.GetRiver(iStat)
            Dim rsrRch = rivStations.GetReach(iStat)

            If rsrName = rivName Then
                ' Get a matching reach instance
                Dim reach = rivRecord.Reaches.FirstOrDefault(Function(r) r.Name = rsrRch)
                If reach IsNot Nothing Then
                    Dim us = reach.GetUpstreamDistanceAlongRiver
                    Dim u As Double = rivStations.GetUserStation(iStat)
                    Dim add As Boolean = True
                    ' A user station within 0.001 of one already taken is skipped, so the first
                    ' record wins.
                    For Each t In markers
                        If Math.Abs(t.Item2 - u) < 0.001 Then
                            add = False
                        End If
                    Next

                    ' Add the stationing marker to the listing.
                    If add Then
                        markers.Add(New Tuple(Of Double, Double)(us + rivStations.GetDistanceAlongReach(iStat), rivStations.GetUserStation(iStat)))
                    End If
                End If
            End If
        Next

        ' Injected stations skip the duplicate check.
        If injectTempStations IsNot Nothing Then
            For Each tp In injectTempStations
                markers.Add(tp)
            Next
        End If

#Region "Pad the markers list to guarantee that the computer can always return valid values"
        If (markers.Count = 0) Then
            ' If there are no real points on the polyline, we use the default setting, where
            ' distance and user stations are equivalent
            markers.Add(New Tuple(Of Double, Double)(0.0, pline.Length * SharedData.RSConversionFactor))
            markers.Add(New Tuple(Of Double, Double)(pline.Length, 0.0))
        ElseIf markers.Count = 1 Then
            ' As soon as one stationing marker is set, there could be the possibility that breakpoints occur before it.
            ' If a breakpoint occurs before it, we'll add another marker with a 0 user station to the head of the list
            ' If no new breakpoints occur, we'll add a marker to the tail of the list that will cause the calculation
            ' of segment slopes to blow up. We don't want that, so we compare against the tail of the polyline and 
            ' put another marker that matches the stationing of the pline there.
            Dim sf1 = markers.First.Item1
            Dim sl1 = pline.Length - sf1

            Dim uf1 = markers.First.Item2
            ' Extends from the single marker at the conversion factor, falling downstream. E.g.
            ' length 1000, marker at 200 with user 5000 and factor 1 give 5200 at the head and
            ' 4200 at the tail.
            Dim ul1 = uf1 - sl1 * SharedData.RSConversionFactor
            Dim ff1 = uf1 + sf1 * SharedData.RSConversionFactor
            If (sf1 < 0.01) Then
                markers.Add(New Tuple(Of Double, Double)(pline.Length, ul1))
            ElseIf (Math.Abs(sl1) < 0.01) Then
                markers.Add(New Tuple(Of Double, Double)(0.0, ff1))
            Else
                ' we need to add a marker in both places!
                markers.Add(New Tuple(Of Double, Double)(0.0, ff1))
                markers.Add(New Tuple(Of Double, Double)(pline.Length, ul1))
            End If
        Else
            ' Here we are going to pad the bottom and the top of the list so that the result will be 
            ' calculation of segment upstream of the first returned marker and a segment to the 
            ' end of the pline.
            markers = markers.OrderBy(Function(a) a.Item1).ToList
            Dim topStation = markers.First.Item1
            Dim lastMarker = markers.Last
            If Math.Abs(topStation) >= 0.01 Then
                Dim ftopStation = markers.First.Item2 + topStation * SharedData.RSConversionFactor
                markers.Add(New Tuple(Of Double, Double)(0.0, ftopStation))
            End If
            Dim lowSlack As Double = pline.Length - lastMarker.Item1
            If lowSlack >= 0.01 Then
                Dim fBottomStation = lastMarker.Item2 - lowSlack * SharedData.RSConversionFactor
                markers.Add(New Tuple(Of Double, Double)(pline.Length, fBottomStation))
            End If
        End If
#End Region

        ' sort markers
        markers = markers.OrderBy(Function(a) a.Item1).ToList

        Return Load(pline, markers.Select(Function(tup) tup.Item1).ToArray,
                    markers.Select(Function(tup) tup.Item2).ToArray)
    End Function
#End Region

#Region "Scale Change and Rescaling"
    Public Sub ResetScale()
        ' Default scale: user station equals the length at the upstream end and falls to 0
        ' downstream, so user stations decrease along the line.
        MileMarkers.Clear()
        Add(0.0, _keyPolyline.Length, _keyPolyline.FirstPointOnPolyline)
        Add(_keyPolyline.Length, 0.0, _keyPolyline.LastPointOnPolyline)
    End Sub

    Public Function IsValidInsertion(ByVal stationAlong As Double, ByVal userStation As Double) As Boolean
        ' Find the neighbors
        Dim point0 = MileMarkers.First
        Dim point1 = MileMarkers.Last

        If stationAlong >= point1.Station Then ' Station beyond downstream end of reach
            Return False
        ElseIf stationAlong <= point0.Station Then ' Station beyond upstream end of reach
            Return False
        ElseIf userStation <= point1.UserStation Then ' Station labeled very low
            Return False
        ElseIf userStation >= point0.UserStation Then ' Station labeled very high
            Return False
        End If

        ' Finds the markers bracketing stationAlong. A marker at exactly that station becomes
        ' point1.
        For i = 0 To MileMarkers.Count - 1
            Dim marker = MileMarkers(i)
            If marker.Station < stationAlong Then
                point0 = marker
            Else
                point1 = marker
                Exit For
            End If
        Next

        If userStation <= point1.UserStation Then ' Station is labeled lower than marker downstream
            Return False
        ElseIf userStation >= point0.UserStation Then ' Station is higher than marker upstream
            Return False
        Else
            Return True
        End If
    End Function

    Private Function IsDefaultScale() As Boolean
        If MileMarkers.Count <> 2 Then
            Return False
        End If
        ' Matches only the exact layout ResetScale writes, within 0.001. Any translate or scale
        ' breaks the match.
        If Math.Abs(MileMarkers(1).UserStation) > 0.001 Then
            Return False
        End If
        If Math.Abs(MileMarkers(0).UserStation - _keyPolyline.Length) > 0.001 Then
            Return False
        End If
        Return True
    End Function

    Public Sub Add(ByVal station As Double, ByVal userStation As Double, ByVal ptOnPoly As PointOnPolyline)
        Dim ent As New RiverMileEntry(station, userStation, ptOnPoly)

        ' The search starts at index 1, so a new entry never goes ahead of the first one. Entries
        ' must arrive in ascending station order to keep the list sorted. A station equal to an
        ' existing one goes after it.
        For i = 1 To MileMarkers.Count - 1
            Dim mm = MileMarkers(i)

            If mm.Station > station Then
                MileMarkers.Insert(i, ent)
                Return
            End If
        Next

        MileMarkers.Add(ent)
    End Sub

    Public Sub Rescale(ByVal newPline As Polyline)
        Dim oldPline = _keyPolyline
        ' Checked against the old line before it is replaced, since the test compares with its
        ' length.
        Dim useDefault = IsDefaultScale()
        _keyPolyline = newPline.Clone
        If useDefault Then
            ResetScale()
            Return
        End If

        ' Same vertex count and length: keep each station and user station, and only move the
        ' point to the same segment and fraction.
        If oldPline.Count = newPline.Count AndAlso Math.Abs(oldPline.Length - newPline.Length) < 0.0001 Then
            For iMarker = 0 To MileMarkers.Count - 1
                Dim marker = MileMarkers(iMarker)
                Dim ptOoP = marker.Point
                Dim pointM = newPline.PointMOnLine(ptOoP.SegmentIndex, ptOoP.Fraction)
                MileMarkers(iMarker) = New RiverMileEntry(marker.Station, marker.UserStation, New PointOnPolyline(pointM, ptOoP.SegmentIndex, ptOoP.Fraction))
            Next
            Return
        End If

        Dim len = newPline.Length

        ' Get the location of the current set of markers onto the new polyline
        Dim filteredMarkers As New List(Of RiverMileEntry)
        ' Copy the values of markers that correspond to points on the polyline
        Dim dOnSeg As Double = 0.0
        For iMarker = 0 To MileMarkers.Count - 1
            Dim marker = MileMarkers(iMarker)
            Dim ptOoP = newPline.NearestPointOnPolyline(marker.Point.PointM, dOnSeg)
            ' Markers not within 0.01 of the new line are dropped. Stations within 0.01 of either
            ' end snap to the end.
            If dOnSeg < 0.01 Then
                Dim rStation = newPline.DistanceAlong(ptOoP)
                If rStation < 0.01 Then
                    rStation = 0.0
                End If
                If rStation > len - 0.01 Then
                    rStation = len
                End If
                filteredMarkers.Add(New RiverMileEntry(rStation, marker.UserStation, ptOoP))
            End If
        Next
        filteredMarkers = filteredMarkers.OrderBy(Function(mm) mm.Station).ToList
        ' With fewer than two surviving markers no slope can be formed, so the default scale is
        ' used.
        If filteredMarkers.Count < 2 Then
            ' This is a valid condition.
            ResetScale()
            Return
        End If

        Dim m1 = filteredMarkers.First
        Dim m2 = filteredMarkers(1)
        Dim m3 = filteredMarkers.Last
        Dim m4 = filteredMarkers(filteredMarkers.Count - 2)

        ' Update the limits of the stationing
        If m1.Station > 0 Then
            ' Slope of the first pair carries the scale to station 0. E.g. m1 (10, 990) and m2
            ' (20, 980) give slope -1 and intercept -10, so station 0 gets user station 1000.
            Dim stationSlope = (m2.UserStation - m1.UserStation) / (m2.Station - m1.Station)
            Dim stationIntercept = m1.Station * stationSlope
            filteredMarkers.Insert(0, New RiverMileEntry(0, m1.UserStation - stationIntercept, New PointOnPolyline(newPline.FirstPointM, 0, 0.0)))
        End If

        If m3.Station < newPline.Length Then
            ' Slope of the last pair carries the scale to the new end. E.g. m4 (80, 20) and m3
            ' (90, 10) on length 100 give slope -1, so the end gets 0.
            Dim stationSlope = (m3.UserStation - m4.UserStation) / (m3.Station - m4.Station)
            Dim stationIntercept = (len - m3.Station) * stationSlope
            filteredMarkers.Add(New RiverMileEntry(len, m3.UserStation + stationIntercept, New PointOnPolyline(newPline.LastPointM, newPline.SegmentCount - 1, 1.0)))
        End If

        MileMarkers = filteredMarkers
    End Sub

    Public Sub TranslateStation(ByVal newStartingUserStation As Double)
        For Each rme In MileMarkers
            ' Adds an offset rather than setting the first value.
            rme.UserStation += newStartingUserStation
        Next
    End Sub

    Public Sub ScaleStations(ByVal scaleFactor As Double)
        For Each rme In MileMarkers
            rme.UserStation *= scaleFactor
        Next
    End Sub

    Public Function ClosestMileEntry(ByVal fromStation As Double, ByVal withinDistance As Double, ByRef entry As RiverMileEntry) As Boolean
        Dim found As Boolean = False
        Dim delta As Double = Double.MaxValue
        For Each rme In MileMarkers
            ' Exit For relies on ascending stations. A tie keeps the earlier entry, and entry is
            ' left unchanged when nothing is found.
            If rme.Station < fromStation - withinDistance Then
                Continue For
            End If
            If rme.Station > fromStation + withinDistance Then
                Exit For
            End If
            Dim d = Math.Abs(rme.Station - fromStation)
            If d < delta Then
                entry = rme
                found = True
                delta = d
            End If
        Next
        Return found
    End Function

    Public Function InterpolateUserStation(ByVal trueStation As Double) As Double
        Dim i0 As Integer = -1
        For iMileMarker As Integer = 0 To MileMarkers.Count - 1
            Dim mileMarker As RiverMileEntry = MileMarkers(iMileMarker)
            ' Strict comparison, so a station exactly at the last marker finds no upper neighbour
            ' and yields NaN, as does one before the first marker.
            If mileMarker.Station > trueStation Then
                i0 = iMileMarker - 1
                Exit For
            End If
        Next
        If i0 = -1 Then
            Return Double.NaN
        Else
            ' Interpolate!
            Dim m0 = MileMarkers(i0)
            Dim m1 = MileMarkers(i0 + 1)
            Dim s0 = m0.Station
            Dim s1 = m1.Station
            Dim u0 = m0.UserStation
            Dim u1 = m1.UserStation

            ' E.g. s0=0, u0=1000, s1=100, u1=900 and trueStation 25 give rel 0.25 and user station
            ' 975.
            Dim rel = (trueStation - s0) / (s1 - s0)
            Return (u1 * rel) + (u0 * (1 - rel))
        End If
    End Function
#End Region

#Region "Tabular Reporting"
    ''' <summary>
    ''' A class that hold simple information about a station marker.
    ''' </summary>
    Public Class RiverMileEntry
        Public ReadOnly Point As PointOnPolyline
        ''' <summary>
        ''' Station is fixed after construction. Only UserStation may be edited in place.
        ''' </summary>
        Public ReadOnly Station As Double
        Public UserStation As Double

        Public Sub New(ByVal station As Double, ByVal userStation As Double, ByVal point As PointOnPolyline)
            Me.Point = point
            Me.Station = station
            Me.UserStation = userStation
        End Sub
    End Class

    Public MileMarkers As List(Of RiverMileEntry) = New List(Of RiverMileEntry)

#End Region

#End Region

#Region "Overrides"
    Public Overrides Function ToString() As String
        ' First throws on an empty list, so at least one marker is needed.
        Return MileMarkers.First.UserStation.ToString & " to " & MileMarkers.Last.UserStation.ToString
    End Function

    Public ReadOnly Property Count As Integer
        Get
            Return MileMarkers.Count
        End Get
    End Property

    Public ReadOnly Property Polyline As Polyline
        Get
            Return _keyPolyline
        End Get
    End Property

#End Region
End Class
