
' Declares fields for three Names sets, a DepthTimeSeries and a Single column cache; the
' constructor only forwards the results and cache to Renderer.
Namespace Render

  Public Class DVTimeSeries
    Inherits Renderer

    Private _velNames As Names
    Private _wsNames As Names
    Private _flowNames As Names

    Private _dts As DepthTimeSeries
    Private _colCache As H5Assist.Caching.H5ColumnCache(Of Single)

    Public Sub New(ByVal res As RASResults, Optional ByVal cache As H5Assist.Caching.CacheCollection = Nothing)
      MyBase.New(res, cache, True, True)
    End Sub

  End Class

End Namespace
