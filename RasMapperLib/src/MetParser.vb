' Turns meteorology inputs stored in an HDF5 file into in-memory objects: point time series,
' paired-data curves, gridded raster series and whole meteorology layers. Each public entry point
' reads a "Source" or "Mode" attribute and hands off to a private loader for a compound table, a
' DSS record or constant attributes. The two point batch functions build dictionaries of open
' DssReaders and their catalogs, keyed by DSS filename. The DSS loaders fill and reuse these
' dictionaries, and the readers are disposed once the loop ends. Problems are reported through a
' ProgressReporter, and the loader returns Nothing instead of throwing, so callers must check
' results for Nothing.
Imports Geospatial.GDALAssist
Imports Geospatial.RasterExtensions
Imports H5Assist
Imports System.IO
Imports System.Runtime.CompilerServices
Imports Hec.Dss
Imports Utility.Date
Imports Utility.Extensions
Imports Utility.Files
Imports Utility.Math
Imports Utility.Units
Imports Utility.Progress

Public Class MetParser
#Region "Constants"
    ''' <summary>
    ''' These two attribute names are where the table and processed loaders look for a dataset's
    ''' data type and units. Both are public constants, so other code can read the same keys.
    ''' </summary>
    Public Const DataTypeAttribute As String = "Time Series Data Type"
    Public Const DataUnitsAttribute As String = "Time Series Data Units"
    ''' <summary>We need one, why not make it part E.</summary>
    Private Const DefaultDSSLevel As DssReader.LevelID = DssReader.LevelID.LevelE
#End Region
#Region "Parsing"
    ''' <summary>
    ''' Finds all Point Time Series lines in the met file, parses them to the requested type.
    ''' </summary>
    ''' <param name="hr">An open HDF5 reader.</param>
    ''' <param name="datasets">The list of datasets to load.</param>
    ''' <param name="prog">A progress reporting interface.</param>
    Public Shared Function TryParsePointTimeSeries(hr As H5Reader, datasets As List(Of String), Optional prog As ProgressReporter = Nothing) As List(Of MetTimeSeries)
        ' Replacing a missing reporter with ProgressReporter.None lets every later ReportError
        ' call run without a null check.
        If prog Is Nothing Then prog = ProgressReporter.None
        Dim results As New List(Of MetTimeSeries)
        'Cache DSS Readers
        Dim dssReaders As New Dictionary(Of String, DssReader)
        ' Both dictionaries are keyed by DSS filename and are filled together by the DSS loader. A
        ' file shared by many datasets is then opened and catalogued only once per call. The
        ' loader's cache-hit path assumes a reader key always has a matching catalog key.
        Dim dssCats As New Dictionary(Of String, DssPathCollection) 'Do we want DssPathCollection or list of DssPath?
        For i As Integer = 0 To datasets.Count - 1
            Try
                Dim ds As String = datasets(i)
                ' A missing dataset still adds a Nothing entry so that later results keep their
                ' index.
                If Not hr.ExistsAsDataset(ds) Then
                    results.Add(Nothing)
                    Continue For
                End If
                '-------------
                ' Check source
                '-------------
                Dim sourceName As String = hr.TryReadStringAttributeScalar(ds, "Source", "")
                ' An absent "Source" attribute comes back as the empty default, so this branch
                ' covers both a missing and a blank source.
                If String.IsNullOrEmpty(sourceName) Then
                    prog.ReportError($"No valid source found for {ds}")
                    results.Add(Nothing)
                    Continue For
                ElseIf sourceName = "Table" Then
                    results.Add(PointLoadTimeSeriesFromTable(hr, ds, prog))
                ElseIf sourceName = "DSS" Then
                    results.Add(PointLoadTimeSeriesFromDss(hr, ds, dssReaders, dssCats, prog))
                ElseIf sourceName = "Constant" Then
                    ' A missing value falls back to -9999, and NaN is forced to the same number,
                    ' so the series never holds NaN.
                    Dim constVal As Single = hr.TryReadSingleAttributeScalar(ds, "Constant Value", -9999)
                    If Single.IsNaN(constVal) Then constVal = -9999 'Save some trouble later
                    Dim constUnits As String = "per-aver" 'So we don't convert it later
                    ' The "Constant Units" attribute is passed in the second argument position of
                    ' ConstantValue, and the fixed "per-aver" string fills the units position.
                    Dim constType As String = hr.TryReadStringAttributeScalar(ds, "Constant Units", "")
                    results.Add(MetTimeSeries.ConstantValue(constVal, constType, constUnits))
                Else
                    prog.ReportError($"Unknown Data Source: {sourceName.InDoubleQuotes}")
                    results.Add(Nothing)
                    Continue For
                End If
            Catch ex As Exception 'Parsing the 1 point met time series doesn't make or break the whole run, so just move on
                prog.ReportError(ex.Message)
                results.Add(Nothing)
            End Try
        Next
        'I think we want to close the DSS readers at this point, and clear things out.
        For Each kvp As KeyValuePair(Of String, DssReader) In dssReaders
            ' This disposes each cached reader exactly once, after every dataset has been read.
            ' Disposing inside the loop would break the reuse of readers across datasets.
            kvp.Value?.Dispose()
        Next
        'Return
        Return results
    End Function
    ''' <summary>
    ''' Finds all Point Paired Dat lines in the met file, parses them to the requested type.
    ''' </summary>
    ''' <param name="hr">An open HDF5 reader.</param>
    ''' <param name="datasets">The list of datasets to load.</param>
    ''' <param name="prog">A progress reporting interface.</param>
    Public Shared Function TryParsePointPairedData(hr As H5Reader, datasets As List(Of String), Optional prog As ProgressReporter = Nothing) As List(Of MetPairedData)
        If prog Is Nothing Then prog = ProgressReporter.None
        Dim results As New List(Of MetPairedData)
        'Cache DSS Readers
        Dim dssReaders As New Dictionary(Of String, DssReader)
        ' Like the time-series batch, these caches live only for this call and are shared with
        ' PointLoadPairedDataFromDss.
        Dim dssCats As New Dictionary(Of String, DssPathCollection) 'Do we want DssPathCollection or list of DssPath?
        For i As Integer = 0 To datasets.Count - 1
            Try
                Dim ds As String = datasets(i)
                If Not hr.ExistsAsDataset(ds) Then
                    results.Add(Nothing)
                    Continue For
                End If
                '-------------
                ' Check source
                '-------------
                Dim sourceName As String = hr.TryReadStringAttributeScalar(ds, "Source", "")
                If String.IsNullOrEmpty(sourceName) Then
                    prog.ReportError($"No valid source found for {ds}")
                    results.Add(Nothing)
                    Continue For
                ElseIf sourceName = "Table" Then
                    results.Add(PointLoadPairedDataFromTable(hr, ds, prog))
                ElseIf sourceName = "DSS" Then
                    results.Add(PointLoadPairedDataFromDss(hr, ds, dssReaders, dssCats, prog))
                ElseIf sourceName = "Constant" Then
                    ' Constant is a known source, but it is reported as invalid for paired data
                    ' and yields Nothing like an unknown one.
                    prog.ReportError("Error, Data Source 'Constant' invalid for Paired Data.")
                    results.Add(Nothing)
                    Continue For
                Else
                    prog.ReportError($"Unknown Data Source: {sourceName.InDoubleQuotes}")
                    results.Add(Nothing)
                    Continue For
                End If
            Catch ex As Exception 'Parsing the 1 point met Paired Data doesn't make or break the whole run, so just move on
                prog.ReportError(ex.Message)
                results.Add(Nothing)
            End Try
        Next
        'I think we want to close the DSS readers at this point, and clear things out.
        For Each kvp As KeyValuePair(Of String, DssReader) In dssReaders
            kvp.Value?.Dispose()
        Next
        'Return
        Return results
    End Function
    ''' <summary>
    ''' Reads the whole compound table, requires the Date, Simulation Time and Value columns plus
    ''' the units and type attributes, and then builds the series according to "Time Series Mode".
    ''' Only one of the two time columns is used for any given mode, but all three must exist.
    ''' </summary>
    Private Shared Function PointLoadTimeSeriesFromTable(hr As H5Reader, ds As String, prog As ProgressReporter) As MetTimeSeries
        Dim ct As CompoundDataset = hr.ReadCompoundDataset(ds) 'If this time becomes too big, we can create a new function to read just the columns of interest.
        Dim loc As String = $" from {ds.InDoubleQuotes}"
        Dim dateVals() As String = ct.GetColumn(Of String)("Date")
        Dim simtimeVals() As Double = ct.GetColumn(Of Double)("Simulation Time")
        Dim floatVals() As Single = ct.GetColumn(Of Single)("Value")
        ' A column that GetColumn cannot supply comes back as Nothing. That is treated here as a
        ' malformed table.
        If dateVals Is Nothing OrElse simtimeVals Is Nothing OrElse floatVals Is Nothing Then
            prog.ReportError($"Invalid columns in {ds.InDoubleQuotes}")
            Return Nothing
        End If
        ' All columns of a compound dataset share one row count, so this count also bounds the
        ' indexing of dateVals and simtimeVals below.
        Dim numValues As Integer = floatVals.Count
        If numValues = 0 Then
            prog.ReportError($"No values provided for {ds.InDoubleQuotes}")
            Return Nothing
        End If
        Dim units As String = hr.TryReadStringAttributeScalar(ds, DataUnitsAttribute, "")
        Dim dataType As String = hr.TryReadStringAttributeScalar(ds, DataTypeAttribute, "")
        ' Units are checked before data type, so a table missing both reports only the units
        ' problem.
        If String.IsNullOrEmpty(units) Then
            prog.ReportError("No unit tag found" & loc)
            Return Nothing
        ElseIf String.IsNullOrEmpty(dataType) Then
            prog.ReportError("No data-type tag found" & loc)
            Return Nothing
        End If
        Dim mode As String = hr.TryReadStringAttributeScalar(ds, "Time Series Mode", "")
        If mode = "Regular Interval" Then
            'Parse attributes for time interval and increment    "Time Series Time Interval" "Time Series Time Increment"
            'use this to create RTS irregular dataset
            Dim intStr As String = hr.TryReadStringAttributeScalar(ds, "Time Series Time Interval", "")
            ' The interval string must parse to a time unit, and the integer increment then scales
            ' it. The TimeSpan from ToTimespan is the fixed spacing between consecutive values.
            Dim rtsunits As Global.Utility.Units.Time = Global.Utility.Units.Time.TryParse(intStr)
            If rtsunits Is Nothing Then
                prog.ReportError($"Could not parse RTS units: {intStr.InDoubleQuotes}" & loc)
                Return Nothing
            End If
            Dim inc As Integer
            If Not hr.TryReadAttributeScalar(ds, "Time Series Time Increment", inc) Then
                prog.ReportError("Error finding RTS increment " & loc)
                Return Nothing
            End If
            Dim ts As TimeSpan = rtsunits.ToTimespan(inc)
            'Does it use fixed start? If so get that CDateTime from the attributes.  If not, use the other function.
            Dim useFixed As Boolean
            ' The fixed-start flag is required even though the non-fixed case is the usual one. A
            ' missing flag aborts instead of defaulting.
            If Not hr.TryReadAttributeScalar(ds, "Time Series Use Fixed Start", useFixed) Then
                prog.ReportError("Missing required attribute 'Time Series Use Fixed Start'")
                Return Nothing
            End If
            If Not useFixed Then 'This is the default situation in both the .Met and .HDF file.
                ' Without a fixed start, FromRTS gets only values, spacing, units and type, and no
                ' anchor date.
                Return MetTimeSeries.FromRTS(floatVals, ts, units, dataType)
            Else
                Dim fixedStartAttr As String = hr.TryReadStringAttributeScalar(ds, "Time Series Fixed Start", "")
                Dim sDt As DateTime
                ' The fixed start uses the HEC date-time text form. An empty or missing attribute
                ' fails this parse and aborts.
                If Not Hec.Dss.Time.TryConvertFromHecDateTime(fixedStartAttr, sDt) Then
                    prog.ReportError($"Error parsing time {fixedStartAttr.InDoubleQuotes}" & loc)
                    Return Nothing
                End If
                Return MetTimeSeries.FromRTS(floatVals, sDt, ts, units, dataType)
            End If
            'Probably keep using RTS even though CDateTime is slow, because it handles more stuff.
            'Next, see if this reader uses an Irregular Interval Dataset.
        ElseIf mode = "Irregular Fixed" Then
            ' Each Date string is parsed in order, and the first one that fails rejects the whole
            ' series instead of skipping that row.
            Dim dateTimes(numValues - 1) As DateTime
            For v As Integer = 0 To numValues - 1
                Dim dt As DateTime
                If Hec.Dss.Time.TryConvertFromHecDateTime(dateVals(v), dt) Then
                    dateTimes(v) = dt
                Else
                    prog.ReportError($"Illegal date string: {dateVals(v).InDoubleQuotes}" & loc)
                    Return Nothing
                End If
            Next
            Return New MetTimeSeries(floatVals, dateTimes, units, dataType)
        ElseIf mode = "Irregular Floating" Then
            'Need to grab simulation time delta units
            Dim timeUnit As String = hr.TryReadStringAttributeScalar(ds, "Simulation Time Units", "")
            ' The "Simulation Time Units" attribute decides whether the offsets can be used as
            ' they are or must be rescaled to days.
            Dim units2 As Global.Utility.Units.Time = Global.Utility.Units.Time.TryParse(timeUnit)
            If units2 Is Nothing Then
                prog.ReportError($"Could not parse simulation time units: {timeUnit.InDoubleQuotes}" & loc)
                Return Nothing
            ElseIf units2.Equals(Global.Utility.Units.Time.Days) Then
                ' Offsets already in days are passed straight through without copying or NaN
                ' checking.
                Return New MetTimeSeries(floatVals, simtimeVals, units, dataType)
            Else
                ' fac is the number of days in one source unit, so each offset is multiplied by
                ' it. For example, if fac were 1/24, an offset of 36 would become 1.5 days.
                Dim fac As Double = units2.ConvertTo(Global.Utility.Units.Time.Days, 1) 'Units2 we found on the attribute above.
                Dim newSimtimeVals(numValues - 1) As Double
                For j As Integer = 0 To numValues - 1
                    Dim tv As Double = simtimeVals(j)
                    ' A NaN offset aborts the whole series instead of being dropped, which keeps
                    ' values and times the same length.
                    If Double.IsNaN(tv) Then
                        prog.ReportError($"Illegal date offset NaN {loc}")
                        Return Nothing
                    End If
                    newSimtimeVals(j) = tv * fac
                Next
                Return New MetTimeSeries(floatVals, newSimtimeVals, units, dataType)
            End If
        End If
        ' Reached for any mode string that is not one of the three handled names, including an
        ' empty one, since each handled branch returns before this point.
        prog.ReportError($"Error parsing table mode {mode.InDoubleQuotes} from {ds.InDoubleQuotes}")
        Return Nothing
    End Function
    ''' <summary>
    ''' Builds a two-column curve from a compound table. The column names come from the "Column
    ''' Names" attribute instead of fixed names, so the first named column becomes x and the second
    ''' becomes y.
    ''' </summary>
    Private Shared Function PointLoadPairedDataFromTable(hr As H5Reader, ds As String, prog As ProgressReporter) As MetPairedData
        Dim ct As CompoundDataset = hr.ReadCompoundDataset(ds) 'If this time becomes too big, we can create a new function to read just the columns of interest.
        Dim loc As String = $" from {ds.InDoubleQuotes}"
        ' Both name and type attributes are required before any column is read, and their absence
        ' is reported by name.
        If Not hr.ExistsAsAttribute(ds, "Column Names") Then
            prog.ReportError("Error, missing required attribute 'Column Names'")
            Return Nothing
        End If
        If Not hr.ExistsAsAttribute(ds, "Column Data Types") Then
            prog.ReportError("Error, missing required attribute 'Column Data Types'")
            Return Nothing
        End If
        Dim colNames() As String = Nothing
        Dim colTypes() As String = Nothing
        Dim colUnits() As String = Nothing
        hr.ReadAttribute(ds, "Column Names", colNames)
        hr.ReadAttribute(ds, "Column Data Types", colTypes)
        'READ IN THE UNITS!
        If hr.ExistsAsAttribute(ds, "Column Data Units") Then 'Its ok to not have it just for now.
            hr.ReadAttribute(ds, "Column Data Units", colUnits) 'For checking below
        Else
            ' Without a units attribute, this allocates an array of Nothing entries. The unit
            ' lookups for index 0 and 1 below then succeed and give Nothing units instead of
            ' failing.
            colUnits = New String(colNames.Count) {}
        End If
        ' Any other count is rejected, including a single column or more than two.
        If colNames.Count <> 2 Then
            prog.ReportError("Error: Only 2 columns allowed for the PairedData object.")
            Return Nothing
        End If
        'Read additional attributes
        Dim column1() As Single = ct.GetColumn(Of Single)(colNames(0))
        ' GetColumn returns Nothing when a named column is absent or cannot be read as Single, and
        ' either case aborts the load.
        Dim column2() As Single = ct.GetColumn(Of Single)(colNames(1))
        If column1 Is Nothing OrElse column2 Is Nothing Then
            prog.ReportError($"Invalid columns in {ds.InDoubleQuotes}")
            Return Nothing
        End If
        'Grab Units
        Dim xUnits As String = ""
        Dim yUnits As String = ""
        ' "Is Nothing = False" is the same test as IsNot Nothing, so index access only happens
        ' when the array exists.
        If colUnits Is Nothing = False Then
            xUnits = colUnits(0)
            yUnits = colUnits(1)
        End If
        Dim xType As String = ""
        Dim yType As String = ""
        If colTypes Is Nothing = False Then
            xType = colTypes(0)
            yType = colTypes(1)
        End If
        Return New MetPairedData(column1, column2, xUnits, xType, yUnits, yType)
    End Function
    ''' <summary>
    ''' Reads one DSS time series named by the dataset's filename and pathname attributes. It reuses
    ''' or adds to the caller's reader and catalog caches, joins multi-record condensed paths, and
    ''' trims leading and trailing -9999 values.
    ''' </summary>
    Private Shared Function PointLoadTimeSeriesFromDss(hr As H5Reader, ds As String, ByRef dssReaders As Dictionary(Of String, DssReader), ByRef dssCats As Dictionary(Of String, DssPathCollection), prog As ProgressReporter) As MetTimeSeries
        Dim filenameDSS As String = hr.TryReadStringAttributeScalar(ds, "DSS Filename", "")
        Dim pathDSS As String = hr.TryReadStringAttributeScalar(ds, "DSS Pathname", "")
        ' Both attributes must be non-empty, and the filename is checked on disk before any reader
        ' is opened, so a bad path never gets cached.
        If String.IsNullOrEmpty(filenameDSS) OrElse String.IsNullOrEmpty(pathDSS) Then
            prog.ReportError($"Invalid attributes on {ds.InDoubleQuotes}, Filename/Path not found.")
            Return Nothing
        ElseIf Not FileExistsLong(filenameDSS) Then
            prog.ReportError($"{filenameDSS.InDoubleQuotes} does not exist on the file system.")
            Return Nothing
        End If
        'Open new DSS reader.
        Dim dss As DssReader = Nothing
        Dim paths As DssPathCollection = Nothing
        ' On a cache hit the catalog is taken from dssCats under the same key. This relies on both
        ' dictionaries having been filled together in the Else branch.
        If dssReaders.TryGetValue(filenameDSS, dss) Then
            paths = dssCats(filenameDSS)
        Else
            ' The new reader is stored before its catalog is read, so a later dataset naming the
            ' same file reuses it.
            dss = New DssReader(filenameDSS, DssReader.MethodID.MethodA, DefaultDSSLevel)
            dssReaders(filenameDSS) = dss
            paths = dss.GetCatalog
            dssCats(filenameDSS) = paths
        End If
        'Test if path exist
        Dim p As New DssPath(pathDSS)
        ' An existence check against the open file comes before the catalog search, so a missing
        ' pathname is reported plainly.
        If Not dss.PathExists(p, Date.MinValue, Date.MinValue) Then
            prog.ReportError($"{pathDSS.InDoubleQuotes} does not exist in {filenameDSS.InDoubleQuotes}")
            Return Nothing
        End If
        'Use the catalog to find the path.
        Dim metpath As DssPathCondensed = Nothing
        ' The comparison uses the pathname without its date part, and every catalog entry is
        ' checked. If several match, the last one wins. A match that is not a DssPathCondensed
        ' leaves metpath as Nothing.
        For Each cp As DssPath In paths
            If cp.PathWithoutDate.RoughlyEquals(p.PathWithoutDate) Then
                metpath = TryCast(cp, DssPathCondensed)
            End If
        Next
        Dim vals() As Single = Nothing
        Dim times() As Date = Nothing
        Dim units As String = ""
        Dim dataType As String = ""
        If metpath Is Nothing Then 'If we have imported this through RasUnsteady this shouldn't happen because it already saves the data in the HDF5.
            ' With no condensed entry, the pathname is read directly as a single record and its
            ' doubles are narrowed to Single.
            Dim ts As TimeSeries = dss.GetTimeSeries(p, Date.MinValue, Date.MinValue)
            vals = Array.ConvertAll(ts.Values, Function(x) CSng(x))
            times = ts.Times
            dataType = ts.DataType
            units = ts.Units
        Else
            Dim vLst As New List(Of Single)
            Dim tLst As New List(Of Date)
            ' Each record that makes up the condensed path is appended in the order returned, with
            ' values and times kept in step. Units and type come from the last record read.
            For Each mp As DssPath In metpath.GetComprisingDSSPaths
                Dim tsTmp As TimeSeries = dss.GetTimeSeries(mp, Date.MinValue, Date.MinValue)
                vLst.AddRange(tsTmp.Values.Select(Function(v) CSng(v))) 'if we don't need resampling we should keep this as doubles.
                tLst.AddRange(tsTmp.Times)
                dataType = tsTmp.DataType
                units = tsTmp.Units
            Next
            vals = vLst.ToArray
            times = tLst.ToArray
        End If
        'Cleanup
        ReplaceValue(vals, -901.0F, -9999.0F) 'Check this.
        'Replace vals and times with no-data-trimmed version.
        Dim startTrim, numTrim As Integer
        ' startTrim and numTrim describe the span to keep. A numTrim of zero or less means no
        ' value other than -9999 was found.
        vals.TrimIndexOf(Function(v) v <> -9999.0F, startTrim, numTrim)

        If numTrim <= 0 Then
            prog.ReportError($"No valid values found in {filenameDSS.InDoubleQuotes}: {pathDSS.InDoubleQuotes}")
            Return Nothing
        End If
        ' Copying is skipped when the span covers the whole array. Otherwise values and times are
        ' cut with the same GetRange, which keeps them aligned. For example, startTrim 2 and
        ' numTrim 3 on six values keeps indices 2 to 4.
        If startTrim > 0 OrElse numTrim < vals.Count Then
            vals = vals.ToList.GetRange(startTrim, numTrim).ToArray
            times = times.ToList.GetRange(startTrim, numTrim).ToArray
        End If
        Return New MetTimeSeries(vals, times, units, dataType)
    End Function
    ''' <summary>
    ''' Reads a DSS paired-data record using the same caching as the time-series loader. It then
    ''' decides which DSS axis becomes x by checking the dataset's column types against the DSS
    ''' units.
    ''' </summary>
    Private Shared Function PointLoadPairedDataFromDss(hr As H5Reader, ds As String, ByRef dssReaders As Dictionary(Of String, DssReader), ByRef dssCats As Dictionary(Of String, DssPathCollection), prog As ProgressReporter) As MetPairedData
        Dim filenameDSS As String = hr.TryReadStringAttributeScalar(ds, "DSS Filename", "")
        Dim pathDSS As String = hr.TryReadStringAttributeScalar(ds, "DSS Pathname", "")
        If String.IsNullOrEmpty(filenameDSS) OrElse String.IsNullOrEmpty(pathDSS) Then
            prog.ReportError($"Invalid attributes on {ds.InDoubleQuotes}, Filename/Path not found.")
            Return Nothing
        ElseIf Not FileExistsLong(filenameDSS) Then
            prog.ReportError($"{filenameDSS.InDoubleQuotes} does not exist on the file system.")
            Return Nothing
        End If
        'Open new DSS reader.
        Dim dss As DssReader = Nothing
        Dim paths As DssPathCollection = Nothing
        If dssReaders.TryGetValue(filenameDSS, dss) Then
            paths = dssCats(filenameDSS)
        Else
            dss = New DssReader(filenameDSS, DssReader.MethodID.MethodA, DefaultDSSLevel)
            dssReaders(filenameDSS) = dss
            paths = dss.GetCatalog
            dssCats(filenameDSS) = paths
        End If
        'Test if path exist
        Dim p As New DssPath(pathDSS)
        If Not dss.PathExists(p, Date.MinValue, Date.MinValue) Then
            prog.ReportError($"{pathDSS.InDoubleQuotes} does not exist in {filenameDSS.InDoubleQuotes}")
            Return Nothing
        End If
        'Read it.
        Dim paired As PairedData = dss.GetPairedData(pathDSS)
        If paired Is Nothing Then
            prog.ReportError($"No Paired Data found for {pathDSS}")
            Return Nothing
        End If
        Dim ordinates() As Single = paired.Ordinates.Select(Function(d) CSng(d)).ToArray
        ' Only the first curve of the record is used. If there are no curves, or Values is
        ' Nothing, the null-conditional chain gives Nothing and the next check reports it.
        Dim values() As Single = paired.Values?.FirstOrDefault?.Select(Function(d) CSng(d)).ToArray
        If values Is Nothing Then
            prog.ReportError($"No Paired Data found for {pathDSS}")
            Return Nothing
        End If
        'Replace no-data for trimming
        ReplaceValue(ordinates, -901.0F, -9999.0F) 'Check this.
        ReplaceValue(values, -901.0F, -9999.0F) 'Check this.
        'Read column names and types
        If Not hr.ExistsAsAttribute(ds, "Column Names") Then
            prog.ReportError("Error, missing required attribute 'Column Names'")
            Return Nothing
        End If
        If Not hr.ExistsAsAttribute(ds, "Column Data Types") Then
            prog.ReportError("Error, missing required attribute 'Column Data Types'")
            Return Nothing
        End If
        Dim colNames() As String = Nothing
        Dim colTypes() As String = Nothing
        hr.ReadAttribute(ds, "Column Names", colNames)
        hr.ReadAttribute(ds, "Column Data Types", colTypes)
        'Ensure the units/types are in the right order.
        Dim ut1 As BaseUnitType = BaseUnitType.TryParseUnitType(colTypes(0), paired.UnitsIndependent)
        Dim ut2 As BaseUnitType = BaseUnitType.TryParseUnitType(colTypes(1), paired.UnitsDependent)
        If ut1 Is Nothing OrElse ut2 Is Nothing Then
            ' Otherwise the pairing is tried swapped. Success here means the HDF5 columns list the
            ' dependent axis first, so the values become x and the ordinates become y.
            Dim ut3 As BaseUnitType = BaseUnitType.TryParseUnitType(colTypes(0), paired.UnitsDependent)
            Dim ut4 As BaseUnitType = BaseUnitType.TryParseUnitType(colTypes(1), paired.UnitsIndependent)
            If ut3 Is Nothing Then
                ' Only the swapped results decide the error here, and the message names both DSS
                ' unit strings that were tried.
                prog.ReportError($"{pathDSS}: Could not parse a value of type {colTypes(0).InSingleQuotes} {colNames(0).InParentheses} from {paired.UnitsDependent.InSingleQuotes} or {paired.UnitsIndependent.InSingleQuotes}")
                Return Nothing
            ElseIf ut4 Is Nothing Then
                prog.ReportError($"{pathDSS}: Could not parse a value of type {colTypes(1).InSingleQuotes} {colNames(1).InParentheses} from {paired.UnitsDependent.InSingleQuotes} or {paired.UnitsIndependent.InSingleQuotes}")
                Return Nothing
            Else
                Return New MetPairedData(values, ordinates, paired.UnitsDependent, paired.TypeDependent, paired.UnitsIndependent, paired.TypeIndependent)
            End If
        Else
            Return New MetPairedData(ordinates, values, paired.UnitsIndependent, paired.TypeIndependent, paired.UnitsDependent, paired.TypeDependent)
        End If
    End Function
#End Region
#Region "Processed Time Series - temp"
    ''' <summary>
    ''' Loads an already processed table, always treating it as irregular series dated by the Date
    ''' column. Unlike the table loader it keeps both the parsed dates and the raw simulation times.
    ''' errorIfMissingMetadata only controls whether empty units abort the load, and data type is
    ''' never required.
    ''' </summary>
    Public Shared Function LoadProcessedTimeSeriesData(hr As H5Reader, ds As String, Optional errorIfMissingMetadata As Boolean = True, Optional prog As ProgressReporter = Nothing) As MetTimeSeries
        If prog Is Nothing Then prog = ProgressReporter.None
        Dim ct As CompoundDataset = hr.ReadCompoundDataset(ds)
        Dim loc As String = $" from {ds.InDoubleQuotes}"
        Dim dateVals() As String = ct.GetColumn(Of String)("Date")
        Dim simtimeVals() As Double = ct.GetColumn(Of Double)("Simulation Time")
        Dim floatVals() As Single = ct.GetColumn(Of Single)("Value")
        '---------------
        ' Basic Checking
        '---------------
        If dateVals Is Nothing OrElse simtimeVals Is Nothing OrElse floatVals Is Nothing Then
            prog.ReportError($"Invalid columns{loc}")
            Return Nothing
        End If
        Dim numValues As Integer = floatVals.Count
        If numValues = 0 Then
            prog.ReportError($"No values provided for {ds.InDoubleQuotes}")
            Return Nothing
        End If
        Dim units As String = hr.TryReadStringAttributeScalar(ds, DataUnitsAttribute, "")
        Dim dataType As String = hr.TryReadStringAttributeScalar(ds, DataTypeAttribute, "")
        If String.IsNullOrEmpty(units) AndAlso errorIfMissingMetadata Then
            prog.ReportError("No unit tag found" & loc)
            Return Nothing
        End If
        Dim dateTimes(numValues - 1) As DateTime
        For v As Integer = 0 To numValues - 1
            Dim dt As DateTime
            ' Each Date string must parse in HEC format, and one bad row rejects the whole series.
            If Hec.Dss.Time.TryConvertFromHecDateTime(dateVals(v), dt) Then
                dateTimes(v) = dt
            Else
                prog.ReportError($"Illegal date string: {dateVals(v).InDoubleQuotes}" & loc)
                Return Nothing
            End If
        Next
        Return New MetTimeSeries(floatVals, dateTimes, simtimeVals, units, dataType)

    End Function
#End Region
#Region "Processed Paired Data - temp"
    ''' <summary>
    ''' Loads processed paired data by reading the table through the same path as point paired data.
    ''' Column names, types and the two-column rule apply unchanged.
    ''' </summary>
    Public Shared Function LoadProcessedPairedData(hr As H5Reader, ds As String, Optional errorIfMissingMetadata As Boolean = True, Optional prog As ProgressReporter = Nothing) As MetPairedData
        If prog Is Nothing Then prog = ProgressReporter.None
        'For now
        Return PointLoadPairedDataFromTable(hr, ds, prog)
    End Function
#End Region
#Region "Parsing Gridded Met Time Series"
    ''' <summary>
    '''  Creates a MetRasterTimeSeries from the gridded source named on the folder.
    ''' </summary>
    ''' <param name="h5r">An open HDF5 reader that should be currently stepped into the folder of interest.</param>
    ''' <param name="folder">The folder that we want to load.</param>
    ''' <param name="prog">A progress reporter</param>
    Public Shared Function TryParseRasterTimeSeries(h5r As H5Reader, folder As String, Optional prog As ProgressReporter = Nothing) As MetRasterTimeSeries
        If prog Is Nothing Then prog = ProgressReporter.None
        '---------------
        ' Check features
        '---------------
        Dim sourceAttr As String = h5r.TryReadStringAttributeScalar(folder, "Source", "")
        Dim source As MeteorologyGriddedSource = ParseMeteorologyGriddedSource(sourceAttr)
        If source = MeteorologyGriddedSource.Unknown Then
            prog.ReportError("Gridded Source attribute missing, or could not be parsed: " & sourceAttr.InDoubleQuotes)
            Return Nothing
        ElseIf source = MeteorologyGriddedSource.DSS Then
            Return RasterLoadFromDss(h5r, folder, prog)
        ElseIf source = MeteorologyGriddedSource.SingleRaster Then
            Return RasterLoadFromSingleFile(h5r, folder, prog)
        ElseIf source = MeteorologyGriddedSource.MultipleRaster Then
            Return RasterLoadFromMultipleFiles(h5r, folder, prog)
        Else
            ' Reached only by a parsed source value that is not one of the three handled cases.
            prog.ReportError("Gridded source type " & sourceAttr.InDoubleQuotes & " not supported yet.")
            Return Nothing
        End If
    End Function

    Private Shared Function RasterLoadFromDss(h5r As H5Reader, folder As String, prog As ProgressReporter) As MetRasterTimeSeries
        Dim dssFile As String = h5r.TryReadStringAttributeScalar(folder, "DSS Filename", "")
        ' A relative DSS filename is resolved against SharedData.RasMapFilename before the
        ' existence check.
        dssFile = Utilities.Path.MakeAbsolute(dssFile, SharedData.RasMapFilename)
        If Not FileExistsLong(dssFile) Then
            prog.ReportError("DSS filename " & dssFile.InDoubleQuotes & " not found.")
            Return Nothing
        End If
        Dim dssPath As String = h5r.TryReadStringAttributeScalar(folder, "DSS Pathname", "")
        ' The pathname is checked only after the file is confirmed to exist, so a missing file is
        ' reported first.
        If String.IsNullOrEmpty(dssPath) Then
            prog.ReportError("DSS pathname attribute is missing for " & dssFile.InDoubleQuotes)
            Return Nothing
        End If
        Try
            Throw New NotImplementedException
        Catch ex As Exception
            prog.ReportError("Could not parse Precipitation dataset: " & ex.Message)
            Return Nothing
        End Try
    End Function
    Private Shared Function RasterLoadFromSingleFile(h5r As H5Reader, folder As String, prog As ProgressReporter) As MetRasterTimeSeries
        Dim singleFn As String = ""
        Dim singleDs As String = ""
        ' The GDAL filename attribute is required, while the sub-dataset name is optional and its
        ' absence is only reported as information.
        If Not h5r.TryReadAttributeScalar(folder, "GDAL Filename", singleFn) Then
            prog.ReportError($"{folder.InDoubleQuotes}: Layer with 'Single Raster' mode requires the attribute {"GDAL Filename".InDoubleQuotes}, which is missing.")
            Return Nothing
        End If
        If Not h5r.TryReadAttributeScalar(folder, "GDAL Datasetname", singleDs) Then
            prog.ReportMessage(($"{folder.InDoubleQuotes} has no sub-dataset selected (OK)"), MessageType.Information)
        End If
        Throw New NotImplementedException
    End Function
    Private Shared Function RasterLoadFromMultipleFiles(h5r As H5Reader, folder As String, prog As ProgressReporter) As MetRasterTimeSeries
        ' The folder path is resolved against SharedData.RasMapFilename after the blank check, so
        ' an empty attribute is rejected before any path work.
        Dim multiFldr As String = h5r.TryReadStringAttributeScalar(folder, "GDAL Folder", "")
        If String.IsNullOrEmpty(multiFldr) Then
            prog.ReportError($"{folder}: Layer with 'Multi Raster' mode requires a valid folder.")
            Return Nothing
        End If
        multiFldr = Utilities.Path.MakeAbsolute(multiFldr, SharedData.RasMapFilename)
        If Not Directory.Exists(multiFldr) Then
            prog.ReportError($"{folder}: {multiFldr.InDoubleQuotes} does not exist.")
            Return Nothing
        End If
        Dim filter As String = h5r.TryReadStringAttributeScalar(folder, "GDAL Filter", "")
        ' With no filter, the "*" pattern selects every file in the folder.
        If String.IsNullOrEmpty(filter) Then
            prog.ReportMessage($"{folder}: Layer with 'Multi Raster' mode does not have a file filter, we will use every file in the directory.", MessageType.Information)
            filter = "*"
        End If
        Dim multiDs As String = h5r.TryReadStringAttributeScalar(folder, "GDAL Datasetname", "")
        If String.IsNullOrEmpty(multiDs) Then
            prog.ReportMessage(($"{folder.InDoubleQuotes} has no sub-dataset selected (OK)"), MessageType.Information)
        End If
        ' GetFiles does not search subfolders with this overload, so only files directly in the
        ' folder are considered.
        Dim allFiles() As String = Directory.GetFiles(multiFldr, filter)
        If allFiles.IsNullOrEmpty Then
            prog.ReportError($"No files found with the given folder/filter: {multiFldr.InDoubleQuotes}, {filter.InDoubleQuotes}")
            Return Nothing
        End If
        ' The last segment of the HDF5 group path names the VRT. For example, a file
        ' "Plan.p01.hdf" with folder "Met/Precipitation" gives "Plan.p01.Precipitation.vrt" beside
        ' the HDF5 file.
        Dim folderEnd As String = folder.Split({"/"c, "\"c}, StringSplitOptions.RemoveEmptyEntries).Last
        Dim vrtFn As String = Path.ChangeExtension(h5r.Filename, $"{folderEnd}.vrt")
        Dim createIt As Boolean = True
        ' An existing VRT is reused as is and not rebuilt, even if the matching raster files have
        ' changed.
        If FileExistsLong(vrtFn) Then
            createIt = False
        End If

        If createIt Then
            Dim filesDT As List(Of String) = Nothing
            ' The first file found is passed as the reference that FindMatchingFiles matches the
            ' others against, and the matched list fills filesDT.
            GDALRaster.FindMatchingFiles(allFiles(0), allFiles, filesDT, Nothing, prog)
            If FileExistsLong(vrtFn) Then
                File.Delete(vrtFn)
            End If
            GDALRaster.BuildMultibandVRT(filesDT, vrtFn)
        End If
        Return Nothing
    End Function
#End Region
#Region "HDF5 Helpers"
    ''' <summary>
    ''' Returns True when nothing needs loading or a layer was built, and False when the folder is
    ''' present but unusable. lyr is set only in the Constant and Point branches. A True result from
    ''' a missing or disabled folder leaves lyr untouched.
    ''' </summary>
    Public Shared Function TryParseGenericMetLayer(h5r As H5Reader, res As RASResults, ec As RASEventConditions, metTypeName As String, ByRef lyr As IMeteorologyLayer, prog As ProgressReporter) As Boolean
        '-------
        ' Checks
        '-------
        Dim metFolder As String = RASEventConditions.GetMetFolderName(metTypeName)
        ' A met type whose group is absent is not an error, which lets callers probe every type.
        If Not h5r.ExistsAsGroup(metFolder) Then
            Return True 'Met Type not in this file, okay
        End If
        'Disabled?
        Dim enabled As Boolean = True
        ' Enabled may be stored as a boolean scalar or as text. A text value matching "False" also
        ' disables the layer, and any other or missing value leaves it enabled.
        If h5r.TryReadAttributeScalar(metFolder, "Enabled", enabled) Then
            If Not enabled Then Return True
        ElseIf h5r.TryReadStringAttributeScalar(metFolder, "Enabled", "").RoughlyEquals("False") Then
            Return True
        End If
        '----
        ' Ok
        '----
        'Determine the source (DSS, Table, etc)
        Dim modeStr As String = h5r.TryReadStringAttributeScalar(metFolder, "Mode", "")
        Dim ratio As Single = h5r.TryReadSingleAttributeScalar(metFolder, "Ratio", Single.NaN)
        ' A missing or NaN ratio falls back to 1, which is the neutral multiplier assigned to the
        ' layer.
        If Single.IsNaN(ratio) Then ratio = 1.0F
        '-------------------------
        ' Is it a Constant Value?
        '-------------------------
        Dim mode As MeteorologyMode = ParseMeteorologyMode(modeStr)
        If mode = MeteorologyMode.Constant Then
            'Get the units and value.
            Dim units As String = h5r.TryReadStringAttributeScalar(metFolder, "Constant Units", "")
            Dim value As Single = h5r.TryReadSingleAttributeScalar(metFolder, "Constant Value", Single.NaN)
            ' Both the units and the value must be present, even though only the value is passed
            ' to ConstantMetLayer.
            If String.IsNullOrEmpty(units) Then
                prog.ReportMessage($"No Units provided for {metFolder}", MessageType.Information)
                Return False
            ElseIf Single.IsNaN(value) Then
                prog.ReportMessage($"No Value provided for {metFolder}", MessageType.Information)
                Return False
            End If
            lyr = New ConstantMetLayer(metTypeName, value)
            lyr.Ratio = ratio
            Return True
            '-------------------
            ' Is it a Table/DSS?
            '-------------------
        ElseIf mode = MeteorologyMode.Point Then
            Dim pm As PointMetTimeSeriesLayer = Nothing
            ' The station list from the event conditions and the ratio are passed on, and the
            ' success flag from PointMetTimeSeriesLayer.TryParse is returned unchanged.
            Dim res2 As Boolean = PointMetTimeSeriesLayer.TryParse(h5r, res, ec.MetStations, metTypeName, ratio, pm, prog)
            lyr = pm
            Return res2
            '-----------------
            ' Is it a gridded?
            '-----------------
        Else
            ' Gridded, Unknown and any other mode all end here with False, and lyr is not
            ' assigned.
            Return False
        End If
    End Function

    ''' <summary>
    ''' Attempt to read the Met Mode
    ''' </summary>
    Public Shared Function ParseMeteorologyMode(modeStr As String) As MeteorologyMode
        ' Each name is tested with RoughlyEquals in turn, and the first match decides the result.
        ' Anything else, including an empty string, becomes Unknown.
        If modeStr.RoughlyEquals("Point") Then Return MeteorologyMode.Point
        If modeStr.RoughlyEquals("Gridded") Then Return MeteorologyMode.Gridded
        If modeStr.RoughlyEquals("Constant") Then Return MeteorologyMode.Constant
        Return MeteorologyMode.Unknown
    End Function
    ''' <summary>
    ''' Attempts to read a string to determine the MeteorologyGriddedSource in the Cell_H5 file.
    ''' </summary>
    ''' <param name="sourceStr">The input name string.</param>
    ''' <returns>The corresponding RasMapperLib-object or MeteorologyGriddedSource.Unknown if it can't be parsed.</returns>
    Public Shared Function ParseMeteorologyGriddedSource(sourceStr As String) As MeteorologyGriddedSource
        ' The source strings are the exact display names stored in the HDF5 attribute, and any
        ' text that matches none of them gives Unknown.
        If sourceStr.RoughlyEquals("DSS") Then Return MeteorologyGriddedSource.DSS
        If sourceStr.RoughlyEquals("Single Raster File") Then Return MeteorologyGriddedSource.SingleRaster
        If sourceStr.RoughlyEquals("Multiple Raster Files") Then Return MeteorologyGriddedSource.MultipleRaster
        Return MeteorologyGriddedSource.Unknown
    End Function
#End Region
End Class
