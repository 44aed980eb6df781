' Records one cross section's link to a river junction, along with a bearing used to order such
' links around that junction. The constructor copies the cross-section-to-junction points into a
' new PointMs. It then takes Bearing from the junction point toward the point three quarters of
' the way along that line.
Imports System.Runtime.InteropServices
Imports GeoSpatialPrimitives

<ComVisible(False)> Public Structure XStoJunction
    Public ReadOnly RiverID As Integer
    Public ReadOnly Intersection As PolylineIntersection
    Public ReadOnly XSID As Integer
    Public ReadOnly XSPolyline As Polyline
    Public ReadOnly XSupstreamOfJunction As Boolean
    Public ReadOnly XStoJunction As PointMs
    Public ReadOnly Bearing As Double
    Public Sub New(ByVal riverID As Integer,
                   ByVal intersection As PolylineIntersection,
                   ByVal xsID As Integer,
                   ByVal XSPolyline As Polyline,
                   ByVal XSupstreamOfJunction As Boolean,
                   ByVal XStoJunction As PointMs,
                   ByVal junctionPoint As PointM)
        Me.RiverID = riverID
        Me.Intersection = intersection
        Me.XSID = xsID
        Me.XSupstreamOfJunction = XSupstreamOfJunction
        Me.XStoJunction = New PointMs()
        Me.XStoJunction.AddRange(XStoJunction)
        Me.XSPolyline = XSPolyline
        Dim segTest As New SegmentM(junctionPoint, XStoJunction.PointAtFraction(0.75).PointM)
        Me.Bearing = segTest.Bearing
    End Sub

    ''' <summary>
    ''' Orders by ascending bearing and returns 0 on equal bearings, so it can be passed to
    ''' List.Sort.
    ''' </summary>
    Public Shared Function CompareBearing(ByVal a As XStoJunction, ByVal b As XStoJunction) As Integer
        Return If(a.Bearing < b.Bearing, -1, If(a.Bearing = b.Bearing, 0, 1))
    End Function
End Structure
