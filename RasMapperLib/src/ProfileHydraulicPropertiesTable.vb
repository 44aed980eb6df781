Option Strict On
Option Explicit On

Imports System.Math
Imports OxyPlotLib
Imports RASMapperLib.Utility

Public Class ProfileHydraulicPropertiesTable

    ''' <summary>
    ''' Used in setting up a non-uniform HP Table
    ''' </summary>
    ''' <remarks>A Mann n = 0.03 is used for conveyance calcs</remarks>
    Public Structure HydraulicProperties
        Public Elevation As Single
        Public Area As Single
        Public TopWidth As Single
        Public WettedPerimeter As Single
        Public CentroidX As Single

        Public Sub New(ByVal elev As Single, ByVal a As Single,
                       ByVal tw As Single, ByVal wp As Single, ByVal centX As Single)
            Elevation = elev
            Area = a
            TopWidth = tw
            WettedPerimeter = wp
            CentroidX = centX
        End Sub

        Public Sub Clear()
            Elevation = 0
            Area = 0
            WettedPerimeter = 0
            TopWidth = 0

            CentroidX = 0
        End Sub

        ''' <summary>
        ''' A zero top width returns 0 rather than dividing.
        ''' </summary>
        Public Function HydraulicDepth() As Single
            If (TopWidth = 0) Then
                Return 0
            Else
                Return Area / TopWidth
            End If
        End Function
        ''' <summary>
        ''' A zero wetted perimeter returns 0, so Conveyance of an empty row is 0.
        ''' </summary>
        Public Function HydraulicRadius() As Single
            If (WettedPerimeter = 0) Then
                Return 0
            Else
                Return Area / WettedPerimeter
            End If
        End Function

        ''' <summary>
        ''' Manning form K = A * R^(2/3) / n. Example: A 10, WP 5 gives R 2 and K = 10 * 1.587 /
        ''' 0.03 = 529. A zero wetted perimeter gives R 0 and K 0.
        ''' </summary>
        Public Function Conveyance(Optional mannN As Single = 0.03F) As Single
            Return CSng((Area * HydraulicRadius() ^ (2 / 3)) / mannN)
        End Function
        ''' <summary>
        ''' Extends the section with vertical walls above Elevation. Example: A 10, TW 4, WP 5
        ''' raised by 1 gives area 14, WP 7, R 2, K = 741.
        ''' </summary>
        Public Function ProjectedConveyance(elevAbove As Single, Optional mannN As Single = 0.03F) As Single
            Dim dElev As Single = elevAbove - Elevation
            Dim projArea = Area + TopWidth * dElev
            Dim projWP As Single = CSng(WettedPerimeter + dElev * 2.0)
            Dim projR = projArea / projWP
            Return CSng(projArea * projR ^ (2 / 3) / mannN)
        End Function

        Public Function MidPoint(hp As HydraulicProperties,
                                 areaInter As AreaInterpolation) As HydraulicProperties
            'midpoint w/ area computed as assumption of linear ramp between 2 hp.Elev values
            Dim mid As New HydraulicProperties
            mid.Elevation = CSng((Elevation + hp.Elevation) * 0.5)
            mid.TopWidth = CSng((TopWidth + hp.TopWidth) * 0.5)
            mid.WettedPerimeter = CSng((WettedPerimeter + hp.WettedPerimeter) * 0.5)
            mid.CentroidX = CSng((CentroidX + hp.CentroidX) * 0.5)

            ' Trapezoidal area adds the average of the lower and midpoint top widths times the
            ' half rise. Example: 0 to 2 with TW 0 to 4 gives mid TW 2 and area 1, which is exact
            ' for a V. The linear mean of areas 0 and 4 would give 2.
            If (areaInter = AreaInterpolation.Linear) Then
                mid.Area = CSng((Area + hp.Area) * 0.5)
            ElseIf (Elevation < hp.Elevation) Then
                Dim dElev As Single = mid.Elevation - Elevation
                mid.Area = CSng(Area + (TopWidth + mid.TopWidth) * 0.5 * dElev)
            Else
                Dim dElev As Single = mid.Elevation - hp.Elevation
                mid.Area = CSng(hp.Area + (hp.TopWidth + mid.TopWidth) * 0.5 * dElev)
            End If
            Return mid
        End Function

        Public Overrides Function ToString() As String
            Return "el=" & Format(Elevation, "") & " " &
                "a=" & Format(Area, "") & " " &
                "tw=" & Format(TopWidth, "") & " " &
                "wp=" & Format(WettedPerimeter, "") & " " &
                "cx=" & CentroidX
        End Function

        Public Enum AreaInterpolation
            Linear
            Trapazoidal
        End Enum
    End Structure
    Private Structure InterpolateProperties
        Public AboveFrac As Single
        Public BelowFrac As Single
        Public ElevDelta As Single

        Public Sub New(elev As Single, belowHP As HydraulicProperties, aboveHP As HydraulicProperties)
            ElevDelta = elev - belowHP.Elevation
            ' The two elevations must differ. An elev outside the pair gives fractions outside 0
            ' to 1, which extrapolates.
            AboveFrac = ElevDelta / (aboveHP.Elevation - belowHP.Elevation)
            BelowFrac = 1 - AboveFrac
        End Sub

        Public Function InterpolateValue(belowValue As Single,
                                         aboveValue As Single) As Single
            Return belowValue * BelowFrac + aboveValue * AboveFrac
        End Function
    End Structure

    ''' <summary>
    ''' Comparer used to sort elevations
    ''' </summary>
    Public Class ElevationComparer
        Implements IComparer(Of HydraulicProperties)

        Public Function Compare(a As HydraulicProperties, b As HydraulicProperties) As Integer Implements IComparer(Of HydraulicProperties).Compare
            Return a.Elevation.CompareTo(b.Elevation)
        End Function

    End Class
    ''' <summary>
    ''' Used by the binary search in ComputeCentroidAtArea, which needs HydrProp areas in ascending
    ''' order.
    ''' </summary>
    Public Class AreaComparer
        Implements IComparer(Of HydraulicProperties)

        Public Function Compare(a As HydraulicProperties, b As HydraulicProperties) As Integer Implements IComparer(Of HydraulicProperties).Compare
            Return a.Area.CompareTo(b.Area)
        End Function

    End Class

    ''' <summary>
    ''' HydrProp can be the same array instance as GeomProp, so changing an entry in one changes the
    ''' other.
    ''' </summary>
    Public GeomProp() As HydraulicProperties = Nothing
    'the following may be an exact copy of GeomProp for both interpolation and output
    'or a filtered table good for interpolation, but deficient for output
    Public HydrProp() As HydraulicProperties = Nothing

    ''' <summary>
    ''' Create properties at ordered sample elevations
    ''' w/ Interpolation to sample elevations where necessary to meet conditions
    ''' </summary>
    ''' <param name="kTolRatio">If this is set to 0 (or negative) no filtering is done (GeomProp=HydrProp)</param>
    Sub New(profile As Profile,
            elevTol As Single,
            kTolRatio As Single, laminarDepth As Single,
            Optional showDebugPlots As Boolean = False)

        Dim minElev As Single = profile.MinElevation
        Dim rangeElev As Single = profile.MaxElevation - minElev
        Dim topWidth As Single = profile.Last.X - profile.First.X

        ' A profile with no relief gets a flat-bottomed table: zero area, and wetted perimeter
        ' equal to the full width.
        If (rangeElev <= 0) Then
            If (laminarDepth = 0) Then
                ReDim HydrProp(0)
                HydrProp(0) = New HydraulicProperties(minElev, 0, topWidth, topWidth, CSng(topWidth * 0.5))
                GeomProp = HydrProp
            Else
                ReDim HydrProp(1)
                HydrProp(0) = New HydraulicProperties(minElev, 0, topWidth, topWidth, CSng(topWidth * 0.5))
                ' The laminar row is a rectangle of the full width times laminarDepth.
                HydrProp(1) = New HydraulicProperties(minElev + laminarDepth,
                                                       topWidth * laminarDepth,
                                                       topWidth, topWidth, CSng(topWidth * 0.5))
            End If
            GeomProp = HydrProp
            Exit Sub
        End If

        '-----------------
        'Compute the sample elevations and corresponding hydraulic properties
        Dim sampleElevations() As Single = ComputeSampleElevations(profile, minElev, laminarDepth, elevTol)
        GeomProp = ComputeProfileHydraulicProperties(profile, sampleElevations)

        ' NaN fails every comparison, so it is tested separately to mean no filtering.
        If (kTolRatio <= 0) OrElse (Single.IsNaN(kTolRatio)) Then
            HydrProp = GeomProp
            Exit Sub
        End If

        If (showDebugPlots) Then Plot(profile)
        If (showDebugPlots) Then Plot(GeomProp, "Geometry")

        '-----------------
        'Perform recursive procedure to ensure the variation in properties is within tolerances
        Dim kInterpolation As New List(Of HydraulicProperties)
        kInterpolation.Add(GeomProp(0))
        ' The step from the bottom to the laminar-depth top is kept as one jump with no
        ' subdivision.
        If (laminarDepth > 0) Then
            kInterpolation.Add(GeomProp(1)) 'absolute jump near the bottom, do not continue
            For i = 2 To GeomProp.Count - 1
                EnsureHPInterpolationTolerance(elevTol, kTolRatio, GeomProp(i - 1), GeomProp(i), kInterpolation)
            Next
        Else
            For i = 1 To GeomProp.Count - 1
                EnsureHPInterpolationTolerance(elevTol, kTolRatio, GeomProp(i - 1), GeomProp(i), kInterpolation)
            Next
        End If

        If (showDebugPlots) Then Plot(kInterpolation.ToArray, "Interpolation KRatio")

        '----------------------------------------------------------
        'Generate filtered list of k values
        Dim iPropList As New List(Of HydraulicProperties)
        iPropList.Add(kInterpolation(0))
        For i = 1 To kInterpolation.Count - 1
            Dim hp As HydraulicProperties = kInterpolation(i)
            Dim prevHP As HydraulicProperties = iPropList.Last
            ' An entry is kept only when its conveyance exceeds what the last kept entry projects
            ' upward with vertical walls. Entries that the projection already covers are dropped.
            If (hp.Conveyance > prevHP.ProjectedConveyance(hp.Elevation)) Then
                ' When entries have been dropped since the last kept one, bisect between the
                ' previous and the current entry to find roughly where conveyance first overtakes
                ' the projection, and keep that point as well.
                If (prevHP.Elevation <> kInterpolation(i - 1).Elevation) Then
                    'Need to add an intermediate point
                    'Find the midpoint of pElev and hp.Elevation...
                    Dim minHP As HydraulicProperties = kInterpolation(i - 1)
                    Dim maxHP As HydraulicProperties = kInterpolation(i)
                    Dim midHP As HydraulicProperties = minHP.MidPoint(maxHP, HydraulicProperties.AreaInterpolation.Trapazoidal)
                    ' Each pass halves the bracket. It stops once the bracket is under elevTol, or
                    ' after 8 passes, when the bracket is 1/256 of its starting width.
                    For j = 1 To 8 'in case both cross-section is flat or an even power of two magnitudes
                        If (maxHP.Elevation - minHP.Elevation < elevTol) Then Exit For 'Subdivision tolerance met
                        If (midHP.Conveyance < prevHP.ProjectedConveyance(midHP.Elevation)) Then
                            minHP = midHP
                        Else
                            maxHP = midHP
                        End If
                        midHP = minHP.MidPoint(maxHP, HydraulicProperties.AreaInterpolation.Trapazoidal)
                    Next
                    iPropList.Add(midHP)
                End If
                iPropList.Add(hp)
            End If
        Next
        FilterOnConveyance(kTolRatio, iPropList)
        If (showDebugPlots) Then Plot(iPropList.ToArray, "Filtered")

        '----------------------------------------------------
        'Need to extend hydraulic properties so that top area and topwidth integrate at at least 1 foot (or meter) of rise
        If (iPropList.Last.TopWidth < kInterpolation.Last.TopWidth) Then
            Dim dElev As Single = 1.0!
            Dim topBanksArea As Single = dElev * topWidth
            Dim topBanks As HydraulicProperties = kInterpolation.Last
            Dim belowBank As HydraulicProperties
            ' Each pass raises the top entry by one unit with vertical walls. Area grows by the
            ' full profile width while top width and wetted perimeter stay fixed. It stops once
            ' its conveyance beats the projection from the last kept entry, and that bracket is
            ' then bisected as above.
            Do
                belowBank = topBanks
                topBanks.Elevation += dElev
                topBanks.Area += topBanksArea
                If (topBanks.Conveyance > iPropList.Last.ProjectedConveyance(topBanks.Elevation)) Then Exit Do
            Loop
            Dim midHP As HydraulicProperties = belowBank.MidPoint(topBanks, HydraulicProperties.AreaInterpolation.Trapazoidal)
            For j = 1 To 8 'In case both cross-section is flat or an even power of two magnitudes
                If (topBanks.Elevation - belowBank.Elevation < elevTol) Then Exit For 'Subdivision tolerance met
                If (midHP.Conveyance < iPropList.Last.ProjectedConveyance(midHP.Elevation)) Then
                    belowBank = midHP
                Else
                    topBanks = midHP
                End If
                midHP = belowBank.MidPoint(topBanks, HydraulicProperties.AreaInterpolation.Trapazoidal)
            Next
            iPropList.Add(midHP)
        End If

        If (showDebugPlots) Then Plot(iPropList.ToArray, "Modified for Hydraulics")

        HydrProp = iPropList.ToArray
    End Sub

    ''' <summary>
    ''' Compute the sample elevation that should be used.  
    ''' All elevation points in the profile data should be a sample elevation
    ''' </summary>
    Private Function ComputeSampleElevations(profile As Profile, minElev As Single, laminarDepth As Single, elevTol As Single) As Single()
        Dim elevations As New List(Of Single)
        elevations.Add(minElev)
        If (laminarDepth > 0) Then
            elevations.Add(minElev + laminarDepth)
        End If

        'Capture elevations of all profile points
        For i = 0 To profile.Count - 1
            If (laminarDepth > 0) And (profile(i).Y < minElev + laminarDepth) Then
                'Only paying attention to the top area of the table, so ignore this
                Continue For
            End If

            'All profile elevations (or a slighly higher one if the profile elevation did not represent a change in area) 
            'to be sample elevation are captured here.  This is important for computing HP below.

            'If the elevation of this point is within tolerance of the prior profile point
            'with a different elevation, use a slightly higher elevation
            'This is only done to capture the area difference
            'across a nearly vertical drop (<= elevTol)
            'in the cross section, not to skip a sample elevation.
            If (i > 0) AndAlso (Abs(profile(i).Y - profile(i - 1).Y) <= elevTol) Then
                ' Two consecutive points within elevTol of each other give a sample just above the
                ' higher one, so the area across the near-vertical step is captured.
                elevations.Add(System.Math.Max(profile(i).Y, profile(i - 1).Y) + elevTol)
            Else
                elevations.Add(profile(i).Y)
            End If
        Next

        'Sort the elevations
        elevations.Sort()
        Dim sElevations = New List(Of Single)(elevations.Count)
        'Take the elevation at the bottom of the profile, or the top of the laminar depth zone if non-zero.
        sElevations.Add(elevations(0))
        'Toss extra points that don't add much more vertical resolutions (with a small buffer!)
        Dim limCheck As Single = elevTol * 0.99999! '0.01% elevTol difference to keep a point (buffer for precision problem)
        For i = 1 To elevations.Count - 1
            If (elevations(i) > sElevations.Last + limCheck) Then
                sElevations.Add(elevations(i))
            End If
        Next

        ' If the highest elevation was dropped as a near duplicate, a sample elevTol above it is
        ' added so the top of the profile is covered.
        If (sElevations.Last < elevations.Last) Then sElevations.Add(elevations.Last + elevTol)

        'I'll tolerate an extra point to ensure that everything up to the sample elevations is included
        Return sElevations.ToArray
    End Function

    ''' <summary>
    ''' Invariant driven algorithm for computing profile properties
    ''' To be variant driven would iterate elevations in the outer loop and the profile in the inner
    ''' </summary>
    Private Function ComputeProfileHydraulicProperties(profile As Profile,
                                                       elevations() As Single) As HydraulicProperties()
        Dim ret(elevations.Count - 1) As HydraulicProperties

        Dim lastKnownCX As Single
        For i = 0 To elevations.Count - 1
            ret(i).Elevation = elevations(i)
        Next

        For i = 1 To profile.Count - 1
            Dim ls As Point2D = profile(i - 1)
            Dim rs As Point2D = profile(i)
            ' An undefined point removes both segments that touch it.
            If ls.IsUndefined OrElse rs.IsUndefined Then Continue For

            Dim leftX As Single = ls.X
            Dim rightX As Single = rs.X


            Dim dx As Single = rightX - leftX
            Dim deltaXC As Single = CSng(leftX + dx * 0.5)

            'Compute area lower roughly by thirds
            If (ls.Y = rs.Y) Then 'special handling for projected flat segments
                Dim flElev As Single = ls.Y
                For j = 0 To ret.Count - 1
                    Dim nativeElev As Single = ret(j).Elevation
                    ' Rows below the flat segment get nothing. A row exactly at its elevation
                    ' counts only when it is the first row, which adds width and perimeter with
                    ' zero area so the bottom entry carries a top width.
                    If (nativeElev < flElev) Then
                        Continue For
                    ElseIf (nativeElev > flElev OrElse j = 0) Then
                        'j = 0 allowed to equal a <= the bottom of the channel (this is important for accurrate intial Area, CentroidX)

                        'elevation is > point (or j = 0)... small contribution to A and cx
                        'add a full dx as the depth is > 0
                        Dim deltaA As Single = (nativeElev - flElev) * dx
                        Dim deltaAC As Single = deltaA * deltaXC

                        ret(j).Area += deltaA
                        ret(j).TopWidth += dx
                        ret(j).WettedPerimeter += dx
                        ret(j).CentroidX += deltaAC
                    End If
                Next
            Else 'sloping section...
                Dim lowY, highY As Single
                Dim slopedL2R As Boolean
                If (ls.Y < rs.Y) Then
                    'Sloping up from Left to Right
                    lowY = ls.Y
                    highY = rs.Y
                    slopedL2R = True
                Else
                    'Sloping up from Right to Left
                    lowY = rs.Y
                    highY = ls.Y
                    slopedL2R = False
                End If

                Dim wp As Single = ls.DistanceTo(rs)
                Dim maxDe As Single = highY - lowY

                'Computing triangle portion
                'Constant across each delta Y
                Dim rectA As Single = dx * (highY - lowY) * 0.5!

                For j = 0 To ret.Count - 1
                    Dim nativeElev As Single = ret(j).Elevation

                    If nativeElev <= lowY Then
                        Continue For
                    ElseIf nativeElev >= highY Then
                        'elevation is above entire segment... greatest contribution to A and cx... just add area and cx
                        'Compute rectangular portion
                        Dim deltaY As Single = nativeElev - highY
                        Dim rectArea As Single = dx * deltaY
                        Dim deltaA As Single = rectA + rectArea

                        ret(j).Area = ret(j).Area + deltaA
                        ret(j).TopWidth += dx
                        ret(j).WettedPerimeter += wp
                        If (slopedL2R) Then
                            ' For a segment rising left to right, the wet triangle has its
                            ' vertical side above the low left end, so its centroid is dx/3 from
                            ' leftX. The rectangle above highY is centred at deltaXC. CentroidX
                            ' holds first moments (area times station) until the final loop
                            ' divides by area.
                            ret(j).CentroidX += rectArea * deltaXC + rectA * (leftX + dx / 3)
                        Else
                            ret(j).CentroidX += rectArea * deltaXC + rectA * (rightX - dx / 3)
                        End If
                    Else
                        'within the wall segment
                        Dim deltaY As Single = nativeElev - lowY
                        ' A partly wet segment uses a similar triangle scaled by trap = deltaY /
                        ' maxDe. Example: segment (0,0)-(4,2) at elevation 1 gives trap 0.5, width
                        ' 2, area 1, wetted perimeter 0.5 * sqrt(20) = 2.24, and a moment about
                        ' station 2/3.
                        Dim trap As Single = deltaY / maxDe
                        Dim trapEffWidth As Single = dx * trap
                        Dim trapArea As Single = trapEffWidth * deltaY * 0.5!
                        Dim deltaA As Single = trapArea
                        ret(j).Area = ret(j).Area + deltaA
                        ret(j).TopWidth += trapEffWidth
                        ret(j).WettedPerimeter += trap * wp
                        If (slopedL2R) Then
                            ret(j).CentroidX = ret(j).CentroidX + deltaA * (leftX + trapEffWidth / 3)
                        Else
                            ret(j).CentroidX = ret(j).CentroidX + deltaA * (rightX - trapEffWidth / 3)
                        End If
                    End If
                Next
            End If
        Next

        'Convert cx to actual station value and carry the last known value toward the bottom
        For i = ret.Count - 1 To 0 Step -1
            ' Walking from the top down turns moments into stations. Rows with no area take the
            ' centroid of the nearest row above them, or 0 if the top row has no area.
            If (ret(i).Area > 0) Then
                ret(i).CentroidX = ret(i).CentroidX / ret(i).Area
                lastKnownCX = ret(i).CentroidX
            Else
                ret(i).CentroidX = lastKnownCX
            End If
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Algorithm used to determine non-uniform hydraulic properties tables
    ''' </summary>
    ''' <param name="elevTol">Tolerance (delta elevation) at which interpolated values are assumed accurate (positive, $gt; 0)
    ''' Interpolated elevations less than elevTol (or equal to) from a calculated property are not calculated.  
    ''' They are just replicated.
    ''' </param>
    ''' <param name="kTolRatio">Tolerance ratio for conveyance (positive, $gt; 0)</param>
    ''' <param name="minHP">The minimum hydraulic properties that can be included (can be the bottom of the cross section)</param>
    ''' <param name="maxHP">The maximum hydraulic properties that can be excluded (can be the top of the cross section)</param>
    ''' <param name="hydrProp">List of hydraulic properties that have been determined so  far</param>
    Private Sub EnsureHPInterpolationTolerance(elevTol As Single, kTolRatio As Single,
                                               minHP As HydraulicProperties, maxHP As HydraulicProperties,
                                               hydrProp As List(Of HydraulicProperties))
        Dim minK As Single = minHP.Conveyance
        Dim maxK As Single = maxHP.Conveyance
        Dim deltaElev As Single = maxHP.Elevation - minHP.Elevation
        ' Subdivide only where conveyance rises across an interval wider than elevTol. Otherwise
        ' only the upper end is kept.
        If (minK < maxK) And (deltaElev > elevTol) Then
            'At least 1 more table entry should be evaluated...

            'Look at the midpoint interpolated value...
            Dim targetK As Single = CSng((minK + maxK) * 0.5)
            Dim midHp As HydraulicProperties = minHP.MidPoint(maxHP, HydraulicProperties.AreaInterpolation.Trapazoidal)
            ' Both halves are refined further. The midpoint itself is not added, only the
            ' upper ends of the sub-intervals.
            If (ConveyanceTolRatio(targetK, midHp.Conveyance) > kTolRatio) Then
                EnsureHPInterpolationTolerance(elevTol, kTolRatio, minHP, midHp, hydrProp)
                EnsureHPInterpolationTolerance(elevTol, kTolRatio, midHp, maxHP, hydrProp)
                Return
            End If
        End If
        ' Appending after the recursion keeps the list in ascending elevation. The caller adds the
        ' first entry, and each call adds only its upper end.
        hydrProp.Add(maxHP)
    End Sub

    Public Function InterpolateConveyance(elev As Single, belowHP As HydraulicProperties, aboveHP As HydraulicProperties) As Single
        Dim ip As New InterpolateProperties(elev, belowHP, aboveHP)
        Return ip.InterpolateValue(belowHP.Conveyance, aboveHP.Conveyance)
    End Function

    Private Function InterpolateHPGeometrically(elev As Single, belowHP As HydraulicProperties, aboveHP As HydraulicProperties) As HydraulicProperties
        Dim ip As New InterpolateProperties(elev, belowHP, aboveHP)
        Dim newTopWidth As Single = ip.InterpolateValue(belowHP.TopWidth, aboveHP.TopWidth)
        Dim newWettedPerimeter As Single = ip.InterpolateValue(belowHP.WettedPerimeter, aboveHP.WettedPerimeter)
        Dim newCentroidX As Single = ip.InterpolateValue(belowHP.CentroidX, aboveHP.CentroidX)

        Dim newArea As Single = CSng(belowHP.Area + belowHP.TopWidth * ip.ElevDelta + (newTopWidth - belowHP.TopWidth) * ip.ElevDelta * 0.5)
        Return New HydraulicProperties(elev, newArea, newTopWidth, newWettedPerimeter, newCentroidX)
    End Function

    Private Function ConveyanceTolRatio(basek As Single, compareK As Single) As Single
        ' Relative to basek, e.g. 100 against 95 gives 0.05. basek must be nonzero.
        Return Abs(basek - compareK) / basek
    End Function

    ''' <summary>
    ''' filter the HP(elev) so that each point varies by no more than kTolRatio
    ''' </summary>
    Private Sub FilterOnConveyance(KTolRatio As Single, HPs As List(Of HydraulicProperties))
        Dim keepIndex As New List(Of Integer)(HPs.Count)

        Dim firstPoint As Integer = 0
        Dim lastPoint As Integer = HPs.Count - 1

        keepIndex.Add(firstPoint)
        keepIndex.Add(lastPoint)

        ' The first and last entries are always kept. keepIndex is unordered, so it is turned into
        ' a mask below.
        FilterDouglasPeuckerRamer(firstPoint, lastPoint, KTolRatio, HPs, keepIndex)
        If (keepIndex.Count <> HPs.Count) Then
            Dim keepPoint(HPs.Count - 1) As Boolean
            For Each k In keepIndex
                keepPoint(k) = True
            Next

            ' curPt counts the entries removed so far, and each kept entry moves down by that
            ' count.
            Dim curPt As Integer = 0
            For i = 0 To HPs.Count - 1
                If (keepPoint(i)) Then
                    If (curPt > 0) Then
                        HPs(i - curPt) = HPs(i)
                    End If
                Else
                    curPt += 1
                End If
            Next
            HPs.RemoveRange(HPs.Count - curPt - 1, curPt)
        End If
    End Sub
    Private Sub FilterDouglasPeuckerRamer(first As Integer, last As Integer, KTolRatio As Single, HPs As List(Of HydraulicProperties), keepIndex As List(Of Integer))
        If (last - first <= 1) Then Exit Sub

        Dim maxDeltaK As Single = 0
        Dim maxDeltaKIndex As Integer = 0

        For pt As Integer = first + 1 To last - 1
            Dim hp As HydraulicProperties = HPs(pt)
            Dim projK As Single = InterpolateConveyance(hp.Elevation, HPs(first), HPs(last))
            ' The deviation is measured relative to the entry's own conveyance, not the
            ' interpolated one.
            Dim deltaK As Single = ConveyanceTolRatio(hp.Conveyance, projK)
            If (deltaK > maxDeltaK) Then
                maxDeltaK = deltaK
                maxDeltaKIndex = pt
            End If
        Next

        ' Split at the worst entry and refine each side. Entries within tolerance of the chord are
        ' dropped.
        If (maxDeltaK > KTolRatio) Then
            keepIndex.Add(maxDeltaKIndex)
            FilterDouglasPeuckerRamer(first, maxDeltaKIndex, KTolRatio, HPs, keepIndex)
            FilterDouglasPeuckerRamer(maxDeltaKIndex, last, KTolRatio, HPs, keepIndex)
        End If
    End Sub

    Public Function ComputeCentroidAtArea(areaFraction As Single) As Single
        Dim maxArea As Single = HydrProp.Last.Area
        Dim targetArea As Single = maxArea * areaFraction
        ' A target area at or below the first entry returns the bottom centroid.
        If (targetArea <= HydrProp.First.Area) Then
            Return HydrProp.First.CentroidX
        End If
        Dim key As New HydraulicProperties(0, targetArea, 0, 0, 0)
        Dim idx As Integer = Array.BinarySearch(HydrProp, key, New AreaComparer)
        If (idx >= 0) Then
            Return HydrProp(idx).CentroidX
        ElseIf (idx < 0) Then
            'Interpolate between idx-1 and idx element
            idx = Not idx
            Dim frac As Single = (targetArea - HydrProp(idx - 1).Area) / (HydrProp(idx).Area - HydrProp(idx - 1).Area)
            Dim rfrac As Single = 1.0F - frac
            Return HydrProp(idx).CentroidX * frac + HydrProp(idx - 1).CentroidX * rfrac
        End If
        Return HydrProp.First.CentroidX
    End Function

    Public Sub ToImmediateWindow(title As String, HP() As HydraulicProperties)

        For i = 0 To HP.Count - 1

        Next

    End Sub

    Private Sub Plot(profile As Profile)
        ' Invoke runs the plotting on the thread that owns SharedData.RasMapper, as Windows Forms
        ' controls require.
        SharedData.RasMapper.Invoke(Sub()
                                        Dim p As New PlotXY("Profile Plot", False, "Station", "Elevation", True, -1)
                                        p.AddSeriesXY("Profile", profile)
                                        p.Show()
                                    End Sub)
    End Sub

    Private Sub Plot(HD() As HydraulicProperties, title As String)
        Dim elevation(HD.Count - 1) As Single
        Dim area(HD.Count - 1) As Double
        Dim topWdith(HD.Count - 1) As Double
        Dim wp(HD.Count - 1) As Double
        Dim effW(HD.Count - 1) As Double
        Dim cx(HD.Count - 1) As Double
        Dim hr(HD.Count - 1) As Double
        Dim hydDepth(HD.Count - 1) As Double
        Dim kN30(HD.Count - 1) As Double
        For i = 0 To HD.Count - 1
            elevation(i) = HD(i).Elevation
            area(i) = HD(i).Area
            topWdith(i) = HD(i).TopWidth
            wp(i) = HD(i).WettedPerimeter
            cx(i) = HD(i).CentroidX
            hr(i) = HD(i).HydraulicRadius
            hydDepth(i) = HD(i).HydraulicDepth
            kN30(i) = HD(i).Conveyance

            If (i = 0) Then
                effW(i) = HD(i).TopWidth
            Else
                ' Effective width is the finite-difference dA/dElev. The first entry has no
                ' interval below it, so it uses its top width.
                effW(i) = (HD(i).Area - HD(i - 1).Area) / (HD(i).Elevation - HD(i - 1).Elevation)
            End If
        Next
        SharedData.RasMapper.Invoke(Sub()
                                        Dim p2 As New PlotXY(title & " - Area", False, "Area", "Elevation", True, -1)
                                        p2.AddSeriesXY("Area", area, elevation)
                                        p2.Show()

                                        p2 = New PlotXY(title & " - Top Width, Wetted Perimeter, Effective Width and Centroid", False, "Length/Distance", "Elevation", True, -1)
                                        p2.AddSeriesXY("Top Width", topWdith, elevation)
                                        p2.AddSeriesXY("Wetted Perimeter", wp, elevation)
                                        p2.AddSeriesXY("Effective Width", effW, elevation)
                                        p2.AddSeriesXY("Centroid Station", cx, elevation)
                                        p2.Show()

                                        p2 = New PlotXY(title & " - HR and HD", False, "Length", "Elevation", True, -1)
                                        p2.AddSeriesXY("Hydraulic Radius", hr, elevation)
                                        p2.AddSeriesXY("Hydraulic Depth", hydDepth, elevation)
                                        p2.Show()

                                        Dim p = New PlotXY(title & " - Conveyance", False, "Conveyance", "Elevation", True, -1)
                                        p.AddSeriesXY("Conveyance", kN30, elevation)
                                        Dim infExpk(1) As Double
                                        Dim infExpElev(1) As Single
                                        For i = 0 To HD.Count - 2
                                            infExpElev(0) = HD(i).Elevation
                                            infExpElev(1) = HD(i + 1).Elevation
                                            infExpk(0) = HD(i).Conveyance
                                            ' Each pair gets a short segment showing the
                                            ' vertical-wall projection the filter compares
                                            ' against.
                                            infExpk(1) = HD(i).ProjectedConveyance(HD(i + 1).Elevation)
                                            p.AddSeriesXY("Conveyance - Projected", infExpk, infExpElev)
                                        Next
                                        p.Show()

                                    End Sub)
    End Sub


End Class
