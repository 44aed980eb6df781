Imports System

''' <summary>
''' Is an empty placeholder that adheres to the <see cref="IProfileInfo"/> interface
''' in case <see cref="Nothing"/> should somehow leak into the mix.
''' Should always be treated as returning an empty profile
''' </summary>
Public Class EmptyProfileInfo : Implements IProfileInfo

    ''' <summary>
    ''' Count and both stations are always zero, matching the empty profile returned below.
    ''' </summary>
    Public ReadOnly Property Count As Integer Implements IProfileInfo.Count
        Get
            Return _Count
        End Get
    End Property
    Dim _Count As Integer = 0

    Public ReadOnly Property FirstStation As Single Implements IProfileInfo.FirstStation
        Get
            Return _FirstStation
        End Get
    End Property
    Dim _FirstStation As Single = 0

    Public ReadOnly Property LastStation As Single Implements IProfileInfo.LastStation
        Get
            Return _LastStation
        End Get
    End Property
    Dim _LastStation As Single = 0

    ''' <summary>
    ''' The offset is deliberately ignored, so the stations stay zero whatever offset is set.
    ''' </summary>
    Public Sub SetStationingOffset(offsetValue As Single) Implements IProfileInfo.SetStationingOffset
    End Sub

    Public Function GetProfile() As Profile Implements IProfileInfo.GetProfile
        ' Builds a new empty profile on every call, so a caller that fills it does not affect
        ' later calls. Both axes use the shared length units.
        Return New Profile(SharedData.LengthUnits, SharedData.LengthUnits)
    End Function

    Public Overrides Function ToString() As String
        ' Always gives "(0 Points)".
        Return $"({Count.ToString} Points)"
    End Function
    
End Class
