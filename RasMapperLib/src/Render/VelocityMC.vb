' Runs the velocity renderer once for each run in _mcRuns and records, per map point, the smallest
' and largest value seen. It can then reduce those two values to a single spread. Points that get
' no value in any run end with -9999. The shared Compute builds a renderer and returns the spread
' in one call.
Namespace Render
Public Class VelocityMC
    Inherits MCRenderer

    Dim _wsMC As WaterSurfaceMC

    Public Shared Sub Compute(ByVal res As RASResults, ByVal profile As Integer, ByVal mps As RASGeometryMapPoints, terrain As Single(), ByRef velocityDeltas As Single(), Optional ByVal cache As H5Assist.Caching.CacheCollection = Nothing)
        Dim VelMC = New VelocityMC(res, cache)
        VelMC.ComputeVelocityRange(profile, mps, terrain, velocityDeltas)
    End Sub
    Public Sub New(ByVal res As RASResults, Optional ByVal cache As H5Assist.Caching.CacheCollection = Nothing)
        MyBase.New(res, cache)
        _wsMC = New WaterSurfaceMC(res, cache)
    End Sub


    ''' <summary>
    ''' Entries start at -9999 and are overwritten only where some run produced a value. The result
    ''' is min minus max, so min 1.2 and max 2.0 give -0.8.
    ''' </summary>
    Public Sub ComputeVelocityRange(ByVal profile As Integer, ByVal mps As RASGeometryMapPoints, ByVal terrain As Single(), ByRef velocityDeltas As Single())
        Utility.Math.ArraySetAll(velocityDeltas, -9999, mps.InputCount)
        ' Local copies are needed because a Visual Basic lambda cannot use a ByRef parameter.
        Dim deltas As Single() = velocityDeltas
        Dim depthInitToMax As Single() = Nothing
        Dim depthInitToMin As Single() = Nothing
        ComputeVelocityRange(profile, mps, terrain, depthInitToMax, depthInitToMin)
        Utility.Parallel.SmartFor(mps.InputCount,
                                  Sub(start As Integer, finish As Integer)
                                      For i = start To finish
                                          If depthInitToMax(i) <> -9999 Then
                                              deltas(i) = depthInitToMin(i) - depthInitToMax(i)
                                          End If
                                      Next
                                  End Sub, 4000)
    End Sub
    Public Sub ComputeVelocityRange(ByVal profile As Integer, ByVal mps As RASGeometryMapPoints, ByVal terrain As Single(), ByRef maxVelOccurred As Single(), ByRef minVelOccurred As Single())
        Dim dtm As Single() = Nothing
        ' Both arrays are seeded with opposite extremes, so the first valid value from any run
        ' replaces both.
        Utility.Math.ArraySetAll(minVelOccurred, Single.MaxValue, mps.InputCount)
        Utility.Math.ArraySetAll(maxVelOccurred, Single.MinValue, mps.InputCount)
        Dim maxVel As Single() = maxVelOccurred
        Dim minVel As Single() = minVelOccurred
        For Each run In _mcRuns
            ' dtm receives this run's per-point values, and the loop below skips the -9999 entries
            ' that mark points with no value.
            Render.VelocityRenderer.Compute(run.Result, profile, mps, terrain, Nothing, Nothing, dtm, Nothing, Nothing)
            Utility.Parallel.SmartFor(mps.InputCount,
                            Sub(start As Integer, finish As Integer)
                                For i = start To finish
                                    Dim depth = dtm(i)
                                    If depth <> -9999 Then
                                        minVel(i) = Math.Min(minVel(i), depth)
                                        maxVel(i) = Math.Max(maxVel(i), depth)
                                    End If
                                Next
                            End Sub, 4000)
        Next

        ' A point still at Single.MaxValue got no value from any run, so both its extremes become
        ' -9999.
        Utility.Parallel.SmartFor(mps.InputCount,
                        Sub(start As Integer, finish As Integer)
                            For i = start To finish
                                If minVel(i) = Single.MaxValue Then
                                    minVel(i) = -9999
                                    maxVel(i) = -9999
                                End If
                            Next
                        End Sub, 4000)
    End Sub


End Class
End Namespace
