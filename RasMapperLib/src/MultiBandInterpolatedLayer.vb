' Displays one band at a time of a multi-band raster, or of one subdataset inside a container
' file, opened through GDAL, and lets the current band be switched as an animation profile. Band
' names are read lazily into _loadedBands, and _currentBandIndex selects which band Resample reads
' and warps into the map's projection; -1 means no profile. GetGDRName resolves and caches the
' GDAL open string that the reads in this class use. Shared helpers write band timestamps, clipped
' to a plan's time range, and raster metadata into an HDF5 file, and GetTimeSeries reads every
' band at one point.
Imports System.Xml
Imports Utility.Extensions
Imports Geospatial
Imports Geospatial.GDALAssist
Imports Geospatial.Rasters

Public Class MultiBandInterpolatedLayer

    Inherits InterpolatedLayer
    Implements IAnimatingLayer

    ''' <summary>
    ''' Display name for each band in band order, or Nothing until EnsureMetadataLoaded runs on an
    ''' existing file; ResetData sets it back to Nothing to force a reload.
    ''' </summary>
    Protected _loadedBands As List(Of String)
    ''' <summary>
    ''' Zero-based band index, where -1 means no profile (IsNullProfile). GDAL bands are one-based,
    ''' so reads use this value plus one.
    ''' </summary>
    Protected _currentBandIndex As Integer = 0
    ''' <summary>
    ''' Compared with _currentBandIndex in NeedNewBitmap; starting at -1 differs from the default
    ''' band 0, so the first draw builds a bitmap.
    ''' </summary>
    Protected _renderedLastWithIndex As Integer = -1

    ''' <summary>
    ''' Name of the subdataset inside the source file; empty means the file itself is read.
    ''' </summary>
    Protected _subDataset As String = ""
    ''' <summary>
    ''' GDAL open string built from the file and subdataset; GetGDRName fills it lazily when it is
    ''' empty.
    ''' </summary>
    Protected _fullyQualifiedPath As String
    Public ReadOnly Property SubDataset As String
        Get
            Return _subDataset
        End Get
    End Property

    Private _CanProvideMinMax As Boolean = False
    Public ReadOnly Property CanProvideMinMax As Boolean Implements IAnimatingLayer.CanProvideMinMax
        Get
            Return _CanProvideMinMax
        End Get
    End Property

    Private _IsMaxProfile As Boolean = False
    Public ReadOnly Property IsMaxProfile As Boolean Implements IAnimatingLayer.IsMaxProfile
        Get
            Return _IsMaxProfile
        End Get
    End Property

    Private _IsMinProfile As Boolean = False
    Public ReadOnly Property IsMinProfile As Boolean Implements IAnimatingLayer.IsMinProfile
        Get
            Return _IsMinProfile
        End Get
    End Property

    Private _CanAnimate As Boolean = True
    Public ReadOnly Property CanAnimate As Boolean
        Get
            Return _CanAnimate
        End Get
    End Property

    ''' <summary>
    ''' -1 comes from SetToMaxProfile, SetToMinProfile, TrySetProfile with an unknown name, or a
    ''' saved layer with no BandIndex.
    ''' </summary>
    Public ReadOnly Property IsNullProfile As Boolean Implements IAnimatingLayer.IsNullProfile
        Get
            Return _currentBandIndex = -1
        End Get
    End Property

    Public ReadOnly Property IsProfile As Boolean Implements IAnimatingLayer.IsProfile
        Get
            Return _currentBandIndex >= 0
        End Get
    End Property

    Public Property CurrentProfileIndex As Integer
        Get
            Return _currentBandIndex
        End Get
        Set(value As Integer)
            ' Setting the property raises the OnCurrentBandChanged hook; TrySetProfile,
            ' SetToMaxProfile and SetToMinProfile write the field directly and do not.
            _currentBandIndex = value
            Me.OnCurrentBandChanged()
        End Set
    End Property

    ''' <summary>
    ''' Overridable hook, empty here, called after CurrentProfileIndex changes.
    ''' </summary>
    Protected Overridable Sub OnCurrentBandChanged()

    End Sub

    Public ReadOnly Property CurrentProfileName As String
        Get
            Me.EnsureMetadataLoaded()
            ' Returns None for a missing file or an index out of range, including -1.
            If _loadedBands Is Nothing OrElse _currentBandIndex < 0 OrElse _currentBandIndex >= _loadedBands.Count Then
                Return "None"
            Else
                Return _loadedBands(_currentBandIndex)
            End If
        End Get
    End Property

    Public ReadOnly Property AvailableProfiles As IList(Of String) Implements IAnimatingLayer.AvailableProfiles
        Get
            Me.EnsureMetadataLoaded()
            ' Returns a copy, so callers cannot change the layer's own band list. The list is
            ' still Nothing when the source file does not exist.
            If _loadedBands Is Nothing Then Return New List(Of String)
            Return _loadedBands.ToList()
        End Get
    End Property
    Public ReadOnly Property ProfileCount As Integer
        Get
            Me.EnsureMetadataLoaded()
            ' Zero when the source file is missing, which makes Resample reject every index.
            If _loadedBands Is Nothing Then Return 0
            Return _loadedBands.Count
        End Get
    End Property

    Protected Overrides Function NeedNewBitmap(raster As RasterM) As Boolean
        ' A band switch forces a new bitmap even when the base class would reuse the old one.
        If _renderedLastWithIndex <> _currentBandIndex Then Return True
        Return MyBase.NeedNewBitmap(raster)
    End Function


    ''' <summary>
    ''' If <c>Nothing</c>, no projection will be imposed on the file. Default to <c>Nothing</c>.
    ''' </summary>
    Public Property OverrideProjection As Projection

    Sub New()
        MyBase.New("Multi Band Raster Layer")
    End Sub
    Sub New(ByVal srcFilename As String)
        MyBase.New("Multi Band Raster Layer", srcFilename)
    End Sub
    Sub New(ByVal lyrName As String, ByVal srcFilename As String)
        MyBase.New(lyrName, srcFilename)
    End Sub
    Sub New(lyrName As String, srcFilename As String, subDatasetName As String)
        MyBase.New(lyrName, srcFilename)
        _subDataset = subDatasetName
        If String.IsNullOrEmpty(subDatasetName) Then
            _fullyQualifiedPath = srcFilename
        Else
            ' With a subdataset, the full GDAL name is resolved now; the other constructors leave
            ' the path empty for GetGDRName to resolve on first use.
            _fullyQualifiedPath = MultiBandInterpolatedLayer.TryGetGDRName(srcFilename, subDatasetName)
        End If
    End Sub


    'The GDR string includes the file path, and if a .dss, may also include the fpart,
    Public Shared Function TryGetGDRName(srcFilename As String, subDsName As String) As String
        ' An empty subdataset name means the file itself is opened.
        If String.IsNullOrEmpty(subDsName) Then Return srcFilename
        ' A name containing a double quote is treated as an already complete GDAL open string and
        ' returned as is.
        If subDsName.Contains(Chr(34)) Then
            Return subDsName
        End If
        ' A missing file cannot be searched, so the plain file name comes back.
        If Not Global.Utility.Files.Paths.FileExistsLong(srcFilename) Then Return srcFilename
        Try
            Using gdr = New GDALRaster(srcFilename)
                Dim subs As Dictionary(Of String, String) = gdr.GetSubDatasets
                For Each item In subs
                    ' Returns the first subdataset key whose end roughly matches the given name,
                    ' so a caller can pass only the trailing part.
                    If item.Key.RoughlyEndsWith(subDsName) Then
                        Return item.Key
                    End If
                Next
                ' With no match, or on any GDAL error, the given name is returned unchanged.
                Return subDsName
            End Using
        Catch ex As Exception
            Return subDsName
        End Try
    End Function

    Public Sub ResetData()
        ' Forces EnsureMetadataLoaded to reread band names on next use.
        _loadedBands = Nothing
    End Sub


    Public Overridable Sub EnsureMetadataLoaded()
        ' Later calls see a non-Nothing list and return at once. A missing file leaves the list
        ' Nothing.
        If Me._loadedBands Is Nothing AndAlso Me.SourceFileExists Then
            Using gdr As New GDALRaster(GetGDRName())
                Dim numBands = gdr.GetBandCount
                Me._loadedBands = New List(Of String)
                Dim names = gdr.GetMetadataItemsFromEachBand("Name", "")
                For i = 1 To numBands
                    ' names is zero-based while bands count from 1. A band with no Name metadata
                    ' gets a generated name, e.g. the third unnamed band becomes Band 3.
                    Dim nm As String = names(i - 1)
                    If String.IsNullOrEmpty(nm) Then
                        Me._loadedBands.Add("Band " & i.ToString)
                    Else
                        Me._loadedBands.Add(nm)
                    End If
                Next
            End Using
        End If
    End Sub

    Public Overrides Function Resample(raster As RasterM, ByRef values() As Single) As Boolean
        ' Reads the band currently selected; with -1 the overload returns False.
        Return Me.Resample(_currentBandIndex, raster, values)
    End Function

    Public Overridable Overloads Function Resample(profileIndex As Integer, raster As RasterM, ByRef values() As Single) As Boolean
        ' ProfileCount loads metadata itself, so a missing file or an index out of range returns
        ' False before GDAL is opened.
        If Not (profileIndex >= 0 AndAlso profileIndex < Me.ProfileCount) Then Return False
        Me.EnsureMetadataLoaded()
        Using gdr = New GDALRaster(Me.GetGDRName())
            ' Applies OverrideProjection, through its backing field, before the source projection
            ' is checked below.
            gdr.SetOverrideProjection(Me._overrideProjection)

            Dim dstProjection = SharedData.SRSProjection

            Dim bounds = RasMapperLib.Utilities.Converter.Convert(raster)
            Dim rasterData As RasterData(Of Single)
            Dim fastResample = True
            Dim validation = gdr.GetProjection.IsValid
            ' fastResample is True, so whenever a map projection exists the warped read is tried,
            ' whatever the validation result; with no map projection the band is read without
            ' warping.
            If dstProjection IsNot Nothing AndAlso (validation = SRSValidation.Success OrElse validation = SRSValidation.NoSRSIsOkay OrElse fastResample) Then
                Try
                    ' Warps only the requested band (one-based) into the map projection over the
                    ' bounds of the target raster.
                    rasterData = gdr.ReadWarpedRaster(Of Single)(dstProjection, bounds, {profileIndex + 1})
                Catch ex As Exception
                    Me.ErrorMessage = ex.Message
                    ' A failed warp is recorded in ErrorMessage, and the band is read unwarped
                    ' over the same bounds instead.
                    rasterData = gdr.ReadRaster(Of Single)(bounds, {profileIndex + 1}, 0)
                End Try
            Else
                rasterData = gdr.ReadRaster(Of Single)(bounds, {profileIndex + 1}, 0)
            End If

            ' The band's own no-data value, used below to map those cells to the layer's NoData.
            Dim noData = CSng(gdr.GetNoData(profileIndex))
            values = rasterData.Bands(0)

            Dim region = rasterData.ValidRegion
            ' An empty or zero-sized valid region, or no values, means nothing to draw, so False
            ' is returned even though values was already assigned.
            If region.IsNull OrElse region.Width = 0 OrElse region.Height = 0 OrElse values.IsNullOrEmpty Then
                Return False
            End If
            ' Cells holding the source no-data value are given the layer's NoData value, as
            ' ReadRaster does inline.
            Global.Utility.Math.ReplaceValue(values, noData, Me.NoData)
            Return True
        End Using
    End Function


    Private _allData As List(Of Single())
    Private _dataRaster As RasterM
    Private _dataProjection As GDALAssist.Projection
    ''' <summary>
    ''' Reads every band of the whole raster into _allData, with the cell grid in _dataRaster and
    ''' the source projection in _dataProjection, for GetTimeSeries. Each call rereads all bands;
    ''' False when the file is missing or the band count differs from the loaded names.
    ''' </summary>
    Private Function EnsureEVERYTHINGLoaded() As Boolean
        Me.EnsureMetadataLoaded()
        If Me._loadedBands Is Nothing Then Return False

        _allData = New List(Of Single())(_loadedBands.Count)

        Using gdr = New GDALRaster(Me.GetGDRName())
            gdr.SetOverrideProjection(Me._overrideProjection)

            _dataProjection = gdr.GetProjection()
            _dataRaster = New RasterM(gdr)
            Dim rasterData = gdr.ReadEntireRaster(Of Single)(Nothing, 0)
            If rasterData.Bands.Count <> _loadedBands.Count Then Return False

            ' One no-data value, taken with index 0, is applied to every band.
            Dim noData = CSng(gdr.GetNoData(0))
            For i = 0 To rasterData.Bands.Count - 1
                Dim values() As Single = rasterData.Bands(i)
                Global.Utility.Math.ReplaceValue(values, noData, Me.NoData)
                _allData.Add(values)
            Next
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Returns, for one map point, the value of each band at the cell containing it, together with
    ''' the band timestamps. values has one entry per timestamp, entry i taken from band i; False
    ''' when data or timestamps are missing or the point lies outside the raster.
    ''' </summary>
    Public Function GetTimeSeries(pt As PointM, ByRef values() As Single, ByRef times() As DateTime) As Boolean
        If Not Me.EnsureEVERYTHINGLoaded() Then Return False

        times = Me.TryGetDatetimes.ToArray
        If times.IsNullOrEmpty Then Return False
        If _dataRaster Is Nothing Then Return False

        ReDim values(times.Count - 1)
        ' Without a source projection the point is used as given.
        If Me._dataProjection Is Nothing Then
            If Not Me._dataRaster.Contains(pt) Then Return False
            Dim idx = Me._dataRaster.CellIndex(pt)
            For i = 0 To values.Count - 1
                values(i) = _allData(i)(idx)
            Next
        Else
            Dim xy() As Double = New Double() {pt.X, pt.Y}
            ' Converts the point from the map projection into the data's own projection before the
            ' cell lookup, since _dataRaster was built from the source raster.
            Projector.TransformPoints(SharedData.SRSProjection, Me._dataProjection, xy)
            Dim ptC = New PointM(xy(0), xy(1))
            If Not Me._dataRaster.Contains(ptC) Then Return False
            Dim idx = Me._dataRaster.CellIndex(ptC)
            For i = 0 To values.Count - 1
                values(i) = _allData(i)(idx)
            Next
        End If


        Return True
    End Function

    ''' <summary>
    ''' Writes one timestamp string per band to folder/Timestamp. Fails, with an error on prog,
    ''' unless there is exactly one timestamp per profile and none is the default Date value
    ''' (Nothing).
    ''' </summary>
    Protected Function TrySaveDateTimes(h5w As H5Assist.H5Writer, folder As String, prog As Global.Utility.Progress.ProgressReporter) As Boolean
        Dim dts = Me.TryGetDatetimes
        If dts Is Nothing OrElse dts.Count <> Me.AvailableProfiles.Count OrElse dts.Any(Function(dt) dt = Nothing) Then
            prog.ReportError("Error processing layer - could not parse timestamps.")
            Return False
        End If

        Dim path2timestamps = folder & "/Timestamp"
        ' The format is two-digit day, abbreviated month name, four-digit year, then 24-hour time
        ' with milliseconds.
        Dim tstrings = dts.Select(Function(dt) dt.ToString("ddMMMyyyy HH:mm:ss.fff")).ToArray
        h5w.WriteArray(path2timestamps, tstrings)
        Return True
    End Function

    ''' <summary>
    ''' True only for exactly two entries, Date's default value followed by DateTime.MaxValue; any
    ''' other list, including Nothing, gives False.
    ''' </summary>
    Private Shared Function IsConstant(datetimes As List(Of DateTime)) As Boolean
        If datetimes Is Nothing Then Return False
        If datetimes.Count <> 2 Then Return False
        If datetimes(0) <> Nothing Then Return False
        If datetimes(1) <> DateTime.MaxValue Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Writes, to folder/Timestamp in timeFormat, the timestamps that cover the plan's start to end
    ''' time, and returns them in inRangeDTs as (original list index, time) pairs in time order.
    ''' </summary>
    Public Shared Function SaveInRangeDateTimes(h5w As H5Assist.H5Writer,
                                                folder As String, res As RASResults, dateTimes As List(Of DateTime),
                                                ByRef inRangeDTs As List(Of Tuple(Of Integer, DateTime)),
                                                timeFormat As String,
                                                prog As Global.Utility.Progress.ProgressReporter) As Boolean
        ' A missing or empty list, or one holding only default and MaxValue dates, is rejected
        ' unless it is exactly the pair IsConstant accepts.
        If dateTimes Is Nothing OrElse dateTimes.Count = 0 OrElse dateTimes.All(Function(dt) dt = Nothing OrElse dt = Date.MaxValue) Then
            If Not IsConstant(dateTimes) Then
                prog.ReportError("Error processing layer - could not parse timestamps.")
                Return False
            End If
        End If

        inRangeDTs = New List(Of Tuple(Of Integer, DateTime))
        Dim startTime = res.PlanAttributes.StartTime
        Dim endTime = res.PlanAttributes.EndTime


        ' Sorting by time keeps each band's original index as the value. SortedList.Add throws on
        ' a duplicate time, so repeated timestamps end the method with an exception.
        Dim dtToIndex As New SortedList(Of DateTime, Integer)
        For i = 0 To dateTimes.Count - 1
            Dim dt = dateTimes(i)
            dtToIndex.Add(dt, i)
        Next

        inRangeDTs = New List(Of Tuple(Of Integer, DateTime))
        For i = 0 To dtToIndex.Count - 1
            Dim dt = dtToIndex.Keys(i)
            Dim x = dtToIndex.Values(i)
            ' The first time at or after the start opens the range, provided it is not past the
            ' end; once open, later times are taken up to the first one past the end, which is
            ' kept and stops the loop. Example: times 0, 6, 12, 18, 24 hours with a plan from 8 to
            ' 20 give 6, 12, 18, 24, so the saved times bracket the plan on both sides.
            If dt >= startTime AndAlso (dt <= endTime OrElse inRangeDTs.Count > 0) Then
                ' The time just before the first in-range one is prepended, so the start of the
                ' plan is covered.
                If inRangeDTs.Count = 0 AndAlso i > 0 Then
                    inRangeDTs.Add(Tuple.Create(dtToIndex.Values(i - 1), dtToIndex.Keys(i - 1)))
                End If
                inRangeDTs.Add(Tuple.Create(x, dt))
                If dt > endTime Then
                    Exit For
                End If
            End If
        Next

        ' Empty when the range never opened; e.g. times 0 and 24 against a plan from 8 to 20 give
        ' nothing, because 24 is already past the end when it is reached.
        If inRangeDTs.Count = 0 Then
            ' dtToIndex.First and Last are key-value pairs, so the message shows each time with
            ' its band index.
            prog.ReportError("Plan time range is " & startTime.ToString & " to " & endTime.ToString & " but data ranges from " & dtToIndex.First.ToString & " to " & dtToIndex.Last.ToString & " (Data does not overlap)")
            Return False
        End If

        Dim path2timestamps = folder & "/Timestamp"
        Dim strings = inRangeDTs.Select(Function(tup) tup.Item2.ToString(timeFormat)).ToArray
        h5w.WriteArray(path2timestamps, strings)
        Return True
    End Function


    ''' <summary>
    ''' Attaches units, data type, the projection as WKT when one is given, and the raster's
    ''' description to the HDF5 object objectName.
    ''' </summary>
    Public Shared Sub SaveMetadata(h5w As H5Assist.H5Writer, objectName As String, units As String, dataTypeName As String, raster As RasterM, proj As Projection, prog As Global.Utility.Progress.ProgressReporter)
        h5w.WriteAttribute(objectName, "Units", units)
        h5w.WriteAttribute(objectName, "Data Type", dataTypeName)
        If proj IsNot Nothing Then h5w.WriteAttribute(objectName, "Projection", proj.GetWKT)

        HDF5Storage.SaveAttribute(h5w, objectName, raster, "Raster")
    End Sub


    ''' <summary>
    ''' Reads the whole band (profileIndex is zero-based, so GDAL band profileIndex + 1) into v,
    ''' reusing v when its length already matches, and replaces the band's no-data value with the
    ''' layer's NoData. Always returns True.
    ''' </summary>
    Public Function ReadRaster(gdr As GDALAssist.GDALRaster, profileIndex As Integer, ByRef v() As Single) As Boolean
        Dim values() As Single = Nothing
        gdr.ReadBand(Of Single)(profileIndex + 1, values)
        Dim nd As Single = CSng(gdr.GetNoData(profileIndex))
        If (v Is Nothing OrElse v.Length <> values.Length) Then
            ReDim v(values.Length - 1)
        End If

        For i = 0 To values.Length - 1
            If (values(i) = nd) Then
                v(i) = Me.NoData
            Else
                v(i) = values(i)
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Resolves and caches the GDAL open string on first use; the reads in this class open the
    ''' raster through it.
    ''' </summary>
    Public Overridable Function GetGDRName() As String
        If String.IsNullOrEmpty(_fullyQualifiedPath) Then
            Me._fullyQualifiedPath = Me.TryGetGDRName(Me.SourceFilename, _subDataset)
        End If
        Return _fullyQualifiedPath
    End Function

    ''' <summary>
    ''' Asks GDAL for one parsed time per band; derived layers can supply times another way.
    ''' </summary>
    Public Overridable Function TryGetDatetimes() As List(Of Date)
        Using gdr As New GDALAssist.GDALRaster(Me.GetGDRName)
            Return gdr.TryParseDatetimesPerBand.ToList
        End Using
    End Function
    ''' <summary>
    ''' Reads NETCDF_DIM_time_VALUES, a brace-enclosed comma list, as whole minutes after the Unix
    ''' epoch; e.g. {0,90} gives the epoch and one and a half hours later. Entries that do not parse
    ''' as Long are skipped, so the result can be shorter than the band count, and missing metadata
    ''' gives an empty list.
    ''' </summary>
    Public Function GetDatetimesNETCDF() As List(Of Date)
        Dim datetimes As New List(Of Date)
        Using gdr As New GDALAssist.GDALRaster(Me.GetGDRName)
            Dim s As String = gdr.GetMetadataItem("NETCDF_DIM_time_VALUES", "")
            If String.IsNullOrEmpty(s) Then Return datetimes
            s = s.Replace("{", "")
            s = s.Replace("}", "")
            Dim ss = s.Split(",".ToCharArray)
            If ss.IsNullOrEmpty Then Return datetimes
            Dim zeroTime As New Date(1970, 1, 1, 0, 0, 0)
            For i = 0 To ss.Count - 1
                Dim l As Long
                If Long.TryParse(ss(i), l) Then
                    datetimes.Add(zeroTime.AddMinutes(l))
                End If
            Next
        End Using
        Return datetimes
    End Function
    Protected Overrides Sub XMLLoadMetadata(xmlLayer As XmlElement)
        MyBase.XMLLoadMetadata(xmlLayer)
        Dim xmlMeta As XmlNode = xmlLayer.SelectSingleNode("Metadata")
        If xmlMeta IsNot Nothing Then
            ' A Metadata element without BandIndex loads as -1, the null profile.
            Me._currentBandIndex = RasMapperLib.Utilities.XML.IntegerAttribute(xmlMeta, "BandIndex", -1)
            Me._subDataset = RasMapperLib.Utilities.XML.StringAttribute(xmlMeta, "SubDataset", "")
        End If
    End Sub

    Protected Overrides Sub XMLSaveMetadata(doc As XmlDocument, xmlLayer As XmlElement)
        MyBase.XMLSaveMetadata(doc, xmlLayer)
        Dim xmlMeta As XmlElement = doc.CreateElement("Metadata")
        xmlLayer.AppendChild(xmlMeta)
        ' Band index and subdataset go into a Metadata child so XMLLoadMetadata can restore them.
        xmlMeta.SetAttribute("BandIndex", Me._currentBandIndex.ToString)
        xmlMeta.SetAttribute("SubDataset", _subDataset)
    End Sub

    Public Sub TrySetProfile(profile As String) Implements IAnimatingLayer.TrySetProfile
        Me.EnsureMetadataLoaded()
        ' IndexOf gives -1 for an unknown name, as does a missing file, so both leave the layer on
        ' the null profile. Matching is exact and case-sensitive, and the first of duplicate names
        ' wins.
        Me._currentBandIndex = If(Me._loadedBands Is Nothing, -1, Me._loadedBands.IndexOf(profile))
    End Sub
    Public Sub SetToMaxProfile() Implements IAnimatingLayer.SetToMaxProfile
        ' Both max and min select the null profile index -1; IsMaxProfile and IsMinProfile are not
        ' changed.
        _currentBandIndex = -1
    End Sub

    Public Sub SetToMinProfile() Implements IAnimatingLayer.SetToMinProfile
        _currentBandIndex = -1
    End Sub
    ''' <summary>
    ''' Looks through the raster for a band with a VRT Source point to this dataset. 
    ''' For all such bands, checks if the Datetime tag is set and Attempts to parse
    ''' a datetime and assign it to each field
    ''' </summary>
    Public Sub TryInitializeKnownTagsToVRTData()


        ' Only an existing .vrt file is processed; an error inside stops the update part way, with
        ' nothing reported.
        If Me.SourceFileExists AndAlso SourceFilename.RoughlyEndsWith(".vrt") Then
            Try

                Dim srcs = GDALRaster.GetVRTSources(SourceFilename)
                Dim sourceDatetimes As New Dictionary(Of String, DateTime())

                For Each src In srcs
                    ' The VRT itself is skipped when listed among its sources. A source that
                    ' cannot be opened is stored as Nothing so its bands are passed over below.
                    If Not src.RoughlyEquals(SourceFilename) Then
                        Try
                            Using gdRaster As New GDALRaster(src)
                                sourceDatetimes(src) = gdRaster.TryParseDatetimesPerBand
                            End Using
                        Catch ex As Exception
                            sourceDatetimes(src) = Nothing
                        End Try
                    End If
                Next
                Using gdRaster As New GDALRaster(SourceFilename)
                    For bandNum = 1 To gdRaster.GetBandCount
                        Dim vrtSrc As String = ""
                        Dim bandSrc As Integer
                        ' Gives the source file and the source band number that this VRT band
                        ' draws from, or leaves vrtSrc empty.
                        gdRaster.TryIdentifyVRTFileForBand(bandNum, vrtSrc, bandSrc)
                        ' bandSrc is 1-based, hence the - 1 below. A source missing from sourceDatetimes
                        ' makes the lookup throw, and the outer Catch ends the loop.
                        If (Not String.IsNullOrEmpty(vrtSrc)) AndAlso bandSrc > 0 AndAlso sourceDatetimes(vrtSrc) IsNot Nothing Then
                            ' Copies the source band's time onto the VRT band as Timestamp
                            ' metadata, formatted without milliseconds.
                            gdRaster.SetMetadataItem(bandNum, "Timestamp", sourceDatetimes(vrtSrc)(bandSrc - 1).ToString("ddMMMyyyy HH:mm:ss"), "")
                        End If
                    Next
                End Using

            Catch ex As Exception

            End Try
        End If

    End Sub

    ''' <example> This sub can turn the following into a datetime for ouput
    ''' <code>GRIB_VALID_TIME=1278662400 sec UTC</code>
    ''' </example>
    Private Function TryParseGRIBTimestamps(kvps As Dictionary(Of String, String), ByRef dt As DateTime) As Boolean
        ' Reads GRIB_VALID_TIME, strips the trailing sec UTC, and counts the number as seconds
        ' after the Unix epoch in UTC; e.g. 60 sec UTC gives one minute past the epoch. Any other
        ' form returns False and leaves dt unchanged.
        Dim str As String = ""
        If kvps.TryGetValue("GRIB_VALID_TIME", str) Then
            If str.RoughlyEndsWith("sec UTC") Then
                Dim l As Long
                If Long.TryParse(str.Substring(0, str.Length - "sec UTC".Length).Trim(), l) Then
                    dt = New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc).AddSeconds(l)
                    Return True
                End If
            End If
        End If
        Return False
    End Function


End Class
