Public Interface IVolumeElevationInfo
    Function GetTable() As Point2DCollection
End Interface
''' <summary>
''' FirstStation and LastStation bound the Count stations on the layer. SetStationingOffset changes
''' how station values are returned from the profile, so read stations only after any offset is set.
''' </summary>
Public Interface IProfileInfo
    ''' <summary>
    ''' the number of stations on this layer
    ''' </summary>
    ReadOnly Property Count As Int32

    ''' <summary>
    ''' The first station value
    ''' </summary>
    ReadOnly Property FirstStation As Single

    ''' <summary>
    ''' The lowest station value
    ''' </summary>
    ReadOnly Property LastStation As Single

    ''' <summary>
    ''' returns the profile idea, centers on the first station.
    ''' </summary>
    Function GetProfile() As Profile

    ''' <summary>
    ''' the offset value modifies how the river station is returns from the profile value
    ''' </summary>
    Sub SetStationingOffset(offsetValue As Single)
End Interface
Public Interface IResultProfile
    Property Profile As ResultProfile
End Interface

Public Interface ISegments
    Function SegmentCount() As Integer
    Function Segment(ByVal index As Integer) As SegmentM
End Interface
