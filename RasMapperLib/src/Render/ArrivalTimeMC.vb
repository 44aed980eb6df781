Namespace Render
''' <summary>
''' Arrival time range over the Monte Carlo runs: per map point, the latest arrival less the
''' earliest. Points where water arrives in no run hold -9999.
''' </summary>
Public Class ArrivalTimeMC
    Inherits MCRenderer

    ''' <summary>
    ''' Builds a one-off ArrivalTimeMC over res and the cache, then runs the instance method, which
    ''' fills arrivalDeltas in place.
    ''' </summary>
    Public Shared Sub ComputeArrivalTimeRange(ByVal res As RASResults, ByVal mps As RASGeometryMapPoints, ByVal terrain As Single(),
                                              ByVal depthThreshold As Single, ByVal useHours As Boolean, ByVal startSimTime As Double,
                                              ByRef arrivalDeltas As Single(), Optional ByVal cache As H5Assist.Caching.CacheCollection = Nothing)
        Dim atMC As New ArrivalTimeMC(res, cache)
        atMC.ComputeArrivalTimeRange(mps, terrain, depthThreshold, useHours, startSimTime, arrivalDeltas)
    End Sub

    Public Sub New(ByVal res As RASResults, Optional ByVal cache As H5Assist.Caching.CacheCollection = Nothing)
        MyBase.New(res, cache)
    End Sub

    ''' <summary>
    ''' For each point, the result is the latest arrival minus the earliest, counting only runs
    ''' whose value is not -9999. For example, runs giving 2.0, -9999 and 5.5 yield 5.5 - 2.0 = 3.5,
    ''' and a point wet in a single run yields 0.
    ''' </summary>
    Public Sub ComputeArrivalTimeRange(ByVal mps As RASGeometryMapPoints, ByVal terrain As Single(), ByVal depthThreshold As Single,
                                       ByVal useHours As Boolean, ByVal startSimTime As Double, ByRef arrivalDeltas As Single())
        ' Every output starts at -9999 so points that no run wets keep that marker.
        Utility.Math.ArraySetAll(arrivalDeltas, -9999.0F, mps.InputCount)
        ' A ByRef parameter cannot be used inside a lambda, so the arrays are held in locals.
        Dim deltas As Single() = arrivalDeltas
        Dim minArrival(mps.InputCount - 1) As Single
        Dim maxArrival(mps.InputCount - 1) As Single
        ' These are sentinels that the first real arrival replaces. A minimum still at MaxValue at
        ' the end means no run produced a value.
        Utility.Math.ArraySetAll(minArrival, Single.MaxValue)
        Utility.Math.ArraySetAll(maxArrival, Single.MinValue)

        ' Runs are processed one after another and only the points are split across threads. Each
        ' index falls in a single chunk, so the min/max updates never share an element.
        For Each run As MCRun In _mcRuns
            Dim arrivals As Single() = Nothing
            ' Every run gets the same threshold, units and start time, so their arrivals can be
            ' compared directly.
            ArrivalTimeRenderer.ComputeArrivalTime(run.Result, mps, terrain, depthThreshold, useHours, False, startSimTime, arrivals, _cache)
            Utility.Parallel.SmartFor(mps.InputCount,
                                      Sub(start As Integer, finish As Integer)
                                          For i As Integer = start To finish
                                              Dim v As Single = arrivals(i)
                                              If v <> -9999.0F Then
                                                  minArrival(i) = Math.Min(minArrival(i), v)
                                                  maxArrival(i) = Math.Max(maxArrival(i), v)
                                              End If
                                          Next
                                      End Sub)
        Next

        Utility.Parallel.SmartFor(mps.InputCount,
                                  Sub(start As Integer, finish As Integer)
                                      For i As Integer = start To finish
                                          ' Points with no arrival in any run keep the -9999 set
                                          ' at the start.
                                          If minArrival(i) <> Single.MaxValue Then deltas(i) = maxArrival(i) - minArrival(i)
                                      Next
                                  End Sub)
    End Sub

End Class
End Namespace
