Imports RasMapperLib.Utility.Math

Namespace Render
''' <summary>
''' Summarises water surface elevations across all runs in _mcRuns, per map point.
''' </summary>
Public Class WaterSurfaceMC
    Inherits MCRenderer

    Public Sub New(ByVal res As RASResults, Optional ByVal cache As H5Assist.Caching.CacheCollection = Nothing)
        MyBase.New(res, cache)
    End Sub

    ''' <summary>
    ''' Computes the minimum and maximum water surface elevation for a water surface profile.
    ''' Handles Sloping Regions. Does not account for Start Time or max stations that occur outside
    ''' of a masking polygon. 
    ''' </summary>
    ''' <param name="profile">The variable index from the base result.</param>
    ''' <param name="mps">The map points for the result or result set.</param>
    ''' <param name="terrain">Elevation used to clip if the water surface is below the terrain.
    ''' Optional. Pass null to not clip.</param>
    ''' <param name="minWSOccurred">Min water surface.</param>
    ''' <param name="maxWSOccurred">Max water surface.</param>
    ''' <remarks></remarks>
    Public Sub ComputeWaterSurfaceRange(ByVal profile As Integer _
                                        , ByVal mps As RASGeometryMapPoints _
                                        , ByVal terrain As Single() _
                                        , ByRef minWSOccurred As Single() _
                                        , ByRef maxWSOccurred As Single())

        'To handle sloping regions we must compute the water surface for every time (or every max water surface station)

        Dim wss As Single() = Nothing

        ' These sentinels let the first valid value from any run replace both the minimum and the
        ' maximum.
        ArraySetAll(minWSOccurred, Single.MaxValue, mps.InputCount)
        ArraySetAll(maxWSOccurred, Single.MinValue, mps.InputCount)

        Dim minWS As Single() = minWSOccurred
        Dim maxWS As Single() = maxWSOccurred

        'Run through each run (since a run can be a collection), and compute the wse (NOT max station thereof) 
        'for each point.  

        For Each run As MCRun In _mcRuns

            ' wss is refilled for every run. When terrain is given, each run is clipped here, so
            ' dry points come back as -9999 and are ignored below.
            WaterSurfaceRenderer.Compute(run.Result, profile, mps, wss, terrain, _cache)

            Utility.Parallel.SmartFor(mps.InputCount, _
                                      Sub(start As Integer, finish As Integer)
                                          ' Running on separate thread
                                          Dim v As Single
                                          For i As Integer = start To finish
                                              v = wss(i)
                                              ' -9999 values are skipped, so a run where a point
                                              ' is dry does not pull the minimum down.
                                              If v <> -9999.0F Then
                                                  ' Use of utilty functions (SWAP, MIN, MAX) in a call to SmartFor creates extra overhead from dynamic typing that can be avoided.
                                                  maxWS(i) = Math.Max(maxWS(i), v)
                                                  minWS(i) = Math.Min(minWS(i), v)
                                              End If
                                          Next
                                      End Sub)
        Next

        'Reset any null values to Invalid
        Utility.Parallel.SmartFor(mps.InputCount, _
                                  Sub(start As Integer, finish As Integer)
                                      ' Running on separate thread
                                      For i As Integer = start To finish
                                          ' A minimum still at MaxValue means no run had a valid
                                          ' value at this point. The maximum is then still
                                          ' MinValue, so both become -9999.
                                          If minWS(i) = Single.MaxValue Then
                                              minWS(i) = -9999.0F
                                              maxWS(i) = -9999.0F
                                          End If
                                      Next
                                  End Sub)

    End Sub

    ''' <summary>
    ''' Computes the range of water surface elevations for the monte carlo collection.
    ''' </summary>
    ''' <param name="profile"></param>
    ''' <param name="mps"></param>
    ''' <param name="terrain">Optional. Pass null to not clip.</param>
    ''' <param name="wsDelta"></param>
    ''' <remarks></remarks>
    Public Sub ComputeWaterSurfaceRange(ByVal profile As Integer _
                                        , ByVal mps As RASGeometryMapPoints _
                                        , ByVal terrain As Single() _
                                        , ByRef wsDelta As Single())

        ArraySetAll(wsDelta, -9999.0F, mps.InputCount)

        Dim deltas As Single() = wsDelta
        Dim minElev As Single() = Nothing
        Dim maxElev As Single() = Nothing

        ComputeWaterSurfaceRange(profile, mps, terrain, minElev, maxElev)

        Utility.Parallel.SmartFor(mps.InputCount, _
                                  Sub(start As Integer, finish As Integer)
                                      For i As Integer = start To finish
                                          ' Example: runs giving 101.2, 102.5 and 101.8 produce a
                                          ' delta of 1.3. A point that is dry in every run stays
                                          ' -9999 rather than 0.
                                          If minElev(i) <> -9999.0F Then
                                              deltas(i) = maxElev(i) - minElev(i)
                                          End If
                                      Next
                                  End Sub)

    End Sub

End Class
End Namespace
