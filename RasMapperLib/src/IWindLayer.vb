Imports System
Imports Geospatial.Rasters

''' <summary>
''' Encapsulates functionality constituting a Meteorologic Wind Layer.
''' </summary>
Public Interface IWindLayer
    Inherits IMeteorologyLayer

    ''' <summary>
    ''' Gets the wind time series, thenmagnitude and direction (in degrees, clockwise from NORTH).
    ''' </summary>
    Function GetWindTimeSeries(pt As PointM, ByRef magnitudes() As Single, ByRef directions() As Single, ByRef times() As DateTime) As Boolean

End Interface
