Public MustInherit Class utilMath
#Region "Constants"
    Public Const OneLessEpsilon As Single = 0.9999999!
#End Region

#Region "Minimum and Maximum of numbers"
    ''' <summary>
    ''' Return the minimum value of two numbers
    ''' </summary>
    ''' <param name="v0">The first value</param>
    ''' <param name="v1">The second value</param>
    ''' <param name="AllowMaxMinValues">If True, Double.MinValue/MaxValue are allowed</param>
    ''' <returns>The minimum</returns>
    Public Overloads Shared Function GetMinValue(v0 As Double,
                                                 v1 As Double,
                                                 AllowMaxMinValues As Boolean) As Double
        If Not AllowMaxMinValues Then
            ' When sentinels are not allowed, Double.MaxValue and MinValue are treated as missing
            ' values, just like NaN. For example, GetMinValue(Double.MaxValue, 5, False) returns
            ' 5.
            If (v0 = Double.MaxValue) OrElse (v0 = Double.MinValue) Then v0 = Double.NaN
            If (v1 = Double.MaxValue) OrElse (v1 = Double.MinValue) Then v1 = Double.NaN
        End If
        ' NaN on one side returns the other value unchanged. If both sides are NaN, the result is
        ' NaN.
        If Double.IsNaN(v0) Then Return v1
        If Double.IsNaN(v1) Then Return v0
        If v0 < v1 Then Return v0
        Return v1
    End Function

    ''' <summary>
    ''' Return the maximum value of two numbers
    ''' </summary>
    ''' <param name="v0">The first value</param>
    ''' <param name="v1">The second value</param>
    ''' <param name="AllowMaxMinValues">If True, Double.MinValue/MaxValue are allowed</param>
    ''' <returns>The maximum</returns>
    Public Overloads Shared Function GetMaxValue(v0 As Double,
                                                 v1 As Double,
                                                 AllowMaxMinValues As Boolean) As Double
        If Not AllowMaxMinValues Then
            ' The same sentinel rule as GetMinValue applies: with AllowMaxMinValues False,
            ' GetMaxValue(Double.MinValue, 5, False) returns 5.
            If (v0 = Double.MaxValue) OrElse (v0 = Double.MinValue) Then v0 = Double.NaN
            If (v1 = Double.MaxValue) OrElse (v1 = Double.MinValue) Then v1 = Double.NaN
        End If
        If Double.IsNaN(v0) Then Return v1
        If Double.IsNaN(v1) Then Return v0
        If v0 > v1 Then Return v0
        Return v1
    End Function

    ''' <summary>
    ''' Clip the parametrically defined segment of a anumber line 
    ''' within the range.
    ''' </summary>
    ''' <param name="v0">Parametric starting coordinate (can be larger than v1)</param>
    ''' <param name="v1">Parametric finishing coordinate</param>
    ''' <param name="rangeHi">The higher end of the range for clipping</param>
    ''' <param name="rangeLo">The lower end of the range for clipping</param>
    ''' <param name="t0">Output parameter for the parametric starting coordinate, on [0,1]</param>
    ''' <param name="t1">Output parameter for the parametric finishing coordinate, on [0,1]</param>
    ''' <returns>True iff there is a segment within the range, false otherwise</returns>
    ''' <remarks></remarks>
    Public Shared Function ParametricFractions(v0 As Double, v1 As Double,
                                               rangeHi As Double, rangeLo As Double,
                                               ByRef t0 As Double, ByRef t1 As Double) As Boolean
        Dim bPositive As Boolean
        Dim parHi As Double
        Dim parLo As Double
        ' The fractions are always measured from v0 toward v1, so a reversed segment is sorted
        ' here and its fractions are taken from the high end.
        If v0 <= v1 Then
            parLo = v0
            parHi = v1
            bPositive = True
        Else
            parLo = v1
            parHi = v0
            bPositive = False
        End If
        ' On a False return, t0 and t1 are left unchanged. Note that the argument order is rangeHi
        ' before rangeLo.
        If parHi < rangeLo OrElse parLo > rangeHi Then Return False 'no intersection
        If parLo >= rangeLo AndAlso parHi <= rangeHi Then 'wholly within the interval
            t0 = 0.0 : t1 = 1.0 : Return True
        End If
        ' diff is never zero here: a zero-length segment either returned False above or lay wholly
        ' within the range.
        Dim diff As Double = parHi - parLo
        If bPositive Then
            ' For example, v0=0, v1=10 with range [2,8] gives t0=0.2 and t1=0.8.
            t0 = If(rangeLo <= parLo, 0.0, (rangeLo - parLo) / diff)
            t1 = If(rangeHi >= parHi, 1.0, (rangeHi - parLo) / diff)
        Else
            ' The reversed case gives the same values: v0=10, v1=0 with range [2,8] gives
            ' t0=(10-8)/10=0.2 and t1=(10-2)/10=0.8.
            t0 = If(rangeHi >= parHi, 0.0, (parHi - rangeHi) / diff)
            t1 = If(rangeLo <= parLo, 1.0, (parHi - rangeLo) / diff)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns the maximum value of three Double values
    ''' </summary>
    ''' <param name="d1">Value of sort</param>
    ''' <param name="d2">Value of sort</param>
    ''' <param name="d3">Value of sort</param>
    ''' <returns>The value of the three that is greatest</returns>
    Public Shared Function Max3(d1 As Double, d2 As Double, d3 As Double) As Double
        If d1 > d2 Then 'd1, d3 or d2, d3
            If d1 > d3 Then Return d1
            Return d3
        End If
        If d2 > d3 Then Return d2
        Return d3
    End Function
    Public Shared Function Max3(d1 As Single, d2 As Single, d3 As Single) As Single
        If d1 > d2 Then 'd1, d3 or d2, d3
            If d1 > d3 Then Return d1
            Return d3
        End If
        If d2 > d3 Then Return d2
        Return d3
    End Function

    ''' <summary>
    ''' Returns the minimum value of three Double values
    ''' </summary>
    ''' <param name="d1">Value of sort</param>
    ''' <param name="d2">Value of sort</param>
    ''' <param name="d3">Value of sort</param>
    ''' <returns>The value of the three that is least</returns>
    Public Shared Function Min3(d1 As Double, d2 As Double, d3 As Double) As Double
        If d1 < d2 Then 'd1, d3 or d2, d3
            If d1 < d3 Then Return d1
            Return d3
        End If
        If d2 < d3 Then Return d2
        Return d3
    End Function
    Public Shared Function Min3(d1 As Single, d2 As Single, d3 As Single) As Single
        If d1 < d2 Then 'd1, d3 or d2, d3
            If d1 < d3 Then Return d1
            Return d3
        End If
        If d2 < d3 Then Return d2
        Return d3
    End Function

    ''' <summary>
    ''' Returns the "middle" value of three Double values
    ''' </summary>
    ''' <param name="d1">Value of sort</param>
    ''' <param name="d2">Value of sort</param>
    ''' <param name="d3">Value of sort</param>
    ''' <returns>The value of the three that lies between the other two</returns>
    Public Shared Function Mid3(d1 As Double, d2 As Double, d3 As Double) As Double
        ' The pairwise checks cover every ordering, so (3,1,2) reaches the fourth test and returns
        ' 2.
        If d1 <= d2 AndAlso d2 <= d3 Then Return d2
        If d1 <= d3 AndAlso d3 <= d2 Then Return d3
        If d2 <= d1 AndAlso d1 <= d3 Then Return d1
        If d2 <= d3 AndAlso d3 <= d1 Then Return d3
        If d3 <= d1 AndAlso d1 <= d2 Then Return d1
        Return d2
    End Function
    Public Shared Function Mid3(d1 As Single, d2 As Single, d3 As Single) As Single
        If d1 <= d2 AndAlso d2 <= d3 Then Return d2
        If d1 <= d3 AndAlso d3 <= d2 Then Return d3
        If d2 <= d1 AndAlso d1 <= d3 Then Return d1
        If d2 <= d3 AndAlso d3 <= d1 Then Return d3
        If d3 <= d1 AndAlso d1 <= d2 Then Return d1
        Return d2
    End Function

    ''' <summary>
    ''' Is the value within a given range?
    ''' </summary>
    ''' <param name="value">The value in question</param>
    ''' <param name="min">The minimum of the interval, inclusive</param>
    ''' <param name="max">The maximum of the interval, inclusive</param>
    ''' <returns>True iff the value lies within the range</returns>
    Public Overloads Shared Function IsInRange(value As Integer,
                                               min As Integer, max As Integer) As Boolean
        ' Both ends are inclusive. When min > max, the result is always False.
        If value >= min AndAlso value <= max Then Return True
        Return False
    End Function
    Public Overloads Shared Function IsInRange(value As Double,
                                               min As Double, max As Double) As Boolean
        If value >= min AndAlso value <= max Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Returns True iff the range defined by min and max is everywhere
    ''' contained in the range defined by container min and container max.
    ''' </summary>
    ''' <param name="min">Minimum of the range to test for containment</param>
    ''' <param name="max">Maximum of the range to test for containment</param>
    ''' <param name="containerMin">Minimum of the comtainer</param>
    ''' <param name="containerMax">Maximum of the container</param>
    ''' <returns>True iff the test range is contained in the container</returns>
    Public Shared Function RangeContains(min As Single, max As Single, containerMin As Single, containerMax As Single) As Boolean
        ' Shared endpoints still count as contained.
        If containerMin <= min AndAlso containerMax >= max Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Returns True iff the two ranges intersect.
    ''' </summary>
    ''' <param name="amin">Minimum of range A</param>
    ''' <param name="amax">Maximum of range A</param>
    ''' <param name="bmin">Minimum of range B</param>
    ''' <param name="bmax">Maximum of range B</param>
    ''' <returns>True iff the ranges overlap</returns>
    Public Shared Function RangeOverlaps(amin As Single, amax As Single, bmin As Single, bmax As Single) As Boolean
        ' Ranges that only touch count as overlapping: [0,1] and [1,2] return True.
        If amax < bmin OrElse amin > bmax Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Returns value if it is on the interval min to max, or else
    ''' min or max, whichever is closer value
    ''' </summary>
    ''' <param name="value">The original value to test</param>
    ''' <param name="min">Minimum of the interval in which to put the value</param>
    ''' <param name="max">Maximum of the interval in which to put the value</param>
    ''' <returns>Either min, max or value, depending on where the value was with
    ''' respect to the interval.</returns>
    ''' <remarks>If value is NaN then the remark could be NaN</remarks>
    Public Overloads Shared Function GetInRange(value As Double,
                                                min As Double, max As Double) As Double
        If value > max Then Return max
        If value < min Then Return min
        Return value
    End Function
    Public Overloads Shared Function GetInRange(value As Single,
                                                min As Single, max As Single) As Single
        If value > max Then Return max
        If value < min Then Return min
        Return value
    End Function
    Public Overloads Shared Function GetInRange(value As Integer,
                                                min As Integer, max As Integer) As Integer
        If value > max Then Return max
        If value < min Then Return min
        Return value
    End Function
#End Region

#Region "Simple exchanges"
    Public Shared Sub SwapI(ByRef n1 As Integer, ByRef n2 As Integer)
        Dim temp As Integer = n1
        n1 = n2
        n2 = temp
    End Sub
    Public Shared Sub SwapD(ByRef n1 As Double, ByRef n2 As Double)
        Dim temp As Double = n1
        n1 = n2
        n2 = temp
    End Sub
#End Region

#Region "Conversions"
    Public Shared Function Double2String(value As Double) As String
        ' NaN maps to "" here, and String2Double maps "" back to NaN, so a missing value survives
        ' the round trip. Both directions use the current culture.
        If Double.IsNaN(value) Then Return ""
        Return value.ToString
    End Function
    Public Shared Function String2Double(value As String) As Double
        Dim d As Double
        If Double.TryParse(value, d) Then Return d
        Return Double.NaN
    End Function
    Public Shared Function String2Integer(value As String) As Integer
        Dim i As Integer
        If Integer.TryParse(value, i) Then Return i
        ' A failed parse returns 0, which cannot be told apart from a genuine "0".
        Return 0
    End Function
#End Region

#Region "Angles in radians on (-PI,PI"
    ''' <summary>
    ''' Add->subtract angles within range -PI to PI
    ''' </summary>
    ''' <param name="angle1">Initial angle</param>
    ''' <param name="angle2">Angle to add.</param>
    ''' <returns>The sum</returns>
    ''' <remarks>Returns angle1 + angle2, reduced to the interval (-PI,PI)</remarks>
    Public Shared Function AddAngles(angle1 As Double, angle2 As Double) As Double
        ' IEEERemainder rounds the quotient to the nearest integer, folding the sum toward zero:
        ' 3*PI/2 becomes -PI/2.
        Return Math.IEEERemainder(angle1 + angle2, 2 * Math.PI)
    End Function


#End Region

#Region "Byte order"
    ''' <summary>
    ''' Reads a Double from eight bytes stored in reversed byte order
    ''' </summary>
    ''' <param name="bytes">The source bytes</param>
    ''' <param name="startindex">The index of the first of the eight bytes</param>
    ''' <returns>The Double</returns>
    Public Shared Function BitConverterSwapBytesToDouble(bytes() As Byte, startindex As Integer) As Double
        ' The bytes are reversed relative to BitConverter's machine order, so on little-endian
        ' hardware this reads big-endian data. At least eight bytes must remain from startindex or
        ' an exception is thrown.
        Dim reversed(7) As Byte
        For i As Integer = 0 To 7
            reversed(7 - i) = bytes(i + startindex)
        Next
        Return BitConverter.ToDouble(reversed, 0)
    End Function

    ''' <summary>
    ''' Reads an Integer from four bytes stored in reversed byte order
    ''' </summary>
    ''' <param name="Bytes">The source bytes</param>
    ''' <param name="startIndex">The index of the first of the four bytes</param>
    ''' <returns>The Integer</returns>
    Public Shared Function BitConverterSwapBytesToInteger(Bytes() As Byte, startIndex As Integer) As Integer
        Dim reversed(3) As Byte
        ' For example, the bytes 00 00 00 01 read as 1 on little-endian hardware. Four bytes must
        ' remain from startIndex.
        reversed(0) = Bytes(startIndex + 3)
        reversed(1) = Bytes(startIndex + 2)
        reversed(2) = Bytes(startIndex + 1)
        reversed(3) = Bytes(startIndex)
        Return BitConverter.ToInt32(reversed, 0)
    End Function

    ''' <summary>
    ''' Returns the bytes of a Double in reversed byte order
    ''' </summary>
    Public Shared Function BitConverterSwapBytesGetBytes(value As Double) As Byte()
        Dim bytes() As Byte = BitConverter.GetBytes(value)
        Dim temp As Byte
        ' Four swaps of mirrored pairs reverse all eight bytes; looping to 7 would swap every pair
        ' twice and undo the reversal.
        For i As Integer = 0 To 3
            temp = bytes(i)
            bytes(i) = bytes(7 - i)
            bytes(7 - i) = temp
        Next
        Return bytes
    End Function

    ''' <summary>
    ''' Returns the bytes of an Integer in reversed byte order
    ''' </summary>
    Public Shared Function BitConverterSwapBytesGetBytes(value As Integer) As Byte()
        Dim bytes() As Byte = BitConverter.GetBytes(value)
        Dim temp As Byte
        ' Two swaps reverse four bytes.
        For i As Integer = 0 To 1
            temp = bytes(i)
            bytes(i) = bytes(3 - i)
            bytes(3 - i) = temp
        Next
        Return bytes
    End Function

    ''' <summary>
    ''' Copies bytes into a buffer and advances the buffer index
    ''' </summary>
    Public Shared Sub AddBytes(ByRef bufferIndex As Integer, bufferBytes() As Byte, bytesToAdd() As Byte)
        ' The caller must size the buffer: CopyTo throws if the bytes do not fit, and in that case
        ' bufferIndex is not advanced.
        bytesToAdd.CopyTo(bufferBytes, bufferIndex)
        bufferIndex += bytesToAdd.Count()
    End Sub
    Public Shared Sub AddBytes(ByRef bufferIndex As Integer, bufferBytes() As Byte, byteToAdd As Byte)
        bufferBytes(bufferIndex) = byteToAdd
        bufferIndex += 1
    End Sub
#End Region

End Class
