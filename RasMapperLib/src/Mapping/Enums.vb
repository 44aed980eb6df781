Namespace Mapping

    ''' <summary>
    ''' Identifies the location of a value.
    ''' </summary>
    Public Enum Location
        ''' <summary>
        ''' Cell is 0, so an unset Location reads as Cell, not Unknown.
        ''' </summary>
        Cell
        Face
        SubCell
        SubFace
        Unknown
    End Enum

    ''' <summary>
    ''' Identifies the orientation of the dataset.
    ''' </summary>
    Public Enum Orientation
        Scalar
        Normal
        Unknown
    End Enum

    ''' <summary>
    ''' Identifies the area covered by a scenario.
    ''' </summary>
    Public Enum Coverage
        Average
        Wet
        Dry
        Unknown
    End Enum

    ''' <summary>
    ''' Identifies which output block to read from.
    ''' </summary>
    Public Enum OutputBlockLocation
        ''' <summary>
        ''' This enum has no Unknown member, so an unset value reads as UnsteadyTimeSeries.
        ''' </summary>
        UnsteadyTimeSeries
        SummaryOutput
    End Enum

End Namespace
