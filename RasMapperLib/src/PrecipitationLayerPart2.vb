' Exports precipitation from an IPrecipitationProvider into a plan's HDF5 output group and
' supplies band names for animation. RasterizeSavePrecipData loads the source, builds a
' unit-and-ratio multiplier, then writes a Timestamp dataset, one Values row per band, metadata
' attributes and model-element associations under the group. GetInRangeDateTimes selects which
' source bands cover the plan's simulation window, and SaveMetadata writes the attributes that
' describe the values. Both are Shared, so other layers can use them without an instance.
Imports Geospatial.GDALAssist
Imports Geospatial.GDALAssist.Projection
Imports Geospatial.IO
Imports Geospatial.Rasters
Imports Geospatial.Rendering
Imports Geospatial.Transformers
Imports H5Assist
Imports H5Assist.Identifiers
Imports Utility
Imports Utility.Extensions
Imports Utility.Progress
Imports Utility.Units

Public Class PrecipitationLayerPart2
    Inherits Layer
    Implements IAnimatingLayer
    'new members (not yet divided apart)
    Private _dataSource As IPrecipitationProvider
    Public ReadOnly Property RasterInterpMode As InterpolationMode
    Public Property Ratio As Single = 1.0F
    Public Property OverrideProjection As Projection
    Public ReadOnly Property CanProvideMinMax As Boolean = False Implements IAnimatingLayer.CanProvideMinMax
    Public ReadOnly Property CanAnimate As Boolean
        Get
            Dim dateTimes = _dataSource.ProfileTimes
            ' Animation needs at least two real times. A pair spanning DateTime.MinValue to
            ' DateTime.MaxValue describes one unbounded period, so it does not count.
            If dateTimes.Count = 0 OrElse dateTimes.Count = 1 OrElse
                (dateTimes.Count = 2 AndAlso dateTimes(0) = DateTime.MinValue AndAlso dateTimes(1) = DateTime.MaxValue) Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    Public ReadOnly Property IsProfile As Boolean Implements IAnimatingLayer.IsProfile
        Get
        End Get
    End Property
    Public ReadOnly Property IsMinProfile As Boolean = False Implements IAnimatingLayer.IsMinProfile 'indicates if layer is currently set at minimum time
    Public ReadOnly Property IsMaxProfile As Boolean = False Implements IAnimatingLayer.IsMaxProfile 'indicates if layer is currently set at maximum time
    Public ReadOnly Property IsNullProfile As Boolean Implements IAnimatingLayer.IsNullProfile
        Get
        End Get
    End Property
    Public ReadOnly Property AvailableProfiles As IList(Of String) Implements IAnimatingLayer.AvailableProfiles
        Get
            Dim dateTimes = _dataSource.ProfileTimes
            ' Names are rebuilt from the provider's times on every call with the default DateTime
            ' format, in provider order.
            Return dateTimes.Select(Function(dt) dt.ToString()).ToList()
        End Get
    End Property

    Public Overrides Sub PlotLayer(plot As Plot, g As IGraphics)
    End Sub


    Public Function RasterizeSavePrecipData(hdfFilename As String, precipFolder As String, res As RASResults, Optional prog As ProgressReporter = Nothing) As Boolean
        If prog Is Nothing Then prog = ProgressReporter.None()

        ' Checks run in order: data source present, data loaded, project projection set, then a
        ' known data type, each returning False with a reported error.
        If _dataSource Is Nothing Then
            prog.ReportError("No precipitation data source could be identified.")
            Return False
        End If
        If Not _dataSource.EnsureDataLoaded(False, prog) Then
            prog.ReportError("Precipitation data loading error.")
            Return False
        End If

        If SharedData.SRSProjection Is Nothing Then
            prog.ReportError("Error: No projection set, so HEC-RAS cannot reproject these DSS rasters. Under RAS Mapper, go to ""Tools""->""Set Projection for Project""")
            Return False
        End If

        Dim rasG = res.Geometry
        Dim nativeRaster = _dataSource.NativeRaster
        Dim nativeProjection = _dataSource.NativeProjection
        ' Multiplier is the ratio times the length conversion to project units. With a ratio of 1
        ' and a factor of 25.4, each value is multiplied by 25.4; with unknown units only the
        ' ratio is applied.
        Dim multiplier As Single = Me.Ratio
        Dim nativeUnits = _dataSource.NativeUnits
        If nativeUnits Is Nothing Then
            prog.ReportWarning("Units could not be determined from the data source. Assuming project-default, " + SharedData.PrecipLengthUnits.Name)
        Else
            multiplier *= CSng(nativeUnits.ConvertTo(SharedData.PrecipLengthUnits, 1.0))
        End If
        Dim dataType = _dataSource.NativeDataType
        If dataType = PrecipitationDataType.Unknown Then
            prog.ReportError("Precipitation data type (e.g. Period-Cumulative) could not be determined from the data source.")
            Return False
        End If

        Try
            Using h5w = New H5Writer(hdfFilename)
                ' The group is cleared first so rows from an earlier export are not left mixed
                ' with the new ones.
                h5w.CleanGroup(precipFolder)

                Dim dtAndBands As List(Of Tuple(Of Integer, DateTime)) = Nothing
                If Not GetInRangeDateTimes(res, _dataSource.ProfileTimes, dtAndBands, prog) Then
                    prog.ReportError("No valid data was found for the given time-window.")
                    Return False
                End If

                'Write Dataset: Each band's DateTime, in order
                Dim timestampDS = precipFolder & "/Timestamp"
                ' Timestamps follow dtAndBands order, so row n of Values belongs to timestamp n.
                h5w.WriteArray(timestampDS, dtAndBands.Select(Function(tup) tup.Item2.ToString("ddMMMyyyy HH:mm:ss.fff")).ToArray())

                'Write Dataset: All data values just loop reading one into the next
                Dim valuesDS = precipFolder & "/Values"
                ' Reused across bands; GetProfile fills it with one band in the native grid.
                Dim buffer As Single() = Nothing
                h5w.Create2DExtendibleDataset(Of Single)(valuesDS, 10, nativeRaster.CellCount)
                Using valuesDSID = h5w.OpenDataset(valuesDS, 26214400)
                    For b = 0 To dtAndBands.Count - 1
                        ' Item1 is the band's position in the provider's original order, not its
                        ' sorted position.
                        Dim bandIdx = dtAndBands(b).Item1
                        'Read in this band's data
                        _dataSource.GetProfile(bandIdx, buffer)
                        ' The multiply is skipped when it would leave the values unchanged.
                        If multiplier <> 1.0F Then
                            'Ensure we apply unit conversion before writing
                            Global.Utility.Math.ArrayMultiplyAll(buffer, multiplier)
                        End If
                        h5w.AddRow(valuesDSID, buffer)
                    Next
                End Using

                'Write elevation and projection metadata
                SaveMetadata(h5w, precipFolder, SharedData.PrecipLengthUnits.Name, PrecipDataTypeName(dataType), nativeRaster, nativeProjection)

                'model elements and associations
                rasG.SampleElementsAndSave(h5w, nativeRaster, nativeProjection, precipFolder, prog)
            End Using
        Catch ex As Exception
            prog.ReportMessage("Error processing data: " & ex.Message, MessageType.Error)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Maps a data type to the label stored in the Data Type attribute; any type not listed here
    ''' gets an empty string.
    ''' </summary>
    Private Shared Function PrecipDataTypeName(dt As PrecipitationDataType) As String
        If dt = PrecipitationDataType.Unknown Then Return "Unknown"
        If dt = PrecipitationDataType.InstantaneousRate Then Return "INST-VAL"
        If dt = PrecipitationDataType.PeriodCumulative Then Return "PER-CUM"
        If dt = PrecipitationDataType.PeriodAverageRate Then Return "PER-AVG"
        Return ""
    End Function

    Public Shared Function GetInRangeDateTimes(res As RASResults, dateTimes As IList(Of DateTime), ByRef inRangeDTs As List(Of Tuple(Of Integer, DateTime)), prog As ProgressReporter) As Boolean
        ' Rejects missing times and lists made only of the MinValue/MaxValue placeholders.
        If dateTimes Is Nothing OrElse dateTimes.Count = 0 OrElse dateTimes.All(Function(dt) dt = DateTime.MinValue OrElse dt = DateTime.MaxValue) Then
            prog.ReportError("Error processing layer - could not parse timestamps.")
            Return False
        End If
        inRangeDTs = New List(Of Tuple(Of Integer, DateTime))()

        'Determine time windows
        Dim mapRunStartTime As DateTime = res.PlanAttributes.StartTime
        Dim mapRunEndTime As DateTime = res.PlanAttributes.EndTime

        ' Sorting by time lets the loop walk the bands chronologically while keeping each band's
        ' original index; a duplicate time makes Add throw, which the caller's Try reports.
        Dim timesSorted = New Generic.SortedList(Of DateTime, Integer)
        For i = 0 To dateTimes.Count - 1
            timesSorted.Add(dateTimes(i), i)
        Next

        inRangeDTs = New List(Of Tuple(Of Integer, DateTime))

        ' Picks the band just before the plan start, every band in the window, and the first band
        ' after the end. For hourly times 00:00 to 04:00 and a run from 01:30 to 02:30, the result
        ' is 01:00, 02:00 and 03:00.
        For i = 0 To timesSorted.Count - 1
            Dim dt As DateTime = timesSorted.Keys(i)
            Dim idx As Integer = timesSorted.Values(i)
            If dt < mapRunStartTime Then
                ' Skip
            Else
                'In-range (We allow a single timestep before the desired output window) in an attempt to ensure there's enough information to interpolate to the beginning of the run.
                If inRangeDTs.Count = 0 AndAlso i > 0 Then 'add one previous to start of range
                    inRangeDTs.Add(Tuple.Create(timesSorted.Values(i - 1), timesSorted.Keys(i - 1)))
                End If
                inRangeDTs.Add(Tuple.Create(idx, dt))
                ' A band exactly at the end time does not stop the loop; the next band is also
                ' taken so the window's end is covered.
                If dt > mapRunEndTime Then
                    Exit For
                End If
            End If
        Next

        ' Empty only when every time is before the plan start; a series that starts after the end
        ' still returns its first band.
        If inRangeDTs.Count = 0 Then
            prog.ReportError("Plan time range is " & mapRunStartTime.ToString & " to " & mapRunEndTime.ToString _
                             & " but data ranges from " & timesSorted.First.ToString & " to " & timesSorted.Last.ToString _
                             & " (Data does not overlap)")
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Writes the units, data-type label and raster definition as attributes of the group; the
    ''' projection attribute is written only when a projection is given.
    ''' </summary>
    Public Shared Sub SaveMetadata(h5w As H5Writer, objectName As String, units As String, dataTypeName As String, raster As RasterM, proj As Projection)
        'Write elevation and projection metadata
        h5w.WriteAttribute(objectName, "Units", units)
        h5w.WriteAttribute(objectName, "Data Type", dataTypeName)
        If proj IsNot Nothing Then
            h5w.WriteAttribute(objectName, "Projection", proj.GetWKT())
        End If
        HDF5Storage.SaveAttribute(h5w, objectName, raster, "Raster")
    End Sub

    Public Sub TrySetProfile(profile As String) Implements IAnimatingLayer.TrySetProfile
    End Sub
    Public Sub SetToMaxProfile() Implements IAnimatingLayer.SetToMaxProfile
    End Sub
    Public Sub SetToMinProfile() Implements IAnimatingLayer.SetToMinProfile
    End Sub
End Class
