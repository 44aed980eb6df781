' Colours raster data by mapping each value onto a colour scale whose colours are pinned to an
' ascending list of colour values, one value per colour. The constructors set the scale, values
' and ramp mode, then CreateColorsArray expands them into a block of 256 lookup entries for each
' bin. Color, ColorARGB and the legend drawers all read those tables, so any change to the scale,
' values or mode must rebuild them, which also drops the cached legend image. ParallelPaint turns
' a grid of values into ARGB pixels, either directly or through a temporary fill refitted to the
' grid's own histogram, and keeps that fill's values for the legend labels. The fill round-trips
' through a SurfaceFill XML element and implements ISurfaceFill by delegating to these members.
Imports System.Drawing
Imports System.Xml

Public Class SurfaceFill
    Implements ISurfaceFill

    'RAS Mapper 2D Data Colormap

#Region "Properties"

    ''' <summary>
    ''' When True, ParallelPaint ignores the stored colour values and refits a fill to each grid it
    ''' paints.
    ''' </summary>
    Public ReadOnly Property RegenerateForScreen As Boolean
        Get
            Return _RegenerateForScreen
        End Get
    End Property

    ''' <summary>
    ''' Setting it changes this fill in place (as ISurfaceFill allows): the scale takes the alpha, so
    ''' XMLSave keeps it, and the colour tables are rebuilt.
    ''' </summary>
    Public Property Alpha() As Byte Implements ISurfaceFill.Alpha
        Get
            Return _Alpha
        End Get
        Set(value As Byte)
            ' Changes this instance, unlike GetModified(alpha). XMLLoad can return the shared
            ' DefaultFill, so setting Alpha on that result changes the default for every holder of
            ' it.
            _ColorScale = _ColorScale.GetModified(value)
            _Alpha = value
            CreateColorsArray()
        End Set
    End Property

    Public ReadOnly Property ColorScale As ColorScale Implements ISurfaceFill.ColorScale
        Get
            Return _ColorScale
        End Get
    End Property

    Public ReadOnly Property ColorValues() As Double()
        Get
            Return _ColorValues
        End Get
    End Property

    ''' <summary>
    ''' Reads the raw table, whose first and last entries are the first and last colour values once
    ''' CreateColorsArray has run. With a single colour or value, both MinValue and MaxValue are
    ''' ColorValues(0).
    ''' </summary>
    Public ReadOnly Property MinValue As Double
        Get
            Return _rawInterpVals.First
        End Get
    End Property

    Public ReadOnly Property MaxValue As Double
        Get
            Return _rawInterpVals.Last
        End Get
    End Property

    Public ReadOnly Property IsStretchedRamp() As Boolean
        Get
            Return _IsStretchedRamp
        End Get
    End Property

#End Region

#Region "Private Variables"

    ''' <summary>
    ''' Most frequent default fill type used when first opening data.
    ''' Range of [0, 100], Stretched Ramp
    ''' </summary>
    Public Shared DefaultFill As SurfaceFill = New SurfaceFill(ColorScales.Interpolation, New Double() {0, 100}, True, False)

#End Region

#Region "Public Constructors"

    ''' <summary>
    ''' Alpha is taken from the first colour only. CreateColorsArray then applies it to every table
    ''' entry, overriding the alpha of the other colours.
    ''' </summary>
    Public Sub New(cs As ColorScale, values As Double(), Optional isStretched As Boolean = True, Optional regenForScreen As Boolean = False)
        If cs Is Nothing Then Throw New ArgumentNullException("ColorScale is null")
        If values.IsNullOrEmpty() Then Throw New ArgumentException("Values is null or empty")

        _Alpha = cs.Colors.First.A
        _ColorScale = cs
        _IsStretchedRamp = isStretched

        ' A value count equal to the colour count is copied as is. Otherwise, for example {0, 100}
        ' with a five-colour scale, the values feed a histogram spanning 0 to 100, and
        ' MakeValuesArray draws five quantiles from it.
        If values.Count = Me.ColorScale.Colors.Count Then
            'The provided values are probably what we want
            _ColorValues = values.ToArray
        Else
            'We don't have the exact number of values we need - build it from a histogram
            'Need to populate the histogram
            Dim histo As New Histogram(values.Min, values.Max)
            histo.AddQuantiles(1, Array.AsReadOnly(values))
            _ColorValues = MakeValuesArray(histo)
        End If

        Me._RegenerateForScreen = regenForScreen
        ' Must come last, because it reads _Alpha, _ColorScale, _ColorValues and _IsStretchedRamp.
        CreateColorsArray()
    End Sub

    ''' <summary>
    ''' Values always come from the histogram's quantiles, one per colour. ParallelPaint builds its
    ''' refitted temporary fill this way.
    ''' </summary>
    Public Sub New(cs As ColorScale, histogram As Histogram, Optional isStretched As Boolean = True, Optional regenForScreen As Boolean = False)
        If cs Is Nothing Then Throw New ArgumentNullException("ColorScale is null")
        If histogram Is Nothing Then Throw New ArgumentNullException("Histogram is null")

        _Alpha = cs.Colors.First.A
        _ColorScale = cs
        _IsStretchedRamp = isStretched
        _ColorValues = MakeValuesArray(histogram)

        Me._RegenerateForScreen = regenForScreen
        CreateColorsArray()
    End Sub

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' These builders return new fills and leave this one unchanged. In contrast, the Alpha and
    ''' SurfaceFillType setters change the fill in place.
    ''' </summary>
    Public Function ModifyRegenrate(shouldRegenForScreen As Boolean) As SurfaceFill
        Return New SurfaceFill(Me.ColorScale, Me.ColorValues, Me.IsStretchedRamp, shouldRegenForScreen)
    End Function

    Public Function GetModified(isStretched As Boolean) As SurfaceFill
        Return New SurfaceFill(Me.ColorScale, Me.ColorValues, isStretched, Me.RegenerateForScreen)
    End Function

    ''' <summary>
    ''' If the new scale has a different colour count, the old values no longer line up one per
    ''' colour. The constructor then resamples them through a histogram of their min to max range.
    ''' </summary>
    Public Function GetModified(newCS As ColorScale) As SurfaceFill
        Return New SurfaceFill(newCS, Me.ColorValues, Me.IsStretchedRamp, Me.RegenerateForScreen)
    End Function

    Public Function GetModified(alpha As Byte) As SurfaceFill
        Return New SurfaceFill(Me.ColorScale.GetModified(alpha), Me.ColorValues, Me.IsStretchedRamp, Me.RegenerateForScreen)
    End Function

    ''' <summary>
    ''' The isStretched argument is separate from IsStretchedRamp. Stretched output lists each
    ''' value. Banded output lists ranges, so values {0, 50, 100} give "0 - 50,50 - 100,&gt; 100",
    ''' with the units after each entry when withUnits is set.
    ''' </summary>
    Public Sub GetCSV(ByRef valsCSV As String, ByRef rgbaCSV As String, Optional ByVal withUnits As Boolean = False, Optional ByVal isStretched As Boolean = False)
        Dim valsStr As String = ""
        Dim rgbaStr As String = ""

        If isStretched Then
            For Each val As Double In ColorValues
                valsStr += val.ToString
                If withUnits Then
                    valsStr &= " " & SharedData.ShortLengthUnits
                End If
                valsStr &= ","
            Next
        Else
            Dim last = ColorValues.First
            For i = 1 To ColorValues.Count - 1
                valsStr &= last.ToString & " - " & ColorValues(i).ToString
                If withUnits Then
                    valsStr &= " " & SharedData.ShortLengthUnits
                End If
                valsStr &= ","
                last = ColorValues(i)
            Next
            valsStr &= "> " & last.ToString
            If withUnits Then
                valsStr &= " " & SharedData.ShortLengthUnits
            End If
            valsStr &= ","
        End If


        ' Drops the trailing comma. Both branches always append at least one entry, so the string
        ' is never empty here.
        valsStr = valsStr.Remove(valsStr.Count - 1)

        ' Four numbers per scale colour in R, G, B, A order, so a two-colour scale gives eight
        ' numbers. Alpha comes from the scale's colours, not from _Alpha.
        For Each c As Color In Me.ColorScale.Colors
            rgbaStr &= c.R.ToString & ","
            rgbaStr &= c.G.ToString & ","
            rgbaStr &= c.B.ToString & ","
            rgbaStr &= c.A.ToString & ","
        Next
        rgbaStr = rgbaStr.Remove(rgbaStr.Count - 1)

        valsCSV = valsStr
        rgbaCSV = rgbaStr
    End Sub

    ''' <summary>
    ''' BinarySearch needs _interpolationValues in ascending order. A miss returns the complement of
    ''' the first larger entry's index, so a value between entries takes the upper one, and values
    ''' past the end clamp to the last entry. For example, with table {0, 10, 20}, 15 gives index 2
    ''' and 25 gives 3, which is clamped to 2.
    ''' </summary>
    Public Function Color(value As Double) As Color
        Dim index = Array.BinarySearch(_interpolationValues, value)
        If (index < 0) Then
            index = Not index
            If (index = _interpolationValues.Length) Then
                index -= 1
            End If
        End If
        Return Me._interpolationColors(index)
    End Function

    ''' <summary>
    ''' Finds the bin from the raw colour values, then indexes into that bin's block of 256 table
    ''' entries. It reads the tables without changing them, so ParallelPaint calls it from several
    ''' chunks at once.
    ''' </summary>
    Public Function ColorARGB(value As Double) As Integer
        'Find the smallest value greater than the data
        If value <= Me._rawInterpVals(0) Then
            ' Values at or below the first colour value get the first entry. A one-entry table
            ' always ends here or at the final Last.
            Return Me._interpolationColorsARGB(0)
        End If

        For i = 1 To Me._rawInterpVals.Length - 1
            'Compare data to the upper and lower raw values to put 
            'it in the correct bin
            If Me._rawInterpVals(i) >= value Then

                'Find out our actual values
                Dim vi As Double = Me._rawInterpVals(i)
                Dim vi_1 As Double = Me._rawInterpVals(i - 1)

                'Find the difference between the actual values
                'Returns 0-1. 0 = less in score, 1 = more in score
                'Note:  This relies on the fact that all CSs must have bins
                'with 256 increments.
                Dim dif As Single = CSng((value - vi_1) / (vi - vi_1))

                'Find out our interpolation value (0-255 difference)
                Dim num As Integer = CInt(256 * (i - 1 + dif))

                ' In stretched mode the top value itself gives num = 512, one past the table, so
                ' it takes the last entry. In banded mode 512 lands inside the appended top-colour
                ' block.
                If num >= Me._interpolationColorsARGB.Count Then
                    'This got really big!!
                    Return Me._interpolationColorsARGB.Last
                Else
                    Return Me._interpolationColorsARGB(num)
                End If

            End If


        Next
        ' Values above the top colour value never satisfy the test, so they get the last entry.
        Return Me._interpolationColorsARGB.Last
    End Function

    ''' <summary>
    ''' Returns the refitted values only after a ParallelPaint has run with RegenerateForScreen set.
    ''' Before that, and when regeneration is off, it returns the stored colour values.
    ''' </summary>
    Public Function GetMostRecentValuesForDisplay() As Double()
        If Me.RegenerateForScreen Then
            If Me._recentlyComputedHistoValues IsNot Nothing Then
                Return Me._recentlyComputedHistoValues
            End If
        End If
        Return Me.ColorValues
    End Function

    Public Sub ParallelPaint(nodata As Single, values() As Single, outputColorBuf() As Integer) Implements ISurfaceFill.ParallelPaint
        If Me.RegenerateForScreen Then
            ' One histogram bin per gap between colours. The temporary fill is built with
            ' regeneration off, so its ParallelPaint takes the Else branch instead of recursing.
            ' Its values are then kept for the legend labels and string format.
            Dim histo As Histogram = Histogram.ComputeFrom(values, Me._rawInterpVals.Length - 1, True)
            Dim s As New SurfaceFill(Me.ColorScale, histo, Me.IsStretchedRamp, False)
            s.ParallelPaint(nodata, values, outputColorBuf)
            Me._recentlyComputedHistoValues = s.ColorValues.ToArray
        Else
            ' SmartFor splits the indices into start–finish chunks, and each index is written only
            ' inside its own chunk. Cells equal to nodata are skipped, so the buffer keeps
            ' whatever it held there.
            Utility.Parallel.SmartFor(values.Count, Sub(start, finish)
                                                        For i As Integer = start To finish
                                                            If values(i) <> nodata Then
                                                                outputColorBuf(i) = Me.ColorARGB(values(i))
                                                            End If
                                                        Next
                                                    End Sub, 4000)
        End If
    End Sub

    Public Function ComputeBitmap(nodata As Single, values As Single(), width As Integer, height As Integer) As Bitmap
        ' A new Integer array starts at zero, so nodata cells reach the bitmap as ARGB 0, which is
        ' fully transparent.
        Dim imgArray(values.Count - 1) As Integer
        ParallelPaint(nodata, values, imgArray)
        Dim bmp As New Bitmap(width, height)
        Utility.Drawing.CopyARGBsToBitmap(imgArray, bmp)
        Return bmp

    End Function

    ''' <summary>
    ''' Draws the horizontal ramp at the origin. This also replaces the cached legend image with one
    ''' of this size and orientation.
    ''' </summary>
    Public Function PlotIcon(width As Integer, height As Integer) As Bitmap
        Dim bmp As New Bitmap(width, height)
        Dim gr As Graphics = Graphics.FromImage(bmp)
        PlotLegend(gr, 0, 0, width, height)
        gr.Dispose()
        Return bmp
    End Function

    Public Sub PlotLegend(g As Graphics, rect As Rectangle, Optional horizontal As Boolean = True)
        If horizontal Then
            PlotLegend(g, rect.X, rect.Y, rect.Width, rect.Height)
        Else
            PlotLegendColorsVertical(g, rect.X, rect.Y, rect.Width, rect.Height)
        End If
    End Sub

    Public Sub PlotLegendColorsVertical(gNode As Graphics, x As Integer, y As Integer, width As Integer, height As Integer)
        ' The cached image is rebuilt only when the size or orientation changes or CreateColorsArray
        ' clears it. A matching size and orientation reuses it as is.
        If _legendBmp Is Nothing OrElse Not _legendIsVertical OrElse _legendBmp.Width <> width OrElse _legendBmp.Height <> height Then
            _legendBmp = New Bitmap(width, height)
            _legendIsVertical = True
            Dim gr As Graphics = Graphics.FromImage(_legendBmp)
            ' A one-entry table, from a single colour or value, is drawn as a solid block of the
            ' first scale colour instead.
            If _interpolationColors IsNot Nothing AndAlso _interpolationColors.Count > 1 Then
                Dim p As New Pen(_interpolationColors(0), 1)
                Dim leftPos As Integer = 1
                Dim rightPos As Integer = width - 2
                Dim h As Single = height - 2
                For i As Integer = 1 To CInt(h)
                    'Top of the legend is the highest color
                    Dim index As Integer = CInt((1 - i / h) * (_interpolationColors.Count - 1))
                    p.Color = _interpolationColors(index)
                    gr.DrawLine(p, leftPos, i, rightPos, i)
                Next
                p.Dispose()
            Else
                Dim b As New SolidBrush(Me.ColorScale.Colors.First)
                gr.FillRectangle(b, 1, 1, width - 2, height - 2)
                b.Dispose()
            End If
            ' The border covers the outermost pixels, which the line loop leaves untouched.
            gr.DrawRectangle(Pens.Black, 0, 0, width - 1, height - 1)
            gr.Dispose()
        End If
        gNode.DrawImageUnscaled(_legendBmp, x, y)
    End Sub

    Public Sub PlotLegend(gNode As Graphics, x As Integer, y As Integer, width As Integer, height As Integer)
        ' Shares the cache with the vertical legend, so alternating the two orientations rebuilds
        ' the image on every call.
        If _legendBmp Is Nothing OrElse _legendIsVertical OrElse _legendBmp.Width <> width OrElse _legendBmp.Height <> height Then
            _legendBmp = New Bitmap(width, height)
            _legendIsVertical = False
            Dim gr As Graphics = Graphics.FromImage(_legendBmp)
            If _interpolationColors IsNot Nothing AndAlso _interpolationColors.Count > 1 Then
                Dim p As New Pen(_interpolationColors(0), 1)
                Dim topPos As Integer = 1
                Dim bottomPos As Integer = height - 2
                Dim w As Single = width - 2
                For i As Integer = 1 To width - 2
                    ' With width 100, w is 98 and 512 entries: column 1 takes CInt(511 / 98) = 5
                    ' and column 98 takes entry 511, so values rise left to right.
                    Dim index As Integer = CInt(i / w * (_interpolationColors.Count - 1))
                    p.Color = _interpolationColors(index)
                    gr.DrawLine(p, i, topPos, i, bottomPos)
                Next
                p.Dispose()
            Else
                Dim b As New SolidBrush(Me.ColorScale.Colors.First)
                gr.FillRectangle(b, 1, 1, width - 2, height - 2)
                b.Dispose()
            End If
            gr.DrawRectangle(Pens.Black, 0, 0, width - 1, height - 1)
            gr.Dispose()
        End If
        gNode.DrawImageUnscaled(_legendBmp, x, y)
    End Sub

    Public Sub PlotLegendValues(g As Graphics, rect As Rectangle, Optional horizontal As Boolean = True, Optional fontHeight As Integer = 8)
        If horizontal Then
            PlotLegendValuesHorizontal(g, rect, fontHeight)
        Else
            PlotLegendValuesVertical(g, rect, fontHeight)
        End If
    End Sub

    Public Sub PlotLegendValuesVertical(g As Graphics, rect As Rectangle, font As Font, Optional valueToStringShim As Func(Of Double, String) = Nothing)
        Dim sf As New StringFormat()
        ' The position fractions are scaled by rect.Height - 1, so each label and tick sits at its
        ' colour's place along the ramp.
        Dim positions As Single() = Me.ColorScale.GetPositions(Me.IsStretchedRamp)
        sf.Alignment = StringAlignment.Far

        'Number of decimals depends on the magnitude of the top value
        Dim val As Double = Me.ColorValues(Me.ColorValues.Count - 1)
        Dim decimals As Integer = 0
        If val <= 1 Then
            decimals = 3
        ElseIf val < 10 Then
            decimals = 2
        Else
            decimals = 1
        End If

        For i As Integer = 0 To positions.Count - 1
            ' Positions can outnumber values. Extra positions reuse the last value read, and in
            ' banded mode the last position is relabelled "Max".
            If i < Me.ColorValues.Count Then
                val = GetMostRecentValuesForDisplay()(i)
            End If
            ' Values of plus or minus Double.MaxValue get no label or tick.
            If Math.Abs(val) <> Double.MaxValue Then
                ' The index is reversed, so value 0 takes the last position fraction.
                Dim yPos As Integer = CInt(rect.Top + (rect.Height - 1) * positions(positions.Count - i - 1))
                Dim label As String = Format(val, "0")
                If decimals = 1 Then
                    label = Format(val, "0.0")
                ElseIf decimals = 2 Then
                    label = Format(val, "0.00")
                ElseIf decimals = 3 Then
                    label = Format(val, "0.000")
                End If
                If Not Me.IsStretchedRamp AndAlso i = positions.Count - 1 Then
                    label = "Max"
                End If
                ' The shim replaces every label, including "Max".
                If valueToStringShim IsNot Nothing Then
                    label = valueToStringShim(val)
                End If
                ' The far-aligned text ends 6 px left of the rectangle and is raised 7 px to sit
                ' beside the 6 px tick.
                g.DrawString(label, font, Brushes.Black, rect.Left - 6, yPos - 7, sf)
                g.DrawLine(Pens.Black, rect.Left, yPos, rect.Left - 6, yPos)
            End If
        Next
        sf.Dispose()
    End Sub

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Same layout as the public overload, but it uses its own Arial font of fontHeight points,
    ''' disposed at the end, and has no label shim.
    ''' </summary>
    Private Sub PlotLegendValuesVertical(g As Graphics, rect As Rectangle, fontHeight As Integer)
        Dim labelFont As New Font("Arial", fontHeight, FontStyle.Regular, GraphicsUnit.Point)
        Dim sf As New StringFormat()
        Dim positions As Single() = Me.ColorScale.GetPositions(Me.IsStretchedRamp)
        sf.Alignment = StringAlignment.Far

        'Number of decimals depends on the magnitude of the top value
        Dim val As Double = Me.ColorValues(Me.ColorValues.Count - 1)
        Dim decimals As Integer = 0
        If val <= 1 Then
            decimals = 3
        ElseIf val < 10 Then
            decimals = 2
        Else
            decimals = 1
        End If

        For i As Integer = 0 To positions.Count - 1
            If i < Me.ColorValues.Count Then
                val = GetMostRecentValuesForDisplay()(i)
            End If
            If Math.Abs(val) <> Double.MaxValue Then
                Dim yPos As Integer = CInt(rect.Top + (rect.Height - 1) * positions(positions.Count - i - 1))
                Dim label As String = Format(val, "0")
                If decimals = 1 Then
                    label = Format(val, "0.0")
                ElseIf decimals = 2 Then
                    label = Format(val, "0.00")
                ElseIf decimals = 3 Then
                    label = Format(val, "0.000")
                End If
                If Not Me.IsStretchedRamp AndAlso i = positions.Count - 1 Then
                    label = "Max"
                End If
                g.DrawString(label, labelFont, Brushes.Black, rect.Left - 6, yPos - 7, sf)
                g.DrawLine(Pens.Black, rect.Left, yPos, rect.Left - 6, yPos)
            End If
        Next
        labelFont.Dispose()
        sf.Dispose()
    End Sub

    Private Sub PlotLegendValuesHorizontal(g As Graphics, rect As Rectangle, Optional fontHeight As Integer = 8)
        Dim labelFont As New Font("Arial", fontHeight, FontStyle.Regular, GraphicsUnit.Point)
        Dim sf As New StringFormat()
        ' Always uses the stretched positions and two decimals, whatever the ramp mode. Labels are
        ' centred 6 px below the rectangle, under a 4 px tick.
        Dim positions As Single() = Me.ColorScale.GetPositions(True)
        sf.Alignment = StringAlignment.Center
        Dim val As Double
        For i As Integer = 0 To positions.Count - 1
            If i < Me.ColorValues.Count Then
                val = GetMostRecentValuesForDisplay()(i)
            End If
            If Math.Abs(val) <> Double.MaxValue Then
                Dim xPos As Integer = CInt(rect.Left + (rect.Width - 1) * positions(i))
                Dim label As String = Format(val, "0.00")
                g.DrawString(label, labelFont, Brushes.Black, xPos, rect.Bottom + 6, sf)
                g.DrawLine(Pens.Black, xPos, rect.Bottom, xPos, rect.Bottom + 4)
            End If
        Next
        labelFont.Dispose()
        sf.Dispose()
    End Sub

    ''' <summary>
    ''' Asks for as many quantiles as the scale has colours, so the values line up one per colour.
    ''' </summary>
    Private Function MakeValuesArray(histogram As Histogram) As Double()
        'Default - evenly space values between min and max
        Return histogram.ComputeQuantiles(Me.ColorScale.Colors.Count) 'Evenly space values between min and max
    End Function

    ''' <summary>
    ''' Given the values, color scale, etc., create arrays indicating the values which can be plotted 
    ''' to full definition, as well as the colors to plot with.  
    ''' </summary>
    Private Sub CreateColorsArray()
        'Build up the Logical an Physical arrays
        If Me.ColorScale.Colors.Count = 1 OrElse Me.ColorValues.Count = 1 Then
            ' One colour or one value: every table holds a single entry of the first scale colour
            ' with _Alpha, so Color and ColorARGB return it for any value.
            Dim ncVal As Color = Drawing.Color.FromArgb(_Alpha, Me.ColorScale.Colors.First)
            _interpolationValues = New Double() {0.0}
            _interpolationColors = New Color() {ncVal}
            _interpolationColorsARGB = New Integer() {ncVal.ToArgb}
            _interpolationValues(0) = Me.ColorValues(0)
            _interpolationColors(0) = ncVal
            _interpolationColorsARGB(0) = ncVal.ToArgb
            _rawColorVals = New Color() {ncVal}
            _rawInterpVals = New Double() {0.0}
            _rawInterpVals(0) = Me.ColorValues(0)
            _rawColorVals(0) = ncVal
        Else
            'Size the values
            Dim listSize As Integer = (Me.ColorScale.Colors.Count - 1) * 256
            If Not Me.IsStretchedRamp Then
                listSize += 256
            End If

            ' Array.Resize allocates the array when the field is still Nothing.
            Array.Resize(_interpolationValues, listSize)
            Array.Resize(_interpolationColors, listSize)
            Array.Resize(_interpolationColorsARGB, listSize)
            Array.Resize(_rawColorVals, Me.ColorScale.Colors.Count)
            Array.Resize(_rawInterpVals, Me.ColorScale.Colors.Count)

            'Index for our array
            Dim num As Integer = 0
            'loop through values
            For i As Integer = 1 To Me.ColorScale.Colors.Count - 1
                'Colors for this bin
                Dim col1 As Color = Me.ColorScale.Colors(i - 1)
                Dim col2 As Color = Me.ColorScale.Colors(i)

                For j As Integer = 0 To 255
                    'row in table:  0-255
                    Dim n As Single = j / 255.0F
                    If Not Me.IsStretchedRamp Then
                        n = 0
                    End If
                    'row complement:  255-0
                    Dim c As Single = 1 - n
                    ' With bounding values 0 and 50, j = 128 gives n ≈ 0.502 and a table value of
                    ' about 25.1.
                    _interpolationValues(num) = Me.ColorValues(i - 1) * c + Me.ColorValues(i) * n
                    ' Only the red, green and blue components are blended. Alpha is always _Alpha.
                    _interpolationColors(num) = Drawing.Color.FromArgb(_Alpha,
                                                               CInt(col1.R * c + col2.R * n),
                                                               CInt(col1.G * c + col2.G * n),
                                                               CInt(col1.B * c + col2.B * n))
                    'Set Color ARGB
                    _interpolationColorsARGB(num) = _interpolationColors(num).ToArgb

                    'increment our index
                    num += 1
                Next
            Next

            'If it is not strectched, we need to add the top color
            If Not Me.IsStretchedRamp Then
                ' This block is what ColorARGB reaches for values at or above the top colour value
                ' in banded mode.
                For j As Integer = 0 To 255
                    _interpolationColors(num) = Drawing.Color.FromArgb(_Alpha, Me.ColorScale.Colors.Last)
                    _interpolationColorsARGB(num) = _interpolationColors(num).ToArgb
                    num += 1
                Next
            End If

            'For the Raw Values, just build these values directly from the color scale
            For i As Integer = 0 To Me.ColorScale.Colors.Count - 1
                _rawColorVals(i) = Me.ColorScale.Colors(i)
                _rawInterpVals(i) = Me.ColorValues(i)
            Next

        End If

        'Reset the legend image so that it gets recomputed with the new colorscale
        _legendBmp = Nothing
    End Sub

#End Region

#Region "Private Variables"

    Private _RegenerateForScreen As Boolean = False
    Private _Alpha As Byte
    Private _ColorScale As ColorScale
    Private _ColorValues As Double()
    Private _IsStretchedRamp As Boolean

    ''' <summary>
    ''' Holds the data value for each table entry and runs parallel to _interpolationColors and
    ''' _interpolationColorsARGB.
    ''' </summary>
    Private _interpolationValues As Double() = Nothing
    Private _interpolationColors() As Color = Nothing
    Private _interpolationColorsARGB() As Integer = Nothing
    ''' <summary>
    ''' Holds the colour values one per colour, which are the bin edges used by ColorARGB.
    ''' </summary>
    Private _rawInterpVals() As Double = Nothing
    Private _rawColorVals() As Color = Nothing

    ''' <summary>
    ''' The legend image is cached for one size and orientation, with _legendIsVertical recording
    ''' which drawer built it.
    ''' </summary>
    Private _legendBmp As Bitmap = Nothing
    Private _legendIsVertical As Boolean = False

    Private _plotContours As Boolean = False
    Private _contourInterval As Single = 5
    Private _contourColor As Integer = Drawing.Color.Black.ToArgb

#End Region

#Region "Save in prj/Load from prj or rmc"

    ''' <summary>
    ''' These are the element and attribute names read and written in saved files. Renaming them
    ''' stops existing files from loading.
    ''' </summary>
    Private Const SurfaceFillTag As String = "SurfaceFill"
    Private Const ColorsTag As String = "Colors"
    Private Const ValuesTag As String = "Values"
    Private Const StretchedTag As String = "Stretched"
    Private Const RegenerateForScreenTag As String = "RegenerateForScreen"
    ''' <summary>
    ''' Set only by ParallelPaint when RegenerateForScreen is on, and read by
    ''' GetMostRecentValuesForDisplay.
    ''' </summary>
    Private _recentlyComputedHistoValues() As Double

    ''' <summary>
    ''' Compares settings, not identity. Alpha is not checked on its own because it lives in the
    ''' scale's colours, which ColorScale.Matches compares.
    ''' </summary>
    Public Function Matches(ByVal other As SurfaceFill) As Boolean
        If Me.Equals(other) Then Return True
        If Me.IsStretchedRamp <> other.IsStretchedRamp Then Return False
        If Me.RegenerateForScreen <> other.RegenerateForScreen Then Return False

        If Me.ColorScale.Matches(other.ColorScale) = False Then Return False
        If Not Me.ColorValues.CollectionEquals(other.ColorValues) Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Writes all four attributes. Alpha is saved only through the colour text.
    ''' </summary>
    Public Function XMLSave(doc As XmlDocument) As XmlElement Implements ISurfaceFill.XMLSave
        Dim output As XmlElement = doc.CreateElement(SurfaceFillTag)
        output.SetAttribute(ColorsTag, Utility.Form.ArrayToCSS(Me.ColorScale.Colors.ToArray))
        output.SetAttribute(ValuesTag, Utility.Form.ArrayToCSS(Me.ColorValues))
        output.SetAttribute(StretchedTag, CStr(Utilities.XML.BooleanVal(CStr(Me.IsStretchedRamp))))
        output.SetAttribute(RegenerateForScreenTag, CStr(Utilities.XML.BooleanVal(CStr(Me.RegenerateForScreen))))
        Return output
    End Function

    Public Function XMLSaveIfDifferent(doc As XmlDocument, base As ISurfaceFill) As XmlElement Implements ISurfaceFill.XMLSaveIfDifferent
        ' Returns Nothing when this fill matches base, so only departures from base are written.
        If Me.Matches(base) Then Return Nothing
        Return Me.XMLSave(doc)
    End Function

    ''' <summary>
    ''' Takes the parent of the SurfaceFill element. A missing element, an empty colours or values
    ''' attribute, or any exception, such as unparseable text, returns the shared DefaultFill.
    ''' </summary>
    Public Shared Function XMLLoad(parentNode As XmlNode) As SurfaceFill
        Dim node As XmlNode
        Try
            node = parentNode.SelectSingleNode(SurfaceFillTag)
            If node Is Nothing Then Return SurfaceFill.DefaultFill

            Dim csstext = Utilities.XML.StringAttribute(node, ColorsTag, "")
            If String.IsNullOrEmpty(csstext) Then Return SurfaceFill.DefaultFill

            Dim valuestext = Utilities.XML.StringAttribute(node, ValuesTag, "")
            If String.IsNullOrEmpty(valuestext) Then Return SurfaceFill.DefaultFill

            Dim cs As New ColorScale(Utility.Form.CSSToColorArray(csstext), "")
            ' A missing Stretched attribute means stretched, and a missing RegenerateForScreen
            ' attribute means off.
            Dim stretched As Boolean = Utilities.XML.BooleanAttribute(node, StretchedTag, True)
            Dim regenForScreen As Boolean = Utilities.XML.BooleanAttribute(node, RegenerateForScreenTag, False)

            Dim values As Double() = Utility.Form.CSSToDoubleArray(valuestext)

            ' If the value count differs from the colour count, the constructor resamples the
            ' values through a histogram.
            Return New SurfaceFill(cs, values, stretched, regenForScreen)
        Catch ex As Exception
        End Try

        Return SurfaceFill.DefaultFill
    End Function

    ''' <summary>
    ''' Returns base only when the element is absent. A present but unreadable element gives
    ''' DefaultFill, not base.
    ''' </summary>
    Public Shared Function XMLLoad(parentNode As XmlNode, base As SurfaceFill) As SurfaceFill
        Dim node As XmlNode = parentNode.SelectSingleNode(SurfaceFillTag)
        If node Is Nothing Then Return base
        Return SurfaceFill.XMLLoad(parentNode)
    End Function

#End Region

#Region "Initial Version (5.0.x)"

    ''' <summary>
    ''' Attempts to read the surface fill from the 5.0.X PRJ/RMC file.
    ''' It is possible this code will completey go away at some point in the future.
    ''' </summary>
    Public Shared Function TryXMLLoad_5_0(parentNode As XmlNode, ByRef sfill As SurfaceFill) As Boolean
        ' Parses the same way as XMLLoad but reports failure with False, leaving sfill unchanged.
        Dim node As XmlNode
        Try
            node = parentNode.SelectSingleNode(SurfaceFillTag)
            If node Is Nothing Then Return False

            Dim csstext = Utilities.XML.StringAttribute(node, ColorsTag, "")
            If String.IsNullOrEmpty(csstext) Then Return False

            Dim valuestext = Utilities.XML.StringAttribute(node, ValuesTag, "")
            If String.IsNullOrEmpty(valuestext) Then Return False

            Dim cs As New ColorScale(Utility.Form.CSSToColorArray(csstext), "")
            Dim stretched As Boolean = Utilities.XML.BooleanAttribute(node, StretchedTag, True)
            Dim regenForScreen As Boolean = Utilities.XML.BooleanAttribute(node, RegenerateForScreenTag, False)

            Dim values As Double() = Utility.Form.CSSToDoubleArray(valuestext)

            sfill = New SurfaceFill(cs, values, stretched, regenForScreen)
            Return True
        Catch ex As Exception
        End Try

        Return False
    End Function

#End Region

#Region "ISurfaceFill"

    ''' <summary>
    ''' A SurfaceFill is a colour ramp: stretched, or banded by the colour values.
    ''' </summary>
    Public Property SurfaceFillType As SurfaceFillType Implements ISurfaceFill.SurfaceFillType
        Get
            Return If(_IsStretchedRamp, SurfaceFillType.InterpolatedStretched, SurfaceFillType.InterpolatedDiscreteBands)
        End Get
        Set(value As SurfaceFillType)
            ' Only the two listed types are accepted. The setter changes this fill in place and
            ' rebuilds the tables.
            If Not Me.AvailableSurfaceFillTypes.Contains(value) Then Throw New NotImplementedException
            _IsStretchedRamp = (value = SurfaceFillType.InterpolatedStretched)
            CreateColorsArray()
        End Set
    End Property

    Public ReadOnly Property AvailableSurfaceFillTypes As IList(Of SurfaceFillType) Implements ISurfaceFill.AvailableSurfaceFillTypes
        Get
            Return {SurfaceFillType.InterpolatedStretched, SurfaceFillType.InterpolatedDiscreteBands}
        End Get
    End Property

    ''' <summary>
    ''' A SurfaceFill always paints with its own colour values.
    ''' </summary>
    Public ReadOnly Property UseDatasetMinMax As Boolean Implements ISurfaceFill.UseDatasetMinMax
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' A fill of another kind never matches.
    ''' </summary>
    Public Function Matches(other As ISurfaceFill) As Boolean Implements ISurfaceFill.Matches
        ' A null argument also fails the cast, giving False.
        Dim sf = TryCast(other, SurfaceFill)
        Return sf IsNot Nothing AndAlso Me.Matches(sf)
    End Function

    ''' <summary>
    ''' Loads the SurfaceFill element itself (the Shared XMLLoad takes its parent) into this fill.
    ''' </summary>
    Private Sub XMLLoadElement(ele As XmlElement) Implements ISurfaceFill.XMLLoad
        ' The Shared XMLLoad searches the children of the node it is given, so a clone of the
        ' element is placed under a holder. Cloning leaves ele in place, since AppendChild would
        ' move it. An element not named SurfaceFill loads the DefaultFill settings.
        Dim holder As XmlElement = ele.OwnerDocument.CreateElement("Holder")
        holder.AppendChild(ele.CloneNode(True))
        Dim loaded As SurfaceFill = SurfaceFill.XMLLoad(holder)
        _ColorScale = loaded.ColorScale
        _ColorValues = loaded.ColorValues
        _IsStretchedRamp = loaded.IsStretchedRamp
        _RegenerateForScreen = loaded.RegenerateForScreen
        _Alpha = loaded.Alpha
        ' The tables must be rebuilt from the copied fields, or painting would keep using the old
        ' ones.
        CreateColorsArray()
    End Sub

    Public Sub ModifyGivenBackgroundRectangleVertical(ByRef height As Integer) Implements ISurfaceFill.ModifyGivenBackgroundRectangleVertical
        'A vertical ramp fits in the given height
    End Sub

    Private Sub PlotLegendValuesVerticalI(g As IGraphics, rect As Rectangle, Optional font As Font = Nothing, Optional fontHeight As Integer = 8, Optional valueToStringShim As Func(Of Double, String) = Nothing) Implements ISurfaceFill.PlotLegendValuesVertical
        ' Any temporary font is disposed once the labels are drawn.
        If font Is Nothing Then
            Using f As New Font("Arial", fontHeight, FontStyle.Regular, GraphicsUnit.Point)
                PlotLegendValuesVertical(g, rect, f, valueToStringShim)
            End Using
        Else
            PlotLegendValuesVertical(g, rect, font, valueToStringShim)
        End If
    End Sub

    Private Sub PlotLegendI(g As IGraphics, rect As Rectangle, Optional horizontal As Boolean = True, Optional plotColors As Boolean = True, Optional plotValues As Boolean = True, Optional font As Font = Nothing, Optional fontHeight As Integer = 8) Implements ISurfaceFill.PlotLegend
        If plotColors Then PlotLegend(g, rect, horizontal)
        If plotValues Then
            ' Only a vertical legend with a caller's font uses that font. Every other case goes
            ' through the fontHeight overloads.
            If horizontal OrElse font Is Nothing Then
                PlotLegendValues(g, rect, horizontal, fontHeight)
            Else
                PlotLegendValuesVertical(g, rect, font)
            End If
        End If
    End Sub

    Public Function GetStringFormat() As String Implements ISurfaceFill.GetStringFormat
        Dim vals = GetMostRecentValuesForDisplay()
        ' allIntegers is True only when every displayed value is whole and no more than
        ' Integer.MaxValue. For example, {0, 50, 100} gives True and {0, 2.5} gives False.
        ' Refitted values are used when present.
        Dim allIntegers As Boolean = vals.All(Function(v) v <= Integer.MaxValue AndAlso v = System.Math.Round(v))
        Return InterpolatedSurfaceFill.GetStringFormatFromLocalMinMax(vals.Min, vals.Max, allIntegers)
    End Function

    Public Sub GetMaxMin(ByRef minValue As Object, ByRef maxValue As Object) Implements ISurfaceFill.GetMaxMin
        ' Returns the first and last colour values, boxed as Object.
        minValue = Me.MinValue
        maxValue = Me.MaxValue
    End Sub

#End Region

End Class
