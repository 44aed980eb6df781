Imports System.Collections.Generic

''' <summary>
''' Changes a web polygon layer's selected set by FID. Both methods take a list, so a batch is
''' applied in one call.
''' </summary>
Public Interface IWebPolygonLayerController
    ''' <summary>
    ''' Adds the given FIDs to the given PolygonBoundaryGroup's Selected Set.
    ''' </summary>
    Sub AddToSelectedSet(layer As WebPolygonLayer, fids As IList(Of Integer))

    ''' <summary>
    ''' Removes the given FIDs from the PolygonBoundaryGroup's Selected Set.
    ''' </summary>
    Sub RemoveFromSelectedSet(layer As WebPolygonLayer, fids As IList(Of Integer))

End Interface
