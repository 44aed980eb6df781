Imports RasMapperLib.Utility

Namespace Render

  ''' <summary>
  ''' Depth times velocity. All computation is in DepthAndVelocityRenderer, selected by
  ''' DepthTimesVelocity.
  ''' </summary>
  Public Class DVRenderer
    Inherits DepthAndVelocityRenderer

    ''' <summary>
    ''' Overloads lets this shared helper stand beside the inherited instance Compute, which takes
    ''' no results argument. Each call builds a new renderer, so no renderer state carries over
    ''' between calls.
    ''' </summary>
    Public Shared Overloads Sub Compute(ByVal res As RASResults, ByVal profile As Integer, ByVal mps As RASGeometryMapPoints, ByVal terrain As Single(), ByRef outDepthTimesVelocity As Single(), Optional ByVal cache As H5Assist.Caching.CacheCollection = Nothing)
      Dim dr As New DVRenderer(res, cache)
      dr.Compute(profile, mps, terrain, outDepthTimesVelocity)
    End Sub

    Public Sub New(ByVal res As RASResults, Optional ByVal cache As H5Assist.Caching.CacheCollection = Nothing)
      ' The cache, Nothing by default, is passed to the base constructor as given.
      MyBase.New(res, cache, DepthVelocityMethod.DepthTimesVelocity)
    End Sub

  End Class

End Namespace
