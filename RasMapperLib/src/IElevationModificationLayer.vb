''' <summary>
''' Specifies the functionality of a layer type that can modify elevation
''' data.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Public Interface IElevationModificationLayer
    Inherits IFeatureLayer 'so that each elev mod layer has a FeatureTable method

    ''' <summary>
    ''' Applies the modifications represented by this layer-type to the given raster.
    ''' 
    ''' Assumes this layer intersects the given raster.
    ''' </summary>
    Sub ObstructRaster(raster As RasterM, values() As Single)

    ''' <summary>
    ''' Modifies heights based on the elevations that result from polyline and 
    ''' </summary>
    ''' <remarks>
    ''' polylines and profiles ordered parallely, not modified</remarks>
    Sub ObstructProfiles(polylines As IList(Of Polyline), profiles As IList(Of Profile))

    ''' <param name="points">points to be modified by this layer; not modified by execution points</param>
    ''' <param name="valuesPerPoint">values that result from obstructing the given points; modified by execution, values correspond to geometry</param>
    ''' <param name="pointSpIdx">optional SpatialIndex for the given points, may or may not be used by this layer.  </param>
    Sub ObstructPoints(points As IPoints, valuesPerPoint() As Single, pointSpIdx As SpatialIndex(Of Integer))


End Interface
