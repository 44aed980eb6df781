Imports RasMapperLib.Utility

Namespace Render

  ''' <summary>
  ''' Turns water-surface elevations from a WaterSurfaceRenderer into depths by subtracting terrain
  ''' elevations point by point. The value -9999 marks no data in the surfaces, the terrain and the
  ''' output.
  ''' </summary>
  Public Class DepthRenderer

    ''' <summary>
    ''' Builds a single-use renderer. depths is ByRef so that the filled array is handed back to the
    ''' caller.
    ''' </summary>
    Public Shared Sub Compute(ByVal res As RASResults, ByVal profile As Integer, ByVal mps As RASGeometryMapPoints, ByVal terrain As Single(), ByRef depths As Single(), Optional ByVal cache As H5Assist.Caching.CacheCollection = Nothing, Optional allowNegativeDepths As Boolean = False, Optional wsDepthThreshold As Double = 0)
      Dim dr As New DepthRenderer(res, cache, wsDepthThreshold)
      dr.Compute(profile, mps, terrain, depths, allowNegativeDepths)
    End Sub

    Private _wsr As WaterSurfaceRenderer

    Sub New(ByVal res As RASResults, Optional ByVal cache As H5Assist.Caching.CacheCollection = Nothing, Optional ByVal wsDepthThreshold As Double = 0)
      _wsr = New WaterSurfaceRenderer(res, cache, wsDepthThreshold)
    End Sub
    ''' <summary>
    ''' Returns a function that computes flood depth at some given location(s).
    ''' </summary>
    ''' <param name="res">Results that define the water surfaces to be rendered; they are in a common vertical datum and the maximum surface is picked at each location.</param>
    ''' <param name="profile">The profile to render.</param>
    ''' <param name="cache">A cache of data that may be useful in speeding up the calculations.</param>
    ''' <param name="GetReusableBuffer">A function that reuses memory allocations.</param>
    ''' <param name="ReturnReusableBuffer">This callback gets called one time for each allocation to indicate that the current computation maxed out that allocation (so the caller has a last opportunity to do something with that array). This callback may be NULL, in which case the caller should have access to the arrays produced by GetReusableBuffer.</param>
    ''' <param name="AllowNegativeDepths">If true, negative depths will be passed through to the result array. If false (the default), negative depths will be converted to -9999 (no data).</param>
    Public Shared Function GetComputer(res As RASResults, profile As Integer, cache As H5Assist.Caching.CacheCollection, GetReusableBuffer As Func(Of Single()), ReturnReusableBuffer As Action(Of Single()), Optional ByVal AllowNegativeDepths As Boolean = False) As Func(Of RASGeometryMapPoints, Single(), Single())
      Return (New DepthRenderer(res, cache)).GetComputer(profile, GetReusableBuffer, ReturnReusableBuffer, AllowNegativeDepths)
    End Function

    ''' <summary>
    ''' Returns a function that computes flood depth at some given location(s).
    ''' </summary>
    ''' <param name="profile">The profile to render.</param>
    ''' <param name="GetReusableBuffer">A function that reuses memory allocations.</param>
    ''' <param name="ReturnReusableBuffer">This callback gets called one time for each allocation to indicate that the current computation maxed out that allocation (so the caller has a last opportunity to do something with that array). This callback may be NULL, in which case the caller should have access to the arrays produced by GetReusableBuffer.</param>
    ''' <param name="AllowNegativeDepths">If true, negative depths will be passed through to the result array. If false (the default), negative depths will be converted to -9999 (no data).</param>
    Public Function GetComputer(profile As Integer, GetReusableBuffer As Func(Of Single()), ReturnReusableBuffer As Action(Of Single()), Optional ByVal AllowNegativeDepths As Boolean = False) As Func(Of RASGeometryMapPoints, Single(), Single())
      ' Depths are written into the array the water-surface computer returns. The caller gets back
      ' that same buffer, with each surface value replaced by a depth. The terrain array must line
      ' up with it index for index.
      With _wsr.GetComputer(profile, AllowNegativeDepths, GetReusableBuffer, ReturnReusableBuffer)
        If AllowNegativeDepths Then
          Return Function(mps As RASGeometryMapPoints, terrain As Single()) As Single()
                   Dim depths As Single() = (.Invoke(mps, terrain))
                   ' Execute this as a loop rather than  a LINQ statement because it is significantly faster this way.
                   Parallel.SmartFor(depths.Count, Sub(start, finish)
                                                     For n As Integer = start To finish
                                                       Dim ws As Single = depths(n)
                                                       Dim te As Single = terrain(n)
                                                       ' Only points where both values exist are converted,
                                                       ' and no tolerance is applied, so water below ground
                                                       ' gives a negative depth.
                                                       If ws <> -9999 AndAlso te <> -9999 Then
                                                         depths(n) = ws - te
                                                       Else
                                                         depths(n) = -9999
                                                       End If
                                                     Next
                                                   End Sub, 4000)
                   Return depths
                 End Function
        Else
          Return Function(mps As RASGeometryMapPoints, terrain As Single()) As Single()
                   Dim depths As Single() = (.Invoke(mps, terrain))
                   ' Execute this as a loop rather than  a LINQ statement because it is significantly faster this way.
                   Parallel.SmartFor(depths.Count, Sub(start, finish)
                                                     For n As Integer = start To finish
                                                       Dim ws As Single = depths(n)
                                                       Dim te As Single = terrain(n)
                                                       ' Do not return small depths
                                                       If ws = -9999 OrElse ws < te + MinWSPlotTolerance OrElse te = -9999 Then
                                                         depths(n) = -9999
                                                       Else
                                                         depths(n) = ws - te
                                                       End If
                                                     Next
                                                   End Sub, 4000)
                   Return depths
                 End Function
        End If
      End With

    End Function

    ''' <summary>
    ''' Returns a new array filled by the ByRef overload below.
    ''' </summary>
    Public Function Compute(ByVal profile As Integer, ByVal mps As RASGeometryMapPoints, ByVal terrain As Single(), Optional allowNegativeDepths As Boolean = False) As Single()

      Dim depths As Single() = Nothing
      Compute(profile, mps, terrain, depths, allowNegativeDepths)
      Return depths

    End Function

    ''' <summary>
    ''' This is read from RASResults once, when the instance is created, and used by every loop in
    ''' this class.
    ''' </summary>
    Private MinWSPlotTolerance As Single = RASResults.MinWSPlotTolerance

    Public Sub Compute(profile As Integer, mps As RASGeometryMapPoints, terrain() As Single, ByRef depths() As Single, Optional allowNegativeDepths As Boolean = False)

      Dim wsElevs As Single() = Nothing
      ' Get the water surface at the requested locations
      _wsr.Compute(profile, mps, wsElevs, Nothing, Nothing)

      ' The output is prefilled with -9999 for every input point, so any point the loop skips
      ' reads as no data.
      Math.ArraySetAll(depths, -9999.0F, mps.InputCount)
      ' VB lambdas cannot refer to a ByRef parameter, so the loop writes through this local copy,
      ' which points to the same array.
      Dim depths2 As Single() = depths

      ' Execute this as a loop rather than  a LINQ statement because it is significantly faster this way.
      If allowNegativeDepths Then
        Parallel.SmartFor(wsElevs.Count, Sub(start, finish)
                                           For n As Integer = start To finish
                                             ' Below-ground water gives a negative depth here.
                                             ' Points where either input is missing stay -9999.
                                             If wsElevs(n) <> -9999 AndAlso terrain(n) <> -9999 Then
                                               depths2(n) = wsElevs(n) - terrain(n)
                                             End If
                                           Next
                                         End Sub, 4000)
      Else
        Parallel.SmartFor(wsElevs.Count, Sub(start, finish)
                                           For n As Integer = start To finish
                                             Dim ws As Single = wsElevs(n)
                                             Dim te As Single = terrain(n)
                                             ' Do not return small depths
                                             If ws <> -9999 AndAlso Not (ws < te + MinWSPlotTolerance) AndAlso te <> -9999 Then
                                               depths2(n) = ws - te
                                             End If
                                           Next
                                         End Sub, 4000)
      End If

    End Sub

    Public Shared Sub Compute1D(ByVal res As RASResults, ByVal profile As Integer, ByVal mps As RASGeometryMapPoints, ByVal terrain As Single(), ByRef depths As Single(), Optional ByVal cache As H5Assist.Caching.CacheCollection = Nothing)
      Dim dr As New DepthRenderer(res, cache)
      dr.Compute1D(profile, mps, terrain, depths)
    End Sub

    ''' <summary>
    ''' This uses only the 1D water surface. Negative and sub-tolerance depths are always left as
    ''' -9999.
    ''' </summary>
    Public Sub Compute1D(profile As Integer, mps As RASGeometryMapPoints, terrain As Single(), ByRef depths() As Single)

      Dim wsElevs As Single() = Nothing
      ' Get the water surface at the requested locations
      _wsr.ComputeWaterSurface1D(mps, profile, wsElevs)

      ' The output is prefilled with no data, as in Compute.
      Math.ArraySetAll(depths, -9999.0F, mps.InputCount)
      Dim depths2 As Single() = depths

      ' Execute this as a loop rather than  a LINQ statement because it is significantly faster this way.
      Parallel.SmartFor(wsElevs.Count, Sub(start, finish)
                                         For n As Integer = start To finish
                                           Dim ws As Single = wsElevs(n)
                                           Dim te As Single = terrain(n)
                                           ' Do not return small depths
                                           If ws <> -9999 AndAlso Not (ws < te + MinWSPlotTolerance) AndAlso te <> -9999 Then
                                             depths2(n) = ws - te
                                           End If
                                         Next
                                       End Sub, 4000)

    End Sub

  End Class

End Namespace
