'RASGeometry piece: ties the geometry's hydraulic elements to the cells of a meteorological raster.
Partial Public Class RASGeometry

    ''' <summary>
    ''' Samples the geometry's 2D flow area cells and storage areas on the raster whose values the
    ''' met layers write to folder/Values (one value per raster cell, in RasterM.CellIndex order), and
    ''' saves which raster cell feeds each element under folder:
    ''' <list type="bullet">
    ''' <item>2D Flow Areas/{area}/Cell Raster Index: one Int32 per mesh cell, in the order of the
    ''' area's Cells Center Coordinate, the raster cell holding the cell centre, or -1 outside the raster.</item>
    ''' <item>Storage Areas/{area}/Raster Cell Index: the raster cells whose centres lie inside the
    ''' storage area; when none does, the cell holding its centroid (-1 outside the raster).</item>
    ''' </list>
    ''' The geometry is in the project projection. When a raster projection is given and differs,
    ''' points are carried between the two. Returns False (with an error message) when that fails.
    ''' </summary>
    Public Function SampleElementsAndSave(hw As H5Assist.H5Writer, raster As RasterM, projection As GDALAssist.Projection, folder As String, prog As Global.Utility.Progress.ProgressReporter) As Boolean
        If prog Is Nothing Then prog = Global.Utility.Progress.ProgressReporter.None
        Dim srs As GDALAssist.Projection = SharedData.SRSProjection
        Dim reproject As Boolean = projection IsNot Nothing AndAlso srs IsNot Nothing AndAlso Not projection.IsEqual(srs)
        Dim outsideCount As Integer = 0
        Try
            ' 2D flow areas: each cell centre takes the raster cell it falls in.
            For fid As Integer = 0 To D2FlowArea.FeatureCount - 1
                Dim mesh As MeshFV2D = D2FlowArea.Mesh(fid)
                If mesh.CellCount = 0 Then Continue For
                Dim x(mesh.CellCount - 1) As Double
                Dim y(mesh.CellCount - 1) As Double
                For c As Integer = 0 To mesh.CellCount - 1
                    x(c) = mesh.Cell(c).Point.X
                    y(c) = mesh.Cell(c).Point.Y
                Next
                If reproject Then GDALAssist.Projector.TransformPoints(srs, projection, x, y)
                Dim cellIdx(mesh.CellCount - 1) As Integer
                For c As Integer = 0 To cellIdx.Length - 1
                    cellIdx(c) = RasterCellIndexOrNone(raster, x(c), y(c))
                    If cellIdx(c) = -1 Then outsideCount += 1
                Next
                hw.WriteArray(folder & "/2D Flow Areas/" & D2FlowArea.GetFeatureName(fid) & "/Cell Raster Index", cellIdx)
            Next

            ' Storage areas: the raster cells whose centres lie inside the polygon.
            If StorageArea.FeatureCount > 0 Then
                ' The raster cell centres are carried into the project projection once for all areas.
                Dim cx(raster.CellCount - 1) As Double
                Dim cy(raster.CellCount - 1) As Double
                For i As Integer = 0 To raster.CellCount - 1
                    Dim center As PointM = raster.CellCenter(i)
                    cx(i) = center.X
                    cy(i) = center.Y
                Next
                If reproject Then GDALAssist.Projector.TransformPoints(projection, srs, cx, cy)
                For fid As Integer = 0 To StorageArea.FeatureCount - 1
                    Dim pgon As Polygon = StorageArea.Polygon(fid)
                    Dim cells As New List(Of Integer)
                    For i As Integer = 0 To cx.Length - 1
                        If cx(i) >= pgon.MinX AndAlso cx(i) <= pgon.MaxX AndAlso cy(i) >= pgon.MinY AndAlso cy(i) <= pgon.MaxY AndAlso
                            pgon.Contains(cx(i), cy(i)) Then cells.Add(i)
                    Next
                    If cells.Count = 0 Then
                        ' An area smaller than a raster cell takes the cell under its centroid.
                        Dim centroid As PointM = pgon.Centroid()
                        Dim x() As Double = {centroid.X}
                        Dim y() As Double = {centroid.Y}
                        If reproject Then GDALAssist.Projector.TransformPoints(srs, projection, x, y)
                        cells.Add(RasterCellIndexOrNone(raster, x(0), y(0)))
                        If cells(0) = -1 Then outsideCount += 1
                    End If
                    hw.WriteArray(folder & "/Storage Areas/" & StorageArea.GetFeatureName(fid) & "/Raster Cell Index", cells.ToArray())
                Next
            End If
        Catch ex As Exception
            prog.ReportError("Could not sample the 2D cells and storage areas on the raster: " & ex.Message)
            Return False
        End Try

        If outsideCount > 0 Then
            prog.ReportWarning(outsideCount & " 2D cell(s) or storage area(s) lie outside the raster and receive no data.")
        End If
        Return True
    End Function

    ''' <summary>
    ''' The raster cell holding (x, y), or -1 when the point is outside the raster or could not be
    ''' projected (NaN).
    ''' </summary>
    Private Shared Function RasterCellIndexOrNone(raster As RasterM, x As Double, y As Double) As Integer
        If Double.IsNaN(x) OrElse Double.IsNaN(y) OrElse Not raster.Contains(x, y) Then Return -1
        Return raster.CellIndex(x, y)
    End Function

End Class
