Imports Geospatial.GDALAssist
Imports Geospatial.Rasters

Public Interface IPrecipitationProvider

    ReadOnly Property NativeProjection() As Projection
    ReadOnly Property NativeRaster() As RasterM
    ReadOnly Property NativeUnits() As Global.Utility.Units.Length
    ReadOnly Property NativeDataType() As Global.Utility.Units.PrecipitationDataType

    ''' <summary>
    ''' Gets the IAccumulated interpolator for this layer.
    ''' </summary>
    ReadOnly Property Resampler() As IAccumulatedResampler(Of Single)

    ''' <summary>
    ''' Returns the IList of DateTimes for each precipitation profile in this layer.
    ''' </summary>
    ReadOnly Property ProfileTimes() As IList(Of Date)

    ''' <summary>
    ''' Returns whether the data could be loaded. forceReload rereads the data even when it is
    ''' already loaded.
    ''' </summary>
    Function EnsureDataLoaded(forceReload As Boolean, prog As Global.Utility.Progress.ProgressReporter) As Boolean
    ''' <summary>
    ''' pfIdx indexes ProfileTimes. Because values is ByRef, the implementation may replace the
    ''' array.
    ''' </summary>
    Sub GetProfile(pfIdx As Integer, ByRef values() As Single)
End Interface
