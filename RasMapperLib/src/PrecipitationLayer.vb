' Provides two precipitation map layers and the logic that chooses between them when an HDF file
' is opened. PrecipitationLayer reads a multi-band GDAL raster in which each band is one time
' step. It writes the bands that fall in the results time window, scaled by Ratio, as rows of an
' HDF Values dataset, and builds an accumulated resampler from all bands. The shared
' TryParsePrecipitationLayer reads the attributes of the precipitation group and builds a
' results-backed, constant, DSS, imported-raster or point layer. ResultPrecipitationLayer reads
' back the Timestamp and Values datasets under that same group; EnsureMetadataLoaded has to run
' before its extents, bands or resampling are used.
Imports Geospatial.GDALAssist
Imports Geospatial.Interpolation
Imports Geospatial.Rasters
Imports Geospatial.Transformers
Imports H5Assist
Imports H5Assist.Identifiers
Imports RasMapperLib.Utilities
Imports Utility
Imports Utility.DataStructures
Imports Utility.Files
Imports Utility.Progress
Imports System.IO
Imports Utility.Extensions

''' <summary>
''' Gridded precipitation read through GDAL, where band N holds the field at the Nth timestamp
''' returned by TryGetDatetimes.
''' </summary>
Public Class PrecipitationLayer
  Inherits MultiBandInterpolatedLayer
  Implements IPrecipitationLayer

#Region " HDF5 "

  ''' <summary>
  ''' Root group for precipitation settings and data, used by EnsureClean and
  ''' TryParsePrecipitationLayer, and trimmed of its leading slash by ResultPrecipitationLayer for
  ''' relative dataset paths.
  ''' </summary>
  Public Const HDFPrecipGroupName As String = "/Event Conditions/Meteorology/Precipitation"
  Public Const HDFImportedPrecipRasterGroupName As String = HDFPrecipGroupName & "/Imported Raster Data"
  Public Const PrecipFilenameAttribute As String = "Filename"
  Public Const PrecipPathnameAttribute As String = "Pathname"
  ''' <summary>
  ''' The constant value and its units attribute are both required by the Constant branch of
  ''' TryParsePrecipitationLayer.
  ''' </summary>
  Public Const PrecipConstantAttribute As String = "Constant Value"
  Public Const PrecipConstantUnitsAttribute As String = "Constant Units"

#End Region

#Region " Shared Properties "

  ''' <summary>
  ''' Serves both as a layer name and as the key that locates the imported meteorology raster
  ''' dataset.
  ''' </summary>
  Public Shadows Const sPrecipitation As String = "Precipitation"

#End Region

#Region " Properties "

  ''' <summary>
  ''' Multiplier applied to every cell of each band written by RasterizeSaveData; for example, a
  ''' ratio of 1.5 turns a cell value of 2.0 into 3.0, and the default of 1 leaves the data
  ''' unchanged.
  ''' </summary>
  Private _ratio As Single = 1.0F
  Public Property Ratio As Single Implements IPrecipitationLayer.Ratio
    Get
      Return _ratio
    End Get
    Set(value As Single)
      _ratio = value
    End Set
  End Property

  Public Property OverrideProjection As Projection

  ''' <summary>
  ''' Built on first access and cached; when BuildResampler returns Nothing the field stays Nothing,
  ''' so the next access tries again.
  ''' </summary>
  Public Overloads ReadOnly Property Resampler As IAccumulatedResampler(Of Single) _
           Implements IPrecipitationLayer.Resampler
    Get
      If _resampler Is Nothing Then _resampler = BuildResampler()
      Return _resampler
    End Get
  End Property
  Private _resampler As IAccumulatedResampler(Of Single)

  Public Property RasterInterpMode As InterpolationMode Implements IPrecipitationLayer.RasterInterpMode

  ''' <summary>
  ''' Timestamps are loaded lazily; a Nothing result is not cached and is retried on the next read.
  ''' </summary>
  Public ReadOnly Property BandTimes As IList(Of Date) Implements IPrecipitationLayer.BandTimes
    Get
      If _dates Is Nothing Then _dates = TryGetDatetimes()
      Return _dates
    End Get
  End Property
  Private _dates As List(Of Date)

#End Region

#Region " Constructors "

  ''' <summary>
  ''' Every constructor defaults raster interpolation to bilinear; only the layer name and source
  ''' differ.
  ''' </summary>
  Public Sub New()
    MyBase.New("Precipitation Layer", "")
    RasterInterpMode = InterpolationMode.Bilinear
  End Sub
  Public Sub New(srcFilename As String)
    MyBase.New("Precipitation Layer", srcFilename)
    RasterInterpMode = InterpolationMode.Bilinear
  End Sub
  Public Sub New(lyrName As String, srcFilename As String)
    MyBase.New(lyrName, srcFilename)
    RasterInterpMode = InterpolationMode.Bilinear
  End Sub
  Public Sub New(lyrName As String, srcFilename As String, subDatasetName As String)
    MyBase.New(lyrName, srcFilename, subDatasetName)
    RasterInterpMode = InterpolationMode.Bilinear
  End Sub

#End Region

#Region " Methods "

  ''' <param name="hdfFilename">The RASResults hdf file to save the data to.</param>
  ''' <param name="precipFolder">The precipitation folder of the file.</param>
  ''' <param name="res">The RASResults file this layer is being saved to.</param>
  ''' <param name="prog">(Optional) Allows progress monitoring.</param>
  Public Overloads Function RasterizeSaveData(
             hdfFilename As String, precipFolder As String, res As RASResults,
             Optional prog As ProgressReporter = Nothing) _
           As Boolean Implements IPrecipitationLayer.RasterizeSaveData

    ' Substitutes a no-op reporter so the code below can report without null checks.
    If prog Is Nothing Then prog = ProgressReporter.None

    Dim g As RASGeometry = res.Geometry

    ' Fails before any HDF group is touched, so an existing precipitation folder is not cleared
    ' when the source is missing.
    If Not SourceFileExists Then
      prog.ReportMessage($"Error: Source file missing: {SourceFilename.InDoubleQuotes}", MessageType.Error)
      Return False
    End If

    Try
      Using gdr As New GDALRaster(GetGDRName)
        Dim rm As New RasterM(gdr)

        Using w As New H5Writer(hdfFilename)
          w.CleanGroup(precipFolder)

          Dim tplDateTimes As List(Of Tuple(Of Integer, Date)) = Nothing
          ' Produces (band index, date) pairs for the bands inside the results time window; Item1
          ' picks which GDAL band feeds each Values row, so row i always matches the i-th saved
          ' timestamp.
          If Not SaveInRangeDateTimes(w, precipFolder, res, TryGetDatetimes(), tplDateTimes, "ddMMMyyyy HH:mm:ss.fff", prog) Then Return False

          Dim pathValues As String = $"{precipFolder}/Values"
          Dim arr As Single() = Nothing

          ' Each saved band becomes one row whose width is the raster cell count.
          w.Create2dExtendibleDataset(Of Single)(pathValues, 10, rm.CellCount)

          Using dsValues As H5DatasetID = w.OpenDataset(pathValues, 26214400)
            For bandListIndex As Int32 = 0 To tplDateTimes.Count - 1
              Dim bandIndex As Integer = tplDateTimes(bandListIndex).Item1
              ' The same arr buffer is passed for every band, and the ratio is applied in place
              ' before the row is appended.
              ReadRaster(gdr, bandIndex, arr)
              Math.ArrayMultiplyAll(arr, _ratio)
              w.AddRow(dsValues, arr)
            Next
          End Using

          ' Units and source are written as the fixed text "Unknown" for this layer type.
          Dim units As String = "Unknown"
          Dim source As String = "Unknown"
          SaveMetadata(w, precipFolder, units, source, rm, gdr.GetProjection, prog)

          ' Samples the same raster onto the geometry's elements and stores the result in the same
          ' folder.
          g.SampleElementsAndSave(w, New RasterM(gdr), gdr.GetProjection, precipFolder, prog)
        End Using
      End Using

    Catch ex As Exception
      ' Any exception from GDAL or HDF is reported and turned into False; the Using blocks still
      ' close both files.
      prog.ReportMessage("Error processing data: " & ex.Message, MessageType.Error)
      Return False
    End Try

    Return True

  End Function

  ''' <summary>
  ''' Removes the whole precipitation group, settings and data, when it exists.
  ''' </summary>
  Public Shared Sub EnsureClean(h5w As H5Writer)
    If h5w.ExistsAsGroup(HDFPrecipGroupName) Then
      h5w.Delete(HDFPrecipGroupName)
    End If
  End Sub

  ''' <summary>
  ''' Returns True with lyr left as Nothing when the group is absent or disabled; False means a
  ''' required attribute or file was missing, and lyr may then still be Nothing.
  ''' </summary>
  Public Shared Function TryParsePrecipitationLayer(
             h5r As H5Reader, ec As RASEventConditions, res As RASResults,
             ByRef lyr As IPrecipitationLayer, prog As ProgressReporter) As Boolean
    ' A layer is built from results only when a results object exists and its run has completed.
    Dim parsingResults As Boolean = Not res Is Nothing AndAlso res.HasBeenRun
    lyr = Nothing

    If Not h5r.ExistsAsGroup(PrecipitationLayer.HDFPrecipGroupName) Then
      Return True 'This is not an error
    Else

      ' Older files store Enabled as a boolean attribute; newer ones store text, and only a value
      ' roughly equal to "False" disables the layer, so a missing attribute leaves it enabled.
      Dim isEnabled As Boolean = True
      'Old style
      If h5r.TryReadAttributeScalar(PrecipitationLayer.HDFPrecipGroupName, "Enabled", isEnabled) Then
        'Pass
      Else
        'new style
        Dim enabled As String = h5r.TryReadStringAttributeScalar(PrecipitationLayer.HDFPrecipGroupName, "Enabled", "")
        If enabled.RoughlyEquals("False") Then
          isEnabled = False
        End If
      End If

      If isEnabled Then
        If parsingResults Then
          ' Results take priority over the input settings, and no ratio is read or applied in this
          ' branch.
          lyr = New ResultPrecipitationLayer(res)
        Else
          ' Defaults to 1 when the attribute is absent; any other value is reported, for example
          ' "Precipitation Ratio: 1.5x".
          Dim precipRatio As Single = h5r.TryReadSingleAttributeScalar(PrecipitationLayer.HDFPrecipGroupName, "Ratio", 1.0F)
          If precipRatio <> 1.0F Then
            prog.ReportMessage("Precipitation Ratio: " & precipRatio.ToString & "x", MessageType.Error)
          End If
          Dim precipMode As MeteorologyMode = MetParser.ParseMeteorologyMode(
            h5r.TryReadStringAttributeScalar(PrecipitationLayer.HDFPrecipGroupName, "Mode", ""))

          If precipMode = MeteorologyMode.Constant Then
            Const defaultValue As Single = 0.0
            Dim val As Single = defaultValue
            Dim unitsStr As String = ""

            ' A constant layer needs both the value and its units; either one missing stops
            ' parsing.
            If Not h5r.TryReadAttributeScalar(PrecipitationLayer.HDFPrecipGroupName, PrecipitationLayer.PrecipConstantAttribute, val) Then
              prog.ReportError("Precipitation layer with mode ""Constant"" requires the attribute " &
                               PrecipitationLayer.PrecipConstantAttribute.InDoubleQuotes &
                               ", which is missing.")
              Return False
            End If
            If Not h5r.TryReadAttributeScalar(PrecipitationLayer.HDFPrecipGroupName, PrecipitationLayer.PrecipConstantUnitsAttribute, unitsStr) Then
              prog.ReportError("Precipitation layer with mode ""Constant"" requires the attribute " &
                               PrecipitationLayer.PrecipConstantUnitsAttribute.InDoubleQuotes &
                               ", which is missing.")
              Return False
            End If

            ' Units have to parse as a period-average precipitation unit; the value is then
            ' converted into the shared precipitation rate units before the layer is built.
            Dim pointUnits As Units.PeriodAveragePrecipitation = Units.PeriodAveragePrecipitation.TryParse(unitsStr)
            If pointUnits Is Nothing Then
              prog.ReportError("Precipitation layer with mode ""Constant"" units not recognized: " & unitsStr.InDoubleQuotes)
              Return False
            End If
            val = CSng(pointUnits.ConvertTo(SharedData.PrecipRateUnits, val))

            lyr = New ConstantPrecipitationLayer("Precipitation (Constant)", val)

          ElseIf precipMode = MeteorologyMode.Gridded Then
            Select Case MetParser.ParseMeteorologyGriddedSource(h5r.TryReadStringAttributeScalar(PrecipitationLayer.HDFPrecipGroupName, "Source", ""))

              Case MeteorologyGriddedSource.DSS
                Dim filename As String = h5r.TryReadStringAttributeScalar(PrecipitationLayer.HDFPrecipGroupName, "DSS Filename", "")
                ' A relative DSS filename is resolved against the location of the RasMap file
                ' before the existence check.
                filename = Utilities.Path.MakeAbsolute(filename, SharedData.RasMapFilename)

                If Not Paths.FileExistsLong(filename) Then
                  prog.ReportError("Precipitation filename " & filename.InDoubleQuotes & " not found.")
                  Return False
                End If

                Dim pathname As String = h5r.TryReadStringAttributeScalar(PrecipitationLayer.HDFPrecipGroupName, "DSS Pathname", "")

                If String.IsNullOrEmpty(pathname) Then
                  prog.ReportError("Precipitation pathname attribute is missing.")
                  Return False
                End If

                Try
                  lyr = New DSSPrecipitationLayer("Precipitation (DSS)", filename, pathname)

                Catch ex As Exception
                  prog.ReportError("Could not parse Precipitation dataset: " & ex.Message)
                  Return False
                End Try

              Case Else
                ' Any gridded source other than DSS is expected to be an imported raster dataset
                ' inside the same HDF file.
                Dim precipPath As String = RASEventConditions.GetImportedMetRasterDatasetName(sPrecipitation)
                If h5r.ExistsAsDataset(precipPath) Then
                  lyr = New HDF5RasterPrecipLayerTODO_REMOVE(sPrecipitation, h5r.Filename, precipPath)
                Else
                  prog.ReportError($"Expected precip dataset {precipPath} does not exist in {h5r.Filename}")
                  Return False
                End If

            End Select
          ElseIf precipMode = MeteorologyMode.Point Then
            ' Point mode takes its data from the event conditions, not from attributes of the
            ' group.
            lyr = New PointPrecipitationLayer(ec)
          Else
            prog.ReportError("Could not parse the Precipitation data - exiting...")
            Return False
          End If

          ' Each branch that reaches this line has set lyr, because the others return False first.
          lyr.Ratio = precipRatio
        End If
      End If

      Return True
    End If
  End Function

  ''' <summary>
  ''' Loads every band into memory and pairs band i with timestamp i. The units decide whether the
  ''' values are period totals or period averages, and when both projections are known the output is
  ''' reprojected into the project SRS. Returns Nothing after reporting any failure.
  ''' </summary>
  Private Function BuildResampler(Optional prog As ProgressReporter = Nothing) As IAccumulatedResampler(Of Single)
    If prog Is Nothing Then prog = ProgressReporter.None

    Dim dates As IList(Of Date) = BandTimes
    If dates Is Nothing Then
      prog.ReportError("Could not load timestamps from file.")
      Return Nothing
    End If

    Dim bands = New List(Of Any(Of Single()))()
    Dim projSrc As Projection = Nothing
    Dim rd As Geospatial.Rasters.RasterDefinition
    Dim unitsStr As String
    Using gdr = New GDALRaster(GetGDRName)
      projSrc = gdr.GetProjection()
      unitsStr = TryGetUnitString(gdr)
      rd = gdr.GetNativeRaster()
      Dim cnt As Int32 = gdr.GetBandCount()
      Dim vals As Single() = Nothing
      For i As Int32 = 0 To cnt - 1
        ' GDAL band numbers start at 1, so loop index i reads band i + 1.
        gdr.ReadBand(i + 1, vals)
        ' ToArray stores a separate array for each band, because vals is handed back to ReadBand
        ' on the next pass.
        bands.Add(vals.ToArray)
      Next
    End Using

    ' Every band needs exactly one timestamp; any mismatch rejects the whole dataset.
    If bands.Count <> dates.Count Then
      prog.ReportError("Error loading data")
      Return Nothing
    End If

    If String.IsNullOrEmpty(unitsStr) Then
      prog.ReportError("No units found.")
      Return Nothing
    End If

    Dim raster As AccumulatedRaster = Nothing
    ' Cumulative units are tested first; units matching neither form leave raster as Nothing and
    ' the method returns Nothing.
    If Units.PeriodCumulativePrecipitation.TryParse(unitsStr) IsNot Nothing Then
      raster = AccumulatedRaster.FromPeriodCumulativeData(rd, dates, bands, Units.Time.Hours)
    ElseIf Units.PeriodAveragePrecipitation.TryParse(unitsStr) IsNot Nothing Then
      raster = New AccumulatedRaster(rd, dates, bands, Units.Time.Hours)
    End If
    If raster Is Nothing Then Return Nothing

    ' When either projection is unknown, the raster is returned in its native coordinates with no
    ' reprojection.
    If projSrc Is Nothing OrElse SharedData.SRSProjection Is Nothing Then Return raster

    Dim transformer = New ReprojectionTransformer(projSrc, SharedData.SRSProjection)
    Return raster.WithTransformer(transformer)
  End Function

  ''' <summary> Try to read the units from a dataset raster.  Returns empty string if the units could not be identified. </summary>
  Private Function TryGetUnitString(gdr As GDALRaster) As String
    Dim propertyNames As New List(Of String) From {"unit", "units"}
    'also try folder
    Dim pth As String = SubDataset
    If Not String.IsNullOrEmpty(pth) Then
      propertyNames.Add($"{pth}#unit")
      propertyNames.Add($"{pth}#units")
    End If

    Dim metadata As Dictionary(Of String, String) = gdr.GetMetadataDictionary("")
    For Each kvp As KeyValuePair(Of String, String) In metadata
      Dim k As String = kvp.Key
      If propertyNames.RoughlyContains(k) Then Return kvp.Value
    Next

    Return ""
  End Function

#End Region

#Region " IMeteorologyLayer "

  ''' <summary>
  ''' No point time series comes from this layer; the output arrays are left untouched and False is
  ''' returned.
  ''' </summary>
  Private Function IMeteorologyLayer_GetTimeSeries(pt As PointM, ByRef values() As Single, ByRef times() As Date) _
           As Boolean Implements IMeteorologyLayer.GetTimeSeries
    Return False
  End Function

  Public Sub AlertTimeWindowChanged(startDt As Date, endDt As Date) Implements IMeteorologyLayer.AlertTimeWindowChanged
  End Sub

#End Region
End Class

''' <summary> Precipitation layer that uses results output as the source. </summary>
Public Class ResultPrecipitationLayer
  Inherits MultiBandInterpolatedLayer
  Implements IPrecipitationLayer

#Region " Shared Properties "

  ''' <summary>
  ''' Paths relative to the file root, for example "Event
  ''' Conditions/Meteorology/Precipitation/Values", which is the same Values dataset layout that
  ''' PrecipitationLayer.RasterizeSaveData writes.
  ''' </summary>
  Private ReadOnly _precipFolder As String = $"{PrecipitationLayer.HDFPrecipGroupName}".TrimStart("/"c)
  Private ReadOnly _datasetTime As String = $"{_precipFolder}/Timestamp"
  Private ReadOnly _datasetVals As String = $"{_precipFolder}/Values"

#End Region

#Region " Private Variables "

  ''' <summary>
  ''' These three fields are filled by EnsureMetadataLoaded and read by Resample and
  ''' CreateAccumulator.
  ''' </summary>
  Private _precipMode As MeteorologyMode
  Private _nativeRaster As RasterM
  Private _nativeProjection As Projection

#End Region

  Public Property Ratio As Single Implements IPrecipitationLayer.Ratio

#Region " Constructor "

  ''' <summary>
  ''' The results file is the layer source, and nearest-neighbour interpolation replaces the
  ''' bilinear default used by PrecipitationLayer.
  ''' </summary>
  Public Sub New(res As RASResults)
    MyBase.New("Precipitation Layer", res.SourceFilename)
    RasterInterpMode = InterpolationMode.NearestNeigbor
    _Result = res
    ShowValueOnRightClickContextMenu = False
    ResetDefaultSymbology()
  End Sub

  Public Overrides Sub ResetDefaultSymbology()
    Me.Symbology = RasMapperLib.Symbology.GetUserDefinedSymbology(Me).GetModified(GetDefaultSurfaceFill)
  End Sub

  ''' <summary>
  ''' Uses the configured default fill for this layer type when one exists, and otherwise the
  ''' incremental precipitation color scale with alpha 77. The returned fill takes its scale and
  ''' values from these choices and its alpha from the interpolated fill built here.
  ''' </summary>
  Private Function GetDefaultSurfaceFill() As SurfaceFill
    Dim surfaceFill As ISurfaceFill = Nothing
    Dim colScale As ColorScale = ColorScales.PrecipitationIncremental
    Dim vals As Double() = ColorScales.PrecipitationIncrDefaultValues
    Dim useDatasetMinMax As Boolean = False
    If SharedData.MapTypeSurfaceFill.TryGetDefaultSurfaceFillForLayer(GetType(ResultPrecipitationLayer), surfaceFill) Then
      colScale = surfaceFill.ColorScale
      vals = DirectCast(surfaceFill, InterpolatedSurfaceFill).Values
      useDatasetMinMax = surfaceFill.UseDatasetMinMax
    End If
    If surfaceFill IsNot Nothing Then
      surfaceFill = New InterpolatedSurfaceFill(colScale, vals, True, False, surfaceFill.Alpha, useDatasetMinMax)
    Else
      surfaceFill = New InterpolatedSurfaceFill(colScale, vals, True, False, 77, useDatasetMinMax)
    End If
    Return New SurfaceFill(colScale, vals, True, False).GetModified(surfaceFill.Alpha)
  End Function

#End Region

#Region " Public Properties "

  ''' <summary>
  ''' Extent is the native extent reprojected into the project SRS when both projections are known,
  ''' and otherwise the native extent itself.
  ''' </summary>
  Public Overrides ReadOnly Property Extent As Extent
    Get
      EnsureMetadataLoaded()
      Return _projectedLocalExtent
    End Get
  End Property

  Public Overrides ReadOnly Property NativeProjection As Projection
    Get
      EnsureMetadataLoaded()
      Return _nativeProjection
    End Get
  End Property

  Public Overrides ReadOnly Property NativeExtent As Extent
    Get
      EnsureMetadataLoaded()
      Return _nativeExtent
    End Get
  End Property

  Public ReadOnly Property Result As RASResults

  Private _OverrideProjection_IPrecip As Projection
  Public Property OverrideProjection As Projection
    Get
      Return _OverrideProjection_IPrecip
    End Get
    Set(value As Projection)
      _OverrideProjection_IPrecip = value
    End Set
  End Property

  Public Property RasterInterpMode As InterpolationMode Implements IPrecipitationLayer.RasterInterpMode

#End Region

#Region " Metadata "

  ''' <summary>
  ''' Runs its body once: _loadedBands is set to an empty list first, so later calls return at once
  ''' even after an error. In that case ErrorMessage holds the reason and no bands are listed. On
  ''' success, _loadedBands holds one timestamp string per Values row.
  ''' </summary>
  Public Overrides Sub EnsureMetadataLoaded()

    If _loadedBands Is Nothing Then
      _loadedBands = New List(Of String)

      If Not SourceFileExists() Then
        ErrorMessage = "Source file does not exist."
        Exit Sub
      End If

      Try
        Using h5 = New H5Reader(SourceFilename)

          If Not h5.ExistsAsDataset(_datasetTime) Then
            ErrorMessage = $"{_datasetTime}not found."
            Exit Sub
          ElseIf Not h5.ExistsAsDataset(_datasetVals) Then
            ErrorMessage = $"{_datasetVals}not found."
            Exit Sub
          Else

            Dim md As String = h5.TryReadStringAttributeScalar(_precipFolder, "Mode", "")
            If String.IsNullOrEmpty(md) Then
              ErrorMessage = "No Precipitation Mode found."
              Exit Sub
            End If

            _precipMode = MetParser.ParseMeteorologyMode(md)
            ' Only gridded, point and constant modes are readable; any other mode throws, and the
            ' catch below turns that into ErrorMessage.
            If _precipMode = MeteorologyMode.Gridded OrElse
               _precipMode = MeteorologyMode.Point OrElse
               _precipMode = MeteorologyMode.Constant Then
              Dim wkt As String = h5.TryReadStringAttributeScalar(_precipFolder, "Projection", "")
              If Not String.IsNullOrEmpty(wkt) Then
                _nativeProjection = New WKTProjection(wkt)
              End If
              _nativeRaster = Nothing
              ' Without the stored raster definition there is no spatial frame, so loading stops
              ' with no bands.
              If Not HDF5Storage.TryReadRaster(h5, _precipFolder, _nativeRaster, "Raster") Then
                ErrorMessage = "Could not find spatial information for embedded Precipitation layer."
                Exit Sub
              End If
              _nativeExtent = _nativeRaster.ComputeExtent
              If SharedData.SRSProjection IsNot Nothing AndAlso Not _nativeProjection Is Nothing Then
                ' Reprojects the bounding box of the native extent into the SRS; without both
                ' projections the native extent is used unchanged.
                _projectedLocalExtent = Projector.GetBoundingBox(_nativeRaster.ComputeExtent.Convert(), _nativeProjection, SharedData.SRSProjection, 6).Convert()
              Else
                _projectedLocalExtent = _nativeExtent
              End If
            Else
              Throw New NotImplementedException
            End If

            Dim dates As String() = Nothing
            ' Timestamps are kept as text here and are parsed only when BandTimes is read.
            h5.ReadDataset(_datasetTime, dates)
            _loadedBands.AddRange(dates)

          End If

        End Using

      Catch ex As Exception
        ' Discards any partly added bands so the layer reports zero bands after a failure.
        _loadedBands = New List(Of String)
        ErrorMessage = ex.Message
      End Try

    End If

  End Sub

  ''' <summary>
  ''' Parses the loaded strings with Date.Parse each time it is read, with no caching, and relies on
  ''' EnsureMetadataLoaded having filled _loadedBands.
  ''' </summary>
  Public ReadOnly Property BandTimes As IList(Of Date) _
           Implements IPrecipitationLayer.BandTimes
    Get
      Dim fcn As Func(Of String, Date) = Function(s) Date.Parse(s)
      Return _loadedBands.Select(fcn).ToList()
    End Get
  End Property

#End Region

#Region " Resampling "

  ''' <summary>
  ''' Resamples the current profile and returns False instead of letting an exception escape.
  ''' </summary>
  Public Overrides Function Resample(raster As RasterM, ByRef values() As Single) As Boolean
    EnsureMetadataLoaded()
    Try
      Return Resample(CurrentProfileIndex, raster, values)
    Catch ex As Exception
      Return False
    End Try
  End Function

  ''' <summary>
  ''' vals is sized to the target raster and filled with NoData before any check, so a False result
  ''' still leaves a NoData-filled array behind.
  ''' </summary>
  Public Overrides Function Resample(profileIndex As Int32, raster As RasterM, ByRef vals As Single()) As Boolean
    EnsureMetadataLoaded()
    If vals Is Nothing OrElse vals.Length <> raster.CellCount Then vals = New Single(raster.CellCount - 1) {}
    Math.ArraySetAll(vals, NoData)

    If raster Is Nothing Then Return False
    If profileIndex < 0 OrElse profileIndex >= _loadedBands.Count Then Return False

    ' Gridded data with a known native projection cannot be placed on the map without the project
    ' SRS.
    If _precipMode = MeteorologyMode.Gridded AndAlso
       SharedData.SRSProjection Is Nothing AndAlso
       Not _nativeProjection Is Nothing Then
      ErrorMessage = "Project Spatial Reference (SRS) missing or invalid."
      Return False
    End If

    Dim arr As Single() = Nothing
    Using h5 = New H5Reader(SourceFilename)
      ' Reads only the single Values row for the requested profile.
      h5.ReadRow(_datasetVals, profileIndex, arr)
    End Using

    If _precipMode = MeteorologyMode.Constant Then
      ' A constant row holds its value in the first element, which fills every target cell.
      vals.SetAll(arr(0))

    ElseIf _precipMode = MeteorologyMode.Gridded OrElse _precipMode = MeteorologyMode.Point Then
      If Not _nativeProjection Is Nothing Then
        ' Warps through both projections when the native one is known; otherwise it resamples by
        ' nearest neighbour, treating the two rasters as sharing coordinates.
        ImageLayer.WarpData(_nativeProjection, _nativeRaster, arr, SharedData.SRSProjection, raster, vals, NoData)
      Else
        Geospatial.Rasters.RasterOperations.Resample(_nativeRaster.Convert(), arr,
          New ResampleArgs(raster.Convert, InterpolationMode.NearestNeigbor), vals)
      End If
    Else
      Throw New NotImplementedException
    End If

    ' Cells with zero precipitation become NoData so they draw as empty.
    Math.ReplaceValue(vals, 0, NoData)

    Return True
  End Function

  Public ReadOnly Property Resampler As IAccumulatedResampler(Of Single) _
           Implements IPrecipitationLayer.Resampler
    Get
      If _resampler Is Nothing Then _resampler = CreateAccumulator()
      Return _resampler
    End Get
  End Property
  Private _resampler As IAccumulatedResampler(Of Single)

  ''' <summary>
  ''' Turns each Values row into a per-hour rate over the interval since the previous timestamp, and
  ''' gives row 0 an all-zero entry. For example, 0.6 over a 30-minute step becomes 0.6 × (1 / 0.5)
  ''' = 1.2 per hour. The result is reprojected into the SRS when both projections are known.
  ''' </summary>
  Private Function CreateAccumulator() As IAccumulatedResampler(Of Single)
    'Creates an accumulator raster.

    EnsureMetadataLoaded()

    Dim mdCur As MeteorologyMode = _precipMode

    Dim accumEntries = New List(Of Any(Of Single()))()
    Dim vals As Single() = Nothing
    Using h5 As New H5Assist.H5Reader(SourceFilename)
      For rowIndex As Int32 = 0 To ProfileCount - 1
        h5.ReadRow(_datasetVals, rowIndex, vals)
        If rowIndex = 0 Then
          accumEntries.Add(Enumerable.Repeat(0.0F, vals.Length).ToArray)
        Else
          Dim startDt As Date = BandTimes(rowIndex - 1)
          Dim duration As Double = (BandTimes(rowIndex) - startDt).TotalHours
          Dim rate As Double = (1.0 / duration)
          Dim temp(0 To vals.Length - 1) As Single
          For i = 0 To temp.Length - 1
            temp(i) = CSng(vals(i) * rate)
          Next
          accumEntries.Add(temp)
        End If
      Next
    End Using

    ' The entries list is aligned with BandTimes: entry i belongs to timestamp i.
    Dim raster = New AccumulatedRaster(_nativeRaster.Convert, BandTimes, accumEntries, Units.Time.Hours)

    If _nativeProjection IsNot Nothing AndAlso SharedData.SRSProjection IsNot Nothing Then
      Return raster.WithTransformer(New ReprojectionTransformer(_nativeProjection, SharedData.SRSProjection))
    Else
      Return raster
    End If

  End Function

#End Region

#Region " Create HDF "

  Public Function RasterizeSaveData(hdfFilename As String, precipFolder As String, res As RASResults, Optional prog As ProgressReporter = Nothing) As Boolean _
           Implements IPrecipitationLayer.RasterizeSaveData
    Throw New NotImplementedException
  End Function

#End Region

#Region " IMeteorologyLayer "

  Private Function IMeteorologyLayer_GetTimeSeries(pt As PointM, ByRef values() As Single, ByRef times() As Date) As Boolean Implements IMeteorologyLayer.GetTimeSeries
    Return False
  End Function

  ''' <summary>
  ''' Changes to the time window need no action from this layer.
  ''' </summary>
  Public Sub AlertTimeWindowChanged(startDt As Date, endDt As Date) Implements IMeteorologyLayer.AlertTimeWindowChanged
  End Sub

#End Region

End Class
