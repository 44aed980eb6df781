Option Strict On
Option Explicit On
Imports H5Assist
Imports RasMapperLib.Mapping
Imports RasMapperLib.Mesh
Imports System.Collections.Concurrent

Namespace Render
''' <summary>
''' The purpose of this class is to compute water surface elevation, terrain elevation, and depth statistic information for Monte Carlo simulations.
''' </summary>
''' <remarks></remarks>
Public Class DepthMC
    Inherits MCRenderer

    ''' <summary>
    ''' Created with the same cache as the base renderer, so both read through one cache instead of
    ''' loading the data twice.
    ''' </summary>
    Private _wsMC As WaterSurfaceMC

    #Region "Static Methods"
    ' So that this kool Range function can be called by Profiles as well (and because I can't figure out how to stash
    ' the Dep_WS_Range in the class and access it from the PlotDataComputer).
    ''' <summary>
    ''' Computes Monte Carlo depth delta range information.
    ''' </summary><param name="res">Input: the results you want to render.</param>
    ''' <param name="profile">Input: a specific profile to render. Can also be -MaxProfile or -MinProfile, which means render the max or min profile, considering all profiles (depth). </param><param name="mps">Input: you must pass consistent maps.</param>
    ''' <param name="terrain">Input: elevation data. Must be specified in onedimensional (2d local underlying index) order.</param>
    ''' <param name="depthDeltas">Output: if you pass Nothing, will return a float array with depth ranges for all cells.
    ''' If you pass a preexisting array, it must be the length of all cells in the combined model, and we will assign to it the depth range information.
    ''' In two dimensional areas where you specified terrain, the depth delta information will only be present in those cells (underlying index).</param>
    ''' <param name="cache">Pass an existing already created cacher if you have one. This will accelerate rendering. Once finished and you no longer need it, dispose it.
    ''' You can also be lazy and pass Nothing and we'll create a temporary cache here.</param>
    ''' <remarks>Notes: See the remarks to Render about disposal of the cacher.</remarks>
    Public Shared Sub ComputeDepthRange(ByVal res As RASResults, ByVal profile As Int32, ByVal mps As RASGeometryMapPoints, ByVal terrain As Single(), ByRef depthDeltas As Single(),
                                        Optional ByVal cache As CacheCollection = Nothing)

        ' Builds a throwaway instance for each call. With a Nothing cache, each call pays for its
        ' own temporary cache, so repeated callers should pass one in.
        Dim r As New DepthMC(res, cache)
        ' depthDeltas is ByRef, so a Nothing argument comes back as a newly created array.
        r.ComputeDepthRange(profile, mps, terrain, depthDeltas)

    End Sub
    #End Region

    ''' <summary>
    ''' Public constructor.
    ''' </summary>
    ''' <param name="res">This can be either unsteady results or steady results.</param>
    ''' <param name="cache">Optional alternative constructor without a created cacher. For maximum speed, you should pass a cacher.
    ''' If you don't pass one, a temporary one will be created and disposed, which will slow you down but this can be simpler to code with.</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal res As RASResults, Optional ByVal cache As CacheCollection = Nothing)

        MyBase.New(res, cache)

        ' All range work is delegated to this object. The base class members are not used by
        ' ComputeDepthRange.
        _wsMC = New WaterSurfaceMC(res, cache)

    End Sub

    Public Sub ComputeDepthRange(ByVal profile As Int32, ByVal mps As RASGeometryMapPoints, ByVal terrain() As Single, ByRef depthDeltas() As Single)

        ' The depth range comes from the water-surface range call, with the same terrain array.
        ' Subtracting one fixed terrain value from every sample of a cell shifts them all equally,
        ' so the spread of depth equals the spread of water surface.
        _wsMC.ComputeWaterSurfaceRange(profile, mps, terrain, depthDeltas)

    End Sub

End Class
End Namespace
