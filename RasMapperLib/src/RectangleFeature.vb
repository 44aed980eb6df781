' Models a rotatable rectangle as a center, a width, a height and an angle in degrees, and draws,
' compares, hashes and edits it through these values. Initialize is the one path that sets state:
' every constructor, ScaleFeature and RotateFeature call it. It derives the axis-aligned min/max
' fields and the modification bounding box, whose handles drive the containment tests, the
' intersection tests and the polygon outline. Editing goes through GetMutableView, which hands out
' a RectangleEditable. Handle drags come back as ScaleFeature with a translation or as
' RotateFeature with an affine angle.
Imports System.Drawing.Drawing2D
Imports RasMapperLib.EditLayers

Public Class RectangleFeature
    Inherits AffineFeature
    ''' <summary>
    ''' These are the bounds of the unrotated rectangle, set in Initialize as the center plus or
    ''' minus half the width or height; rotation is not applied to them.
    ''' </summary>
    Dim _maxX As Double
    Dim _minX As Double
    Dim _maxY As Double
    Dim _minY As Double
    Dim _ptARotated As Point
    Dim _ptBRotated As Point
    Dim _ptCRotated As Point
    Dim _ptDRotated As Point
    ''' <summary>
    ''' These hold the full width and height; ScaleFeature works in half-sizes and doubles them when
    ''' it calls Initialize.
    ''' </summary>
    Private _width As Double
    Private _height As Double

    Public ReadOnly Property IsSquare As Boolean
        Get
            ' The comparison is exact floating-point, so sizes that differ only by rounding are
            ' not square.
            Return _width = _height
        End Get
    End Property

    Public ReadOnly Property Width As Double
        Get
            Return _width
        End Get
    End Property

    Public ReadOnly Property Height As Double
        Get
            Return _height
        End Get
    End Property

    Public Overrides ReadOnly Property SummaryText As String
        Get
            Return "Center: " & Center.ToString() & " Width: " & Width.ToString() & " Height: " & Height.ToString()
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return SummaryText
    End Function

    ''' <summary>
    ''' Containment and intersection tests delegate to the modification bounding box built in
    ''' Initialize, not to the min/max fields.
    ''' </summary>
    Public Overrides Function Contains(pline As Polyline) As Boolean
        Return ModificationBoundingBox.Contains(pline)
    End Function

    Public Overrides Function GetContainedSubsegments(polyline As Polyline) As List(Of Tuple(Of Double, Double))
        Return ModificationBoundingBox.GetContainedSubsegments(polyline)
    End Function

    Public Overrides Function Contains(ptm As PointM) As Boolean
        Return ModificationBoundingBox.Contains(ptm)
    End Function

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

    Public Overrides Function LabelPoint(ByVal layer As FeatureLayer) As PointM
        ' The label sits on the center whatever the layer is.
        Return _center
    End Function

    Public Overrides Function EqualXY(feature As Feature) As Boolean
        ' Equality is exact on width, height, center X and Y, and angle; Nothing or any
        ' non-rectangle feature gives False.
        If feature Is Nothing Then
            Return False
        ElseIf TypeOf feature Is RectangleFeature Then
            Dim otherRect As RectangleFeature = CType(feature, RectangleFeature)
            If otherRect.Width = Me.Width AndAlso otherRect.Height = Me.Height Then
                If otherRect.Center.EqualXY(Me.Center) AndAlso otherRect.AngleRotation = Me.AngleRotation Then
                    Return True
                End If
            End If
            Return False
        Else
            Return False
        End If
    End Function

    Public Overrides Function RoughlyEqualXY(feature As Feature, tolerance As Double) As Boolean
        ' Width, height and angle must each differ by strictly less than tolerance, and the same
        ' tolerance goes to the center comparison. Angles are compared as raw degrees, so 359 and
        ' 1 differ by 358. Nothing fails the type test and gives False.
        If TypeOf feature Is RectangleFeature Then
            Dim otherRect As RectangleFeature = CType(feature, RectangleFeature)
            If Math.Abs(otherRect.Width - Me.Width) < tolerance AndAlso Math.Abs(otherRect.Height - Me.Height) < tolerance Then
                Dim adj, opp As Double
                If otherRect.Center.RoughlyEqualXY(Me.Center, tolerance, adj, opp) _
                    AndAlso Math.Abs(otherRect.AngleRotation - Me.AngleRotation) < tolerance Then
                    Return True
                End If
            End If
            Return False
        Else
            Return False
        End If
    End Function

    Public Overrides Function Intersects(PointM As PointM, nearDistance As Double) As Boolean
        Return ModificationBoundingBox.Intersects(PointM, nearDistance)
    End Function

    Public Overrides Function Intersects(extent As Extent) As Boolean
        Return ModificationBoundingBox.Intersects(extent)
    End Function

    Public Overrides Function AvailablePlotOptions(ByVal debugMode As Boolean) As List(Of PlotOption)
        Return New List(Of PlotOption)
    End Function

    Public Overrides Function PlotFeature(raster As RasterM, g As IGraphics, symbology As Symbology, Optional plotOptions As PlotOptionCollection = Nothing) As Boolean
        ' Draws only when the rectangle's bounds overlap the raster's extent, and returns whether
        ' it drew.
        If Intersects(raster.ComputeExtent()) Then
            ' Corner A is the top-left in map coordinates, (minX, maxY), converted to a pixel; the
            ' fill and outline start there in unrotated pixel space.
            Dim cornerA As System.Drawing.Point = raster.CreatePixelPoint(New PointM(_minX, _maxY))
            Dim centerpt As System.Drawing.Point = raster.CreatePixelPoint(New Point(Me.Center.X, Me.Center.Y))
            ' Sizes become whole pixels through CInt, which rounds half to even, and are held at a
            ' minimum of 1. With cell size 1, a width of 0.4 gives 0 and becomes 1, and a width of
            ' 2.5 gives 2.
            Dim pixelWidth As Integer = CInt(Me.Width / raster.CellSize)
            If pixelWidth = 0 Then pixelWidth = 1
            Dim pixelHeight As Integer = CInt(Me.Height / raster.CellSize)
            If pixelHeight = 0 Then pixelHeight = 1
            ' Translating to the center pixel, rotating, then translating back turns the drawing
            ' about the rectangle's center instead of the pixel origin.
            g.TranslateTransform(centerpt.X, centerpt.Y)
            g.RotateTransform(CSng(Me.AngleRotation))
            g.TranslateTransform(-centerpt.X, -centerpt.Y)
            g.FillRectangle(symbology.PolygonBrush, cornerA.X, cornerA.Y, pixelWidth, pixelHeight)
            g.DrawRectangle(symbology.Pen, cornerA.X, cornerA.Y, pixelWidth, pixelHeight)
            ' ResetTransform clears the graphics transform entirely, including anything set before
            ' this call.
            g.ResetTransform()
            Return True
        Else
            Return False
        End If
    End Function

    Public Overrides Function PlotFeatureWithTransform(raster As RasterM, g As IGraphics, symbology As Symbology, transform As Transform) As Boolean
        ' Only the center goes through the transform; a temporary rectangle with the same size and
        ' angle is plotted with default plot options.
        Dim newCenter As PointM = Me.Center
        transform.TransformPointM(newCenter)
        Dim transformedRectangle As RectangleFeature = New RectangleFeature(newCenter, Me.Width, Me.Height, Me.AngleRotation)
        Return transformedRectangle.PlotFeature(raster, g, symbology)
    End Function

    Public Overrides Sub MD5HashAppend(hash As Utility.Hash)
        ' Z and M of the center are not hashed, so changing only them leaves the hash unchanged.
        hash.Add(New Double() {Me.Center.X, Me.Center.Y, Me.Width, Me.Height, Me.AngleRotation})
    End Sub

    Public Overrides Function GetMutableView() As EditLayers.IEditableFeature
        Return New RectangleEditable(Me)
    End Function

    Public Shared Function IsValid(ByVal rect As RectangleFeature) As Boolean
        ' Nothing, or NaN in the center's X or Y, the width or the height, is invalid; the angle,
        ' negative sizes and infinite sizes are not checked.
        If rect Is Nothing Then
            Return False
        ElseIf Double.IsNaN(rect.Center.X) OrElse Double.IsNaN(rect.Center.Y) _
            OrElse Double.IsNaN(rect.Width) OrElse Double.IsNaN(rect.Height) Then
            Return False
        Else
            Return True
        End If
    End Function

    Public Overrides Function GetUnrotatedBoundingBox() As Extent
        Return Me.GetExtent()
    End Function

    Public Overrides Sub ScaleFeature(ByVal transformer As Transform, ByVal index As ModificationBoundingBoxIndices)
        ' The transformer must be a Translate or these casts throw; its deltas are the handle's
        ' drag in map units.
        Dim dx As Double = CType(transformer, Translate).DeltaX
        Dim dy As Double = CType(transformer, Translate).DeltaY
        ' The work is done in half-sizes. Moving one edge changes the half-size by half the drag
        ' and the center by the other half, so the opposite edge stays put.
        Dim new_width As Double = Width / 2
        Dim new_height As Double = Height / 2
        Dim new_center As PointM = Center
        Dim radians As Double = ((AngleRotation) * ((Math.PI) / 180))

        'adjust delta for rotation
        Dim rotationTransformation As New System.Drawing.Drawing2D.Matrix
        ' Matrix.RotateAt takes degrees, so the drag delta is rotated by AngleRotation about the
        ' origin before cos and sin split it along the rectangle's axes.
        rotationTransformation.RotateAt(AngleRotation, New System.Drawing.PointF(0, 0))

        Dim points(1) As System.Drawing.PointF

        points(0) = New System.Drawing.PointF(dx, dy)
        rotationTransformation.TransformPoints(points)
        rotationTransformation.Dispose()

        dx = points(0).X
        dy = points(0).Y

        Dim cos As Double = Math.Cos(radians)
        Dim sin As Double = Math.Sin(radians)

        If IsCornerIndex(index) Then

            ' Example at angle 0 (cos 1, sin 0) with width 10 and height 4, dragging UpperRight by
            ' dx 2 and dy 1: the center moves by (1, 0.5), the half-width goes from 5 to 6 and the
            ' half-height from 2 to 2.5, giving 12 by 5.
            new_center.X = Center.X + (dx / 2 * cos) + (dy / 2 * sin)
            new_center.Y = Center.Y - (dx / 2 * sin) + (dy / 2 * cos)
            ' Left handles shrink the width for a positive dx and lower handles shrink the height
            ' for a positive dy, because those edges lie on the negative side of the center.
            If index = ModificationBoundingBoxIndices.UpperLeftOne OrElse index = ModificationBoundingBoxIndices.UpperLeftTwo Then
                new_width = new_width - (dx / 2)
                new_height = new_height + (dy / 2)
            ElseIf index = ModificationBoundingBoxIndices.UpperRight Then
                new_width = new_width + (dx / 2)
                new_height = new_height + (dy / 2)
            ElseIf index = ModificationBoundingBoxIndices.LowerRight Then
                new_width = new_width + (dx / 2)
                new_height = new_height - (dy / 2)
            ElseIf index = ModificationBoundingBoxIndices.LowerLeft Then
                new_width = new_width - (dx / 2)
                new_height = new_height - (dy / 2)
            Else
                Throw New ArgumentException("Indexes(0) is not valid for this modification bounding box.  It must be one of the values in ModificationBoundingBoxIndices (Excluding rotation point)")
            End If

        ElseIf IsSideIndex(index) Then

            ' Side handles use one delta only: the left and right midsides use dx and change the
            ' width, and the upper and lower midsides use dy and change the height.
            If index = ModificationBoundingBoxIndices.LeftMidside OrElse index = ModificationBoundingBoxIndices.RightMidside Then
                new_center.X = Center.X + (dx / 2 * cos)
                new_center.Y = Center.Y - (dx / 2 * sin)
                If index = ModificationBoundingBoxIndices.LeftMidside Then
                    new_width = new_width - (dx / 2)
                ElseIf index = ModificationBoundingBoxIndices.RightMidside Then
                    new_width = new_width + (dx / 2)
                End If
            ElseIf index = ModificationBoundingBoxIndices.UpperMidside OrElse index = ModificationBoundingBoxIndices.LowerMidside Then
                new_center.X = Center.X + (dy / 2 * sin)
                new_center.Y = Center.Y + (dy / 2 * cos)
                If index = ModificationBoundingBoxIndices.LowerMidside Then
                    new_height = new_height - (dy / 2)
                Else
                    new_height = new_height + (dy / 2)
                End If
            End If
        Else
            ' The Rotation index and any value outside the corner and side sets end here; rotation
            ' must go through RotateFeature.
            Throw New ArgumentException("Indexes(0) is not valid for this modification bounding box.  It must be one of the values in ModificationBoundingBoxIndices (Excluding rotation point)")
        End If
        ' A negative half-size means the handle went past the opposite edge, so the size is
        ' clamped to 0 and the center is pulled onto that edge. Example at angle 0: width 10 with
        ' LeftMidside dragged by dx 12 gives half-width -1 and center X +6. The denominator is 6
        ' and offsetCos is -1/6, so X shifts by -1 to +5, the fixed right edge. Only X is
        ' corrected here and only Y below, whatever the angle.
        If new_width < 0 Then
            Dim denominator As Double = Math.Abs(new_width - Width / 2)
            Dim offsetCos As Double = new_width / denominator
            new_center.X += (dx / 2 * offsetCos)
            new_width = 0
        End If
        If new_height < 0 Then
            Dim denominator As Double = Math.Abs(new_height - Height / 2)
            Dim offsetSin As Double = new_height / denominator
            new_center.Y += (dy / 2 * offsetSin)
            new_height = 0
        End If
        ' The half-sizes are doubled back to full width and height.
        Initialize(new_center, new_width * 2, new_height * 2, Me.AngleRotation)
    End Sub

    Public Overrides Sub RotateFeature(ByVal transformer As Transform)
        ' The transformer must be an Affine. Its angle is subtracted from the current angle and
        ' the result is wrapped into the range 0 up to 360. VB Mod keeps the dividend's sign,
        ' hence the +360: a current angle of 10 and a new angle of 30 give -20, which becomes 340.
        Dim newAngle As Double = CType(transformer, Affine).AngleRotationDegrees
        Dim adjNewAngle As Double = (_angleRotation - newAngle) Mod 360
        If adjNewAngle < 0 Then adjNewAngle += 360
        Initialize(Center, Width, Height, adjNewAngle)
    End Sub

    ''' <summary>
    ''' Overloads without a height use the width for both sides, and overloads without an angle use
    ''' 0; all of them go through Initialize.
    ''' </summary>
    Public Sub New(x As Double, y As Double, width As Double)
        Me.Initialize(New PointM(x, y), width, width, 0)
    End Sub

    Public Sub New(x As Double, y As Double, width As Double, height As Double)
        Me.Initialize(New PointM(x, y), width, height, 0)
    End Sub

    Public Sub New(x As Double, y As Double, width As Double, height As Double, angleRotation As Double)
        Me.Initialize(New PointM(x, y), width, height, angleRotation)
    End Sub

    Public Sub New(center As PointM, width As Double)
        Me.Initialize(center, width, width, 0)
    End Sub

    Public Sub New(center As PointM, width As Double, height As Double)
        Me.Initialize(center, width, height, 0)
    End Sub

    Public Sub New(center As PointM, width As Double, height As Double, angleRotation As Double)
        Me.Initialize(center, width, height, angleRotation)
    End Sub

    Protected Sub Initialize(c As PointM, width As Double, height As Double, angleRotation As Double)
        ' Every state change passes through here. The min/max fields are the center plus or minus
        ' half of each size: center (10, 20) with width 4 and height 2 gives X from 8 to 12 and Y
        ' from 19 to 21. The handle box is rebuilt only after the center, sizes and angle are all
        ' stored.
        Me._center = c
        Me._width = width
        Me._height = height
        Me._maxX = c.X + (width / 2)
        Me._minX = c.X - (width / 2)
        Me._maxY = c.Y + (height / 2)
        Me._minY = c.Y - (height / 2)
        _angleRotation = angleRotation
        MakeModificationBoundingBox(Center)
        CanDrawModificationBoundingBox = True
    End Sub

    Public Overrides Function DiscretizeToPolygon() As Polygon
        Dim ring As New PointMs()
        ' Entries 0, 2, 4 and 6 of the modification bounding box are taken as the corners, and the
        ' ring repeats entry 0 to close.
        ring.Add(Me.ModificationBoundingBox(0))
        ring.Add(Me.ModificationBoundingBox(2))
        ring.Add(Me.ModificationBoundingBox(4))
        ring.Add(Me.ModificationBoundingBox(6))
        ring.Add(Me.ModificationBoundingBox(0))
        Return New Polygon(ring)
    End Function

    Public Overrides Function SetZAll(z As Double) As Feature
        ' Returns a new rectangle with the center's Z (or M in SetMAll) replaced, keeping X, Y,
        ' size and angle.
        Return New RectangleFeature(New PointM(Me.Center.X, Me.Center.Y, z, Center.M), Me.Width, Me.Height, Me.AngleRotation)
    End Function

    Public Overrides Function SetMAll(m As Double) As Feature
        Return New RectangleFeature(New PointM(Me.Center.X, Me.Center.Y, Me.Center.Z, m), Me.Width, Me.Height, Me.AngleRotation)
    End Function

    Public Overrides Function GetZPerVertex() As IList(Of Double)
        ' The center is the only vertex, so the per-vertex Z and M lists hold one value and the
        ' setters read only the first element.
        Return {Me.Center.Z}
    End Function

    Public Overrides Function GetMPerVertex() As IList(Of Double)
        Return {Me.Center.M}
    End Function

    Public Overrides Function SetZPerVertex(zs As IList(Of Double)) As Feature
        Return Me.SetZAll(zs(0))
    End Function

    Public Overrides Function SetMPerVertex(ms As IList(Of Double)) As Feature
        Return Me.SetMAll(ms(0))
    End Function

    Dim _HasZ As Boolean = False
    Public Overrides ReadOnly Property HasZ As Boolean
        Get
            Return _HasZ
        End Get
    End Property

    Dim _HasM As Boolean = False
    Public Overrides ReadOnly Property HasM As Boolean
        Get
            Return _HasM
        End Get
    End Property

    Dim _MaxZ As Double = Double.NaN
    Public Overrides ReadOnly Property MaxZ As Double
        Get
            Return _MaxZ
        End Get
    End Property

    Dim _MinZ As Double = Double.NaN
    Public Overrides ReadOnly Property MinZ As Double
        Get
            Return _MinZ
        End Get
    End Property

    Dim _MaxM As Double = Double.NaN
    Public Overrides ReadOnly Property MaxM As Double
        Get
            Return _MaxM
        End Get
    End Property

    Dim _MinM As Double = Double.NaN
    Public Overrides ReadOnly Property MinM As Double
        Get
            Return _MinM
        End Get
    End Property

    ''' <summary>
    ''' A Count of 1 matches the single center vertex used by the per-vertex Z and M members.
    ''' </summary>
    Dim _Count As Integer = 1
    Public Overrides ReadOnly Property Count As Integer
        Get
            Return _Count
        End Get
    End Property

    Dim _MaxMinXYDefined As Boolean = True
    Public Overrides ReadOnly Property MaxMinXYDefined As Boolean
        Get
            Return _MaxMinXYDefined
        End Get
    End Property

    ''' <summary>
    ''' The rectangle is drawn with the pen and brush, not a point symbol or surface fill, matching
    ''' the fill and outline in PlotFeature.
    ''' </summary>
    Dim _UsesPointSymbol As Boolean = False
    Public Overrides ReadOnly Property UsesPointSymbol As Boolean
        Get
            Return _UsesPointSymbol
        End Get
    End Property

    Dim _UsesPen As Boolean = True
    Public Overrides ReadOnly Property UsesPen As Boolean
        Get
            Return _UsesPen
        End Get
    End Property

    Dim _UsesBrush As Boolean = True
    Public Overrides ReadOnly Property UsesBrush As Boolean
        Get
            Return _UsesBrush
        End Get
    End Property

    Dim _UsesSurfaceFill As Boolean = False
    Public Overrides ReadOnly Property UsesSurfaceFill As Boolean
        Get
            Return _UsesSurfaceFill
        End Get
    End Property

End Class
