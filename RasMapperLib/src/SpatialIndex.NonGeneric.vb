''' <summary>
''' Base class for adding (VB.Net) generics to a spatial index.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public MustInherit Class SpatialIndex
    ''' <summary>
    ''' Aims at about one bin per 32 items, clamped to 1..4096. For example, 1000 items give
    ''' CInt(31.25) = 31 bins, 10 items give 1, and 200000 give 4096.
    ''' </summary>
    Private Shared Function ReasonableBinCount(numValues As Integer) As Integer
        Return Math.Max(1, Math.Min(4096, CInt(numValues / 32)))
    End Function

    ''' <summary>
    ''' Create and return a spatial index for the points in the specified polyline.
    ''' </summary>
    Public Shared Function GetPointSpatialIndex(pts As Points) As SpatialIndex(Of Integer)
        Dim ext = pts.ComputeExtent
        Dim index = New SpatialIndex(Of Integer)(ext, ReasonableBinCount(pts.Count))
        For i = 0 To pts.Count - 1
            ' The stored value is the point's position in pts.
            index.Add(pts.PointM(i), i)
        Next
        Return index
    End Function

    ''' <summary>
    ''' Create and return a spatial index for the segments in the specified polyline.
    ''' </summary>
    Public Shared Function GetSegmentSpatialIndex(polyline As Polyline) As SpatialIndex(Of Integer)
        Dim ext = polyline.ComputeExtent
        Dim index = New SpatialIndex(Of Integer)(ext, ReasonableBinCount(polyline.SegmentCount))
        For i = 0 To polyline.SegmentCount - 1
            index.Add(polyline.Segment(i), i)
        Next
        Return index
    End Function

    ''' <summary>
    ''' Creates and returns an index for segments with both point and segment index.
    ''' </summary>
    Public Shared Function GetMultipointSpatialIndex(multiPts As List(Of Points)) As SpatialIndex(Of Tuple(Of Integer, Integer))
        ' Returns Nothing for a null or empty list, so callers must check the result.
        If multiPts.IsNullOrEmpty() Then Return Nothing

        'Compute extent:
        Dim ext As Extent = Nothing
        For Each pts In multiPts
            ' Null or empty members are skipped so they add nothing to the extent.
            If pts Is Nothing OrElse pts.Count = 0 Then Continue For
            If ext Is Nothing Then
                ext = pts.ComputeExtent()
            Else
                ext = pts.ComputeExtent.UnionXY(ext)
            End If
        Next
        ' Returns Nothing when no member had points or the combined extent has null values.
        If ext Is Nothing OrElse ext.HasNullValues Then Return Nothing

        'Create index:
        Dim index = New SpatialIndex(Of Tuple(Of Integer, Integer))(ext, ReasonableBinCount(multiPts.Sum(Function(pl) If(pl Is Nothing, 0, pl.Count))))
        For plIndex = 0 To multiPts.Count - 1
            Dim pts = multiPts(plIndex)
            If pts Is Nothing Then Continue For
            For ptIndex = 0 To pts.Count - 1
                ' The value is (list index, point index), so a hit leads back to
                ' multiPts(plIndex)(ptIndex).
                index.Add(pts(ptIndex), New Tuple(Of Integer, Integer)(plIndex, ptIndex))
            Next
        Next
        Return index
    End Function

    ''' <summary>
    ''' Creates and returns an index for segments with both polyline and segment indexes.
    ''' </summary>
    Public Shared Function GetSegmentSpatialIndex(polylines As List(Of Polyline), Optional ext As Extent = Nothing) As SpatialIndex(Of Tuple(Of Integer, Integer))
        If polylines.IsNullOrEmpty() Then Return Nothing

        'Compute extent:
        If ext Is Nothing Then
            For Each pl In polylines
                If pl IsNot Nothing Then
                    ext = If(ext Is Nothing, pl.ComputeExtent, pl.ComputeExtent.UnionXY(ext))
                End If
            Next
            ' NaN bounds remain when no polyline yields coordinates. The fallback extent gives the
            ' index a finite size, so a bin size can be derived.
            If ext Is Nothing OrElse Double.IsNaN(ext.MinX) OrElse Double.IsNaN(ext.MaxX) OrElse Double.IsNaN(ext.MinY) OrElse Double.IsNaN(ext.MaxY) Then
                'Use a tiny extent for with some real-data size for the "bin size":
                ext = New Extent(1.0, 0, 1.0, 0)
            End If
        End If

        'Create index:
        Dim index = New SpatialIndex(Of Tuple(Of Integer, Integer))(ext, ReasonableBinCount(polylines.Sum(Function(pl) If(pl Is Nothing, 0, pl.SegmentCount))))
        For plIndex = 0 To polylines.Count - 1
            Dim polyline = polylines(plIndex)
            If polyline IsNot Nothing Then
                Dim count = polyline.SegmentCount
                For segIndex = 0 To count - 1
                    ' The value is (polyline index, segment index). Null polylines still use up
                    ' their slot number, so indexes match the input list.
                    index.Add(polyline.Segment(segIndex), New Tuple(Of Integer, Integer)(plIndex, segIndex))
                Next
            End If
        Next
        Return index
    End Function

    ''' <summary>
    ''' Create and return a spatial index for the polygons given by the input list.
    ''' </summary>
    Public Shared Function GetPolygonSpatialIndex(polygons As List(Of Polygon)) As SpatialIndex(Of Integer)
        If polygons.IsNullOrEmpty() Then Return Nothing

        'Compute extent:
        Dim ext = polygons.First.ComputeExtent
        For Each pg In polygons
            ext = pg.ComputeExtent.UnionXY(ext)
        Next

        'Create index:
        Dim index = New SpatialIndex(Of Integer)(ext, ReasonableBinCount(polygons.Sum(Function(pl) pl.SegmentCount)))
        For plIndex = 0 To polygons.Count - 1
            Dim polygon = polygons(plIndex)
            ' Only each polygon's extent is indexed, and the stored value is its list position.
            index.Add(polygon.ComputeExtent, plIndex)
        Next
        Return index
    End Function

End Class
