' Defines the abstract base for drawable map features and one concrete feature, an unbounded
' straight line. Feature derives its extent, centroid, rough equality and default selection from
' the four bounds that subclasses supply. Extent selection runs from SpatialSelect through
' Intersects to a bounding-box overlap test, while point selection runs from Intersects to each
' subclass's SpatialSelect. Z and M accessors throw unless a subclass overrides them. Line stores
' the coefficients of Ax + By + C = 0 and, for drawing or extent selection, clips itself to a
' rectangle to get a finite segment.
Imports RasMapperLib.EditLayers

''' <summary>
''' Subclasses supply the bounds, selection, labelling, hashing and drawing; the base builds extent
''' tests, the centroid and the plotting hand-offs on top of those members.
''' </summary>
Public MustInherit Class Feature
    Implements IExtent, IGraphic

    Public MustOverride Overrides Function ToString() As String
    Public MustOverride ReadOnly Property SummaryText() As String

    Public MustOverride Function LabelPoint(layer As FeatureLayer) As PointM
    Public MustOverride Function EqualXY(feature As Feature) As Boolean

    ''' <summary>
    ''' Return the center of the feature's extent.
    ''' </summary>
    Public Overridable Function Centroid() As PointM
        ' This is the midpoint of the bounding box, not an area or length centroid, so it depends
        ' only on the four bounds.
        Return New PointM((Me.MinX + Me.MaxX) * 0.5, (Me.MinY + Me.MaxY) * 0.5)
    End Function

    ''' <summary>
    ''' Returns an Extent that covers the feature
    ''' </summary>
    Public Function GetExtent() As Extent
        ' The feature itself is passed as the IExtent source, so the Extent is built from the
        ' bounds the subclass reports.
        Return New RasMapperLib.Extent(Me)
    End Function

    Public MustOverride ReadOnly Property HasZ As Boolean
    Public MustOverride ReadOnly Property HasM As Boolean
    Public MustOverride ReadOnly Property MaxX As Double Implements IExtent.MaxX
    Public MustOverride ReadOnly Property MinX As Double Implements IExtent.MinX
    Public MustOverride ReadOnly Property MaxY As Double Implements IExtent.MaxY
    Public MustOverride ReadOnly Property MinY As Double Implements IExtent.MinY

    Public MustOverride ReadOnly Property Count As Integer
    Public MustOverride ReadOnly Property MaxMinXYDefined As Boolean Implements IExtent.MaxMinXYDefined

    Public MustOverride Function SpatialSelect(PointM As PointM, nearDistance As Double) As Boolean

    ''' <summary>
    ''' Z and M ranges. Features without Z or M keep NaN; those that carry them override these.
    ''' </summary>
    Public Overridable ReadOnly Property MaxZ As Double = Double.NaN
    Public Overridable ReadOnly Property MinZ As Double = Double.NaN
    Public Overridable ReadOnly Property MaxM As Double = Double.NaN
    Public Overridable ReadOnly Property MinM As Double = Double.NaN

    ''' <summary>By default the bounding box decides; shapes override this with their exact test.</summary>
    Public Overridable Function SpatialSelect(extent As Extent) As Boolean
        ' The default goes through Intersects and then MBROverlaps, so a subclass that overrides
        ' only Intersects(extent) also changes this result.
        Return Intersects(extent)
    End Function

    Public Overridable Function Intersects(pointM As PointM, nearDistance As Double) As Boolean
        ' Point tests go the other way from extent tests: Intersects hands on to the abstract
        ' SpatialSelect, which each subclass must implement.
        Return SpatialSelect(pointM, nearDistance)
    End Function

    Public Overridable Function Intersects(extent As Extent) As Boolean
        Return MBROverlaps(extent)
    End Function

    ''' <summary>
    ''' By default the bounding boxes agree to within tolerance on every side; shapes override
    ''' this to compare their defining points.
    ''' </summary>
    Public Overridable Function RoughlyEqualXY(feature As Feature, tolerance As Double) As Boolean
        If feature Is Nothing Then Return False
        ' Each of the four bounds must differ by at most the tolerance. For example, boxes 0..10
        ' and 0.05..10 match at tolerance 0.1 but not at 0.01.
        Return System.Math.Abs(MinX - feature.MinX) <= tolerance AndAlso System.Math.Abs(MaxX - feature.MaxX) <= tolerance AndAlso
               System.Math.Abs(MinY - feature.MinY) <= tolerance AndAlso System.Math.Abs(MaxY - feature.MaxY) <= tolerance
    End Function

    ''' <summary>
    ''' Z and M per vertex, or one value for all; each setter returns the changed feature. Only
    ''' features that carry Z and M override them.
    ''' </summary>
    Public Overridable Function SetZAll(z As Double) As Feature
        Throw New NotSupportedException(Me.GetType.Name & " does not hold Z values.")
    End Function

    Public Overridable Function SetMAll(m As Double) As Feature
        Throw New NotSupportedException(Me.GetType.Name & " does not hold M values.")
    End Function

    Public Overridable Function GetZPerVertex() As IList(Of Double)
        Throw New NotSupportedException(Me.GetType.Name & " does not hold Z values.")
    End Function

    Public Overridable Function GetMPerVertex() As IList(Of Double)
        Throw New NotSupportedException(Me.GetType.Name & " does not hold M values.")
    End Function

    Public Overridable Function SetZPerVertex(zs As IList(Of Double)) As Feature
        Throw New NotSupportedException(Me.GetType.Name & " does not hold Z values.")
    End Function

    Public Overridable Function SetMPerVertex(ms As IList(Of Double)) As Feature
        Throw New NotSupportedException(Me.GetType.Name & " does not hold M values.")
    End Function

    Public MustOverride Function AvailablePlotOptions(debugMode As Boolean) As List(Of PlotOption)

    Public MustOverride ReadOnly Property UsesPointSymbol As Boolean
    Public MustOverride ReadOnly Property UsesPen As Boolean
    Public MustOverride ReadOnly Property UsesBrush As Boolean
    Public MustOverride ReadOnly Property UsesSurfaceFill As Boolean

    ''' <summary>
    ''' Draws the feature. Features are written against one of the two forms (a Plot with a
    ''' Graphics, or its RasterM with an IGraphics); each form hands on to the other, so every
    ''' concrete feature must override one of them.
    ''' </summary>
    Public Overridable Function PlotFeature(plot As Plot, g As System.Drawing.Graphics, symbology As Symbology, Optional plotOptions As PlotOptionCollection = Nothing) As Boolean
        ' This form takes the raster from the plot and hands on to the RasterM form; the other
        ' overload wraps the raster back in a new Plot.
        Return PlotFeature(plot.Raster, CType(g, Geospatial.Rendering.IGraphics), symbology, plotOptions)
    End Function

    Public Overridable Function PlotFeature(raster As RasterM, g As Geospatial.Rendering.IGraphics, symbology As Symbology, Optional plotOptions As PlotOptionCollection = Nothing) As Boolean
        Return PlotFeature(New Plot(raster), CType(g, System.Drawing.Graphics), symbology, plotOptions)
    End Function
    Public MustOverride Function PlotGraphic(raster As RasterM, g As System.Drawing.Graphics, symbology As Symbology) As Boolean Implements IGraphic.PlotGraphic
    Public MustOverride Sub MD5HashAppend(hash As Utility.Hash)
    Public MustOverride Function GetMutableView() As IEditableFeature


    ''' <summary>
    ''' The parameters hide the HasZ and HasM properties, so the label describes whatever flags the
    ''' caller passes, not necessarily this feature.
    ''' </summary>
    Protected Function PointLabel(HasZ As Boolean, HasM As Boolean) As String
        If HasZ AndAlso HasM Then
            Return "XYZM"
        ElseIf HasZ Then
            Return "XYZ"
        ElseIf HasM Then
            Return "XYM"
        Else
            Return "XY"
        End If
    End Function

    Public Overridable Function PlotSelectedFeature(plot As Plot, g As System.Drawing.Graphics, symbology As Symbology) As Boolean
        ' The selected style comes from the symbology. The call below goes through the Plot
        ' overload of PlotFeature without plot options.
        Dim selectedSymbology As Symbology =
            symbology.GetSelectedSymbology
        Return PlotFeature(plot, g, selectedSymbology)
    End Function

    Public Overridable Function PlotHighlightedFeature(plot As Plot, g As System.Drawing.Graphics, symbology As Symbology) As Boolean
        Dim highlightedSymbology As Symbology =
            symbology.GetHighlightSymbology
        Return PlotFeature(plot, g, highlightedSymbology)
    End Function

    Public Overridable Function PlotSurface(rasterM As RasterM, layer As FeatureLayer, colors() As Integer, values() As Single) As Boolean
        ' This method should be overridden by polygons
        Return False
    End Function

    ''' <summary>
    ''' Comparisons are strict, so boxes that only touch count as overlapping. For example, a
    ''' feature spanning x 0..5 overlaps an extent whose MinX is 5. An extent whose MinX or MinY is
    ''' NaN never overlaps.
    ''' </summary>
    Public Function MBROverlaps(ext As IExtent) As Boolean
        If ext Is Nothing Then
            Return False
        ElseIf Double.IsNaN(ext.MinX) OrElse Double.IsNaN(ext.MinY) Then
            Return False
        ElseIf Me.MaxX < ext.MinX Then
            Return False
        ElseIf Me.MinX > ext.MaxX Then
            Return False
        ElseIf Me.MinY > ext.MaxY Then
            Return False
        ElseIf Me.MaxY < ext.MinY Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' This follows the same rules as the IExtent overload, including treating touching edges as
    ''' overlap, but it takes the other feature's bounds.
    ''' </summary>
    Public Overridable Function MBROverlaps(Feature As Feature) As Boolean
        If Feature Is Nothing Then
            Return False
        ElseIf Double.IsNaN(Feature.MinX) OrElse Double.IsNaN(Feature.MinY) Then
            Return False
        ElseIf Me.MaxX < Feature.MinX Then
            Return False
        ElseIf Me.MinX > Feature.MaxX Then
            Return False
        ElseIf Me.MinY > Feature.MaxY Then
            Return False
        ElseIf Me.MaxY < Feature.MinY Then
            Return False
        End If
        Return True
    End Function

    Public Overridable Function MBROverlaps(PointM As PointM) As Boolean
        ' A point on the boundary counts as inside. With a NaN coordinate every comparison below
        ' is false, so the result is True.
        If Me.MaxX < PointM.X Then
            Return False
        ElseIf Me.MinX > PointM.X Then
            Return False
        ElseIf Me.MinY > PointM.Y Then
            Return False
        ElseIf Me.MaxY < PointM.Y Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns an immutable copy, if the caller was mutable.  If the caller is immmutable then this function simply returns Me.
    ''' </summary>
    Public Function EnsureImmutable() As Feature
        ' Editable views are turned into a stored feature through Save; any other feature is
        ' returned unchanged.
        If TypeOf Me Is IEditableFeature Then
            Return DirectCast(Me, IEditableFeature).Save()
        End If
        Return Me
    End Function

End Class

''' <summary>
''' Represents an infinite line with no vertices, so its bounds are mostly open-ended. Drawing,
''' extent selection and labelling all work through a finite segment or point taken from the current
''' raster or extent.
''' </summary>
Public Class Line
    Inherits Feature

    ''' <summary>
    ''' Coefficients to the line equation: Ax + By + C = 0
    ''' </summary>
    Public ReadOnly A As Double
    Public ReadOnly B As Double
    Public ReadOnly C As Double

    ''' <summary>
    ''' Distances From Point
    ''' </summary>
    Private ReadOnly _distanceDenominator As Double

    Public Sub New(x0 As Double, y0 As Double, x1 As Double, y1 As Double)
        ' From points (0,0) and (2,1): A = -1, B = 2, C = 0, giving -x + 2y = 0, that is y = x/2.
        ' If both points are the same, A, B and C are all zero.
        Me.A = (y0 - y1)
        Me.B = (x1 - x0)
        Me.C = -Me.A * x0 - Me.B * y0
        ' With two identical points this is zero, so DistanceToPoint yields NaN.
        Me._distanceDenominator = Math.Sqrt((Me.A ^ 2) + (Me.B ^ 2))
    End Sub

    Public Sub New(pointA As Point, pointB As Point)
        Me.New(pointA.X, pointA.Y, pointB.X, pointB.Y)
    End Sub

    Public Sub New(ptA As RasMapperLib.PointM, ptB As PointM)
        Me.New(ptA.X, ptA.Y, ptB.X, ptB.Y)
    End Sub


    ''' <summary>
    ''' Create the line using the coefficients to its equation
    ''' </summary>
    ''' <param name="a">Coefficient to Ax + By + C = 0</param>
    ''' <param name="b">Coefficient to Ax + By + C = 0</param>
    ''' <param name="c">Coefficient to Ax + By + C = 0</param>
    Public Sub New(a As Double, b As Double, c As Double)
        Me.A = a
        Me.B = b
        Me.C = c
        Me._distanceDenominator = Math.Sqrt((a ^ 2) + (b ^ 2))
    End Sub

    Public ReadOnly Property IsHorizontal As Double
        Get
            ' In VB, CDbl(True) is -1 and CDbl(False) is 0. Callers test the result as a Boolean,
            ' where any nonzero value counts as true. A = 0 means both defining points share a Y.
            Return CDbl(Me.A = 0)
        End Get
    End Property

    Public ReadOnly Property IsVertical As Double
        Get
            ' B = 0 means both defining points share an X.
            Return CDbl(Me.B = 0)
        End Get
    End Property

    Public Function DistanceToPoint(point As Point) As Double
        Return Me.DistanceToPoint(point.X, point.Y)
    End Function

    Public Function DistanceToPoint(pt As PointM) As Double
        Return Me.DistanceToPoint(pt.X, pt.Y)
    End Function

    Public Function DistanceToPoint(x As Double, y As Double) As Double
        ' Worked example: for y = x/2 (A = -1, B = 2, C = 0) and the point (0,1), the result is
        ' |2| / sqrt(5), about 0.894.
        Return Math.Abs(Me.A * x + Me.B * y + Me.C) / Me._distanceDenominator
    End Function

    ''' <summary>
    ''' Return the X value for a given Y
    ''' </summary>
    Public Function X(y As Double) As Double
        ' A horizontal line has no single X for a given Y, so it returns NaN.
        If Me.A = 0 Then
            Return Double.NaN
        Else
            ' Worked example: for A = -1, B = 2, C = 0 and y = 3, this gives -(6) / -1 = 6.
            Return -(Me.B * y + Me.C) / Me.A
        End If
    End Function

    ''' <summary>
    ''' Return the Y value for a given X
    ''' </summary>
    Public Function Y(x As Double) As Double
        If Me.B = 0 Then
            Return Double.NaN
        Else
            Return -(Me.A * x + Me.C) / Me.B
        End If
    End Function


    ''' <summary>
    ''' This converts the line various "x + by + c" into a line segment (two points).  However, the segments
    ''' are clipped to the extents. If the line doesn't intersect the extents, then the segment is null.
    ''' </summary>
    ''' <param name="raster">The line is clipped to this raster's extents.</param>
    ''' <param name="segment">Returns the line segment</param>
    ''' <returns>True if the line interects the extent.</returns>
    Public Function CreateLineSegment(raster As RasterM,
                                      ByRef segment As SegmentM) As Boolean
        Return Me.CreateLineSegment(raster.MinX, raster.MaxX, raster.MinY, raster.MaxY, segment)
    End Function

    Public Function CreateLineSegment(extent As Extent, ByRef segment As SegmentM) As Boolean
        Return Me.CreateLineSegment(extent.MinX, extent.MaxX, extent.MinY, extent.MaxY, segment)
    End Function

    Public Function CreateLineSegment(ByVal rMinX As Double, ByVal rMaxX As Double, ByVal rMinY As Double, ByVal rMaxY As Double, ByRef segment As SegmentM) As Boolean

        ' A horizontal line spans the whole width at y = -C/B, which MaxY returns when A is zero.
        If Me.IsHorizontal Then
            If Utility.Math.IsInRange(Me.MaxY, rMinY, rMaxY) Then
                segment.A.X = rMinX
                segment.A.Y = Me.MaxY
                segment.B.X = rMaxX
                segment.B.Y = Me.MaxY
                Return True
            End If
            Return False
        End If

        ' A vertical line spans the whole height at x = -C/A, which MaxX returns when B is zero.
        If Me.IsVertical Then
            If Utility.Math.IsInRange(Me.MaxX, rMinX, rMaxX) Then
                segment.A.X = Me.MaxX
                segment.A.Y = rMinY
                segment.B.X = Me.MaxX
                segment.B.Y = rMaxY
                Return True
            End If
            Return False
        End If

        ' For a sloped line, the line is first evaluated at the left and right edges and the ends
        ' are then pulled in to the top or bottom edge where needed.
        segment.A.X = rMinX
        segment.A.Y = Me.Y(rMinX)
        segment.B.X = rMaxX
        segment.B.Y = Me.Y(rMaxX)

        ' If both ends lie beyond the same horizontal edge, the line passes wholly above or below
        ' the rectangle.
        If segment.A.Y > rMaxY AndAlso segment.B.Y > rMaxY Then
            Return False
        ElseIf segment.A.Y < rMinY AndAlso segment.B.Y < rMinY Then
            Return False
        Else
            ' Worked example: for y = x/2 in x 0..10 and y 0..3, the raw ends are (0,0) and
            ' (10,5). B is above 3, so it moves to (X(3), 3) = (6,3). One end can be clipped at
            ' the bottom and the other at the top.
            If segment.A.Y < rMinY Then
                segment.A.X = Me.X(rMinY)
                segment.A.Y = rMinY
            ElseIf segment.A.Y > rMaxY Then
                segment.A.X = Me.X(rMaxY)
                segment.A.Y = rMaxY
            End If

            If segment.B.Y < rMinY Then
                segment.B.X = Me.X(rMinY)
                segment.B.Y = rMinY
            ElseIf segment.B.Y > rMaxY Then
                segment.B.X = Me.X(rMaxY)
                segment.B.Y = rMaxY
            End If

            Return True
        End If
    End Function

    Public Overrides Function ToString() As String
        Return "Line"
    End Function

    Public Overrides ReadOnly Property SummaryText As String
        Get
            Return Me.ToString()
        End Get
    End Property

    Public Overrides Function EqualXY(feature As Feature) As Boolean
        If TypeOf feature Is Line Then
            Dim line = CType(feature, Line)
            ' Coefficients are compared exactly, so the same line built from different points can
            ' differ. For example, (0,0)-(1,1) gives -1, 1, 0, while (0,0)-(2,2) gives -2, 2, 0.
            Return Me.A = line.A AndAlso Me.B = line.B AndAlso Me.C = line.C
        End If
        Return False
    End Function

    Public Overrides Function SpatialSelect(PointM As PointM, nearDistance As Double) As Boolean
        ' Uses the perpendicular distance to the infinite line, and the distance must be strictly
        ' less than nearDistance.
        Return Me.DistanceToPoint(PointM) < nearDistance
    End Function

    Public Overloads Function SpatialSelect(extent As Extent) As Boolean
        Dim segment As New SegmentM()
        ' The clipped segment is thrown away; only whether the line crosses the extent matters.
        Return Me.CreateLineSegment(extent, segment)
    End Function

    Public Overrides Function LabelPoint(layer As FeatureLayer) As PointM
        Dim PointM As New PointM
        ' The layer argument is not used. X is the centre of the shared RasMapper raster's
        ' computed extent, and Y comes from the line equation, so for a vertical line Y is NaN.
        Dim xValue As Double = SharedData.RasMapper.Raster.ComputeExtent().CenterPointM().X
        PointM.X = xValue
        PointM.Y = Me.Y(xValue)
        Return PointM
    End Function

    Public Overrides ReadOnly Property HasZ As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property HasM As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property MaxX As Double
        Get
            ' Only a vertical line has a finite X bound, its own x position; every other line
            ' reports Double.MaxValue.
            If Me.B = 0 Then
                Return -Me.C / Me.A
            End If
            Return Double.MaxValue
        End Get
    End Property

    Public Overrides ReadOnly Property MinX As Double
        Get
            Return Double.MinValue
        End Get
    End Property

    Public Overrides ReadOnly Property MaxY As Double
        Get
            ' Only a horizontal line has a finite Y bound, its own y position; every other line
            ' reports Double.MaxValue.
            If Me.A = 0 Then
                Return -Me.C / Me.B
            End If
            Return Double.MaxValue
        End Get
    End Property

    Public Overrides ReadOnly Property MinY As Double
        Get
            Return Double.MinValue
        End Get
    End Property

    Public ReadOnly Property MaxZ As Double
        Get
            Return Double.NaN
        End Get
    End Property

    Public ReadOnly Property MinZ As Double
        Get
            Return Double.NaN
        End Get
    End Property

    Public ReadOnly Property MaxM As Double
        Get
            Return Double.NaN
        End Get
    End Property

    Public ReadOnly Property MinM As Double
        Get
            Return Double.NaN
        End Get
    End Property

    Public Overrides ReadOnly Property MaxMinXYDefined As Boolean
        Get
            ' Reports that the bounds above do not form a finite, defined box.
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property UsesPointSymbol As Boolean
        Get
            Return Me._UsesPointSymbol
        End Get
    End Property
    ''' <summary>
    ''' Of the style flags, only the pen is used, which matches PlotLine drawing with symbology.Pen
    ''' alone.
    ''' </summary>
    Private _UsesPointSymbol As Boolean = False

    Public Overrides ReadOnly Property UsesPen As Boolean
        Get
            Return Me._UsesPen
        End Get
    End Property
    Private _UsesPen As Boolean = True

    Public Overrides ReadOnly Property UsesBrush As Boolean
        Get
            Return Me._UsesBrush
        End Get
    End Property
    Private _UsesBrush As Boolean = False

    Public Overrides ReadOnly Property UsesSurfaceFill As Boolean
        Get
            Return Me._UsesSurfaceFill
        End Get
    End Property
    Private _UsesSurfaceFill As Boolean = False

    Public Overrides ReadOnly Property Count As Integer
        Get
            Return _Count
        End Get
    End Property
    ''' <summary>
    ''' Fixed at two, matching the two points that a line is drawn or built from.
    ''' </summary>
    Private _Count As Integer = 2


    Public Overrides Function PlotFeature(plot As Plot, g As System.Drawing.Graphics, symbology As Symbology, Optional plotOptions As PlotOptionCollection = Nothing) As Boolean
        ' Plot options are ignored. Both drawing entry points share PlotLine, clipped to the
        ' plot's raster.
        Return Me.PlotLine(plot.Raster, g, symbology.Pen)
    End Function

    Public Overrides Function PlotGraphic(raster As RasterM, g As System.Drawing.Graphics, symbology As Symbology) As Boolean
        Return Me.PlotLine(raster, g, symbology.Pen)
    End Function

    Public Overrides Sub MD5HashAppend(hash As Utility.Hash)
        ' The derived denominator is hashed along with the three coefficients, so the hash follows
        ' A, B and C exactly.
        hash.Add(New Double() {Me.A, Me.B, Me.C, Me._distanceDenominator})
    End Sub

    Private Function PlotLine(raster As RasterM, g As System.Drawing.Graphics, pen As System.Drawing.Pen) As Boolean
        Dim segment As SegmentM
        ' Nothing is drawn, and False is returned, when the line misses the raster's extent.
        If Me.CreateLineSegment(raster, segment) Then
            Return segment.PlotGraphic(raster, g, pen)
        End If
        Return False
    End Function

    Public Overrides Function GetMutableView() As IEditableFeature
        Throw New NotImplementedException()
    End Function

    Public Overrides Function AvailablePlotOptions(debugMode As Boolean) As List(Of PlotOption)
        ' Lines offer no plot options, so an empty list is returned.
        Return New List(Of PlotOption)
    End Function

End Class
