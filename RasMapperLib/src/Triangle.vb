' Models a triangle map feature as three unrotated vertices plus a rotation angle about a center,
' and caches the rotated vertices used for drawing, containment, intersection and polygon output.
' The two Initialize overloads are where the vertex, edge, bounds and rotated-vertex fields get
' filled, so a change of shape or angle goes back through them. The reported extent (MinX..MaxY)
' comes from the unrotated vertices, while hit tests and clipping run on the rotated ones.
' GetContainedSubsegments walks a polyline's crossings with the rotated edges to find the
' stretches inside. TriangleEditable holds a copy for editing and rebuilds itself through
' Initialize when transformed or rotated.
Imports System.Drawing
Imports System.Drawing.Drawing2D

Public Class Triangle
    Inherits AffineFeature

    ''' <summary>
    ''' Axis-aligned bounds of the unrotated vertices. They back MaxX/MinX/MaxY/MinY and so the
    ''' bounding-rectangle checks.
    ''' </summary>
    Private _maxX As Double
    Private _minX As Double
    Private _maxY As Double
    Private _minY As Double
    Private _ptA As Point
    Public ReadOnly Property PointA As Point
        Get
            Return _ptA
        End Get
    End Property
    Private _ptB As Point
    Public ReadOnly Property PointB As Point
        Get
            Return _ptB
        End Get
    End Property
    Private _ptC As Point
    Public ReadOnly Property PointC As Point
        Get
            Return _ptC
        End Get
    End Property
    ''' <summary>
    ''' Vertices turned by AngleRotation about Center. Contains, Intersects, plotting and
    ''' DiscretizeToPolygon work on these, not on _ptA.._ptC.
    ''' </summary>
    Private _ptARotated As Point
    Private _ptBRotated As Point
    Private _ptCRotated As Point
    ''' <summary>
    ''' Edges A→B, B→C and C→A of the unrotated vertices. They give perimeter lengths and corner
    ''' angles, which rotation doesn't change.
    ''' </summary>
    Private _segA As SegmentM
    Private _segB As SegmentM
    Private _segC As SegmentM
    Private _width As Double
    Public ReadOnly Property Width As Double
        Get
            Return _width
        End Get
    End Property
    Private _height As Double
    Public ReadOnly Property Height As Double
        Get
            Return _height
        End Get
    End Property

    ''' <summary>
    ''' Fixed traits: no Z or M ranges (NaN), a single part, drawn with outline and fill.
    ''' </summary>
    Public Overrides ReadOnly Property HasZ As Boolean = False
    Public Overrides ReadOnly Property HasM As Boolean = False
    Public Overrides ReadOnly Property MaxZ As Double = Double.NaN
    Public Overrides ReadOnly Property MinZ As Double = Double.NaN
    Public Overrides ReadOnly Property MaxM As Double = Double.NaN
    Public Overrides ReadOnly Property MinM As Double = Double.NaN
    Public Overrides ReadOnly Property Count As Integer = 1
    Public Overrides ReadOnly Property MaxMinXYDefined As Boolean = True
    Public Overrides ReadOnly Property UsesPointSymbol As Boolean = False
    Public Overrides ReadOnly Property UsesPen As Boolean = True
    Public Overrides ReadOnly Property UsesBrush As Boolean = True
    Public Overrides ReadOnly Property UsesSurfaceFill As Boolean = False

    Public Sub New(x As Double, y As Double, width As Double)
        Dim pt As New PointM(x, y)
        Initialize(pt, width, width, 0)
    End Sub
    Public Sub New(x As Double, y As Double, width As Double, height As Double)
        Dim pt As New PointM(x, y)
        Initialize(pt, width, height, 0)
    End Sub
    Public Sub New(x As Double, y As Double, width As Double, height As Double, angleRotation As Double)
        Dim pt As New PointM(x, y)
        Initialize(pt, width, height, angleRotation)
    End Sub

    Public Sub New(center As PointM, width As Double)
        Initialize(center, width, width, 0)
    End Sub
    Public Sub New(center As PointM, width As Double, height As Double)
        Initialize(center, width, height, 0)
    End Sub
    Public Sub New(center As PointM, width As Double, height As Double, angleRotation As Double, Optional rotateOnAB As Boolean = False)
        Initialize(center, width, height, angleRotation, rotateOnAB)
    End Sub

    ''' <summary>
    ''' Here the center is taken as given rather than recomputed, and rotation pivots on it.
    ''' </summary>
    Public Sub New(center As PointM, ptA As Point, ptB As Point, ptC As Point, angleRotation As Double)
        Initialize(center, ptA, ptB, ptC, angleRotation)
    End Sub

    Public Sub New(ptA As Point, ptB As Point, ptC As Point, angleRotation As Double)
        ' The center is the centroid; for example, A(0,0), B(6,0), C(3,9) gives (3,3).
        Dim center As New PointM((ptA.X + ptB.X + ptC.X) / 3, (ptA.Y + ptB.Y + ptC.Y) / 3)
        Initialize(center, ptA, ptB, ptC, angleRotation)
    End Sub

    ''' <summary>
    ''' Builds an isosceles triangle from a size: base A→B along the bottom of the box, apex C
    ''' centered at the top. With center (10,10), width 4 and height 6 this gives A(8,7), B(12,7),
    ''' C(10,13). With rotateOnAB the base sits on the center line instead, giving A(8,10),
    ''' B(12,10), C(10,16), so rotation pivots on the middle of AB.
    ''' </summary>
    Protected Sub Initialize(c As PointM, width As Double, height As Double, angleRotation As Double, Optional rotateOnAB As Boolean = False)
        _center = c
        _width = width
        _height = height
        _maxX = c.X + width / 2
        _minX = c.X - width / 2
        If Not rotateOnAB Then
            _maxY = c.Y + height / 2
            _minY = c.Y - height / 2
        Else
            _maxY = c.Y + height
            _minY = c.Y
        End If
        ' Center and angle are stored before GetRotatedPoints runs, since it reads both.
        _angleRotation = angleRotation

        _ptA = New Point(_minX, _minY)
        _ptB = New Point(_maxX, _minY)
        _ptC = New Point((_minX + _maxX) / 2, _maxY)

        _segA = New SegmentM(_ptA.PointM, _ptB.PointM)
        _segB = New SegmentM(_ptB.PointM, _ptC.PointM)
        _segC = New SegmentM(_ptC.PointM, _ptA.PointM)

        Dim rotatedPoints = GetRotatedPoints()
        _ptARotated = rotatedPoints(0)
        _ptBRotated = rotatedPoints(1)
        _ptCRotated = rotatedPoints(2)
        ' The modification box is rebuilt around the current center every time, then enabled for
        ' drawing.
        MakeModificationBoundingBox(Center)
        CanDrawModificationBoundingBox = True
    End Sub

    ''' <summary>
    ''' Bounds and width/height come from the given vertices, while the center is used as passed.
    ''' </summary>
    Protected Sub Initialize(center As PointM, ptA As Point, ptB As Point, ptC As Point, angleRotation As Double)
        _center = center
        _ptA = ptA
        _ptB = ptB
        _ptC = ptC
        _segA = New SegmentM(_ptA.PointM, _ptB.PointM)
        _segB = New SegmentM(_ptB.PointM, _ptC.PointM)
        _segC = New SegmentM(_ptC.PointM, _ptA.PointM)

        _angleRotation = angleRotation
        ' For example, A(0,0), B(6,0), C(3,9) gives X 0..6, Y 0..9, width 6 and height 9.
        _minX = Math.Min(Math.Min(_ptA.x, _ptB.x), _ptC.x)
        _maxX = Math.Max(Math.Max(_ptA.x, _ptB.x), _ptC.x)
        _minY = Math.Min(Math.Min(_ptA.y, _ptB.y), _ptC.y)
        _maxY = Math.Max(Math.Max(_ptA.y, _ptB.y), _ptC.y)
        _width = _maxX - _minX
        _height = _maxY - _minY

        Dim pts = GetRotatedPoints()
        _ptARotated = pts(0)
        _ptBRotated = pts(1)
        _ptCRotated = pts(2)
        MakeModificationBoundingBox(center)
        CanDrawModificationBoundingBox = True
    End Sub

    Public Overrides ReadOnly Property SummaryText As String
        Get
            Return "Point A: " + _ptA.ToString() + " Point B: " + _ptB.ToString() + " Point C: " + _ptC.ToString()
        End Get
    End Property

    Public Overrides ReadOnly Property MaxX As Double
        Get
            Return _maxX
        End Get
    End Property

    Public Overrides ReadOnly Property MinX As Double
        Get
            Return _minX
        End Get
    End Property

    Public Overrides ReadOnly Property MaxY As Double
        Get
            Return _maxY
        End Get
    End Property

    Public Overrides ReadOnly Property MinY As Double
        Get
            Return _minY
        End Get
    End Property

    Public Overrides Sub ScaleFeature(transformer As Transform, index As ModificationBoundingBoxIndices)
    End Sub
    ''' <summary>
    ''' Subtracts the transform's angle, then normalizes to [0,360). For example, 10 − 30 = −20, Mod
    ''' leaves −20, and adding 360 gives 340. The transform must be an Affine or CType throws.
    ''' Reinitializing with the same unrotated vertices recomputes the rotated ones and the box.
    ''' </summary>
    Public Overrides Sub RotateFeature(transformer As Transform)
        Dim angle As Double
        angle = _angleRotation - CType(transformer, Affine).AngleRotationDegrees
        angle = angle Mod 360
        If angle < 0 Then angle += 360
        Initialize(_center, _ptA, _ptB, _ptC, angle)
    End Sub

    ''' <summary>
    ''' The hash covers the unrotated vertices and the angle in a fixed order; the center is not
    ''' part of it.
    ''' </summary>
    Public Overrides Sub MD5HashAppend(hash As Utility.Hash)
        hash.Add(New Double() {_ptA.x, _ptA.y, _ptB.x, _ptB.y, _ptC.x, _ptC.y, AngleRotation})
    End Sub

    Public Overrides Function GetUnrotatedBoundingBox() As Extent
        Return GetExtent()
    End Function

    Public Overrides Function ToString() As String
        Return SummaryText
    End Function

    Public Overrides Function LabelPoint(layer As FeatureLayer) As PointM
        Return _center
    End Function

    ''' <summary>
    ''' Exact match on the unrotated vertices, paired A with A, B with B and C with C, and on the
    ''' angle. The same shape with its vertices relabeled compares unequal.
    ''' </summary>
    Public Overrides Function EqualXY(feature As Feature) As Boolean
        If feature Is Nothing Then
            Return False
        End If
        If TypeOf (feature) IsNot Triangle Then
            Return False
        Else
            Dim otherFE As Triangle = feature

            If otherFE.PointA.EqualXY(PointA) AndAlso
                otherFE.PointB.EqualXY(PointB) AndAlso
                otherFE.PointC.EqualXY(PointC) AndAlso
                otherFE.AngleRotation = AngleRotation Then
                Return True
            Else
                Return False
            End If

        End If
    End Function

    ''' <summary>
    ''' One tolerance serves both as a point distance and as an angle difference in degrees.
    ''' </summary>
    Public Overrides Function RoughlyEqualXY(feature As Feature, tolerance As Double) As Boolean
        If feature Is Nothing Then
            Return False
        End If
        If TypeOf (feature) IsNot Triangle Then
            Return False
        Else
            Dim otherFE As Triangle = feature

            If otherFE.PointA.RoughlyEqualXY(PointA, tolerance) AndAlso
                otherFE.PointB.RoughlyEqualXY(PointB, tolerance) AndAlso
                otherFE.PointC.RoughlyEqualXY(PointC, tolerance) AndAlso
                Math.Abs(otherFE.AngleRotation - AngleRotation) < tolerance Then
                Return True
            Else
                Return False
            End If


        End If
    End Function
    ''' <summary>
    ''' The near distance plays no part here; a point hits only if Contains accepts it.
    ''' </summary>
    Public Overrides Function Intersects(PointM As PointM, nearDistance As Double) As Boolean
        Return Contains(PointM)
    End Function

    ''' <summary>
    ''' A quick reject on bounding rectangles, then the rotated edges are tested against the extent.
    ''' If no edge crosses, the extent lies wholly inside the triangle or misses it, so testing one
    ''' corner decides.
    ''' </summary>
    Public Overrides Function Intersects(extent As Extent) As Boolean
        If extent.MBROverlaps(Me) Then
            Dim segA As SegmentM = New SegmentM(_ptARotated.PointM, _ptBRotated.PointM)
            Dim segB As SegmentM = New SegmentM(_ptBRotated.PointM, _ptCRotated.PointM)
            Dim segC As SegmentM = New SegmentM(_ptCRotated.PointM, _ptARotated.PointM)
            If segA.Intersects(extent) OrElse segB.Intersects(extent) OrElse segC.Intersects(extent) Then
                Return True
            Else
                Return Contains(extent.UpperLeft)
            End If
        Else
            Return False
        End If
    End Function

    Public Overrides Function AvailablePlotOptions(debugMode As Boolean) As List(Of PlotOption)
        Return New List(Of PlotOption)
    End Function

    Public Overrides Function PlotFeature(raster As RasterM, g As Geospatial.Rendering.IGraphics, symbology As Symbology, Optional plotOptions As PlotOptionCollection = Nothing) As Boolean
        ' When the rotated triangle misses the raster's extent, nothing is drawn and the result is
        ' False.
        If Intersects(raster.ComputeExtent()) Then
            ' The rotated vertices are mapped to pixel coordinates; the same three points feed
            ' both the outline and the fill.
            Dim pts = {
                raster.CreatePixelPoint(_ptARotated),
                raster.CreatePixelPoint(_ptBRotated),
                raster.CreatePixelPoint(_ptCRotated)
            }
            g.DrawPolygon(symbology.Pen, pts)
            g.FillPolygon(symbology.PolygonBrush, pts)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' A NaN in the center, the size or any unrotated vertex coordinate makes the triangle invalid;
    ''' infinities still pass.
    ''' </summary>
    Public Shared Function IsValid(tri As Triangle) As Boolean
        If tri Is Nothing Then
            Return False
        ElseIf Double.IsNaN(tri.Center.x) OrElse
            Double.IsNaN(tri.Center.y) OrElse
            Double.IsNaN(tri.Width) OrElse
            Double.IsNaN(tri.Height) OrElse
            Double.IsNaN(tri._ptA.x) OrElse
            Double.IsNaN(tri._ptA.y) OrElse
            Double.IsNaN(tri._ptB.x) OrElse
            Double.IsNaN(tri._ptB.y) OrElse
            Double.IsNaN(tri._ptC.x) OrElse
            Double.IsNaN(tri._ptC.y) Then
            Return False
        Else
            Return True
        End If
    End Function

    Public Overrides Function PlotFeatureWithTransform(raster As RasterM, g As Geospatial.Rendering.IGraphics, symbology As Symbology, transform As Transform) As Boolean
        ' The unrotated vertices and center are transformed, and a temporary triangle with the
        ' same angle is built from them. Its constructor recomputes the rotated vertices in the
        ' new space before plotting.
        Dim ptAxy = New PointM(_ptA.X, _ptA.Y)
        Dim ptBxy = New PointM(_ptB.X, _ptB.Y)
        Dim ptCxy = New PointM(_ptC.X, _ptC.Y)
        Dim centerXy = Center
        transform.TransformPointM(ptAxy)
        transform.TransformPointM(ptBxy)
        transform.TransformPointM(ptCxy)
        transform.TransformPointM(centerXy)

        Dim newTri As Triangle = New Triangle(centerXy, New Point(ptAxy), New Point(ptBxy), New Point(ptCxy), Me.AngleRotation)
        Return newTri.PlotFeature(raster, g, symbology)

    End Function

    ''' <summary>
    ''' Editing happens on a TriangleEditable copy; its Save turns it back into a plain Triangle.
    ''' </summary>
    Public Overrides Function GetMutableView() As EditLayers.IEditableFeature
        Return New TriangleEditable(Me)
    End Function

    ''' <summary>
    ''' Single-part polylines only; more parts throw. Because a triangle is convex, having every
    ''' vertex inside means every segment between them is inside too, so only vertices are tested.
    ''' </summary>
    Public Overrides Function Contains(pline As Polyline) As Boolean
        If (pline.PartsCount() <> 1) Then
            Throw New NotImplementedException()
        End If

        Dim xySubSegs = New List(Of Tuple(Of Double, Double))
        If Not Polyline.IsValidPolyline(pline) Then
            Return False
        End If
        If Not MBROverlaps(pline) Then
            Return False
        End If
        For i = 0 To pline.PointMCount - 1
            Dim ptM = pline.PointM(i)
            If Not Contains(ptM) Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Point-in-triangle test on the rotated vertices, delegated to TriangleShape; the three sign
    ''' values go in at zero.
    ''' </summary>
    Public Overrides Function Contains(ptm As PointM) As Boolean
        Dim ptA = _ptARotated.PointM
        Dim ptB = _ptBRotated.PointM
        Dim ptC = _ptCRotated.PointM

        Dim pX = ptm.X
        Dim pY = ptm.Y

        Dim sign1 As Double = 0
        Dim sign2 As Double = 0
        Dim sign3 As Double = 0

        Return New RasMapperLib.TriangleShape(ptA, ptB, ptC).Contains(pX, pY, sign1, sign2, sign3)
    End Function

    ''' <summary>
    ''' Rotates the unrotated vertices by AngleRotation about Center and returns them in order A, B,
    ''' C. Each vertex is shifted so Center is the origin, which keeps the single-precision PointF
    ''' values small, then rotated and shifted back. The matrix gets the negated angle, so with
    ''' angle 90 and center (0,0), A(1,0) becomes (0,−1), a clockwise turn in a y-up frame.
    ''' </summary>
    Private Function GetRotatedPoints() As Point()
        Dim rotatedPoints(2) As Point
        Using mat As New Matrix
            mat.RotateAt(-AngleRotation, New PointF(0, 0))
            Dim ptsF(2) As PointF
            ptsF(0) = New PointF(_ptA.X - Center.X, _ptA.Y - Center.Y)
            ptsF(1) = New PointF(_ptB.X - Center.X, _ptB.Y - Center.Y)
            ptsF(2) = New PointF(_ptC.X - Center.X, _ptC.Y - Center.Y)
            mat.TransformPoints(ptsF)
            rotatedPoints(0) = New Point(ptsF(0).X + Center.X, ptsF(0).Y + Center.Y)
            rotatedPoints(1) = New Point(ptsF(1).X + Center.X, ptsF(1).Y + Center.Y)
            rotatedPoints(2) = New Point(ptsF(2).X + Center.X, ptsF(2).Y + Center.Y)
        End Using
        Return rotatedPoints
    End Function

    ''' <summary>
    ''' Returns the stretches of a single-part polyline that lie inside the rotated triangle, as
    ''' (start, end) distances along it. Edge crossings are sorted by distance along the polyline,
    ''' the start point decides whether the walk begins inside, and each crossing flips inside and
    ''' outside. For a length-10 line that starts outside and crosses at 2 and 7, the result is
    ''' [(2,7)]. Starting inside with one crossing at 4 gives [(0,4)].
    ''' </summary>
    Public Overrides Function GetContainedSubsegments(polyline As Polyline) As List(Of Tuple(Of Double, Double))
        If (polyline.PartsCount() <> 1) Then
            Throw New NotImplementedException()
        End If

        Dim xySubSegs = New List(Of Tuple(Of Double, Double))
        ' An invalid polyline yields an empty list rather than an error.
        If Not Polyline.IsValidPolyline(polyline) Then
            Return xySubSegs
        End If
        Dim allIntersections = GetLineIntersectionMulti(polyline)
        allIntersections = allIntersections.OrderBy(Function(pi As PointIntersect) polyline.DistanceAlong(pi.BPointOnPolyline)).ToList()
        Dim inCell As Boolean = True 'first step, figure this out

        Dim firstSeg = polyline.Segment(0)
        Dim segTestStart = firstSeg.A
        'If we have an element that starts on the edge of the triangle make sure that it's within the
        'triangle by walking along it some small amount
        Dim epsilon = 0.00001
        ' A start lying on an edge would make Contains ambiguous, so the test point moves 1e-5
        ' along the first segment. A crossing recorded at that very start is dropped so it doesn't
        ' flip the state a second time.
        If DistanceToPoint(segTestStart) < epsilon Then
            segTestStart = firstSeg.PointAtDistance(epsilon)
            If allIntersections.Count > 0 Then
                Dim pi As PointIntersect = allIntersections.First
                If pi.BSegmentIndex = 0 AndAlso pi.BFraction * firstSeg.Length < epsilon Then
                    allIntersections.RemoveAt(0)
                End If
            End If
        End If
        ' With no crossings, an inside start means the whole line is inside and an outside start
        ' means none of it is.
        If Contains(segTestStart) Then
            If allIntersections.Count = 0 Then
                xySubSegs.Add(New Tuple(Of Double, Double)(0, polyline.Length)) 'the whole line is in the cell
                Return xySubSegs
            Else
                inCell = True
            End If

        Else
            If allIntersections.Count = 0 Then
                Return xySubSegs 'nothing, none of the segments touch the cell boundary (or are fully within it)
            End If
            inCell = False
        End If

        Dim cumulativeSegLengths = polyline.CumulativeSegmentLengths
        Dim subsegStart As Double = 0
        For i = 0 To allIntersections.Count - 1
            Dim pointIntersect = allIntersections(i)
            Dim segIdx = pointIntersect.BPointOnPolyline.SegmentIndex
            Dim segFrac = pointIntersect.BFraction
            ' The crossing's distance along the polyline is its fraction of its own segment plus
            ' the total of all segments before it. For example, segment 2 of length 4 at fraction
            ' 0.5, with 6 units before it, gives 8.
            Dim subseg As Double = polyline.Segment(segIdx).Length * segFrac
            If segIdx <> 0 Then
                subseg += cumulativeSegLengths(segIdx - 1)
            End If

            If inCell Then 'we've got the start of the subseg
                ' Equal start and end would make a zero-length stretch, so it is skipped.
                If subsegStart <> subseg Then
                    xySubSegs.Add(New Tuple(Of Double, Double)(subsegStart, subseg))
                End If
                inCell = False
            Else
                subsegStart = subseg
                inCell = True
            End If
        Next

        ' A walk that ends inside closes its last stretch at the polyline's full length.
        If inCell AndAlso subsegStart <> polyline.Length Then
            xySubSegs.Add(New Tuple(Of Double, Double)(subsegStart, polyline.Length))
        End If

        Return xySubSegs

    End Function
    ''' <summary>
    ''' Running perimeter over the unrotated edges A→B, B→C, C→A, where an idx of 3 or more clamps
    ''' to the full perimeter. Edges of 3, 4 and 5 give 3, 7 and 12.
    ''' </summary>
    Private Function CumulativeSegmentLength(idx As Integer) As Double
        Dim cumulativeLengths(2) As Double
        Dim tempCumulative As Double = 0
        tempCumulative += _segA.Length
        cumulativeLengths(0) = tempCumulative
        tempCumulative += _segB.Length
        cumulativeLengths(1) = tempCumulative
        tempCumulative += _segC.Length
        cumulativeLengths(2) = tempCumulative
        If idx >= cumulativeLengths.Length Then
            Return cumulativeLengths(2)
        Else
            Return cumulativeLengths(idx)
        End If
    End Function
    ''' <summary>
    ''' Collects the crossings between the three rotated edges, in order A→B, B→C, C→A, and each
    ''' polyline segment. It stores the edge index and the segment index with each point.
    ''' </summary>
    Private Function GetLineIntersectionMulti(polyline As Polyline) As List(Of PointIntersect)
        Dim intersections As List(Of PointIntersect) = New List(Of PointIntersect)
        Dim dummyD, dummyF As Double
        Dim ptx As Double, pty As Double
        Dim segA As SegmentM = New SegmentM(_ptARotated.PointM, _ptBRotated.PointM)
        Dim segB As SegmentM = New SegmentM(_ptBRotated.PointM, _ptCRotated.PointM)
        Dim segC As SegmentM = New SegmentM(_ptCRotated.PointM, _ptARotated.PointM)
        Dim triEdges = {segA, segB, segC}.ToList()
        For i = 0 To triEdges.Count - 1
            Dim segm = triEdges(i)
            For j = 0 To polyline.SegmentCount - 1
                'the cumulative precision requirements come down to DistanceAlong()
                '  which is accurate to 1e-10 on "small" rings (down to hydrant tees making a ring)
                '  and to 1 foot or better on longer rings (100000 feet).  So we need the intersection
                '  test to be at least binwise as good as the distanceAlong method because we
                '  don't want intersections missed in the meta-cell algorithm because they don't roll up 
                '  into the same meta structure index.  Epsilon here must be as good or better as
                '  the trig functions used by the Math.Acos() function (so overloading the tranform
                '  repeatedly).
                If segm.Intersects(polyline.Segment(j), ptx, pty, dummyD, dummyF, 0.000001) Then
                    'add it to intersection collection
                    If intersections.Count <> 0 Then
                        ' A crossing at exactly the XY of the last one recorded, as when the
                        ' polyline passes through a vertex shared by two of its segments, is kept
                        ' once. Only the last entry is compared, and the list is not yet in
                        ' distance order.
                        Dim prevPI As PointIntersect = intersections.Last
                        If prevPI.Point.X = ptx AndAlso prevPI.Point.Y = pty Then
                            'ignore it
                            Continue For
                        End If
                    End If
                    intersections.Add(New PointIntersect(ptx, pty, i,
                                                         dummyD,
                                                         j, dummyF))
                End If
            Next
        Next
        Return intersections
    End Function
    ''' <summary>
    ''' Distance to the nearest of the three rotated edges, matching what Contains tests.
    ''' </summary>
    Private Function DistanceToPoint(pt As PointM) As Double
        Dim dista = New SegmentM(_ptARotated.PointM, _ptBRotated.PointM).DistanceToPoint(pt)
        Dim distb = New SegmentM(_ptBRotated.PointM, _ptCRotated.PointM).DistanceToPoint(pt)
        Dim distc = New SegmentM(_ptCRotated.PointM, _ptARotated.PointM).DistanceToPoint(pt)
        ' Used to spot a polyline that starts on the boundary.
        Return Utility.Math.Min3(dista, distb, distc)
    End Function

    ''' <summary>
    ''' A closed ring of the rotated vertices, with the first point repeated to close it.
    ''' </summary>
    Public Overrides Function DiscretizeToPolygon() As Polygon
        Dim ring As PointMs = New PointMs
        ring.Add(_ptARotated.PointM)
        ring.Add(_ptBRotated.PointM)
        ring.Add(_ptCRotated.PointM)
        ring.Add(_ptARotated.PointM)

        Return New Polygon(ring)
    End Function

    ''' <summary>
    ''' The copy keeps XY and angle, and sets Z on the center and all three vertices.
    ''' </summary>
    Public Overrides Function SetZAll(z As Double) As Feature
        Dim newCenter = New PointM(Center.X, Center.Y, z, Center.M)
        Dim newPtA = New Point(PointA.X, PointA.Y, z, PointA.M)
        Dim newPtB = New Point(PointB.X, PointB.Y, z, PointB.M)
        Dim newPtC = New Point(PointC.X, PointC.Y, z, PointC.M)
        Return New Triangle(newCenter, newPtA, newPtB, newPtC, AngleRotation)
    End Function

    Public Overrides Function SetMAll(m As Double) As Feature
        Dim newCenter = New PointM(Center.X, Center.Y, Center.Z, m)
        Dim newPtA = New Point(PointA.X, PointA.Y, PointA.Z, m)
        Dim newPtB = New Point(PointB.X, PointB.Y, PointB.Z, m)
        Dim newPtC = New Point(PointC.X, PointC.Y, PointC.Z, m)
        Return New Triangle(newCenter, newPtA, newPtB, newPtC, AngleRotation)
    End Function

    ''' <summary>
    ''' The vertex order is center, A, B, C. SetZPerVertex and SetMPerVertex read the same order, so
    ''' their lists need at least four entries.
    ''' </summary>
    Public Overrides Function GetZPerVertex() As IList(Of Double)
        'must be in the same order as PointM ordering for polylines
        Return {Center.Z, PointA.Z, PointB.Z, PointC.Z}
    End Function

    Public Overrides Function GetMPerVertex() As IList(Of Double)
        'must be in the same order as PointM ordering for polylines
        Return {Center.M, PointA.M, PointB.M, PointC.M}
    End Function

    Public Overrides Function SetZPerVertex(zs As IList(Of Double)) As Feature
        'must be in the same order as PointM ordering for polylines
        Dim newCenter = New PointM(Center.X, Center.Y, zs.Item(0), Center.M)
        Dim newPtA = New Point(PointA.X, PointA.Y, zs.Item(1), PointA.M)
        Dim newPtB = New Point(PointB.X, PointB.Y, zs.Item(2), PointB.M)
        Dim newPtC = New Point(PointC.X, PointC.Y, zs.Item(3), PointC.M)
        Return New Triangle(newCenter, newPtA, newPtB, newPtC, AngleRotation)
    End Function

    Public Overrides Function SetMPerVertex(ms As IList(Of Double)) As Feature
        'must be in the same order as PointM ordering for polylines
        Dim newCenter = New PointM(Center.X, Center.Y, Center.Z, ms.Item(0))
        Dim newPtA = New Point(PointA.X, PointA.Y, PointA.Z, ms.Item(1))
        Dim newPtB = New Point(PointB.X, PointB.Y, PointB.Z, ms.Item(2))
        Dim newPtC = New Point(PointC.X, PointC.Y, PointC.Z, ms.Item(3))
        Return New Triangle(newCenter, newPtA, newPtB, newPtC, AngleRotation)
    End Function

    ''' <summary>
    ''' The angle at A lies between _segA (A→B) and _segC (C→A), with _segB opposite, so cos = (c² +
    ''' a² − b²)/(2ca). It uses unrotated edges, since rotation doesn't change angles. For edges A→B
    ''' 3, B→C 4, C→A 5 this is 18/30 = 0.6, about 0.927 rad. A zero-length edge gives NaN.
    ''' </summary>
    Public Function PtAThetaRadians() As Double
        'law of cosines 
        Dim c = _segC.Length
        Dim a = _segA.Length
        Dim b = _segB.Length
        'c2 = a2 + b2 - 2ab cos (theta)
        '(c2 - a2 - b2) / (-2ab) = cos (theta)
        'acos((c2 - a2 - b2) / (-2ab)) = theta
        Return Math.Acos(((c ^ 2) + (a ^ 2) - (b ^ 2)) / (2 * c * a))
    End Function

    ''' <summary>
    ''' The angle at B lies between _segA and _segB, with _segC opposite. With the 3-4-5 edges, (9 +
    ''' 16 − 25)/24 = 0, so the angle is π/2.
    ''' </summary>
    Public Function PtBThetaRadians() As Double
        'law of cosines 
        Dim b = _segB.Length
        Dim a = _segA.Length
        Dim c = _segC.Length
        'c2 = a2 + b2 - 2ab cos (theta)
        '(c2 - a2 - b2) / (-2ab) = cos (theta)
        'acos((c2 - a2 - b2) / (-2ab)) = theta
        Return Math.Acos(((b ^ 2) + (a ^ 2) - (c ^ 2)) / (2 * b * a))
    End Function

    ''' <summary>
    ''' The angle at C lies between _segB and _segC, with _segA opposite. With the 3-4-5 edges, (16
    ''' + 25 − 9)/40 = 0.8, about 0.644 rad, and the three angles sum to π.
    ''' </summary>
    Public Function PtCThetaRadians() As Double
        'law of cosines 
        Dim b = _segB.Length
        Dim c = _segC.Length
        Dim a = _segA.Length
        'a2 = b2 + c2 - 2bc cos (theta)
        '(a2 - b2 - c2) / (-2bc) = cos (theta)
        'acos((a2 - b2 - c2) / (-2bc)) = theta
        Return Math.Acos(((b ^ 2) + (c ^ 2) - (a ^ 2)) / (2 * b * c))
    End Function

End Class

''' <summary>
''' An editable copy of a triangle. Whole-feature transforms and rotation rebuild it in place
''' through Initialize, while the per-vertex editing members throw NotImplementedException.
''' </summary>
Public Class TriangleEditable
    Inherits Triangle
    Implements EditLayers.IEditableFeature

    Public Sub New(tri As Triangle)
        MyBase.New(tri.Center, tri.PointA, tri.PointB, tri.PointC, tri.AngleRotation)
    End Sub

    ''' <summary>
    ''' Transforms the unrotated vertices and the center, then reinitializes with the unchanged
    ''' angle, which recomputes bounds and rotated vertices.
    ''' </summary>
    Public Sub TransformFeature(transformer As Transform) Implements EditLayers.IEditableFeature.TransformFeature
        Dim ptAxy = PointA.PointM
        Dim ptBxy = PointB.PointM
        Dim ptCxy = PointC.PointM
        Dim centerXy = Center
        transformer.TransformPointM(ptAxy)
        transformer.TransformPointM(ptBxy)
        transformer.TransformPointM(ptCxy)
        transformer.TransformPointM(centerXy)
        Initialize(centerXy, New Point(ptAxy), New Point(ptBxy), New Point(ptCxy), AngleRotation)
    End Sub

    Public Sub TransformPoint(transformer As Transform, index As Integer) Implements EditLayers.IEditableFeature.TransformPoint
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' Only the first index matters: the Rotation handle rotates, and any other handle goes to
    ''' ScaleFeature.
    ''' </summary>
    Public Sub TransFormPoints(transformer As Transform, indexes As IList(Of Integer)) Implements EditLayers.IEditableFeature.TransFormPoints
        Dim index As ModificationBoundingBoxIndices
        index = indexes.Item(0)
        If index = ModificationBoundingBoxIndices.Rotation Then
            RotateFeature(transformer)
        Else
            ScaleFeature(transformer, index)
        End If
    End Sub

    Public Sub DeletePoints(indexes As IList(Of Integer)) Implements EditLayers.IEditableFeature.DeletePoints
        Throw New NotImplementedException()
    End Sub

    Public Sub DeletePoints(start As Integer, count As Integer) Implements EditLayers.IEditableFeature.DeletePoints
        Throw New NotImplementedException()
    End Sub

    Public Sub InsertPoint(point As PointM, index As Integer) Implements EditLayers.IEditableFeature.InsertPoint
        Throw New NotImplementedException()
    End Sub

    Public Sub InsertPoints(startIdx As Integer, points As IList(Of PointM)) Implements EditLayers.IEditableFeature.InsertPoints
        Throw New NotImplementedException()
    End Sub

    Public Sub InsertPoints(sortedIndexes As IList(Of Integer), points As IList(Of PointM)) Implements EditLayers.IEditableFeature.InsertPoints
        Throw New NotImplementedException()
    End Sub

    Public Function Point(index As Integer) As PointM Implements EditLayers.IEditableFeature.Point
        Throw New NotImplementedException()
    End Function

    Public Function GetPoints(indices() As Integer) As PointM() Implements EditLayers.IEditableFeature.GetPoints
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' A snapshot as a plain Triangle, separate from this editable copy.
    ''' </summary>
    Public Function Save() As Feature Implements EditLayers.IEditableFeature.Save
        Return New Triangle(Center, PointA, PointB, PointC, AngleRotation)
    End Function
End Class
