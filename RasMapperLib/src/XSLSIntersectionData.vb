Imports GeoSpatialPrimitives

''' <summary>
''' Caches intersections between cross sections and longitudinal lines, rebuilding whenever either
''' layer's FeatureChangedCount differs from the recorded one. The -1 starting counts force a build
''' on first use.
''' </summary>
Public Class XSLSIntersectionData
    Private _xsFeatureChangeCount As Long = -1
    Private _lsFeatureChangeCount As Long = -1
    Private _lsCacheXsChangeCount As Long = -1
    Private _lsCacheLsChangeCount As Long = -1
    Private _xsIntersections() As List(Of PolylineIntersection)
    Private _lsIntersections() As List(Of PolylineIntersection)
    Private _ls As PolylineFeatureLayer
    Private _xs As RasMapperLib.RASXS
    Public Sub New(ByVal xs As RASXS, ByVal longitudinalLayer As PolylineFeatureLayer)
        _ls = longitudinalLayer
        _xs = xs
    End Sub
    Public Function XSIntersections(ByVal xsIdx As Integer) As List(Of PolylineIntersection)
        If _xsIntersections Is Nothing OrElse
            _xs.FeatureChangedCount <> _xsFeatureChangeCount OrElse
            _ls.FeatureChangedCount <> _lsFeatureChangeCount Then
            _xsFeatureChangeCount = _xs.FeatureChangedCount
            _lsFeatureChangeCount = _ls.FeatureChangedCount

            'We should be able to do this in parallel
            'But there is just one synchronous setup process that could cause crashes if it were not setup.
            _ls.GetSegmentSpatialIndex()
            _xs.FeatureTable()
            _ls.FeatureTable()
            ReDim Preserve _xsIntersections(_xs.FeatureTable.Rows.Count - 1)
            Parallel.For(0, _xs.FeatureCount,
                Sub(xsLoopIdx As Integer)
                    Dim xspoly As Polyline = _xs.GetPolyline(xsLoopIdx)
                    _xsIntersections(xsLoopIdx) = _ls.SpatialIntersect(xsLoopIdx, xspoly)
                End Sub)
        End If
        Return _xsIntersections(xsIdx)
    End Function
    Public Function LSIntersections(ByVal lsid As Integer) As List(Of PolylineIntersection)
        If _lsIntersections Is Nothing OrElse
            _xs.FeatureChangedCount <> _lsCacheXsChangeCount OrElse
            _ls.FeatureChangedCount <> _lsCacheLsChangeCount Then
            _lsCacheXsChangeCount = _xs.FeatureChangedCount
            _lsCacheLsChangeCount = _ls.FeatureChangedCount
            ' Every longitudinal line gets a list, left empty when nothing crosses it.
            ReDim Preserve _lsIntersections(_ls.FeatureCount - 1)
            For i As Integer = 0 To _ls.FeatureCount - 1
                _lsIntersections(i) = New List(Of PolylineIntersection)
            Next
            For i As Integer = 0 To _xs.FeatureCount - 1
                'Get list of longitudinal way lines that intersect a cross section.
                Dim ints As List(Of PolylineIntersection) = XSIntersections(i)
                'Loop through them and add this cross section to each longitudinal way line.
                For Each inter As PolylineIntersection In ints
                    ' Each crossing is filed under its longitudinal line by APolylineIndex.
                    _lsIntersections(inter.APolylineIndex).Add(inter)
                Next
            Next
            'Sort intersections in order on longitudinal lines.
            For i As Integer = 0 To _ls.FeatureTable.Rows.Count - 1
                _lsIntersections(i).Sort(AddressOf PolylineIntersection.CompareB)
            Next
        End If
        Return _lsIntersections(lsid)
    End Function
End Class
