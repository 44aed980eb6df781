''' <summary>
''' A outlet time series layer.  Time series widths will be associated with stations along the outlet
''' </summary>
''' <remarks></remarks>
Public Class TimeSeriesOutlet
    Inherits StructureOutletOverrideLayer

    Public Const sLayerName As String = "Outlet Time Series"

    Public Overrides Property SimpleFeatureTypeName As String = sLayerName
    ''' <summary>
    ''' Features are loaded from and saved under this group, so changing the path stops existing
    ''' files' outlet time series from loading.
    ''' </summary>
    Public Overrides ReadOnly Property HDFGroupName As String = "Geometry/Structures/Outlet Time Series"
    Public Overrides ReadOnly Property AllowEditing As Boolean = False

    Public Sub New(geom As RASGeometry)
        MyBase.New(geom, sLayerName)
    End Sub

End Class
