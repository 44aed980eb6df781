' Reprojects rectangular extents from one projection to another. Points are sampled along each
' extent's four edges, all samples are transformed together in one batch, and each extent's block
' of transformed points is reduced to its extreme coordinates. Extension overloads also convert
' between the two extent types and raster definitions.
Imports Geospatial.Vectors
Imports Geospatial.GDALAssist

Friend Module GDALAssistExtensions


    ''' <summary>
    ''' Returns 4*edgeDivisor points walking the boundary UL→UR→LR→LL. Each edge gives edgeDivisor
    ''' evenly spaced points, starting at its first corner and stopping short of the next corner,
    ''' which starts the following edge. With edgeDivisor 2 the points are UL, top midpoint, UR,
    ''' right midpoint, LR, bottom midpoint, LL, left midpoint.
    ''' </summary>
    Private Function GetEdgeDivisorPoints(ext As Extent, edgeDivisor As Integer) As Point()
        Dim outpts(edgeDivisor * 4 - 1) As Point

        For i = 0 To edgeDivisor - 1
            outpts(i) = New Point(ext.UpperLeft.X * (edgeDivisor - i) / edgeDivisor + ext.UpperRight.X * i / edgeDivisor,
                                  ext.UpperLeft.Y * (edgeDivisor - i) / edgeDivisor + ext.UpperRight.Y * i / edgeDivisor)
            outpts(edgeDivisor + i) = New Point(ext.UpperRight.X * (edgeDivisor - i) / edgeDivisor + ext.LowerRight.X * i / edgeDivisor,
                                                ext.UpperRight.Y * (edgeDivisor - i) / edgeDivisor + ext.LowerRight.Y * i / edgeDivisor)
            outpts(2 * edgeDivisor + i) = New Point(ext.LowerRight.X * (edgeDivisor - i) / edgeDivisor + ext.LowerLeft.X * i / edgeDivisor,
                                                    ext.LowerRight.Y * (edgeDivisor - i) / edgeDivisor + ext.LowerLeft.Y * i / edgeDivisor)
            outpts(3 * edgeDivisor + i) = New Point(ext.LowerLeft.X * (edgeDivisor - i) / edgeDivisor + ext.UpperLeft.X * i / edgeDivisor,
                                                    ext.LowerLeft.Y * (edgeDivisor - i) / edgeDivisor + ext.UpperLeft.Y * i / edgeDivisor)
        Next

        Return outpts
    End Function

    ''' <summary>
    ''' Whatever the names say, xmin/xmax track X extremes, ymin ends as the largest Y and ymax as
    ''' the smallest Y, and they reach Extent in that order.
    ''' </summary>
    Private Function SolveForBoundingBoxInDestinationCoordinates(pts() As Point) As Extent
        Dim xmin As Double = Double.MaxValue
        Dim ymin As Double = Double.MinValue
        Dim xmax As Double = Double.MinValue
        Dim ymax As Double = Double.MaxValue

        For i = 0 To pts.Length - 1
            If pts(i).X > xmax Then xmax = pts(i).X
            If pts(i).X < xmin Then xmin = pts(i).X
            If pts(i).Y > ymin Then ymin = pts(i).Y
            If pts(i).Y < ymax Then ymax = pts(i).Y
        Next

        Return New Extent(xmax, xmin, ymin, ymax)
    End Function

    <Runtime.CompilerServices.Extension>
    Public Function GetBoundingBoxBatched(c As List(Of Extent), fromProj As Geospatial.GDALAssist.Projection, toProj As Geospatial.GDALAssist.Projection, Optional edgeDivisor As Integer = 6) As List(Of Extent)
        Dim bbox = New List(Of Extent)

        ' Any Nothing argument yields an empty list rather than an exception.
        If c Is Nothing OrElse fromProj Is Nothing OrElse toProj Is Nothing Then
            Return bbox
        End If

        ' Every extent fills a contiguous block of 4*edgeDivisor points (24 with the default), so
        ' one TransformPoints call serves them all.
        Dim pts = New Point((edgeDivisor * 4 * (c.Count)) - 1) {}

        Dim k As Integer = 0
        For Each e In c
            Dim p() = GetEdgeDivisorPoints(e, edgeDivisor)
            System.Array.Copy(p, 0, pts, k, p.Length)
            k += p.Length
        Next

        ' Converting to the projector's point type and back keeps the array order, so block
        ' offsets still line up.
        Dim geoPts = pts.Select(Function(pt) Utilities.Converter.Convert(pt)).ToArray()
        Projector.TransformPoints(fromProj, toProj, geoPts)
        pts = geoPts.Select(Function(pt) Utilities.Converter.Convert(pt)).ToArray()

        ' Blocks are sliced in fill order, so the i-th box matches the i-th input extent.
        k = 0
        For i = 0 To c.Count - 1
            Dim p(edgeDivisor * 4 - 1) As Point
            System.Array.Copy(pts, k, p, 0, p.Length)
            bbox.Add(SolveForBoundingBoxInDestinationCoordinates(p))
            k += p.Length
        Next
        Return bbox
    End Function

    ''' <summary>
    ''' These overloads only delegate to Utilities.Converter.
    ''' </summary>
    <Runtime.CompilerServices.Extension>
    Public Function Convert(ext As Geospatial.Vectors.Extent) As Extent
        Return Utilities.Converter.Convert(ext)
    End Function

    <Runtime.CompilerServices.Extension>
    Public Function Convert(ext As Extent) As Geospatial.Vectors.Extent
        Return Utilities.Converter.Convert(ext)
    End Function

    <Runtime.CompilerServices.Extension>
    Public Function Convert(raster As Geospatial.Rasters.RasterDefinition) As RasterM
        Return Utilities.Converter.Convert(raster)
    End Function

End Module
