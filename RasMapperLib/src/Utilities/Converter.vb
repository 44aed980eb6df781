' Translates geometry between this library's raster, point, extent, shape and TIN types and the
' matching Geospatial types, in both directions. Each point conversion copies only X and Y.
' Collection and shape conversions loop over the points and reuse the single-point overloads.
' Conversions into the library's Polygon and Polyline append a copy of the first point, and
' conversions out of them drop the last point, so the closing point exists only on the library
' side.
Namespace Utilities
Public Class Converter

    ''' <summary>
    ''' Anchors the raster at the upper-left corner of its computed extent. The two constructors
    ''' take the same values in different orders: (corner, cell size, rows, cols) here and (corner,
    ''' rows, cols, cell size) in the reverse conversion.
    ''' </summary>
    Public Shared Function Convert(ByVal raster As RasterM) As Geospatial.Rasters.RasterDefinition
        Return New Geospatial.Rasters.RasterDefinition(Convert(raster.ComputeExtent.UpperLeft), raster.CellSize, raster.Rows, raster.Cols)
    End Function

    Public Shared Function Convert(ByVal raster As Geospatial.Rasters.RasterDefinition) As RasterM
        Return New RasterM(Converter.ConvertPtM(raster.Extent.UpperLeft), raster.Rows, raster.Cols, raster.CellSize)
    End Function

    Public Shared Function Convert(ByVal pt As PointM) As Geospatial.Vectors.Point
        Return New Geospatial.Vectors.Point(pt.X, pt.Y)
    End Function
    Public Shared Function Convert(ByVal pt As Point2Double) As Geospatial.Vectors.Point
        Return New Geospatial.Vectors.Point(pt.X, pt.Y)
    End Function
    ''' <summary>
    ''' Has its own name because an overload taking a Geospatial point already returns Point, and VB
    ''' cannot overload on return type alone.
    ''' </summary>
    Public Shared Function ConvertPtM(ByVal pt As Geospatial.Vectors.Point) As PointM
        Return New PointM(pt.X, pt.Y)
    End Function

    Public Shared Function Convert(ByVal pt As Point) As Geospatial.Vectors.Point
        Return New Geospatial.Vectors.Point(pt.X, pt.Y)
    End Function
    Public Shared Function Convert(ByVal pt As Geospatial.Vectors.Point) As Point
        Return New Point(pt.X, pt.Y)
    End Function

    Public Shared Function Convert(ByVal pts As System.Collections.Generic.IList(Of PointM)) As List(Of Geospatial.Vectors.Point)
        ' Capacity is preset to the input count, and the index loop keeps the input order.
        Dim out As New List(Of Geospatial.Vectors.Point)(pts.Count)
        For i = 0 To pts.Count - 1
            out.Add(Convert(pts(i)))
        Next
        Return out
    End Function

    Public Shared Function Convert(ByVal pts As System.Collections.Generic.IList(Of Geospatial.Vectors.Point)) As List(Of PointM)
        Dim out As New List(Of PointM)(pts.Count)
        For i = 0 To pts.Count - 1
            out.Add(ConvertPtM(pts(i)))
        Next
        Return out
    End Function

    Public Shared Function ConvertPts(ByVal pts As Geospatial.Vectors.PointCollection) As PointMs
        Dim out As New PointMs
        For i = 0 To pts.Count - 1
            out.Add(ConvertPtM(pts(i)))
        Next
        Return out
    End Function

    Public Shared Function ConvertPtCollection(ByVal pms As PointMs) As Geospatial.Vectors.PointCollection
        Dim out As New Geospatial.Vectors.PointCollection(pms.Count, False, False)
        For i = 0 To pms.Count - 1
            out.Add(Convert(pms(i)))
        Next
        Return out
    End Function

    ''' <summary>
    ''' Each bound is passed by name into its matching slot, so the differing parameter orders of
    ''' the two Extent constructors don't swap any sides.
    ''' </summary>
    Public Shared Function Convert(ByVal ext As Extent) As Geospatial.Vectors.Extent
        Return New Geospatial.Vectors.Extent(ext.Left, ext.Right, ext.Bottom, ext.Top)
    End Function
    Public Shared Function Convert(ByVal ext As Geospatial.Vectors.Extent) As Extent
        Return New Extent(ext.Right, ext.Left, ext.Top, ext.Bot)
    End Function

    Public Shared Function Convert(ByVal poly As Geospatial.Vectors.Polygon) As Polygon
        ' Closes the ring by repeating the first point. This assumes the polygon has at least one
        ' point.
        Dim pts As PointMs = ConvertPts(poly)
        pts.Add(pts.First)
        Return New Polygon(pts)
    End Function

    Public Shared Function Convert(ByVal poly As Polygon) As Geospatial.Vectors.Polygon
        Dim pts As Geospatial.Vectors.PointCollection = Converter.ConvertPtCollection(poly.CopyPoints)
        ' Removes the closing point that the library polygon carries. The list must not be empty,
        ' or RemoveAt gets -1.
        pts.RemoveAt(pts.Count - 1)
        Return New Geospatial.Vectors.Polygon(pts)
    End Function

    Public Shared Function Convert(ByVal poly As Geospatial.Vectors.Polyline) As Polyline
        Dim pts As PointMs = ConvertPts(poly)
        pts.Add(pts.First)
        Return New Polyline(pts)
    End Function

    Public Shared Function Convert(ByVal poly As Polyline) As Geospatial.Vectors.Polyline
        Dim pts As Geospatial.Vectors.PointCollection = Converter.ConvertPtCollection(poly.CopyPoints)
        ' Drops the last point, which undoes the append in the Geospatial-to-Polyline conversion,
        ' so a round trip keeps the point count.
        pts.RemoveAt(pts.Count - 1)
        Return New Geospatial.Vectors.Polyline(pts)
    End Function

    ''' <summary>
    ''' Concatenates all rings, each closed, into one point list, with pieceStarts giving each
    ''' ring's first index. For example, rings of 4 and 3 points become 5 and 4 points, so
    ''' pieceStarts is {0, 5} and the list holds 9 points.
    ''' </summary>
    Public Shared Function Convert(ByVal poly As Geospatial.Vectors.ComplexPolygon) As Polygon
        Dim pts As New PointMs
        Dim pieceStarts As New List(Of Integer)
        Dim pointIndex As Integer = 0
        For Each ply As Geospatial.Vectors.Polygon In poly.Rings
            pieceStarts.Add(pointIndex)
            Dim ppts As PointMs = ConvertPts(ply)
            ppts.Add(ppts.First)
            pts.AddRange(ppts)
            pointIndex += ppts.Count
        Next
        Return New Polygon(pts, pieceStarts.ToArray)
    End Function

    Public Shared Function Convert(ByVal tin As Tin) As Geospatial.Vectors.Tin
        Dim pts As PointMs = tin.CopyPoints
        ' One row per triangle holds its three vertex indices into pts. The point list conversion
        ' keeps the order, so these indices stay valid.
        Dim tris As Integer(,) = New Integer(tin.TriangleCount - 1, 2) {}
        For i = 0 To tin.TriangleCount - 1
            Dim tri As RasMapperLib.TinHelpers.TriangleStruct = tin.Triangle(i)
            tris(i, 0) = tri.p0
            tris(i, 1) = tri.p1
            tris(i, 2) = tri.p2
        Next
        Return New Geospatial.Vectors.Tin(Convert(pts), tris)
    End Function
End Class
End Namespace
