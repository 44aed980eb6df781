Imports H5Assist
Imports RasMapperLib.Mesh
Imports RasMapperLib.Mapping
Imports System.Threading.Tasks
Namespace Render
''' <summary>
''' Depth is water surface minus terrain, computed per cell or pixel. All water surface work is
''' delegated to a WaterSurfaceRenderer.
''' </summary>
Public Class DepthExtentRenderer

    Private _wsr As WaterSurfaceRenderer

    ''' <summary>
    ''' Copied from RASResults when the instance is created. Later changes to the shared value do
    ''' not reach existing instances.
    ''' </summary>
    Private MinWSPlotTolerance As Single = RASResults.MinWSPlotTolerance

    ''' <summary>
    ''' Computes a renderer's worth of depth existence polygons. Computes water surface elevation and terrain elevation first, and depth
    ''' is computed by subtracting terrain from water surface.
    ''' </summary><param name="res">Input: the results you want to render. Steady or unsteady.</param>
    ''' <param name="profile">Input: a specific profile to render. Can also be -MaxProfile or -MinProfile, which mean render the max or min profile in a steady model,
    ''' not normal in unsteady models. To draw a max or min over all profiles in an unsteady model you just leave profile zero.</param>
    ''' <param name="mps">Input: you must pass consistent maps.</param>
    ''' <param name="terrain">Input: elevation data. Must be specified in onedimensional (2d local underlying index) order.
    ''' It should be consistent with the maps. </param>
    ''' <param name="depths">Output: if you pass Nothing, will return a float array with depths for all model cells.
    ''' If you pass a preexisting single array, it must be the length of all cells in the combined model, and we will assign to it the depths.
    ''' In two dimensional areas where you specified terrain, the depth information will only be present in those cells (underlying index)</param>
    ''' <param name="cache">Pass an existing already created cacher if you have one. This will accelerate rendering. Once finished and you no longer need it, dispose it.
    ''' You can also be lazy and pass Nothing and we'll create a temporary cache here.(slower, though only for this rendering operation)</param>
    ''' <remarks>Notes: </remarks>
    Public Shared Sub Compute(ByVal res As RASResults, ByVal profile As Int32, ByVal mps As RASGeometryMapPoints, ByVal terrain() As Single, ByRef depths() As Single,
                              Optional ByVal cache As CacheCollection = Nothing, Optional ByVal allowNegativeDepths As Boolean = False)

        Dim wsr As New DepthExtentRenderer(res, cache)
        wsr.Compute(profile, mps, terrain, depths, allowNegativeDepths)

    End Sub

    Sub New(ByVal res As RASResults, Optional ByVal cache As CacheCollection = Nothing)

        _wsr = New WaterSurfaceRenderer(res, cache, 0.0)

    End Sub

    Public Function Compute(ByVal profile As Int32, ByVal mps As RASGeometryMapPoints, ByVal terrain() As Single, Optional ByVal allowNegativeDepths As Boolean = False) As Single()

        ' Starting from Nothing lets the ByRef overload create the array, which then becomes the
        ' return value.
        Compute = Nothing

        Compute(profile, mps, terrain, Compute, allowNegativeDepths)
    End Function

    Public Sub Compute(ByVal profile As Int32, ByVal mps As RASGeometryMapPoints, ByVal terrain() As Single, ByRef depths() As Single, Optional ByVal allowNegativeDepths As Boolean = False)
        Dim wse() As Single = Nothing

        ' Water surface is computed first because its length drives both loops. terrain must be at
        ' least wse.Count long, and each point needs the same index in both arrays.
        _wsr.Compute(profile, mps, wse, Nothing, Nothing)

        ' Points not written below keep -9999, including any beyond wse.Count.
        Utility.Math.ArraySetAll(depths, -9999.0F, mps.InputCount)
        Dim depthsOut As Single() = depths ' lambdas can't capture the ByRef parameter

        If allowNegativeDepths = True Then
            ' 11 May 2022. This section of the if statement is a bug fix and should probably replace the second section of the if statement. 
            ' See comments below.
            Utility.Parallel.SmartFor(wse.Count, Sub(start, finish)
                                                     For i = start To finish
                                                         ' For example, water surface 100.0 over terrain
                                                         ' 100.3 gives -0.3, which is kept here.
                                                         Dim w As Single = wse(i), t As Single = terrain(i)
                                                         If w <> -9999.0F AndAlso t <> -9999.0F Then
                                                             depthsOut(i) = w - t
                                                         End If
                                                     Next
                                                 End Sub, 4000)
        Else
            ' 11 May 2022. It seems doing the MinWSPlotTolerance stuff cuts out areas where depth may be really small (ie. terrain extends above WSE)
            ' by a small amount. This would cause the DepthExtent renders to not show these small areas not covered by water. 
            ' For the DepthExtent polygon, this makes the most sense to show these areas.
            Utility.Parallel.SmartFor(wse.Count, Sub(start, finish)
                                                     For i = start To finish
                                                         Dim w As Single = wse(i)
                                                         Dim t As Single = terrain(i)
                                                         ' Depth is written only where water stands at least
                                                         ' MinWSPlotTolerance above terrain. If the tolerance
                                                         ' were 0.01, water 100.005 over terrain 100.0 would
                                                         ' stay nodata.
                                                         If w <> -9999.0F AndAlso w >= t + MinWSPlotTolerance AndAlso t <> -9999.0F Then
                                                             depthsOut(i) = w - t
                                                         End If
                                                     Next
                                                 End Sub, 4000)


        End If
    End Sub

End Class
End Namespace
