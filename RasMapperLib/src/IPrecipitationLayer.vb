Imports Geospatial.Rasters

''' <summary>
''' Specifies functionality that all PrecipitationLayers must implement.
''' </summary>
Public Interface IPrecipitationLayer
    Inherits IMeteorologyLayer

    ''' <summary>
    ''' Returns the Resampler for this layer
    ''' </summary>
    ReadOnly Property Resampler() As IAccumulatedResampler(Of Single)

    ''' <summary>
    ''' Returns the band times.
    ''' </summary>
    ReadOnly Property BandTimes() As IList(Of DateTime)
End Interface
