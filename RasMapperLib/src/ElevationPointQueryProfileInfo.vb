''' <summary>
''' Supplies a cross-section profile built from nearby elevation control points, computing it on the
''' first GetProfile call and caching it in _profile. Each GetProfile call goes through
''' ProfileNeedsUpdate. When doOnce is False and a profile already exists, ControlPointsDiffer
''' compares the control point IDs and distances that now affect the cross section with those
''' recorded on the previous check. When an update is needed, ComputeProfile rebuilds the profile
''' through XSProfileFromElevationPoints with the same layer, distance and subset arguments.
''' Stationing is reported from zero to the cross-section polyline length.
''' </summary>
Public Class ElevationPointQueryProfileInfo
    Implements IProfileInfo
    Private _profile As Profile
    Private _doOnce As Boolean
    Private _xsLayer As RASXS
    Private _xsid As Integer
    Private _elevationPtLayer As ElevationControlPointLayer
    Private _nearDistance As Double
    Private _xsSubset As XSProfileFromElevationPoints.XSSubSet

    Public Sub New(xsLayer As RASXS, xsid As Integer, elevationPtLayer As ElevationControlPointLayer, nearDistance As Double, xsSubSet As XSProfileFromElevationPoints.XSSubSet, Optional doOnce As Boolean = True)
        _xsLayer = xsLayer
        _xsid = xsid
        _elevationPtLayer = elevationPtLayer
        _nearDistance = nearDistance
        _xsSubset = xsSubSet
        _doOnce = doOnce
    End Sub

    Public ReadOnly Property Count As Integer Implements IProfileInfo.Count
        Get
            ' Requires GetProfile to have run at least once, because only ComputeProfile assigns
            ' _profile.
            Return _profile.Count
        End Get
    End Property

    Public ReadOnly Property FirstStation As Single Implements IProfileInfo.FirstStation
        Get
            Return 0.0F
        End Get
    End Property

    Public ReadOnly Property LastStation As Single Implements IProfileInfo.LastStation
        Get
            Return CSng(_xsLayer.GetPolyline(_xsid).Length)
        End Get
    End Property

    Public ReadOnly Property ShouldAdjustToZeroStationing As Boolean
        Get
            Return True
        End Get
    End Property

    Public Sub SetStationingOffset(offsetValue As Single) Implements IProfileInfo.SetStationingOffset
        'This gets recomputed each time for the elevation point based cross sections.
    End Sub

    Public Function ProfileNeedsUpdate() As Boolean
        ' With doOnce (True by default), an existing profile is never recomputed, so control point
        ' edits made after the first computation are not picked up.
        If _profile IsNot Nothing AndAlso _doOnce Then
            Return False
        ElseIf _profile Is Nothing OrElse ControlPointsDiffer() Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Control point FIDs and their distances as found on the last check; it starts empty, so the
    ''' first comparison counts as a change.
    ''' </summary>
    Private _ctrlPtFIDSAndTheirDistances As Dictionary(Of Integer, Double) = New Dictionary(Of Integer, Double)
    Private Function ControlPointsDiffer() As Boolean
        Dim diff As Boolean = False
        Dim newCtrlPtFIDSAndTheirDistances = XSProfileFromElevationPoints.SeeIfControlPointsAffectsXS(_xsLayer, _xsid, _elevationPtLayer, _nearDistance, _xsSubset)
        If _ctrlPtFIDSAndTheirDistances.Count <> newCtrlPtFIDSAndTheirDistances.Count Then
            diff = True
        ElseIf _ctrlPtFIDSAndTheirDistances.Count = 0 Then
            ' Two empty sets also count as different, so a cross section with no affecting control
            ' points is recomputed on every check when doOnce is False.
            diff = True
        Else
            For Each kvp In _ctrlPtFIDSAndTheirDistances
                ' The counts are already equal here, so a key missing from the new set or any
                ' distance that is not exactly equal means the sets differ.
                If Not newCtrlPtFIDSAndTheirDistances.ContainsKey(kvp.Key) OrElse newCtrlPtFIDSAndTheirDistances(kvp.Key) <> _ctrlPtFIDSAndTheirDistances(kvp.Key) Then
                    diff = True
                    Exit For
                End If
            Next
        End If
        ' Stored whatever the outcome, so the next call compares against the latest query rather
        ' than the first one.
        _ctrlPtFIDSAndTheirDistances = newCtrlPtFIDSAndTheirDistances
        Return diff
    End Function

    Private Sub ComputeProfileIfNeeded()
        If ProfileNeedsUpdate() Then ComputeProfile()
    End Sub
    Private Sub ComputeProfile()
        _profile = XSProfileFromElevationPoints.ComputeProfileUsingControlPoints(_xsLayer, _xsid, _elevationPtLayer, _nearDistance, _xsSubset)
    End Sub

    Public Function GetProfile() As Profile Implements IProfileInfo.GetProfile
        ComputeProfileIfNeeded()
        Return _profile
    End Function
End Class
