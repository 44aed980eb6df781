''' <summary>
''' A plain structure with no checks. The rule noted on ROBSlices, that channel plus ROB equals LOB,
''' is left to whoever fills it in, and every field defaults to zero.
''' </summary>
Public Structure HydraulicTableParameters
    Public StartingElevation As Single
    Public ElevationIncrement As Single 'section of 0
    Public VerticalSlices As Integer
    ''' <summary>
    ''' Is the number of LOB slices required, if you are going to specify that seperately
    ''' </summary>
    ''' <remarks></remarks>
    Public LOBSlices As Integer


    ''' <summary>
    ''' The number of slices in the channel (doesn't include the start point, includes the end point)
    ''' </summary>
    ''' <remarks></remarks>
    Public ChannelSlices As Integer

    ''' <summary>
    ''' channel plus rob should equal lob, we won't worry about the accuracy of the interior parts
    ''' </summary>
    ''' <remarks></remarks>
    Public ROBSlices As Integer

End Structure
