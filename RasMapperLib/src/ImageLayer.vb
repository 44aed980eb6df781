' Displays a georeferenced image file as a map layer. PlotLayer asks NeedNewBitmap whether the
' cached bitmap is stale. If it is, PlotRaster uses a global flag to pick one of two warp
' routines. Each routine reads pixels through GDALRaster into the plot's shared color buffer and
' copies them into that bitmap. _currentPlottedRaster records the grid the bitmap was built for,
' and the cache check and both exports rely on it. Shared helpers also warp float grids, build a
' grid from a file's native size and extent, and lay a grid over the tiles of a TIFF.
Imports System.ComponentModel
Imports System.Xml
Imports Geospatial.GDALAssist
Imports RasMapperLib.Utility
Imports TiffAssist

Public Class ImageLayer
    Inherits Layer

    ''' <summary>
    ''' Cached bitmap of the last plot, reused while the view grid is unchanged. It is Nothing when
    ''' the layer is outside the view or loading failed, and the exports then do nothing.
    ''' </summary>
    Private _bmp As Bitmap = Nothing
    ''' <summary>
    ''' Holds a name from SharedData.GDALResampleNames. Only the old warp path passes it to GDAL.
    ''' </summary>
    Protected _resampleMethod As String
    ''' <summary>
    ''' Built on first use by the Icon property and cleared by OnSymbologyChanged.
    ''' </summary>
    Private _icon As Bitmap = Nothing
    Private _alpha As Byte = 255
    Private _ShowRasterSourcesPropertyTab As Boolean = True
    ''' <summary>
    ''' The map projection the cached extent was computed in. When SharedData.SRSProjection no
    ''' longer equals it, the Extent getter recomputes.
    ''' </summary>
    Private _extentCameFromProjection As Projection

    ''' <summary>
    ''' Grid of the bitmap currently drawn. PlotLayer sets it to Nothing when nothing was drawn,
    ''' which disables both exports.
    ''' </summary>
    Private _currentPlottedRaster As New RasterM

#Region "Public Properties"

    Public Property ResampleMethod As String
        Get
            Return _resampleMethod
        End Get
        Set(value As String)
            _resampleMethod = value
            ' An unknown name is replaced by the first entry, so the setter only stores a listed
            ' resample name.
            If Not SharedData.GDALResampleNames.Contains(_resampleMethod) Then
                _resampleMethod = SharedData.GDALResampleNames.First
            End If
        End Set
    End Property

    Public ReadOnly Property Icon As Bitmap
        Get
            If _icon Is Nothing Then _icon = CreateIcon()
            Return _icon
        End Get
    End Property

    Public Overridable Property Alpha() As Byte
        Get
            Return _alpha
        End Get
        Set(value As Byte)
            _alpha = value
            ' Alpha is baked into every pixel's ARGB value. Setting ResetBitmap makes
            ' NeedNewBitmap return True, so the next plot rebuilds the bitmap.
            ResetBitmap = True
        End Set
    End Property

    Public Overrides ReadOnly Property ShowRasterSourcesPropertyTab As Boolean
        Get
            Return _ShowRasterSourcesPropertyTab
        End Get
    End Property

    Public Overrides ReadOnly Property Extent As Extent
        Get
            ' With no source file the extent is Nothing, and PlotLayer then skips its overlap
            ' test.
            If Not SourceFileExists Then
                _extent = Nothing
            Else
                Dim currentProj As Projection = SharedData.SRSProjection

                ' Recomputes only when nothing is cached or the map projection has changed since
                ' the last computation.
                If _extent Is Nothing OrElse Not currentProj.Equals(_extentCameFromProjection) Then
                    Try
                        _extentCameFromProjection = currentProj
                        Using gr As New GDALRaster(SourceFilename)
                            Dim imgExtent As Corners
                            ' Corners are reprojected only when a map projection is set and the
                            ' file's projection validates as Complete or WKTOnly. Otherwise the
                            ' native corners are used unchanged, as if already in map coordinates.
                            If currentProj IsNot Nothing AndAlso (gr.GetProjection.IsValid = SRSValidation.Complete Or gr.GetProjection.IsValid = SRSValidation.WKTOnly) Then
                                'NOTE: The projection of the SourceFilename may not match the image's projection exactly
                                imgExtent = gr.GetProjectedExtents(currentProj)
                                ' Extent takes maxX, minX, maxY, minY in that order, here from the
                                ' upper-right and lower-left corners.
                                Return New Extent(imgExtent.UpperRight.X, imgExtent.LowerLeft.X, imgExtent.UpperRight.Y, imgExtent.LowerLeft.Y)
                            Else
                                imgExtent = gr.GetFullNativeExtents
                                Return New Extent(imgExtent.UpperRight.X, imgExtent.LowerLeft.X, imgExtent.UpperRight.Y, imgExtent.LowerLeft.Y)
                            End If
                        End Using
                    Catch ex As Exception
                        ' Any failure opening or reading the file leaves the layer without an
                        ' extent.
                        _extent = Nothing
                    End Try
                End If
            End If
            Return _extent
        End Get
    End Property

    Public Property CurrentPlottedRaster As RasterM
        Get
            Return _currentPlottedRaster
        End Get
        Set(value As RasterM)
            _currentPlottedRaster = value
        End Set
    End Property

#End Region

#Region "Constructors"

    Public Sub New()
        Me.New("Image Layer")
    End Sub

    Public Sub New(ByVal name As String)
        Me.New(name, alpha:=255)
    End Sub

    Public Sub New(ByVal name As String, ByVal alpha As Byte)
        MyBase.New(name)
        Initialize(alpha)
    End Sub

    Public Sub New(ByVal name As String, ByVal filename As String)
        Me.New(name, filename, alpha:=255)
    End Sub

    Public Sub New(ByVal name As String, ByVal filename As String, ByVal alpha As Byte)
        MyBase.New(name, filename)
        Initialize(alpha)
    End Sub

    ''' <summary>
    ''' Assigns the field directly, so ResetBitmap is not touched during construction. The resample
    ''' method starts at the first listed name.
    ''' </summary>
    Public Sub Initialize(ByVal alpha As Byte)
        _alpha = alpha
        _resampleMethod = SharedData.GDALResampleNames.First
    End Sub

#End Region

#Region "Save and Load XML"

    Protected Overrides Sub XMLSaveMetadata(ByVal doc As XmlDocument, ByVal xmlLayer As XmlElement)
        MyBase.XMLSaveMetadata(doc, xmlLayer)
        Utilities.XML.AddTextElement(doc, xmlLayer, "Alpha", Me.Alpha.ToString)
        Utilities.XML.AddTextElement(doc, xmlLayer, "ResampleMethod", _resampleMethod)
    End Sub

    Protected Overrides Sub XMLLoadMetadata(ByVal xmlLayer As XmlElement)
        MyBase.XMLLoadMetadata(xmlLayer)
        ' Goes through the Alpha property, so loading also marks the bitmap for rebuild.
        Me.Alpha = Utilities.XML.ByteTextElement(xmlLayer, "Alpha", 128)
        _resampleMethod = Utilities.XML.StringTextElement(xmlLayer, "ResampleMethod")
        ' The field is assigned directly here, so it needs the same fallback to the first listed
        ' name that the setter applies.
        If Not SharedData.GDALResampleNames.Contains(_resampleMethod) Then
            _resampleMethod = SharedData.GDALResampleNames.First
        End If
    End Sub

#End Region

#Region "Context Menu"
    Protected _mnuImageInfo As ToolStripItem

    ''' <summary>
    ''' Renames the base properties entry and inserts "Image Info" at index 1, just after the first
    ''' existing item. It then appends both image exports to the base export submenu.
    ''' </summary>
    Protected Overrides Sub LoadContextMenuItems(ByVal sender As Object, ByVal e As CancelEventArgs)
        MyBase.LoadContextMenuItems(sender, e)
        Dim cms As ContextMenuStrip = Me.ContextMenuStrip
        _mnuPropertiesTSI.Text = "Image display properties ..."
        _mnuImageInfo = New ToolStripMenuItem("Image Info ...", Nothing, AddressOf ShowInfo)
        cms.Items.Insert(1, _mnuImageInfo)

        'export
        _mnuExport.DropDownItems.Add("Export current image to TIF", Nothing, AddressOf mnuExportToImageGeoTif)
        _mnuExport.DropDownItems.Add("Export current image to JPEG", Nothing, AddressOf mnuExportToJPG)

    End Sub

#End Region

#Region "Plot Layer to Screen"

    ''' <summary>
    ''' Has three outcomes. A layer outside the view drops its bitmap. A stale bitmap is rebuilt and
    ''' drawn. A current bitmap is redrawn as is.
    ''' </summary>
    Public Overrides Sub PlotLayer(plot As Plot, g As Graphics)

        Dim ext As Extent = Me.Extent
        Dim replotRaster As Boolean = True

        ' A Nothing extent skips this test, so the layer still tries to draw.
        If ext IsNot Nothing AndAlso Not plot.Raster.Overlaps(ext) Then
            _bmp = Nothing
        ElseIf NeedNewBitmap(plot.Raster) Then
            ' The bitmap is sized to the view grid before the warp routine fills it. That routine
            ' may replace it or set it to Nothing through ByRef.
            plot.Raster.EnsureBitmapSize(_bmp)
            replotRaster = PlotRaster(plot, _bmp)
            ' Cleared only after a rebuild was attempted, so an Alpha change is applied exactly
            ' once.
            ResetBitmap = False
        End If

        If _bmp IsNot Nothing Then
            ' In the cached path replotRaster stays True, so the bitmap is drawn on every plot.
            ' This class's PlotRaster always returns True, and overrides can return False to
            ' suppress drawing.
            If replotRaster = True Then
                If _currentPlottedRaster Is Nothing Then
                    _currentPlottedRaster = New RasterM
                End If
                ' Records the grid just drawn. NeedNewBitmap compares it with the next plot's
                ' grid, and the exports use it for georeferencing.
                _currentPlottedRaster.Assign(plot.Raster)
                g.DrawImageUnscaled(_bmp, 0, 0)
                PlotTheOptions(plot, g)
                Exit Sub
            End If
        End If
        ' Reached when there is no bitmap or PlotRaster returned False. While this is Nothing,
        ' both exports exit early.
        _currentPlottedRaster = Nothing
    End Sub

    ''' <summary>
    ''' Any one of three conditions triggers a rebuild: no bitmap yet, a pending reset such as an
    ''' Alpha change, or a view grid that differs from the one last drawn.
    ''' </summary>
    Protected Overridable Function NeedNewBitmap(raster As RasterM) As Boolean
        If _bmp Is Nothing Then
            Return True
        ElseIf ResetBitmap = True Then
            Return True
        ElseIf raster.EqualRasterM(_currentPlottedRaster) = False Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Both routines write ARGB values into plot.BufferColors and then copy that buffer into bmp.
    ''' </summary>
    Protected Overridable Function PlotRaster(plot As Plot, ByRef bmp As Bitmap) As Boolean
        If SharedData.UseMarksNewWarpMethod Then
            MakeBitmapNewWarp(plot.Raster, plot.BufferColors, bmp)
        Else
            MakeBitmapOldWarp(plot.Raster, plot.BufferColors, bmp)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Hook for subclasses to draw on top of the image after it is drawn.
    ''' </summary>
    Protected Overridable Sub PlotTheOptions(plot As Plot, g As Graphics)
        'base Layer Class does nothing
    End Sub

#End Region

    ''' <summary>
    ''' Warps srcValues, on srcRaster in srcProj, onto destRaster in destProj by nearest cell. Output
    ''' cells no source value covers are set to noData.
    ''' </summary>
    Public Shared Sub WarpData(srcProj As Projection, srcRaster As RasterM, srcValues As Single(), destProj As Projection, destRaster As RasterM, destValues As Single(), noData As Single)
        ' Every output cell is prefilled with noData, so cells the warp never writes keep noData.
        Global.Utility.Math.ArraySetAll(destValues, noData)
        Geospatial.Rasters.RasterOperations.WarpData(Utilities.Converter.Convert(srcRaster), srcValues, Utilities.Converter.Convert(destRaster), destValues,
                                                     New Geospatial.GDALAssist.ReprojectionTransformer(destProj, srcProj), noData)
    End Sub

    ''' <summary>
    ''' Returns a grid with the file's pixel dimensions and native extent, or Nothing if the file
    ''' cannot be opened or read.
    ''' </summary>
    Public Shared Function ComputeRaster(ByVal filename As String) As RasterM
        Try
            Using gr As New GDALRaster(filename)
                Dim cols As Integer = gr.PixelsWide
                Dim rows As Integer = gr.PixelsTall
                Dim imgExtent As Corners = GDALRaster.GetFullNativeExtents(filename)
                Dim ext As New Extent(imgExtent.UpperRight.X, imgExtent.LowerLeft.X, imgExtent.UpperRight.Y, imgExtent.LowerLeft.Y)
                Return New RasterM(rows, cols, ext)
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

#Region "GlobalGuiMethods"

    Protected Overrides Sub DrawNodeInternal(g As Graphics)
        If IsVisible Then

            MyBase.DrawNodeInternal(g)

            If NodeAndAllParentsChecked() Then
                Dim img As Bitmap = Icon
                Dim rect As Rectangle = Me.GetNodeSymbologyRectangle
                ' Right-aligns the icon in a wider rectangle. For example, a 40-wide rectangle and
                ' a 32-wide icon give x = Right - 32 and width 32.
                If rect.Width > img.Width Then
                    rect = New Rectangle(rect.Right - img.Width, rect.Top, img.Width, rect.Height)
                End If
                g.DrawImage(img, rect)
            End If
        End If
    End Sub

#End Region

#Region "Properties window stuff"

    ''' <summary>
    ''' The dialog starts from the current values. On OK, the values go back through the property
    ''' setters, which validate the method and flag a rebuild, and then the whole map is replotted.
    ''' </summary>
    Public Overrides Sub ShowPropertiesWindow(Optional ByVal layerTab As LayerProperties.LayerPropertyTab = LayerProperties.LayerPropertyTab.SymbologyTab)
        Dim prop As New ImageProperty
        prop.Alpha = Me.Alpha
        prop.ResampleMethod = _resampleMethod
        prop.Text = Me.Name
        If prop.ShowDialog() = DialogResult.OK Then
            'update the layer with the info from the dialog
            Me.ResampleMethod = prop.ResampleMethod
            Me.Alpha = prop.Alpha
            SharedData.RASMapperReplot(Nothing)
        End If
        ' Disposed whichever button closed the dialog.
        prop.Dispose()
    End Sub

    Public Overridable Sub ShowInfo(sender As Object, e As EventArgs)
        Dim ift As New ImageLayerInfo
        ift.ShowInfo(Me.SourceFilename)
    End Sub

    Protected Overrides Sub OnSymbologyChanged()
        MyBase.OnSymbologyChanged()
        _icon = Nothing
    End Sub

#End Region

#Region "Export Image"

    Public Sub mnuExportToImageGeoTif(sender As Object, e As EventArgs)
        ' Both a drawn bitmap and its grid are needed. Neither exists before the first successful
        ' plot.
        If _bmp Is Nothing OrElse _currentPlottedRaster Is Nothing Then Exit Sub
        Dim fname As String = GetExportFilename("Enter TIF Filename", "TIF (*.tif)|*.tif")
        If fname <> "" Then
            _bmp.Save(fname, Imaging.ImageFormat.Tiff)
            ' Writes the GDI+ TIFF first, then passes its size, upper-left corner (MinX, MaxY) and
            ' cell size from the plotted grid so the file can be georeferenced.
            InterpolatedLayer.AddSRSGeorefAddo(fname, _bmp.Width, _bmp.Height, _currentPlottedRaster.MinX, _currentPlottedRaster.MaxY, _currentPlottedRaster.CellSize, True, Nothing, Nothing, Nothing)
        End If
    End Sub

    Public Sub mnuExportToJPG(sender As Object, e As EventArgs)
        If _bmp Is Nothing OrElse _currentPlottedRaster Is Nothing Then Exit Sub
        Dim fname As String = GetExportFilename("Enter JPG Filename", "JPG (*.jpg)|*.jpg")
        If fname <> "" Then
            _bmp.Save(fname, Imaging.ImageFormat.Jpeg)
            ' The world file comes from the grid the bitmap was drawn for, so it matches the saved
            ' pixels.
            _currentPlottedRaster.WriteWorldFile(fname)
        End If
    End Sub

#End Region

#Region "Image and Rescale Images"

    ''' <summary>
    ''' When both projections are usable, reads the view's box reprojected into the image's
    ''' projection at the view's resolution, then WarpImage maps each view cell back to a source
    ''' pixel. Otherwise it reads the view box directly and copies pixel for pixel.
    ''' </summary>
    Protected Overridable Sub MakeBitmapNewWarp(ByVal raster As RasterM, ByVal colors() As Integer, ByRef bmp As Bitmap)
        Try
            If Not System.IO.File.Exists(SourceFilename) Then
                bmp = Nothing
                Me.ErrorMessage = "Error loading image: '" & SourceFilename & "' does not exist."
                Exit Sub
            End If

            Dim targetProj As Projection = SharedData.SRSProjection
            ' Corners take top, left, right, bottom in that order.
            Dim targetBB As New Corners(raster.MaxY, raster.MinX, raster.MaxX, raster.MinY)

            Dim image As RasterData(Of Byte) = Nothing
            Dim indices(raster.CellCount - 1) As Integer

            Using gr As New GDALRaster(SourceFilename)
                If targetProj IsNot Nothing AndAlso (gr.GetProjection.IsValid() = SRSValidation.Complete Or gr.GetProjection.IsValid() = SRSValidation.WKTOnly) Then
                    Dim transBoundingBox As Corners = Projector.GetBoundingBox(targetBB, targetProj, gr.GetProjection, 6)
                    ' Reading at the view's column and row counts keeps the source resolution
                    ' close to the output resolution.
                    image = gr.ReadRasterSimple(Of Byte)(transBoundingBox, raster.Cols, raster.Rows)
                    ' Describes the grid actually read, using image.Height and image.Width, so
                    ' WarpImage can turn source coordinates into fractional cells.
                    Dim sourceRaster As New RasterM(image.Height, image.Width, transBoundingBox.Right, transBoundingBox.Left, transBoundingBox.Top, transBoundingBox.Bottom)
                    WarpImage(gr.GetProjection, sourceRaster, image, targetProj, raster, colors)
                Else 'P9TFW image

                    image = gr.ReadRasterSimple(Of Byte)(targetBB, raster.Cols, raster.Rows)

                    If image IsNot Nothing Then
                        ' Places alpha in the top byte. For example, alpha 128 with R=10, G=20,
                        ' B=30 packs to &H800A141E.
                        Dim alphaBits As Integer = CInt(Me.Alpha) << 24
                        Dim region As Rectangle = image.ValidRegion
                        Dim srcR() As Byte = image.Bands(0)
                        Dim srcG() As Byte = image.Bands(1)
                        Dim srcB() As Byte = image.Bands(2)

                        ' Only cells in ValidRegion are written, and other cells keep whatever the
                        ' buffer already held. The index uses raster.Cols as the row stride
                        ' because the image was read at the view's size.
                        System.Threading.Tasks.Parallel.For(region.Top, region.Bottom, Sub(r)
                                                                    For c As Integer = region.Left To region.Right - 1
                                                                        Dim i As Integer = r * raster.Cols + c
                                                                        colors(i) = alphaBits Or CInt(srcR(i)) << 16 Or CInt(srcG(i)) << 8 Or srcB(i)
                                                                    Next
                                                                End Sub)

                    End If
                End If
            End Using

            ' No image means no bitmap, so PlotLayer draws nothing for this layer.
            If image Is Nothing Then
                bmp = Nothing
            Else
                raster.EnsureBitmapSize(bmp)
                Drawing.CopyARGBsToBitmap(colors, bmp)
            End If

            ' Clears any earlier error once a plot succeeds.
            Me.ErrorMessage = ""
        Catch ex As Exception
            bmp = Nothing
            Me.ErrorMessage = "Error loading image from file: '" & SourceFilename & "'" & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' GDALRaster.ReadRaster does the reprojection and resampling itself, using _resampleMethod.
    ''' The pixels are then packed the same way as in the direct-read path.
    ''' </summary>
    Protected Overridable Sub MakeBitmapOldWarp(ByVal raster As RasterM, ByVal colors() As Integer, ByRef bmp As Bitmap)
        Try
            Dim image As RasterData(Of Byte)
            If Not System.IO.File.Exists(SourceFilename) Then
                bmp = Nothing
                Me.ErrorMessage = "Error loading image: '" & SourceFilename & "' does not exist."
                Exit Sub
            End If

            Dim targetProj As Projection = SharedData.SRSProjection
            Dim targetBB As New Corners(raster.MaxY, raster.MinX, raster.MaxX, raster.MinY)
            Using gr As New GDALRaster(SourceFilename)
                If targetProj IsNot Nothing AndAlso (gr.GetProjection.IsValid = SRSValidation.Complete Or gr.GetProjection.IsValid = SRSValidation.WKTOnly) Then
                    image = gr.ReadRaster(Of Byte)(targetProj, targetBB, raster.Cols, raster.Rows, _resampleMethod, 2)
                Else
                    'P9TFW image
                    image = gr.ReadRasterSimple(Of Byte)(targetBB, raster.Cols, raster.Rows)
                End If
            End Using
            If image Is Nothing Then
                bmp = Nothing
            Else
                Dim region As Rectangle = image.ValidRegion
                System.Threading.Tasks.Parallel.For(region.Top, region.Bottom, Sub(r)
                                                            For c As Integer = region.Left To region.Right - 1
                                                                ' Color.FromArgb(...).ToArgb gives the same packing
                                                                ' as the shift-based loops elsewhere in this file.
                                                                colors(r * raster.Cols + c) = System.Drawing.Color.FromArgb(Me.Alpha, image.Bands(0)(r * raster.Cols + c), image.Bands(1)(r * raster.Cols + c), image.Bands(2)(r * raster.Cols + c)).ToArgb
                                                            Next
                                                        End Sub)

                raster.EnsureBitmapSize(bmp)
                Drawing.CopyARGBsToBitmap(colors, bmp)
            End If
            Me.ErrorMessage = ""
        Catch ex As Exception
            bmp = Nothing
            Me.ErrorMessage = "Error loading image from file: '" & SourceFilename & "'" & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' One solved column of the 8×8 system. It holds the polynomial A + B·c + C·r + D·c·r + E·c² +
    ''' F·r² + G·c²·r + H·r²·c, in target column c and target row r.
    ''' </summary>
    Private Structure TransformCoefficients
        Dim A As Single
        Dim B As Single
        Dim C As Single
        Dim D As Single
        Dim E As Single
        Dim F As Single
        Dim G As Single
        Dim H As Single

        Public Sub New(ByVal rhs(,) As Double, ByVal m As Integer)
            A = CSng(rhs(0, m))
            B = CSng(rhs(1, m))
            C = CSng(rhs(2, m))
            D = CSng(rhs(3, m))
            E = CSng(rhs(4, m))
            F = CSng(rhs(5, m))
            G = CSng(rhs(6, m))
            H = CSng(rhs(7, m))
        End Sub

        ''' <summary>
        ''' Fixes the row at tr and collapses the polynomial to a quadratic in column: intercept +
        ''' coefSC·c + coefSC2·c². For example, the terms without c are A + C·tr + F·tr².
        ''' </summary>
        Public Sub RasterRowCoefficients(ByVal tr As Single, ByRef intercept As Single, ByRef coefSC As Single, ByRef coefSC2 As Single)
            intercept = A + (C + F * tr) * tr
            coefSC = B + (D + H * tr) * tr
            coefSC2 = E + G * tr
        End Sub
    End Structure

    ''' <summary>
    ''' Fits a polynomial from target cells to source cells using eight reference points. It then
    ''' evaluates that polynomial per cell instead of reprojecting every cell.
    ''' </summary>
    Private Sub WarpImage(ByVal sourceProjection As Projection, ByVal sourceRaster As RasterM, ByVal sourcePixels As RasterData(Of Byte), ByVal targetProjection As Projection, ByVal targetRaster As RasterM, ByVal targetPixels() As Integer)
        'Given an image in a GDALRaster and its projection, converted into a sourcePixels() and sourceRaster reader, and given a 
        'targetProjection and targetRaster into which targetPixels() is stored, compute the image for target coordinates and fill it in, _
        'using the 8-point/9-coeff mapping transformation computed from (and converting to) the Projection adapting sourcePixels to targetPixels.

        'Figure the region in targetRaster that overlaps sourceRaster
        'At most, it's sourceRaster's bounds in targetRaster's projection.
        'Make sure it fits within targetRaster (unless it's bigger than targetRaster and doesn't fit)
        'Get the bounding box in targetRaster's projection with its center, NW, N, NE, E, SE, S, SW and W
        Dim srWest As Double = targetRaster.CellCenterX(0)
        ' Uses cell centres, not cell edges, so the sample points fall on actual target cells.
        Dim srEast As Double = targetRaster.CellCenterX(targetRaster.Cols - 1)
        Dim srCenX As Double = (srWest + srEast) * 0.5
        Dim srSouth As Double = targetRaster.CellCenterY(targetRaster.Rows - 1)
        Dim srNorth As Double = targetRaster.CellCenterY(0)
        Dim srCenY As Double = (srSouth + srNorth) * 0.5
        Dim x(7), y(7), x2(7), y2(7), z(7) As Double
        ' The eight points run counterclockwise from south-west: corners and edge midpoints of the
        ' target box.
        x(0) = srWest : y(0) = srSouth
        x(1) = srCenX : y(1) = srSouth
        x(2) = srEast : y(2) = srSouth
        x(3) = srEast : y(3) = srCenY
        x(4) = srEast : y(4) = srNorth
        x(5) = srCenX : y(5) = srNorth
        x(6) = srWest : y(6) = srNorth
        x(7) = srWest : y(7) = srCenY
        ' Copies the points, so x and y keep target coordinates while x2 and y2 are transformed in
        ' place.
        Array.Copy(x, x2, 8) : Array.Copy(y, y2, 8)
        Projector.TransformPoints(targetProjection, sourceProjection, x2, y2, z)
        'Now, x2() and y2() are the eight locations in sourceProjection (In sourceProjection units -- normally m)

        'For the 9-coeff transform, we need to know the locations in source raster coordinates
        Dim srcColD(7), srcRowD(7) As Double
        ' Fractional source column and row for each reference point; these are the right-hand
        ' sides of the system.
        For i As Integer = 0 To 7 : srcColD(i) = sourceRaster.ColD(x2(i)) : srcRowD(i) = sourceRaster.RowD(y2(i)) : Next

        'Compute the 9-coeff transform coefficients to get from x2(), y2() to x(), y() (coords -> cells)
        Dim A(7, 7), B(7, 1) As Double
        Dim colD, rowD As Double
        For i As Integer = 0 To 7
            colD = targetRaster.ColD(x(i))
            rowD = targetRaster.RowD(y(i))
            ' Row i pairs target cell (colD, rowD) with the eight basis terms. The order matches
            ' fields A to H of TransformCoefficients.
            A(i, 0) = 1 : A(i, 1) = colD : A(i, 2) = rowD : A(i, 3) = colD * rowD : A(i, 4) = colD * colD : A(i, 5) = rowD * rowD : A(i, 6) = colD * colD * rowD : A(i, 7) = rowD * rowD * colD
        Next
        For i As Integer = 0 To 7 : B(i, 0) = srcColD(i) : B(i, 1) = srcRowD(i) : Next
        ' Eight points and eight unknowns give an exact fit. Column 0 of B becomes the
        ' source-column coefficients and column 1 the source-row coefficients.
        Utility.Math.GaussJordan(A, B, False)

        Dim transSC As TransformCoefficients = New TransformCoefficients(B, 0)
        Dim transSR As TransformCoefficients = New TransformCoefficients(B, 1)

        'STEP 3: Loop through all cells in targetRaster and through them fill in the values from sourceRaster
        Dim alphaBits As Integer = CInt(Me.Alpha) << 24
        Dim srcR() As Byte = sourcePixels.Bands(0)
        Dim srcG() As Byte = sourcePixels.Bands(1)
        Dim srcB() As Byte = sourcePixels.Bands(2)
        Dim maxsc As Integer = sourceRaster.Cols - 1
        Dim maxsr As Integer = sourceRaster.Rows - 1
        ' Rows are independent and each writes only its own slice of targetPixels, so they run in
        ' parallel.
        System.Threading.Tasks.Parallel.For(0, targetRaster.Rows, Sub(tr)
                                               'tr is targetRaster row index
                                               Dim interceptSC, coefSC, coefSC2 As Single
                                               ' Computed once per row, leaving only the
                                               ' column-dependent terms inside the inner loop.
                                               transSC.RasterRowCoefficients(tr, interceptSC, coefSC, coefSC2)
                                               Dim interceptSR, coefSR, coefSR2 As Single
                                               transSR.RasterRowCoefficients(tr, interceptSR, coefSR, coefSR2)
                                               Dim c As Integer = tr * targetRaster.Cols
                                               For tc As Integer = 0 To targetRaster.Cols - 1
                                                   'tc is targetRaster column index, as is fractional column index in sourceRaster
                                                   Dim sc As Integer = CInt(interceptSC + (coefSC + coefSC2 * tc) * tc)
                                                   ' Target cells that map outside the source are
                                                   ' skipped and keep the buffer's earlier value.
                                                   If sc >= 0 AndAlso sc <= maxsc Then
                                                       Dim sr As Integer = CInt(interceptSR + (coefSR + coefSR2 * tc) * tc)
                                                       If sr >= 0 AndAlso sr <= maxsr Then
                                                           Dim sc2 As Integer = sourceRaster.CellIndex(sr, sc)
                                                           targetPixels(c) = alphaBits Or CInt(srcR(sc2)) << 16 Or CInt(srcG(sc2)) << 8 Or srcB(sc2)
                                                       End If
                                                   End If
                                                   ' Advances on every column, including skipped ones,
                                                   ' so c stays equal to tr·Cols + tc.
                                                   c += 1
                                               Next
                                           End Sub)
    End Sub

#End Region

#Region "Image icon"

    ''' <summary>
    ''' Subclasses override this to change the icon text.
    ''' </summary>
    Protected Overridable Function CreateIcon() As Bitmap
        Return CreateImageIcon("img")
    End Function

    Protected Function CreateImageIcon(txt As String) As Bitmap
        Dim r As Rectangle = GetNodeSymbologyRectangle()
        Dim w As Integer = r.Width
        Dim h As Integer = r.Height


        'Note: with two characters, Width must be at least 2x Height
        w = h * 2

        Dim img As New Bitmap(w, h)
        Dim g As Graphics = Graphics.FromImage(img)
        ' Converts a pixel height to points at the device DPI. For example, h=16 at 96 DPI gives
        ' 12 px, which is 9 pt.
        Dim fsize As Single = h - 4 'pixels
        Dim textFont As New Font(Me.TreeView.Font.FontFamily, fsize * 72.0! / g.DpiX)

        g.FillRectangle(Brushes.LightGray, 0, 0, w, h)
        Dim textSize As SizeF = g.MeasureString(txt, textFont)
        ' Centres the text horizontally and draws it from the top edge.
        g.DrawString(txt, textFont, Brushes.Black, (w - CInt(textSize.Width)) \ 2, 0)
        ' Uses w-1 and h-1 so the one-pixel border stays inside the bitmap.
        g.DrawRectangle(Pens.Black, 0, 0, w - 1, h - 1)
        g.Dispose()
        textFont.Dispose()
        Return img
    End Function

#End Region


#Region "TiffAssist Related"

    ''' <summary>
    ''' Returns a grid with one cell per tile, extended to whole tiles. For example, a
    ''' 1000-pixel-wide image spanning 2000 units gives cells of 2. With 256-pixel tiles that is 512
    ''' units per tile, so 4 tiles across end at minX+2048.
    ''' </summary>
    Public Shared Function TiffTileRaster(Of T As Structure)(ByVal tr As TiffReader(Of T)) As RasterM
        'compute pixel size given the fact that pixels are square, and tiles may not be square pixels
        Dim ext As Corners = GDALRaster.GetFullNativeExtents(tr.Filename)
        Dim imgBounds As New Extent(ext.Right, ext.Left, ext.Top, ext.Bottom)

        Dim deltaX As Double = imgBounds.DeltaX
        Dim deltaY As Double = imgBounds.DeltaY
        Dim cellSizeX As Double = deltaX / tr.GetImageWidth(0)
        Dim cellSizeY As Double = deltaY / tr.GetImageHeight(0)

        ' Uses the larger of the two cell sizes so pixels are treated as square.
        Dim cellD As Double = System.Math.Max(cellSizeX, cellSizeY)

        Dim tileWid As Double = tr.GetTileWidth(0) * cellD   'in map units
        Dim tileNumAcross As Integer = tr.GetNumTilesWide(0)
        Dim tileNumDown As Integer = tr.GetNumTilesTall(0)

        Dim minX As Double = imgBounds.MinX
        Dim maxY As Double = imgBounds.MaxY

        'adjust the imgBounds to be the whole number of cells on the whole number of tiles
        Return New RasterM(tileNumDown, tileNumAcross, minX + tileNumAcross * tileWid, minX, maxY, maxY - tileNumDown * tileWid)

    End Function

#End Region


End Class
