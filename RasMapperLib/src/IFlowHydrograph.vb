''' <summary>
''' The segmented read returns a rectangular Single(,) indexed (profile, time). Use
''' GetOutputTimestepInSeconds with the same outputBlock to turn a time index into seconds. For
''' example, index 4 at a 300 s step is 1200 s.
''' </summary>
Public Interface IFlowHydrograph

    ''' <summary>
    ''' Reads in the flow hydrograph and returns an [][] structure.
    ''' First dimension is the Profile index.
    ''' Second dimension is the time index.
    ''' </summary>
    Function ReadSegmentedFlowHydrograph(fid As Integer, Optional outputBlock As String = "") As Single(,)

    ''' <summary>
    ''' Reads in the aggregated flow hydrograph and returns
    ''' a 1-D array of the full flow hydrograph.
    ''' </summary>
    Function ReadAggregatedFlowHydrograph(fid As Integer, Optional outputBlock As String = "") As Single()

    ''' <summary>
    ''' Returns the output timestep in seconds.
    ''' </summary>
    Function GetOutputTimestepInSeconds(Optional outputBlock As String = "") As Single

End Interface
