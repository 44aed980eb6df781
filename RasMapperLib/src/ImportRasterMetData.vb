' Loads a set of raster files (or one named subdataset inside each), lists every band in a grid
' with its timestamp and forecast issue time, and lets the user choose bands, data type and units
' before writing the chosen bands as one time series into an HDF5 dataset. On load, the files are
' opened into a GdalRasterCollection. Files that do not match the first (key) raster are dropped,
' and duplicate timestamps are unchecked. On OK, the checked rows are validated, combined into a
' temporary multiband VRT, and written through H5RasterWriter or an override action; the dataset
' is then rechunked for vertical reading. The collection must stay open until the VRT is built,
' and it is disposed afterwards or when the form closes.
Imports System.IO
Imports Geospatial.GDALAssist
Imports Geospatial.IO
Imports Geospatial.Rasters
Imports H5Assist
Imports Utilities = RasMapperLib.Utilities
Imports Geospatial
Imports Utility.Extensions
Imports Utility.Units
Imports Utility.Progress
Imports Utility.Files


Public Class ImportRasterMetData
    Public Const UnitsAttributeName As String = "Units"
    Public Const DataTypeAttributeName As String = "Data Type"
    ''' <summary>
    ''' Hidden column whose cell holds the row's BandIdentifier, read back when the selection is
    ''' built.
    ''' </summary>
    Private _objCol As DataGridViewTextBoxColumn
    Private _filenameCol As DataGridViewTextBoxColumn
    Private _bandCol As DataGridViewTextBoxColumn
    Private _useCol As DataGridViewCheckBoxColumn
    Private _timeCol As DataGridViewTextBoxColumn
    Private _forecastTimeCol As DataGridViewTextBoxColumn
    ''' <summary>
    ''' Open rasters keyed by connection string; it stays Nothing if there are no input files.
    ''' </summary>
    Private _gdrc As GdalRasterCollection
    Private _inputFilenames As New List(Of String)
    Private ReadOnly _inputSubDs As String
    Private _keyConnectionString As String
    Private _projection As Projection
    ''' <summary>
    ''' Expected to be filled by GDALRaster.FindMatchingFiles with the connection strings that match
    ''' the key raster.
    ''' </summary>
    Private _filteredConnectionStrings As List(Of String)
    ''' <summary>
    ''' Maps a data type name to its allowed units; the keys populate cbDataType, and the unit names
    ''' populate cbUnits.
    ''' </summary>
    Private ReadOnly _allUnits As Dictionary(Of String, List(Of BaseUnitType))
    Private ReadOnly _hw As H5Writer
    Private ReadOnly _h5Dataset As String

    ''' <summary>
    ''' When set, this replaces the default write of the raster data and its Units and Data Type
    ''' attributes; OK still writes the projection and the vertical rechunking itself.
    ''' </summary>
    Private _overrideSave As Action(Of ITimeSeriesRaster(Of Single), String, BaseUnitType, ProgressReporter)
    Public Sub OverrideSaveMethod(ByVal action As Action(Of ITimeSeriesRaster(Of Single), String, BaseUnitType, ProgressReporter))
        _overrideSave = action
    End Sub

#Region "Initialization"
    ''' <summary>
    ''' Only stores arguments here; no file is opened until the Load event.
    ''' </summary>
    Public Sub New(filenames As IList(Of String), inputSubDs As String, hw As H5Writer, h5Dataset As String, unitDictionary As Dictionary(Of String, List(Of BaseUnitType)))

        ' This call is required by the designer.
        InitializeComponent()

        _inputFilenames = filenames.ToList
        ' Add any initialization after the InitializeComponent() call.
        _inputSubDs = inputSubDs

        _hw = hw
        _h5Dataset = h5Dataset
        _allUnits = unitDictionary

    End Sub
    Private Sub ImportRasterMetData_Load(sender As System.Object, e As EventArgs) Handles MyBase.Load
        dgv.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgv.AllowUserToDeleteRows = False
        dgv.AllowUserToAddRows = False
        dgv.AllowUserToOrderColumns = False
        dgv.RowHeadersWidth = 15

        _objCol = New DataGridViewTextBoxColumn
        _objCol.Visible = False
        dgv.Columns.Add(_objCol)

        _filenameCol = New DataGridViewTextBoxColumn
        _filenameCol.HeaderText = "Filename"
        _filenameCol.ReadOnly = True
        dgv.Columns.Add(_filenameCol)

        _bandCol = New DataGridViewTextBoxColumn
        _bandCol.HeaderText = "Band Index"
        _bandCol.ReadOnly = True
        dgv.Columns.Add(_bandCol)

        _useCol = New DataGridViewCheckBoxColumn
        _useCol.HeaderText = "Use Band"
        _useCol.ReadOnly = False
        dgv.Columns.Add(_useCol)

        _timeCol = New DataGridViewTextBoxColumn
        _timeCol.HeaderText = "Timestamp"
        _timeCol.ReadOnly = False
        dgv.Columns.Add(_timeCol)

        _forecastTimeCol = New DataGridViewTextBoxColumn
        _forecastTimeCol.HeaderText = "Forecast Time"
        _forecastTimeCol.ReadOnly = True
        dgv.Columns.Add(_forecastTimeCol)

        ' With no input files, the grid keeps its columns but has no rows, and _gdrc is never
        ' opened.
        If _inputFilenames.Count = 0 Then Exit Sub
        ' On a 32-bit process only the first 50 files are kept.
        If Not Environment.Is64BitProcess AndAlso _inputFilenames.Count > 50 Then
            ' 32-bit constraint means we have to avoid memory-mapped reading of too many files
            _inputFilenames = _inputFilenames.Take(50).ToList
            MessageBox.Show("Debugging note: This is a 32-bit process. The number of filtered files was constrained to " & 50.ToString & " to work within memory constraints.")
        End If

        ' Map each input filename to the connection string used to open it
        Dim mapping = New Global.Utility.DataStructures.Map(Of String, String)
        Dim newInputFilenames = New List(Of String)()
        Dim inputDriver = ""
        ' Builds GDAL subdataset connection strings using the driver of the first file for all
        ' files. For example, driver NETCDF, file a.nc and subdataset precip give
        ' NETCDF:"a.nc":precip.
        If Not String.IsNullOrEmpty(_inputSubDs) Then
            Dim f1 = _inputFilenames.First
            Try

                Using dataset As New GDALAssist.GDALRaster(f1)
                    inputDriver = dataset.DriverShortName.ToUpper
                End Using
                For i = 0 To _inputFilenames.Count - 1
                    Dim s As String = inputDriver & ":" & _inputFilenames(i).InDoubleQuotes & ":" & _inputSubDs
                    newInputFilenames.Add(s)
                    mapping.Add(_inputFilenames(i), s)
                Next i
            Catch ex As Exception
                ' If the first file cannot be opened, the connection list stays empty, so the
                ' collection opens nothing and the load ends at the Rasters.Count check.
                MessageBox.Show("Could not read the driver of " & f1 & "." & Environment.NewLine & ex.Message)
            End Try
        Else
            For i = 0 To _inputFilenames.Count - 1
                newInputFilenames.Add(_inputFilenames(i))
                mapping.Add(_inputFilenames(i), _inputFilenames(i))
            Next i
        End If

        ' Compute to open the file collection in memory
        SimpleComputeWindow.Compute(
        Sub(prog As ProgressReporter)
            ' Opening runs inside the compute window so progress can be reported; _gdrc is
            ' assigned here and is read by everything below.
            _gdrc = GdalRasterCollection.Open(newInputFilenames, prog)
        End Sub,
        "Loading Raster Files...", SharedData.RasMapper, False)


        If _gdrc.Rasters.Count = 0 Then
            Exit Sub
        End If

#Region "Format Data Grid View and Load Gridded Data"
        ' Take the connection string of the first raster as the key file for the subsequent filtering process.
        Dim firstKvp = _gdrc.Rasters.First
        Dim firstRaster = firstKvp.Value
        ' The first opened raster becomes the key: its projection, units and size/type are the
        ' reference for all the others.
        _keyConnectionString = _gdrc.Rasters.First.Key
        _projection = firstRaster.GetProjection
        InitializeUnitCBs(firstRaster)


        ' Filenames that didn't match get removed
        GDALRaster.FindMatchingFiles(_keyConnectionString, newInputFilenames, _filteredConnectionStrings, _gdrc, Nothing)
        ' The count is compared with the (possibly truncated) input list. Any connection string
        ' not kept by the match is removed from the collection so it never reaches the grid.
        If _inputFilenames.Count - _filteredConnectionStrings.Count <> 0 Then
            Dim filteredStrings = _filteredConnectionStrings.ToHashSet
            Dim mismatches = New List(Of String)
            For Each rejectString In newInputFilenames
                ' Filter out those that fall outside of the connection string records set
                If Not filteredStrings.Contains(rejectString) Then mismatches.Add(rejectString) Else Continue For
            Next rejectString
            MessageBox.Show(mismatches.Count.ToString & " file(s) were discarded from the filtered list." & Environment.NewLine & "They didn't match the size or data-type of " & Path.GetFileName(_keyConnectionString) & " (the key-file).")
            _gdrc.RemoveRange(mismatches)
        End If

#End Region

#Region "Load To Data Grid View"
        Dim grSummaries = GdalRasterSummary.ParseCollection(_gdrc)
        ' Backward converts a connection string into the original filename, so rows show and
        ' identify plain files even when a subdataset was opened.
        Dim keyFilename = mapping.Backward(_keyConnectionString)
        'load all info into table
        Dim rowsByTimestamp As New Dictionary(Of Date, List(Of Tuple(Of Integer, Date)))
        For Each summaryObj In grSummaries
            Dim connString = summaryObj.ConnectionString
            Dim fn = mapping.Backward(connString)

            ' Paths are shown relative to the key file.
            Dim relative = Utilities.Path.MakeRelative(fn, keyFilename)
            Dim numBands = summaryObj.BandCount
            For n = 1 To numBands
                ' Bands are numbered from 1 in the grid and in BandIdentifier, but the summary
                ' arrays are zero-based.
                Dim ts = summaryObj.BandTimestamps(n - 1)
                Dim tsStr As String
                ' A missing timestamp (default Date) is shown as an empty cell, which BuildList
                ' will later reject unless the user types a time.
                If ts = Nothing Then
                    tsStr = ""
                Else
                    tsStr = ts.ToString("yyyy-MM-dd HH:mm:ss")
                End If

                Dim fit = summaryObj.ForecastIssueTimes(n - 1)
                Dim fitStr As String
                If fit = Nothing Then
                    fitStr = ""
                Else
                    fitStr = fit.ToString("yyyy-MM-dd HH:mm:ss")
                End If

                Dim datasetId As DatasetIdentifier
                ' The driver and subdataset are stored in the identifier only when both are known.
                If String.IsNullOrEmpty(inputDriver) OrElse String.IsNullOrEmpty(_inputSubDs) Then
                    datasetId = New DatasetIdentifier(fn)
                Else
                    datasetId = New DatasetIdentifier(fn, inputDriver, _inputSubDs)
                End If
                Dim bid As New BandIdentifier(datasetId, n)
                ' Cell values must follow the column add order: object, filename, band, use,
                ' timestamp, forecast time.
                Dim rowIdx = dgv.Rows.Add(bid, relative, n, True, tsStr, fitStr)
                ' Rows are grouped by timestamp, including the default Date. As a result, bands
                ' with no timestamp fall into one shared group.
                If rowsByTimestamp.ContainsKey(ts) Then
                    rowsByTimestamp(ts).Add(New Tuple(Of Integer, Date)(rowIdx, fit))
                Else
                    Dim lst = New List(Of Tuple(Of Integer, Date))
                    lst.Add(New Tuple(Of Integer, Date)(rowIdx, fit))
                    rowsByTimestamp(ts) = lst
                End If

            Next
        Next

        Dim cnt = 0
        ' For each timestamp with several rows, every row except the one with the latest forecast
        ' issue time is unchecked. For example, three 12:00 rows issued at 06:00, 00:00 and 03:00
        ' sort to 00:00, 03:00, 06:00, and only the 06:00 row stays checked.
        For Each kvp In rowsByTimestamp
            If kvp.Value.Count > 1 Then
                'More than one forecast (1 or more at time 0)
                'remove all but last forecast

                For Each tup In (From tup1 In kvp.Value Order By tup1.Item2).Take(kvp.Value.Count - 1)
                    dgv.Rows(tup.Item1).Cells(_useCol.Index).Value = False
                    cnt += 1
                Next
            End If
        Next

        If cnt > 0 Then
            MessageBox.Show(cnt.ToString & " entries were de-selected because they had duplicate timestamps. Where possible, the entries with the most recent forecast time were selected.")
        End If
#End Region
    End Sub


    ''' <summary>
    ''' Fills the data type list, then picks the first data type and unit whose Matches accepts the
    ''' units string from the raster metadata. Setting cbDataType first fires its
    ''' SelectedIndexChanged handler, which fills cbUnits, so the unit can then be selected.
    ''' </summary>
    Private Sub InitializeUnitCBs(gdr As GDALRaster)

        If _allUnits.Count = 0 Then
            Return
        End If

        For Each kvp In _allUnits
            cbDataType.Items.Add(kvp.Key)
        Next

        Dim units = gdr.TryParseUnits()
        If Not String.IsNullOrEmpty(units) Then
            lblUnits.Text = "(File Metadata: " & units.InDoubleQuotes & ")"
            'If units are recognized, select appropriate data type/units
            For Each kvp In _allUnits
                Dim dataType = kvp.Key
                For Each baseType In kvp.Value
                    If baseType.Matches(units) Then
                        cbDataType.SelectedItem = dataType
                        cbUnits.SelectedItem = baseType.Name
                        Return
                    End If

                Next baseType
            Next kvp
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the unit list for the chosen data type and selects its first unit; a cleared
    ''' selection leaves cbUnits empty.
    ''' </summary>
    Private Sub cbDataType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbDataType.SelectedIndexChanged
        cbUnits.Items.Clear()
        If cbDataType.SelectedIndex = -1 Then
            Exit Sub
        End If


        Dim type = CType(cbDataType.SelectedItem, String)
        Dim typeUnits = _allUnits(type)

        For Each uTp In typeUnits
            cbUnits.Items.Add(uTp.Name)
        Next
        If cbUnits.Items.Count > 0 Then
            cbUnits.SelectedIndex = 0
        End If

    End Sub
#End Region

#Region "Get And Check Result"
    ''' <summary>
    ''' Collects the checked rows whose timestamp text parses in the exact grid format. Rows that
    ''' fail to parse go into parseRejects instead. The result is sorted by time so that equal times
    ''' end up adjacent for the duplicate check.
    ''' </summary>
    Private Function BuildList(ByRef parseRejects As List(Of String)) As List(Of Tuple(Of BandIdentifier, Date))
        Dim retns As New List(Of Tuple(Of BandIdentifier, Date))
        parseRejects = New List(Of String)
        For i = 0 To dgv.Rows.Count - 1
            Dim row = dgv.Rows(i)
            Dim useVal = CType(row.Cells(_useCol.Index).Value, Boolean)
            If Not useVal Then Continue For

            Dim band = CType(row.Cells(_objCol.Index).Value, BandIdentifier)

            Dim timeStr = CStr(row.Cells(_timeCol.Index).Value)
            Dim tme As Date
            If DateTime.TryParseExact(timeStr, "yyyy-MM-dd HH:mm:ss",
                                      Nothing, Globalization.DateTimeStyles.None, tme) Then
                retns.Add(New Tuple(Of BandIdentifier, Date)(band, tme))
            Else
                parseRejects.Add(timeStr)
            End If


        Next i

        Return retns.OrderBy(Function(tup) tup.Item2).ToList
    End Function

    Private Sub btnCheck_Click(sender As Object, e As EventArgs) Handles btnCheck.Click
        Dim retns As List(Of Tuple(Of BandIdentifier, Date)) = Nothing
        CheckWithPopups(retns, True)
    End Sub

    ''' <summary>
    ''' Checks run in a fixed order, and the first failure shows a message and returns False:
    ''' duplicate times, unparsable times, empty selection, missing data type, missing units, then a
    ''' bad first duration. A missing projection only warns. retns is left holding the sorted
    ''' selection.
    ''' </summary>
    Private Function CheckWithPopups(ByRef retns As List(Of Tuple(Of BandIdentifier, Date)), popupIfAllGood As Boolean) As Boolean
        Dim parseRejects As List(Of String) = Nothing
        retns = BuildList(parseRejects)
        If retns.Count > 0 Then
            Dim duplicateTimes As New List(Of Tuple(Of BandIdentifier, Date))
            ' Compares each time with the one before it in the sorted list. For a run a, a, a, the
            ' second and third entries are listed, so the count is the number of extra rows.
            Dim currTime = retns(0).Item2
            For i As Integer = 1 To retns.Count - 1
                Dim time = retns(i).Item2
                If time = currTime Then
                    duplicateTimes.Add(retns(i))
                End If
                currTime = time
            Next
            If duplicateTimes.Count > 0 Then
                Dim strs = duplicateTimes.Take(5).Select(
                    Function(tup) "{" & tup.Item1.Dataset.Filename.ToString & "," & tup.Item1.BandIndex.ToString & "," & tup.Item2.ToString)
                Dim cntn = String.Join(Environment.NewLine, strs)
                If duplicateTimes.Count > 5 Then
                    cntn &= "..."
                End If
                MessageBox.Show(duplicateTimes.Count.ToString & " rows have duplicate time information. Please deselect bands with identical times." & Environment.NewLine &
                        cntn)
                Return False
            End If
        End If

        If parseRejects.Count > 0 Then
            Dim rejects = String.Join(", ", parseRejects.Take(5))
            If parseRejects.Count > 5 Then
                rejects &= "..."
            End If
            MessageBox.Show("The following bands were rejected for improper DateTime format (Expected format 'YYYY-MM-DD hh:mm:ss' e.g. 2020-10-05 17:31:09)" & Environment.NewLine & rejects)
            Return False
        End If

        If retns.Count = 0 Then
            MessageBox.Show("No bands were selected.")
            Return False
        End If

        Dim dtype = cbDataType.SelectedItem?.ToString()
        Dim utype = cbUnits.SelectedItem?.ToString()
        If String.IsNullOrEmpty(dtype) Then
            MessageBox.Show("No valid data type has been selected.")
            Return False
        End If

        If String.IsNullOrEmpty(utype) Then
            MessageBox.Show("No valid units have been selected.")
            Return False
        End If

        Dim firstDur As Single
        ' A blank duration reads as 0 and passes; a negative number fails.
        If Not TryReadFirstDuration(firstDur) OrElse firstDur < 0 Then
            MessageBox.Show("Incorrect first timestep duration (expecting a positive number, or you can leave it blank)")
            Return False
        End If

        If _projection Is Nothing Then
            MessageBox.Show("Warning: Projection could not be identified, will default to RAS project projection.")
        End If

        If popupIfAllGood Then
            MessageBox.Show("Looks good! " & retns.Count.ToString & " bands selected across " & retns.Select(Function(tup) tup.Item1.Dataset.Filename).Distinct.Count.ToString &
                " unique files.")
        End If

        Return True

    End Function

    ''' <summary>
    ''' Blank text gives 0 hours and True. Otherwise the text is parsed with the current culture,
    ''' and False means it could not be parsed.
    ''' </summary>
    Private Function TryReadFirstDuration(ByRef hrs As Single) As Boolean

        Dim s = tbFirstDuration.Text
        If String.IsNullOrEmpty(s) Then
            hrs = 0.0
            Return True
        End If

        If Single.TryParse(s, hrs) Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Releases the raster collection if the form closes before OK has already disposed it.
    ''' </summary>
    Private Sub ImportRasterMetData_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        _gdrc?.Dispose()
    End Sub

    ''' <summary>
    ''' Set to True only after the import has finished, so callers can tell OK from Cancel or a
    ''' failed attempt.
    ''' </summary>
    Public Success As Boolean = False
    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Dim retns = New List(Of Tuple(Of BandIdentifier, Date))
        If Not CheckWithPopups(retns, False) Then Exit Sub

        ' Unique temporary VRT path, deleted after the import.
        Dim tmpF = System.IO.Path.GetTempPath & System.Guid.NewGuid.ToString & ".vrt"
        Dim msgs As String = ""
        ' Progress values are ignored; error and critical messages are collected so they can be
        ' shown if the VRT is not created.
        Dim apr = New ActionProgressReporter(Sub(pr As Integer)
                                             End Sub,
                                             Sub(m, t) If (t = MessageType.Error OrElse t = MessageType.CriticalError) Then msgs &= m & Environment.NewLine)

        ' The VRT bands follow the sorted order of retns, so band i lines up with dateList(i)
        ' below.
        GDALRaster.BuildMultibandVRT(retns, tmpF, Nothing, _gdrc, apr)

        If Not Paths.FileExistsLong(tmpF) Then
            MessageBox.Show("Error creating VRT." & Environment.NewLine & msgs)
            Exit Sub
        End If

        ' Once the VRT exists, the source collection is disposed and cleared; the import reads
        ' only the VRT from here on.
        _gdrc.Dispose()
        _gdrc = Nothing

        Dim dataType = cbDataType.SelectedItem.ToString
        Dim units = cbUnits.SelectedItem.ToString
        ' Takes the first unit of the chosen data type that matches the selected unit name; First
        ' throws if none matches.
        Dim baseUnit = _allUnits(dataType).First(Function(baseType) baseType.Matches(units))
        Dim dateList = retns.Select(Function(tup) tup.Item2).ToList
        Dim firstDur As Single = 0.0
        TryReadFirstDuration(firstDur)


        SimpleComputeWindow.Compute(
         Sub(prog)
             Using gdr As New GDALRaster(tmpF)
                 Dim braster As New GdalBandedRaster(Of Single)(gdr)
                 Dim tsR = braster.AsTimeSeriesRaster(dateList)
                 ' A positive first duration adds a leading band filled with NoData at the first
                 ' time minus that many hours. For example, a first time of 06:00 with duration 3
                 ' adds a band at 03:00.
                 If firstDur > 0.0 Then
                     Dim dt = dateList.First.AddHours(-1 * firstDur)
                     Dim nd = tsR.NoDataValue.GetValueOrDefault
                     ' Single-band resampler over the same valid extent that returns the NoData
                     ' value for every cell.
                     Dim sfbR As New FunctionalBandedResampler(Of Single)(1, tsR.ValidExtent, tsR.NoDataValue, Function(pf, pt) nd)
                     Dim nd2 = sfbR.AsBandedRaster(braster.RasterDefinition)
                     Dim tsR2 = nd2.AsTimeSeriesRaster({dt})
                     ' The NoData band is listed first, so it comes before the imported bands in
                     ' the merged series.
                     tsR = New MergedTimeSeriesRasterizer(Of Single)(New List(Of ITimeSeriesRaster(Of Single)) From {tsR2, tsR})
                 End If

                 prog.ReportMessage("Importing to " & Path.GetFileName(_hw.Filename) & "...")

                 If _overrideSave Is Nothing Then
                     ' The default path writes the series with -9999 as NoData and tags the
                     ' dataset with the chosen units and data type names.
                     H5RasterWriter.WriteTimeSeriesRaster(_hw, tsR, _h5Dataset, -9999, prog)
                     _hw.WriteAttribute(Of String)(_h5Dataset, UnitsAttributeName, units)
                     _hw.WriteAttribute(Of String)(_h5Dataset, DataTypeAttributeName, dataType)
                 Else
                     _overrideSave.Invoke(tsR, dataType, baseUnit, prog)
                 End If

                 ' The projection attribute is written after either save path, and only when the
                 ' key raster reported one.
                 If _projection IsNot Nothing Then
                     _hw.WriteAttribute(Of String)(_h5Dataset, "Projection", _projection.GetWKT)
                 End If

                 prog.ReportMessage("Writing vertically chunked dataset...")
                 ' Rechunking comes after all data and attributes are written, so it works on the
                 ' finished dataset.
                 H5RasterWriter.OptimizeForVerticalReading(_hw, _h5Dataset, prog)
             End Using
         End Sub,
         "Importing " & retns.Count.ToString & " Rasters...", SharedData.RasMapper, False)


        Call FileHelpers.TryDelete(tmpF, 1000)
        Success = True
        Close()
    End Sub
    Private Shared Sub WriteTimeSeriesAndOptimize(hw As H5Writer, h5Dataset As String, tsR As ITimeSeriesRaster(Of Single), times As IList(Of Date), prog As ProgressReporter)
        H5RasterWriter.WriteTimeSeriesRaster(hw, tsR, h5Dataset, -9999, prog)
        prog.ReportMessage("Writing vertically chunked dataset...")
        H5RasterWriter.OptimizeForVerticalReading(hw, h5Dataset, prog)
    End Sub
    ''' <summary>
    ''' Closes without setting Success.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Close()
    End Sub

#End Region

End Class
