Imports System
Imports System.Drawing
Imports Utility.Progress
Imports Geospatial.Rasters

''' <summary>
''' Identifies functionality that meteorological layers (i.e., WindLayer and 
''' PrecipitationLayer) must support.
''' </summary>
Public Interface IMeteorologyLayer

    ''' <summary>
    ''' Gets or sets the interpolation mode used when resampling the raster
    ''' to the encompassing grid.
    ''' </summary>
    Property RasterInterpMode() As Geospatial.Rasters.InterpolationMode

    ''' <summary>
    ''' Gets or sets the ratio against the rest of the water column.
    ''' </summary>
    Property Ratio() As Single

    ''' <summary>
    ''' Rasterizes and saves this meteorological layer for the given results
    ''' to the HDF file.
    ''' </summary>
    ''' <returns>true if it was saved; false otherwise</returns>
    Function RasterizeSaveData(hdfFilename As String, folder As String, res As RASResults, Optional prog As ProgressReporter = Nothing) As Boolean

    ''' <summary>
    ''' Returns the time series at the given point, or False if it could
    ''' not be computed.
    ''' </summary>
    Function GetTimeSeries(pt As PointM, ByRef values() As Single, ByRef times() As DateTime) As Boolean

    ''' <summary>
    ''' Alerts the layer that the time window has changed.
    ''' </summary>
    Sub AlertTimeWindowChanged(startDt As DateTime, endDt As DateTime)
End Interface
