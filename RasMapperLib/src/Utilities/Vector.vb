Option Strict On
Option Explicit On

Imports Utility.Geometry
Imports Utility.Math

Namespace Utilities
Public MustInherit Class Vector
    Protected Sub New()
    End Sub

    ''' <summary>
    ''' allowMaxMinValues defaults to False here.
    ''' </summary>
    Public Shared Function MaximumExtent(ByVal extent As Extent, ByVal feature As Feature) As Extent
        Return MaximumExtent(extent, feature, False)
    End Function
    ''' <summary>
    ''' A Nothing extent starts from the segment's two endpoints. If both endpoints lie inside, the
    ''' same instance is returned.
    ''' </summary>
    Public Shared Function MaximumExtent(ByVal extent As Extent, ByVal segment As SegmentM) As Extent
        If extent Is Nothing Then
            Return New Extent(segment.A, segment.B)
        Else
            If extent.Contains(segment.A) AndAlso extent.Contains(segment.B) Then Return extent

            ' XMin, XMax, YMin, YMax, ZMin, ZMax, MMin, MMax
            Dim mX As Double = GetMaxValue(extent.MaxX, segment.MaxX, False)
            Dim minX As Double = GetMinValue(extent.MinX, segment.MinX, False)
            Dim mY As Double = GetMaxValue(extent.MaxY, segment.MaxY, False)
            Dim minY As Double = GetMinValue(extent.MinY, segment.MinY, False)
            Dim mZ As Double = GetMaxValue(extent.MaxZ, segment.MaxZ, False)
            Dim minZ As Double = GetMinValue(extent.MinZ, segment.MinZ, False)
            Dim mM As Double = GetMaxValue(extent.MaxM, segment.MaxM, False)
            Dim minM As Double = GetMinValue(extent.MinM, segment.MinM, False)

            ' The Extent constructor takes max before min on each axis (MaxX, MinX, MaxY, MinY,
            ' ...), unlike the order in the comment above. Swapping them inverts the extent.
            Return New Extent(mX, minX, mY, minY, mZ, minZ, mM, minM)
        End If
    End Function


    ''' <summary>Expand the supplied extent to enclose the feature.</summary>
    ''' <remarks>
    '''   If the feature is contained within the extent, the supplied extent is returned without
    ''' change. If the feature is outside the supplied extext, then a new extent is constructed
    ''' that contains both features. In the latter case, the original extent is unchanged. To 
    ''' modify the original extent to accomodate, use: <code><![CDATA[Extent.Union(feature)]]></code></remarks>
    Public Shared Function MaximumExtent(ByVal extent As Extent, ByVal feature As Feature, _
                                         ByVal allowMaxMinValues As Boolean) As Extent
        ' A Nothing feature returns the extent as is, which may itself be Nothing.
        If feature Is Nothing Then Return extent

        If extent Is Nothing Then
            Return New Extent(feature)
        Else
            If extent.Contains(feature) Then Return extent

            ' XMin, XMax, YMin, YMax, ZMin, ZMax, MMin, MMax
            Dim mX As Double = GetMaxValue(extent.MaxX, feature.MaxX, allowMaxMinValues)
            Dim minX As Double = GetMinValue(extent.MinX, feature.MinX, allowMaxMinValues)
            Dim mY As Double = GetMaxValue(extent.MaxY, feature.MaxY, allowMaxMinValues)
            Dim minY As Double = GetMinValue(extent.MinY, feature.MinY, allowMaxMinValues)
            Dim mZ As Double = GetMaxValue(extent.MaxZ, feature.MaxZ, allowMaxMinValues)
            Dim minZ As Double = GetMinValue(extent.MinZ, feature.MinZ, allowMaxMinValues)
            Dim mM As Double = GetMaxValue(extent.MaxM, feature.MaxM, allowMaxMinValues)
            Dim minM As Double = GetMinValue(extent.MinM, feature.MinM, allowMaxMinValues)

            ' Same max-then-min argument order as the segment overload. The input extent is never
            ' modified; a new instance is returned.
            Return New Extent(mX, minX, mY, minY, mZ, minZ, mM, minM)
        End If
    End Function

    ''' <summary>
    ''' Returns the unsigned angle at a, in radians from 0 to π. Example: a=(0,0), b=(1,0), c=(0,1)
    ''' gives dp 0, so Acos(0) = π/2.
    ''' </summary>
    Public Shared Function AngleBetween(ByVal a As PointM, ByVal b As PointM, ByVal c As PointM) As Double
        ' Angle between AB and AC - If either vector is zero, consider angle to be zero.
        If b.EqualXY(c) Then Return 0

        Dim abx As Double = b.X - a.X
        Dim aby As Double = b.Y - a.Y
        Dim acx As Double = c.X - a.X
        Dim acy As Double = c.Y - a.Y

        Dim dp As Double = abx * acx + aby * acy                'DotProduct
        Dim abMag As Double = (abx * abx + aby * aby) ^ 0.5     'LeftVectorAbsValue
        Dim acMag As Double = (acx * acx + acy * acy) ^ 0.5     'RightVectorAbsValue
        If abMag = 0.0 OrElse acMag = 0.0 Then Return 0
        Dim angle As Double = Math.Acos(Math.Min(Math.Max(dp / (abMag * acMag), -1), 1))   'Angle
        If angle < 0.0 Then angle += Math.PI
        Return angle
    End Function
    ''' <summary>
    ''' b and c count as equal within an absolute 1e-15 on each axis.
    ''' </summary>
    Public Shared Function AngleBetween(ByVal a As Point2Double, ByVal b As Point2Double, ByVal c As Point2Double) As Double
        ' Angle between AB and AC - If either vector is zero, consider angle to be zero.
        If Math.Abs(b.X - c.X) < 0.000000000000001 AndAlso Math.Abs(b.Y - c.Y) < 0.000000000000001 Then Return 0

        Dim abx As Double = b.X - a.X
        Dim aby As Double = b.Y - a.Y
        Dim acx As Double = c.X - a.X
        Dim acy As Double = c.Y - a.Y

        Dim dp As Double = abx * acx + aby * acy                'DotProduct
        Dim abMag As Double = (abx * abx + aby * aby) ^ 0.5     'LeftVectorAbsValue
        Dim acMag As Double = (acx * acx + acy * acy) ^ 0.5     'RightVectorAbsValue
        If abMag = 0.0 OrElse acMag = 0.0 Then Return 0
        ' The clamp to [-1, 1] stops rounding, such as 1.0000000000000002 for collinear vectors,
        ' from making Acos return NaN.
        Dim angle As Double = Math.Acos(Math.Min(Math.Max(dp / (abMag * acMag), -1), 1))   'Angle
        If angle < 0.0 Then angle += Math.PI
        Return angle
    End Function

    ''' <summary>2D Z-value of Dot-Product</summary>
    Public Shared Function DotProduct(ByVal a As PointM, ByVal b As PointM, ByVal c As PointM) As Double
        Dim abx As Double = b.X - a.X
        Dim aby As Double = b.Y - a.Y
        Dim acx As Double = c.X - a.X
        Dim acy As Double = c.Y - a.Y
        ' The value is positive when the angle at a is under 90 degrees, zero at 90 and negative
        ' beyond.
        Return abx * acx + aby * acy                'DotProduct
    End Function

    ''' <summary>2D Z-value of Cross-Product</summary>
    Public Shared Function CrossProduct(ByVal a As PointM, _
                                        ByVal b As PointM, ByVal c As PointM) As Double
        Dim abx As Double = b.X - a.X
        Dim aby As Double = b.Y - a.Y
        Dim acx As Double = c.X - a.X
        Dim acy As Double = c.Y - a.Y
        ' Example: a=(0,0), b=(1,0), c=(0,1) gives 1*1 - 0*0 = 1. The value is positive when c
        ' lies counterclockwise of AB, negative clockwise and zero when collinear. Its magnitude
        ' is twice the triangle area.
        Return abx * acy - aby * acx                'BinaryCrossProduct
    End Function
    ''' <summary>2D Z-value of Cross-Product</summary>
    Public Shared Function CrossProduct(ByVal a As Point2Double, _
                                        ByVal b As Point2Double, ByVal c As Point2Double) As Double
        Dim abx As Double = b.X - a.X
        Dim aby As Double = b.Y - a.Y
        Dim acx As Double = c.X - a.X
        Dim acy As Double = c.Y - a.Y
        Return abx * acy - aby * acx                'BinaryCrossProduct
    End Function
End Class
End Namespace
