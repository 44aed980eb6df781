' Shared base for building a triangulated irregular network: derived classes fill _points and
' _triangles, and this class supplies slot reuse, point location, edge bookkeeping, consistency
' checks and exports. Each triangle stores three point indexes p0, p1, p2 and three neighbour
' indexes. Edge e runs from point e to point e+1 (wrapping to 0), and neighbour e is the triangle
' across that edge, with -1 meaning none. Point location walks from triangle to neighbour by
' cross-product signs, which assumes counter-clockwise vertices. Indexes pushed on
' _deletedTrianglesStack are overwritten by later AddTriangle calls instead of growing the list.
Imports System.Collections.Generic
Imports System.Drawing
Imports RasMapperLib.TinHelpers

Public MustInherit Class TINFactory

    ''' <summary>
    ''' Distance within which a query point counts as an existing vertex in
    ''' FindTriangleAndPointIndexes.
    ''' </summary>
    Protected _tolerance As Double
    Protected _points As PointMs = New PointMs()
    Protected _triangles As List(Of DevelopmentTriangle)
    Protected _deletedTrianglesStack As Stack(Of Integer)


    Protected Sub New(nearPointTolerance As Double)
        _tolerance = nearPointTolerance
        _triangles = New List(Of DevelopmentTriangle)()
        _deletedTrianglesStack = New Stack(Of Integer)()
    End Sub


    ''' <summary>
    ''' Returns False at the first triangle that breaks a rule: all three vertices share one X or
    ''' one Y, it has no neighbour at all, a neighbour does not list it back, or the same neighbour
    ''' appears on two edges. A network made of one lone triangle therefore fails.
    ''' </summary>
    Protected Shared Function Validate(points As PointMs, triangles As List(Of DevelopmentTriangle)) As Boolean
        For t As Integer = 0 To triangles.Count - 1
            Dim dt As DevelopmentTriangle = triangles(t)
            If points(dt.p0).X = points(dt.p1).X AndAlso points(dt.p0).X = points(dt.p2).X Then Return False
            If points(dt.p0).Y = points(dt.p1).Y AndAlso points(dt.p0).Y = points(dt.p2).Y Then Return False
            If dt.at0 = -1 AndAlso dt.at1 = -1 AndAlso dt.at2 = -1 Then Return False
            If dt.at0 <> -1 Then
                Dim at As DevelopmentTriangle = triangles(dt.at0)
                If at.at0 <> t AndAlso at.at1 <> t AndAlso at.at2 <> t Then Return False
                If dt.at0 = dt.at1 OrElse dt.at0 = dt.at2 Then Return False
            End If
            If dt.at1 <> -1 Then
                Dim at As DevelopmentTriangle = triangles(dt.at1)
                If at.at0 <> t AndAlso at.at1 <> t AndAlso at.at2 <> t Then Return False
                If dt.at1 = dt.at0 OrElse dt.at1 = dt.at2 Then Return False
            End If
            If dt.at2 <> -1 Then
                Dim at As DevelopmentTriangle = triangles(dt.at2)
                If at.at0 <> t AndAlso at.at1 <> t AndAlso at.at2 <> t Then Return False
                If dt.at2 = dt.at0 OrElse dt.at2 = dt.at1 Then Return False
            End If
        Next
        Return True
    End Function


    ''' <summary>
    ''' When a freed index is waiting it is popped and its old triangle replaced, so the returned
    ''' index can be below Count; otherwise the triangle is appended and the new last index
    ''' returned.
    ''' </summary>
    Protected Function AddTriangle(p0 As Integer, p1 As Integer, p2 As Integer, Optional at0 As Integer = -1, Optional at1 As Integer = -1, Optional at2 As Integer = -1) As Integer
        Dim dt = New DevelopmentTriangle(p0, p1, p2, at0, at1, at2)
        If _deletedTrianglesStack.Count <> 0 Then
            Dim idx As Integer = _deletedTrianglesStack.Pop()
            _triangles(idx) = dt
            Return idx
        End If
        Dim count As Integer = _triangles.Count
        _triangles.Add(dt)
        Return count
    End Function


    Protected Sub FindTriangleAndPointIndexes(point As PointM, ByRef t As Integer, ByRef p As Integer)
        t = FindTriangleContainingPoint(point)
        If t = -1 Then
            p = -1
        Else
            Dim dt As DevelopmentTriangle = _triangles(t)
            ' A vertex index is reported only when the point lies within tolerance of one of the
            ' triangle's corners; ClosestPoint then picks whichever corner is nearest.
            If point.CloseTo(_points(dt.p0), _tolerance) OrElse point.CloseTo(_points(dt.p1), _tolerance) OrElse point.CloseTo(_points(dt.p2), _tolerance) Then
                p = ClosestPoint(point, dt.p0, dt.p1, dt.p2)
            Else
                p = -1
            End If
        End If
    End Sub

    Protected Sub FindTriangleAndNearestPointIndex(point As PointM, ByRef t As Integer, ByRef p As Integer)
        t = FindTriangleContainingPoint(point)
        If t = -1 Then
            p = -1
        Else
            Dim dt As DevelopmentTriangle = _triangles(t)
            ' Unlike FindTriangleAndPointIndexes, the nearest corner is returned however far away
            ' it is.
            p = ClosestPoint(point, dt.p0, dt.p1, dt.p2)
        End If
    End Sub


    Public Function FindTriangleContainingPoint(point As PointM) As Integer
        ' Static locals in an instance method persist per instance, so each search starts from the
        ' triangle where the previous one finished, which keeps walks short for successive nearby
        ' points; the scratch array persists the same way.
        Static triangle As Integer = 0
        ' After a walk leaves the hull the stored start is -1, and a shorter list can leave it
        ' past the end, so both cases restart at triangle 0.
        If triangle < 0 Then triangle = 0
        If triangle > _triangles.Count - 1 Then triangle = 0

        Dim i As Integer = 0
        Dim prev_t As Integer = -1
        Dim adj_t As Integer = -1
        Static p As Double() = New Double(2) {}
        Do
            Dim t As DevelopmentTriangle = _triangles(triangle)
            p(0) = CrossProduct(_points(t.p0), _points(t.p1), point)
            p(1) = CrossProduct(_points(t.p1), _points(t.p2), point)
            p(2) = CrossProduct(_points(t.p2), _points(t.p0), point)
            Dim pMinIndex As Integer = Utility.Math.Min3Index(p(0), p(1), p(2))
            ' With counter-clockwise vertices, all three cross products are non-negative exactly
            ' when the point is inside or on the boundary; otherwise the walk crosses the edge
            ' with the most negative value, so (0.5, -2, -0.1) steps across edge 1 into at1.
            If p(pMinIndex) >= 0 Then Return triangle

            If pMinIndex = 0 Then
                adj_t = t.at0
            ElseIf pMinIndex = 1 Then
                adj_t = t.at1
            Else
                adj_t = t.at2
            End If
            ' Stepping straight back into the triangle just left would oscillate, as happens when
            ' the point sits in a gap beside two triangles, so the current triangle is returned
            ' instead.
            If prev_t = adj_t Then Return triangle
            prev_t = triangle
            triangle = adj_t
            i += 1
        Loop Until triangle = -1 Or i = _triangles.Count

        ' -1 means the walk crossed a hull edge, or took as many steps as there are triangles
        ' without finding a container.
        Return -1
    End Function


    ''' <summary>
    ''' Same walk without the back-step guard, so a walk that bounces between two triangles runs to
    ''' the step limit and returns -1 rather than a nearby triangle.
    ''' </summary>
    Public Function FindTriangleContainingPoint2(point As PointM) As Integer
        Static triangle As Integer = 0
        If triangle < 0 Then triangle = 0
        If triangle > _triangles.Count - 1 Then triangle = 0

        Dim i As Integer = 0
        Static p As Double() = New Double(2) {}
        Do
            Dim t As DevelopmentTriangle = _triangles(triangle)
            p(0) = CrossProduct(_points(t.p0), _points(t.p1), point)
            p(1) = CrossProduct(_points(t.p1), _points(t.p2), point)
            p(2) = CrossProduct(_points(t.p2), _points(t.p0), point)
            Dim pMinIndex As Integer = Utility.Math.Min3Index(p(0), p(1), p(2))
            If p(pMinIndex) >= 0 Then Return triangle

            If pMinIndex = 0 Then
                triangle = t.at0
            ElseIf pMinIndex = 1 Then
                triangle = t.at1
            Else
                triangle = t.at2
            End If
            i += 1
        Loop Until triangle = -1 Or i = _triangles.Count

        Return -1
    End Function


    ''' <summary>
    ''' Twice the signed area of triangle a-b-c: positive when c lies left of the line from a to b,
    ''' zero when collinear; a=(0,0), b=(1,0), c=(0,1) gives 1*1 - 0*0 = 1.
    ''' </summary>
    Protected Function CrossProduct(a As PointM, b As PointM, c As PointM) As Double
        Return (b.X - a.X) * (c.Y - a.Y) - (b.Y - a.Y) * (c.X - a.X)
    End Function

    ''' <summary>
    ''' Z and M are taken from the given point only when it carries them, so a vertex keeps its
    ''' existing value for any missing component.
    ''' </summary>
    Protected Sub UpdatePointZM(p As Integer, point As PointM)
        If point.HasZ Then
            Dim t1 = _points(p)
            t1.Z = point.Z
            _points(p) = t1
        End If
        If point.HasM Then
            Dim t2 = _points(p)
            t2.M = point.M
            _points(p) = t2
        End If
    End Sub

    ''' <summary>
    ''' Marks the edge joining pA and pB, in either direction, on triangle t and then the matching
    ''' edge on the neighbour across it, so both sides of a shared edge agree; with a -1 neighbour
    ''' only t is marked.
    ''' </summary>
    Protected Sub SetEdgeType(t As Integer, pA As Integer, pB As Integer, isPerimeter As Boolean)
        Dim dt As DevelopmentTriangle = _triangles(t)
        Dim at As Integer
        If (dt.p0 = pA AndAlso dt.p1 = pB) OrElse (dt.p0 = pB AndAlso dt.p1 = pA) Then
            dt.SetEdge(0, isPerimeter)
            at = dt.at0
        ElseIf (dt.p1 = pA AndAlso dt.p2 = pB) OrElse (dt.p1 = pB AndAlso dt.p2 = pA) Then
            dt.SetEdge(1, isPerimeter)
            at = dt.at1
        ElseIf (dt.p2 = pA AndAlso dt.p0 = pB) OrElse (dt.p2 = pB AndAlso dt.p0 = pA) Then
            dt.SetEdge(2, isPerimeter)
            at = dt.at2
        End If

        If at <> -1 Then
            dt = _triangles(at)
            If (dt.p0 = pA AndAlso dt.p1 = pB) OrElse (dt.p0 = pB AndAlso dt.p1 = pA) Then
                dt.SetEdge(0, isPerimeter)
            ElseIf (dt.p1 = pA AndAlso dt.p2 = pB) OrElse (dt.p1 = pB AndAlso dt.p2 = pA) Then
                dt.SetEdge(1, isPerimeter)
            ElseIf (dt.p2 = pA AndAlso dt.p0 = pB) OrElse (dt.p2 = pB AndAlso dt.p0 = pA) Then
                dt.SetEdge(2, isPerimeter)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Strict comparisons settle ties toward the later vertex: distances (3, 3, 5) return p1, and
    ''' three equal distances return p2.
    ''' </summary>
    Private Function ClosestPoint(point As PointM, p0 As Integer, p1 As Integer, p2 As Integer) As Integer
        Dim d0 = point.DistanceTo(_points(p0))
        Dim d1 = point.DistanceTo(_points(p1))
        Dim d2 = point.DistanceTo(_points(p2))
        If d0 < d1 Then
            If d0 < d2 Then Return p0
            Return p2
        ElseIf d1 < d2 Then
            Return p1
        End If
        Return p2
    End Function

    ''' <summary>
    ''' Edge e012 runs from vertex e012 to the next vertex cyclically; any value other than 0, 1 or
    ''' 2 throws.
    ''' </summary>
    Protected Function Edge(t As Integer, e012 As Integer) As SegmentM
        If e012 = 0 Then
            Return New SegmentM(_points(_triangles(t).p0), _points(_triangles(t).p1))
        ElseIf e012 = 1 Then
            Return New SegmentM(_points(_triangles(t).p1), _points(_triangles(t).p2))
        ElseIf e012 = 2 Then
            Return New SegmentM(_points(_triangles(t).p2), _points(_triangles(t).p0))
        End If
        Throw New ArgumentOutOfRangeException()
    End Function

    Protected Function EdgeFirstPoint(t As Integer, e012 As Integer) As Integer
        If e012 = 0 Then Return _triangles(t).p0
        If e012 = 1 Then Return _triangles(t).p1
        If e012 = 2 Then Return _triangles(t).p2
        Throw New ArgumentOutOfRangeException()
    End Function

    Protected Function EdgeLastPoint(t As Integer, e012 As Integer) As Integer
        If e012 = 0 Then Return _triangles(t).p1
        If e012 = 1 Then Return _triangles(t).p2
        If e012 = 2 Then Return _triangles(t).p0
        Throw New ArgumentOutOfRangeException()
    End Function

    ''' <summary>
    ''' Cyclic predecessor of an edge number, so 0 is preceded by 2; e012After is the matching
    ''' successor, where 2 is followed by 0.
    ''' </summary>
    Protected Function e012Before(e012 As Integer) As Integer
        If e012 = 0 Then Return 2
        If e012 = 1 Then Return 0
        If e012 = 2 Then Return 1
        Throw New ArgumentOutOfRangeException()
    End Function

    Protected Function e012After(e012 As Integer) As Integer
        If e012 = 0 Then Return 1
        If e012 = 1 Then Return 2
        If e012 = 2 Then Return 0
        Throw New ArgumentOutOfRangeException()
    End Function

    ''' <summary>
    ''' The triangle across edge e012, or -1 when that edge is on the hull.
    ''' </summary>
    Protected Function AdjacentTriangle(t As Integer, e012 As Integer) As Integer
        If e012 = 0 Then Return _triangles(t).at0
        If e012 = 1 Then Return _triangles(t).at1
        If e012 = 2 Then Return _triangles(t).at2
        Throw New ArgumentOutOfRangeException()
    End Function


    ''' <summary>
    ''' Draws every triangle slot and point into an image with a world file beside it, for
    ''' inspection in GIS software; _offsetRestore is added back to the georeferencing so the image
    ''' lands at real coordinates.
    ''' </summary>
    Protected Sub DebugExportBitmap(filename As String, _offsetRestore As PointM, Optional heightWidth As Integer = 8000)
        If System.IO.File.Exists(filename) Then System.IO.File.Delete(filename)

        Dim extMinX As Double, extMinY As Double, extMaxX As Double, extMaxY As Double
        _points.MaxMinXY(extMaxX, extMinX, extMaxY, extMinY)
        Dim ext As Extent = New Extent(extMaxX, extMinX, extMaxY, extMinY)
        ext = ext.Ratio(1.05)

        Dim w As Integer = heightWidth
        Dim h As Integer = heightWidth
        ' The longer side of the extent gets heightWidth pixels and the shorter one is scaled to
        ' match: DeltaX 200, DeltaY 100 and 8000 give w = 4000, and because Bitmap takes width
        ' first the image is 8000 wide and 4000 high.
        If ext.DeltaX > ext.DeltaY Then
            w = CInt(h * (ext.DeltaY / ext.DeltaX))
        Else
            h = CInt(w * (ext.DeltaX / ext.DeltaY))
        End If

        Using bmp As New Bitmap(h, w), g As Graphics = Graphics.FromImage(bmp), font_normal As New Font("Verdana", 10, FontStyle.Regular)

        Dim r As RasterM = New RasterM(w, h, ext.MaxX, ext.MinX, ext.MaxY, ext.MinY)
        Dim wf As String = Utilities.Path.CreateWorldFilename(filename)
        ' World file lines are the pixel size, two rotation terms, a negative pixel size because
        ' rows run downward, and then the centre of the upper-left pixel, hence the half-cell
        ' shifts.
        System.IO.File.WriteAllLines(wf, {r.CellSize.ToString(), "0", "0", "-" & r.CellSize.ToString(), Format(r.MinX + _offsetRestore.X + r.CellSize * 0.5, ""), Format(r.MaxY + _offsetRestore.Y - r.CellSize * 0.5, "")})

        For t As Integer = 0 To _triangles.Count - 1
            Dim dt = _triangles(t)
            Dim x0 As Integer = r.Col(_points(dt.p0).X)
            Dim y0 As Integer = r.Row(_points(dt.p0).Y)
            Dim x1 As Integer = r.Col(_points(dt.p1).X)
            Dim y1 As Integer = r.Row(_points(dt.p1).Y)
            Dim x2 As Integer = r.Col(_points(dt.p2).X)
            Dim y2 As Integer = r.Row(_points(dt.p2).Y)

            ' Labels each triangle with its index at the average of its three pixel corners.
            DebugExportDrawText(g, font_normal, CInt((x0 + x1 + x2) / 3), CInt((y0 + y1 + y2) / 3), t.ToString())

            ' Breakline colour takes precedence over perimeter colour when an edge is both.
            g.DrawLine(DebugExportEdgePen(dt.IsEdge0Breakline, dt.IsEdge0Perimeter), x0, y0, x1, y1)
            g.DrawLine(DebugExportEdgePen(dt.IsEdge1Breakline, dt.IsEdge1Perimeter), x1, y1, x2, y2)
            g.DrawLine(DebugExportEdgePen(dt.IsEdge2Breakline, dt.IsEdge2Perimeter), x2, y2, x0, y0)
        Next

        For i As Integer = 0 To _points.Count - 1
            Dim p As PointM = _points(i)
            Dim x As Integer = r.Col(p.X)
            Dim y As Integer = r.Row(p.Y)

            DebugExportDrawText(g, font_normal, x, y, i.ToString())
            g.FillEllipse(Brushes.Red, x - 2, y - 2, 5, 5)
        Next

        g.Dispose()
        bmp.Save(filename)
        End Using
    End Sub

    Protected Sub DebugExportShapefile(filename As String)
        Dim pointlayer As PointFeatureLayer = New PointFeatureLayer("pts")
        pointlayer.AddAttributeColumn("ID", GetType(Integer), Nothing, DataColumnViewState.FreeRange)
        pointlayer.ChangeSymbology(New PointSymbol(PointSymbolType.Circle, 4, Color.Black, Color.Aqua))
        For i As Integer = 0 To _points.Count - 1
            ' The ID attribute holds the point's index in _points, matching the point labels in
            ' the bitmap export.
            pointlayer.AddFeature(New Point(_points(i)))("ID") = i
        Next
        pointlayer.SourceFilename = filename
        pointlayer.Save()
    End Sub


    ''' <summary>
    ''' One feature per point, in index order, so feature order matches point indexes.
    ''' </summary>
    Public Function ExportToComputedPointLayer(layername As String) As FeatureLayer
        Dim computedPointLayer = New PointFeatureLayer(layername)
        For i As Integer = 0 To _points.Count - 1
            computedPointLayer.AddFeature(New Point(_points(i)))
        Next
        computedPointLayer.ChangeSymbology(New PointSymbol(PointSymbolType.Circle, 5, Color.DeepPink, Color.DeepPink))
        computedPointLayer.ChangeSymbology(New Pen(Brushes.Black, 1))
        Return computedPointLayer
    End Function

    ''' <summary>
    ''' Each triangle becomes a closed polyline of four vertices with the first repeated, so points
    ''' A, B, C give A-B-C-A; every slot in _triangles is exported, including one whose index is
    ''' waiting on _deletedTrianglesStack.
    ''' </summary>
    Public Function ExportToComputedTriLayer(layername As String) As FeatureLayer
        Dim computedTriangleLayer = New PolylineFeatureLayer(layername)
        For i As Integer = 0 To _triangles.Count - 1
            Dim pl = New PointMs()
            Dim la = _points(_triangles(i).p0)
            Dim lb = _points(_triangles(i).p1)
            Dim lc = _points(_triangles(i).p2)
            pl.Add(la)
            pl.Add(lb)
            pl.Add(lc)
            pl.Add(la)
            computedTriangleLayer.AddFeature(New Polyline(pl))
        Next
        computedTriangleLayer.ChangeSymbology(New PointSymbol(PointSymbolType.Circle, 5, Color.DeepPink, Color.DeepPink))
        computedTriangleLayer.ChangeSymbology(New Pen(Brushes.Black, 1))
        Return computedTriangleLayer
    End Function


    Private Function DebugExportEdgePen(breakline As Boolean, perimeter As Boolean) As Pen
        If breakline Then Return Pens.Blue
        If perimeter Then Return Pens.Red
        Return Pens.Gray
    End Function

    Private Sub DebugExportDrawText(g As Graphics, font As Font, xp As Integer, yp As Integer, text As String)
        Dim size As SizeF = g.MeasureString(text, font)
        ' Shifting by half the measured text size centres the label on the given pixel.
        g.DrawString(text, font, Brushes.Black, xp - size.Width * 0.5, yp - size.Height * 0.5)
    End Sub

End Class
