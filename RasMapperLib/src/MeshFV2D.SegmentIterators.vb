Imports RasMapperLib.Mesh

Partial Public Class MeshFV2D
    Inherits Feature

    ''' <summary>
    ''' Returns the segments that make up every face of the specified cell.
    ''' </summary>
    ''' <param name="c">The cell index.</param>
    Public Iterator Function CellSegments(c As Integer) As IEnumerable(Of SegmentM)
        For Each f As Integer In _cells(c).Faces
            ' Segments keep each face's A-to-B direction and are not reversed to follow the cell's
            ' outline.
            For Each seg As SegmentM In FaceSegments(f)
                Yield seg
            Next
        Next
    End Function

    ''' <summary>
    ''' Returns the segments of the specified face, from face point A through the internal points to face point B.
    ''' </summary>
    ''' <param name="f">The face index.</param>
    Public Iterator Function FaceSegments(f As Integer) As IEnumerable(Of SegmentM)
        Dim seg As SegmentM
        Dim fc As Face = Faces(f)
        seg.A = FacePoints(fc.fpA).PointM()
        ' Nothing and an empty list are treated alike, as one straight segment from A to B.
        If fc.InternalPoints Is Nothing OrElse fc.InternalPoints.Count = 0 Then
            seg.B = FacePoints(fc.fpB).PointM()
            Yield seg
        Else
            seg.B = fc.InternalPoints(0)
            Yield seg
            ' Runs zero times with one internal point. With two, the face yields three segments: A
            ' to p0, p0 to p1, and p1 to B.
            For i As Integer = 0 To fc.InternalPoints.Count - 2
                seg.A = fc.InternalPoints(i)
                seg.B = fc.InternalPoints(i + 1)
                Yield seg
            Next
            seg.A = fc.InternalPoints.Last()
            seg.B = FacePoints(fc.fpB).PointM()
            Yield seg
        End If
    End Function

End Class
