' Turns raster cell values into ARGB colors by blending a color scale between value breaks, either
' as a smooth stretched ramp or as flat discrete bands. CreateColorsArray expands the colors and
' breaks into lookup tables of 256 samples per segment, and the color lookups, painting and the
' legend color bar all read those tables, so they must be rebuilt whenever colors, breaks, alpha
' or ramp type change. When regenerating for screen, painting builds new breaks from a histogram
' of the values being drawn, paints through a temporary fill, and keeps those breaks so the legend
' labels match. Settings round-trip through XML attributes, and Matches compares fills by their
' settings.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Runtime.InteropServices.Marshal
Imports System.Xml
Imports Geospatial.Rendering
Imports Utility
Imports Utility.Extensions

''' <summary>
''' <see cref="SurfaceFillType.InterpolatedStretched"/> or <see cref="SurfaceFillType.InterpolatedDiscreteBands"/>
''' </summary>
Public Class InterpolatedSurfaceFill
    Implements ISurfaceFill

    ''' <summary>
    ''' Element and attribute names used when saving and loading; changing any of these strings
    ''' stops earlier saved fills from being read back.
    ''' </summary>
    Public Const SurfaceFillTag As String = "SurfaceFill"
    Private Const ColorsTag As String = "Colors"
    Private Const ValuesTag As String = "Values"
    Private Const StretchedTag As String = "Stretched"
    Private Const RegenerateForScreenTag As String = "RegenerateForScreen"
    ''' <summary>
    ''' The stored attribute name is the literal text of this constant, not the word Alpha alone.
    ''' </summary>
    Private Const AlphaTag As String = "AlphaTag"
    Private Const DatasetMinMaxTag As String = "UseDatasetMinMax"

    ''' <summary>
    ''' Set only by the constructors and XMLLoad; when True, ParallelPaint replaces the stored
    ''' breaks with breaks computed from each set of values it paints.
    ''' </summary>
    Private _RegenerateForScreen As Boolean = False
    ''' <summary>
    ''' Only used to create the data layer fill.  Don't use for mapping cells.
    ''' </summary>
    Public ReadOnly Property RegenerateForScreen() As Boolean
        Get
            Return _RegenerateForScreen
        End Get
    End Property

    Private _alpha As Byte
    ''' <summary>
    ''' Controls the appearance of the InterpolatedSurfaceFill transparency;
    ''' it doesn't affect the transparency of the raster, just the surface fill.
    ''' Setting this value to 0 or 255 using this property generally should be avoided, as
    ''' it will affect appearance but not the Xml save-state.    If a form 
    ''' is implementing this property in a way that will allow the user to modify
    ''' an InterpolatedSurfaceFill's transparency, then the property setter in the form should
    ''' simply create a new InterpoatedSurfaceFill with the new alpha value, rather than setting
    ''' the property in this class.   Alternatively, we could have some sort of "SurfaceFillEdits" class
    ''' that works like EditingCache, but that's probably overkill.
    ''' </summary>
    Public Property Alpha() As Byte Implements ISurfaceFill.Alpha
        Get
            Return _alpha
        End Get
        Set(value As Byte)
            ' Skipping an unchanged value avoids rebuilding the lookup tables.
            If _alpha = value Then Exit Property

            _alpha = value
            ' Alpha is multiplied into every table color, so the tables must be rebuilt before a
            ' new value shows.
            CreateColorsArray()
        End Set
    End Property

    ''' <summary>
    ''' Shared fallback that XMLLoad reads when a node is missing or unreadable.
    ''' </summary>
    Public Shared DefaultFill As New InterpolatedSurfaceFill(ColorScales.Interpolation, {0, 100}, True, False, 255, False)

    ''' <summary>
    ''' Leaves color scale, breaks and tables unset, so XMLLoad has to run before colors, painting
    ''' or MinValue and MaxValue are used.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Constructor
    ''' </summary>
    Public Sub New(cs As ColorScale, values() As Double, Optional isStretched As Boolean = True, Optional regenForScreen As Boolean = False,
                   Optional alpha As Byte = 255, Optional useDatasetMinMax As Boolean = False)
        If cs Is Nothing Then Throw New ArgumentNullException("ColorScale is null")
        If values.IsNullOrEmpty Then Throw New ArgumentException("Values is null or empty")

        ' ColorScale is still unset here, so the rebuild inside the Alpha setter returns at once;
        ' the real build is the last call below, once ramp type and breaks are known.
        Me.Alpha = alpha
        _UseDatasetMinMax = useDatasetMinMax
        _ColorScale = cs
        Me.IsStretchedRamp = isStretched
        ' Breaks that already give one per color are copied, e.g. three colors with {0, 5, 10}
        ' keep those breaks. Any other count is summarized by a histogram over the values' range
        ' and resampled into quantile breaks, one request per color.
        If values.Count = Me.ColorScale.Colors.Count Then
            _ColorValues = values.ToArray
        Else
            Dim hist As New Histogram(values.Min, values.Max)
            hist.AddQuantiles(1, Array.AsReadOnly(values))

            _ColorValues = MakeValuesArray(hist)
        End If
        _RegenerateForScreen = regenForScreen
        CreateColorsArray()


    End Sub

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="regenForScreen">Determins how the fill operates.  If true, it completes a histogram each each request for a new extent, and adjusts the surface color accordingly.</param>
    Public Sub New(cs As ColorScale, histogram As Histogram, Optional isStretched As Boolean = True, Optional regenForScreen As Boolean = False, Optional alpha As Byte = 255)
        If cs Is Nothing Then Throw New ArgumentNullException("ColorScale is null")
        If histogram Is Nothing Then Throw New ArgumentNullException("Histogram is null")
        ' As in the other constructor, the Alpha setter's rebuild exits early because ColorScale
        ' is not yet assigned; UseDatasetMinMax stays False here.
        Me.Alpha = alpha
        _ColorScale = cs
        Me.IsStretchedRamp = isStretched
        _ColorValues = MakeValuesArray(histogram)
        _RegenerateForScreen = regenForScreen
        CreateColorsArray()
    End Sub
    ''' <summary>
    ''' Copies color scale, breaks and ramp type; Alpha and UseDatasetMinMax are not passed, so they
    ''' take the constructor defaults of 255 and False.
    ''' </summary>
    Public Function ModifyRegenrate(shouldRegenForScreen As Boolean) As ISurfaceFill
        Return New InterpolatedSurfaceFill(Me.ColorScale, Values, Me.IsStretchedRamp, shouldRegenForScreen)
    End Function
    ''' <summary>
    ''' Passing the current breaks back through the constructor rebuilds the tables for the new ramp
    ''' type; the breaks are kept as they are when their count equals the number of colors.
    ''' </summary>
    Public Function GetModified(isStretched As Boolean) As ISurfaceFill
        Return New InterpolatedSurfaceFill(Me.ColorScale, Values, (isStretched), Me.RegenerateForScreen, Me.Alpha, Me.UseDatasetMinMax)
    End Function
    ''' <summary>
    ''' With a scale of a different color count, the constructor resamples the current breaks
    ''' through a histogram instead of copying them.
    ''' </summary>
    Public Function GetModified(newCS As ColorScale) As ISurfaceFill
        Return New InterpolatedSurfaceFill(newCS, Values, Me.IsStretchedRamp, Me.RegenerateForScreen, Me.Alpha, Me.UseDatasetMinMax)
    End Function
    ''' <summary>
    ''' The alpha goes into a modified copy of the color scale rather than into the fill's own
    ''' Alpha, which takes the constructor default of 255, and UseDatasetMinMax falls back to False.
    ''' </summary>
    Public Function GetModified(alpha As Byte) As ISurfaceFill
        Return New InterpolatedSurfaceFill(Me.ColorScale.GetModified(alpha), Values, Me.IsStretchedRamp, Me.RegenerateForScreen)
    End Function

    ''' <summary>
    ''' Returns values and corresponding colors in CSV form.
    ''' </summary>
    ''' <remarks>
    ''' If this is a stretched ramp, returns values directly from the internal arrays.
    ''' Otherwise, generates values to represent each preset depth band.
    ''' </remarks>
    Public Sub GetCSV(ByRef valsCSV As String, ByRef rgbaCSV As String,
                     Optional withUnits As Boolean = False, Optional isStretched As Boolean = False)

        Dim vals As String = ""
        Dim cs As String = ""

        ' The isStretched argument, not the fill's own ramp type, picks the layout. Stretched
        ' output lists each break, e.g. "0,5,10"; band output pairs neighbors and ends with an
        ' open band, so {0, 5, 10} gives "0 - 5,5 - 10,> 10".
        If isStretched Then ' values array is already in CSV order
            For Each v As Double In Me.Values
                vals += v.ToString
                If withUnits Then vals &= " " & SharedData.ShortLengthUnits
                vals += ","
            Next
        Else ' discrete bands
            ' Needs at least one break, since First is read before the loop.
            Dim prev As Double = Me.Values.First

            For ind As Integer = 1 To Me.Values.Count - 1
                vals &= prev.ToString & " - " & Values(ind).ToString
                If withUnits Then vals &= " " & SharedData.ShortLengthUnits
                vals += ","
                prev = Me.Values(ind)
            Next
            vals &= "> " & prev.ToString
            If withUnits Then vals &= " " & SharedData.ShortLengthUnits
            vals += ","
        End If
        ' Every entry above ends with a comma, so dropping the last character removes only the
        ' trailing separator.
        vals = vals.Remove(vals.Count - 1)

        ' Colors are flattened as R,G,B,A, four numbers per color, using the scale's own alpha
        ' without the fill's Alpha applied.
        For Each c In Me.ColorScale.Colors
            cs += c.R.ToString & ","
            cs += c.G.ToString & ","
            cs += c.B.ToString & ","
            cs += c.A.ToString & ","
        Next
        cs = cs.Remove(cs.Count - 1)

        valsCSV = vals
        rgbaCSV = cs
    End Sub
    ''' <summary>
    ''' Asks the histogram for one quantile request per color in the current ColorScale, so
    ''' ColorScale must be assigned before this runs.
    ''' </summary>
    Private Function MakeValuesArray(histogram As Histogram) As Double()

        Return histogram.ComputeQuantiles(Me.ColorScale.Colors.Count)

    End Function

    ''' <summary>
    ''' Lookup tables filled by CreateColorsArray: a value and its color, also packed as ARGB, for
    ''' each of 256 samples per segment.
    ''' </summary>
    Private _interpolationValues() As Double = Nothing
    Private _interpolationColors() As Color = Nothing
    Private _interpolationColorsARGB() As Integer = Nothing
    ''' <summary>
    ''' One entry per color: the unscaled colors and their breaks, which ColorARGB uses to find a
    ''' segment and MinValue and MaxValue read.
    ''' </summary>
    Private _rawInterpVals() As Double = Nothing
    Private _rawColorVals() As Color = Nothing
    ''' <summary>
    ''' Cached legend color bar; cleared whenever the tables are rebuilt and redrawn when its size
    ''' or orientation changes.
    ''' </summary>
    Private _legendBmp As Bitmap = Nothing
    ''' <summary>
    ''' Orientation of the cached bar, so switching between horizontal and vertical forces a redraw.
    ''' </summary>
    Private _plottedVertical As Boolean = False
    Private _plotContours As Boolean = False
    Private _contourInterval As Single = 5
    Private _contourColor As Integer = System.Drawing.Color.Black.ToArgb()

    ''' <summary>
    ''' Rebuilds every lookup table from ColorScale, Values, Alpha and the ramp type; any change to
    ''' those must be followed by a call here. Values needs at least as many entries as there are
    ''' colors, since each color index reads the break with the same index.
    ''' </summary>
    Private Sub CreateColorsArray()
        ' Without colors or breaks the tables are left as they were; this is how the constructors'
        ' early Alpha assignment passes through.
        If Me.ColorScale Is Nothing OrElse Me.ColorScale.Colors.IsNullOrEmpty OrElse Values Is Nothing OrElse Values.IsNullOrEmpty Then Exit Sub
        ' One color or one break gives one-entry tables holding the first color at the first
        ' break, its alpha scaled by Alpha; e.g. Alpha 128 with a color alpha of 255 gives an
        ' entry alpha of 128.
        If Me.ColorScale.Colors.Count = 1 OrElse Values?.Count = 1 Then
            Dim a As Single = Me.Alpha / 255
            Dim clr As Color = System.Drawing.Color.FromArgb(a * Me.ColorScale.Colors.First.A, Me.ColorScale.Colors.First)
            ' only one column and value range limits the ability to interpolate a color so only a single color will be returned
            ReDim _interpolationValues(0), _interpolationColors(0), _interpolationColorsARGB(0)
            _interpolationValues(0) = Values(0)
            _interpolationColors(0) = clr
            _interpolationColorsARGB(0) = clr.ToArgb
            ReDim _rawColorVals(0)
            ReDim _rawInterpVals(0)
            _rawInterpVals(0) = Values(0)
            _rawColorVals(0) = clr
            _legendBmp = Nothing
            Exit Sub
        End If
        ' Each of the n-1 segments gets 256 samples, and discrete bands add a block for the top
        ' band; e.g. three colors give 512 entries when stretched and 768 as bands.
        Dim numColors As Integer = (Me.ColorScale.Colors.Count - 1) * 256
        If Not IsStretchedRamp Then numColors += 256 ' there is an extra column when not a stretched ramp
        ' Every slot up to numColors-1 is overwritten below, so nothing kept by Preserve survives
        ' into the result.
        ReDim Preserve _interpolationValues(numColors - 1), _interpolationColors(numColors - 1), _interpolationColorsARGB(numColors - 1)
        ReDim Preserve _rawColorVals(Me.ColorScale.Colors.Count - 1), _rawInterpVals(Me.ColorScale.Colors.Count - 1)

        Dim ind As Integer = 0
        For segInd As Integer = 1 To Me.ColorScale.Colors.Count - 1
            Dim c1 As Color = Me.ColorScale.Colors(segInd - 1)
            Dim c2 As Color = Me.ColorScale.Colors(segInd)
            For i As Integer = 0 To 255
                ' Stretched: i runs 0 to 255, so the blend weight goes from 0 at the lower break
                ' to 1 at the upper, and each segment's end repeats the next segment's start.
                ' Bands: the weight stays 0, so all 256 samples carry the lower break and lower
                ' color.
                Dim percentLower As Single = i / 255
                If Not IsStretchedRamp Then percentLower = 0
                Dim percentUpper As Single = 1 - percentLower
                ' Example: breaks 0 and 10 with i = 51 give weight 0.2, value 2.0 and a color 20%
                ' of the way toward c2.
                _interpolationValues(ind) = Values(segInd - 1) * percentUpper + Values(segInd) * percentLower
                ' The blended color alpha is scaled by Alpha/255, so Alpha 255 keeps the scale's
                ' own transparency.
                Dim a As Integer = Me.Alpha / 255 * (c1.A * percentUpper + c2.A * percentLower)
                _interpolationColors(ind) = System.Drawing.Color.FromArgb(a, c1.R * percentUpper + c2.R * percentLower, c1.G * percentUpper + c2.G * percentLower, c1.B * percentUpper + c2.B * percentLower)
                _interpolationColorsARGB(ind) = _interpolationColors(ind).ToArgb
                ind += 1
            Next
        Next
        If Not IsStretchedRamp Then
            ' create last band (and save the index for next step)
            For i As Integer = 0 To 255
                ' The last band takes the last color with the same Alpha scaling, and the top break
                ' as its value so the table stays in order.
                _interpolationValues(ind) = Values(Me.ColorScale.Colors.Count - 1)
                _interpolationColors(ind) = System.Drawing.Color.FromArgb(Me.Alpha / 255 * Me.ColorScale.Colors.Last.A, Me.ColorScale.Colors.Last)
                _interpolationColorsARGB(ind) = _interpolationColors(ind).ToArgb
                ind += 1
            Next
        End If
        ' store base values
        For i As Integer = 0 To Me.ColorScale.Colors.Count - 1
            ' Raw colors keep the scale's own alpha; only the expanded tables carry the Alpha
            ' scaling.
            _rawColorVals(i) = Me.ColorScale.Colors(i)
            _rawInterpVals(i) = Values(i)
        Next
        ' Clearing the cache makes the next legend draw pick up the new colors.
        _legendBmp = Nothing
    End Sub

    ''' <summary>
    ''' Binary search over the value table, which needs the breaks in ascending order. An exact hit
    ''' may land on any of several equal entries, but equal entries always carry the same color.
    ''' Example with bands {0, 10}: entries 0-255 hold 0 and 256-511 hold 10, so 5 misses at 256,
    ''' steps back to 255 and gets the lower band; 15 misses at 512 and steps back to 511.
    ''' </summary>
    Public Function Color(value As Double) As Color
        Dim indFound As Integer = Array.BinarySearch(_interpolationValues, value)
        If indFound < 0 Then
            ' A miss gives the complement of the first larger entry. A stretched ramp takes the
            ' color from that next higher sample; discrete bands take the entry below it, which is
            ' the band the value falls in. A value above every sample is clamped to the last entry.
            indFound = Not indFound
            If Not IsStretchedRamp AndAlso indFound > 0 Then
                indFound -= 1
            ElseIf indFound = _interpolationValues.Length Then
                indFound -= 1
            End If
        End If
        Return _interpolationColors(indFound)
    End Function
    ''' <summary>
    ''' Computes the table index directly instead of searching: it finds the first raw break at or
    ''' above the value and the value's position inside that segment, then scales by 256 samples per
    ''' segment. Example: breaks {0, 10, 20} and value 15 lie halfway through the second segment,
    ''' giving index 256 × 1.5 = 384.
    ''' </summary>
    Public Function ColorARGB(value As Double) As Integer
        ' Values at or below the first break take the first entry.
        If value <= _rawInterpVals(0) Then Return _interpolationColorsARGB(0)
        For i As Integer = 1 To _rawInterpVals.Length - 1
            Dim upper As Double = _rawInterpVals(i)
            If upper < value Then Continue For
            Dim lower As Double = _rawInterpVals(i - 1)
            Dim percent As Double = (value - lower) / (upper - lower)
            ' A value exactly on a break gives weight 1 and lands on the first sample of the next
            ' block, so in band mode it takes the upper band's color. The Double is rounded when
            ' stored in the Integer.
            Dim ind As Integer = 256 * (i - 1 + percent)
            ' The top break of a stretched ramp gives an index one past the table, e.g. 512 for
            ' three colors, so it is clamped to the last entry.
            If ind >= _interpolationColorsARGB.Count Then Return _interpolationColorsARGB.Last
            Return _interpolationColorsARGB(ind)
        Next
        ' Values above every break, and one-entry tables where the loop has nothing to scan, take
        ' the last entry.
        Return _interpolationColorsARGB.Last
    End Function

    Private _sfType As SurfaceFillType
    ''' <summary>
    ''' Stored as the fill type; setting it does not rebuild the tables, so it must be set before
    ''' CreateColorsArray runs, as the constructors and XMLLoad do.
    ''' </summary>
    Public Property IsStretchedRamp() As Boolean
        Get
            Return _sfType = SurfaceFillType.InterpolatedStretched
        End Get
        Set(value As Boolean)
            If value Then
                _sfType = SurfaceFillType.InterpolatedStretched
            Else
                _sfType = SurfaceFillType.InterpolatedDiscreteBands
            End If
        End Set
    End Property
    ''' <summary>
    ''' Accepts only the two interpolated types and, like IsStretchedRamp, leaves the tables as they
    ''' were built.
    ''' </summary>
    Public Property SurfaceFillType() As SurfaceFillType Implements ISurfaceFill.SurfaceFillType
        Get
            Return _sfType
        End Get
        Set(value As SurfaceFillType)
            If Not Me.AvailableSurfaceFillTypes.Contains(value) Then Throw New NotImplementedException
            _sfType = value
        End Set
    End Property

    Private _ColorScale As ColorScale
    ReadOnly Property ColorScale() As ColorScale Implements ISurfaceFill.ColorScale
        Get
            Return _ColorScale
        End Get
    End Property

    Private _ColorValues() As Double
    ReadOnly Property Values() As Double()
        Get
            Return _ColorValues
        End Get
    End Property

    Private _UseDatasetMinMax As Boolean
    ReadOnly Property UseDatasetMinMax As Boolean Implements ISurfaceFill.UseDatasetMinMax
        Get
            Return _UseDatasetMinMax
        End Get
    End Property
    ''' <summary>
    ''' Read from the raw break table, so it is only available once CreateColorsArray has built it.
    ''' </summary>
    ReadOnly Property MinValue As Double
        Get
            Return _rawInterpVals.First
        End Get
    End Property
    ReadOnly Property MaxValue As Double
        Get
            Return _rawInterpVals.Last
        End Get
    End Property

    ''' <summary>
    ''' Currently Returns <see cref="SurfaceFillType.InterpolatedStretched"/> or <see cref="SurfaceFillType.InterpolatedDiscreteBands"/>
    ''' </summary>
    Public ReadOnly Property AvailableSurfaceFillTypes As IList(Of SurfaceFillType) Implements ISurfaceFill.AvailableSurfaceFillTypes
        Get
            Return {SurfaceFillType.InterpolatedStretched, SurfaceFillType.InterpolatedDiscreteBands}
        End Get
    End Property

#Region "Plotting and Painting"

    Private _recentlyComputedHistoValues() As Double 'Used to track what values ended up getting computed when this surface fill is regenerating for screen.

    ''' <summary>
    ''' Breaks for legend labels: the last histogram breaks when regenerating for screen and a paint
    ''' has happened, otherwise the stored Values.
    ''' </summary>
    Public Function GetMostRecentValuesForDisplay() As Double()
        If RegenerateForScreen AndAlso _recentlyComputedHistoValues IsNot Nothing Then
            If _recentlyComputedHistoValues.Length = 1 Then
                'If we got backed into a corner where all we have is the constant value, as above, then we need to come up with some bins for the legend to work so
                'that there is shading/color assignments between ALL of the color bands that exist.  We do this by dividing the 0.0-1.0 spacing by the number of bands and assuming 50% to be default.
                Return ColorScale.GetPositions(Me.IsStretchedRamp).Select(Function(p) CDbl(p)).ToArray
            Else
                Return _recentlyComputedHistoValues
            End If
        Else
            Return Values
        End If
    End Function

    ''' <summary>
    ''' Writes one ARGB per value into outputColorBuf at the same index; cells equal to nodata are
    ''' not written and keep whatever the buffer already held.
    ''' </summary>
    Public Sub ParallelPaint(nodata As Single, values() As Single, outputColorBuf() As Integer) Implements ISurfaceFill.ParallelPaint
        If Me.RegenerateForScreen Then
            ' One histogram bin per segment of the current tables, e.g. four raw breaks give
            ' three; a one-entry table would give zero, so the scale's color count minus one is
            ' used instead.
            Dim num As Integer = _rawInterpVals.Length - 1
            If num = 0 Then num = Me.ColorScale.Colors.Count - 1
            Dim hist As Histogram = Histogram.ComputeFrom(values, num, True)

            ' The temporary fill is built with regenForScreen False, so its ParallelPaint takes
            ' the direct branch below and does not recurse.
            Dim myTempSurfaceFill As New InterpolatedSurfaceFill(Me.ColorScale, hist, Me.IsStretchedRamp, , Me.Alpha)
            myTempSurfaceFill.ParallelPaint(nodata, values, outputColorBuf)

            ' Saved after painting so GetMostRecentValuesForDisplay and the legend labels show the
            ' breaks used for this frame; each paint overwrites it.
            _recentlyComputedHistoValues = myTempSurfaceFill.Values?.ToArray

        Else
            ' Splits the cells into ranges painted in parallel; each range writes only its own
            ' indices, and ColorARGB only reads the tables.
            Utility.Parallel.SmartFor(values.Count, Sub(start, finish)
                                                        For ind As Integer = start To finish
                                                            If values(ind) <> nodata Then
                                                                outputColorBuf(ind) = Me.ColorARGB(values(ind))
                                                            End If
                                                        Next
                                                    End Sub, 4000)
        End If
    End Sub

    Public Function ComputeBitmap(nodata As Single, values() As Single, width As Integer, height As Integer) As Bitmap
        ' One ARGB per value; cells equal to nodata stay 0, which is fully transparent.
        Dim colorBuf As Integer() = New Integer(values.Count - 1) {}
        Me.ParallelPaint(nodata, values, colorBuf)
        Dim bmp As New Bitmap(width, height)
        Utilities.Drawing.CopyARGBsToBitmap(colorBuf, bmp)
        Return bmp
    End Function
    ''' <summary>
    ''' Draws only the horizontal color bar at full size; this also replaces the cached legend bar
    ''' with one of the icon's size.
    ''' </summary>
    Public Function PlotIcon(width As Integer, height As Integer) As Bitmap

        Dim bmp As New Bitmap(width, height)
        Using g As IGraphics = IGraphics.FromImage(bmp)
            PlotLegendColorsHorizontal(g, 0, 0, width, height)
        End Using
        Return bmp
    End Function
    Public Sub PlotLegend(g As IGraphics, rect As Rectangle, Optional horizontal As Boolean = True, Optional plotColors As Boolean = True, Optional plotValues As Boolean = True, Optional font As Font = Nothing, Optional fontHeight As Integer = 8) Implements ISurfaceFill.PlotLegend
        If horizontal Then
            If plotColors Then PlotLegendColorsHorizontal(g, rect.X, rect.Y, rect.Width, rect.Height)
            If plotValues Then PlotLegendValuesHorizontal(g, rect, font, fontHeight)
        Else
            If plotColors Then PlotLegendColorsVertical(g, rect.X, rect.Y, rect.Width, rect.Height)
            If plotValues Then PlotLegendValuesVertical(g, rect, font, fontHeight)
        End If
    End Sub

    ''' <summary>
    ''' Redraws into the cached bitmap only when the size or orientation changed or the tables were
    ''' rebuilt, then draws the cache at (x, y).
    ''' </summary>
    Private Sub PlotLegendColorsHorizontal(gNode As IGraphics, x As Integer, y As Integer, width As Integer, height As Integer)
        If _legendBmp Is Nothing OrElse
          _legendBmp.Width <> width OrElse
          _legendBmp.Height <> height OrElse
          _plottedVertical Then
            _legendBmp?.Dispose()
            _legendBmp = New Bitmap(width, height)
            _plottedVertical = False
            Using g As IGraphics = IGraphics.FromImage(_legendBmp)
                If _interpolationColors IsNot Nothing AndAlso _interpolationColors.Count > 1 Then
                    Using p As New Pen(_interpolationColors.First, 1)
                        Dim startY As Integer = 1
                        Dim stopY As Integer = height - 2
                        Dim stopX As Single = width - 2
                        ' One vertical line per interior column, spreading columns 1 to width-2
                        ' across the table; e.g. width 102 and 512 entries: column 1 reads index 5
                        ' and column 100 reads index 511.
                        For stopInd As Integer = 1 To width - 2
                            Dim ind As Integer = stopInd / stopX * (_interpolationColors.Count - 1)
                            p.Color = _interpolationColors(ind)
                            g.DrawLine(p, stopInd, startY, stopInd, stopY)
                        Next
                    End Using
                Else
                    ' With a one-entry table the bar is a solid fill of the first scale color,
                    ' without the Alpha scaling.
                    Using br As New SolidBrush(Me.ColorScale.Colors.First)
                        g.FillRectangle(br, 1, 1, width - 2, height - 2)
                    End Using
                End If
                ' The border is drawn after the fill so it stays on top.
                g.DrawRectangle(Pens.Black, 0, 0, width - 1, height - 1)

            End Using
        End If

        gNode.DrawImageUnscaled(_legendBmp, x, y)
    End Sub
    Private Sub PlotLegendColorsVertical(gNode As IGraphics, x As Integer, y As Integer, width As Integer, height As Integer)
        If _legendBmp Is Nothing OrElse
           _legendBmp.Width <> width OrElse
           _legendBmp.Height <> height OrElse
           Not _plottedVertical Then
            ' A zero-size rectangle draws nothing and leaves the previous cache in place.
            If width <= 0 OrElse height <= 0 Then Exit Sub
            _legendBmp?.Dispose()
            _legendBmp = New Bitmap(width, height)
            _plottedVertical = True
            Using g As IGraphics = IGraphics.FromImage(_legendBmp)
                If _interpolationColors IsNot Nothing AndAlso _interpolationColors.Count > 1 Then
                    Using p As New Pen(_interpolationColors.First, 1)
                        Dim startX As Integer = 1
                        Dim stopX As Integer = width - 2
                        Dim stopInd As Integer = height - 2
                        For y2 As Integer = 1 To stopInd
                            ' Rows run top to bottom while the table runs low to high, so the
                            ' index is reversed: rows near the top read near the last entry and
                            ' the bottom row reads index 0, putting high values on top.
                            Dim ind As Integer = (1 - CSng(y2 / stopInd)) * (_interpolationColors.Count - 1)
                            p.Color = _interpolationColors(ind)
                            g.DrawLine(p, startX, y2, stopX, y2)
                        Next
                    End Using
                Else
                    Using br As New SolidBrush(Me.ColorScale.Colors.First)
                        g.FillRectangle(br, 1, 1, width - 2, height - 2)
                    End Using
                End If
                g.DrawRectangle(Pens.Black, 0, 0, width - 1, height - 1)

            End Using
        End If
        gNode.DrawImageUnscaled(_legendBmp, x, y)
    End Sub

    ''' <summary>
    ''' Labels sit at the stretched positions of the scale whatever the ramp type, each with a tick
    ''' below the rectangle.
    ''' </summary>
    Private Sub PlotLegendValuesHorizontal(g As IGraphics, ByVal rect As Rectangle, Optional font As Font = Nothing, Optional fontHeight As Integer = 8)

        Dim disposeFont = False
        If font Is Nothing Then
            font = New Font("Arial", fontHeight, FontStyle.Regular, GraphicsUnit.Point)
            disposeFont = True
        End If
        Dim positions() As Single = Me.ColorScale.GetPositions(True)
        Dim strfor As New StringFormat()
        strfor.Alignment = StringAlignment.Center
        ' Decimal places come from the last stored break alone: at most 1 gives three places,
        ' below 10 gives two, otherwise one; e.g. 50 gives "0.0".
        Dim value As Double = Me.Values(Me.Values.Count - 1)
        Dim decimalPlaces As Integer = 0
        If value <= 1 Then
            decimalPlaces = 3
        ElseIf value < 10 Then
            decimalPlaces = 2
        Else
            decimalPlaces = 1
        End If
        For ind As Integer = 0 To positions.Count - 1
            ' Positions beyond the break count reuse the previous value; the display breaks are
            ' fetched again on every pass.
            If ind < Me.Values.Count Then value = Me.GetMostRecentValuesForDisplay(ind)
            If System.Math.Abs(value) = Double.MaxValue Then
                'Do nothing we're in river data mesh where the first and last colors are placeholders only
            Else
                ' Positions run left to right, so the first value is drawn at the left end.
                Dim lineX As Integer = rect.Left + (rect.Width - 1) * positions(ind)
                Dim s As String
                s = Format(value, "0")
                If decimalPlaces = 1 Then
                    s = Format(value, "0.0")
                ElseIf decimalPlaces = 2 Then
                    s = Format(value, "0.00")
                ElseIf decimalPlaces = 3 Then
                    s = Format(value, "0.000")
                End If
                ' The last label reads "Max" for bands; for a stretched ramp it gets a ">" prefix
                ' only when the shared setting asks for it and the breaks are fixed rather than
                ' regenerated.
                If ind = positions.Count - 1 Then
                    If Me.IsStretchedRamp = False Then
                        s = "Max"
                    ElseIf SharedData.ShowGreaterThanInLegend = True And Me.RegenerateForScreen = False Then
                        s = ">" & s
                    Else
                        'Do nothing since the top of the last range is the true max
                    End If
                Else
                    'Just leave the number as is.
                End If

                ' Text is centered on the tick and starts 6 pixels below the rectangle, where the
                ' tick ends.
                g.DrawString(s, font, Brushes.Black, lineX, rect.Bottom + 6, strfor)
                g.DrawLine(Pens.Black, lineX, rect.Bottom, lineX, rect.Bottom + 6)
            End If
        Next
        If disposeFont Then font.Dispose()
    End Sub
    ''' <summary>
    ''' Unlike the horizontal version, label positions follow the ramp type and the number format
    ''' comes from GetStringFormat; a supplied valueToStringShim replaces the whole label, including
    ''' "Max" or the "&gt;" prefix.
    ''' </summary>
    Public Sub PlotLegendValuesVertical(g As IGraphics, ByVal rect As Rectangle, Optional font As Font = Nothing, Optional fontHeight As Integer = 8, Optional valueToStringShim As Func(Of Double, String) = Nothing) Implements ISurfaceFill.PlotLegendValuesVertical
        Dim disposeFont = False
        If font Is Nothing Then
            font = New Font("Arial", fontHeight, FontStyle.Regular, GraphicsUnit.Point)
            disposeFont = True
        End If
        Dim strfor As New StringFormat()
        Dim positions() As Single = Me.ColorScale.GetPositions(Me.IsStretchedRamp)
        strfor.Alignment = StringAlignment.Far
        ' Declared outside the loop so positions beyond the break count repeat the previous value.
        Dim value As Double
        For ind As Integer = 0 To positions.Count - 1
            If ind < Me.Values.Count Then value = Me.GetMostRecentValuesForDisplay(ind)
            If System.Math.Abs(value) = Double.MaxValue Then
                'Do nothing we're in river data mesh where the first and last colors are placeholders only
            Else
                ' Positions are read in reverse, so the first value takes the last position; with
                ' positions rising from 0 to 1 that puts low values at the bottom, matching the
                ' color bar.
                Dim lineY As Integer = rect.Top + (rect.Height - 1) * positions(positions.Count - ind - 1)
                Dim s As String
                s = Format(value, Me.GetStringFormat)
                If ind = positions.Count - 1 Then
                    If Me.IsStretchedRamp = False Then
                        s = "Max"
                    ElseIf SharedData.ShowGreaterThanInLegend = True And Me.RegenerateForScreen = False Then
                        s = ">" & s
                    Else
                        'Do nothing since the top of the last range is the true max
                    End If
                Else
                    'Just leave the number as is.
                End If
                If valueToStringShim IsNot Nothing Then
                    s = valueToStringShim(value)
                End If
                ' Right-aligned to end at the tick's left tip, and raised 7 pixels to sit about
                ' level with the tick.
                g.DrawString(s, font, Brushes.Black, rect.Left - 6, lineY - 7, strfor)
                g.DrawLine(Pens.Black, rect.Left, lineY, rect.Left - 6, lineY)
            End If
        Next
        If disposeFont Then font.Dispose()
    End Sub

    ''' <summary>
    ''' Leaves height unchanged.
    ''' </summary>
    Public Sub ModifyGivenBackgroundRectangleVertical(ByRef height As Integer) Implements ISurfaceFill.ModifyGivenBackgroundRectangleVertical
        'We don't need additional height for vertical legends
    End Sub
    ''' <summary>
    ''' Picks decimals from the magnitude of MaxValue alone; e.g. 0.5 gives "0.000" and 250 gives
    ''' "##0.0".
    ''' </summary>
    Public Function GetStringFormat_OLD() As String
        Dim stringFormat As String
        If System.Math.Abs(Me.MaxValue) <= 1 Then
            stringFormat = "0.000"
        ElseIf System.Math.Abs(Me.MaxValue) < 10 Then
            stringFormat = "0.00"
        ElseIf System.Math.Abs(Me.MaxValue) < 100 Then
            stringFormat = "#0.0"
        ElseIf System.Math.Abs(Me.MaxValue) < 1000 Then
            stringFormat = "##0.0"
        Else
            stringFormat = "###0.0"
        End If
        Return stringFormat
    End Function

    Public Function GetStringFormat() As String Implements ISurfaceFill.GetStringFormat

        ' Min and max are the first and last display breaks, which assumes they are in ascending
        ' order.
        Dim locMaxValue As Double = Me.GetMostRecentValuesForDisplay.Last
        Dim locMinValue As Double = Me.GetMostRecentValuesForDisplay.First

        Dim allIntegers As Boolean = True
        ' The integer check runs over the stored Values, not the display breaks, so regenerated
        ' breaks do not affect it.
        For i = 0 To Me.Values.Count - 1
            ' Values outside the Integer range count as non-integers so that CInt is not reached for
            ' them.
            If Me.Values(i) > Integer.MaxValue OrElse Me.Values(i) < Integer.MinValue OrElse Me.Values(i) <> CInt(Me.Values(i)) Then
                allIntegers = False
                Exit For
            End If
        Next

        Return GetStringFormatFromLocalMinMax(locMinValue, locMaxValue, allIntegers)

    End Function

    ''' <summary>
    ''' The integer-part pattern follows the magnitude of localMax; decimals are added only when the
    ''' breaks are not all integers, and fewer are added as the span widens. E.g. min 100, max 105.5
    ''' gives "##0.00"; min 0, max 250 gives "##0" with no decimals.
    ''' </summary>
    Friend Shared Function GetStringFormatFromLocalMinMax(localMin As Double, localMax As Double, allIntegers As Boolean) As String
        Dim stringFormat As String
        If System.Math.Abs(localMax) <= 1 Then
            stringFormat = "0"
        ElseIf System.Math.Abs(localMax) < 10 Then
            stringFormat = "0"
        ElseIf System.Math.Abs(localMax) < 100 Then
            stringFormat = "#0"
        ElseIf System.Math.Abs(localMax) < 1000 Then
            stringFormat = "##0"
        Else
            stringFormat = "###0"
        End If

        If allIntegers = False Then

            Dim valueDiff = (localMax - localMin)
            If valueDiff <= 1 Then
                stringFormat = stringFormat & ".000"
            ElseIf valueDiff < 10 Then
                stringFormat = stringFormat & ".00"
            ElseIf valueDiff < 100 Then
                stringFormat = stringFormat & ".0"
            End If
        End If
        Return stringFormat
    End Function


#End Region

    ''' <summary>
    ''' Boxed first and last raw breaks; needs the tables to have been built.
    ''' </summary>
    Public Sub GetMaxMin(ByRef minValue As Object, ByRef maxValue As Object) Implements ISurfaceFill.GetMaxMin
        minValue = Me.MinValue
        maxValue = Me.MaxValue
    End Sub

    Public Function Matches(other As ISurfaceFill) As Boolean Implements ISurfaceFill.Matches
        Return Me.Matches(TryCast(other, InterpolatedSurfaceFill))
    End Function

    ''' <summary>
    ''' Compares settings rather than identity: ramp type, regeneration, colors, dataset flag and
    ''' alpha, plus breaks only when UseDatasetMinMax is False, since dataset limits replace them. A
    ''' fill of another type arrives here as Nothing and never matches.
    ''' </summary>
    Public Function Matches(other As InterpolatedSurfaceFill) As Boolean
        ' Equals is not overridden in this class, so this is a reference check that short-circuits
        ' comparing a fill with itself.
        If Me.Equals(other) Then Return True
        If other Is Nothing Then Return False
        If Me.IsStretchedRamp <> other.IsStretchedRamp Then Return False
        If Me.RegenerateForScreen <> other.RegenerateForScreen Then Return False
        If Not Me.ColorScale.Matches(other.ColorScale) Then Return False

        If Me.UseDatasetMinMax <> other.UseDatasetMinMax Then Return False
        If Not UseDatasetMinMax AndAlso Not Me.Values.CollectionEquals(other.Values) Then Return False
        If Me.Alpha <> other.Alpha Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Writes one element with every setting as an attribute; colors and breaks go through the
    ''' array-to-text helpers, and alpha is stored as the fill's byte rather than per color.
    ''' </summary>
    Public Function XMLSave(doc As XmlDocument) As XmlElement Implements ISurfaceFill.XMLSave
        Dim sfillNode As XmlElement = doc.CreateElement(SurfaceFillTag)
        sfillNode.SetAttribute(ColorsTag, Utilities.Form.ArrayToCSS(Me.ColorScale.Colors.ToArray))
        sfillNode.SetAttribute(ValuesTag, Utilities.Form.ArrayToCSS(Me.Values))
        sfillNode.SetAttribute(StretchedTag, IsStretchedRamp.ToString)
        sfillNode.SetAttribute(AlphaTag, _alpha.ToString)
        sfillNode.SetAttribute(DatasetMinMaxTag, UseDatasetMinMax.ToString)
        sfillNode.SetAttribute(RegenerateForScreenTag, Me.RegenerateForScreen.ToString)
        Return sfillNode
    End Function
    ''' <summary>
    ''' Returns Nothing when the fill matches base, so callers only store fills that differ from it.
    ''' </summary>
    Public Function XMLSaveIfDifferent(doc As XmlDocument, base As ISurfaceFill) As XmlElement Implements ISurfaceFill.XMLSaveIfDifferent
        If Me.Matches(base) Then Return Nothing
        Return XMLSave(doc)
    End Function

    ''' <summary>
    ''' Missing colors or breaks, a null node, or any exception fall back to DefaultFill's scale,
    ''' breaks and ramp type, leaving alpha, regeneration and the dataset flag as they were; the
    ''' Finally block rebuilds the tables on every path.
    ''' </summary>
    Public Sub XMLLoad(sfillNode As XmlElement) Implements ISurfaceFill.XMLLoad
        ' The fallback breaks are the same array instance as DefaultFill's, not a copy, so
        ' changing them would also change the default.
        Dim defaultAction As Action = Sub()
                                          Me._ColorScale = InterpolatedSurfaceFill.DefaultFill.ColorScale
                                          Me._ColorValues = InterpolatedSurfaceFill.DefaultFill.Values
                                          Me.IsStretchedRamp = InterpolatedSurfaceFill.DefaultFill.IsStretchedRamp
                                      End Sub
        Try
            If sfillNode Is Nothing Then
                defaultAction.Invoke()
                Exit Sub
            End If

            Dim colorsCSS As String = Utilities.XML.StringAttribute(sfillNode, ColorsTag, "")
            If String.IsNullOrEmpty(colorsCSS) Then
                defaultAction.Invoke()
                Exit Sub
            End If

            Dim valuesCSS As String = Utilities.XML.StringAttribute(sfillNode, ValuesTag, "")
            If String.IsNullOrEmpty(valuesCSS) Then
                defaultAction.Invoke()
                Exit Sub
            End If

            ' All attributes are parsed before any field is assigned, so a parse failure leaves
            ' the fields untouched before the fallback runs.
            Dim cs As New ColorScale(Utilities.Form.CSSToColorArray(colorsCSS), "")
            Dim stretched As Boolean = Utilities.XML.BooleanAttribute(sfillNode, StretchedTag, True)
            Dim vals As Double() = Utilities.Form.CSSToDoubleArray(valuesCSS)
            Dim regenForScreen As Boolean = Utilities.XML.BooleanAttribute(sfillNode, RegenerateForScreenTag, False)
            Dim s_alpha As Byte = Utilities.XML.ByteAttribute(sfillNode, AlphaTag, 255)
            Dim useDatasetMinMax As Boolean = Utilities.XML.BooleanAttribute(sfillNode, DatasetMinMaxTag, False)

            Me._ColorScale = cs
            ' Breaks are taken as stored, without the constructor's resampling when their count
            ' differs from the color count.
            Me._ColorValues = vals
            Me.IsStretchedRamp = stretched
            Me._RegenerateForScreen = regenForScreen
            ' Alpha is set after colors, breaks and ramp type, so if it changed, the rebuild it
            ' triggers already sees the new data; Finally rebuilds again regardless.
            Me.Alpha = s_alpha
            Me._UseDatasetMinMax = useDatasetMinMax
        Catch ex As Exception
            defaultAction.Invoke()
        Finally
            CreateColorsArray()
        End Try


    End Sub
    ''' <summary>
    ''' Looks for a child element named by SurfaceFillTag; without one, the given base instance
    ''' itself is returned, not a copy.
    ''' </summary>
    Public Shared Function XMLLoad(parentNode As XmlNode, base As InterpolatedSurfaceFill) As InterpolatedSurfaceFill
        'Check for presence of surfacefill node
        Dim sfillNode As XmlNode = parentNode.SelectSingleNode(SurfaceFillTag)
        If sfillNode Is Nothing Then Return base
        Dim sfill As New InterpolatedSurfaceFill
        sfill.XMLLoad(CType(sfillNode, XmlElement))
        Return sfill
    End Function

    ''' <summary>
    ''' For importer from 5.0 to 6.0
    ''' </summary>
    Public Shared Function TryXMLLoad_5_0(parentNode As XmlNode, ByRef sfill As InterpolatedSurfaceFill) As Boolean
        ' Goes through the constructor instead of XMLLoad, so breaks whose count differs from the
        ' colors are resampled and UseDatasetMinMax is always False. Any failure returns False
        ' with sfill left as it was passed in.
        Try
            Dim sfillNode As XmlNode = parentNode.SelectSingleNode(SurfaceFillTag)
            If sfillNode Is Nothing Then Return False

            Dim colorsCSS As String = Utilities.XML.StringAttribute(sfillNode, ColorsTag, "")
            If String.IsNullOrEmpty(colorsCSS) Then Return False

            Dim valuesCSS As String = Utilities.XML.StringAttribute(sfillNode, ValuesTag, "")
            If String.IsNullOrEmpty(valuesCSS) Then Return False

            Dim cs As New ColorScale(Utilities.Form.CSSToColorArray(colorsCSS), "")
            Dim stretched As Boolean = Utilities.XML.BooleanAttribute(sfillNode, StretchedTag, True)
            Dim regenForScreen As Boolean = Utilities.XML.BooleanAttribute(sfillNode, RegenerateForScreenTag, False)
            Dim s_alpha As Byte = Utilities.XML.ByteAttribute(sfillNode, AlphaTag, 255)
            Dim vals As Double() = Utilities.Form.CSSToDoubleArray(valuesCSS)
            sfill = New InterpolatedSurfaceFill(cs, vals, stretched, regenForScreen, s_alpha, False)

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
