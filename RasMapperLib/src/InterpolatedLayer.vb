' Draws a single-band raster by resampling its source file onto the current view grid. The result
' is painted as up to three stacked passes, colour fill, hillshade and contour lines, into one
' bitmap. Plotting runs PlotRaster, then ComputeBitmap, then Resample and ReadRasterValues, and
' the resampled array is kept in _currentPlottedValues. Right-click, highlight and balloon lookups
' read that array by cell index and treat NoData as empty. Shared helpers stamp projection,
' georeferencing, histograms and overviews onto written rasters and build VRT mosaics with
' statistics. Export routines write the view to FLT, image or shapefile.
Imports Geospatial.GDALAssist
Imports System.Xml
Imports System.Threading.Tasks
Imports System.ComponentModel
Imports TiffAssist

Partial Public Class InterpolatedLayer
    Inherits ImageLayer

    ''' <summary>
    ''' Cells holding exactly this value count as empty in the hillshade, contour, highlight and
    ''' right-click code, which all compare by equality.
    ''' </summary>
    Public Const NoData As Single = -9999
    Public Const DefaultTileSize As Integer = 256
    ''' <summary>
    ''' Overviews are added only for rasters larger than this in either dimension. Levels keep
    ''' doubling until the coarsest level fits within this size.
    ''' </summary>
    Public Const DefaultOverlayTileSize As Integer = 256
    Public Const DefaultHistogramBucketCount As Integer = 128

    ''' <summary>
    ''' File dialog filters take the form "description|pattern".
    ''' </summary>
    Public Const sGeoTiffFilter As String = "GeoTif (*.tif)|*.tif"
    Public Const sGeoTiffExtension = ".tif"

    Public Const sFLTFilter As String = "Generic Float (*.flt)|*.flt"

    Dim _dataName As String
    Dim _dataUnits As String

    Public Overrides ReadOnly Property UsesSurfaceFill As Boolean = True

    ''' <summary>
    ''' An empty string makes RasterHighlightPaint use the value's default ToString. A derived layer
    ''' can return a .NET numeric format instead.
    ''' </summary>
    Public Overridable ReadOnly Property BalloonHighlightStringFormat As String = ""

    ''' <summary>
    ''' Saved in the layer XML as Surface/On. When False, ComputeBitmap skips the colour fill pass
    ''' but can still draw hillshade and contours.
    ''' </summary>
    Private _plotSurface As Boolean = True

    Public Property PlotSurface As Boolean
        Get
            Return _plotSurface
        End Get
        Set(ByVal value As Boolean)
            _plotSurface = value
        End Set
    End Property

    ''' <summary>
    ''' One value per cell of the last plotted raster, in the order given by CellIndex. Resample
    ''' replaces it on each plot through the ByRef chain. It is Nothing after a failed read.
    ''' </summary>
    Protected _currentPlottedValues() As Single

    Public Property CurrentPlottedValues As Single()
        Get
            Return _currentPlottedValues
        End Get
        Set(value As Single())
            _currentPlottedValues = value
        End Set
    End Property

#Region "Constructors"
    Public Sub New()
        Me.New("Interpolated Layer")
    End Sub

    Public Sub New(name As String)
        MyBase.New(name)
        ' The first GDAL resampling name is the default. ReadRasterValues uses it only on the
        ' reprojecting read path.
        _resampleMethod = SharedData.GDALResampleNames.First
    End Sub

    Public Sub New(name As String, filename As String)
        MyBase.New(name, filename)
        _resampleMethod = SharedData.GDALResampleNames.First
    End Sub
#End Region

#Region "Xml IO"

    Protected Overrides Sub XMLLoadMetadata(xmlLayer As XmlElement)
        MyBase.XMLLoadMetadata(xmlLayer)
        Dim n As XmlNode = xmlLayer.SelectSingleNode("Surface")
        If n IsNot Nothing Then
            ' A missing Surface element leaves the default of True in place. A Surface element
            ' without an On attribute reads as False.
            _plotSurface = Utilities.XML.BooleanAttribute(n, "On", False)
        End If
    End Sub

    Protected Overrides Sub XMLSaveMetadata(ByVal doc As XmlDocument, ByVal xmlLayer As XmlElement)
        MyBase.XMLSaveMetadata(doc, xmlLayer)

        Dim surface As XmlElement = doc.CreateElement("Surface")
        xmlLayer.AppendChild(surface)
        ' Written back in the same element and attribute that XMLLoadMetadata reads.
        surface.SetAttribute("On", Utility.General.BooleanToString(_plotSurface))
    End Sub

#End Region

#Region "Properties and Context Menu"
    Protected Overrides Sub LoadContextMenuItems(sender As Object, e As System.ComponentModel.CancelEventArgs)
        MyBase.LoadContextMenuItems(sender, e)

        ' The point export and contour band items appear only in debug mode and call the prompts
        ' defined at the end of this class.
        If SharedData.DebugMode Then

            Me._mnuExport.DropDownItems.Add("Export Values to Point Shapefile (DEBUG)",
                                            image:=Nothing, onClick:=Sub(ob As Object, ev As System.EventArgs)
                                                                         ExportPointFilePrompt()
                                                                     End Sub)

            Me._mnuExport.DropDownItems.Add("Create Contour Polygon Bands (DEBUG)",
                                            image:=Nothing,
                                            onClick:=Sub(ob As Object, ev As System.EventArgs)
                                                         GenerateContourPolygonsPrompt()
                                                     End Sub)
        End If
    End Sub

    ''' <summary>
    ''' When False, the right-click menu leaves out the value under the cursor.
    ''' </summary>
    Public Property ShowValueOnRightClickContextMenu As Boolean = True

    Public Overrides Sub RightClickContextMenuStripItems(row As Integer, col As Integer, point As PointM, nearDistance As Double, cms As System.Windows.Forms.ContextMenuStrip)
        If Not ShowValueOnRightClickContextMenu Then Return
        Dim raster As RasterM = CurrentPlottedRaster
        ' Uses the array and grid from the last plot, so the value shown matches what is on
        ' screen.
        RasterRightClickContextMenuStripItems(Me, raster, _currentPlottedValues, row, col, cms)
    End Sub

    Public Shared Sub RasterRightClickContextMenuStripItems(layer As Layer,
                                                            raster As RasterM,
                                                            values() As Single,
                                                            row As Integer, col As Integer, cms As System.Windows.Forms.ContextMenuStrip)

        ' Unlike GetRasterValueInternal, this does not check the array length against the grid.
        ' The cell index must therefore fall inside values.
        If values IsNot Nothing Then
            Dim ind As Integer = raster.CellIndex(row, col)
            Dim val As Single = values(ind)

            ' Cells without data add no title item.
            If val <> NoData Then
                cms.AddTitle(layer.Name & "  Value: " & val)
            End If
        End If
    End Sub

    Public Overrides Sub ShowPropertiesWindow(Optional layerTab As LayerProperties.LayerPropertyTab = LayerProperties.LayerPropertyTab.SymbologyTab)
        ' One properties form is reused for the layer's lifetime. It is recreated only after it
        ' has been closed and disposed.
        If Me._frmProperties Is Nothing OrElse Me._frmProperties.IsDisposed Then
            Me._frmProperties = New LayerProperties(Me, SharedData.RasMapper)
        End If

        Me._frmProperties.Show()
        ' Restores the form if it was minimised, then switches to the requested tab.
        Me._frmProperties.WindowState = System.Windows.Forms.FormWindowState.Normal
        Me._frmProperties.GotoTab(layerTab)
        Me._frmProperties.BringToFront()
    End Sub

#End Region

#Region "Render (Plot)"
    ''' <summary>
    ''' When overriding, if a raster fill requires values other than current elevation values, 
    ''' you should ensure the values array is defined
    ''' when derived PlotRaster is called.
    ''' </summary>
    Protected Overrides Function PlotRaster(plot As Plot, ByRef bmp As Bitmap) As Boolean
        ' Lets the plot raster prepare the field's array before the overload runs. Because the
        ' field is passed ByRef, the array that Resample produces is stored back into
        ' _currentPlottedValues.
        plot.Raster.EnsureArraySize(_currentPlottedValues)
        Return PlotRaster(plot, _currentPlottedValues, bmp)
    End Function
    ''' <summary>
    ''' Returns False when the view does not overlap the layer extent and nothing is drawn. It also
    ''' returns False when resampling failed, which leaves plottedValues as Nothing.
    ''' </summary>
    Protected Overridable Overloads Function PlotRaster(plot As Plot, ByRef plottedValues() As Single, ByRef bmp As Bitmap) As Boolean

        Dim raster As RasterM = plot.Raster
        If raster.Overlaps(Me.Extent) Then
            ' The plot's scratch bitmap, colour array and value array are reused for every pass,
            ' so no per-frame allocation is needed here.
            ComputeBitmap(raster, plot.BufferBitmap, plot.BufferColors, plot.BufferValues(NoData), bmp, plottedValues)
            Return plottedValues IsNot Nothing
        Else
            Return False
        End If
    End Function

    Public Overridable Function Resample(raster As RasterM, ByRef values() As Single) As Boolean
        ' Values only: no surface fill or colour array is passed. The literal errMsg discards any
        ' error text. Derived layers can override this to supply values from elsewhere.
        values = Me.ReadRasterValues(Me.SourceFilename, raster, _resampleMethod, allowReprojection:=True, errMsg:="")
        Return values IsNot Nothing
    End Function

    ''' <summary>
    ''' Clears the output to transparent, then draws each enabled pass over the previous ones, so
    ''' the stacking order is fill, hillshade, contours. bufferColors, bufferBitmap and values must
    ''' all share the raster's cell count. Each pass is converted into bufferBitmap and drawn
    ''' unscaled at the origin.
    ''' </summary>
    Public Sub ComputeBitmap(raster As RasterM, bufferBitmap As Bitmap, bufferColors() As Integer, bufferValues() As Single, ByRef outputBitmap As Bitmap, ByRef values() As Single)
        Using g As Graphics = Graphics.FromImage(outputBitmap)
            g.Clear(Color.Transparent)
            If Not Me.Resample(raster, values) Then
                ' The message is set, and the legend replotted, only when the message changes.
                ' Repeated failed redraws therefore do not replot the legend each time. The output
                ' stays transparent.
                If Me.ErrorMessage <> "Error Resampling Layer" Then
                    Me.ErrorMessage = "Error Resampling Layer"
                    SharedData.RasMapper?.ReplotLegend()
                End If
                Exit Sub
            End If

            ' A single colour array is shared by all passes. Each pass overwrites it before being
            ' drawn.
            Dim buf() As Integer = bufferColors

            If Me.PlotSurface Then
                ' Fills buf with a colour for each cell from values, with NoData passed as the
                ' empty marker.
                Me.SurfaceFill.ParallelPaint(NoData, values, buf)
                Utility.Drawing.CopyARGBsToBitmap(buf, bufferBitmap)
                g.DrawImageUnscaled(bufferBitmap, 0, 0)
            End If

            If Me.HillshadeProperties.PlotHillshade Then
                ' An alpha of 200 caps the darkest shade at partial opacity, so the fill below
                ' still shows through.
                ComputeHillShade(raster, values, 200, Me.HillshadeProperties.Zenith, Me.HillshadeProperties.Azimuth, Me.HillshadeProperties.ZFactor, buf)
                Utility.Drawing.CopyARGBsToBitmap(buf, bufferBitmap)
                g.DrawImageUnscaled(bufferBitmap, 0, 0)
            End If

            If Me.ContourProperties.PlotContours Then
                ' ComputeRasterContours sets colours only on contour cells. Clearing first stops
                ' an earlier pass's colours from being drawn a second time under the lines.
                If Me.PlotSurface OrElse Me.HillshadeProperties.PlotHillshade Then
                    Array.Clear(buf, 0, buf.Length)
                End If
                ComputeRasterContours(raster, values, bufferValues, Me.ContourProperties, buf)
                Utility.Drawing.CopyARGBsToBitmap(buf, bufferBitmap)
                g.DrawImageUnscaled(bufferBitmap, 0, 0)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Shades each cell as black whose alpha is its darkness. It uses the 3×3 Horn slope and aspect
    ''' and the standard illumination formula. Transparent cells let the fill show through. Interior
    ''' cells are computed in parallel and edge cells are then copied from their neighbours.
    ''' </summary>
    Protected Shared Sub ComputeHillShade(raster As RasterM,
                                          values() As Single,
                                          alpha As Byte,
                                          altitude_deg As Single,
                                          azimuth_deg As Single,
                                          zfactor As Single,
                                          outputGreyscaleBuffer() As Integer)

        Dim cellSize As Single = raster.CellSize
        ' Each Horn difference sums weights of 4 per side across two cells, so scaling by
        ' 1/(8·cellSize) gives a slope per ground unit. For example, cellSize 10 gives zs =
        ' 0.0125.
        Dim zs As Single = 1.0! / (cellSize * 8.0!)

        ' Zenith is the complement of altitude, so cos(zenith) equals sin(altitude). For altitude
        ' 45°, both sin_altitude and cos_altitude are about 0.7071.
        Dim zenith_rad As Double = (90.0! - altitude_deg) * Math.PI / 180.0
        Dim sin_altitude As Single = Math.Cos(zenith_rad)
        Dim cos_altitude As Single = Math.Sin(zenith_rad)

        ' Converts a compass azimuth (clockwise from north) into a math angle (counter-clockwise
        ' from east). For example, 315 becomes 135, and 45 becomes 405, which wraps to 45.
        Dim azimuthMath As Single = 360.0! - azimuth_deg + 90.0!
        If azimuthMath > 360.0! Then azimuthMath -= 360.0!
        Dim azimuthRadians As Single = azimuthMath * CSng(Math.PI / 180.0)


        ' Shade for a flat cell, where illumination equals sin(altitude). With alpha 200 and
        ' altitude 45°, 200·(1−0.7071) rounds to 59 in the top byte. The shift is done in UInt32
        ' and the bits are copied into an Integer, because a top byte of 128 or more does not fit
        ' in a positive Integer.
        Dim blackAlphaByte As UInt32 = CUInt(Math.Round(alpha * (1 - sin_altitude))) << 24
        Dim blackAlphaArray As UInt32() = {blackAlphaByte}
        Dim blackAlPha(0) As Integer

        System.Buffer.BlockCopy(blackAlphaArray, 0, blackAlPha, 0, 4)
        Dim blackAlPhaInt As Integer = blackAlPha(0)

        Dim rows As Integer = raster.Rows
        Dim cols As Integer = raster.Cols

        ' Fully dark value used where a face points away from the light.
        Dim alphaByte As Integer = Color.FromArgb(alpha, Color.Black).ToArgb
        ' Loops over rows 1 to rows−2 and columns 1 to cols−2 so that all eight neighbour indices
        ' stay in range. Each iteration writes only its own cell, so rows need no locking. Rasters
        ' with fewer than three rows or columns get no interior shading.
        Parallel.For(1, rows - 1, Sub(row As Integer)
                                      For col As Integer = 1 To cols - 2

                                          Dim i As Integer = row * cols + col

                                          Dim a As Single = values(i - cols - 1)
                                          Dim b As Single = values(i - cols)
                                          Dim c As Single = values(i - cols + 1)
                                          Dim d As Single = values(i - 1)
                                          Dim f As Single = values(i + 1)
                                          Dim g As Single = values(i + cols - 1)
                                          Dim h As Single = values(i + cols)
                                          Dim ii As Single = values(i + cols + 1)

                                          ' If any neighbour lacks data, the cell is set to 0,
                                          ' which is fully transparent.
                                          If a = NoData OrElse b = NoData OrElse c = NoData OrElse d = NoData OrElse f = NoData OrElse g = NoData OrElse h = NoData OrElse ii = NoData Then
                                              outputGreyscaleBuffer(i) = 0
                                          Else

                                              ' East column minus west column, and south row minus
                                              ' north row, with the middle cells weighted twice.
                                              ' Row indices grow downward.
                                              Dim dz_dx As Single = ((c + f + f + ii) - (a + d + d + g))
                                              Dim dz_dy As Single = ((g + h + h + ii) - (a + b + b + c))

                                              If dz_dx = 0 AndAlso dz_dy = 0 Then
                                                  'FLAT
                                                  outputGreyscaleBuffer(i) = blackAlPhaInt
                                              Else
                                                  dz_dx *= zs
                                                  dz_dy *= zs

                                                  ' tan(slope) is zfactor times the gradient
                                                  ' magnitude. The cosine and sine are obtained as
                                                  ' 1/√(1+tan²) and tan/√(1+tan²), without calling
                                                  ' trigonometric functions.
                                                  Dim tan_slope As Single = zfactor * CSng((dz_dx * dz_dx + dz_dy * dz_dy) ^ 0.5)
                                                  Dim slopeDenominator As Single = CSng((tan_slope * tan_slope + 1.0!) ^ 0.5)
                                                  Dim invDenominator As Single = 1.0! / slopeDenominator
                                                  Dim slopeCos As Single = invDenominator
                                                  Dim slopeSin As Single = tan_slope * invDenominator

                                                  Dim aspectRad As Double = 0
                                                  ' atan2 gives the aspect, normalised to [0, 2π).
                                                  ' When dz_dx is 0, the aspect is set directly to π/2
                                                  ' or 3π/2. Both gradients being 0 was already
                                                  ' handled as flat.
                                                  If dz_dx <> 0 Then
                                                      aspectRad = Math.Atan2(dz_dy, -dz_dx)
                                                      If aspectRad < 0 Then
                                                          aspectRad += 2 * Math.PI
                                                      End If
                                                  ElseIf dz_dy > 0 Then
                                                      aspectRad = Math.PI / 2
                                                  ElseIf dz_dy < 0 Then
                                                      aspectRad = 2 * Math.PI - Math.PI / 2
                                                  End If

                                                  ' Illumination equals cos(zenith)·cos(slope) +
                                                  ' sin(zenith)·sin(slope)·cos(sun angle − aspect).
                                                  Dim hillshade_flt As Single = sin_altitude * slopeCos + cos_altitude * slopeSin * CSng(Math.Cos(azimuthRadians - aspectRad))

                                                  ' Darkness is alpha·(1 − illumination). For example,
                                                  ' illumination 0.75 with alpha 200 gives 50, placed
                                                  ' in the top byte as 0x32000000.
                                                  If hillshade_flt > 0 Then
                                                      Dim hillshade As Integer = CInt(alpha * (1 - hillshade_flt))
                                                      outputGreyscaleBuffer(i) = hillshade << 24
                                                  Else
                                                      outputGreyscaleBuffer(i) = alphaByte
                                                  End If
                                              End If
                                          End If
                                      Next
                                  End Sub)

        'Transfer data from neighbor points to boundary cells
        For col As Integer = 0 To cols - 1
            ' Row 0 takes the shade of row 1, so the top edge matches its inner neighbour. The last
            ' row likewise takes the shade of the row above it.
            Dim j As Integer = cols + col
            ' The row pass runs before the column pass. As a result, each corner ends up with the
            ' shade of its diagonal interior cell.
            outputGreyscaleBuffer(col) = outputGreyscaleBuffer(j)
            outputGreyscaleBuffer((rows - 1) * cols + col) = outputGreyscaleBuffer((rows - 2) * cols + col)
        Next

        ' Column 0 copies column 1, and the last column copies the one inside it, after the top
        ' and bottom rows were filled.
        For row As Integer = 0 To rows - 1
            Dim j As Integer = row * cols + 1
            Dim jjj As Integer = row * cols + cols - 2
            outputGreyscaleBuffer(j - 1) = outputGreyscaleBuffer(j)
            outputGreyscaleBuffer(jjj + 1) = outputGreyscaleBuffer(jjj)
        Next

    End Sub

    ''' <summary>
    ''' Marks an interior cell when both neighbours along one of four lines through it are lower:
    ''' either diagonal, vertical or horizontal. Cells with any missing neighbour keep their
    ''' existing colour.
    ''' </summary>
    Private Sub ComputeRidges(raster As RasterM, values() As Single, contourColor As Integer, colors() As Integer)

        Dim rows As Integer = raster.Rows
        Dim cols As Integer = raster.Cols

        Parallel.For(1, rows - 1, Sub(row As Integer)

                                      For col As Integer = 1 To cols - 2

                                          Dim i As Integer = row * cols + col

                                          Dim a As Single = values(i - cols - 1)
                                          Dim b As Single = values(i - cols)
                                          Dim c As Single = values(i - cols + 1)

                                          Dim d As Single = values(i - 1)
                                          Dim e As Single = values(i)
                                          Dim f As Single = values(i + 1)

                                          Dim g As Single = values(i + cols - 1)
                                          Dim h As Single = values(i + cols)
                                          Dim ii As Single = values(i + cols + 1)

                                          If a = NoData OrElse b = NoData OrElse c = NoData OrElse d = NoData OrElse e = NoData OrElse d = NoData OrElse f = NoData OrElse g = NoData OrElse h = NoData OrElse ii = NoData Then

                                          Else
                                              If a < e AndAlso ii < e Then
                                                  colors(i) = contourColor
                                              ElseIf c < e AndAlso g < e Then
                                                  colors(i) = contourColor
                                              ElseIf b < e AndAlso h < e Then
                                                  colors(i) = contourColor
                                              ElseIf d < e AndAlso f < e Then
                                                  colors(i) = contourColor
                                              End If
                                          End If
                                      Next

                                  End Sub)

    End Sub

    ''' <summary>
    ''' First scales every usable cell by 1/interval, so that contour levels become whole numbers.
    ''' Then it compares each cell with the cells above it and to its right, and colours the cell
    ''' nearer to the crossing. Only cells set in outColors change, and row 0 and the first and last
    ''' columns never hold scaled values.
    ''' </summary>
    Public Shared Sub ComputeRasterContours(raster As RasterM, values() As Single, bufferValues() As Single, contourProperties As ContourProperties, outColors() As Integer)

        ' Cells the scaling pass skips, such as edges and empty cells, must read as NoData in the
        ' comparison pass. bufferValues is reset first so stale values from an earlier call cannot
        ' be used.
        Utility.Math.ArraySetAll(bufferValues, NoData)

        Dim rows As Integer = raster.Rows
        Dim cols As Integer = raster.Cols

        Dim contourInterval As Single = contourProperties.Interval
        Dim contourColor As Integer = contourProperties.ColorARGB

        Dim contourFactor As Single = 1.0! / contourInterval

        ' The row range is 1 to rows−1 and the columns are 1 to cols−2. i starts at the row's
        ' first cell and is incremented before use.
        Parallel.For(1, rows, Sub(row As Integer)
                                  Dim i As Integer = row * cols
                                  For col As Integer = 1 To cols - 2
                                      i += 1
                                      Dim val As Single = values(i)
                                      If val <> NoData Then
                                          bufferValues(i) = val * contourFactor  'local elevation/ contour interval
                                      End If
                                  Next
                              End Sub)

        ' Each row also writes outColors for the row above. Row loops can therefore touch cells
        ' that neighbouring rows write.
        Parallel.For(1, rows, Sub(row As Integer)
                                  Dim i As Integer = row * cols
                                  For col As Integer = 1 To cols - 2

                                      i += 1

                                      Dim va As Single = bufferValues(i)
                                      If va = NoData Then
                                      Else
                                          'Cell above
                                          Dim ib As Integer = i - cols
                                          Dim vb As Single = bufferValues(ib)
                                          If vb <> NoData Then
                                              ContourRasterEdge(contourInterval, contourColor, va, vb, outColors(i), outColors(ib))
                                          End If

                                          'Right cell
                                          ib = i + 1
                                          vb = bufferValues(ib)
                                          If vb <> NoData Then
                                              ContourRasterEdge(contourInterval, contourColor, va, vb, outColors(i), outColors(ib))
                                          End If

                                      End If
                                  Next
                              End Sub)

    End Sub

    ''' <summary>
    ''' Tests only the highest whole level below the larger scaled value, so a steep edge crossing
    ''' several levels still marks a single cell. For example, with scaled values 4.9 and 5.6, level
    ''' 5 is crossed. The gap 0.6 is not less than 0.1, so ca is coloured. Ties colour the lower
    ''' cell, and equal values draw nothing.
    ''' </summary>
    Private Shared Sub ContourRasterEdge(countour As Single, contourColor As Integer, va As Single, vb As Single, ByRef ca As Integer, ByRef cb As Integer)
        If va > vb Then
            Dim f As Single = System.Math.Floor(va)
            If vb < f Then
                If (va - f < f - vb) Then
                    ca = contourColor
                Else
                    cb = contourColor
                End If
            End If
        ElseIf va < vb Then
            Dim f As Single = System.Math.Floor(vb)
            If va < f Then
                If (vb - f < f - va) Then
                    cb = contourColor
                Else
                    ca = contourColor
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the source's values on the raster's row-major grid, or Nothing with errMsg set if
    ''' any step throws. When sf and colors are given, it also colours each covered cell.
    ''' </summary>
    Public Shared Function ReadRasterValues(filename As String, raster As RasterM, resampleMethod As String, Optional sf As SurfaceFill = Nothing, Optional colors() As Integer = Nothing, Optional allowReprojection As Boolean = True, Optional ByRef errMsg As String = "") As Single()
        Try

            Dim projection As GDALAssist.Projection = SharedData.SRSProjection
            ' The raster's bounds set the window read from the file at raster.Cols × raster.Rows.
            Dim neededCorners As New GDALAssist.Corners(raster.MaxY, raster.MinX, raster.MaxX, raster.MinY)

            Dim vals() As Single = Nothing
            Dim noDataValue As Single


            'Proceed direct, or delayed if checking for predecessors?
            If Not allowReprojection AndAlso IO.Path.GetExtension(filename) = ".vrt" Then
                'Delay replacement of no-data gaps

                Dim sourceRegions As New List(Of Rectangle)

                Dim sources As List(Of String) = GDALRaster.GetVRTSources(filename).ToList
                ' Every cell starts as NoData, so the first source with a valid value claims the
                ' cell and later sources fill only the gaps. Source order therefore sets priority.
                Dim filledVals(raster.Cols * raster.Rows - 1) As Single
                Utility.Math.ArraySetAll(filledVals, NoData)
                For Each sourceFile As String In sources
                    ' Nested VRT sources are skipped, not expanded.
                    If IO.Path.GetExtension(sourceFile) = ".vrt" Then Continue For
                    Using gr As New GDALRaster(sourceFile)
                        Dim rd = gr.ReadRasterSimple(Of Single)(neededCorners, raster.Cols, raster.Rows)
                        ' Each source's own no-data value, from its first band, is tested, so its
                        ' gaps remain NoData in the merged result.
                        noDataValue = CSng(gr.GetNoData()(0))
                        Dim sourceVals() As Single = rd.Bands(0)
                        Dim sourceValidRegion As Rectangle = rd.ValidRegion
                        ' Only the part of the window that this source covers is scanned.
                        For row As Integer = sourceValidRegion.Top To sourceValidRegion.Bottom - 1
                            For col As Integer = sourceValidRegion.Left To sourceValidRegion.Right - 1
                                Dim i As Integer = row * raster.Cols + col
                                If filledVals(i) = NoData AndAlso sourceVals(i) <> noDataValue Then
                                    filledVals(i) = sourceVals(i)

                                End If
                            Next

                        Next
                        ' Covered regions are remembered so that the colour pass touches only
                        ' cells some source could have filled.
                        sourceRegions.Add(rd.ValidRegion)
                    End Using

                Next

                vals = filledVals

                ' Colours are produced only when both a surface fill and an array are supplied.
                ' Cells without data keep whatever colours the caller's array held.
                If sf IsNot Nothing And colors IsNot Nothing Then
                    For Each sourceRegion As Rectangle In sourceRegions
                        Parallel.For(sourceRegion.Top, sourceRegion.Bottom,
                                 Sub(row As Integer)
                                     For col As Integer = sourceRegion.Left To sourceRegion.Right - 1
                                         Dim i As Integer = row * raster.Cols + col

                                         If vals(i) <> NoData Then
                                             colors(i) = sf.ColorARGB(vals(i))
                                         End If
                                     Next
                                 End Sub)
                    Next
                End If

            Else
                Using gr As New GDALRaster(filename)
                    ' Reprojects only when allowed, when a map projection exists, and when the
                    ' file's projection validates as Success or NameMissing. Otherwise the window
                    ' is read in the file's own coordinates.
                    Dim reproject As Boolean = (allowReprojection _
                            AndAlso (projection IsNot Nothing) _
                            AndAlso (gr.GetProjection.IsValid = SRSValidation.Success Or gr.GetProjection.IsValid = SRSValidation.NameMissing))

                    Dim rd As RasterData(Of Single)
                    If reproject Then
                        rd = gr.ReadRaster(Of Single)(projection, neededCorners, raster.Cols, raster.Rows, resampleMethod, GDALAssist.Raster.GROA_GROIK_ResampleMethod.bilinear)

                    Else
                        rd = gr.ReadRasterSimple(Of Single)(neededCorners, raster.Cols, raster.Rows)
                    End If

                    ' On this path the colour test uses the file's no-data value, and vals is
                    ' returned as read.
                    noDataValue = CSng(gr.GetNoData()(0))
                    vals = rd.Bands(0)
                    Dim validRegion As Rectangle = rd.ValidRegion

                    If sf IsNot Nothing And colors IsNot Nothing Then
                        Parallel.For(validRegion.Top, validRegion.Bottom,
                                     Sub(row As Integer)
                                         For col As Integer = validRegion.Left To validRegion.Right - 1
                                             Dim i As Integer = row * raster.Cols + col

                                             If vals(i) <> noDataValue Then
                                                 colors(i) = sf.ColorARGB(vals(i))
                                             End If
                                         Next
                                     End Sub)
                    End If
                End Using


            End If

            Return vals
        Catch ex As Exception
            ' The exception becomes a Nothing result. Resample and the exports treat Nothing as a
            ' failed read.
            errMsg = ex.Message
            Return Nothing
        End Try

    End Function

    Public Overrides Function HighlightMouseMove(row As Integer, col As Integer, point As PointM, nearDistance As Double) As Boolean
        ' Highlighting is active only over cells that hold data.
        Return InterpolatedLayer.RasterHighlightMouseMove(Me.CurrentPlottedRaster, _currentPlottedValues, row, col)
    End Function

    Public Overrides Function HighlightPaint(plot As Plot, g As Graphics, row As Integer, col As Integer, point As PointM, nearDistance As Double, Optional ByRef balloonText As String = "") As Boolean
        Return InterpolatedLayer.RasterHighlightPaint(plot, g, Me.CurrentPlottedRaster, _currentPlottedValues, row, col, balloonText, Me.BalloonHighlightStringFormat)
    End Function

    Public Shared Function RasterHighlightMouseMove(raster As RasterM,
                                                    values() As Single,
                                                    row As Integer, col As Integer) As Boolean
        ' Shares the guard in GetRasterValueInternal, so a missing or mismatched array never
        ' highlights.
        Return (GetRasterValueInternal(raster, values, row, col) <> NoData)
    End Function

    Public Shared Function RasterHighlightPaint(plot As Plot, g As Graphics,
                                                raster As RasterM,
                                                values() As Single,
                                                row As Integer, col As Integer,
                                                ByRef balloonText As String,
                                                Optional stringFormat As String = Nothing) As Boolean
        Dim val As Single = GetRasterValueInternal(raster, values, row, col)
        If val <> InterpolatedLayer.NoData Then
            ' Uses the .NET numeric format if one is given, for example "F2" turns 12.345 into
            ' "12.35".
            If String.IsNullOrEmpty(stringFormat) Then
                balloonText = val.ToString
            Else
                balloonText = val.ToString(stringFormat)
            End If
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' The balloon text of a raster layer: the value under the cursor (in stringFormat when one is
    ''' given), or "" where there is no data.
    ''' </summary>
    Public Overloads Shared Function GetBalloonText(raster As RasterM,
                                                    values() As Single,
                                                    row As Integer, col As Integer,
                                                    point As PointM, nearDistance As Double,
                                                    Optional stringFormat As String = Nothing) As String
        Dim text As String = ""
        ' Plot and graphics are passed as Nothing because RasterHighlightPaint uses neither. This
        ' reuses its lookup and formatting.
        If RasterHighlightPaint(Nothing, Nothing, raster, values, row, col, text, stringFormat) Then Return text
        Return ""
    End Function

    Protected Shared Function GetRasterValueInternal(raster As RasterM,
                                                     values() As Single,
                                                      row As Integer, col As Integer) As Single
        ' Returns NoData when either argument is missing, when the array length differs from the
        ' raster's cell count (values from another grid), or when raster(row, col) is False.
        If raster Is Nothing OrElse values Is Nothing OrElse values.Length <> raster.CellCount OrElse Not raster(row, col) Then
            Return NoData
        Else
            Return values(raster.CellIndex(row, col))
        End If
    End Function

#End Region

#Region "Export art"
    ''' <summary>
    ''' Exports the current map view's grid, not the full source, as raw floats followed by a
    ''' header.
    ''' </summary>
    Public Sub PromptExportCurrentViewToFLT(sender As Object, e As EventArgs)

        Dim fltFilename As String = Layer.GetExportFilename("Enter Flt Filename", "Binary Float File (*.flt)|*.flt")
        If fltFilename <> "" Then
            Dim raster As RasterM = SharedData.RasMapper.Raster
            Dim rasterValues() As Single = Nothing
            If Resample(raster, rasterValues) Then
                WriteFLT(fltFilename, raster, rasterValues)
            Else
                MessageBox.Show("Error reading values for export.")
            End If
        End If

    End Sub

    Public Sub mnuExportCurrentViewToImage(sender As Object, e As EventArgs)

        Dim imageFilename As String = Layer.GetExportFilename("Image Filename", "JPG (*.jpg)|*.jpg|PNG (*.png)|*.png")

        If imageFilename <> "" Then
            Try

                ' The image's cell count scales with the square of the dpi ratio. For example,
                ' 1,000,000 view cells at 96 dpi exported at 600 dpi gives 6.25² × 1,000,000 =
                ' 39,062,500 cells.
                Dim currentResolution As Integer = SharedData.RasMapper.ScreenResolution

                Dim strResolution As String = InputBox("Enter dpi for storing image (current screen resolution is " & currentResolution.ToString & ")", "Export Terrain as image", "600")
                Dim newResolution As Integer
                Dim canConvertResolution As Boolean = Integer.TryParse(strResolution, newResolution)
                ' Non-numeric, zero or negative input cancels the export without a message.
                If canConvertResolution AndAlso newResolution > 0 Then

                    SharedData.RasMapper.Cursor = Cursors.WaitCursor

                    Dim cellCountImage As Integer = CType(CType(SharedData.RasMapper.Raster.CellCount, Double) * (newResolution / currentResolution) ^ 2, Integer)

                    Dim sRaster As RasterM = RasterM.ComputeRasterM(cellCountImage, SharedData.RasMapper.ExtentUsed)

                    Dim buffer As Bitmap = Nothing
                    Dim bmp As Bitmap = Nothing
                    sRaster.EnsureBitmapSize(buffer)
                    sRaster.EnsureBitmapSize(bmp)

                    ' Fresh buffers sized to the new raster, because ComputeBitmap's passes index
                    ' all arrays on the same grid.
                    Dim bufferColors(sRaster.CellCount - 1) As Integer
                    Dim bufferValues(sRaster.CellCount - 1) As Single
                    Dim plottedElevations(sRaster.CellCount - 1) As Single

                    ComputeBitmap(sRaster, buffer, bufferColors, bufferValues, bmp, plottedElevations)

                    Dim ext As String = IO.Path.GetExtension(imageFilename).ToLower
                    If ext = ".jpg" Then
                        bmp.Save(imageFilename, Imaging.ImageFormat.Jpeg)
                    Else
                        bmp.Save(imageFilename, Imaging.ImageFormat.Png)
                    End If
                    ' The world file places the image on the map.
                    sRaster.WriteWorldFile(imageFilename)
                    buffer.Dispose()
                    bmp.Dispose()
                Else
                    Exit Sub
                End If
                SharedData.RasMapper.Cursor = Cursors.Default

                MessageBox.Show("Terrain exported to image file:" & imageFilename)
            Catch ex As Exception
                SharedData.RasMapper.Cursor = Cursors.Default
                MessageBox.Show("Error exporting terrain as image: " & vbCr & vbCr & ex.Message)
            End Try

        End If
    End Sub

#End Region

#Region "CreateStaticRaster"

    ''' <summary>
    ''' Writes the map's projection into the file when SRSFilenameShowStatus(False) is True.
    ''' Otherwise it warns only if an SRS file name is set and a mapper exists.
    ''' </summary>
    Public Shared Sub AddProjection(filename As String)
        If SharedData.SRSFilenameShowStatus(False) Then
            GDALAssist.Metadata.SetProjectionInfo(filename, SharedData.SRSProjection)
        Else
            If SharedData.SRSFilename <> "" AndAlso SharedData.RasMapper IsNot Nothing Then
                SharedData.RasMapper.StatusMessageAdd("Warning - SRS Projection not available")
            End If
        End If
    End Sub

    ''' <summary>
    ''' GDAL geotransform order: top-left X, cell width, rotation, top-left Y, rotation, then a
    ''' negative cell height because rows run south. For example, with minX 1000, maxY 5000 and
    ''' cellSize 2, cell (row 3, col 4) starts at X 1008 and Y 4994.
    ''' </summary>
    Public Shared Sub AddGeoreferencing(filename As String, minX As Double, maxY As Double, cellSize As Double)
        Dim geoReference(5) As Double
        geoReference(0) = minX
        geoReference(1) = cellSize
        geoReference(2) = 0
        geoReference(3) = maxY
        geoReference(4) = 0
        geoReference(5) = -cellSize
        Metadata.SetLocationInfo(filename, geoReference)
    End Sub

    Public Shared Sub AddHistogram(filename As String, Optional tilesWithData As List(Of Integer) = Nothing, Optional progReport As Action(Of Integer) = Nothing, Optional CheckPendingCancellation As Func(Of Boolean) = Nothing)
        ' Always 256 buckets; DefaultHistogramBucketCount is not used here.
        Dim bucketCount As Integer = 256
        Dim ints() As Integer = Nothing
        ' Progress goes to progReport if one is given, messages are dropped, and cancellation
        ' checks are passed through.
        Dim reporter As New Global.Utility.Progress.ActionProgressReporter(Sub(p) progReport?.Invoke(p), Sub(msg, msgType) Exit Sub, CheckPendingCancellation)
        ' When a tile list is given, the histogram is computed only over those tiles.
        If tilesWithData.IsNullOrEmpty Then
            FloatTiffWriter.ComputeSetHistogram(filename, bucketCount, ints, reporter)
        Else
            FloatTiffWriter.ComputeSetHistogramPartial(filename, bucketCount, ints, tilesWithData, reporter)
        End If
    End Sub

    Public Shared Sub AddOverlays(filename As String, width As Integer, height As Integer, UseNearest As Boolean, ReportStdOut As Action(Of Char), ReportStdErr As Action(Of Char), SetProcess As Action(Of Process))

        Dim maxDim As Integer = Math.Max(width, height)
        ' Rasters no larger than DefaultOverlayTileSize in both dimensions get no overviews.
        If maxDim > DefaultOverlayTileSize Then
            Dim defaultOverlayString As String = GetDefaultOverlayString(maxDim)


            Dim methodString As String
            If UseNearest Then
                methodString = "-r near"
            Else
                methodString = "-r average"
            End If
            ' The gdaladdo arguments are the method, the quoted file and then the levels. For a
            ' 1000-cell dimension this gives: -r average --config COMPRESS_OVERVIEW DEFLATE "file"
            ' 2 4.
            methodString &= " --config COMPRESS_OVERVIEW DEFLATE "


            Dim stdout As String = ""
            Dim stdErr As String = ""
            Executables.GdalAddo(methodString & """" & filename & """" & defaultOverlayString, stdout, stdErr,
                              ReportStdOut, ReportStdErr, SetProcess)
        End If
    End Sub

    Public Shared Function GetDefaultOverlayString(maxDimension As Integer) As String
        Dim levelsString As String = ""
        Dim multRaw As Integer = 1
        ' Doubles the factor until the reduced size fits within a tile. For 1000 cells, factor 2
        ' gives 500 (too big) and factor 4 gives 250, so the string is " 2 4". For 256 cells the
        ' string is empty.
        Do Until Math.Ceiling(maxDimension / multRaw) <= DefaultOverlayTileSize
            multRaw *= 2
            levelsString &= " " & multRaw
        Loop
        Return levelsString
    End Function

    Public Shared Sub AddSRSGeorefAddo(filename As String, width As Integer, height As Integer, minX As Double, maxY As Double, cellSize As Double, UseNearest As Boolean, ReportStdOut As Action(Of Char), ReportStdErr As Action(Of Char), ReportProcID As Action(Of Process))
        ' Projection, then georeferencing, then overviews. The overviews are built from the file
        ' as it stands after the first two steps.
        AddProjection(filename)
        AddGeoreferencing(filename, minX, maxY, cellSize)
        AddOverlays(filename, width, height, UseNearest, ReportStdOut, ReportStdErr, ReportProcID)

    End Sub

    Public Shared Sub AddSRSGeoref(filename As String, minX As Double, maxY As Double, cellSize As Double)
        AddProjection(filename)
        AddGeoreferencing(filename, minX, maxY, cellSize)
    End Sub

    ''' <summary>
    ''' Deletes any old VRT (a missing file is no error), builds a new one from the files with
    ''' gdalbuildvrt, then stores statistics derived from its histogram.
    ''' </summary>
    Public Shared Sub CreateVRT(filenames() As String, vrtFilename As String, ProgressReport As System.Action(Of Integer))

        'Build an overall vrt file
        IO.File.Delete(vrtFilename)
        Dim stdOutput As String = ""
        Dim errOutput As String = ""


        Executables.GdalBuildVRT(filenames, vrtFilename, stdOutput, errOutput, Nothing, Nothing, Nothing)


        Dim hist As Histogram = GetVRTHistogram(vrtFilename, ProgressReport)


        Dim minimum As Double = hist.Minimum
        Dim maximum As Double = hist.Maximum
        Dim mean As Double = hist.ComputeMean
        Dim standardDeviation As Double = hist.ComputeStandardDeviation
        ' Statistics come from the histogram rather than a scan of the pixels.
        GDALAssist.GDALRaster.SetStats(vrtFilename, minimum, maximum, mean, standardDeviation)

    End Sub

    ''' <summary>
    ''' Uses the VRT's stored histogram if there is one. Otherwise it merges each source's stored
    ''' histogram and statistics, converts the merged bins to cell counts, and writes them to the
    ''' VRT, so later calls take the fast path.
    ''' </summary>
    Public Shared Function GetVRTHistogram(vrtFilename As String, ProgressReport As Action(Of Integer)) As Histogram

        Dim xmin As Double
        Dim xmax As Double
        Dim ints() As Integer = Nothing
        GDALAssist.GDALRaster.ReadCurrentHistogram(vrtFilename, xmin, xmax, ints, Nothing)

        Dim hist As Histogram
        If ints IsNot Nothing AndAlso ints.Count > 0 Then

            Dim CellArea As Double
            Using gr As New GDALAssist.GDALRaster(vrtFilename)
                CellArea = gr.GetCellSizeX * gr.GetCellSizeY
            End Using

            If ProgressReport IsNot Nothing Then
                ProgressReport.Invoke(100)
            End If
            hist = New Histogram(xmin, xmax, ints, CellArea)

        Else

            Dim progress As Double = 0.0
            Dim sources() As String = GDALAssist.GDALRaster.GetVRTSources(vrtFilename)

            Dim histList As New List(Of Histogram)

            'Computing histogram may take a while. 

            For Each source As String In sources
                If source <> vrtFilename Then


                    Dim sourceCellArea As Double
                    Using gr As New GDALAssist.GDALRaster(source)
                        sourceCellArea = gr.GetCellSizeX * gr.GetCellSizeY
                    End Using

                    Dim tempMin As Double
                    Dim tempMax As Double
                    Dim tempMean As Double
                    Dim tempStdDev As Double
                    Dim tempValidPercent As Double
                    Dim tempInts() As Integer = Nothing
                    TiffAssist.TiffReader(Of Single).ReadGDALStats(source, 0, tempMin, tempMax, tempMean, tempStdDev, tempValidPercent)
                    tempInts = TiffAssist.TiffReader(Of Single).GetHistogram(source)
                    ' Any source without a stored histogram aborts the whole merge.
                    If tempInts Is Nothing OrElse tempInts.Count = 0 Then
                        Throw New System.Exception("Histogram not set for " & source)
                    End If
                    histList.Add(New Histogram(tempMin, tempMax, tempInts, sourceCellArea))

                End If
                progress += 1 / vrtFilename.Length
            Next

            hist = Histogram.MergeHistograms(histList)

            Dim cellArea As Double
            Using gr As New GDALAssist.GDALRaster(vrtFilename)
                cellArea = gr.GetCellSizeX * gr.GetCellSizeY
            End Using

            Dim values(hist.BinCount - 1) As Long
            For i As Integer = 0 To hist.BinCount - 1
                ' Dividing each merged bin by the VRT's cell area gives the per-cell counts that
                ' SetHistogram stores.
                values(i) = hist(i) / cellArea
            Next

            Dim binValues(values.Count - 1) As Integer

            Dim maxValue As Long = values.Max
            ' SetHistogram takes Integer bins. When a count overflows, every bin is scaled so that
            ' the largest equals Integer.MaxValue. For example, a maximum of twice
            ' Integer.MaxValue halves every bin.
            If maxValue > Integer.MaxValue Then
                For i As Integer = 0 To binValues.Count - 1
                    binValues(i) = CType(Math.Min(Integer.MaxValue, values(i) * CDbl(Integer.MaxValue) / maxValue), Integer)
                Next
            Else
                For i As Integer = 0 To binValues.Count - 1
                    binValues(i) = values(i)
                Next
            End If
            GDALAssist.GDALRaster.SetHistogram(vrtFilename, hist.Minimum, hist.Maximum, binValues)
        End If

        Return hist

    End Function

    Public Shared Sub WriteFLT(filename As String, raster As RasterM, values() As Single)
        ' The extension is forced to .flt, and any existing file is deleted because
        ' FileMode.CreateNew throws if the file exists.
        filename = IO.Path.ChangeExtension(filename, "flt")
        IO.File.Delete(filename)

        Dim bytearry(values.Length * 4 - 1) As Byte
        ' Writes 4 bytes per value in the values array's in-memory order, with no header. The
        ' header file is written separately with NoData as the no-data value.
        Buffer.BlockCopy(values, 0, bytearry, 0, bytearry.Length)
        Dim streamer As New IO.FileStream(filename, IO.FileMode.CreateNew, IO.FileAccess.Write)
        streamer.Write(bytearry, 0, bytearry.Length)
        streamer.Close()

        raster.WriteFloatHeaderfile(filename, NoData)
    End Sub

#End Region

#Region "Source Filenames"
    Public Shared Function SourceFilenames(filename As String) As String()
        ' For a VRT this returns its source list; any other file is returned on its own.
        If IO.Path.GetExtension(filename).ToLower = ".vrt" Then
            Return GDALRaster.GetVRTSources(filename)
        Else
            Return {filename}
        End If
    End Function
#End Region

#Region "Export Art"
    ''' <summary>
    ''' (Debug) Contours the layer over the current view into polygons of the bands between the
    ''' surface fill's values, written to a shapefile the user names.
    ''' </summary>
    Public Sub GenerateContourPolygonsPrompt()
        Dim filename As String = GetExportFilename("Enter name for Contour Polygon Shapefile", "Shapefile (*.shp)|*.shp")
        If String.IsNullOrEmpty(filename) Then Return
        Dim raster As RasterM = SharedData.RasMapper.Raster
        Dim values() As Single = Nothing
        If raster Is Nothing OrElse Not Resample(raster, values) Then Return
        ' Consecutive colour breaks form bands. For example, breaks [0, 10, 20] give lower limits
        ' [0, 10] and upper limits [10, 20], so two bands. At least two breaks are needed.
        Dim breaks() As Single = DirectCast(Symbology.SurfaceFill, SurfaceFill).ColorValues.Select(Function(v) CSng(v)).ToArray
        If breaks.Length < 2 Then Return
        Dim bands As New ContourBandRaster(filename, breaks.Take(breaks.Length - 1).ToArray, breaks.Skip(1).ToArray)
        bands.ContourRaster(raster, values)
        ' The bands are contoured over the resampled view values, then Complete is called.
        bands.Complete()
    End Sub

    ''' <summary>
    ''' Writes one point per cell of each source file at its own resolution, not the view's. Each
    ''' point carries the cell's row, column, centre and value.
    ''' </summary>
    Public Sub ExportPointFilePrompt()
        Dim filename As String = GetExportFilename("Enter name for Point Shapefile", "Shapefile (*.shp)|*.shp")
        If Not String.IsNullOrEmpty(filename) Then

            Dim pvLayer As New PointFeatureLayer("Raster Point File")

            Dim rowColIndex As Integer = pvLayer.AddAttributeColumn("row", GetType(Integer))
            Dim colColIndex As Integer = pvLayer.AddAttributeColumn("col", GetType(Integer))
            Dim XColIndex As Integer = pvLayer.AddAttributeColumn("X", GetType(Double))
            Dim YColIndex As Integer = pvLayer.AddAttributeColumn("Y", GetType(Double))
            Dim zColIndex As Integer = pvLayer.AddAttributeColumn("Value", GetType(Single))

            Dim values(,) As Single
            Dim bandNumber As Integer = 1

            ' Any failure stops the reading, but the points gathered so far are still saved below.
            Try
                For Each rasterFilename As String In SourceFilenames(SourceFilename)
                    Dim raster As RasterM = ImageLayer.ComputeRaster(rasterFilename)
                    If raster IsNot Nothing Then

                        ' Buffer for one row, indexed by column. It is resized for each source
                        ' because column counts can differ.
                        ReDim values(raster.Cols - 1, 0)

                        Using gr = New GDALAssist.GDALRaster(rasterFilename)

                            ' Iterate through cells in the raster
                            For row As Integer = 0 To raster.Rows - 1

                                'Read values for the entire row at once to improve performance
                                'Get the values as a 2D array
                                'and get the Y coordinate for the entire row
                                Dim yCoord As Double = raster.CellCenterY(row)
                                ' Reads band 1 from offset (0, row), with size cols × 1, into
                                ' values, so values(col, 0) holds the cell at col.
                                gr.ReadBand(Of Single)(bandNumber, 0, row, raster.Cols, 1, raster.Cols, 1, values)

                                For col As Integer = 0 To raster.Cols - 1
                                    ' Create a point
                                    Dim xCoord As Double = raster.CellCenterX(col)

                                    Dim feature As DataRow = pvLayer.AddFeature(New Point(xCoord, yCoord))
                                    feature(XColIndex) = xCoord
                                    feature(YColIndex) = yCoord
                                    feature(rowColIndex) = row
                                    feature(colColIndex) = col
                                    feature(zColIndex) = values(col, 0)
                                Next
                            Next
                        End Using
                    End If
                Next
            Catch

            End Try


            'Set the source filename for the datasource
            pvLayer.SourceFilename = filename

            'Save as a shapefile
            pvLayer.Save()
        End If
    End Sub

#End Region

    Protected Overrides Function CreateIcon() As System.Drawing.Bitmap
        ' Uses the "grid" icon.
        Return CreateImageIcon("grid")
    End Function


End Class
