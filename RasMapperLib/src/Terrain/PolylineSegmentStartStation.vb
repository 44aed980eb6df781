' Value type that pairs a polyline index and a segment index with the station at which that
' segment starts.
Namespace Terrain
    Public Structure PolylineSegmentStartStation
        Dim PolylineIndex As Int32
        Dim SegmentIndex As Int32
        Dim SegmentStartingStation As Double

        Sub New(p As Int32, s As Int32, segStartStation As Double)
            PolylineIndex = p
            SegmentIndex = s
            SegmentStartingStation = segStartStation
        End Sub
    End Structure

End Namespace
