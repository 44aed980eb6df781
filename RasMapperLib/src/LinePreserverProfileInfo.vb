''' <summary>
''' Class used to adjust a profile that is typically computed to "slope" the cross section to preserve the line
''' </summary>
''' <remarks>This class gets the same tinfo as the original XS gets (which uses points along the line spaced by the terrain-resolution.
''' The benefit of this that the profile points exactly match the line - the drawback is extra points may need to be interpolated so that
''' the line in under-sampled in the profile.  On the contrary, with the cross section resampling option, the points may not match the line, but
''' the line is well sampled by the samples at each regular station as they are generated.  This is how much of the profile computation process
''' is performed by RasMapper already (before our sloped change), but what we want (for consistency with the original RASMapper culvert groups)
''' is to get the best of both worlds - that points are well sampled, but also use the profile points from the original cross section profile.</remarks>
Public Class LinePreserverProfileInfo
    Implements IProfileInfo

    Private _profile As Profile
    Private _xsLayer As RASXS
    Private _xsid As Integer
    Private _xsSubset As XSProfileFromElevationPoints.XSSubSet
    ''' <summary>
    ''' The original Cross section profile (un-exaggerated).
    ''' </summary>
    ''' <remarks>Saving this allows us to adjust the cross section "exaggeration" on the fly if we want.</remarks>
    Private _origXSProfile As Profile
    ''' <summary>
    ''' The original station and elevation of the left and right bank points (a tuple with item1 = station of left bank, item2= station of the right bank)
    ''' </summary>
    ''' <remarks>This is tracked separately from the original profile, since that information may be lost when turned into a profile and may be more accurate
    ''' when tracked directly</remarks>
    Private _origXSBankPointStaElev As Tuple(Of Single, Single)
    ''' <summary>
    ''' The original polyline of the cross section (which has the additional points)
    ''' </summary>
    ''' <remarks> The polyline points are more tightly sampled than the profile points (particularly
    ''' when the cross section resampling factor is 1.0 - which is default for SWE.  In this case, if
    ''' we want to re-create cross section within the bank stations (as the channel), we want to sample
    ''' the cross section polyline and copy over profile elevations as we come across them in the original
    ''' profile.</remarks>
    Private _origXSPolyline As Polyline

    ''' <summary>
    ''' Determines the subset of the XS to compute samples over.
    ''' </summary>
    Public ReadOnly Property XSSubset As XSProfileFromElevationPoints.XSSubSet
        Get
            Return _xsSubset
        End Get
    End Property

    ''' <summary>
    ''' Captures the bank stations, a point copy of the polyline and a copy of the current profile.
    ''' Later edits to the cross section therefore do not change this baseline.
    ''' </summary>
    Public Sub New(xsLayer As RASXS, xsid As Integer, xsSubset As XSProfileFromElevationPoints.XSSubSet)
        _xsLayer = xsLayer
        _xsid = xsid
        _xsSubset = xsSubset
        _origXSBankPointStaElev = New Tuple(Of Single, Single)(_xsLayer.GetLeftBankStation(xsid), _xsLayer.GetRightBankStation(xsid))

        _origXSPolyline = New Polyline(_xsLayer(xsid).CopyPoints)

        Dim p As Profile = _xsLayer.GetProfile(_xsid)
        _origXSProfile = New Profile
        For Each pts In p
            _origXSProfile.Add(pts)
        Next
    End Sub

    Public ReadOnly Property Count As Integer Implements IProfileInfo.Count
        Get
            ' Reads the cached profile only, and returns 0 until GetProfile has run.
            If _profile IsNot Nothing Then Return _profile.Count
            Return 0
        End Get
    End Property
    Public ReadOnly Property FirstStation As Single Implements IProfileInfo.FirstStation
        Get
            If _profile IsNot Nothing Then Return _profile.FirstStation
            Return 0.0!
        End Get
    End Property
    Public ReadOnly Property LastStation As Single Implements IProfileInfo.LastStation
        Get
            If _profile IsNot Nothing Then Return _profile.LastStation
            Return CSng(_xsLayer.GetPolyline(_xsid).Length)
        End Get
    End Property
    Public ReadOnly Property ShouldAdjustToZeroStationing As Boolean
        Get
            ' Over-bank profiles keep the original stationing instead of shifting to zero.
            If _xsSubset = XSProfileFromElevationPoints.XSSubSet.OverBanksOnly Then Return False
            Return True
        End Get
    End Property

    Public Sub SetStationingOffset(offsetValue As Single) Implements IProfileInfo.SetStationingOffset
        'not used.
    End Sub

    Private Function XSSubsetDiffers() As Boolean
        Select Case _xsSubset
            Case XSProfileFromElevationPoints.XSSubSet.EntireXS
            Case XSProfileFromElevationPoints.XSSubSet.ChannelOnly
            Case XSProfileFromElevationPoints.XSSubSet.OverBanksOnly
            Case Else
        End Select
        Return True
    End Function
    Public Sub InvalidateProfile()
        _profile = Nothing
    End Sub
    Public Function ProfileNeedsUpdate() As Boolean
        ' Only InvalidateProfile forces a recompute, and edits to the cross section are not
        ' detected here.
        If _profile Is Nothing Then Return True
        Return False
    End Function

    Private Sub ComputeProfileIfNeeded()
        If ProfileNeedsUpdate() Then ComputeProfile()
    End Sub
    Private Sub ComputeProfile()
        'Sample the cross section and copy-over the profile elevations if the profile is within the training extents
        Dim bl As Polyline = _xsLayer.GetPolyline(_xsid)
        Dim lppt As PointM = _xsLayer.GetLeftBankPoint(_xsid)
        ' The current bank points are projected onto the current line to get their distances along
        ' it. The original bank stations come from construction.
        Dim pOnPline As PointOnPolyline = bl.NearestPointOnPolyline(lppt)
        Dim newLpDist As Double = _xsLayer.GetPolyline(_xsid).DistanceAlong(pOnPline)
        Dim origBankLeft As Single = _origXSBankPointStaElev.Item1 'Use the original line, not AXIS.

        Dim rppt As PointM = _xsLayer.GetRightBankPoint(_xsid)
        Dim rpOnPLine As PointOnPolyline = bl.NearestPointOnPolyline(rppt)
        Dim newRpDist As Double = _xsLayer.GetPolyline(_xsid).DistanceAlong(rpOnPLine)
        Dim origBankRight As Single = _origXSBankPointStaElev.Item2

        ' For EntireXS neither check runs, so the linear-reference branch is always taken.
        Dim areSame As Boolean = True
        If _xsSubset = XSProfileFromElevationPoints.XSSubSet.ChannelOnly Then
            Dim origChanWidth As Single = origBankRight - origBankLeft
            Dim newChanWidth As Double = newRpDist - newLpDist
            ' Uses a 1% tolerance: an original channel width of 200 accepts new widths from 198 to
            ' 202.
            If Math.Abs(origChanWidth - newChanWidth) > (origChanWidth * 0.01) Then areSame = False
        ElseIf _xsSubset = XSProfileFromElevationPoints.XSSubSet.OverBanksOnly Then
            ' Overbank width is the left bank station plus the distance from the right bank to the
            ' line end. Example: length 500 with banks at 150 and 350 gives 300, with a tolerance
            ' of 3.
            Dim origOverbankWidth = origBankLeft + (_origXSPolyline.Length - origBankRight)
            Dim newOverbankWidth = newLpDist + (_xsLayer.GetPolyline(_xsid).Length - newRpDist)
            If Math.Abs(origOverbankWidth - newOverbankWidth) > (origOverbankWidth * 0.01) Then areSame = False
        End If

        If areSame Then 'We can use the measurement like a linear reference measure since we didn't change the bank locations.
            'Use the original xs profile.
            Dim newProfile As New Profile

            'Sample the xs line getting the "new" values for the stationing.  This will make sure
            'points are well sampled in the channel, then sub-sample as needed.
            'These points will be constrained within the bank stations of the original cross section.
            Dim xsInfo As IProfileInfo = _xsLayer.GetProfileProperties(_xsid)
            ' The profile settings are switched only long enough to read the terrain profile, then
            ' restored. GetProfile must sit between these two calls.
            _xsLayer.SetProfileTrackTerrain(_xsid) 'This causes profile data to be re-computed within the bank stations.
            Dim newXSProfileComputed As Profile = _xsLayer.GetProfile(_xsid)
            _xsLayer.SetProfileProperties(_xsid, xsInfo) 'Restore previous settings (relevant if the stored XS Profile is different from the resample profile).

            ' Add points
            For Each pts In newXSProfileComputed
                ' Keeps computed terrain points on the side not being replaced. For EntireXS no
                ' computed points are kept.
                If _xsSubset = XSProfileFromElevationPoints.XSSubSet.ChannelOnly Then
                    If pts.X < newLpDist OrElse pts.X > newRpDist Then
                        newProfile.Add(pts.X, pts.Y) 'Add original points that are outside of the bank locations represented by the adjusted cross section profile.
                    End If
                ElseIf _xsSubset = XSProfileFromElevationPoints.XSSubSet.OverBanksOnly Then
                    If pts.X >= newLpDist AndAlso pts.X <= newRpDist Then
                        newProfile.Add(pts.X, pts.Y) 'Add original points that are inside of the bank locations represented by the adjusted cross section profile.
                    End If
                End If
            Next

            'Copy elevations from the original cross section where we can.
            Dim lastStation As Double = 0.0
            Dim pointMovedByAGivenAmount As Boolean = False
            ' Offset from original to new stationing. Example: left bank moved from 150 to 170
            ' gives an offset of 20, so an original point at 160 lands at 180.
            Dim baseStationInNew As Double = newLpDist - origBankLeft
            Dim adjustedStaforComp As Double = 0.0

            Dim origXSStaDelta As Double
            For Each pts In _origXSProfile
                Dim copyPoint As Boolean = False
                If _xsSubset = XSProfileFromElevationPoints.XSSubSet.ChannelOnly Then
                    copyPoint = pts.X >= origBankLeft AndAlso pts.X <= origBankRight
                ElseIf _xsSubset = XSProfileFromElevationPoints.XSSubSet.OverBanksOnly Then
                    copyPoint = pts.X < origBankLeft OrElse pts.X > origBankRight
                End If
                If copyPoint Then
                    If Not pointMovedByAGivenAmount Then
                        origXSStaDelta = pts.X / _origXSPolyline.Length

                        ' The first copied point takes the offset directly, and later points add
                        ' the spacing from the previous original point, including skipped ones.
                        ' Every copied point therefore lands at baseStationInNew + its original
                        ' station.
                        adjustedStaforComp = baseStationInNew + pts.X 'spacing next profile point by the delta from the original bank station profile point
                        pointMovedByAGivenAmount = True

                        newProfile.Add(adjustedStaforComp, pts.Y)
                    Else
                        adjustedStaforComp += pts.X - lastStation
                        newProfile.Add(adjustedStaforComp, pts.Y)
                    End If
                Else
                    'Adjust by an amount if we skipped a point
                    adjustedStaforComp += (pts.X - lastStation)
                End If
                lastStation = pts.X
            Next
            ' Computed and copied points interleave, so sorting is required.
            newProfile.SortByStation()
            _profile = newProfile
        Else 'We changed the bank station locations, so our originally proffered "linear-reference-like-measurement" no longer works.
            ' The bank width changed, so original points become control points at their original
            ' map positions, each carrying its original elevation.
            Dim cPts As New ElevationControlPointLayer
            For Each pts In _origXSProfile
                Dim inBanks As Boolean = False
                If _xsSubset = XSProfileFromElevationPoints.XSSubSet.ChannelOnly Then
                    inBanks = pts.X >= origBankLeft AndAlso pts.X <= origBankRight
                ElseIf _xsSubset = XSProfileFromElevationPoints.XSSubSet.OverBanksOnly Then
                    inBanks = pts.X < origBankLeft OrElse pts.X > origBankRight
                End If
                If inBanks Then
                    Dim origPt As New Point(_origXSPolyline.PointAtDistance(pts.X).PointM)
                    cPts.AddFeature(origPt)
                    ' The elevation is set on the feature just added, so this must directly follow
                    ' AddFeature.
                    cPts.SetElevation(cPts.FeatureCount - 1, pts.Y)
                End If
            Next

            'Determine the search radius at the newly adjusted cross section point locations based on the extents
            'of the original cross section
            Dim snapDist As Double = Double.MinValue
            Dim origXSExtent = _origXSPolyline.GetExtent
            Dim newXSExtent = _xsLayer.GetPolyline(_xsid).GetExtent
            Dim dist As Double = origXSExtent.DistanceTo(newXSExtent.LowerMidside)
            If dist > snapDist Then snapDist = dist
            dist = origXSExtent.DistanceTo(newXSExtent.RightMidside)
            If dist > snapDist Then snapDist = dist
            dist = origXSExtent.DistanceTo(newXSExtent.UpperMidside)
            If dist > snapDist Then snapDist = dist
            dist = origXSExtent.DistanceTo(newXSExtent.LeftMidside)
            If dist > snapDist Then snapDist = dist
            ' The greatest midside distance is doubled and raised to at least the current line
            ' length. Example: 40 becomes 80, and with a line length of 500 the search radius is
            ' 500.
            snapDist = snapDist * 2
            snapDist = Math.Max(_xsLayer.GetPolyline(_xsid).Length, snapDist) 'In case they didn't touch the cross section ends... don't want that to effect this.

            'Get the profile information for this.
            _profile = XSProfileFromElevationPoints.ComputeProfileUsingControlPoints(_xsLayer, _xsid, cPts, snapDist, _xsSubset)
        End If
    End Sub

    Public Function GetProfile() As Profile Implements IProfileInfo.GetProfile
        ComputeProfileIfNeeded()
        Return _profile
    End Function
End Class
