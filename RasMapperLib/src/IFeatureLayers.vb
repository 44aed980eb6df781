''' <summary>
''' many items in ras, like a 1d river reach has a collection of layers (net, banks cross sections, sedmentation, station elevation) 
''' that represent the same set of geographic features, but each of them with different attributes. This interface should expose a single feature layer
''' to allow posting of the data to the live user interface.
''' </summary>
''' <remarks></remarks>
Partial Public Interface IGeometryLayer
    ReadOnly Property Geometry As RASGeometry

    ''' <summary>
    ''' Load and save work through an HDF5 reader or writer supplied by the caller.
    ''' </summary>
    Sub HDFLoadFeatureTable(hr As H5Assist.H5Reader)
    Sub HDFSaveFeatureTable(hw As H5Assist.H5Writer)
End Interface
''' <summary>
''' A simple interface that will make it so that you can calcualte the width of any feature. This is going to be used
''' by the bank lines for determining virtual vertical lines. 
''' </summary>
''' <remarks></remarks>
Public Interface IProvideWidth
    ''' <summary>
    ''' Width is returned per feature id as a Single.
    ''' </summary>
    Function GetWidth(fid As Int32) As Single
End Interface
''' <summary>
''' Returns the polyline for one feature id. Width for the same id comes separately through
''' IProvideWidth.
''' </summary>
Public Interface IProvidePolyline
    ''' <summary>
    ''' maybe this should be on the minimal interface, but I haven't thought through that required archicture yet
    ''' </summary>
    ''' <param name="fid"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function GetPolyline(fid As Int32) As Polyline
End Interface
