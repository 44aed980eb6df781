''' <summary>
''' Specifies the functionality of an AreaGeometry class.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Public Interface IAreaGeometry
    ''' <summary>
    ''' Indicates whether the given polyline is within this IAreaGeometry.
    ''' </summary>
    Function Contains(pline As Polyline) As Boolean

    ''' <summary>
    ''' Indicates whether the given point is within this IAreageometry.
    ''' </summary>
    Function Contains(ptm As PointM) As Boolean

    ''' <summary>
    ''' Returns a List of Tuples, one for each subsegment of the given Polyline that is within this 
    ''' AreaGeometry.  Each Tuple contains two distance logs - the distance along the Polyline of the
    ''' start of the subsegment and the distance along the Polyline of the end of the subsegment.
    ''' </summary>
    Function GetContainedSubsegments(polyline As Polyline) As List(Of Tuple(Of Double, Double))

End Interface
