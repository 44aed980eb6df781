' Wraps terrain queries along a polyline or inside a polygon so that their results are computed on
' first use and then cached. The profile class remembers which terrain produced its cached
' profile. It recomputes whenever the current terrain, either its own or the geometry layer's, is
' a different object, and it can round and then thin each profile before caching it. GetProfiles
' gathers the stale profiles of many infos into one terrain call and post-processes them in
' parallel. The volume class builds its elevation-volume table once and keeps it.
#Region "Terrain Profiling"
Public Class TerrainQueryProfileInfo
    Implements IProfileInfo
    Private _stationOffset As Single = 0
    Private _geomLayer As RasMapperLib.RASGeometry
    ''' <summary>
    ''' Holds the terrain passed to the constructor. After each profile update it is overwritten
    ''' with the current terrain, and from then on it records which terrain the cached profile came
    ''' from.
    ''' </summary>
    Private _trLayer As TerrainLayer
    Private _pline As Polyline
    Private _profile As Profile
    Private _filterTolerance As Double
    ''' <summary>
    ''' Zero means no point-count thinning; AttachFilterer sets a positive value.
    ''' </summary>
    Private _pointCountFilter As Integer = 0
    ''' <summary>
    ''' A value of -1 turns rounding off; rounding runs only when both place counts are zero or
    ''' more.
    ''' </summary>
    Private _horizontalDecimalPlaces As Integer = -1
    Private _verticalDecimalPlaces As Integer = -1
    Public Sub New(ByVal pline As Polyline, ByVal tlayer As TerrainLayer, Optional filterTolerance As Double = 1.0 / 100.0)
        Me._pline = pline
        Me._trLayer = tlayer
        Me._filterTolerance = filterTolerance
    End Sub
    ''' <summary>
    ''' With a geometry layer, the terrain is read from the layer on every check, so swapping the
    ''' layer's terrain invalidates the cache. The tolerance, however, is read only once, here.
    ''' </summary>
    Public Sub New(ByVal pline As Polyline, ByVal geomLayer As RasMapperLib.RASGeometry)
        Me._pline = pline
        Me._geomLayer = geomLayer
        Me._filterTolerance = geomLayer.FilterToleranceZ
    End Sub
    ''' <summary>
    ''' Default if no parameter is passed is the maximum number of points on a cross section.
    ''' </summary>
    Public Sub AttachFilterer(Optional ByVal pointCount As Integer = 0)
        ' Any count of zero or less falls back to the shared cross-section point limit.
        If pointCount > 0 Then
            Me._pointCountFilter = pointCount
        Else
            Me._pointCountFilter = SharedData.MaxNumberOfPointsOnXS
        End If
    End Sub
    Public Sub AttachDecimalPlaces(ByVal horizontalDP As Integer, ByVal verticalDP As Integer)
        Me._horizontalDecimalPlaces = horizontalDP
        Me._verticalDecimalPlaces = verticalDP
    End Sub
    Public ReadOnly Property Count As Integer Implements IProfileInfo.Count
        Get
            ComputeProfileIfNeeded()
            If Me._profile Is Nothing Then
                Return 0
            Else
                Return Me._profile.Count
            End If
        End Get
    End Property
    Public ReadOnly Property FirstStation As Single Implements IProfileInfo.FirstStation
        Get
            Return 0
        End Get
    End Property
    Public ReadOnly Property LastStation As Single Implements IProfileInfo.LastStation
        Get
            Return CSng(Me._pline.Length)
        End Get
    End Property
    Public Function GetProfile() As Profile Implements IProfileInfo.GetProfile
        ComputeProfileIfNeeded()
        Return Me._profile
    End Function
    Public Function ProfileNeedsUpdate() As Boolean
        If Me._profile Is Nothing Then Return True
        ' Compares by reference, so a different terrain object forces a recompute even if it
        ' covers the same data.
        If Me.GetCurrentAssociatedTerrain Is Me.GetTerrainFromProfile Then Return False Else Return True
    End Function
    Private Sub ComputeProfileIfNeeded()
        If Me.ProfileNeedsUpdate Then
            Me.ComputeProfile()
        End If
    End Sub
    Private Sub ComputeProfile()
        Dim tlayer As TerrainLayer = Me.GetCurrentAssociatedTerrain
        Dim pf As Profile = Nothing
        ' A missing terrain or missing source files yields an empty profile in shared length units
        ' instead of failing. That profile is still cached against the current terrain, even
        ' Nothing, so it is not recut until the terrain object changes.
        If Not tlayer Is Nothing AndAlso tlayer.AllSourceFilesExist Then
            pf = tlayer.ComputeProfile(Me._pline, CSng(Me._filterTolerance))
        Else
            pf = New Profile(SharedData.LengthUnits, SharedData.LengthUnits)
        End If
        Me.SetAndFilterProfile(pf)
    End Sub
    Public Sub SetAndFilterProfile(ByVal pf As Profile)
        Me._profile = pf
        'Clean up decimal points
        If Me._horizontalDecimalPlaces >= 0 AndAlso Me._verticalDecimalPlaces >= 0 Then
            ' Rounding runs before thinning, so the point filter works on the rounded values.
            Me._profile = Me._profile.RoundData(Me._horizontalDecimalPlaces, Me._verticalDecimalPlaces)
        End If
        'Filter points
        If Me._pointCountFilter > 0 Then
            Me._profile = Me._profile.FilterXYIterative(10, Me._pointCountFilter, 0.000001)
        End If
        ' Must run last: it records the current terrain as the profile's source, so
        ' ProfileNeedsUpdate returns False until the terrain changes.
        MarkProfileUpdated()
    End Sub
    ''' <summary>
    ''' Each stale info keeps its position, because a Nothing placeholder is added and its index
    ''' recorded. All stale polylines are then cut in one call on the given terrain, or on the first
    ''' info's terrain, using the first info's tolerance. For example, if infos 0 and 2 are stale,
    ''' plines is [p0, p2] and computedProfiles(1) is written back to profiles(2).
    ''' </summary>
    Public Shared Function GetProfiles(ByVal pfInfos As List(Of RasMapperLib.TerrainQueryProfileInfo), Optional trLayer As TerrainLayer = Nothing) As List(Of Profile)
        Dim profiles As New List(Of Profile)
        Dim nonCachedProfileIndices As New List(Of Integer)
        Dim plines As New List(Of Polyline)
        For i As Integer = 0 To pfInfos.Count - 1
            Dim pfi As TerrainQueryProfileInfo = pfInfos.Item(i)
            If pfi.ProfileNeedsUpdate Then
                nonCachedProfileIndices.Add(i)
                plines.Add(pfi._pline)
                profiles.Add(Nothing)
            Else
                profiles.Add(pfi._profile)
            End If
        Next
        If nonCachedProfileIndices.Count > 0 Then
            If trLayer Is Nothing Then trLayer = pfInfos.First.GetCurrentAssociatedTerrain
            Dim computedProfiles() As Profile = trLayer.ComputeProfiles(plines, CSng(pfInfos.First._filterTolerance), Nothing)
            ' Each i handles the info and result slot at nonCachedProfileIndices(i), so every
            ' profile computed in a range goes back to the position it came from.
            Utility.Parallel.SmartFor(computedProfiles.Count,
                Sub(start, fin)
                    For i As Integer = start To fin
                        'This will do the decimal pointing and filtering
                        pfInfos.Item(nonCachedProfileIndices.Item(i)).SetAndFilterProfile(computedProfiles(i))
                        profiles.Item(nonCachedProfileIndices.Item(i)) = pfInfos.Item(nonCachedProfileIndices.Item(i)).GetProfile
                    Next
                End Sub, 100)
        End If
        Return profiles
    End Function
    Private Sub MarkProfileUpdated()
        Me._trLayer = Me.GetCurrentAssociatedTerrain
    End Sub
    Private Function GetCurrentAssociatedTerrain() As RasMapperLib.TerrainLayer
        If Me._geomLayer Is Nothing Then
            Return Me._trLayer
        Else
            Return Me._geomLayer.Terrain
        End If
    End Function
    Private Function GetTerrainFromProfile() As RasMapperLib.TerrainLayer
        If Me._profile Is Nothing Then
            Return Nothing
        Else
            Return Me._trLayer
        End If
    End Function
    Public Overrides Function ToString() As String
        ' Uses the same staleness test as ProfileNeedsUpdate; otherwise it shows the cached point
        ' count in parentheses.
        If Me._profile Is Nothing OrElse Not Me.GetCurrentAssociatedTerrain Is Me.GetTerrainFromProfile Then
            Return "(Will cut from Terrain as needed)"
        Else
            Return Me._profile.Count.ToString.InParentheses
        End If
    End Function
    Public Sub SetStationingOffset(offsetValue As Single) Implements IProfileInfo.SetStationingOffset
        Me._stationOffset = offsetValue
    End Sub
End Class
#End Region
#Region "Terrain Volume Elevation"
Public Class TerrainQueryVolumeElevationInfo
    Implements IVolumeElevationInfo
    Private _trLayer As TerrainLayer
    Private _polygon As Polygon
    Private _table As Point2DCollection
    Private _tol As Double
    Public Sub New(ByVal polygon As Polygon, ByVal tlayer As TerrainLayer, Optional ByVal filterTolerance As Double = 1.0 / 100.0)
        Me._polygon = polygon
        Me._trLayer = tlayer
        Me._tol = filterTolerance
    End Sub
    Public Function GetTable() As Point2DCollection Implements IVolumeElevationInfo.GetTable
        ComputeTableIfNecessary()
        Return Me._table
    End Function
    Private Sub ComputeTableIfNecessary()
        Dim volumeFactor As Double = 1000.0
        ' The volume factor is 43560 under US customary units and 1000 otherwise, and it is passed
        ' straight to the table computation.
        If SharedData.UnitsSystem = SharedData.sUSCustomaryUnits Then volumeFactor = 43560.0
        ' The table is computed only once, so later terrain changes are not picked up. Without a
        ' terrain it stays Nothing, and GetTable returns Nothing.
        If Me._table Is Nothing AndAlso Not Me._trLayer Is Nothing Then
            Me._table = Me._trLayer.ComputeElevationVolumeTable(Me._polygon, Me._tol, volumeFactor, 1000000, 65536)
        End If
    End Sub
End Class
#End Region
