Imports RasMapperLib.Utility

Namespace Render

  ''' <summary>
  ''' Depth times velocity squared. All computation is in DepthAndVelocityRenderer, selected by
  ''' DepthTimesVelocitySquared.
  ''' </summary>
  Public Class DVSqRenderer
    Inherits DepthAndVelocityRenderer

    ''' <summary>
    ''' This works like DVRenderer.Compute, with a new renderer for each call. Overloads keeps the
    ''' inherited instance Compute, which takes no results argument, callable.
    ''' </summary>
    Public Shared Overloads Sub Compute(ByVal res As RASResults, ByVal profile As Integer, ByVal mps As RASGeometryMapPoints, ByVal terrain As Single(), ByRef outDepthTimesVelocitySquared As Single(), Optional ByVal cache As H5Assist.Caching.CacheCollection = Nothing)
      Dim dr As New DVSqRenderer(res, cache)
      dr.Compute(profile, mps, terrain, outDepthTimesVelocitySquared)
    End Sub

    Public Sub New(ByVal res As RASResults, Optional ByVal cache As H5Assist.Caching.CacheCollection = Nothing)
      ' Only the method value differs from DVRenderer. The results and the optional cache go to
      ' the base constructor unchanged.
      MyBase.New(res, cache, DepthVelocityMethod.DepthTimesVelocitySquared)
    End Sub

  End Class

End Namespace
