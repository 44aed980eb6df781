' Serves a profile held in memory through IProfileInfo, applying a station offset to every value
' it hands out while the stored profile stays unchanged.
Imports System
Imports System.Linq

Public Class InMemoryProfileInfo
    Implements IProfileInfo

    Private _stationOffset As Single = 0
    ReadOnly _profile As Profile

    Public Sub New(pf As Profile)
        _profile = pf
    End Sub

    Public ReadOnly Property Count As Integer Implements IProfileInfo.Count
        Get
            Return _profile.Count
        End Get
    End Property

    Public ReadOnly Property FirstStation As Single Implements IProfileInfo.FirstStation
        Get
            ' An empty profile reports 0 for both end stations, whatever the offset.
            If _profile.Count = 0 Then Return 0
            ' The offset is added to the first point's X: a first X of 100 with an offset of 50
            ' gives 150.
            Return _profile.First.X + _stationOffset
        End Get
    End Property

    Public ReadOnly Property LastStation As Single Implements IProfileInfo.LastStation
        Get
            If _profile.Count = 0 Then Return 0
            Return _profile.Last.X + _stationOffset
        End Get
    End Property

    Public Sub SetStationingOffset(offsetValue As Single) Implements IProfileInfo.SetStationingOffset
        ' The new offset replaces the old one rather than adding to it: setting 10 and then 20
        ' leaves an offset of 20.
        _stationOffset = offsetValue
    End Sub

    ''' <summary>
    ''' Loads the profile.  May throw an exception
    ''' </summary>
    Public Function GetProfile() As Profile Implements IProfileInfo.GetProfile
        ' The shift is applied to a clone, so repeated calls do not stack the offset on the held
        ' profile; with an offset of exactly 0, the clone is returned as it is.
        Dim result = _profile.Clone
        If _stationOffset <> 0 Then
            result.AdjustStationing(_stationOffset)
        End If
        Return result
    End Function

    Public Overrides Function ToString() As String
        Return $"({Count.ToString} Points)"
    End Function

End Class
