Public MustInherit Class utilVector
    Public Overloads Shared Function MaximumExtent(extent As Extent,
                                         feature As Feature) As Extent
        Return MaximumExtent(extent, feature, False)
    End Function

    ''' <summary>
    ''' The extent that contains the original extent (input and output)
    ''' and the extent of structure (input only)
    ''' </summary>
    ''' <param name="extent">Original extent, the basis for the calculations</param>
    ''' <param name="feature">The feature to compared to the original extent</param>
    ''' <returns>New extent that contains that union of the original
    ''' and feature extents.</returns>
    ''' <remarks>If the feature is Nothing, the original extent is returned;
    ''' if the extent is Nothing, a new extent of the feature is returned.</remarks>
    Public Overloads Shared Function MaximumExtent(extent As Extent,
                                                   feature As Feature,
                                                   AllowMaxMinValues As Boolean) As Extent
        ' When both inputs are Nothing, the result is Nothing.
        If feature Is Nothing Then Return extent
        If extent Is Nothing Then Return New Extent(feature)
        ' When the extent already holds the feature, the same instance is returned, not a copy.
        If extent.Contains(feature) Then Return extent
        ' The Extent constructor takes each maximum before its minimum. The default overload
        ' passes False, so sentinel bounds are ignored when merging.
        Dim x0 As Double = utilMath.GetMaxValue(extent.MaxX, feature.MaxX, AllowMaxMinValues)
        Dim x1 As Double = utilMath.GetMinValue(extent.MinX, feature.MinX, AllowMaxMinValues)
        Dim y0 As Double = utilMath.GetMaxValue(extent.MaxY, feature.MaxY, AllowMaxMinValues)
        Dim y1 As Double = utilMath.GetMinValue(extent.MinY, feature.MinY, AllowMaxMinValues)
        Dim z0 As Double = utilMath.GetMaxValue(extent.MaxZ, feature.MaxZ, AllowMaxMinValues)
        Dim z1 As Double = utilMath.GetMinValue(extent.MinZ, feature.MinZ, AllowMaxMinValues)
        Dim m0 As Double = utilMath.GetMaxValue(extent.MaxM, feature.MaxM, AllowMaxMinValues)
        Dim m1 As Double = utilMath.GetMinValue(extent.MinM, feature.MinM, AllowMaxMinValues)
        Return New Extent(x0, x1, y0, y1, z0, z1, m0, m1)
    End Function

    Public Overloads Shared Function MaximumExtent(extentA As Extent,
                                                   extentB As Extent,
                                                   AllowMaxMinValues As Boolean) As Extent
        If extentA Is Nothing Then Return extentB
        If extentB Is Nothing Then Return extentA
        ' Only A containing B short-circuits. If B contains A, a new extent equal to B's bounds is
        ' built.
        If extentA.Contains(extentB) Then Return extentA
        Dim x0 As Double = utilMath.GetMaxValue(extentA.MaxX, extentB.MaxX, AllowMaxMinValues)
        Dim x1 As Double = utilMath.GetMinValue(extentA.MinX, extentB.MinX, AllowMaxMinValues)
        Dim y0 As Double = utilMath.GetMaxValue(extentA.MaxY, extentB.MaxY, AllowMaxMinValues)
        Dim y1 As Double = utilMath.GetMinValue(extentA.MinY, extentB.MinY, AllowMaxMinValues)
        Dim z0 As Double = utilMath.GetMaxValue(extentA.MaxZ, extentB.MaxZ, AllowMaxMinValues)
        Dim z1 As Double = utilMath.GetMinValue(extentA.MinZ, extentB.MinZ, AllowMaxMinValues)
        Dim m0 As Double = utilMath.GetMaxValue(extentA.MaxM, extentB.MaxM, AllowMaxMinValues)
        Dim m1 As Double = utilMath.GetMinValue(extentA.MinM, extentB.MinM, AllowMaxMinValues)
        Return New Extent(x0, x1, y0, y1, z0, z1, m0, m1)
    End Function

End Class
