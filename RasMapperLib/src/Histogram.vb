' Accumulates area into equal-width bins over a fixed value range, so that the distribution of a
' surface's values can be summarised. Single values, planar triangles, quantile lists and other
' histograms all reach the bins through BinIndex. BinIndex clamps values outside the range into
' the end bins. The bin array is then read back as total area, mean, standard deviation, a
' cumulative curve and equal-probability quantiles. A range constructor or Reset must set the
' range fields before any value is added, and ComputeSurfaceStatistics bundles the derived results
' into a SurfaceStatistics.
Imports System.IO

''' <summary>
''' Describe the distribution of values including quantiles.
''' </summary>
Public Class Histogram
    Private _minimum As Double
    ''' <summary>
    ''' Middle of bin 0; BinIndex rounds distances from it, so each value goes to the bin whose
    ''' centre is nearest.
    ''' </summary>
    Private _min_offset As Double
    Private _maximum As Double
    Private _delta As Double
    ''' <summary>
    ''' Bin width, (_maximum - _minimum) / bin count; _invIncrement caches its reciprocal for
    ''' BinIndex.
    ''' </summary>
    Private _increment As Double
    Private _invIncrement As Double
    ''' <summary>
    ''' Accumulated area per bin, or a count per bin when filled by ComputeFrom; its length only
    ''' changes in constructors, since Reset clears it in place.
    ''' </summary>
    Private _bin() As Double

    ''' <summary>
    ''' Makes two passes: the first finds the range of the kept values, and the second adds each
    ''' kept value with weight 1, so bins hold counts. With ignoreNoData, values equal to -9999 are
    ''' skipped in both passes.
    ''' </summary>
    Public Shared Function ComputeFrom(values() As Single, binCt As Integer, Optional ignoreNoData As Boolean = True) As Histogram
        Dim mn As Double = Double.MaxValue
        Dim mx As Double = Double.MinValue
        For i = 0 To values.Length - 1
            Dim v = values(i)
            If Not ignoreNoData OrElse v <> -9999 Then
                mn = Math.Min(v, mn)
                mx = Math.Max(v, mx)
            End If
        Next
        Dim h = New Histogram(mn, mx, binCt)
        For i = 0 To values.Length - 1
            Dim v = values(i)
            If Not ignoreNoData OrElse v <> -9999 Then
                h.AddArea(v, 1.0)
            End If
        Next
        Return h
    End Function

    ''' <summary>
    ''' Allocates bins only; the range fields stay zero until Reset sets a range, so call Reset
    ''' before adding values.
    ''' </summary>
    Public Sub New(binCount As Integer)
        ReDim _bin(binCount - 1)
    End Sub

    ''' <summary>
    ''' Fixed at 256 bins (ReDim 255 gives indexes 0 to 255); MergeHistograms builds its result
    ''' through this constructor.
    ''' </summary>
    Public Sub New(minimum As Double, maximum As Double)
        _minimum = minimum
        _maximum = maximum
        _delta = _maximum - _minimum
        ReDim _bin(255)
        _increment = (_maximum - _minimum) / _bin.Count
        _invIncrement = 1.0 / _increment
        _min_offset = _minimum + _increment * 0.5
    End Sub

    Public Sub New(minimum As Double, maximum As Double, binCount As Integer)
        _minimum = minimum
        _maximum = maximum
        _delta = _maximum - _minimum
        ReDim _bin(binCount - 1)
        _increment = (_maximum - _minimum) / _bin.Count
        _invIncrement = 1.0 / _increment
        _min_offset = _minimum + _increment * 0.5
    End Sub

    Public Sub New(minimum As Double, maximum As Double, bins() As Integer, area As Double)
        _minimum = minimum
        _maximum = maximum
        _delta = _maximum - _minimum
        ReDim _bin(bins.Count - 1)
        _increment = (_maximum - _minimum) / _bin.Count
        _invIncrement = 1.0 / _increment
        _min_offset = _minimum + _increment * 0.5
        For i = 0 To bins.Count - 1
            Me._bin(i) = bins(i) * area
        Next
    End Sub

    ''' <summary>
    ''' Keeps the bin count: clears every area and recomputes width and offset for the new range.
    ''' </summary>
    Public Sub Reset(minimum As Double, maximum As Double)
        _minimum = minimum
        _maximum = maximum
        _delta = _maximum - _minimum
        Array.Clear(_bin, 0, _bin.Count)
        _increment = (_maximum - _minimum) / _bin.Count
        _invIncrement = 1.0 / _increment
        _min_offset = _minimum + _increment * 0.5
    End Sub

    ''' <summary>
    ''' Values outside the range accumulate in the first or last bin, because BinIndex clamps them.
    ''' </summary>
    Public Sub AddArea(value As Double, area As Double)
        _bin(BinIndex(value)) += area
    End Sub

    Public Sub AddArea(binIndex As Integer, area As Double)
        _bin(binIndex) += area
    End Sub

    ''' <summary>
    ''' Add a triangle on a planar surface to the histogram.
    ''' </summary>
    ''' <param name="area">The area of the triangle</param>
    ''' <param name="v0">The vertical values (heights) of triangle vertex 0.</param>
    ''' <param name="v1">The vertical values (heights) of triangle vertex 1.</param>
    ''' <param name="v2">The vertical values (heights) of triangle vertex 2.</param>
    Public Sub AddTriangle(area As Double, v0 As Double, v1 As Double, v2 As Double)
        If Double.IsNaN(v0) OrElse Double.IsNaN(v1) OrElse Double.IsNaN(v2) Then Return
        Dim value0 = v0
        Dim value1 = v1
        Dim value2 = v2
        ' Sorting makes value0 the lowest and value2 the highest height, which the bin ranges and
        ' the two half-loops below rely on.
        Utility.Math.Sort3(value0, value1, value2)
        Dim index0 = BinIndex(value0)
        Dim index1 = BinIndex(value1)
        Dim index2 = BinIndex(value2)
        If index2 = index0 Then
            'Surface is essentially flat
            AddArea(index2, area)        'Add the area to just one bin because the surface is essentially flat
            Return
        End If
        ' Over a planar triangle, the area at each height rises linearly from value0 to a peak at
        ' value1 and falls linearly to value2. delta is that peak density, chosen so that 0.5 *
        ' (value2 - value0) * delta equals area.
        Dim delta = 2.0 * area / (value2 - value0)
        ' Each half is skipped when its two heights are equal, which keeps its slope divisor
        ' non-zero; the other half then carries the whole area.
        If value0 < value1 Then
            Dim slope = delta / (value1 - value0)
            ' Each bin gets its width, clipped to value0..value1, times the density at the clipped
            ' midpoint, which is exact for a linear density. Example with unit bins from 0 to 10:
            ' area 4 and heights 0, 2, 4 give delta 2 and slope 1, so bins 0, 1, 2 get 0.5, 1.5
            ' and 0.
            For i = index0 To index1
                Dim min = BinMinimum(i)
                Dim max = BinMaximum(i)
                If min < value0 Then min = value0
                If max > value1 Then max = value1
                Dim mid = (max + min) * 0.5
                AddArea(i, (max - min) * (mid - value0) * slope)
            Next
        End If
        If value1 < value2 Then
            Dim slope = delta / (value2 - value1)
            ' Falling half, mirrored; bin index1 takes a share from both loops. Continuing the
            ' example, bins 2, 3, 4 get 1.5, 0.5 and 0, so the bins total 4.
            For i = index1 To index2
                Dim min = BinMinimum(i)
                Dim max = BinMaximum(i)
                If min < value1 Then min = value1
                If max > value2 Then max = value2
                Dim mid = (max + min) * 0.5
                AddArea(i, (max - min) * (value2 - mid) * slope)
            Next
        End If
    End Sub

    Public Sub AddSurfaceStatistics(SurfaceStatistics As SurfaceStatistics)
        If SurfaceStatistics IsNot Nothing Then
            AddQuantiles(SurfaceStatistics.Area, SurfaceStatistics.Quantiles)
        End If
    End Sub

    ''' <summary>
    ''' Treats the quantiles as values at equal probability steps, as ComputeQuantiles returns them,
    ''' so each of the Count - 1 intervals between neighbours holds surfaceArea / (Count - 1).
    ''' </summary>
    Public Sub AddQuantiles(surfaceArea As Double, quantiles As IList(Of Double))
        If quantiles.Count = 1 Then
            AddArea(quantiles(0), surfaceArea)
            Return
        End If
        Dim dCI = surfaceArea / (quantiles.Count - 1)
        Dim bini = BinIndex(quantiles(0))
        For i = 1 To quantiles.Count - 1
            Dim nexti = BinIndex(quantiles(i))
            Dim minQi = quantiles(i - 1)
            Dim maxQi = quantiles(i)
            Dim dQ = maxQi - minQi
            ' Spreads an interval's share over the bins it spans, in proportion to overlap length.
            ' The bin where one interval ends is visited again when the next begins, and each
            ' interval adds only its own overlap. Example: a share of 5 from 1.5 to 3.5 with unit
            ' bins from 0 gives bins 1, 2, 3 amounts of 1.25, 2.5 and 1.25.
            For bi = bini To nexti
                Dim minBi = BinMinimum(bi)
                Dim maxBi = minBi + _increment
                Dim minOverlap = Math.Max(minBi, minQi)
                Dim maxOverlap = Math.Min(maxBi, maxQi)
                ' A zero-width interval (a repeated quantile) puts its whole share into its single
                ' bin.
                Dim dCb = If(dQ = 0, dCI, (maxOverlap - minOverlap) / dQ * dCI)
                _bin(bi) += dCb
            Next
            bini = nexti
        Next
    End Sub

    ''' <summary>
    ''' Adds each source bin's whole area at that bin's middle, so a source bin that straddles two
    ''' of these bins goes entirely to one.
    ''' </summary>
    Public Sub AddHistrogam(histogram As Histogram)
        For bini = 0 To histogram.BinCount - 1
            Dim area = histogram(bini)
            Dim v = histogram.BinMiddle(bini)
            AddArea(v, area)
        Next
    End Sub

    Public ReadOnly Property Maximum As Double
        Get
            Return _maximum
        End Get
    End Property

    Public ReadOnly Property Minimum As Double
        Get
            Return _minimum
        End Get
    End Property

    ''' <summary>
    ''' Return histogram values searched at equal probability increments.
    ''' </summary>
    ''' <param name="quantilesCount">The number of quantiles desired</param>
    ''' <returns>Value for the quantile sampled from each probability increment</returns>
    Public Function ComputeQuantiles(Optional quantilesCount As Integer = 2 ^ 10) As Double()
        ' A zero-width range returns a one-element array instead of quantilesCount values.
        If _minimum = _maximum Then
            Return New Double() {_maximum}
        End If

        Dim values(quantilesCount - 1) As Double
        values(0) = _minimum

        Dim pDelta = 1.0 / (quantilesCount - 1)
        Dim totArea = ComputeArea()
        If totArea = 0.0 Then
            Return Nothing 'THIS SHOULD NOT HAPPEN
        End If
        Dim pLast = 0.0
        Dim vIndex = 1
        Dim phi = pDelta
        Dim pos = 0.0
        ' Walks the cumulative area fraction; each target phi reached inside bin i is interpolated
        ' linearly between the fraction before the bin (pLast) and after it (pHigh). Example:
        ' range 0 to 2, bin areas 1 and 3, three quantiles: bin 0 ends at 0.25, so phi 0.5 lands
        ' at 1 + 0.25 / 0.75 = 1.33, giving 0, 1.33, 2.
        For i = 0 To _bin.Count - 1
            pos += _bin(i)
            Dim pHigh = pos / totArea
            While phi <= pHigh
                values(vIndex) = BinMinimum(i) + (phi - pLast) / (pHigh - pLast) * _increment
                vIndex += 1
                phi += pDelta
            End While
            pLast = pHigh
        Next

        ' Pins the top quantile to the range maximum, whatever the loop computed for it.
        values(quantilesCount - 1) = _maximum
        Return values
    End Function

    ''' <summary>
    ''' Fills the caller's collection in place, discarding its earlier points.
    ''' </summary>
    Public Sub ComputeCumulativeValues(pts As Point2DCollection)
        Dim v1 As Double

        pts.Clear()
        If pts.Capacity < _bin.Count Then pts.Capacity = _bin.Count
        v1 = 0
        For i = 0 To _bin.Count - 1
            v1 += _bin(i)
            ' X is the cumulative area through bin i, and Y is the upper bound of bin i.
            pts.Add(New Point2D(v1, BinMaximum(i)))
        Next
    End Sub

    Public Function ComputeArea() As Double
        Dim area As Double
        area = 0.0
        For i = 0 To _bin.Count - 1
            area += _bin(i)
        Next
        Return area
    End Function

    Public Function ComputeMean() As Double
        Dim vi, m1 As Double

        ' vi is each bin's middle measured from _minimum, so the area-weighted mean offset is
        ' shifted back by _minimum at the end.
        vi = _increment * 0.5
        For i = 0 To _bin.Count - 1
            m1 += vi * _bin(i)
            vi += _increment
        Next

        Return m1 / ComputeArea() + _minimum
    End Function

    ''' <summary>
    ''' Uses bin middles as the values and divides by total area, so spread within a bin is not
    ''' counted.
    ''' </summary>
    Public Function ComputeStandardDeviation() As Double
        Dim mean As Double = Me.ComputeMean()
        Dim stdev As Double = 0.0
        For i = 0 To _bin.Count - 1
            stdev += Math.Pow((Me.BinMiddle(i) - mean), 2) * _bin(i)
        Next

        Return Math.Sqrt(stdev / Me.ComputeArea())
    End Function

    Public Function ComputeSurfaceStatistics() As SurfaceStatistics
        ' Maximum comes before minimum to match the SurfaceStatistics constructor; quantiles use
        ' the default count of 1024, and a Nothing result is stored there as the minimum alone.
        Return New SurfaceStatistics(Me.Maximum, Me.Minimum, ComputeMean(), Me.ComputeStandardDeviation(), Me.ComputeArea(), Me.ComputeQuantiles())
    End Function

    ''' <summary>
    ''' Rounds the distance from bin 0's middle, in bin widths. Example with range 0 to 10 and 10
    ''' bins: 3.7 gives round(3.2) = 3, while exactly 3.0 gives 2.5, which Math.Round's default
    ''' to-even rounding maps to bin 2.
    ''' </summary>
    Public Function BinIndex(value As Double) As Integer
        If value <= _minimum Then
            Return 0
        ElseIf value >= _maximum Then
            Return _bin.Count - 1
        End If
        Return CInt(Math.Round((value - _min_offset) * _invIncrement))
    End Function

    ''' <summary>
    ''' Gives the same index as BinIndex and also returns that bin's bounds; clamped values report
    ''' the bounds of the first or last bin.
    ''' </summary>
    Public Function BinIndex(value As Double, ByRef minInclusive As Double, ByRef maxExclusive As Double) As Integer
        If value <= _minimum Then
            minInclusive = _minimum
            maxExclusive = _minimum + _increment
            Return 0
        ElseIf value >= _maximum Then
            minInclusive = _maximum - _increment
            maxExclusive = _maximum
            Return _bin.Count - 1
        End If
        Dim index = CInt(Math.Round((value - _min_offset) * _invIncrement))
        minInclusive = _minimum + index * _increment
        maxExclusive = minInclusive + _increment
        Return index
    End Function

    Public ReadOnly Property BinCount As Integer
        Get
            Return _bin.Count
        End Get
    End Property

    Default Public ReadOnly Property BinArea(index As Integer) As Double
        Get
            Return _bin(index)
        End Get
    End Property

    Public ReadOnly Property BinWidth As Double
        Get
            Return _increment
        End Get
    End Property

    ''' <summary>
    ''' Bin bounds come from the index alone, with no range check.
    ''' </summary>
    Public ReadOnly Property BinMaximum(index As Integer) As Double
        Get
            Return _minimum + _increment * (index + 1)
        End Get
    End Property

    Public ReadOnly Property BinMinimum(index As Integer) As Double
        Get
            Return _minimum + _increment * index
        End Get
    End Property

    Public ReadOnly Property BinMiddle(index As Integer) As Double
        Get
            Return _minimum + _increment * (index + 0.5)
        End Get
    End Property

    ''' <summary>
    ''' Writes one tab-separated row per bin, with numbers in the current culture's format.
    ''' </summary>
    Public Sub WriteDataToFile(filename As String)
        Dim sw As New StreamWriter(filename)
        sw.WriteLine("Bin Center" & vbTab & "Area")
        For i = 0 To _bin.Count - 1
            Dim x As Double = Me.BinMiddle(i)
            Dim y As Double = Me.BinArea(i)
            sw.WriteLine(x.ToString & vbTab & y.ToString)
        Next
        sw.Close()
    End Sub

    ''' <summary>
    ''' Builds a 256-bin histogram over the union of all input ranges, whatever the inputs' bin
    ''' counts, and rebins each input into it through AddHistrogam.
    ''' </summary>
    Public Shared Function MergeHistograms(histograms As List(Of Histogram)) As Histogram
        Dim minimum As Double = Double.MaxValue
        Dim maximum As Double = Double.MinValue

        For Each h In histograms
            minimum = Math.Min(h.Minimum, minimum)
            maximum = Math.Max(h.Maximum, maximum)
        Next

        Dim hist As New Histogram(minimum, maximum)
        For Each h In histograms
            hist.AddHistrogam(h)
        Next

        Return hist
    End Function
End Class
