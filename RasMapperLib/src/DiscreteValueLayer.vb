Imports RasMapperLib.Utilities
Imports RasMapperLib.Mapping
Imports Geospatial.GDALAssist
Imports Geospatial.Rasters
Imports System.Windows.Forms
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.IO
Imports Utility.Extensions
Imports System.Drawing
Imports System.Xml
Imports Geospatial.VectorGeometry


''' <summary>
''' Represents a discrete integer raster.
''' </summary>
Public Class DiscreteValueLayer : Inherits ImageLayer

#Region " Members "
  Private Const DefaultLayerName As String = "Discrete Layer"
  ''' <summary>
  ''' Alpha of the color maps this layer creates (as for land cover), so fills draw half transparent.
  ''' </summary>
  Private Const DefaultAlphaValue As Byte = 128
#End Region

#Region " Constructors "

#Region " Class Constructors "

  Public Sub New()
    Me.New(DefaultLayerName)
  End Sub

  Public Sub New(name As String)
    MyBase.New(name)
    Me.SurfaceFillDiscrete = New ColorMap(Of Integer)(DefaultAlphaValue)
  End Sub

  Public Sub New(name As String, filename As String)
    MyBase.New(name, filename)
    Me.SurfaceFillDiscrete = New ColorMap(Of Integer)(DefaultAlphaValue)
  End Sub

  Public Sub New(name As String, filename As String, cm As ColorMap(Of Integer))
    MyBase.New(name, filename)
    ' The given map is stored as is, with no default substituted.
    Me.SurfaceFillDiscrete = cm
  End Sub

#End Region

#End Region

#Region " Methods "

#Region " Public "

  Public Overrides Function ModifySymbologyShowDialog(Optional ownerForm As System.Windows.Forms.Form = Nothing) As Boolean

    'The message form will show up in the center of the app.
    If ownerForm Is Nothing Then
      ownerForm = RasMapperLib.SharedData.RasMapper
    End If

    ' The class colours are edited in the surface fill dialog, which returns a new color map.
    Dim dlg As New SetSurfaceFill(SurfaceFillDiscrete, False)
    Utilities.Form.PositionDialog(ownerForm, dlg)

    ' Reports whether the dialog changed the colors, so the caller knows to redraw or mark the
    ' project changed.
    If DialogResult.OK <> dlg.ShowDialog(ownerForm) Then Return False
    SurfaceFill = dlg.GetColorMap(GetType(Integer))
    Return True

  End Function

  ' <summary>
  ' Gets the No Data value that is used to indicate no Data is available for this region.
  ' </summary>
  ' <param name="noData">Outputs the Value that represents No Data for this Layer's GIS Dataset.</param>
  ' <returns>Returns whether a valid No Data value was found for this Layer.</returns>
  Public Overridable Overloads Function TryGetNoDataValue(ByRef noData As Integer) As Boolean
    ' The result is cached, so only the first call opens the file.
    If _checkedNoData Then
      noData = _noDataValue
      Return _hasNoData
    End If
    If Not Global.Utility.Files.Paths.FileExistsLong(Me.SourceFilename) Then Return False
    ' This is set only once the file exists, so a missing file is looked up again on a later call.
    ' If the read throws after this point, the layer is treated as having no no-data value from
    ' then on.
    _checkedNoData = True
    Try
      Using gdr As GDALRaster = New GDALRaster(Me.SourceFilename)
        Dim nd() As Double = gdr.GetNoData
        If nd.IsNullOrEmpty Then
          _hasNoData = False
          Return False
        End If
        Dim doubleNoData As Double = nd(0)
        If Double.IsNaN(doubleNoData) Then
          _hasNoData = False
          Return False
        End If
        'Convert double to Integer if possible.
        If doubleNoData > System.Int32.MaxValue OrElse doubleNoData < System.Int32.MinValue Then
          _hasNoData = False
          Return False
        End If
        ' CInt rounds instead of truncating, so a fractional no-data value such as 3.7 is stored
        ' as 4. The range check above keeps CInt from overflowing.
        _noDataValue = CInt(doubleNoData)
        _hasNoData = True
        noData = _noDataValue
        Return True
      End Using
    Catch ex As Exception
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Fills an integer array with the values from this layer.
  ''' </summary>
  ''' <param name="raster">Format used for the raster data.</param>
  ''' <param name="values">Output of the value at each cell.</param>
  ''' <param name="validRegion">portion of the array that contains valid data.</param>
  ''' <returns>False if there was a load error.  Check ErrorMessage for details.</returns>
  ''' <remarks>The values array should be indexed like this: [row * raster.Cols + col].</remarks>
  Public Overloads Function Rasterize(raster As RasterM, ByRef values() As Integer, ByRef validRegion As PixelRange) As Boolean
      Try
          If Not Global.Utility.Files.Paths.FileExistsLong(SourceFilename) Then
              ErrorMessage = "Unable to find file:'" & SourceFilename & "'"
              Return False
          End If
          Using gdr As GDALRaster = New GDALRaster(SourceFilename)
              Return Rasterize(gdr, raster, values, validRegion, ErrorMessage)
          End Using
      Catch ex As Exception
          ErrorMessage = "Error getting data from file: " & SourceFilename.InSingleQuotes & ex.Message
          Return False
      End Try
  End Function

  ''' <summary>
  ''' Fills an integer array with the values from the given raster.
  ''' </summary>
  ''' <param name="gdr">The raster to read data from.</param>
  ''' <param name="raster">Format used for the raster data.</param>
  ''' <param name="values">Output of the value at each cell.</param>
  ''' <param name="validRegion">portion of the array that contains valid data.</param>
  ''' <param name="errorMessage">any error.</param>
  ''' <returns>False if there was a load error.  Check errorMessage for details.</returns>
  ''' <remarks>The values array should be indexed like this: [row * raster.Cols + col].</remarks>
  Public Overloads Shared Function Rasterize( _
     gdr As GDALRaster, _
     raster As RasterM, _
     ByRef values() As Integer, _
     ByRef validRegion As PixelRange, _
     Optional ByRef errorMessage As String = "") As Boolean

      Try
          Dim projection As Projection = SharedData.SRSProjection
          Dim rasterDef As RasterDefinition = Converter.Convert(raster)
          Dim rasterData As RasterData(Of Integer)
          ' The warped read to the shared projection is used only when the source projection is
          ' valid or absent and a shared projection exists. Otherwise the cells are read in the
          ' file's own frame.
          If gdr.GetProjection.IsValid = Geospatial.GDALAssist.SRSValidation.Valid Or gdr.GetProjection.IsValid = Geospatial.GDALAssist.SRSValidation.NoProjection Then
              If Not projection Is Nothing Then
                  rasterData = gdr.ReadWarpedRaster(Of Integer)(projection, rasterDef, Nothing)
              Else
                  rasterData = gdr.ReadRaster(Of Integer)(rasterDef, Nothing, 0)
              End If
          Else
              'RISKY! Uses default method - sometimes PROJ4 WKT causes AV
              rasterData = gdr.ReadRaster(Of Integer)(rasterDef, Nothing, 0)
          End If

          If rasterData Is Nothing Then
              errorMessage = "No data read from file: " & gdr.Filename.InSingleQuotes
              Return False
          End If

          ' An array of the right size is reused. Clearing it leaves every cell outside the valid
          ' region as 0.
          If values Is Nothing OrElse values.Count <> raster.CellCount Then
              ReDim values(raster.CellCount - 1)
          Else
              Array.Clear(values, 0, values.Count)
          End If

          'the data is same indexing scheme as raster object.
          validRegion = rasterData.ValidRegion
          For row As Integer = validRegion.Top To validRegion.Bottom - 1
              For col As Integer = validRegion.Left To validRegion.Right - 1
                  ' Cells are row-major. With Cols = 100, row 2, col 5 is index 205. Bottom and
                  ' Right are exclusive.
                  Dim index As Integer = row * raster.Cols + col
                  values(index) = rasterData.Bands(0)(index)
              Next
          Next

          errorMessage = ""
          Return True
      Catch ex As Exception
          errorMessage = "Error getting data from file: " & gdr.Filename.InSingleQuotes & ex.Message
          Return False
      End Try
  End Function

#End Region

#Region " Protected "

  Protected Overrides Sub MakeBitmapNewWarp(raster As RasterM, colors() As Integer, ByRef bmp As Bitmap)
      ' Both warp paths draw the same way.
      MakeBitmapOldWarp(raster, colors, bmp)
  End Sub

  Protected Overrides Sub MakeBitmapOldWarp(raster As RasterM, colors() As Integer, ByRef bmp As Bitmap)
      Dim colorMap = Me.SurfaceFillDiscrete
      ' TryCast in SurfaceFillDiscrete yields Nothing when SurfaceFill is not an integer color
      ' map, and in that case the bitmap is left unchanged.
      If colorMap Is Nothing Then Return

      Dim validRegion As PixelRange = Nothing
      If Not Rasterize(raster, _mapValues, validRegion) Then
          ' A Nothing bitmap tells the caller nothing could be drawn.
          bmp = Nothing
          Return
      End If

      ' The no-data lookup must run before the coloring below, because it decides which cells
      ' are colored.
      If Not _checkedNoData Then
          _hasNoData = TryGetNoDataValue(_noDataValue)
          _checkedNoData = True
      End If

      'Preserve nodata areas by NOT writing colors to them.
      ' Only the valid region is scanned here. When the layer has a no-data value, cells equal to
      ' it keep whatever color the incoming array already holds.
      Dim hasNoData As Boolean = _hasNoData
      For row As Integer = validRegion.Top To validRegion.Bottom - 1
          For col As Integer = validRegion.Left To validRegion.Right - 1
              Dim i As Integer = row * raster.Cols + col
              If Not hasNoData OrElse Not _mapValues(i).Equals(_noDataValue) Then
                  colors(i) = colorMap.GetColor(_mapValues(i)).ToArgb
              End If
          Next
      Next
      raster.EnsureBitmapSize(bmp)
      Utilities.Drawing.CopyARGBsToBitmap(colors, bmp)
  End Sub

  ''' <summary>
  ''' The values of this raster layer at each cell.
  ''' </summary>
  ''' <remarks>Indexed by: index = row * Cols + col.</remarks>
  Protected _mapValues() As Integer

  ''' <summary>
  ''' Stores whether this layer has a NoData value.
  ''' </summary>
  Private _hasNoData As Boolean

  ''' <summary>
  ''' The layer's value that represents "No Data" for the layer.
  ''' </summary>
  Private _noDataValue As Integer

  ''' <summary>
  ''' Stores whether this layer has been checked for a "No Data" value.
  ''' </summary>
  Private _checkedNoData As Boolean
#End Region

#Region " Public Overrides "

  Public Overrides Function HighlightMouseMove(row As Integer, col As Integer, point As PointM, nearDistance As Double) As Boolean
      ' The length check stops a value array from an earlier, differently sized raster from being
      ' indexed with the current raster's cell index.
      If _mapValues IsNot Nothing AndAlso _
         CurrentPlottedRaster IsNot Nothing AndAlso _
         _mapValues.Length = CurrentPlottedRaster.CellCount AndAlso _
         CurrentPlottedRaster(row, col) Then

          Dim noDataValue As Integer
          If Me.TryGetNoDataValue(noDataValue) Then
              ' No-data cells are not highlighted.
              Return Not _mapValues(CurrentPlottedRaster.CellIndex(row, col)).Equals(noDataValue)
          Else
              Return True
          End If
      Else
          Return False
      End If
  End Function

  Public Overrides Function HighlightPaint(plot As Plot, ByVal g As IGraphics, row As Integer, col As Integer, point As PointM, nearDistance As Double, Optional ByRef balloonText As String = "") As Boolean
      If _mapValues Is Nothing Then Return False
      If Not CurrentPlottedRaster(row, col) Then Return False
      Return TryGetBalloonText(row, col, balloonText)
  End Function

  Private Function TryGetBalloonText(row As Integer, col As Integer, ByRef balloonText As String) As Boolean
      Dim value = _mapValues(CurrentPlottedRaster.CellIndex(row, col))
      Dim noDataValue As Integer
      If Me.TryGetNoDataValue(noDataValue) Then
          ' No-data cells get no tooltip. Other cells read as "Name: value", for example "Landuse:
          ' 7".
          If value.Equals(noDataValue) Then Return False
          balloonText = Name & ": " & value.ToString
          Return True
      End If
      balloonText = Name & ": " & value.ToString
      Return True
  End Function

  Public Overrides Function GetBalloonText(row As Integer, col As Integer, point As PointM, nearDistance As Double) As String
      If _mapValues Is Nothing OrElse CurrentPlottedRaster Is Nothing OrElse Not CurrentPlottedRaster(row, col) Then
          Return ""
      End If
      Dim balloonText As String = ""
      ' The result is ignored, so no-data cells return an empty string.
      TryGetBalloonText(row, col, balloonText)
      Return balloonText

  End Function

  Protected Overrides Sub XMLSaveMetadata(doc As XmlDocument, xmlLayer As XmlElement)
      MyBase.XMLSaveMetadata(doc, xmlLayer)
      'For legacy reasons (and to keep the file smaller), SurfaceFill is null if it equals the dafault.
      xmlLayer.AppendChild(Me.SurfaceFillDiscrete?.XMLSave(doc))
  End Sub

  Protected Overrides Sub XMLLoadMetadata(ByVal xmlLayer As XmlElement)
      MyBase.XMLLoadMetadata(xmlLayer)

      'For legacy reasons (and to keep the file smaller), SurfaceFill is null if it equals the dafault.
      If Me.SurfaceFillDiscrete Is Nothing Then
          ' If no color map was restored from the project, a default one with the default alpha is
          ' used so that drawing always has a map.
          Me.SurfaceFillDiscrete = New ColorMap(Of Integer)(DefaultAlphaValue)
      End If
  End Sub

#End Region

#End Region

#Region "Properties"

  Public Property SurfaceFillDiscrete As ColorMap(Of Integer)
    Get
      ' This yields Nothing whenever SurfaceFill holds a color map of another type.
      Return TryCast(SurfaceFill, ColorMap(Of Integer))
    End Get
    Set(value As ColorMap(Of Integer))
      SurfaceFill = value
    End Set
  End Property

#End Region

End Class
