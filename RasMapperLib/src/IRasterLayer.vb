''' <summary>
''' This Interface defines what a resampled grid layer should do for
''' all the necessary classes that use resampled values.
''' </summary>
''' <typeparam name="T">either Single for Hyetographs, or RGB for standard Raster Layers containing RGB values.</typeparam>
<System.Runtime.InteropServices.ComVisible(False)>
Public Interface IRasterLayer(Of T As Structure)

    ''' <summary>
    ''' Resamples the given raster.
    ''' </summary>
    ''' <returns>true if resampled, false if not (i.e., the given raster cannot be resampled).</returns>
    Function Resample(raster As RasterM, ByRef values() As T) As Boolean

End Interface
