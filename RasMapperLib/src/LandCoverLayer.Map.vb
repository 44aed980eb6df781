' Draws the land cover layer onto the map and answers hover queries. PlotLayer rasterizes class
' IDs over the plot grid through the cached resampler. It keeps that grid and the ID array for
' later lookups and paints each cell that is not NoData with its color-map color. The highlight
' and balloon methods read the same stored array, so they answer only for the grid plotted last.
Imports Geospatial.Vectors
Imports Geospatial.Rendering
Imports Geospatial.Rasters
Imports Geospatial.Rasters.Classifications
Imports Utility.Extensions
Imports Utility.Files
Imports RasMapperLib.Utilities

Partial Public Class LandCoverLayer
#Region " Mapping "

    Public Overrides Sub ResetDefaultSymbology()
    End Sub

    Private _currentPlottedRaster As RasterM
    Private _mapValues() As Integer
    Private _inMiddleOfPlotting As Boolean = False

    ''' <summary>
    ''' The ID list passed to SyncValues leaves out NoData, and NoData cells keep whatever color the
    ''' buffer already held. Any error simply ends the plot. The Finally block clears the flag that
    ''' HandleColorValuesChanged checks, including on early returns.
    ''' </summary>
    Public Overrides Sub PlotLayer(ByVal plot As Plot, ByVal g As IGraphics)
        Try
            _inMiddleOfPlotting = True
            Dim success = Rasterize(plot.Raster, _mapValues)
            ' The plotted grid is recorded even when rasterizing has failed.
            _currentPlottedRaster = plot.Raster
            If Not success Then Return

            Dim csd = SurfaceFillDiscrete
            If csd Is Nothing Then Return
            Dim cls = Classification
            If cls Is Nothing Then Return
            Dim allIDs As New List(Of Integer)
            For Each kvp In cls.GetAllClassifications()
                If kvp.Key <> NoData Then
                    allIDs.Add(kvp.Key)
                End If
            Next
            csd.SyncValues(allIDs.ToArray())
            Dim buff = plot.BufferColors
            For i = 0 To _mapValues.Count - 1
                If _mapValues(i) <> NoData Then
                    buff(i) = csd.GetColor(_mapValues(i)).ToArgb
                End If
            Next

            plot.WriteColorsToGraphics(g)

        Catch
            Return
        Finally
            _inMiddleOfPlotting = False
        End Try
    End Sub

    ''' <summary>
    ''' Fills values with one class ID per cell of the raster, using Resampler. Returns False and
    ''' sets ErrorMessage when the source file is missing, no resampler can be built, or resampling
    ''' throws.
    ''' </summary>
    Public Function Rasterize(ByVal raster As RasterM, ByRef values As Integer()) As Boolean
        Try
            If Not FileExistsLong(SourceFilename) Then
                ErrorMessage = "Unable to find file: " & SourceFilename.InSingleQuotes()
                Return False
            End If
            Dim resampl = Resampler
            If resampl Is Nothing Then
                ErrorMessage = "Could not initialize reader for " & Name & ": " & SourceFilename.InSingleQuotes()
                Return False
            End If
            Dim rasterDef = Converter.Convert(raster)
            CType(resampl, IResample(Of Integer)).Resample(New ResampleArgs(rasterDef), values)
            Return True
        Catch ex As Exception
            ErrorMessage = "Error getting data from file: " & SourceFilename.InSingleQuotes() & ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function HighlightMouseMove(ByVal row As Integer, ByVal col As Integer, ByVal point As PointM, ByVal nearDistance As Double) As Boolean
        ' Hover lookups apply only when the stored array has as many cells as the plotted grid and
        ' the grid's indexer reports the cell. This keeps an array from a different plot size from
        ' being used.
        If (_mapValues IsNot Nothing AndAlso _currentPlottedRaster IsNot Nothing AndAlso _mapValues.Length = _currentPlottedRaster.CellCount AndAlso _currentPlottedRaster(row, col)) Then
            Return _mapValues(_currentPlottedRaster.CellIndex(row, col)) <> NoData
        End If
        Return False
    End Function

    Public Overrides Function HighlightPaint(ByVal plot As Plot, ByVal g As Geospatial.Rendering.IGraphics, ByVal row As Integer, ByVal col As Integer, ByVal point As PointM, ByVal nearDistance As Double, Optional ByRef balloonText As String = "") As Boolean
        If _mapValues Is Nothing Then Return False
        If Not plot.Raster(row, col) Then Return False
        If (_mapValues(plot.Raster.CellIndex(row, col)) = NoData) Then Return False
        balloonText = GetBalloonText(row, col, point, nearDistance)
        Return True
    End Function

    ''' <summary>
    ''' Builds text such as 5='Forest' n=0.1 %I=20: the class ID, its quoted name, then each
    ''' parameter with a value for that class other than VariableNoData. ManningsN and Percent
    ''' Impervious are shortened to n and %I.
    ''' </summary>
    Public Overrides Function GetBalloonText(row As Integer, col As Integer, point As PointM, nearDistance As Double) As String
        If (_mapValues Is Nothing OrElse _currentPlottedRaster Is Nothing OrElse _mapValues.Length <> _currentPlottedRaster.CellCount OrElse Not _currentPlottedRaster(row, col)) Then Return MyBase.GetBalloonText(row, col, point, nearDistance)
        Dim lcCode = _mapValues(_currentPlottedRaster.CellIndex(row, col))

        If (lcCode = NoData) Then Return MyBase.GetBalloonText(row, col, point, nearDistance)
        Dim msg = lcCode.ToString
        Dim lcName = TryGetLCName(lcCode)
        If (Not String.IsNullOrEmpty(lcName)) Then
            msg &= "=" & lcName.InSingleQuotes()

            If _baseParameters IsNot Nothing Then
                For Each colDetails In _baseParameters
                    Dim f As Single
                    If (colDetails.Values.TryGetValue(lcName, f) AndAlso f <> VariableNoData) Then
                        msg &= " " & TryGetShortVariableName(colDetails.VariableName) & "=" & f.ToString()
                    End If
                Next
            End If
        End If
        Return msg
    End Function

    ''' <summary>
    ''' Asks for a color for every class ID so the color map grows its color array to cover them
    ''' all; the colors returned are not used.
    ''' </summary>
    Public Sub ForceQueryAllColors()
        Dim csd = SurfaceFillDiscrete
        If csd Is Nothing Then Return
        Dim IDs = GetIDs()
        If IDs Is Nothing Then Return
        For Each ID In IDs
            Dim defineToForceColorArrayToExpandSize = csd.GetColor(ID)
        Next
    End Sub

#End Region 'Mapping
End Class
