Imports RasMapperLib.Utility

Namespace Render
''' <summary>
''' Provides the capability to compute stream power from results that contain velocity, shear stress, and depth.
''' </summary>
Public Class StreamPowerRenderer
    Inherits Renderer
    ''' <summary>
    ''' Static method for computing stream power.
    ''' </summary>
    ''' <param name="res">Specifies the results package that contains at least a velocity, shear stress, and depth variable.</param>
    ''' <param name="profile">Specifies the profile for which stream power should be computed.</param>
    ''' <param name="mps">Specifies the geometry points for which stream power should be computed.</param>
    ''' <param name="terrain">Specifies terrain data for the points.</param>
    ''' <param name="outStreamPower">The resulting stream power values will be placed in this array.</param>
    ''' <param name="cache">An optional cache for HDF input/output.</param>
    Public Shared Sub Compute(res As RASResults, profile As Integer, mps As RASGeometryMapPoints, terrain() As Single,
                              ByRef outStreamPower() As Single, Optional cache As H5Assist.Caching.CacheCollection = Nothing)
        Dim sr As New StreamPowerRenderer(res, cache)
        sr.Compute(profile, mps, terrain, outStreamPower)
    End Sub

    Private _velR As VelocityRenderer
    Private _shearR As ShearRenderer
    ' Constructor
    Public Sub New(res As RASResults, Optional cache As H5Assist.Caching.CacheCollection = Nothing)
        MyBase.New(res, cache, True, False)
        _velR = New VelocityRenderer(res, cache)
        _shearR = New ShearRenderer(res, cache)
    End Sub
    ' Method to perform an actual stream power computation
    Public Sub Compute(profile As Integer, mps As RASGeometryMapPoints, terrain() As Single, ByRef outStreamPower() As Single)

        ' Every point is first set to -9999, the no-data value. Points skipped below keep it.
        Math.ArraySetAll(outStreamPower, -9999.0F, mps.InputCount)
        Dim vel() As Single = Nothing, shear() As Single = Nothing
        _velR.Compute(profile, mps, terrain, Nothing, Nothing, vel, Nothing)
        _shearR.Compute(profile, mps, terrain, shear)
        ' A lambda cannot use the ByRef parameter, so the loop writes through this local copy of
        ' the same array.
        Dim outValues = outStreamPower
        ' The loop is bounded by the velocity array's length, and the shear array is read at the
        ' same indices.
        Dim n = vel.Count
        Parallel.SmartFor(n,
        Sub(start, finish)
            For i = start To finish
                ' A product is written only where both inputs have data. For example, velocity 2.0
                ' and shear 1.5 give 3.0.
                If Not vel(i) = -9999.0F AndAlso Not shear(i) = -9999.0F Then
                    outValues(i) = vel(i) * shear(i)
                End If
            Next
        End Sub, 4000)

    End Sub

End Class
End Namespace
