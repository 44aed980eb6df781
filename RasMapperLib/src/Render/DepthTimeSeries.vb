' Computes depth at each map point for each time frame by subtracting terrain from the water
' surface. The shared Compute just builds an instance and calls it. The instance method first
' fills every output with -9999 through TimeSeriesInitialize. It then fetches surfaces from a
' WaterSurfaceTimeSeries built on the same results and cache. It overwrites a value only where the
' surface and terrain are both present and the surface is no lower than terrain plus
' MinWSPlotTolerance.
Imports RasMapperLib.Utility

Namespace Render

  Public Class DepthTimeSeries
    Inherits Render.Renderer

    Public Shared Sub Compute(ByVal res As RASResults, ByVal mps As RASGeometryMapPoints, ByVal terrain As Single(), ByRef depths As Single()(), Optional ByVal cache As H5Assist.Caching.CacheCollection = Nothing)
      Dim ts As New DepthTimeSeries(res, cache)
      ts.Compute(mps, terrain, depths)
    End Sub

    Private _wsTS As WaterSurfaceTimeSeries
    Public Sub New(ByVal res As RASResults, Optional ByVal cache As H5Assist.Caching.CacheCollection = Nothing)
      MyBase.New(res, cache, False, True)
      _wsTS = New WaterSurfaceTimeSeries(res, cache)
    End Sub

    Public Sub Compute(ByVal mps As RASGeometryMapPoints, ByVal terrain As Single(), ByRef depths As Single()())

      ' Initialize the outputs
      TimeSeriesInitialize(mps, -9999.0F, depths)

      Dim wsElevs As Single()() = Nothing
      ' Get the water surface at the requested locations
      _wsTS.Compute(mps, wsElevs, Nothing)

      Dim depths2 As Single()() = depths
      ' The frame count is taken from the first point's row, so at least one point is required and
      ' every point's row is walked for this many frames.
      Dim timeFrames As Integer = depths(0).Length
      ' Execute this as a loop rather than  a LINQ statement because it is significantly faster this way.
      Parallel.SmartFor(depths.Length,
                        Sub(start, finish)
                          For fn As Integer = start To finish
                            Dim wsElevsFrame() As Single = wsElevs(fn)
                            Dim depthsFrame() As Single = depths2(fn)
                            For tf As Integer = 0 To timeFrames - 1
                              Dim ws As Single = wsElevsFrame(tf)
                              Dim te As Single = terrain(fn)
                              ' Do not return small depths
                              If ws <> -9999 AndAlso te <> -9999 AndAlso Not (ws < te + MinWSPlotTolerance) Then
                                depthsFrame(tf) = ws - te
                              End If
                            Next
                          Next
                        End Sub, 4000)

    End Sub

  End Class

End Namespace
