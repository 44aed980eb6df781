' Represents a pier as a composite shape made of an optional rectangular body and optional top and
' bottom caps, where each cap is an ellipse section or a triangle. The pier is built from a
' center, a rotation in degrees, a width, a body height and cap radii. Those dimensions go through
' MakePierFromParams, and the parts it creates go to Initialize, which stores them and caches the
' XY extents. Queries, plotting and Z/M edits are passed to each present part in the order body,
' top cap, bottom cap, and their results are combined or concatenated. Rotation does not transform
' the parts: it reads the dimensions back from them and rebuilds the whole pier at the new angle.
Imports System.Collections.Generic
Imports System.Linq
Imports RasMapperLib.Utilities
Imports Geospatial.Core
Imports System
Imports RasMapperLib.EditLayers
Imports System.ComponentModel
Imports Geospatial.Symbology

''' <summary>
''' Pier class
''' </summary>
''' <remarks></remarks>
Public Class Pier
    Inherits AffineFeature

    ''' <summary>
    ''' Rectangle between the two caps; Nothing when the pier was built without a positive width and
    ''' height, in which case any caps are centered on the pier center.
    ''' </summary>
    Private _body As RectangleFeature
    ''' <summary>
    ''' Cap on the upper side. The methods here handle only Ellipse or Triangle and throw
    ''' NotImplementedException for any other AffineFeature passed in through the part-based
    ''' constructor.
    ''' </summary>
    Private _topCap As AffineFeature
    ''' <summary>
    ''' Cap on the lower side, with the same Ellipse or Triangle rule as the top cap.
    ''' </summary>
    Private _bottomCap As AffineFeature

#Region "Bounding box"
    ''' <summary>
    ''' Extents cached by Initialize from whichever parts exist; all four are 0 when the pier has no
    ''' parts.
    ''' </summary>
    Private _maxX As Double
    Private _minX As Double
    Private _maxY As Double
    Private _minY As Double
#End Region

    ''' <summary>
    ''' The integer values of these members are the keys and values of the two lookup tables below.
    ''' </summary>
    Public Enum PierCapType
        Round
        Sharp
    End Enum

    ''' <summary>
    ''' Keyed by exact Type, so a subclass of Ellipse or Triangle is not found here, unlike the
    ''' IsSubclassOf checks used when building caps.
    ''' </summary>
    Public Shared CapTypeToInt As New Dictionary(Of Type, Integer) From {
        {GetType(Ellipse), PierCapType.Round},
        {GetType(Triangle), PierCapType.Sharp}
    }

    ''' <summary>
    ''' Inverse of CapTypeToInt, turning a stored integer back into the cap Type that
    ''' MakePierFromParams expects.
    ''' </summary>
    Public Shared IntToCapType As New Dictionary(Of Integer, Type) From {
        {PierCapType.Round, GetType(Ellipse)},
        {PierCapType.Sharp, GetType(Triangle)}
    }

    Public ReadOnly Property Body As RectangleFeature
        Get
            Return _body
        End Get
    End Property

    Public ReadOnly Property TopCap As AffineFeature
        Get
            Return _topCap
        End Get
    End Property

    Public ReadOnly Property BottomCap As AffineFeature
        Get
            Return _bottomCap
        End Get
    End Property

#Region " Constructors "
    ''' <summary>
    ''' With every optional argument left at 0 or Nothing, no part is created and the cached extents
    ''' become 0.
    ''' </summary>
    Public Sub New(x As Double, y As Double, angleRotation As Double,
                   Optional width As Double = 0, Optional rectangleHeight As Double = 0,
                   Optional topCapRadiusY As Double = 0, Optional topCapType As Type = Nothing,
                   Optional bottomCapRadiusY As Double = 0, Optional botCapType As Type = Nothing)
        Dim center As New PointM(x, y)
        Call MakePierFromParams(center, angleRotation, width, rectangleHeight, topCapRadiusY, topCapType, bottomCapRadiusY, botCapType)
    End Sub

    ''' <summary>
    ''' Same as the coordinate overload but takes the center point directly.
    ''' </summary>
    Public Sub New(center As PointM, angleRotation As Double,
                  Optional width As Double = 0, Optional rectangleHeight As Double = 0,
                  Optional topCapRadiusY As Double = 0, Optional topCapType As Type = Nothing,
                  Optional bottomCapRadiusY As Double = 0, Optional botCapType As Type = Nothing)
        Call MakePierFromParams(center, angleRotation, width, rectangleHeight, topCapRadiusY, topCapType, bottomCapRadiusY, botCapType)
    End Sub
    ''' <summary>
    ''' Uses the given parts as they are, without rebuilding geometry, so their positions must
    ''' already agree with center and angleRotation.
    ''' </summary>
    Public Sub New(center As PointM, body As RectangleFeature, topCap As AffineFeature, bottomCap As AffineFeature, angleRotation As Double)
        Initialize(center, body, topCap, bottomCap, angleRotation)
    End Sub

    ''' <summary>
    ''' Builds the body and caps of the pier from its dimensions
    ''' </summary>
    ''' <param name="center"></param>
    ''' <param name="angleRotation"></param>
    ''' <param name="width"></param>
    ''' <param name="rectangleHeight"></param>
    ''' <param name="topCapRadiusY"></param>
    ''' <param name="topCapType"></param>
    ''' <param name="bottomCapRadiusY"></param>
    ''' <param name="botCapType"></param>
    Private Sub MakePierFromParams(center As PointM, angleRotation As Double,
                  width As Double, rectangleHeight As Double,
                  topCapRadiusY As Double, topCapType As Type,
                  bottomCapRadiusY As Double, botCapType As Type)
        ' Two phases: the first creates either the body or free-standing caps centered on the pier
        ' center, and the second attaches caps to the body's upper and lower midsides when a body
        ' exists. Caps therefore come from exactly one of the two phases.
        Dim rectangle As RectangleFeature = Nothing
        Dim topCap As AffineFeature = Nothing, bottomCap As AffineFeature = Nothing
        Dim angleRotationRads As Double = angleRotation * System.Math.PI / 180
        ' A body needs both a positive width and a positive height; otherwise the method falls
        ' through to the cap-only branch.
        If width > 0 AndAlso rectangleHeight > 0 Then
            'The upstream vertex is assumed to be aligned with the origin, width aligns with the y-axis when at 0 degrees rotation
            rectangle = New RectangleFeature(center, width, rectangleHeight, angleRotation)
        ElseIf topCapRadiusY > 0 OrElse bottomCapRadiusY > 0 Then
            ' In the cap-only case, a zero width produces no parts at all, even when the radii are
            ' positive.
            If width > 0 Then
                If topCapRadiusY > 0 Then
                    ' A positive radius needs a non-null cap type, because IsSubclassOf is called
                    ' on it directly. For a triangle, the last argument is True only when a bottom
                    ' cap is also requested.
                    If topCapType Is GetType(Ellipse) OrElse topCapType.IsSubclassOf(GetType(Ellipse)) Then
                        ' Ellipse radius along the width is half the width, e.g. width 4 and
                        ' radius 3 give RadiusX 2 and RadiusY 3, with only the top section kept.
                        topCap = New Ellipse(center, width / 2, topCapRadiusY, angleRotation, EllipseSection.Top)
                    ElseIf topCapType Is GetType(Triangle) OrElse topCapType.IsSubclassOf(GetType(Triangle)) Then
                        ' width is half the diameter, but for triangle apex to vertex is full width
                        topCap = New Triangle(center, width, topCapRadiusY * 2, angleRotation, bottomCapRadiusY > 0)
                    Else
                        ' Any cap type that is neither Ellipse nor Triangle, nor derived from
                        ' them, is rejected.
                        Throw New NotImplementedException("Unsupported nose type")
                    End If
                End If
                ' A bottom triangle is the top shape turned by 180 degrees, e.g. angle 270 gives
                ' (270 + 180) Mod 360 = 90. Its last argument reflects whether a top cap was built
                ' just above.
                If bottomCapRadiusY > 0 Then
                    ' The bottom ellipse keeps the Bottom section, so the two halves together form
                    ' a full ellipse around the center.
                    If botCapType Is GetType(Ellipse) OrElse botCapType.IsSubclassOf(GetType(Ellipse)) Then
                        bottomCap = New Ellipse(center, width / 2, bottomCapRadiusY, angleRotation, EllipseSection.Bottom)
                    ElseIf botCapType Is GetType(Triangle) OrElse botCapType.IsSubclassOf(GetType(Triangle)) Then
                        ' width is half the diameter, but for triangle apex to vertex is full width
                        bottomCap = New Triangle(center, width, bottomCapRadiusY * 2, (angleRotation + 180) Mod 360, topCap IsNot Nothing)
                    Else
                        ' Same rejection as for the top cap type.
                        Throw New NotImplementedException("Unsupported nose type")
                    End If
                End If
            End If
        End If
        ' With a body present, caps sit on the body's edge midpoints rather than on the pier
        ' center, and the triangle's last argument is always True.
        If rectangle IsNot Nothing Then
            If topCapRadiusY > 0 Then   'rectangle is not nothing, default is 0
                If topCapType Is GetType(Ellipse) OrElse topCapType.IsSubclassOf(GetType(Ellipse)) Then
                    ' The ellipse is centered on the rectangle's upper midside, so its Top half
                    ' bulges outward from that edge. Its RadiusX is half the rectangle width,
                    ' matching the body.
                    topCap = New Ellipse(New PointM(rectangle.ModificationBoundingBox(ModificationBoundingBoxIndices.UpperMidside).X, rectangle.ModificationBoundingBox(ModificationBoundingBoxIndices.UpperMidside).Y), rectangle.Width / 2, topCapRadiusY, angleRotation, EllipseSection.Top)
                ElseIf topCapType Is GetType(Triangle) OrElse topCapType.IsSubclassOf(GetType(Triangle)) Then
                    ' width is half the diameter, but for triangle apex to vertex is full width
                    topCap = New Triangle(rectangle.ModificationBoundingBox(ModificationBoundingBoxIndices.UpperMidside), rectangle.Width, topCapRadiusY * 2, angleRotation, True)
                Else
                    ' Same rejection for unknown top cap types when a body exists.
                    Throw New NotImplementedException("Unsupported nose type")
                End If
            End If
            ' The bottom cap is placed the same way on the rectangle's lower midside, turned 180
            ' degrees for a triangle.
            If bottomCapRadiusY > 0 Then   'rectangle is not nothing, default is 0
                If botCapType Is GetType(Ellipse) OrElse botCapType.IsSubclassOf(GetType(Ellipse)) Then
                    ' The ellipse takes the Bottom section at the lower midside, so it extends
                    ' away from the body.
                    bottomCap = New Ellipse(New PointM(rectangle.ModificationBoundingBox(ModificationBoundingBoxIndices.LowerMidside).X, rectangle.ModificationBoundingBox(ModificationBoundingBoxIndices.LowerMidside).Y), rectangle.Width / 2, bottomCapRadiusY, angleRotation, EllipseSection.Bottom)
                ElseIf botCapType Is GetType(Triangle) OrElse botCapType.IsSubclassOf(GetType(Triangle)) Then
                    ' width is half the diameter, but for triangle apex to vertex is full width
                    bottomCap = New Triangle(rectangle.ModificationBoundingBox(ModificationBoundingBoxIndices.LowerMidside), rectangle.Width, bottomCapRadiusY * 2, (angleRotation + 180) Mod 360, True)
                Else
                    ' Same rejection for unknown bottom cap types when a body exists.
                    Throw New NotImplementedException("Unsupported nose type")
                End If
            End If
        End If
        ' Initialize is always called, even with no parts, so the extents and modification
        ' bounding box are reset on every rebuild.
        Initialize(center, rectangle, topCap, bottomCap, angleRotation)
    End Sub


    ''' <summary>
    ''' Public entry point that replaces all parts and the angle at once. The cached extents stay
    ''' correct because they are recomputed here.
    ''' </summary>
    Public Sub Initialize(ByVal center As PointM, ByVal body As RectangleFeature, topCap As AffineFeature, bottomCap As AffineFeature, ByVal angleRotation As Double)
        ' _center and _angleRotation are inherited fields and are overwritten with no check
        ' against the parts' own geometry.
        _center = center
        _body = body
        _topCap = topCap
        _bottomCap = bottomCap

        _angleRotation = angleRotation

        'find max/min values
        _maxX = Math.Max(Math.Max(If(_body IsNot Nothing, _body.MaxX, Double.MinValue), If(_topCap IsNot Nothing, _topCap.MaxX, Double.MinValue)), If(_bottomCap IsNot Nothing, _bottomCap.MaxX, Double.MinValue))
        ' A missing part contributes Double.MinValue so it never wins the Max. If all three parts
        ' are missing, the sentinel survives and is reset to 0.
        If _maxX = Double.MinValue Then _maxX = 0
        _maxY = Math.Max(Math.Max(If(_body IsNot Nothing, _body.MaxY, Double.MinValue), If(_topCap IsNot Nothing, _topCap.MaxY, Double.MinValue)), If(_bottomCap IsNot Nothing, _bottomCap.MaxY, Double.MinValue))
        If _maxY = Double.MinValue Then _maxY = 0
        ' Example: body MinX 2, top cap MinX 1 and no bottom cap give Min(Min(2, 1),
        ' Double.MaxValue) = 1.
        _minX = Math.Min(Math.Min(If(_body IsNot Nothing, _body.MinX, Double.MaxValue), If(_topCap IsNot Nothing, _topCap.MinX, Double.MaxValue)), If(_bottomCap IsNot Nothing, _bottomCap.MinX, Double.MaxValue))
        If _minX = Double.MaxValue Then _minX = 0
        _minY = Math.Min(Math.Min(If(_body IsNot Nothing, _body.MinY, Double.MaxValue), If(_topCap IsNot Nothing, _topCap.MinY, Double.MaxValue)), If(_bottomCap IsNot Nothing, _bottomCap.MinY, Double.MaxValue))
        If _minY = Double.MaxValue Then _minY = 0

        ' The modification bounding box is rebuilt around the center after the parts change.
        Call MakeModificationBoundingBox(center)
        ' Enables drawing of the modification bounding box for this feature.
        Me.CanDrawModificationBoundingBox = True
    End Sub

#End Region

    Public Overrides ReadOnly Property SummaryText As String
        Get
            ' The summary is empty, so ToString also returns an empty string.
            Return ""
        End Get
    End Property
    Public Overrides Sub ScaleFeature(transformer As Transform, index As ModificationBoundingBoxIndices)
    End Sub
    Public Overrides Sub RotateFeature(transformer As Transform)
        ' The transform must be an Affine, otherwise the cast throws. Its rotation is subtracted
        ' from the current angle, and because VB Mod keeps the sign of the dividend, the result
        ' can be negative: 30 - 90 = -60.
        Dim newAngle As Double = (_angleRotation - CType(transformer, Affine).AngleRotationDegrees) Mod 360 'want positive angle from zero rads
        ' Brings negative angles into the 0 to 360 range, e.g. -60 becomes 300.
        If newAngle < 0 Then newAngle += 360
        Dim width, topRad, bottomRad As Double
        width = 0
        topRad = 0
        bottomRad = 0
        ' The width is read from the body first, then the top cap, then the bottom cap, since all
        ' parts built together share one width.
        If _body IsNot Nothing Then
            width = _body.Width
        ElseIf _topCap IsNot Nothing Then
            If TypeOf _topCap Is Ellipse Then
                ' An ellipse's RadiusX is half the width, so doubling it recovers the width given
                ' at construction.
                width = CType(_topCap, Ellipse).RadiusX * 2
            ElseIf TypeOf _topCap Is Triangle Then
                ' A triangle stores the full width, so no scaling is needed.
                width = CType(_topCap, Triangle).Width
            Else
                Throw New NotImplementedException("Unsupported nose type")
            End If
        ElseIf _bottomCap IsNot Nothing Then
            If TypeOf _bottomCap Is Ellipse Then
                width = CType(_bottomCap, Ellipse).RadiusX * 2
            ElseIf TypeOf _bottomCap Is Triangle Then
                width = CType(_bottomCap, Triangle).Width
            Else
                Throw New NotImplementedException("Unsupported nose type")
            End If
        End If
        ' Cap radii are read back in the units MakePierFromParams expects: an ellipse gives
        ' RadiusY directly, and a triangle gives half its height, undoing the doubling applied
        ' when it was created.
        If _topCap IsNot Nothing Then
            If TypeOf _topCap Is Ellipse Then
                topRad = CType(_topCap, Ellipse).RadiusY
            ElseIf TypeOf _topCap Is Triangle Then
                topRad = CType(_topCap, Triangle).Height / 2
            Else
                Throw New NotImplementedException("Unsupported nose type")
            End If
        End If
        ' Same read-back for the bottom cap.
        If _bottomCap IsNot Nothing Then
            If TypeOf _bottomCap Is Ellipse Then
                bottomRad = CType(_bottomCap, Ellipse).RadiusY
            ElseIf TypeOf _bottomCap Is Triangle Then
                bottomRad = CType(_bottomCap, Triangle).Height / 2
            Else
                Throw New NotImplementedException("Unsupported nose type")
            End If
        End If
        ' Rebuilds every part at the unchanged center with the new angle, passing each cap's
        ' runtime type so a cap keeps its shape. A missing part passes 0 and Nothing, so it stays
        ' missing.
        Call MakePierFromParams(Me.Center, newAngle,
                                width, If(_body IsNot Nothing, _body.Height, 0),
                                topRad, If(_topCap IsNot Nothing, _topCap.GetType(), Nothing),
                                bottomRad, If(_bottomCap IsNot Nothing, _bottomCap.GetType(), Nothing))
    End Sub
    Public Overrides Sub MD5HashAppend(hash As Utility.Hash)
        ' Missing parts are hashed as -1 values, so they can be told apart from parts that have
        ' real dimensions.
        Dim hasBody As Boolean = _body IsNot Nothing
        Dim hasTopCap As Boolean = _topCap IsNot Nothing
        Dim hasBottomCap As Boolean = _bottomCap IsNot Nothing
        Dim topEllipseCapRadiusX As Double = -1
        Dim topEllipseCapRadiusY As Double = -1
        Dim bottomEllipseCapRadiusX As Double = -1
        Dim bottomEllipseCapRadiusY As Double = -1
        If hasTopCap Then
            If TypeOf _topCap Is Ellipse Then
                topEllipseCapRadiusX = CType(_topCap, Ellipse).RadiusX
                topEllipseCapRadiusY = CType(_topCap, Ellipse).RadiusY
            ElseIf TypeOf _topCap Is Triangle Then
                ' A triangle cap is hashed as half its width and half its height, the same scale
                ' as an ellipse's radii. For example, width 4 and height 6 give 2 and 3.
                topEllipseCapRadiusX = CType(_topCap, Triangle).Width / 2
                topEllipseCapRadiusY = CType(_topCap, Triangle).Height / 2
            Else
                Throw New NotImplementedException("Unsupported nose type")
            End If
        End If
        If hasBottomCap Then
            If TypeOf _bottomCap Is Ellipse Then
                bottomEllipseCapRadiusX = CType(_bottomCap, Ellipse).RadiusX
                bottomEllipseCapRadiusY = CType(_bottomCap, Ellipse).RadiusY
            ElseIf TypeOf _bottomCap Is Triangle Then
                bottomEllipseCapRadiusX = CType(_bottomCap, Triangle).Width / 2
                bottomEllipseCapRadiusY = CType(_bottomCap, Triangle).Height / 2
            Else
                Throw New NotImplementedException("Unsupported nose type")
            End If
        End If
        ' Eight values are added in a fixed order: center X and Y, body width and height, then the
        ' top and bottom cap sizes.
        hash.Add(New Double() {Center.X, Center.Y, If(hasBody, _body.Width, -1),
                    If(hasBody, _body.Height, -1), topEllipseCapRadiusX, topEllipseCapRadiusY, bottomEllipseCapRadiusX, bottomEllipseCapRadiusY})
    End Sub

    Public Overrides Function GetUnrotatedBoundingBox() As Extent
        ' Starts from a null extent. The first present part replaces it, and each later part is
        ' unioned in.
        Dim env As Extent = Extent.NullExtent
        If _body IsNot Nothing Then
            If Extent.IsNullOrInfinite(env) Then
                env = _body.GetUnrotatedBoundingBox
            Else
                env = env.UnionXY(_body.GetUnrotatedBoundingBox)
            End If
        End If
        If _topCap IsNot Nothing Then
            If Extent.IsNullOrInfinite(env) Then
                env = _topCap.GetUnrotatedBoundingBox
            Else
                ' With a body present, an unrotated copy of the top cap is placed on the current
                ' extent's upper midside, so the box is measured as if the pier were at 0 degrees.
                If TypeOf _topCap Is Ellipse Then
                    Dim topCapOnMidside As New Ellipse(New PointM(env.UpperMidside.X, env.UpperMidside.Y), CType(_topCap, Ellipse).RadiusX, CType(_topCap, Ellipse).RadiusY)
                    env = env.UnionXY(topCapOnMidside.GetUnrotatedBoundingBox)
                ElseIf TypeOf _topCap Is Triangle Then
                    Dim triTopCap As Triangle = _topCap
                    ' The triangle center is raised by half its height so that its base rests on
                    ' the body's top edge.
                    Dim topCapOnMidside As New Triangle(New PointM(env.UpperMidside.X, env.UpperMidside.Y + triTopCap.Height / 2), triTopCap.Width, triTopCap.Height)
                    env = env.UnionXY(topCapOnMidside.GetUnrotatedBoundingBox)
                Else
                    Throw New NotImplementedException("Unsupported nose type")
                End If
            End If
        End If
        If _bottomCap IsNot Nothing Then
            If Extent.IsNullOrInfinite(env) Then
                env = _bottomCap.GetUnrotatedBoundingBox
            Else
                ' The bottom cap is placed on the body's own lower midside, not on the combined
                ' extent, which by now may already include the top cap.
                If _body IsNot Nothing Then
                    Dim bodyExtents As Extent = _body.GetUnrotatedBoundingBox
                    If TypeOf _bottomCap Is Ellipse Then
                        Dim ellipseBottomCap As Ellipse = _bottomCap
                        Dim bottomCapOnMidside As New Ellipse(New PointM(bodyExtents.LowerMidside.X, bodyExtents.LowerMidside.Y), ellipseBottomCap.RadiusX, ellipseBottomCap.RadiusY, 1)
                        env = env.UnionXY(bottomCapOnMidside.GetUnrotatedBoundingBox)
                    ElseIf TypeOf _bottomCap Is Triangle Then
                        Dim triBottomCap As Triangle = _bottomCap
                        ' The triangle center is lowered by half its height so that it hangs below
                        ' the body.
                        Dim bottomCapOnMidside As New Triangle(New PointM(bodyExtents.LowerMidside.X, bodyExtents.LowerMidside.Y - triBottomCap.Height / 2), triBottomCap.Width, triBottomCap.Height)
                        env = env.UnionXY(bottomCapOnMidside.GetUnrotatedBoundingBox)
                    Else
                        Throw New NotImplementedException("Unsupported nose type")
                    End If
                Else
                    ' Without a body, env here holds only the top cap's box. The bottom cap is
                    ' placed relative to it: an ellipse uses its own box.
                    If TypeOf _bottomCap Is Ellipse Then
                        env = env.UnionXY(_bottomCap.GetUnrotatedBoundingBox)
                    Else
                        Dim triBottomCap As Triangle = _bottomCap
                        ' A triangle is built from the extent's two lower corners and a point one
                        ' full height below the lower midside.
                        Dim bottomCapOnLowerEdge As New Triangle(_bottomCap.Center, New Point(env.LowerLeft), New Point(env.LowerRight), New Point(env.LowerMidside.X, env.LowerMidside.Y - triBottomCap.Height), 0)
                        env = env.UnionXY(bottomCapOnLowerEdge.GetUnrotatedBoundingBox)
                    End If
                End If
            End If
        End If

        ' Stays the null extent when the pier has no parts.
        Return env
    End Function
    Public Overrides Function ToString() As String
        Return SummaryText
    End Function
    Public Overrides Function LabelPoint(layer As FeatureLayer) As PointM
        ' The label goes at the pier center, whatever the layer.
        Return _center
    End Function
    ''' <summary>
    ''' Returns False for Nothing and for any non-Pier feature.
    ''' </summary>
    Public Overrides Function EqualXY(feature As Feature) As Boolean
        If feature Is Nothing Then Return False
        If TypeOf feature Is Pier Then
            Dim tst As Pier = CType(feature, Pier)
            ' The centers must match first. After that, the result comes only from the first part
            ' pair that both piers have, checked in the order body, top cap, bottom cap; later
            ' pairs are not compared.
            If Not tst.Center.EqualXY(Me.Center) Then Return False
            If _body IsNot Nothing And tst.Body IsNot Nothing Then
                Return _body.EqualXY(tst.Body)
            End If
            If _topCap IsNot Nothing And tst.TopCap IsNot Nothing Then
                Return _topCap.EqualXY(tst.TopCap)
            End If
            If _bottomCap IsNot Nothing And tst.BottomCap IsNot Nothing Then
                Return _bottomCap.EqualXY(tst.BottomCap)
            End If
        End If
        ' Also reached when the two piers have no kind of part in common.
        Return False
    End Function
    Public Overrides Function RoughlyEqualXY(feature As Feature, tolerance As Double) As Boolean
        If feature Is Nothing Then Return False
        If TypeOf feature Is Pier Then
            Dim tst As Pier = CType(feature, Pier)
            ' Same rule as EqualXY, but points and parts are compared within the given tolerance.
            If Not tst.Center.RoughlyEqualXY(Me.Center, tolerance) Then Return False
            If _body IsNot Nothing And tst.Body IsNot Nothing Then
                Return _body.RoughlyEqualXY(tst.Body, tolerance)
            End If
            If _topCap IsNot Nothing And tst.TopCap IsNot Nothing Then
                Return _topCap.RoughlyEqualXY(tst.TopCap, tolerance)
            End If
            If _bottomCap IsNot Nothing And tst.BottomCap IsNot Nothing Then
                Return _bottomCap.RoughlyEqualXY(tst.BottomCap, tolerance)
            End If
        End If
        Return False
    End Function

#Region "Layer Plotting"

    Public Overrides Function Intersects(PointM As PointM, nearDistance As Double) As Boolean
        ' Or without short-circuit calls every part's test; the result is True if any part is hit,
        ' and False when there are no parts.
        Dim intersected As Boolean = False
        If _body IsNot Nothing Then
            intersected = intersected Or _body.Intersects(PointM, nearDistance)
        End If
        If _topCap IsNot Nothing Then
            intersected = intersected Or _topCap.Intersects(PointM, nearDistance)
        End If
        If _bottomCap IsNot Nothing Then
            intersected = intersected Or _bottomCap.Intersects(PointM, nearDistance)
        End If
        Return intersected
    End Function

    Public Overrides Function Intersects(extent As Extent) As Boolean
        ' Same combination as the point test, using an extent.
        Dim intersected As Boolean = False
        If _body IsNot Nothing Then
            intersected = intersected Or _body.Intersects(extent)
        End If
        If _topCap IsNot Nothing Then
            intersected = intersected Or _topCap.Intersects(extent)
        End If
        If _bottomCap IsNot Nothing Then
            intersected = intersected Or _bottomCap.Intersects(extent)
        End If
        Return intersected
    End Function

    Public Overrides Function AvailablePlotOptions(debugMode As Boolean) As List(Of PlotOption)
        ' No plot options are offered for a pier.
        Return New List(Of PlotOption)
    End Function
    Public Overloads Overrides Function PlotFeature(raster As RasterM, g As IGraphics, symbology As Symbology,
                         Optional plotOptions As PlotOptionCollection = Nothing) As Boolean
        ' Or is used instead of OrElse so every present part draws even after an earlier one
        ' reports True. The result is True if any part plotted.
        Dim plotted As Boolean = False
        If _body IsNot Nothing Then
            plotted = plotted Or _body.PlotFeature(raster, g, symbology, plotOptions)
        End If
        If _topCap IsNot Nothing Then
            plotted = plotted Or _topCap.PlotFeature(raster, g, symbology, plotOptions)
        End If
        If _bottomCap IsNot Nothing Then
            plotted = plotted Or _bottomCap.PlotFeature(raster, g, symbology, plotOptions)
        End If

        Return plotted
    End Function
    ''' <summary>
    ''' Just plots when editing the layer, the featureEditor.PlotFeature()
    ''' </summary>
    ''' <param name="raster"></param>
    ''' <param name="g"></param>
    ''' <param name="symbology"></param>
    ''' <returns></returns>
    Public Overloads Overrides Function PlotFeatureWithTransform(raster As RasterM, g As IGraphics, symbology As Symbology, transform As Transform) As Boolean
        ' The same transform is applied to each part, so the parts move together while the pier is
        ' being edited.
        Dim plotted As Boolean = False
        If _body IsNot Nothing Then
            plotted = plotted Or _body.PlotFeatureWithTransform(raster, g, symbology, transform)
        End If
        If _topCap IsNot Nothing Then
            plotted = plotted Or _topCap.PlotFeatureWithTransform(raster, g, symbology, transform)
        End If
        If _bottomCap IsNot Nothing Then
            plotted = plotted Or _bottomCap.PlotFeatureWithTransform(raster, g, symbology, transform)
        End If
        Return plotted
    End Function

    ''' <summary>
    ''' Check if the center and rotation of the feature are populated
    ''' </summary>
    ''' <param name="pierFeat">Pier to check</param>
    ''' <returns>false if the pier is missing, or has parts while its center or rotation is NaN</returns>
    Public Shared Function IsValid(ByVal pierFeat As Pier) As Boolean
        If pierFeat Is Nothing Then Return False
        ' A NaN center or angle makes the pier invalid only when it has parts. A pier with no
        ' parts is valid even with NaN values.
        If Double.IsNaN(pierFeat.Center.X) OrElse Double.IsNaN(pierFeat.Center.Y) OrElse Double.IsNaN(pierFeat.AngleRotation) Then
            If pierFeat.Body IsNot Nothing OrElse pierFeat.TopCap IsNot Nothing OrElse pierFeat.BottomCap IsNot Nothing Then Return False
        End If
        Return True
    End Function
#End Region

#Region "Find And Edit"
    Public Overrides Function GetMutableView() As IEditableFeature
        ' Edits go through a PierEditable wrapping this instance rather than through the pier
        ' directly.
        Return New PierEditable(Me)
    End Function


    Public Overrides Function Contains(pline As Polyline) As Boolean
        ' True when at least one part contains the whole polyline on its own. Or evaluates every
        ' part.
        Dim contained As Boolean = False
        If _body IsNot Nothing Then
            contained = contained Or _body.Contains(pline)
        End If
        If _topCap IsNot Nothing Then
            contained = contained Or _topCap.Contains(pline)
        End If
        If _bottomCap IsNot Nothing Then
            contained = contained Or _bottomCap.Contains(pline)
        End If
        Return contained
    End Function

    Public Overrides Function Contains(ptm As PointM) As Boolean
        ' Returns at the first part that contains the point, so later parts are not tested.
        Dim contained As Boolean = False
        If _body IsNot Nothing Then
            contained = contained Or _body.Contains(ptm)
            If contained Then Return contained
        End If
        If _topCap IsNot Nothing Then
            contained = contained Or _topCap.Contains(ptm)
            If contained Then Return contained
        End If
        If _bottomCap IsNot Nothing Then
            contained = contained Or _bottomCap.Contains(ptm)
            ' The bottom cap is last, so its result is returned directly.
            Return contained
        End If
        Return contained
    End Function

    ''' <summary>
    ''' Parts whose in-view flag is False count as not containing the point.
    ''' </summary>
    Public Function ContainsRotatedPt(originalPt As PointM, rotatedPt As PointM, bodyInView As Boolean, topCapinView As Boolean, botCapInView As Boolean) As Boolean
        Dim contained As Boolean = False
        If _body IsNot Nothing Then
            ' The body and triangle caps test only originalPt, while ellipse caps are also given
            ' rotatedPt.
            If bodyInView Then contained = contained Or _body.Contains(originalPt)
            If contained Then Return contained
        End If
        If _topCap IsNot Nothing Then
            If topCapinView Then
                If TypeOf (_topCap) Is Ellipse Then
                    contained = contained Or CType(_topCap, Ellipse).ContainsRotatedPt(originalPt, rotatedPt)
                ElseIf TypeOf (_topCap) Is Triangle Then
                    contained = contained Or CType(_topCap, Triangle).Contains(originalPt)
                Else
                    Throw New NotImplementedException("Unsupported nose type")
                End If
            End If

            If contained Then Return contained
        End If
        If _bottomCap IsNot Nothing Then
            If botCapInView Then
                If TypeOf (_bottomCap) Is Ellipse Then
                    contained = contained Or CType(_bottomCap, Ellipse).ContainsRotatedPt(originalPt, rotatedPt)
                ElseIf TypeOf (_bottomCap) Is Triangle Then
                    contained = contained Or CType(_bottomCap, Triangle).Contains(originalPt)
                Else
                    Throw New NotImplementedException("Unsupported nose type")
                End If
            End If
            Return contained
        End If
        Return contained
    End Function

    Public Overrides Function GetContainedSubsegments(polyline As Polyline) As List(Of Tuple(Of Double, Double))
        ' Pairs from each part are appended in the order body, top cap, bottom cap, without
        ' merging; the list is empty if no part exists.
        Dim contained As New List(Of Tuple(Of Double, Double))
        If _body IsNot Nothing Then
            contained.AddRange(_body.GetContainedSubsegments(polyline))
        End If
        If _topCap IsNot Nothing Then
            contained.AddRange(_topCap.GetContainedSubsegments(polyline))
        End If
        If _bottomCap IsNot Nothing Then
            contained.AddRange(_bottomCap.GetContainedSubsegments(polyline))
        End If
        Return contained
    End Function
    Public Overrides Function DiscretizeToPolygon() As Polygon
        Dim discretized As New List(Of Polygon)
        If _body IsNot Nothing Then
            discretized.Add(_body.DiscretizeToPolygon())
        End If
        If _topCap IsNot Nothing Then
            discretized.Add(_topCap.DiscretizeToPolygon())
        End If
        If _bottomCap IsNot Nothing Then
            discretized.Add(_bottomCap.DiscretizeToPolygon())
        End If
        ' Each present part is discretized on its own, and the resulting polygons are merged into
        ' one.
        Return GeoProcessing.MergePolygons(discretized, 1000)
    End Function

#End Region

#Region "Z, M, And Slice operations"
    ''' <summary>
    ''' Set z value all the vertices of the parts of the feature
    ''' </summary>
    ''' <param name="z"></param>
    ''' <returns></returns>
    Public Overrides Function SetZAll(z As Double) As Feature
        ' Returns a new Pier and leaves this one unchanged. Each part's result is converted back
        ' to the part types by the constructor, and the center also gets the new Z.
        Dim body As Feature = Nothing
        Dim topCap As Feature = Nothing
        Dim bottomCap As Feature = Nothing
        If _body IsNot Nothing Then
            body = _body.SetZAll(z)
        End If
        If _topCap IsNot Nothing Then
            topCap = _topCap.SetZAll(z)
        End If
        If _bottomCap IsNot Nothing Then
            bottomCap = _bottomCap.SetZAll(z)
        End If
        ' The angle is carried over unchanged, so the new pier keeps the same orientation.
        Return New Pier(New PointM(Center.X, Center.Y, z, Center.M), body, topCap, bottomCap, AngleRotation)
    End Function
    ''' <summary>
    ''' Set M value all the vertices of the parts of the feature
    ''' </summary>
    ''' <param name="m"></param>
    ''' <returns></returns>
    Public Overrides Function SetMAll(m As Double) As Feature
        ' Same as SetZAll, but sets M on the parts and the center and leaves Z unchanged.
        Dim body As Feature = Nothing
        Dim topCap As Feature = Nothing
        Dim bottomCap As Feature = Nothing
        If _body IsNot Nothing Then
            body = _body.SetMAll(m)
        End If
        If _topCap IsNot Nothing Then
            topCap = _topCap.SetMAll(m)
        End If
        If _bottomCap IsNot Nothing Then
            bottomCap = _bottomCap.SetMAll(m)
        End If
        Return New Pier(New PointM(Center.X, Center.Y, Center.Z, m), body, topCap, bottomCap, AngleRotation)
    End Function

    Public Overrides Function GetZPerVertex() As IList(Of Double)
        ' Layout: body values, then top cap, then bottom cap, then the center Z last. For example,
        ' a 4-vertex body plus a 10-vertex top cap gives 15 values, with the center at index 14.
        Dim zs As New List(Of Double)
        If _body IsNot Nothing Then
            zs.AddRange(_body.GetZPerVertex())
        End If
        If _topCap IsNot Nothing Then
            zs.AddRange(_topCap.GetZPerVertex())
        End If
        If _bottomCap IsNot Nothing Then
            zs.AddRange(_bottomCap.GetZPerVertex())
        End If
        zs.Add(Center.Z)
        Return zs
    End Function
    Public Overrides Function GetMPerVertex() As IList(Of Double)
        ' Same layout as GetZPerVertex, with the center M last.
        Dim ms As New List(Of Double)
        If _body IsNot Nothing Then
            ms.AddRange(_body.GetMPerVertex())
        End If
        If _topCap IsNot Nothing Then
            ms.AddRange(_topCap.GetMPerVertex())
        End If
        If _bottomCap IsNot Nothing Then
            ms.AddRange(_bottomCap.GetMPerVertex())
        End If
        ms.Add(Center.M)
        Return ms
    End Function
    Public Overrides Function SetZPerVertex(zs As IList(Of Double)) As Feature
        Dim body As Feature = Nothing
        Dim topCap As Feature = Nothing
        Dim bottomCap As Feature = Nothing
        ' Slice sizes are measured from the current parts, so zs must follow the GetZPerVertex
        ' layout and hold at least their sum plus one value.
        Dim bodyZcount As Integer = If(_body Is Nothing, 0, _body.GetZPerVertex().Count)
        Dim topCapZcount As Integer = If(_topCap Is Nothing, 0, _topCap.GetZPerVertex().Count)
        Dim bottomCapZcount As Integer = If(_bottomCap Is Nothing, 0, _bottomCap.GetZPerVertex().Count)
        Dim bodyZs As New List(Of Double)
        For i As Integer = 0 To bodyZcount - 1
            bodyZs.Add(zs(i))
        Next
        If _body IsNot Nothing Then
            body = _body.SetZPerVertex(bodyZs)
        End If
        Dim topCapZs As New List(Of Double)
        For i As Integer = 0 To topCapZcount - 1
            ' The top cap slice starts right after the body slice. With body 4 and top 10, it
            ' reads zs(4) to zs(13).
            topCapZs.Add(zs(bodyZcount + i))
        Next
        If _topCap IsNot Nothing Then
            topCap = _topCap.SetZPerVertex(topCapZs)
        End If
        Dim bottomCapZs As New List(Of Double)
        For i As Integer = 0 To bottomCapZcount - 1
            ' The bottom cap slice follows the top cap slice. With counts 4, 10 and 10, it reads
            ' zs(14) to zs(23).
            bottomCapZs.Add(zs(bodyZcount + topCapZcount + i))
        Next
        If _bottomCap IsNot Nothing Then
            bottomCap = _bottomCap.SetZPerVertex(bottomCapZs)
        End If
        ' The value after all part slices is the center Z, which is zs(24) in the 4, 10, 10
        ' example.
        Return New Pier(New PointM(Center.X, Center.Y, zs(bodyZcount + topCapZcount + bottomCapZcount), Center.M), body, topCap, bottomCap, AngleRotation)
    End Function
    Public Overrides Function SetMPerVertex(ms As IList(Of Double)) As Feature
        Dim body As Feature = Nothing
        Dim topCap As Feature = Nothing
        Dim bottomCap As Feature = Nothing
        ' The layout is the same as SetZPerVertex, with the center M last.
        Dim bodyMcount As Integer = If(_body Is Nothing, 0, _body.GetMPerVertex().Count)
        ' A list shorter than the total count plus one fails with an index error at the matching
        ' slice or at the center.
        Dim topCapMcount As Integer = If(_topCap Is Nothing, 0, _topCap.GetMPerVertex().Count)
        Dim bottomCapMcount As Integer = If(_bottomCap Is Nothing, 0, _bottomCap.GetMPerVertex().Count)
        Dim bodyMs As New List(Of Double)
        For i As Integer = 0 To bodyMcount - 1
            bodyMs.Add(ms(i))
        Next
        If _body IsNot Nothing Then
            body = _body.SetMPerVertex(bodyMs)
        End If
        Dim topCapMs As New List(Of Double)
        For i As Integer = 0 To topCapMcount - 1
            topCapMs.Add(ms(bodyMcount + i))
        Next
        If _topCap IsNot Nothing Then
            topCap = _topCap.SetMPerVertex(topCapMs)
        End If
        Dim bottomCapMs As New List(Of Double)
        For i As Integer = 0 To bottomCapMcount - 1
            bottomCapMs.Add(ms(bodyMcount + topCapMcount + i))
        Next
        If _bottomCap IsNot Nothing Then
            bottomCap = _bottomCap.SetMPerVertex(bottomCapMs)
        End If
        ' As in SetZPerVertex, the value after the last slice becomes the center M.
        Return New Pier(New PointM(Center.X, Center.Y, Center.Z, ms(bodyMcount + topCapMcount + bottomCapMcount)), body, topCap, bottomCap, AngleRotation)
    End Function
#End Region

#Region "Bounding box"
    ''' <summary>
    ''' These are fixed values, not derived from the parts or the center, so they ignore any Z or M
    ''' set through the methods above.
    ''' </summary>
    Public Overrides ReadOnly Property HasZ As Boolean = False
    Public Overrides ReadOnly Property HasM As Boolean = False
    Public Overrides ReadOnly Property MaxZ As Double = Double.NaN
    Public Overrides ReadOnly Property MinZ As Double = Double.NaN
    Public Overrides ReadOnly Property MaxM As Double = Double.NaN
    Public Overrides ReadOnly Property MinM As Double = Double.NaN
    ''' <summary>
    ''' A pier counts as one feature, however many parts it has.
    ''' </summary>
    Public Overrides ReadOnly Property Count As Integer = 1
    Public Overrides ReadOnly Property MaxMinXYDefined As Boolean = True
    ''' <summary>
    ''' Returns the value cached by Initialize. It stays current because parts are only replaced
    ''' through Initialize.
    ''' </summary>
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
#End Region

#Region "Drawing"
    ''' <summary>
    ''' A pier is drawn with pen and brush only, with no point symbol or surface fill.
    ''' </summary>
    Public Overrides ReadOnly Property UsesPointSymbol As Boolean = False
    Public Overrides ReadOnly Property UsesPen As Boolean = True
    Public Overrides ReadOnly Property UsesBrush As Boolean = True
    Public Overrides ReadOnly Property UsesSurfaceFill As Boolean = False
#End Region

End Class
