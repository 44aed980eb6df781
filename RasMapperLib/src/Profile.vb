<Runtime.InteropServices.ComVisible(False)> _
Public Class PointOnPolyline

    Sub New(x As Double, y As Double, segmentIndex As Integer, fraction As Double)
        _pointM.Assign(x, y)
        _segmentIndex = segmentIndex
        _fraction = fraction
    End Sub
    Sub New(pointM As PointM, segmentIndex As Integer, fraction As Double)
        _pointM = pointM
        _segmentIndex = segmentIndex
        _fraction = fraction
    End Sub

    ''' <summary>
    ''' Uses the same ordering as Compare.
    ''' </summary>
    Public Shared Function Sort(points As List(Of PointOnPolyline)) As List(Of PointOnPolyline)
        Return (From pop In points
                Order By pop._segmentIndex, pop._fraction).ToList()
    End Function

    Public ReadOnly Property PointM As PointM
        Get
            Return _pointM
        End Get
    End Property
    ''' <summary>The point's map X and Y as a PointF.</summary>
    Public Function CartesianCoordinates() As PointF
        Return New PointF(CSng(_pointM.X), CSng(_pointM.Y))
    End Function
    Private _pointM As PointM
    Public ReadOnly Property SegmentIndex As Integer
        Get
            Return _segmentIndex
        End Get
    End Property
    Private _segmentIndex As Integer
    Public ReadOnly Property Fraction As Double
        Get
            Return _fraction
        End Get
    End Property
    Private _fraction As Double

    Public Overrides Function ToString() As String
        Return "PointOnPolyline seg=" & Format(_segmentIndex) & " frac=" & Format(_fraction) & " pt=" & _pointM.ToString()
    End Function

    Public Function LessThan(pop As PointOnPolyline) As Boolean
        Return Compare(Me, pop) = -1
    End Function
    Public Function GreaterThan(pop As PointOnPolyline) As Boolean
        Return Compare(Me, pop) = 1
    End Function
    ''' <summary>
    ''' Orders by segment index, then by fraction along the segment. It returns 0 only when both are
    ''' equal.
    ''' </summary>
    Public Shared Function Compare(pop1 As PointOnPolyline,     pop2 As PointOnPolyline) As Integer
        If pop1.SegmentIndex < pop2.SegmentIndex Then
            Return -1
        ElseIf pop1.SegmentIndex = pop2.SegmentIndex Then
            If pop1.Fraction < pop2.Fraction Then
                Return -1
            ElseIf pop1.Fraction = pop2.Fraction Then
                Return 0
            Else
                Return 1
            End If
        Else
            Return 1
        End If
    End Function
End Class




''' <summary>
''' Represents a series of profile elevations versus station. 
''' </summary>
<Runtime.InteropServices.ComVisible(False)> _
Public Class Profile
    Inherits Point2DCollection

    Public Sub New(XUnits As String, YUnits As String)
        MyBase.New("Station", XUnits, "Elevation", YUnits)
    End Sub
    Public Sub New(XUnits As String, YUnits As String, spaceAndCommaDelimetedData As String)
        MyBase.New("Station", XUnits, "Elevation", YUnits, spaceAndCommaDelimetedData)
    End Sub
    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(capacity As Integer)
        MyBase.New(capacity)
    End Sub

    ''' <summary>Station of the first point (in stored order).</summary>
    Public Function FirstStation() As Single
        Return Me(0).X
    End Function
    ''' <summary>Station of the last point (in stored order).</summary>
    Public Function LastStation() As Single
        Return Me(Count - 1).X
    End Function

    Public Function MinElevation() As Single
        Return MyBase.MinY()
    End Function
    Public Function MaxElevation() As Single
        Return MyBase.MaxY()
    End Function

    ''' <summary>
    ''' Copy elements of this profile, starting with the minimum station to the maximum station, 
    ''' and any interpolated stations eqaul to the min and max stations as needed. 
    ''' </summary>
    ''' <returns>true if new points were added to the profile</returns>
    Public Function CopyRange(minX As Single, maxX As Single, profile As Profile) As Boolean
        ' Points are appended to the given profile without clearing it, so the result reports only
        ' whether something was added.
        Dim profileCountWas As Integer = profile.Count
        If Me.Count > 0 Then
            If Me(0).X >= minX AndAlso Me(0).X <= maxX Then
                profile.Add(Me(0))
            End If
            For i As Integer = 1 To Me.Count - 1
                ' Interpolates a point exactly at minX. For (0,10),(10,0) with minX 4 the slope is
                ' -1 and y = 6.
                If Me(i - 1).X < minX AndAlso Me(i).X > minX Then
                    Dim slope As Single = (Me(i).Y - Me(i - 1).Y) / (Me(i).X - Me(i - 1).X)
                    Dim y = Me(i - 1).Y + slope * (minX - Me(i - 1).X)
                    profile.Add(minX, y)
                    If Me(i).X <= maxX Then
                        profile.Add(Me(i))
                    Else
                        profile.Add(maxX, Me(i - 1).Y + slope * (maxX - Me(i - 1).X))
                        Exit For
                    End If
                ElseIf Me(i).X >= minX AndAlso Me(i).X <= maxX Then
                    profile.Add(Me(i))
                ElseIf Me(i).X > maxX Then
                    If Me(i - 1).X < maxX Then
                        Dim slope As Single = (Me(i).Y - Me(i - 1).Y) / (Me(i).X - Me(i - 1).X)
                        Dim y = Me(i - 1).Y + slope * (maxX - Me(i - 1).X)
                        profile.Add(maxX, y)
                    End If
                    ' Stops at the first station past maxX, which relies on stations being in
                    ' increasing order.
                    Exit For
                End If
            Next
        End If
        Return profile.Count > profileCountWas
    End Function

    Public Function Clone() As Profile
        Dim ret As New Profile(XUnits, YUnits)
        ret.Capacity = Count
        For Each pt In Me
            ret.Add(pt)
        Next
        Return ret
    End Function
    Public Function CloneDedupe(Optional minDXDY As Double = 0.000001) As Profile
        Dim ret As New Profile(XUnits, YUnits)
        ret.Capacity = Count
        Dim lastPt As New Point2D(Single.NegativeInfinity, Single.NegativeInfinity)
        For Each pt In Me
            ' A point is kept if it differs from its immediate predecessor by more than minDXDY in
            ' X or Y. lastPt starts at negative infinity, so the first point is always kept.
            If Math.Abs(pt.X - lastPt.X) > minDXDY OrElse Math.Abs(pt.Y - lastPt.Y) > minDXDY Then
                ret.Add(pt)
            End If
            ' lastPt advances even past dropped points, so each comparison is with the previous
            ' input point, not the previous kept one.
            lastPt = pt
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Comparisons use lastX + invalidDeltaX, so a station must exceed the previous one by more
    ''' than invalidDeltaX. With the default 0, stations must strictly increase and a repeated
    ''' station fails. With 0.1, a point at 5.05 after one at 5.0 fails.
    ''' </summary>
    Public Sub SortByStation()
        MyBase.SortX()
    End Sub

    Public Sub AdjustStationing(dx As Single)
        For i As Integer = 0 To Count - 1
            Me(i) = New Point2D(Me(i).X + dx, Me(i).Y)
        Next
    End Sub
    Public Sub AdjustToZeroStationing()
        ' Needs at least one point, because Enumerable.First throws on an empty sequence.
        Dim dx As Single = Me.First().X
        If dx <> 0 Then
            AdjustStationing(-1 * dx)
        End If
    End Sub

    Public Function FillArea(elevation As Single) As Single
        Dim area As Single = 0
        For i As Integer = 1 To Count - 1
            Dim pt1 As Point2D = Me(i - 1)
            Dim pt2 As Point2D = Me(i)
            If Not pt1.IsUndefined() AndAlso Not pt2.IsUndefined() Then
                Dim dx = pt2.X - pt1.X
                Dim y1 = elevation - pt1.Y
                Dim y2 = elevation - pt2.Y
                If y1 > 0 AndAlso y2 > 0 Then
                    ' Both ends are under water, so this adds a trapezoid: dx 10 with depths 2 and
                    ' 4 adds 30.
                    area += dx * 0.5F * (y1 + y2)
                ElseIf y1 > 0 Then
                    Dim h = pt2.Y - pt1.Y
                    ' Only pt1 is under water, so pt2.Y >= elevation > pt1.Y and h is positive.
                    ' Wet width is dx*y1/h and the area is a triangle: pt1 (0,0), pt2 (10,10),
                    ' elevation 4 gives width 4 and area 0.5*4*4 = 8.
                    area += y1 * 0.5F * dx * y1 / h
                ElseIf y2 > 0 Then
                    Dim h = pt1.Y - pt2.Y
                    ' Mirror case: only pt2 is under water, and h is pt1's rise above pt2.
                    area += y2 * 0.5F * dx * y2 / h
                End If
            End If
        Next
        Return area
    End Function


    Public Function WettedPerimeter(elevation As Single) As Single
        Dim p As Double = 0
        Dim seg As SegmentM
        For i As Integer = 1 To Count - 1
            If Not Me(i - 1).IsUndefined() AndAlso Not Me(i).IsUndefined() Then
                seg.A.Assign(Me(i - 1).X, Me(i - 1).Y)
                seg.B.Assign(Me(i).X, Me(i).Y)

                ' A segment lying entirely at or above the water adds nothing, so this branch is
                ' empty on purpose.
                If seg.MinY() >= elevation Then
                ElseIf seg.MaxY() < elevation Then
                    p += seg.Length()
                Else
                    ' The segment straddles the water level, so only the length from its lower end
                    ' to the crossing point counts.
                    Dim xI As Double = seg.InterpolatedX(elevation)
                    If seg.A.Y < elevation Then
                        p += seg.A.DistanceTo(xI, elevation)
                    Else
                        p += seg.B.DistanceTo(xI, elevation)
                    End If
                End If
            End If
        Next
        Return p
    End Function

    Public Function ComputeSubSectionProperties(elevations As Single(), stations As Single()) As _
        ProfileHydraulicPropertiesTable(,)

        ' One row per elevation and one column per sub-section between consecutive stations.
        Dim ret(elevations.Count() - 1, stations.Count() - 2) As ProfileHydraulicPropertiesTable

        Dim subSectionProfile As New Profile("", "")

        For iSubSect As Integer = 0 To stations.Count() - 2
            Dim subSectLeftX As Single = stations(iSubSect)
            Dim subSectRightX As Single = stations(iSubSect + 1)
            ' The work profile is reused across sub-sections, so it is cleared each time.
            subSectionProfile.Clear()

            For iPt As Integer = 0 To Count - 2
                Dim pt1 As Point2D = Me(iPt)
                Dim pt2 As Point2D = Me(iPt + 1)
                ' Segments that only touch a bank at an end point are not skipped.
                If pt1.X > subSectRightX OrElse pt2.X < subSectLeftX Then
                    'segment outside sub section
                    'ignore
                Else
                    ' segment is at least partially intersecting the sub section
                    If pt1.X = pt2.X Then
                        ' vertical segment
                        If pt1.X = subSectLeftX Then
                            ' At the left bank only a wall that descends into the sub-section is
                            ' kept.
                            If pt1.Y > pt2.Y Then
                                subSectionProfile.AddNewSegment(pt1, pt2)
                            Else
                                'segment below left bank
                                'ignore
                            End If
                        ElseIf pt1.X = subSectRightX Then
                            ' At the right bank only a wall that rises out of the sub-section is
                            ' kept.
                            If pt1.Y < pt2.Y Then
                                subSectionProfile.AddNewSegment(pt1, pt2)
                            Else
                                'ignore
                            End If
                        Else
                            subSectionProfile.AddNewSegment(pt1, pt2)
                        End If
                    ElseIf pt1.X >= subSectLeftX AndAlso pt2.X <= subSectRightX Then
                        ' segment is entirely within sub-section
                        subSectionProfile.AddNewSegment(pt1, pt2)
                    Else
                        ' segment crosses bank eithe from L to R, R to L, or both ways
                        Dim slope As Single = (pt2.Y - pt1.Y) / (pt2.X - pt1.X)
                        ' Clips at the left bank: (0,10),(10,0) with a bank at 4 starts the piece
                        ' at (4,6).
                        If pt1.X < subSectLeftX Then
                            'Y cut
                            Dim y = pt1.Y + slope * (subSectLeftX - pt1.X)
                            'P1 is left of P2
                            subSectionProfile.AddNew(subSectLeftX, y)
                        Else
                            'P1 is already at or right of Left Bank
                            subSectionProfile.AddNew(pt1)
                        End If
                        If pt2.X > subSectRightX Then
                            Dim y = pt1.Y + slope * (subSectRightX - pt1.X)
                            subSectionProfile.AddNew(subSectRightX, y)
                        Else
                            'P2 is already at or left of Right Bank
                            subSectionProfile.AddNew(pt2)
                        End If
                    End If
                End If
            Next
            Dim subSectProps As List(Of ProfileHydraulicPropertiesTable) = Nothing
            For iRow As Integer = 0 To elevations.Count() - 1
                ret(iRow, iSubSect) = subSectProps(iRow)
            Next
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Check for:
    ''' NAN stations or elevations 
    ''' or invalid order of station points (which should be in increasing station order). 
    ''' </summary>
    ''' <returns>TRUE if data is acceptable</returns>
    Public Function ValidateData(Optional invalidDeltaX As Double = 0) As Boolean
        If Me.Count = 0 Then Return True

        ' Double.MinValue lets the first point always pass the order check.
        Dim lastX As Double = Double.MinValue
        For i As Integer = 0 To Me.Count - 1
            Dim pt As Point2D = Me(i)
            If Double.IsNaN(pt.X) OrElse Double.IsNaN(pt.Y) Then
                Return False
            ElseIf pt.X <= lastX + invalidDeltaX Then
                Return False
            Else
                lastX = pt.X
            End If
        Next
        Return True
    End Function
    Public Function Filter(filterTol As Single, Optional indexBuffer As List(Of Integer) = Nothing) As Profile
        Dim indexes As List(Of Integer) = indexBuffer
        If indexes Is Nothing Then indexes = New List(Of Integer)()
        FilterKeepList(filterTol, indexes)
        Dim ret As New Profile(XUnits, YUnits)
        ret.Capacity = indexes.Count
        ' Points are copied in the order FilterKeepList wrote the indexes. A caller-supplied
        ' indexBuffer is reused.
        For i As Integer = 0 To indexes.Count - 1
            ret.Add(Me(indexes(i)))
        Next
        Return ret
    End Function

    Public Function FilterXYIterative(iterationCount As Integer, targetPointCount As Integer, Optional minDXDY As Double = 0.000001) As Profile
        Dim cloned As Profile = CloneDedupe(minDXDY)

        ' Already at or below the target, so no filtering is needed.
        If cloned.Count <= targetPointCount Then Return cloned

        'binary search through filterTols:

        Dim sLo, sHi As Single
        Dim lowProfile As Profile = Nothing
        Dim bracketed As Boolean = False

        ' Starts at tolerance 1 and halves or doubles it until the target count is bracketed. The
        ' search assumes a larger tolerance never yields more points.
        Dim filterTol As Single = 1
        Dim filteredProfile = cloned.Filter(filterTol)
        If filteredProfile.Count = targetPointCount Then Return filteredProfile
        If filteredProfile.Count < targetPointCount Then
            'need less filtering, lower the tolerance
            sLo = filterTol
            lowProfile = filteredProfile
            Dim curtol As Single = filterTol
            For i As Integer = 0 To 99 'hack to try to ensure a loop end
                curtol /= 2
                Dim fp2 = cloned.Filter(curtol)
                If fp2.Count = targetPointCount Then
                    Return fp2
                End If
                If fp2.Count < targetPointCount Then
                    sLo = curtol
                    lowProfile = fp2
                Else
                    sHi = curtol
                    bracketed = True
                    Exit For
                End If
            Next
            ' Halving 100 times never exceeded the target, so the de-duplicated profile is
            ' returned unfiltered.
            If Not bracketed Then Return cloned
        Else
            'need more filtering, increase the tolerance
            sHi = filterTol
            Dim curtol As Single = filterTol
            For i As Integer = 0 To 99 'hack to try to ensure a loop end
                curtol *= 2
                Dim fp2 = cloned.Filter(curtol)
                If fp2.Count = targetPointCount Then
                    Return fp2
                End If
                If fp2.Count > targetPointCount Then
                    sHi = curtol
                Else
                    sLo = curtol
                    lowProfile = fp2
                    bracketed = True
                    Exit For
                End If
            Next
            ' Doubling 100 times never fell below the target, so a copy of the de-duplicated
            ' profile is returned.
            If Not bracketed Then Return cloned.Clone()
        End If

        ' Bisection between the brackets. lowProfile keeps the latest result with fewer points
        ' than the target.
        For i As Integer = 0 To iterationCount - 1
            Dim s As Single = (sHi + sLo) / 2
            Dim fp2 = cloned.Filter(s)
            If fp2.Count = targetPointCount Then
                Return fp2
            End If
            If fp2.Count > targetPointCount Then
                sHi = s
            Else
                sLo = s
                lowProfile = fp2
            End If
        Next

        ' No tolerance hit the target exactly, so the closest result below it is returned.
        Return lowProfile
    End Function

    ''' <summary>
    ''' Decimates points, retaining points with the largest triangularized area.
    ''' </summary>
    ''' <param name="maxPoints">Best effort to filter to this number of points.</param>
    Public Function FilterByArea(maxPoints As Integer, Optional minDXDY As Double = 0.000001, Optional keepPoints As List(Of Integer) = Nothing) As Profile
        If keepPoints Is Nothing Then keepPoints = New List(Of Integer)()

        Dim cloned As Profile = CloneDedupe(minDXDY)

        Dim areas As New List(Of Double)

        For i As Integer = 0 To cloned.Count - 1
            ' keepPoints indexes refer to the de-duplicated clone, not to this profile.
            Dim area = GetArea(i, cloned, keepPoints)
            areas.Add(area)
        Next

        ' Removes the point with the smallest triangle one at a time. Strict < means the first of
        ' equal areas goes. Only the two new neighbours are rescored, and any MaxValue entries
        ' stay protected.
        While cloned.Count > maxPoints
            Dim minI As Integer = 0
            For i As Integer = 1 To cloned.Count - 1
                If areas(i) < areas(minI) Then minI = i
            Next
            If areas(minI) = Double.MaxValue Then Exit While
            cloned.RemoveAt(minI)
            areas.RemoveAt(minI)
            If areas(minI - 1) < Double.MaxValue Then areas(minI - 1) = GetArea(minI - 1, cloned)
            If areas(minI) < Double.MaxValue Then areas(minI) = GetArea(minI, cloned)
        End While
        Return cloned
    End Function
    Private Function GetArea(i As Integer, pf As Profile, Optional keepPoints As List(Of Integer) = Nothing) As Double
        If keepPoints Is Nothing Then keepPoints = New List(Of Integer)()

        ' End points and kept indices get Double.MaxValue, so FilterByArea never selects them for
        ' removal.
        If i = 0 OrElse i = pf.Count - 1 Then Return Double.MaxValue
        If keepPoints.Contains(i) Then Return Double.MaxValue

        ' Half the absolute cross product is the triangle area. For (0,0),(1,1),(2,0) this gives
        ' |2 - 0| / 2 = 1. Collinear points give 0 and are removed first.
        Return Math.Abs(pf(i - 1).Y * pf(i).X + pf(i).Y * pf(i + 1).X + pf(i + 1).Y * pf(i - 1).X - _
                        (pf(i - 1).X * pf(i).Y + pf(i).X * pf(i + 1).Y + pf(i + 1).X * pf(i - 1).Y)) / 2
    End Function

    ''' <summary>
    ''' Changes this profile in place and returns it for chaining. Math.Round uses
    ''' round-half-to-even by default, so 2.5 at 0 places gives 2.
    ''' </summary>
    Public Function RoundData(xDP As Integer, yDP As Integer) As Profile
        For i As Integer = 0 To Count - 1
            AssignX(i, Math.Round(Me(i).X, xDP))
            AssignY(i, Math.Round(Me(i).Y, yDP))
        Next
        Return Me
    End Function

#Region "Storage, sampling and merging"
    ''' <summary>
    ''' Packs the profiles into one two-column table (station, elevation): profile i takes
    ''' counts(i) rows starting at indexes(i). A missing profile takes no rows.
    ''' </summary>
    Public Shared Sub ToInfoValues(profiles As IList(Of Profile), ByRef indexes() As Integer, ByRef counts() As Integer, ByRef infoVals(,) As Single)
        ReDim indexes(profiles.Count - 1)
        ReDim counts(profiles.Count - 1)
        Dim total As Integer = 0
        For i As Integer = 0 To profiles.Count - 1
            indexes(i) = total
            counts(i) = If(profiles(i) Is Nothing, 0, profiles(i).Count)
            total += counts(i)
        Next
        ReDim infoVals(total - 1, 1)
        For i As Integer = 0 To profiles.Count - 1
            For j As Integer = 0 To counts(i) - 1
                infoVals(indexes(i) + j, 0) = profiles(i)(j).X
                infoVals(indexes(i) + j, 1) = profiles(i)(j).Y
            Next
        Next
    End Sub

    ''' <summary>
    ''' Unpacks what ToInfoValues wrote: profile i from counts(i) rows starting at indexes(i).
    ''' </summary>
    Public Shared Function FromInfoValues(infoVals(,) As Single, indexes() As Integer, counts() As Integer) As List(Of Profile)
        Dim profiles As New List(Of Profile)(indexes.Length)
        For i As Integer = 0 To indexes.Length - 1
            Dim pf As New Profile(counts(i))
            For j As Integer = 0 To counts(i) - 1
                pf.Add(New Point2D(infoVals(indexes(i) + j, 0), infoVals(indexes(i) + j, 1)))
            Next
            profiles.Add(pf)
        Next
        Return profiles
    End Function

    ''' <summary>
    ''' The part of this profile from startStation to endStation, with points interpolated at the
    ''' two bounds where they fall between stations (see CopyRange). Stations must be increasing.
    ''' </summary>
    Public Function GetSubsectionProfileRespectBounds(startStation As Single, endStation As Single) As Profile
        Dim ret As New Profile(XUnits, YUnits)
        CopyRange(startStation, endStation, ret)
        Return ret
    End Function

    ''' <summary>
    ''' The profile as a line in the station-elevation plane (X station, Y elevation).
    ''' </summary>
    Public Function AsPolyline() As Polyline
        Dim pms As New PointMs()
        For Each pt As Point2D In Me
            pms.Add(New PointM(pt.X, pt.Y))
        Next
        Return New Polyline(pms)
    End Function

    ''' <summary>
    ''' Highest elevation from startStation to endStation, counting the values interpolated at the
    ''' two ends. Stations must be in increasing order.
    ''' </summary>
    Public Function GetHighestElevInSubsection(startStation As Single, endStation As Single) As Single
        Return SubsectionElevations(startStation, endStation).Max()
    End Function

    ''' <summary>
    ''' Lowest elevation from startStation to endStation, counting the values interpolated at the
    ''' two ends. Stations must be in increasing order.
    ''' </summary>
    Public Function GetLowestElevInSubsection(startStation As Single, endStation As Single) As Single
        Return SubsectionElevations(startStation, endStation).Min()
    End Function

    Private Function SubsectionElevations(startStation As Single, endStation As Single) As List(Of Single)
        Dim elevs As New List(Of Single) From {Query(startStation), Query(endStation)}
        For Each pt As Point2D In Me
            If pt.X > startStation AndAlso pt.X < endStation Then elevs.Add(pt.Y)
        Next
        Return elevs
    End Function

    ''' <summary>
    ''' Puts points at startStation and endStation with the elevations interpolated there (where
    ''' these lie within the profile and no point is there yet), so a later change between them
    ''' keeps the profile outside. With removeBetween, the points strictly between the two stations
    ''' are dropped. The profile is left sorted by station.
    ''' </summary>
    Public Sub InjectPointsBetweenStations(startStation As Single, endStation As Single, removeBetween As Boolean)
        If Count = 0 Then Return
        SortByStation()
        Dim first As Single = Me(0).X
        Dim last As Single = Me(Count - 1).X
        Dim added As New List(Of Point2D)
        For Each s As Single In {startStation, endStation}
            If s >= first AndAlso s <= last AndAlso Not Me.Any(Function(p) p.X = s) Then added.Add(New Point2D(s, Query(s)))
        Next
        If removeBetween Then RemoveAll(Function(p) p.X > startStation AndAlso p.X < endStation)
        AddRange(added)
        SortByStation()
    End Sub

    ''' <summary>
    ''' Over the stations of other, this profile's elevation plus other's; elsewhere this profile.
    ''' </summary>
    Public Function MergeAdd(other As Profile) As Profile
        Return Merge(other, Function(a, b) a + b, False)
    End Function

    ''' <summary>
    ''' Over the stations of other, the higher of the two elevations; elsewhere this profile.
    ''' </summary>
    Public Function MergeTakeHigher(other As Profile) As Profile
        Return Merge(other, Function(a, b) System.Math.Max(a, b), True)
    End Function

    ''' <summary>
    ''' Over the stations of other, the lower of the two elevations; elsewhere this profile.
    ''' </summary>
    Public Function MergeTakeLower(other As Profile) As Profile
        Return Merge(other, Function(a, b) System.Math.Min(a, b), True)
    End Function

    ''' <summary>
    ''' A new profile: this profile's points outside the station range of other, and inside it the
    ''' stations of both profiles (plus, with addCrossings, the stations where the two cross) with
    ''' the two elevations combined. Where this profile has no value, other's is taken. Both
    ''' profiles must be sorted by station.
    ''' </summary>
    Private Function Merge(other As Profile, combine As Func(Of Single, Single, Single), addCrossings As Boolean) As Profile
        If other Is Nothing OrElse other.Count = 0 Then Return Clone()
        If Count = 0 Then Return other.Clone()
        Dim lo As Single = other(0).X
        Dim hi As Single = other(other.Count - 1).X
        Dim stations As New SortedSet(Of Single)
        For Each pt As Point2D In Me
            If pt.X >= lo AndAlso pt.X <= hi Then stations.Add(pt.X)
        Next
        For Each pt As Point2D In other
            stations.Add(pt.X)
        Next
        Dim myFirst As Single = Me(0).X
        Dim myLast As Single = Me(Count - 1).X
        Dim valueAt = Function(s As Single) As Single
                          Dim b As Single = other.Query(s)
                          If s < myFirst OrElse s > myLast Then Return b
                          Return combine(Query(s), b)
                      End Function
        If addCrossings Then
            Dim sts As List(Of Single) = stations.ToList()
            For k As Integer = 0 To sts.Count - 2
                Dim s0 As Single = sts(k), s1 As Single = sts(k + 1)
                If s0 < myFirst OrElse s1 > myLast Then Continue For
                Dim d0 As Single = Query(s0) - other.Query(s0)
                Dim d1 As Single = Query(s1) - other.Query(s1)
                If (d0 < 0 AndAlso d1 > 0) OrElse (d0 > 0 AndAlso d1 < 0) Then stations.Add(s0 + (s1 - s0) * d0 / (d0 - d1))
            Next
        End If
        Dim ret As New Profile(XUnits, YUnits)
        For Each pt As Point2D In Me
            If pt.X < lo Then ret.Add(pt)
        Next
        For Each s As Single In stations
            ret.Add(New Point2D(s, valueAt(s)))
        Next
        For Each pt As Point2D In Me
            If pt.X > hi Then ret.Add(pt)
        Next
        Return ret
    End Function
#End Region
End Class
