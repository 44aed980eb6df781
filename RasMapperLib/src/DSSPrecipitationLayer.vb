' Reads gridded precipitation from DSS records and exposes it in two ways. On first request,
' DSSPrecipitationLayer builds an accumulated resampler from every profile grid, reprojected to
' the project projection when both projections are set. RasterizeSaveData appends in-range time
' steps row by row to an extendible HDF dataset, then writes metadata and element samples. Both
' paths call EnsureMetadataLoaded to fill _layerInfo before reading the first record, and both
' scale values through GetConversionFactor, which combines Ratio with a unit conversion.
' DSSPrecipitationProvider lazily catalogs records that match a path with its time parts cleared,
' then reads single grids on demand.
Imports System.Linq
Imports Geospatial.GDALAssist
Imports Geospatial.Rasters
Imports Geospatial.Rendering
Imports Geospatial.Transformers
Imports Utility
Imports Utility.DataStructures
Imports Utility.Extensions
Imports Utility.Units
Imports H5Assist
Imports Hec.Dss
Imports Utility.Progress

''' <summary>Precipitation stored as an event layer and direct provider</summary>
''' 
Public Class DSSPrecipitationLayer
  Inherits DSSRasterLayer
  Implements IPrecipitationLayer


  ''' <summary>
  ''' True by default; when False, GetConversionFactor returns Ratio alone with no unit conversion.
  ''' </summary>
  Private _convertUnitsToProjectSystem As Boolean = True
  Private _ratio As Single = 1.0
  Private _eventLayer As RASEventConditions
  ''' <summary>
  ''' Cached after the first successful build; the Ratio setter does not clear it, so the cached
  ''' values keep the factor that was in effect when they were built.
  ''' </summary>
  Private _accum As IAccumulatedResampler(Of Single)


  Public Property Ratio As Single Implements IPrecipitationLayer.Ratio
    Get
      Return _ratio
    End Get
    Set(value As Single)
      _ratio = value
    End Set
  End Property

  Public Property OverrideProjection As Projection
    Get
      Throw New NotImplementedException
    End Get
    Set(value As Projection)
      Throw New NotImplementedException
    End Set
  End Property

  Public ReadOnly Property Resampler As IAccumulatedResampler(Of Single) Implements IPrecipitationLayer.Resampler
    Get
      'Build resampler only when needed
      If _accum Is Nothing Then
        ' When BuildResampler returns Nothing, the cache stays empty and the next read tries
        ' again.
        _accum = BuildResampler()
      End If
      Return _accum
    End Get
  End Property

  Public Property RasterInterpMode As Geospatial.Rasters.InterpolationMode = Geospatial.Rasters.InterpolationMode.NearestNeighbor Implements IPrecipitationLayer.RasterInterpMode

  Private _dts As IList(Of Date)
  Public ReadOnly Property BandTimes As IList(Of Date) Implements IPrecipitationLayer.BandTimes
    Get
      ' Dates are cached after the first read; a Nothing result is retried on the next access.
      If _dts Is Nothing Then _dts = TryGetDatetimes()
      Return _dts
    End Get
  End Property

  ''' <summary>
  ''' Defaults to True and has no setter here.
  ''' </summary>
  Private _TreatZeroAsNoData As Boolean = True
  Public Overrides ReadOnly Property TreatZeroAsNoData As Boolean
    Get
      Return _TreatZeroAsNoData
    End Get
  End Property

  Public Sub New(ByVal lyrName As String, ByVal srcFilename As String, pathname As String)
    MyBase.New(lyrName, srcFilename, pathname)
  End Sub

#Region "Time window"
  Public Sub AlertTimeWindowChanged(startDt As Date, endDt As Date) Implements IPrecipitationLayer.AlertTimeWindowChanged
    ' Only reloads metadata; the cached resampler and band times are kept.
    EnsureMetadataLoaded()
  End Sub

  Public Function GetTimeSeries(pt As PointM, ByRef values() As Single, ByRef times() As Date) As Boolean Implements IPrecipitationLayer.GetTimeSeries
    Throw New NotImplementedException
  End Function


#End Region


  ''' <summary>
  ''' Returns Nothing at the first empty step: no layer info, an empty record list, or a blank first
  ''' record name. Otherwise it reads the first record as the sample grid.
  ''' </summary>
  Private Function GetSampleGrid(ByVal dssr As DssReader) As Hec.Dss.Grid
    EnsureMetadataLoaded()
    If _layerInfo.Count = 0 Then Return Nothing
    Dim rs = _layerInfo(0).Value
    If rs.IsNullOrEmpty() Then Return Nothing
    Dim nam = rs.FirstOrDefault
    If String.IsNullOrEmpty(nam) Then Return Nothing

    Return dssr.GetGrid(nam, False)
  End Function

  Private Function BuildResampler() As IAccumulatedResampler(Of Single)
    EnsureMetadataLoaded()

    ' The reader is disposed when the Using ends, including on each early Return Nothing.
    Using dssr As New DssReader(Me.SourceFilename, DssReader.MethodID.MESS_METHOD_GLOBAL_DSS_CONTROL_ID, Me.DSSLevel)
      Dim sampleGrid = GetSampleGrid(dssr)
      If sampleGrid Is Nothing Then Return Nothing
      Dim defaultRaster = DSSRasterLayer.GetNativeRaster(sampleGrid)

      ' Computed once from the sample grid's units and applied to every profile tile.
      Dim convertFactor2 = GetConversionFactor(sampleGrid)
      Dim toT = SharedData.PrecipLengthUnits

      Dim allProfiles As New List(Of Any(Of Single()))
      Dim pfVals As Single() = Nothing
      ' Any unreadable profile aborts the whole build. ToArray gives each profile its own array,
      ' even though pfVals is passed back in as the buffer on each iteration.
      For pfIdx = 0 To Me.ProfileCount - 1
        If Not TryReadRatioTile(dssr, pfIdx, convertFactor2, pfVals) Then Return Nothing
        allProfiles.Add(pfVals.ToArray)
      Next

      Dim nRaster As AccumulatedRaster
      ' Period-average values are passed as they are, and period-cumulative values go through
      ' FromPeriodCumulativeData; any other data type yields no resampler.
      If sampleGrid.DataType = DssDataType.PER_AVER Then
        nRaster = New AccumulatedRaster(Utilities.Converter.Convert(defaultRaster), BandTimes, allProfiles, Global.Utility.Units.Time.Hours)
      ElseIf sampleGrid.DataType = DssDataType.PER_CUM Then
        nRaster = AccumulatedRaster.FromPeriodCumulativeData(Utilities.Converter.Convert(defaultRaster), BandTimes, allProfiles, Global.Utility.Units.Time.Hours)
      Else
        Return Nothing
      End If

      ' Without either projection, no transformer is added and the raster stays in native
      ' coordinates.
      If _localProj Is Nothing OrElse SharedData.SRSProjection Is Nothing Then Return nRaster
      Return nRaster.WithTransformer(New ReprojectionTransformer(_localProj, SharedData.SRSProjection))
    End Using

  End Function

  ''' <summary>
  ''' Result is Nothing when the unit string is not recognized.
  ''' </summary>
  Private Function GetNativeLengthUnits(ByVal sampleGrid As Hec.Dss.Grid) As Global.Utility.Units.Length
    Return Length.TryParse(sampleGrid.DataUnits)
  End Function


  ''' <summary>
  ''' Example: with Ratio 0.5, grid units parsed as inches and project units of millimetres, the
  ''' default factor is 25.4 and the result is 12.7. Unparsed units fall back to Ratio alone.
  ''' </summary>
  Protected Overrides Function GetConversionFactor(ByVal sampleGrid As Hec.Dss.Grid) As Single
    If Not _convertUnitsToProjectSystem Then Return _ratio

    Dim l = Length.TryParse(sampleGrid.DataUnits)
    If l Is Nothing Then Return _ratio
    Dim defaultFactor = CSng(l.ConvertTo(SharedData.PrecipLengthUnits, 1.0))
    Return _ratio * defaultFactor
  End Function

  Public Overloads Function RasterizeSaveData(ByVal hdfFilename As String, ByVal precipFolder As String, ByVal res As RASResults, Optional prog As Global.Utility.Progress.ProgressReporter = Nothing) As Boolean Implements IPrecipitationLayer.RasterizeSaveData
    If prog Is Nothing Then prog = Global.Utility.Progress.ProgressReporter.None

    Dim geom = res.Geometry
    ' Checked before any file access, because the DSS grids have to be reprojected.
    If SharedData.SRSProjection Is Nothing Then
      prog.ReportError("Error: No projection set, so HEC-RAS cannot reproject these DSS rasters. Under RAS Mapper, go to ""Tools""->""Set Projection for Project""")
      Return False
    End If

    'resample DSS data to raster geometry and save to HDF
    Try
      EnsureMetadataLoaded()
      If Not Me.SourceFileExists Then
        prog.ReportMessage("Error: Source file missing: " & Me.SourceFilename.InDoubleQuotes, Global.Utility.Progress.MessageType.Error)
        Return False
      End If


      Using dssr = New DssReader(Me.SourceFilename, DssReader.MethodID.MESS_METHOD_GLOBAL_DSS_CONTROL_ID, Me.DSSLevel)
        ' The first record's grid defines the raster geometry and conversion factor for every row
        ' written.
        Dim rs = _layerInfo(0).Value
        If rs.IsNullOrEmpty() Then
          prog.ReportError("Error processing file, no records found.")
          Return False
        End If
        Dim nam = rs.FirstOrDefault
        If String.IsNullOrEmpty(nam) Then
          prog.ReportError("Error reading DSS record.")
          Return False
        End If

        Dim g = dssr.GetGrid(nam, True)
        Dim defaultRaster = DSSRasterLayer.GetNativeRaster(g)

        Using h5f As New H5Assist.H5Writer(hdfFilename)
          ' The group is cleared first, so rows from an earlier write do not mix with new ones.
          h5f.CleanGroup(precipFolder)

          Dim inRangeDTs As List(Of Tuple(Of Integer, Date)) = Nothing
          ' Yields pairs used below as a record index (Item1) and its time (Item2), covering only
          ' the dates that are in range.
          If Not MultiBandInterpolatedLayer.SaveInRangeDateTimes(h5f, precipFolder, res, Me.TryGetDatetimes, inRangeDTs, "ddMMMyyyy HH:mm:ss.fff", prog) Then Return False

          ' Stored for every supported type, because per-average rows are turned into per-period
          ' depths by the time weight below.
          Dim precipDataType = "per-cum"
          Dim baseConvFactor = GetConversionFactor(g)

          Dim valuesArryPath = precipFolder & "/Values"
          Dim pfVals As Single() = Nothing
          ' Column count equals the raster cell count; one row is appended per time step.
          h5f.Create2dExtendibleDataset(Of Single)(valuesArryPath, 10, defaultRaster.CellCount)
          Using valuesArryId = h5f.OpenDataset(valuesArryPath, 25 * 1024 * 1024)

            'loop and write rows
            For i = 0 To inRangeDTs.Count - 1

              'need to time-weight these to avg over the hour.
              Dim tWeight As Single = 1.0
              Dim rowNdx As Integer = inRangeDTs(i).Item1

              ' Per-average rates are turned into depths by multiplying by the hours since the
              ' previous step. Example: steps at 01:00, 02:00 and 04:00 get weights 0, 1 and 2.
              ' The first row has weight 0 because it has no earlier step. Per-cumulative values
              ' keep a weight of 1.
              If g.DataType = DssDataType.PER_AVER Then
                If i = 0 Then
                  tWeight = 0
                Else
                  Dim lastTm = inRangeDTs(i - 1).Item2
                  Dim timeStepHrs = (inRangeDTs(i).Item2 - lastTm).TotalHours
                  tWeight *= CSng(timeStepHrs)
                End If
              ElseIf g.DataType = DssDataType.PER_CUM Then
                tWeight = 1.0
              ElseIf g.DataType = DssDataType.INST_VAL Then
                ' Returning inside the Using blocks still disposes the writer and the reader.
                prog.ReportError("Instantaneous Value data type not implemented yet")
                Return False
              Else
                prog.ReportError("DSS Precipitation data type " & g.DataType.ToString.InDoubleQuotes & " is not supported for precipitation data.")
                Return False
              End If

              ' Combines the Ratio and unit factor with the time weight for this row.
              Dim convFactor As Single = baseConvFactor * tWeight

              If TryReadRatioTile(dssr, rowNdx, convFactor, pfVals) Then
                ' Cells holding -9999 in the read tile are written as 0.
                Global.Utility.Math.ReplaceValue(pfVals, -9999.0F, 0.0F)
                h5f.AddRow(valuesArryId, pfVals)
              Else
                prog.ReportError("Could not read timestep " & inRangeDTs(i).Item2.ToString)
                Return False
              End If

            Next
          End Using

          ' Metadata records project length units, the native raster and the fixed DSS projection.
          MultiBandInterpolatedLayer.SaveMetadata(h5f, precipFolder, SharedData.PrecipLengthUnits.Name, precipDataType, defaultRaster, _localProj, prog)

          ' Samples geometry elements from the native raster, passing the DSS projection for
          ' reprojection.
          geom.SampleElementsAndSave(h5f, defaultRaster, _localProj, precipFolder, prog)

        End Using
      End Using

    Catch ex As Exception
      ' Any exception is reported and results in False.
      prog.ReportMessage("Error processing data: " & ex.Message, Global.Utility.Progress.MessageType.Error)
      Return False
    End Try
    Return True
  End Function


End Class


''' <summary>
''' Catalog-backed provider; each data property calls EnsureDataLoaded before returning its field,
''' so the first access triggers the catalog read.
''' </summary>
Public Class DSSPrecipitationProvider
  Implements IPrecipitationProvider

#Region "Construction"
  Private Const DefaultDSSLevel As Hec.Dss.DssReader.LevelID = Hec.Dss.DssReader.LevelID.LabelPartGrids
  Protected DssLevel As Hec.Dss.DssReader.LevelID = DefaultDSSLevel

  Public ReadOnly Property NativeProjection As Projection Implements IPrecipitationProvider.NativeProjection
    Get
      Return _localProj
    End Get
  End Property
  ''' <summary>
  ''' A fixed Albers equal-area projection is reported as the native projection for every file,
  ''' whatever the file holds.
  ''' </summary>
  Protected ReadOnly _localProj As Geospatial.GDALAssist.Proj4Projection = New Geospatial.GDALAssist.Proj4Projection("+proj=aea +lat_0=23 +lat_1=29.5 +lat_2=45.5 +lon_0=-96") 'hardcode specific to DSS data


  Private _loadedSuccessfully As Boolean = False
  Private _filename As String
  Private _dssPathName As String
#End Region

#Region "Properties"

  'These 4: trigger a "staleness" reload, if necessary
  Private _nativeRaster As RasterM
  Public ReadOnly Property NativeRaster As RasterM Implements IPrecipitationProvider.NativeRaster
    Get
      EnsureDataLoaded(False, Nothing)
      Return _nativeRaster
    End Get
  End Property

  Private _nativeUnits As Length
  Public ReadOnly Property NativeUnits As Length Implements IPrecipitationProvider.NativeUnits
    Get
      EnsureDataLoaded(False, Nothing)
      Return _nativeUnits
    End Get
  End Property

  Private _nativeDataType As PrecipitationDataType
  Public ReadOnly Property NativeDataType As PrecipitationDataType Implements IPrecipitationProvider.NativeDataType
    Get
      EnsureDataLoaded(False, Nothing)
      Return _nativeDataType
    End Get
  End Property

  Public ReadOnly Property Resampler As IAccumulatedResampler(Of Single) Implements IPrecipitationProvider.Resampler
    Get
      EnsureDataLoaded(False, Nothing)
      Throw New NotImplementedException
    End Get
  End Property

  Private _profileTimes As List(Of Date)
  Public ReadOnly Property ProfileTimes As System.Collections.Generic.IList(Of Date) Implements IPrecipitationProvider.ProfileTimes
    Get
      EnsureDataLoaded(False, Nothing)
      Return _profileTimes
    End Get
  End Property
  Private _profilePathNames As List(Of String)

  Public ReadOnly Property ProfileCount As Integer
    Get
      If Me.ProfileTimes Is Nothing Then Return 0
      Return Me.ProfileTimes.Count
    End Get
  End Property


  Public ReadOnly Property LoadedSuccessfully As Boolean
    Get
      Return _loadedSuccessfully
    End Get
  End Property
  Public ReadOnly Property Filename As String
    Get
      Return _filename
    End Get
  End Property
  Public ReadOnly Property DssPathName As String
    Get
      Return _dssPathName
    End Get
  End Property

  Public Sub New(ByVal filename As String, ByVal dssPath As String)
    _filename = filename
    ' Time parts are cleared so the reference path matches records for all time steps in the
    ' catalog filter.
    _dssPathName = DSSRasterLayer.CleanOutTimeParts(dssPath)
  End Sub

#End Region

  Public Sub GetProfile(ByVal pfIdx As Integer, ByRef values() As Single) Implements IPrecipitationProvider.GetProfile
    EnsureDataLoaded(False, Nothing)
    ' Checked against the catalog count after loading; an out-of-range index throws.
    If pfIdx < 0 OrElse pfIdx >= ProfileCount Then Throw New IndexOutOfRangeException

    Using dssr = New Hec.Dss.DssReader(Me.Filename, Hec.Dss.DssReader.MethodID.MESS_METHOD_GLOBAL_DSS_CONTROL_ID, DssLevel)
      ' Each call opens the file and reads one grid; a factor of 1.0 leaves values unscaled.
      Dim g = dssr.GetGrid(_profilePathNames(pfIdx), True)
      DSSRasterLayer.ReadInvertRatioDSSGrid(g, values, 1.0F)
    End Using
  End Sub

  Public Function EnsureDataLoaded(forceReload As Boolean, prog As Global.Utility.Progress.ProgressReporter) As Boolean Implements IPrecipitationProvider.EnsureDataLoaded
    ' After any load, even a failed one, the cached result is returned until forceReload is set,
    ' because _profileTimes is no longer Nothing.
    If ((_profileTimes IsNot Nothing) AndAlso Not forceReload) Then Return _loadedSuccessfully
    If prog Is Nothing Then prog = Global.Utility.Progress.ProgressReporter.None
    _loadedSuccessfully = ProcessFileInfo(prog)
    Return _loadedSuccessfully
  End Function

  Private Function ProcessFileInfo(prog As Global.Utility.Progress.ProgressReporter) As Boolean
    If prog Is Nothing Then prog = Global.Utility.Progress.ProgressReporter.None
    ' The lists are replaced rather than appended to, so a forced reload starts fresh.
    _profilePathNames = New List(Of String)
    _profileTimes = New List(Of Date)
    Dim success As Boolean = True
    Using dssr As New Hec.Dss.DssReader(Me.Filename, Hec.Dss.DssReader.MethodID.MESS_METHOD_GLOBAL_DSS_CONTROL_ID, DssLevel)
      Dim allPaths As String() = dssr.GetCatalog(False).Paths.Select(Function(dssPath) dssPath.FullPath).ToArray
      Dim refPath As New Hec.Dss.DssPath(Me._dssPathName)
      ' The order of the filtered paths defines the profile indices used by GetProfile.
      Dim filteredPaths = Hec.Dss.PathAssist.FilterByPart(allPaths, refPath)

      For i As Integer = 0 To filteredPaths.Count - 1
        Dim pth = filteredPaths(i)
        Dim parsedPath As New Hec.Dss.DssPath(pth)

        Dim dtA = Utility.DSS.ConvertFromDSSDateTime(parsedPath.Dpart)
        Dim dtB = Utility.DSS.ConvertFromDSSDateTime(parsedPath.Epart)

        ' Grid geometry, units and data type are taken from the first matching record only.
        If i = 0 Then
          'Read grid info here instead of constructor, so we can read catalog and list grids without reading the first one
          Dim firstGrid = dssr.GetGrid(pth, False)
          _nativeRaster = DSSRasterLayer.GetNativeRaster(firstGrid)

          Dim ustr = firstGrid.DataUnits
          _nativeUnits = Length.TryParse(ustr)
          ' An error here marks the load as failed, but the loop continues, so times and paths are
          ' still collected.
          If _nativeUnits Is Nothing Then
            prog.ReportError("Precipitation data units not recognized: " & ustr)
            success = False
          End If

          Select Case firstGrid.DataType
            Case DssDataType.PER_AVER
              _nativeDataType = PrecipitationDataType.PeriodAverageRate
            Case DssDataType.PER_CUM
              _nativeDataType = PrecipitationDataType.PeriodCumulative
            Case DssDataType.INST_CUM
              _nativeDataType = PrecipitationDataType.Cumulative
            Case DssDataType.INST_VAL
              _nativeDataType = PrecipitationDataType.InstantaneousRate
            Case Else
              _nativeDataType = PrecipitationDataType.Unknown
              prog.ReportError("Precipitation data type not recognized: " & firstGrid.DataType.ToString)
              success = False
          End Select

        End If

        ' The end time (E part) is stored as the profile time, in step with its path name.
        _profileTimes.Add(dtB)
        _profilePathNames.Add(pth)

      Next
    End Using
    Return success
  End Function

End Class
