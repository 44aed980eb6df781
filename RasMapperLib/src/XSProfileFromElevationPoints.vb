''' <summary>
''' Builds a cross-section profile from elevation control points.
''' </summary>
Public Class XSProfileFromElevationPoints
    ''' <summary>Which part of a cross section the control points may change.</summary>
    Public Enum XSSubSet
        EntireXS
        ChannelOnly
        OverBanksOnly
    End Enum
End Class
