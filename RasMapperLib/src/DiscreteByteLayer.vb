''' <summary>
''' on a plot all pixels of a certain value can be set to a given color
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class DiscreteByteLayer
    Inherits ImageLayer
    ''' <summary>
    ''' Colour lookup for each byte value. The Alpha setter pushes the layer's alpha into it, and
    ''' XMLLoadMetadata may replace it.
    ''' </summary>
    Private _cm As ColorByteMap
    ''' <summary>
    ''' One byte per cell of the last rasterized plot, in row-major order (index = row * Cols +
    ''' col). Rasterize reuses it across redraws, and the highlight methods read it.
    ''' </summary>
    Protected _mapValues As Byte()
    Private _hasNoData As Boolean
    Private _noDataValue As Byte
    ''' <summary>
    ''' Makes the no-data lookup happen only once: the first bitmap build calls TryGetNoDataValue
    ''' and caches the result in _hasNoData and _noDataValue. Later builds do not read the file
    ''' again.
    ''' </summary>
    Private _checkedNoData As Boolean

    Public Sub New()
        MyBase.New("DiscreteByteLayer")
        _cm = New ColorByteMap(Alpha)
    End Sub

    Public Sub New(ByVal name As String)
        MyBase.New(name)
        _cm = New ColorByteMap(Alpha)
    End Sub

    Public Sub New(ByVal name As String, ByVal alpha As Byte)
        MyBase.New(name, alpha)
        ' Me.Alpha is needed here because the parameter alpha hides the property.
        _cm = New ColorByteMap(Me.Alpha)
    End Sub

    Public Sub New(ByVal name As String, filename As String)
        MyBase.New(name, filename)
        ' Uses the colour map that TryFindColorMap finds for the source file, or a default map
        ' with the layer's alpha if none is found.
        TryInitializeColorMapFromFile()
    End Sub

    Public Sub New(ByVal name As String, filename As String, ByVal alpha As Byte)
        MyBase.New(name, filename, alpha)
        TryInitializeColorMapFromFile()
    End Sub

    Public Sub New(ByVal name As String, filename As String, cm As ColorByteMap)
        ' Takes the alpha from the supplied map, so the layer and its map start with the same
        ' transparency.
        MyBase.New(name, filename, cm.Alpha)
        _cm = cm
    End Sub

    Private Sub TryInitializeColorMapFromFile()
        Dim strFname As String = Me.SourceFilename
        Dim cm As ColorByteMap = Nothing
        cm = ColorByteMap.TryFindColorMap(strFname)
        If cm Is Nothing Then
            cm = New ColorByteMap(Alpha)
        End If
        _cm = cm
    End Sub

    Public Overrides Property Alpha As Byte
        Get
            Return MyBase.Alpha
        End Get
        Set(value As Byte)
            MyBase.Alpha = value
            ' Keeps the map's alpha in step with the layer, so colours from GetColor carry the
            ' layer's transparency.
            _cm.Alpha = value
        End Set
    End Property

    Public ReadOnly Property ColorByteMap As ColorByteMap
        Get
            Return _cm
        End Get
    End Property

    Public Overridable Sub ForceQueryAllColors()
        ' Calls GetColor for all 256 byte values and throws the results away, so only the effects
        ' of GetColor on _cm matter.
        For i As Integer = 0 To 255
            _cm.GetColor(CByte(i))
        Next
    End Sub

    ''' <summary>
    ''' Reads the first no-data value of the source raster. It returns False if the file is missing,
    ''' if no value or NaN is reported, if any exception occurs, or if the value does not parse as a
    ''' Byte.
    ''' </summary>
    Public Overridable Function TryGetNoDataValue(ByRef noData As Byte) As Boolean
        If Not IO.File.Exists(SourceFilename) Then Return False
        Try
            Using gdr = New GDALAssist.GDALRaster(SourceFilename)
                Dim nds() As Double = gdr.GetNoData
                If nds.IsNullOrEmpty Then Return False
                Dim nd As Double = nds(0)
                If Double.IsNaN(nd) Then Return False
                ' The text round trip accepts only whole numbers from 0 to 255. For example, 255
                ' gives "255", which succeeds, while -9999 or 12.5 makes TryParse fail.
                Return Byte.TryParse(nd.ToString, noData)
            End Using
        Catch e As Exception
            Return False
        End Try
    End Function

    Public Overrides Sub ShowPropertiesWindow(Optional ByVal layerTab As LayerProperties.LayerPropertyTab = LayerProperties.LayerPropertyTab.SymbologyTab)
        Dim pw As New DiscreteByteProperty
        pw.EditColors(Me)
    End Sub

    ''' <summary>
    ''' Reads band 1 of the source file onto the plot grid of raster, filling values with one byte
    ''' per cell. On failure it returns False and usually sets ErrorMessage.
    ''' </summary>
    Function Rasterize(ByVal raster As RasterM, ByRef values As Byte(), ByRef validRegion As System.Drawing.Rectangle) As Boolean
        Try
            'make sure the file is there
            If Not IO.File.Exists(SourceFilename) Then
                ErrorMessage = "Unable to find file:'" & SourceFilename & "'"
                Return False
            End If
            Dim projPlot As GDALAssist.Projection = SharedData.SRSProjection
            Dim corners As New GDALAssist.Corners(raster.MaxY, raster.MinX, raster.MaxX, raster.MinY)
            Dim rd As GDALAssist.RasterData(Of Byte)
            'get  RasterData
            Using gdr As New GDALAssist.GDALRaster(SourceFilename)
                ' And binds tighter than Or. So the reprojecting read runs when the SRS is valid,
                ' or when it reports no data fields and a plot projection exists. Otherwise the
                ' file is read without reprojection onto the same corners.
                If gdr.GetProjection.IsValid = GDALAssist.SRSValidation.SRS_VALID_DATA Or gdr.GetProjection.IsValid = GDALAssist.SRSValidation.SRS_NO_DATA_NO_DATA_FIELDS And Not (projPlot Is Nothing) Then
                    rd = gdr.ReadRaster(Of Byte)(projPlot, corners, 1, raster.Cols, raster.Rows, _resampleMethod, , , , , 2)
                Else
                    rd = gdr.ReadRasterSimple(Of Byte)(corners, raster.Cols, raster.Rows)
                End If
            End Using
            ' A null read returns False without touching ErrorMessage, so any earlier message
            ' stays.
            If rd Is Nothing Then Return False
            'fill byte array
            If values Is Nothing OrElse values.Count <> raster.CellCount Then
                ReDim values(0 To raster.CellCount - 1)
            Else
                Array.Clear(values, 0, values.Count)
            End If
            validRegion = rd.ValidRegion
            ' Copies only cells inside ValidRegion, with the same row-major index used on both
            ' sides. For example, with Cols = 100, row 2, column 5 is index 205.
            For r As Integer = validRegion.Top To validRegion.Bottom - 1
                For c As Integer = validRegion.Left To validRegion.Right - 1
                    Dim index As Integer = r * raster.Cols + c
                    values(index) = rd.Bands(0)(index)
                Next
            Next
            ErrorMessage = ""
            Return True
        Catch e As Exception
            ' The exception message is appended straight after the closing quote, with no
            ' separator.
            ErrorMessage = "Error getting byte data from file: '" & SourceFilename & "'" & e.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same as the file-based overload, but it reads from a raster the caller already opened and
    ''' still owns. It is not disposed here, and no file-existence check is made.
    ''' </summary>
    Function Rasterize(ByVal gdr As GDALAssist.GDALRaster, ByVal raster As RasterM, ByRef values As Byte(), ByRef validRegion As System.Drawing.Rectangle) As Boolean
        Try
            Dim projPlot As GDALAssist.Projection = SharedData.SRSProjection
            'corners = The extent of the incoming raster
            Dim corners As New GDALAssist.Corners(raster.MaxY, raster.MinX, raster.MaxX, raster.MinY)
            Dim rd As GDALAssist.RasterData(Of Byte)
            'get  RasterData
            If gdr.GetProjection.IsValid = GDALAssist.SRSValidation.SRS_VALID_DATA Or gdr.GetProjection.IsValid = GDALAssist.SRSValidation.SRS_NO_DATA_NO_DATA_FIELDS And Not (projPlot Is Nothing) Then
                rd = gdr.ReadRaster(Of Byte)(projPlot, corners, 1, raster.Cols, raster.Rows, _resampleMethod, , , , , 2)
            Else
                rd = gdr.ReadRasterSimple(Of Byte)(corners, raster.Cols, raster.Rows)
            End If
            If rd Is Nothing Then Return False
            'fill byte array
            If values Is Nothing OrElse values.Count <> raster.CellCount Then
                ReDim values(0 To raster.CellCount - 1)
            Else
                Array.Clear(values, 0, values.Count)
            End If
            validRegion = rd.ValidRegion
            For r As Integer = validRegion.Top To validRegion.Bottom - 1
                For c As Integer = validRegion.Left To validRegion.Right - 1
                    Dim index As Integer = r * raster.Cols + c
                    values(index) = rd.Bands(0)(index)
                Next
            Next
            ErrorMessage = ""
            Return True
        Catch e As Exception
            ErrorMessage = "Error getting byte data from file: '" & SourceFilename & "'" & e.Message
            Return False
        End Try
    End Function

    Protected Overrides Sub MakeBitmapNewWarp(ByVal raster As RasterM, ByVal colors() As Integer, ByRef bmp As System.Drawing.Bitmap)
        ' Both warp paths share one implementation.
        MakeBitmapOldWarp(raster, colors, bmp)
    End Sub

    ''' <summary>
    ''' Turns _mapValues into ARGB values in the caller's colors array and copies them into bmp.
    ''' Entries that are skipped keep whatever colors already held.
    ''' </summary>
    Protected Overrides Sub MakeBitmapOldWarp(ByVal raster As RasterM, ByVal colors() As Integer, ByRef bmp As System.Drawing.Bitmap)
        Dim validRegion As System.Drawing.Rectangle
        If Not Rasterize(raster, _mapValues, validRegion) Then
            ' A failed read leaves the caller with no bitmap.
            bmp = Nothing
            Return
        End If
        If Not _checkedNoData Then
            _hasNoData = TryGetNoDataValue(_noDataValue)
            _checkedNoData = True
        End If
        ' With a no-data value, every cell is coloured except exact no-data matches. This includes
        ' zeroed cells outside the valid region, which get the colour of value 0 unless 0 is the
        ' no-data value.
        If _hasNoData Then
            For i = 0 To _mapValues.Count - 1
                If _mapValues(i) = _noDataValue Then Continue For
                colors(i) = _cm.GetColor(_mapValues(i)).ToArgb
            Next
        Else
            ' Without a no-data value, only the valid region is coloured.
            For r = validRegion.Top To validRegion.Bottom - 1
                For c = validRegion.Left To validRegion.Right - 1
                    Dim index As Integer = r * raster.Cols + c
                    colors(index) = _cm.GetColor(_mapValues(index)).ToArgb
                Next
            Next
        End If
        ' The bitmap is sized to the raster before the colours are copied in.
        raster.EnsureBitmapSize(bmp)
        Utility.Drawing.CopyARGBsToBitmap(colors, bmp)
    End Sub

    ''' <summary>
    ''' returns true if something should be hightlighted around the mouse
    ''' </summary>
    ''' <remarks>this should be overridden by layers that use a color highlight on mouse move</remarks>
    Public Overrides Function HighlightMouseMove(ByVal row As Integer, ByVal col As Integer, ByVal point As PointM, ByVal nearDistance As Double) As Boolean
        ' _mapValues may come from a raster of a different size. So the lengths must match, and
        ' the raster's default property must return True for the cell, before it is indexed.
        If _mapValues IsNot Nothing AndAlso _
           CurrentPlottedRaster IsNot Nothing AndAlso _
           _mapValues.Length = CurrentPlottedRaster.CellCount AndAlso _
           CurrentPlottedRaster(row, col) Then
            Dim mapValue As Byte = _mapValues(CurrentPlottedRaster.CellIndex(row, col))
            ' Value 0 counts as nothing to highlight.
            Return (mapValue > 0)
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Draws highlights on the graphics object based on the mouse location
    ''' </summary>
    ''' <remarks>This is called from Plot.OnPaintMapNotify, so painting should be pretty fast</remarks>
    Public Overrides Function HighlightPaint(ByVal plot As Plot, ByVal g As System.Drawing.Graphics, ByVal row As Integer, ByVal col As Integer, ByVal point As PointM, ByVal nearDistance As Double, Optional ByRef balloonText As String = "") As Boolean
        If _mapValues Is Nothing Then Return False
        If Not CurrentPlottedRaster(row, col) Then Return False
        ' Unlike HighlightMouseMove, this only checks that _mapValues exists and that the cell is
        ' accepted, not that the sizes match.
        Dim mapValue As Byte = _mapValues(CurrentPlottedRaster.CellIndex(row, col))
        If mapValue > 0 Then
            ' Nothing is drawn on g; only the balloon text is set. For example, a layer named
            ' Soils at a cell holding 7 gives "Soils: 7".
            balloonText = Name & ": " & mapValue.ToString
            Return True
        Else
            Return False
        End If
    End Function

    Protected Overrides Sub XMLSaveMetadata(doc As System.Xml.XmlDocument, xmlLayer As System.Xml.XmlElement)
        MyBase.XMLSaveMetadata(doc, xmlLayer)
        ' The colour map is written into the same layer element, after the base metadata.
        _cm.XMLSave(doc, xmlLayer)
    End Sub

    Protected Overrides Sub XMLLoadMetadata(xmlLayer As System.Xml.XmlElement)
        MyBase.XMLLoadMetadata(xmlLayer)
        Dim xmlCMN As Xml.XmlNode = xmlLayer.SelectSingleNode("ColorByteMap") 'not XmlElement, in case other legacy formats
        ' If there is no ColorByteMap child, the current map is kept.
        If xmlCMN IsNot Nothing Then
            Try
                ' Invalid XML, or XML that throws, falls back to a default map with the current
                ' alpha. A valid map brings its own alpha, and the layer's base Alpha is not
                ' changed to match it.
                If ColorByteMap.ValidateXML(xmlCMN) Then
                    _cm = New ColorByteMap(xmlCMN)
                Else
                    _cm = New ColorByteMap(Alpha)
                End If
            Catch e As Exception
                _cm = New ColorByteMap(Alpha)
            End Try
        End If
    End Sub

End Class
