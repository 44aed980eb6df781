Imports Geospatial.Rasters

''' <summary>
''' Specifies that a precip later with options works with.
''' </summary>
Public Interface IPrecipitationLayerWithOptions
    Inherits IPrecipitationLayer

    ''' <summary>
    ''' Returns a dictionary of all possible Options for this PrecipitationLayer.
    ''' </summary>
    Function GetAllOptions() As Dictionary(Of String, IAccumulatedResampler(Of Single))
End Interface
