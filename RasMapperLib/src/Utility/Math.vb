Namespace Utility
''' <summary>
''' Holds only shared members and cannot be instantiated, so callers write Math.Name; inside it the
''' framework class must be written System.Math.
''' </summary>
Public MustInherit Class Math

    Public Const OneLessEpsilon As Single = 0.9999999F

    Public Shared Function ProgressMod(count As Integer) As Integer
        ' Division is floating point and CInt rounds half to even: count 250 gives 2.5 and returns
        ' 2, count 350 returns 4, and any count below 150 returns 1, so the result is never below
        ' 1.
        Return CInt(System.Math.Max(1, count / 100))
    End Function

    Public Shared Function GetMinValue(v0 As Double, v1 As Double, AllowMaxMinValues As Boolean) As Double
        ' When extremes are not allowed, Double.MaxValue and Double.MinValue are treated like NaN,
        ' that is as no value. Double.MinValue is the most negative double, not the smallest
        ' positive one.
        If Not AllowMaxMinValues Then
            If v0 = Double.MaxValue OrElse v0 = Double.MinValue Then v0 = Double.NaN
            If v1 = Double.MaxValue OrElse v1 = Double.MinValue Then v1 = Double.NaN
        End If
        ' NaN means missing: the other value is returned unchanged, so two missing inputs give
        ' NaN.
        If Double.IsNaN(v0) Then Return v1
        If Double.IsNaN(v1) Then Return v0
        Return System.Math.Min(v0, v1)
    End Function

    Public Shared Function GetMaxValue(v0 As Double, v1 As Double, AllowMaxMinValues As Boolean) As Double
        ' Same rules as GetMinValue: extremes become NaN when not allowed, and NaN yields the
        ' other value.
        If Not AllowMaxMinValues Then
            If v0 = Double.MaxValue OrElse v0 = Double.MinValue Then v0 = Double.NaN
            If v1 = Double.MaxValue OrElse v1 = Double.MinValue Then v1 = Double.NaN
        End If
        If Double.IsNaN(v0) Then Return v1
        If Double.IsNaN(v1) Then Return v0

        Return System.Math.Max(v0, v1)
    End Function

    ''' <summary>
    ''' Finds the fractions t0 &lt;= t1 along the segment from v0 (t = 0) to v1 (t = 1) where the
    ''' interpolated value lies in the range. Note rangeHi comes before rangeLo. Returns False
    ''' without touching t0 and t1 when the segment misses the range.
    ''' </summary>
    Public Shared Function ParametricFractions(
          v0 As Double, v1 As Double,
          rangeHi As Double, rangeLo As Double,
          ByRef t0 As Double, ByRef t1 As Double) As Boolean

        Dim vLo As Double, vHi As Double, zup As Boolean
        If v0 <= v1 Then
            vLo = v0
            vHi = v1
            zup = True
        Else
            vLo = v1
            vHi = v0
            zup = False
        End If
        ' Touching ends count as overlap, so a segment that only meets the range at one end
        ' returns True with t0 = t1.
        If vHi < rangeLo OrElse vLo > rangeHi Then
            Return False
        End If
        ' A flat segment (v0 = v1) always returns here or above, so extent below is never zero.
        If vLo >= rangeLo AndAlso vHi <= rangeHi Then
            t0 = 0
            t1 = 1
            Return True
        End If

        Dim extent As Double = vHi - vLo
        ' Rising example: v0 = 10, v1 = 20, range 12..15 gives t0 = 0.2 and t1 = 0.5.
        If zup Then
            ' Extent is positive
            If rangeLo <= vLo Then t0 = 0 Else t0 = (rangeLo - vLo) / extent
            If rangeHi >= vHi Then t1 = 1 Else t1 = (rangeHi - vLo) / extent
            Return True
        End If

        ' Falling segments measure from vHi because t = 0 is at v0 = vHi: v0 = 20, v1 = 10, range
        ' 12..15 gives t0 = 0.5 (value 15) and t1 = 0.8 (value 12).
        If rangeHi >= vHi Then t0 = 0 Else t0 = (vHi - rangeHi) / extent
        If rangeLo <= vLo Then t1 = 1 Else t1 = (vHi - rangeLo) / extent
        Return True

    End Function

    ''' <summary>
    ''' Find the maximum of three arguments
    ''' </summary>
    Public Shared Function Max3(d1 As Double, d2 As Double, d3 As Double) As Double
        If d1 > d2 Then
            If d1 > d3 Then
                Return d1
            Else
                Return d3
            End If
        ElseIf d2 > d3 Then
            Return d2
        End If
        Return d3
    End Function

    Public Shared Function Max3(d1 As Single, d2 As Single, d3 As Single) As Single
        If d1 > d2 Then
            If d1 > d3 Then
                Return d1
            Else
                Return d3
            End If
        ElseIf d2 > d3 Then
            Return d2
        End If
        Return d3
    End Function

    Public Shared Function Max3(d1 As Integer, d2 As Integer, d3 As Integer) As Integer
        If d1 > d2 Then
            If d1 > d3 Then
                Return d1
            Else
                Return d3
            End If
        ElseIf d2 > d3 Then
            Return d2
        End If
        Return d3
    End Function

    ''' <summary>
    ''' Ties go to the later index: (1, 1, 5) returns 1 and (1, 5, 1) returns 2, unlike MinIndex
    ''' where the first minimum wins.
    ''' </summary>
    Public Shared Function Min3Index(d0 As Double, d1 As Double, d2 As Double) As Integer
        If d0 < d1 Then
            If d0 < d2 Then Return 0
            Return 2
        ElseIf d1 < d2 Then
            Return 1
        Else
            Return 2
        End If
    End Function

    Public Shared Function MaxStringLength(vals As String()) As Integer
        Dim m As Integer = 0
        For Each s As String In vals
            ' Lengths are measured after trimming, so "  ab " counts as 2.
            Dim s1 As String = Trim(s)
            Dim L As Integer = s1.Length
            m = System.Math.Max(m, L)
        Next
        Return m
    End Function

    '''Returns the index of the minimum value in the array
    '''If there is more than one minimum the first one wins
    'Returns -1 if vals has no values
    '''If vals is null throws ArgumentNullException
    Public Shared Function MinIndex(ParamArray vals As Double()) As Integer
        If vals Is Nothing Then Throw New ArgumentNullException
        If vals.Count = 0 Then Return -1
        Dim min As Double = vals(0)
        Dim minIdx As Integer = 0
        For i As Integer = 1 To vals.Count - 1
            Dim v As Double = vals(i)
            If v < min Then
                min = v
                minIdx = i
            End If
        Next
        Return minIdx
    End Function

    Public Shared Function Min3(d1 As Double, d2 As Double, d3 As Double) As Double
        If d1 < d2 Then
            If d1 < d3 Then
                Return d1
            Else
                Return d3
            End If
        ElseIf d2 < d3 Then
            Return d2
        End If
        Return d3
    End Function

    Public Shared Function Min3(d1 As Single, d2 As Single, d3 As Single) As Single
        If d1 < d2 Then
            If d1 < d3 Then
                Return d1
            Else
                Return d3
            End If
        ElseIf d2 < d3 Then
            Return d2
        End If
        Return d3
    End Function

    Public Shared Function Min3(d1 As Integer, d2 As Integer, d3 As Integer) As Integer
        If d1 < d2 Then
            If d1 < d3 Then
                Return d1
            Else
                Return d3
            End If
        ElseIf d2 < d3 Then
            Return d2
        End If
        Return d3
    End Function

    ''' <summary>
    ''' Returns the median of the three. If any argument is NaN every test fails and d2 is returned.
    ''' </summary>
    Public Shared Function Mid3(d1 As Double, d2 As Double, d3 As Double) As Double
        If d1 <= d2 AndAlso
            d2 <= d3 Then Return d2
        If d1 <= d3 AndAlso
            d3 <= d2 Then Return d3
        If d2 <= d1 AndAlso
            d1 <= d3 Then Return d1
        If d2 <= d3 AndAlso
            d3 <= d1 Then Return d3
        If d3 <= d1 AndAlso
            d1 <= d2 Then Return d1
        Return d2
    End Function

    Public Shared Function Mid3(d1 As Single, d2 As Single, d3 As Single) As Single
        If d1 <= d2 AndAlso
            d2 <= d3 Then Return d2
        If d1 <= d3 AndAlso
            d3 <= d2 Then Return d3
        If d2 <= d1 AndAlso
            d1 <= d3 Then Return d1
        If d2 <= d3 AndAlso
            d3 <= d1 Then Return d3
        If d3 <= d1 AndAlso
            d1 <= d2 Then Return d1
        Return d2
    End Function

    ''' <summary>
    ''' In the Else branch d0 &gt;= d1, so min is chosen from d1 and d2 and max from d0 and d2.
    ''' </summary>
    Public Shared Sub MaxMin3(d0 As Integer, d1 As Integer, d2 As Integer, ByRef max As Integer, ByRef min As Integer)
        If d0 < d1 Then
            If d0 < d2 Then
                min = d0
            Else
                min = d2
            End If
            If d1 > d2 Then
                max = d1
            Else
                max = d2
            End If
        Else
            If d1 < d2 Then
                min = d1
            Else
                min = d2
            End If
            If d0 > d2 Then
                max = d0
            Else
                max = d2
            End If
        End If
    End Sub

    Public Shared Sub MaxMin3(d0 As Single, d1 As Single, d2 As Single, ByRef max As Single, ByRef min As Single)
        If d0 < d1 Then
            If d0 < d2 Then
                min = d0
            Else
                min = d2
            End If
            If d1 > d2 Then
                max = d1
            Else
                max = d2
            End If
        Else
            If d1 < d2 Then
                min = d1
            Else
                min = d2
            End If
            If d0 > d2 Then
                max = d0
            Else
                max = d2
            End If
        End If
    End Sub

    Public Shared Sub MaxMin3(d0 As Double, d1 As Double, d2 As Double, ByRef max As Double, ByRef min As Double)
        If d0 < d1 Then
            If d0 < d2 Then
                min = d0
            Else
                min = d2
            End If
            If d1 > d2 Then
                max = d1
            Else
                max = d2
            End If
        Else
            If d1 < d2 Then
                min = d1
            Else
                min = d2
            End If
            If d0 > d2 Then
                max = d0
            Else
                max = d2
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sorts the three values ascending in place. Each branch names the current order and applies
    ''' the swaps that turn it into ascending order.
    ''' </summary>
    Public Shared Sub Sort3(ByRef a As Double, ByRef b As Double, ByRef c As Double)
        If a <= b AndAlso b <= c Then Return
        If a <= c AndAlso c <= b Then
            SwapD(b, c)
        ElseIf b <= a AndAlso a <= c Then
            SwapD(a, b)
        ElseIf b <= c AndAlso c <= a Then
            SwapD(a, b)
            SwapD(b, c)
        ElseIf c <= a AndAlso a <= b Then
            SwapD(a, b)
            SwapD(a, c)
        Else
            SwapD(a, c)
        End If
    End Sub

    Public Shared Function IsInRange(value As Integer, min As Integer, max As Integer) As Boolean
        If value >= min AndAlso value <= max Then Return True
        Return False
    End Function

    Public Shared Function IsInRange(value As Double, min As Double, max As Double) As Boolean
        If value >= min AndAlso value <= max Then Return True
        Return False
    End Function

    'Returns true if range is contained in or equal to container range
    Public Shared Function RangeContains(min As Single, max As Single, containerMin As Single, containerMax As Single) As Boolean
        If containerMin <= min AndAlso containerMax >= max Then Return True
        Return False
    End Function

    'Returns true if any part of the ranges overlap
    Public Shared Function RangeOverlaps(amin As Single, amax As Single, bmin As Single, bmax As Single) As Boolean
        ' Touching endpoints count as overlapping: [0, 1] and [1, 2] overlap.
        If amax < bmin OrElse amin > bmax Then Return False
        Return True
    End Function

    Public Shared Function GetInRange(value As Double, min As Double, max As Double) As Double
        If value > max Then Return max
        If value < min Then Return min
        Return value
    End Function
    Public Shared Function GetInRange(value As Single, min As Single, max As Single) As Single
        If value > max Then Return max
        If value < min Then Return min
        Return value
    End Function
    Public Shared Function GetInRange(value As Integer, min As Integer, max As Integer) As Integer
        If value > max Then Return max
        If value < min Then Return min
        Return value
    End Function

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

    ''' <summary>
    ''' The practice in reading Datasets since 2011 is to leave blank
    ''' values as NaN. There is a need to write XS cross-sections
    ''' in river reach geometry that leave blank values a blank, not
    ''' a very large number (currently 32 characters are allowed
    ''' before running into other data). This provides the means
    ''' to do the conversion consistently.
    ''' </summary>
    Public Shared Function Double2String(value As Double) As String
        If Double.IsNaN(value) Then Return ""
        Return value.ToString
    End Function

    ''' <summary>
    ''' The practice in writing Datasets since 2011 is to leave blank
    ''' values as NaN. Interpret any number that can't be parsed
    ''' as a Double value as NaN
    ''' </summary>
    Public Shared Function String2Double(value As String) As Double
        Dim rv As Double
        ' TryParse uses the current culture, so decimal separators follow the machine settings;
        ' empty or unparseable text becomes NaN.
        If Double.TryParse(value, rv) Then Return rv
        Return Double.NaN
    End Function

    Public Shared Function String2Integer(value As String) As Integer
        Dim rv As Integer
        ' Failure returns 0, so an unparseable string cannot be told apart from "0".
        If Integer.TryParse(value, rv) Then Return rv
        Return 0
    End Function

    Public Shared Function AddAngles(angle1 As Double, angle2 As Double) As Double
        ' IEEERemainder maps the sum into [-π, π] rather than [0, 2π): 3 + 4 = 7 radians returns 7
        ' − 2π ≈ 0.717, and 2 + 2 returns 4 − 2π ≈ −2.283.
        Return System.Math.IEEERemainder(angle1 + angle2, 2 * System.Math.PI)
    End Function

    ''' <summary>
    ''' Gauss–Legendre nodes for 1 to 5 points mapped to [0, 1], symmetric about 0.5. Pair with
    ''' GaussianQuadratureWeight for the same n; the weights for each n sum to 1, so the integral of
    ''' f over [a, b] is about (b − a) times the sum of weight(i) × f(a + point(i) × (b − a)).
    ''' </summary>
    Public Shared Function GaussianQuadraturePoint(n1to5 As Integer, index As Integer) As Double
        Select Case n1to5
            Case 1
                Select Case index
                    Case 0 : Return 0.5
                End Select
            Case 2
                Select Case index
                    Case 0 : Return 0.2113248654
                    Case 1 : Return 0.7886751346
                End Select
            Case 3
                Select Case index
                    Case 0 : Return 0.1127016654
                    Case 1 : Return 0.5
                    Case 2 : Return 0.8872983346
                End Select
            Case 4
                Select Case index
                    Case 0 : Return 0.0694318442
                    Case 1 : Return 0.3300094783
                    Case 2 : Return 0.6699905218
                    Case 3 : Return 0.9305681558
                End Select
            Case 5
                Select Case index
                    Case 0 : Return 0.0469100771
                    Case 1 : Return 0.230765345
                    Case 2 : Return 0.5
                    Case 3 : Return 0.7692346551
                    Case 4 : Return 0.953089923
                End Select
        End Select
        ' Any n outside 1..5 or index outside 0..n−1 reaches this throw.
        Throw New System.Exception("GaussianQuadraturePoint error n1to5 or index parameter not handled")
    End Function

    Public Shared Function GaussianQuadratureWeight(n1to5 As Integer, index As Integer) As Double
        Select Case n1to5
            Case 1
                Select Case index
                    Case 0 : Return 1
                End Select
            Case 2
                ' Both two-point weights are 0.5, so the index is not examined for n = 2.
                Return 0.5
            Case 3
                Select Case index
                    Case 0 : Return 0.2777777778
                    Case 1 : Return 0.4444444445
                    Case 2 : Return 0.2777777778
                End Select
            Case 4
                Select Case index
                    Case 0 : Return 0.1739274226
                    Case 1 : Return 0.3260725774
                    Case 2 : Return 0.3260725774
                    Case 3 : Return 0.1739274226
                End Select
            Case 5
                Select Case index
                    Case 0 : Return 0.1184634425
                    Case 1 : Return 0.2393143353
                    Case 2 : Return 0.2844444444
                    Case 3 : Return 0.2393143353
                    Case 4 : Return 0.1184634425
                End Select
        End Select
        Throw New System.Exception("GaussianQuadratureWeight error n1to5 or index parameter not handled")
    End Function

    ''' <summary>
    ''' Solves the system of equations A.X = B for X
    ''' where A is a 2x2 matrix and X and B are 2x1 vectors
    ''' </summary>
    Public Shared Sub Solve2x2(a00 As Double, a01 As Double, a10 As Double, a11 As Double,
                               b0 As Double, b1 As Double,
                               ByRef x0 As Double, ByRef x1 As Double)
        'Results are not finite when determinant is 0
        Dim D As Double = a00 * a11 - a01 * a10
        ' Cramer's rule: A = [[2, 1], [1, 3]], B = (3, 5) gives D = 5, x0 = 0.8, x1 = 1.4.
        x0 = (b0 * a11 - a01 * b1) / D
        x1 = (a00 * b1 - b0 * a10) / D
    End Sub

    'These converters assume two's complement integers and intel-style byte ordering
    Public Shared Function BitConverterSwapBytesToDouble(bytes As Byte(), startindex As Integer) As Double
        ' Reads 8 bytes from startindex in reverse order, so bytes must reach index startindex +
        ' 7; the source array is not modified.
        Dim bytes1(7) As Byte
        For i As Integer = 0 To 7
            bytes1(7 - i) = bytes(i + startindex)
        Next
        Return BitConverter.ToDouble(bytes1, 0)
    End Function
    Public Shared Function BitConverterSwapBytesToInteger(Bytes As Byte(), startIndex As Integer) As Integer
        Dim b(3) As Byte
        b(0) = Bytes(startIndex + 3)
        b(1) = Bytes(startIndex + 2)
        b(2) = Bytes(startIndex + 1)
        b(3) = Bytes(startIndex)
        Return BitConverter.ToInt32(b, 0)
    End Function

    Public Shared Function BitConverterSwapBytesGetBytes(value As Double) As Byte()
        Dim bv(7) As Byte
        bv = BitConverter.GetBytes(value)
        ' Swaps positions 0↔7, 1↔6, 2↔5, 3↔4; stopping at 3 keeps each pair from being swapped
        ' back.
        For i As Integer = 0 To 3
            Dim b As Byte = bv(i)
            bv(i) = bv(7 - i)
            bv(7 - i) = b
        Next
        Return bv
    End Function

    Public Shared Function BitConverterSwapBytesGetBytes(value As Integer) As Byte()
        Dim bv(3) As Byte
        bv = BitConverter.GetBytes(value)
        ' The four bytes are reversed, the mirror of BitConverterSwapBytesToInteger.
        Dim MSB As Byte = bv(0)
        Dim SB2 As Byte = bv(1)
        Dim SB1 As Byte = bv(2)
        Dim LSB As Byte = bv(3)
        bv(0) = LSB
        bv(1) = SB1
        bv(2) = SB2
        bv(3) = MSB
        Return bv
    End Function

    Public Shared Sub AddBytes(ByRef bufferIndex As Integer, bufferBytes As Byte(), bytesToAdd As Byte())
        ' CopyTo throws if the buffer lacks room from bufferIndex; bufferIndex only advances after
        ' a successful copy and then points just past the written bytes.
        bytesToAdd.CopyTo(bufferBytes, bufferIndex)
        bufferIndex += bytesToAdd.Count
    End Sub

    Public Shared Sub AddBytes(ByRef bufferIndex As Integer, bufferBytes As Byte(), byteToAdd As Byte)
        bufferBytes.SetValue(byteToAdd, bufferIndex)
        bufferIndex += 1
    End Sub

    ''' <summary>
    ''' Generic method to set all values of an array to the same value
    ''' If the array is null or its length is not equal to count
    ''' then it will be instantiated to a new array with the required count
    ''' </summary>
    ''' <param name="a">Array</param>
    ''' <param name="v">Value to set each element of the array to</param>
    ''' <param name="count">Size of array</param>
    Public Shared Sub ArraySetAll(Of T As Structure)(ByRef a As T(), v As T, count As Integer)
        ' An array of the wrong length is replaced, so its old contents are lost and the caller's
        ' variable is rebound; count 0 gives an empty array.
        If a Is Nothing OrElse a.Count <> count Then
            ReDim a(count - 1)
        End If
        ArraySetAll(Of T)(a, v)
    End Sub
    ''' <summary>Generic method to set all values of an array to the same value</summary>
    ''' <param name="a">Array</param>
    ''' <param name="v">Value to set each element of the array to</param>
    Public Shared Sub ArraySetAll(Of T As Structure)(a As T(), v As T)
        If a Is Nothing Then Return

        'https://stackoverflow.com/questions/1897555/what-is-the-equivalent-of-memset-in-c
        Dim number As Integer = 1024 'warrants further optimization
        If a.Length < number Then
            For i As Integer = 0 To (a.Length) - 1
                a(i) = v
            Next
            Return
        End If

        ' The first 1024 elements are filled by a loop, then copied over each later 1024-element
        ' block in parallel. The head is complete before Parallel.For starts and every task writes
        ' a different block, so no two tasks write the same bytes.
        For i As Integer = 0 To number - 1
            a(i) = v
        Next

        ' Example: length 2500 gives two blocks at elements 0 (copied onto itself) and 1024, then
        ' a remainder of 452 elements from element 2048.
        Dim blockCopyLimit As Integer = a.Length \ number
        Dim remainder As Integer = a.Length - blockCopyLimit * number
        Dim typeSize As Integer

        ' Marshal.SizeOf reports 4 for Boolean, its marshalled size, while a Boolean array stores
        ' 1 byte per element, so offsets would be four times too large.
        If TypeOf a(0) Is Boolean Then
            'boolean is copied as one byte per element
            typeSize = 1
        Else
            typeSize = System.Runtime.InteropServices.Marshal.SizeOf(Of T)(a(0))
        End If

        ' Buffer.BlockCopy works in bytes and accepts only arrays of primitive types, so T must be
        ' primitive even though the constraint allows any structure. A Double block spans 1024 × 8
        ' = 8192 bytes.
        System.Threading.Tasks.Parallel.For(0, blockCopyLimit, Sub(i) System.Buffer.BlockCopy(a, 0, a, i * number * typeSize, number * typeSize))
        If remainder > 0 Then
            Buffer.BlockCopy(a, 0, a, blockCopyLimit * number * typeSize, remainder * typeSize)
        End If
    End Sub

    Public Shared Sub ArrayToNan(a As Single())
        ArraySetAll(a, Single.NaN)
    End Sub
    Public Shared Sub ArrayToNan(a As Double())
        ArraySetAll(a, Double.NaN)
    End Sub

    Public Shared Sub ArrayMaxMin(a As Single(), ByRef max As Single, ByRef min As Single)
        ' An empty array leaves max = Single.MinValue and min = Single.MaxValue; NaN elements fail
        ' both comparisons and are ignored.
        max = Single.MinValue
        min = Single.MaxValue
        For i As Integer = 0 To a.Count - 1
            Dim x As Single = a(i)
            If x > max Then max = x
            If x < min Then min = x
        Next
    End Sub
    Public Shared Sub ArrayMaxMin(a As Double(), ByRef max As Double, ByRef min As Double)
        ' Same rules as the Single version, with Double extremes on an empty array.
        max = Double.MinValue
        min = Double.MaxValue
        For i As Integer = 0 To a.Count - 1
            Dim x As Double = a(i)
            If x > max Then max = x
            If x < min Then min = x
        Next
    End Sub

    ''' <summary>
    ''' Return true if this array is the same as the compare array?
    ''' resolves null and item by item equality
    ''' </summary>
    Public Shared Function StringArraysEqual(a As String(), b As String()) As Boolean
        If a Is Nothing AndAlso b Is Nothing Then Return True
        If a Is Nothing Or b Is Nothing Then Return False
        If a.Count <> b.Count Then Return False
        For i As Integer = 0 To a.Count - 1
            ' Equals on a string is ordinal and case-sensitive; a(i) must not be Nothing, while
            ' Nothing in b just gives False.
            If Not a(i).Equals(b(i)) Then Return False
        Next
        Return True
    End Function

    Public Shared Function ArraysEqual(Of T As {Structure, IEquatable(Of T)})(a As T(), b As T()) As Boolean
        If a Is Nothing AndAlso b Is Nothing Then Return True
        If a Is Nothing Or b Is Nothing Then Return False
        If a.Count <> b.Count Then Return False
        For i As Integer = 0 To a.Count - 1
            ' For Double, Equals treats NaN as equal to NaN, unlike the = operator.
            If Not a(i).Equals(b(i)) Then Return False
        Next
        Return True
    End Function

#Region "matrix inversion"
    Public Shared Sub GaussJordanUnitTest()
        ' Solves 5x + y + 8z = 46, 4x − 2y = 12, 6x + 7y + 4z = 50; afterwards b holds (4, 2, 3)
        ' and a holds the inverse.
        Dim a(2, 2) As Double
        Dim b(2, 0) As Double

        'a is A matrix of coefficients (given)
        'a = AtA (see below)
        a(0, 0) = 5 : a(0, 1) = 1 : a(0, 2) = 8
        a(1, 0) = 4 : a(1, 1) = -2 : a(1, 2) = 0
        a(2, 0) = 6 : a(2, 1) = 7 : a(2, 2) = 4

        'b is the column vector of inputs
        'b = AT[*]{xy)
        '(this product is where the 2-v regression is done)
        b(0, 0) = 46
        b(1, 0) = 12
        b(2, 0) = 50

        'b will be the solution to the system Ab = y
        'If you want the inverse, make sure your b is the identity matrix
        GaussJordan(a, b, True)
        'a is the inverse matrix
        'b the matrix of solutions for the three variables

    End Sub

    ''' <summary>
    ''' Solves the matrix equation A*x = b of n linear simultaneous
    ''' equations in n unknowns by the Gauss-Jordan elimination method.
    ''' (Use when n >4).
    ''' The input matrix <b>a</b>[0..n-1][0..n-1] is the left-hand side
    ''' matrix A, and b[0..n-1][0..m-1] is input whose jth
    ''' column stores jth right-hand side vector b. b replaced by A[-1].B
    ''' <p>
    ''' If the optional input <b>makeInverse</b> is true,then matrix <b>a</b>
    ''' is replace by its matrix inverse A[-1]
    ''' </p>
    ''' <b>Note: </b><i>a and b are numbered from 0...n-1 which differs from
    ''' much "Numerical Recipes" source code created by authors of
    ''' "Numerical Recipes" book.</i>
    ''' </summary>
    ''' <remarks>
    ''' For numeric numerical precission for Double type variables, the
    ''' details of the two important methods of LU DECOMPOSITION and
    ''' Singular Value Decomposition can be found SVDCMP written by
    ''' authors Press, et.al in book: <em>Numerical Recipes in C</em>.
    ''' </remarks>
    ''' <param name="a">Double(0...n-1, 0...n-1) matrix filled with coefficients</param>
    '''         <param name="b">
    ''' Double(0...n-1, 0...m-1) matrix filed with RHS vectors. On Exit, b is
    ''' replaced by coefficients of the solution vectors
    ''' </param>
    ''' <param name="makeInverse">Optional If True, matrix <b>a</b> is replaced by its
    ''' inverse. Other wise matrix <b>a</b> is destroyed</param>
    ''' <exception cref="Exception">
    ''' If matrix is Singular or Matrix is close to Singular
    ''' </exception>
    Public Shared Sub GaussJordan(
                ByVal a As Double(,), ByVal b As Double(,),
                Optional ByVal makeInverse As Boolean = False)


        ' size of the matrix
        Dim n As Integer = a.GetLength(0)

        '  size of RHS vectors
        Dim m As Integer = b.GetLength(1)

        Dim n1 As Integer = n - 1, m1 As Integer = m - 1

        '// used for keeping track of pivot
        Dim icol As Integer(), indxr As Integer(), ipiv As Integer()

        ReDim icol(n), indxr(n1), ipiv(n1)

        Dim row As Integer, col As Integer

        '  Main loop over the columns to be reduced
        Dim i As Integer, j As Integer, k As Integer

        ' // Initialize pivot array to -1
        For j = 0 To n1
            ' ipiv(k) is −1 while column k is unused and becomes 0 once it is a pivot column; a
            ' value above 0 would mean a column was chosen twice.
            ipiv(j) = -1
        Next j

        '  This is the main loop over the columns to be reduced
        Dim big As Double, dum As Double, pivInv As Double


        ' Full pivoting: each pass takes the largest absolute entry among rows and columns not yet
        ' pivoted.
        For i = 0 To n1

            big = 0.0

            '    This is the outer loop of the search for a pivot element
            For j = 0 To n1
                ' After the row swap the pivot of column col sits in row col, so ipiv(j) = 0 also
                ' marks row j as used and skips it.
                If ipiv(j) <> 0 Then
                    For k = 0 To n1
                        If ipiv(k) = -1 Then
                            If System.Math.Abs(a(j, k)) > big Then
                                big = System.Math.Abs(a(j, k))
                                row = j
                                col = k
                            End If
                        ElseIf ipiv(k) > 0 Then
                            ' Singularity occurred
                            Throw New Exception("Matrix is singular")
                        End If
                    Next k
                End If
            Next j
            If big = 0.0 Then Throw New Exception("Matrix is singular")
            '
            ipiv(col) = ipiv(col) + 1

            '     We now have the pivot element, so we interchange rows, if need to
            '     to put the pivot element on the diagonal. The columns are not
            If row <> col Then


                ' Only rows are swapped, in both a and b; the implied column interchange is
                ' recorded in indxr and icol and undone for the inverse at the end.
                For k = 0 To n1
                    dum = a(row, k)
                    a(row, k) = a(col, k)
                    a(col, k) = dum
                Next k

                For k = 0 To m1

                    dum = b(row, k)
                    b(row, k) = b(col, k)
                    b(col, k) = dum
                Next k
            End If

            indxr(i) = row
            icol(i) = col

            '     We are now ready to divide the pivot row by the
            '     pivot element. We also test for singularity.
            If a(col, col) = 0.0 Then
                Throw New Exception("Matrix is singular")
            End If

            pivInv = 1.0 / a(col, col)
            ' Setting the diagonal to 1 before scaling leaves pivInv there afterwards, so a
            ' becomes its inverse in place without a separate identity matrix.
            a(col, col) = 1.0

            For k = 0 To n1
                a(col, k) = a(col, k) * pivInv
            Next k

            For k = 0 To m1
                b(col, k) = b(col, k) * pivInv
            Next k

            '    This we must do is now to reduce the pivot row, except
            '     for the pivot element, to zero. We thus subtract a multiple
            '    of the pivot row from each row.
            For ll As Integer = 0 To n1
                If ll <> col Then

                    dum = a(ll, col)
                    ' Zeroing a(ll, col) first makes the loop store −dum × pivInv in that slot,
                    ' the matching inverse entry.
                    a(ll, col) = 0

                    For k = 0 To n1
                        a(ll, k) = a(ll, k) - a(col, k) * dum
                    Next k

                    For k = 0 To m - 1
                        b(ll, k) = b(ll, k) - b(col, k) * dum
                    Next k
                End If
            Next ll
        Next i

        '  This is the end of the main loop over the columns of the reduction
        '  It only remains so unscramble the solution in view of the column


        If makeInverse Then
            ' Column swaps are undone in reverse order of the pivot steps. b needs no such step
            ' because its rows were swapped together with those of a.
            For l As Integer = n1 To 0 Step -1
                If indxr(l) <> icol(l) Then
                    For k = 0 To n1

                        dum = a(k, indxr(l))
                        a(k, indxr(l)) = a(k, icol(l))
                        a(k, icol(l)) = dum

                    Next k
                End If
            Next

        End If
        '    And we are done.
        '
        Return
    End Sub

#End Region

    ''' <summary>
    ''' Rotates the points in place by angleDegrees about center, as Drawing2D.Matrix.RotateAt does
    ''' (the turn Ellipse.Contains applies to bring a point into the shape's frame). A whole turn or
    ''' none leaves the points as they are.
    ''' </summary>
    Public Shared Sub SmartRotatePoints(angleDegrees As Single, center As PointF, pts() As PointF)
        If pts Is Nothing OrElse pts.Length = 0 OrElse angleDegrees Mod 360.0F = 0 Then Return
        Using m As New System.Drawing.Drawing2D.Matrix()
            m.RotateAt(angleDegrees, center)
            m.TransformPoints(pts)
        End Using
    End Sub

End Class
End Namespace
