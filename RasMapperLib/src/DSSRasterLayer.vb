' Draws gridded rasters from a DSS file and from multiband GDAL rasters as map layers that can be
' animated, where each profile is one time step or one band. DSSRasterLayer scans the DSS file
' once, the first time it is needed. It groups matching grid paths by their end-time part into
' sorted profiles, joins their extents and reprojects that extent into the shared projection. At
' draw time it resamples every grid of the chosen profile onto the plot raster and paints it
' through the surface fill. The two GDAL classes split the work: the abstract base keeps the band
' index, checks it and saves it to XML, while the subclass opens the banded raster on first use
' and resamples one band per paint.
Imports System.Xml
Imports Geospatial.GDALAssist
Imports Geospatial.Rasters
Imports Geospatial.Rendering
Imports Geospatial.Transformers
Imports Hec.Dss
Imports RasMapperLib.Utilities
Imports Utility
Imports Utility.Extensions

Public Class DSSRasterLayer
    Inherits Layer
    Implements IAnimatingLayer


    ''' <summary>
    ''' Reading this forces the metadata scan, so the first access may open and catalog the DSS
    ''' file; a missing file gives NullExtent.
    ''' </summary>
    Public Overrides ReadOnly Property Extent As Extent
        Get
            EnsureMetadataLoaded()
            Return _extent
        End Get
    End Property

    ''' <summary>
    ''' The level passed to every DssReader this class opens; it is protected so derived layers can
    ''' choose another.
    ''' </summary>
    Private Const DefaultDSSLevel As DssReader.LevelID = DssReader.LevelID.None
    Protected DSSLevel As DssReader.LevelID = DefaultDSSLevel

#Region "Constructors and Setup"
    Public Sub New()

    End Sub
    Public Sub New(filename As String)
        MyBase.New("DSS Raster Layer", filename)
    End Sub

    Public Sub New(layername As String, filename As String)
        MyBase.New(layername, filename)
    End Sub

    ''' <summary>
    ''' The pathname is stored with its D and E parts cleared, so as a filter it matches every time
    ''' step of the same series.
    ''' </summary>
    Public Sub New(lyrName As String, srcFilename As String, pathname As String)
        MyBase.New(lyrName, srcFilename)
        _dssPath = Me.CleanOutTimeParts(pathname)
    End Sub

#End Region

    Public Overrides ReadOnly Property UsesSurfaceFill As Boolean = True

    ''' <summary>
    ''' When overridden to True, Resample turns zero output cells into -9999 after all grids of the
    ''' profile are drawn.
    ''' </summary>
    Public Overridable ReadOnly Property TreatZeroAsNoData As Boolean = False

    ''' <summary>
    ''' One entry per distinct end time, sorted ascending, each holding the full DSS paths whose E
    ''' part parsed to that time; its index lines up with _availableProfiles, so a profile index
    ''' selects its grids.
    ''' </summary>
    Protected _layerInfo As List(Of KeyValuePair(Of Date, List(Of String)))

    Protected _localProj As Projection

    Private _dssPath As String

    ''' <summary>
    ''' A non-null _availableProfiles marks the scan as done, so it runs at most once. A missing
    ''' file yields empty profiles and NullExtent, and any exception yields empty lists plus
    ''' ErrorMessage; either way later calls return at once instead of rescanning.
    ''' </summary>
    Public Sub EnsureMetadataLoaded()
        If _availableProfiles IsNot Nothing Then Exit Sub
        If Not SourceFileExists Then
            _availableProfiles = New List(Of String)
            _extent = RasMapperLib.Extent.NullExtent
            Exit Sub
        End If
        Try
            _layerInfo = ProcessFileInfo()
            ' Profile names are the dates' default ToString text, which is what TrySetProfile
            ' compares against.
            _availableProfiles = _layerInfo.Select(Function(lyr) lyr.Key.ToString).ToList

        Catch ex As Exception
            _layerInfo = New List(Of KeyValuePair(Of Date, List(Of String)))
            _availableProfiles = New List(Of String)
            Me.ErrorMessage = ex.Message

        End Try
    End Sub

    ''' <summary>
    ''' A trailing slash is added so DssPath can parse the pathname, then the D and E parts are
    ''' blanked. If parsing throws, the input comes back unchanged apart from that added slash.
    ''' </summary>
    Public Shared Function CleanOutTimeParts(dssPath As String) As String
        Try
            If Not dssPath.EndsWith("/") Then dssPath &= "/"
            Dim path As DssPath = New DssPath(dssPath)
            path.Dpart = ""
            path.Epart = ""
            Return path.FullPath
        Catch ' DssPath will throw an argument exception if the path doesn't parse.
            Return dssPath
        End Try
    End Function

    ''' <summary>
    ''' Used as the grids' native projection when no grid in the file carries an SRS definition.
    ''' </summary>
    Protected Shared ReadOnly _albersProj As New Proj4Projection("+proj=aea +lat_0=23 +lat_1=29.5 +lat_2=45.5 +lon_0=-96")

    ''' <summary>
    ''' Catalogs the file, keeps the paths that match _dssPath's parts and groups them by end time.
    ''' As side effects it sets _localProj, _extent and _currentProfileIndex, to 0 when any profile
    ''' exists and otherwise -1.
    ''' </summary>
    Private Function ProcessFileInfo() As List(Of KeyValuePair(Of Date, List(Of String)))
        ' Removing D and E parts because they are irrelevant to what we are trying to do.
        If Not String.IsNullOrEmpty(_dssPath) Then _dssPath = Me.CleanOutTimeParts(_dssPath)

        Using dssr As New DssReader(SourceFilename, DssReader.MethodID.None, DSSLevel)

            Dim catalog As DssCatalog = dssr.GetCatalog(False)
            Dim strCats = catalog.Paths.Select(Function(dssPath) dssPath.FullPath).ToArray

            Dim pathParts As New DssPath(_dssPath)
            Dim fnlCats As List(Of String) = PathAssist.FilterByPart(strCats, pathParts)

            Dim datasets As New Dictionary(Of Date, List(Of String))
            Dim fullExtent As Extent = Nothing

            For idx As Integer = 0 To fnlCats.Count - 1
                Dim dssPath As String = fnlCats(idx)
                Dim path As New DssPath(dssPath)
                Utility.DSS.ConvertFromDSSDateTime(path.Dpart)
                ' The E part is the grouping key, so all grids that share an end time become one
                ' profile and are drawn together.
                Dim dateKey As DateTime = Utility.DSS.ConvertFromDSSDateTime(path.Epart)
                Dim paths As List(Of String) = Nothing
                If Not datasets.TryGetValue(dateKey, paths) Then
                    paths = New List(Of String)
                    datasets(dateKey) = paths
                End If
                paths.Add(dssPath)
                ' Only the extent and SRS of this grid are used here; Resample reads grids with
                ' True because it needs their cell values.
                Dim sampleGrid As Hec.Dss.Grid = dssr.GetGrid(dssPath, False)
                Dim gridExtent As Extent = GetNativeExtent(sampleGrid)
                ' Extents accumulate as a union; for example, grids spanning x 0–2000 and x
                ' 1000–3000 give x 0–3000.
                If fullExtent Is Nothing Then
                    fullExtent = gridExtent
                Else
                    fullExtent = fullExtent.UnionXY(gridExtent)
                End If

                ' Build up our native spatial reference as well

                If _localProj Is Nothing AndAlso Not String.IsNullOrEmpty(sampleGrid.SRSDefinition) Then
                    ' Only the first grid with a non-empty SRS sets the projection; definitions on
                    ' later grids are ignored.
                    Dim correctedSRS = SanitizeDranevoProjection(sampleGrid.SRSDefinition)
                    _localProj = New WKTProjection(correctedSRS)
                End If
            Next
            If _localProj Is Nothing Then _localProj = _albersProj

            ' With a shared projection the native extent is replaced by its bounding box in that
            ' projection; otherwise it stays in native coordinates.
            If RasMapperLib.Extent.IsValid(fullExtent) AndAlso SharedData.SRSProjection IsNot Nothing Then ' SHARED_SRS
                Me._extent = Converter.Convert(Projector.GetBoundingBox(Converter.Convert(fullExtent), _localProj, SharedData.SRSProjection, 6)) ' SHARED_SRS
            Else
                Me._extent = fullExtent
            End If

            If datasets.Count > 0 Then ' it will be -1 for no paths, 0 for all >0 are indexes.
                _currentProfileIndex = 0
            Else
                _currentProfileIndex = -1
            End If


            ' Sorting by date makes profile index 0 the earliest time step.
            Return (From kvp In datasets Order By kvp.Key).ToList()
        End Using
    End Function

    ''' <summary>
    ''' Corrects an incorrect unit for the unit registry (0 scale meters instead of 1 scale meters)
    ''' </summary>
    Public Shared Function SanitizeDranevoProjection(srs As String) As String
        ' Only this exact substring is replaced; any other spelling of the unit passes through as
        ' is.
        Return srs.Replace("UNIT[""M"",0.0]", "UNIT[""Meter"",1.0]")
    End Function

    ''' <summary>
    ''' Keeps the plot raster and resampled values for the highlight and balloon methods, and paints
    ''' with -9999 as the no-data value, the same value Resample fills with.
    ''' </summary>
    Public Overrides Sub PlotLayer(plot As Plot, g As IGraphics)
        If IsNullProfile Then Exit Sub
        If AvailableProfiles.IsNullOrEmpty Then
            Me.ErrorMessage = "No bands could be loaded from " & Me.SourceFilename
            Exit Sub
        End If
        Dim raster As RasterM = plot.Raster
        _raster = raster

        ' Clearing _values on failure keeps the hover methods from reporting cells from an earlier
        ' draw.
        If Not Resample(raster, _currentProfileIndex, _values) Then _values = Nothing : Exit Sub

        If _values Is Nothing Then
            Me.ErrorMessage = "Error resampling layer"
            Exit Sub
        End If

        Me._renderedLastWithIndex = _currentProfileIndex
        Me.SurfaceFill?.ParallelPaint(-9999, _values, plot.BufferColors())

        plot.WriteColorsToGraphics(g)
    End Sub

    ''' <summary>
    ''' Returns False without touching values for an index outside the loaded profiles or a raster
    ''' that misses the layer extent. Otherwise values is filled with -9999 up to CellCount, and
    ''' each grid of the profile is written into that same array in turn.
    ''' </summary>
    Public Function Resample(raster As RasterM, pfIdx As Integer, ByRef values As Single()) As Boolean
        EnsureMetadataLoaded()
        If pfIdx < 0 OrElse pfIdx >= AvailableProfiles.Count Then Return False
        If Not raster.Overlaps(Me.Extent) Then Return False

        ' Point all pixels to the "background".  This might be a good place to set no data values too.
        Utility.Math.ArraySetAll(values, -9999, raster.CellCount)

        Using dssr As New DssReader(Me.SourceFilename, DssReader.MethodID.None, DSSLevel)
            ' The index is safe here because the range check above uses AvailableProfiles, which
            ' lines up one-to-one with _layerInfo.
            Dim fileMetadata As KeyValuePair(Of Date, List(Of String)) = _layerInfo(pfIdx)
            Dim datasets As List(Of String) = fileMetadata.Value
            If datasets Is Nothing Then Return False

            Dim tmpValues() As Single = Nothing
            For Each dataset As String In datasets
                Dim grid As Hec.Dss.Grid = dssr.GetGrid(dataset, True)
                Dim units = grid.DataUnits
                Dim nRas As RasterM = GetNativeRaster(grid)
                ' Rows are flipped and every valid cell is scaled by GetConversionFactor before
                ' the cells are placed on the plot raster.
                ReadInvertRatioDSSGrid(grid, tmpValues, Me.GetConversionFactor(grid))

                ' After a successful load _localProj is never Nothing, because the Albers fallback
                ' is applied, so in practice the choice between warping and plain resampling
                ' depends on whether a shared projection is set.
                If _localProj IsNot Nothing AndAlso SharedData.SRSProjection IsNot Nothing Then ' SHARED_SRS
                    Dim projectionTransformer As New ReprojectionTransformer(SharedData.SRSProjection, _localProj) ' SHARED_SRS
                    Geospatial.Rasters.RasterOperations.WarpData(Converter.Convert(nRas), tmpValues, Converter.Convert(raster), values, projectionTransformer)
                Else
                    Geospatial.Rasters.RasterOperations.Resample(Converter.Convert(nRas), tmpValues, New ResampleArgs(Converter.Convert(raster)), values)
                End If
            Next

            If Me.TreatZeroAsNoData Then Global.Utility.Math.ReplaceValue(values, 0, -9999)

            Return True
        End Using
    End Function

#Region "Once resampled"

    ''' <summary>
    ''' The raster and values from the last successful draw, which the hover and balloon methods
    ''' read.
    ''' </summary>
    Private _raster As RasterM
    Private _values As Single()

    Public Overrides Function HighlightMouseMove(row As Integer, col As Integer, point As PointM, nearDistance As Double) As Boolean
        Return InterpolatedLayer.RasterHighlightMouseMove(_raster, _values, row, col)
    End Function

    Public Overrides Function HighlightPaint(plot As Plot, g As IGraphics, row As Integer, col As Integer, point As PointM, nearDistance As Double, Optional ByRef balloonText As String = "") As Boolean
        Return InterpolatedLayer.RasterHighlightPaint(plot, g, _raster, _values, row, col, balloonText, Nothing)
    End Function


    Public Overrides Function GetBalloonText(row As Integer, col As Integer, point As PointM, nearDistance As Double) As String
        Return InterpolatedLayer.GetBalloonText(_raster, _values, row, col, point, nearDistance, Nothing)
    End Function

#End Region

    ''' <summary>
    ''' Opens its own reader and delegates; the overload below skips the metadata load, so callers
    ''' of that one must load first.
    ''' </summary>
    Public Function TryReadNativeTile(pfIdx As Integer, ByRef values As Single()) As Boolean
        EnsureMetadataLoaded()

        Using dssr As New DssReader(Me.SourceFilename, DssReader.MethodID.None, DSSLevel)
            Return TryReadNativeTile(dssr, pfIdx, values)
        End Using
    End Function

    ''' <summary>
    ''' Reads only the first grid of the profile at native size with ratio 1, ignoring
    ''' GetConversionFactor. pfIdx must be a valid index into the loaded profiles.
    ''' </summary>
    Public Function TryReadNativeTile(dssr As DssReader, pfIdx As Integer, ByRef values As Single()) As Boolean

        Dim fileMetadata As KeyValuePair(Of Date, List(Of String)) = _layerInfo(pfIdx)
        Dim datasets As List(Of String) = fileMetadata.Value
        If datasets.IsNullOrEmpty Then Return False
        Dim tmpName As String = datasets.FirstOrDefault
        If String.IsNullOrEmpty(tmpName) Then Return False
        Dim tmpGrid = dssr.GetGrid(tmpName, True)
        ReadInvertRatioDSSGrid(tmpGrid, values, 1)
        Return True

    End Function

    ''' <summary>
    ''' Same as TryReadNativeTile but scales every valid cell by ratio.
    ''' </summary>
    Public Function TryReadRatioTile(dssr As DssReader, pfIdx As Integer, ratio As Single, ByRef values As Single()) As Boolean

        Dim fileMetadata As KeyValuePair(Of Date, List(Of String)) = _layerInfo(pfIdx)
        Dim datasets As List(Of String) = fileMetadata.Value
        If datasets.IsNullOrEmpty Then Return False
        Dim tmpName As String = datasets.FirstOrDefault
        If String.IsNullOrEmpty(tmpName) Then Return False
        Dim tmpGrid = dssr.GetGrid(tmpName, True)
        ReadInvertRatioDSSGrid(tmpGrid, values, ratio)
        Return True
    End Function


    ''' <summary>
    ''' Output row j is copied from source row NumberOfCellsY-1-j, turning the grid's row order
    ''' upside down. For a 3-row, 2-column grid, output index 1 (j=0, i=1) reads source index
    ''' 2*2+1=5. Both -9999 and Single.MinValue become -9999; every other value is multiplied by
    ''' ratio. values is sized to the data length first.
    ''' </summary>
    Public Shared Sub ReadInvertRatioDSSGrid(grid As Hec.Dss.Grid, ByRef values As Single(), ratio As Single)
        Dim gValues = grid.Data
        Global.Utility.Math.EnsureArraySize(values, gValues.Length)

        For j = 0 To grid.NumberOfCellsY - 1
            Dim invertedJ As Integer = grid.NumberOfCellsY - j - 1
            For i = 0 To grid.NumberOfCellsX - 1
                Dim idxSrc = (invertedJ * grid.NumberOfCellsX) + i
                Dim idxDst = (j * grid.NumberOfCellsX) + i
                Dim v = gValues(idxSrc)
                If v = -9999 OrElse v = Single.MinValue Then
                    values(idxDst) = -9999
                Else
                    values(idxDst) = (v * ratio)
                End If
            Next
        Next

    End Sub

    ''' <summary>
    ''' Unit factor applied in Resample only; the default 1 leaves values as stored.
    ''' </summary>
    Protected Overridable Function GetConversionFactor(sampleGrid As Hec.Dss.Grid) As Single
        Return 1
    End Function

    ''' <summary>
    ''' Dates come back in profile order, earliest first.
    ''' </summary>
    Public Function TryGetDatetimes() As List(Of DateTime)
        EnsureMetadataLoaded()
        Return (From lyr In _layerInfo Select lyr.Key).ToList()
    End Function

    ''' <summary>
    ''' Bounds are lower-left cell indices times cell size; for LowerLeftCellX 10, 5 columns and
    ''' cell size 2000, x runs 20000 to 30000. Extent takes max X, min X, max Y, min Y in that
    ''' order, and the arithmetic is in Single.
    ''' </summary>
    Public Shared Function GetNativeExtent(grid As Hec.Dss.Grid) As Extent
        ' Compute the native extent of the grid from its lower left cell, cell counts and cell size.
        Dim cellSize As Single = grid.CellSize
        Dim numCols As Integer = grid.NumberOfCellsX
        Dim numRows As Integer = grid.NumberOfCellsY
        Dim minX As Single = grid.LowerLeftCellX * cellSize
        Dim maxX As Single = (grid.LowerLeftCellX + numCols) * cellSize
        Dim minY As Single = grid.LowerLeftCellY * cellSize
        Dim maxY As Single = (grid.LowerLeftCellY + numRows) * cellSize

        Return New Extent(maxX, minX, maxY, minY)
    End Function

    ''' <summary>
    ''' A raster shaped like the grid's cell counts over its native extent, used as the source
    ''' geometry for warping.
    ''' </summary>
    Public Shared Function GetNativeRaster(grid As Hec.Dss.Grid) As RasterM

        Dim numCols As Integer = grid.NumberOfCellsX
        Dim numRows As Integer = grid.NumberOfCellsY
        Dim ext As Extent = GetNativeExtent(grid)

        Return New RasterM(numRows, numCols, ext)
    End Function

    ' Profile related stuff.

    Private _renderedLastWithIndex As Integer = -1
    ''' <summary>
    ''' -1 means no profile. The setter stores any value unchecked, and IsProfile treats
    ''' out-of-range values as no profile.
    ''' </summary>
    Private _currentProfileIndex As Integer = -1

    Public ReadOnly Property CanProvideMinMax As Boolean = False Implements IAnimatingLayer.CanProvideMinMax

    Public ReadOnly Property CanAnimate As Boolean = True

    Public ReadOnly Property IsProfile As Boolean Implements IAnimatingLayer.IsProfile
        Get
            ' Calls ProfileCount, which loads metadata, so checking this can trigger the file
            ' scan.
            Return (_currentProfileIndex >= 0 AndAlso _currentProfileIndex < Me.ProfileCount)
        End Get
    End Property

    Public ReadOnly Property ProfileCount As Integer
        Get
            Return If(Me.AvailableProfiles Is Nothing, 0, Me.AvailableProfiles.Count)
        End Get
    End Property

    Public ReadOnly Property IsMinProfile As Boolean = False Implements IAnimatingLayer.IsMinProfile
    Public ReadOnly Property IsMaxProfile As Boolean = False Implements IAnimatingLayer.IsMaxProfile

    Public ReadOnly Property IsNullProfile As Boolean Implements IAnimatingLayer.IsNullProfile
        Get
            Return Not Me.IsProfile
        End Get
    End Property

    Public Property CurrentProfileIndex As Integer
        Get
            Return _currentProfileIndex
        End Get
        Set(value As Integer)
            _currentProfileIndex = value
        End Set
    End Property

    Public ReadOnly Property CurrentProfileName As String
        Get
            If Me.IsNullProfile Then
                Return "None"
            Else
                Return Me.AvailableProfiles(Me.CurrentProfileIndex)
            End If
        End Get
    End Property

    Private _availableProfiles As List(Of String)
    Public ReadOnly Property AvailableProfiles As IList(Of String) Implements IAnimatingLayer.AvailableProfiles
        Get
            EnsureMetadataLoaded()
            Return _availableProfiles
        End Get
    End Property

    ''' <summary>
    ''' Compares with RoughlyEquals against the date strings; when nothing matches, the current
    ''' index is left unchanged.
    ''' </summary>
    Public Sub TrySetProfile(profile As String) Implements IAnimatingLayer.TrySetProfile
        For i As Integer = 0 To Me.AvailableProfiles.Count - 1
            If profile.RoughlyEquals(Me.AvailableProfiles(i)) Then
                Me.CurrentProfileIndex = i
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' -1 is the null profile, so PlotLayer draws nothing after this call.
    ''' </summary>
    Public Sub SetToMaxProfile() Implements IAnimatingLayer.SetToMaxProfile
        ' DSS Layers don't have a min or a max profile

        Me.CurrentProfileIndex = -1
    End Sub

    Public Sub SetToMinProfile() Implements IAnimatingLayer.SetToMinProfile
        ' DSS Layers don't have a min or a max profile

        Me.CurrentProfileIndex = -1
    End Sub
End Class


''' <summary>
''' Concrete multiband layer that draws the selected band through the symbology's surface fill.
''' </summary>
Public Class GdalMultibandInterpolatedLayer
    Inherits GdalMultibandLayer

    ''' <summary>
    ''' Opened on the first EnsureDataLoaded call and reused afterwards.
    ''' </summary>
    Private _banded As GdalBandedRaster(Of Single)

    Public ReadOnly Property InterpSurfaceFill As SurfaceFill
        Get
            Return Symbology?.SurfaceFill
        End Get
    End Property


#Region "Constructors"
    Public Sub New()
        MyBase.New()
        Init()
    End Sub

    Public Sub New(filename As String)
        MyBase.New(filename)
        Init()
    End Sub

    Private Sub Init()
        ' Gives the layer a default surface fill, so InterpSurfaceFill has a value unless
        ' Symbology is replaced.
        Symbology = New Symbology(DefaultSettings.Symbologies.BasicPen, DefaultSettings.Symbologies.PolyFillBrush, PointSymbol.DefaultCircle, RasMapperLib.SurfaceFill.DefaultFill, HillshadeProperties.DefaultHillshadeOff, ContourProperties.DefaultContourOff)
    End Sub

#End Region

    ''' <summary>
    ''' Returns False only when the source file is missing. The first load names bands from 1 ("Band
    ''' 1", "Band 2", …) and resets an out-of-range _pfIdx to -1; for example, a saved index of 5 on
    ''' a three-band file becomes -1.
    ''' </summary>
    Protected Overrides Function EnsureDataLoaded() As Boolean
        If Not Me.SourceFileExists Then Return False
        If _banded Is Nothing Then
            _banded = New GdalBandedRaster(Of Single)(Me.SourceFilename)
            Me._bands = New List(Of String)
            For idx As Integer = 1 To Me._banded.ProfileCount
                Me._bands.Add("Band " & idx.ToString())
            Next
            If Me._pfIdx < 0 OrElse Me._pfIdx >= Me._bands.Count Then Me._pfIdx = -1
            Return True
        Else
            Return True
        End If
    End Function

    Public Overrides Sub PlotLayer(plot As Plot, g As IGraphics)
        If Not EnsureDataLoaded() Then
            Me.ErrorMessage = "Error Loading Layer"
            Exit Sub
        End If

        If Me.IsNullProfile Then Exit Sub

        Dim resampled = _banded.Resample(New ResampleArgs(Converter.Convert(plot.Raster)), _pfIdx)
        ' A file without a no-data value makes GetValueOrDefault return 0, so 0 is passed as the
        ' no-data value.
        Me.InterpSurfaceFill.ParallelPaint(_banded.NoDataValue.GetValueOrDefault(), resampled, plot.BufferColors)
        plot.WriteColorsToGraphics(g)
    End Sub

End Class


''' <summary>
''' Holds the band selection for multiband layers; subclasses supply loading and fill _bands.
''' </summary>
Public MustInherit Class GdalMultibandLayer
    Inherits Layer
    Implements IAnimatingLayer

    ''' <summary>
    ''' Selected band index; a negative value or one at or beyond ProfileCount means no band.
    ''' </summary>
    Protected _pfIdx As Integer
    Public ReadOnly Property CanProvideMinMax As Boolean = False Implements IAnimatingLayer.CanProvideMinMax

    Public ReadOnly Property CanAnimate As Boolean = True

    Public ReadOnly Property IsProfile As Boolean Implements IAnimatingLayer.IsProfile
        Get
            Return Not Me.IsNullProfile
        End Get
    End Property

    Public ReadOnly Property IsMinProfile As Boolean = False Implements IAnimatingLayer.IsMinProfile
    Public ReadOnly Property IsMaxProfile As Boolean = False Implements IAnimatingLayer.IsMaxProfile

    Public ReadOnly Property IsNullProfile As Boolean Implements IAnimatingLayer.IsNullProfile
        Get
            Return _pfIdx < 0 OrElse (Not _pfIdx < Me.ProfileCount)
        End Get
    End Property

    Public Property CurrentProfileIndex As Integer
        Get
            Return _pfIdx
        End Get
        Set(value As Integer)
            ' An invalid value is stored as -1 rather than rejected; ProfileCount loads data, so
            ' setting this may open the file.
            If value >= 0 AndAlso value < Me.ProfileCount Then
                _pfIdx = value
            Else
                _pfIdx = -1
            End If
        End Set
    End Property

    Public ReadOnly Property CurrentProfileName As String
        Get
            If Me.IsNullProfile Then
                Return "None"
            Else
                Return Me.AvailableProfiles(_pfIdx)
            End If
        End Get
    End Property

    Public ReadOnly Property AvailableProfiles As IList(Of String) Implements IAnimatingLayer.AvailableProfiles
        Get
            ' A missing source file gives an empty array instead of Nothing, so ProfileCount stays
            ' 0.
            If Not EnsureDataLoaded() Then Return {}
            Return Me._bands
        End Get
    End Property

    Protected MustOverride Function EnsureDataLoaded() As Boolean

    Public ReadOnly Property ProfileCount As Integer
        Get
            Return Me.AvailableProfiles.Count
        End Get
    End Property


    Protected _bands As List(Of String)

#Region "Constructors"

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(filename As String)
        MyBase.New(System.IO.Path.GetFileNameWithoutExtension(filename), filename)
    End Sub
#End Region

    Protected Overrides Sub XMLLoadMetadata(xmlNode As XmlElement)
        MyBase.XMLLoadMetadata(xmlNode)
        ' Int32.MinValue marks a missing attribute; the load that follows resets it to -1 when the
        ' raster is opened for the first time.
        Me._pfIdx = Utilities.XML.IntegerAttribute(xmlNode, "ProfileIndex", Int32.MinValue)
        EnsureDataLoaded()
    End Sub

    Protected Overrides Sub XMLSaveMetadata(doc As XmlDocument, xmlEl As XmlElement)
        MyBase.XMLSaveMetadata(doc, xmlEl)
        ' Saves -1 when no band is selected, which reads back as no band.
        xmlEl.SetAttribute("ProfileIndex", Me.CurrentProfileIndex.ToString())
    End Sub

    ''' <summary>
    ''' Needs an exact, case-sensitive name match; when no name matches, the selection is cleared to
    ''' -1.
    ''' </summary>
    Public Sub TrySetProfile(profile As String) Implements IAnimatingLayer.TrySetProfile
        Dim profiles As IList(Of String) = Me.AvailableProfiles
        For idex As Integer = 0 To profiles.Count - 1
            If profiles(idex) = profile Then
                Me.CurrentProfileIndex = idex
                Exit Sub
            End If
        Next
        Me.CurrentProfileIndex = -1
    End Sub

    Public Sub SetToMaxProfile() Implements IAnimatingLayer.SetToMaxProfile
        Throw New NotImplementedException()
    End Sub

    Public Sub SetToMinProfile() Implements IAnimatingLayer.SetToMinProfile
        Throw New NotImplementedException()
    End Sub
End Class
