' Turns point precipitation gauge records from a plan HDF file into gridded precipitation, both
' for on-screen animation and for writing to an HDF result. Stations come from the event's
' meteorological station layer, and their raw series are stored per feature. Each series is then
' clipped to the event time window, scaled by Ratio and unit conversion, and turned into a rate
' series, and gauges are built from those series. The chosen GaugeMethod builds a resampler and
' rasterizer over the gauges. PlotRaster draws one time band and RasterizeSaveData writes every
' interval as depth. Loading is lazy through EnsureDataLoaded, guarded by a flag that
' AlertTimeWindowChanged clears, and most public properties trigger it.
Imports RasMapperLib.Utilities
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Text
Imports PipeClient
Imports Geospatial.Rasters
Imports Utility.Units
Imports Utility.Extensions
Imports Geospatial.Vectors
Imports Geospatial.PairedData
Imports Geospatial.Rasterizers
Imports Utility.Progress
Imports H5Assist
Imports Utility
Imports Utility.Parallel
Imports Geospatial.GDALAssist
Imports RasMapperLib.Oxy

Public Class PointPrecipitationLayer
	Inherits PointFeatureLayer
	Implements IAnimatingLayer
	Implements IPrecipitationLayerWithOptions

	Private Const DSSLevel As Hec.Dss.DssReader.LevelID = CType(1, Hec.Dss.DssReader.LevelID)
	Private Const sPoint As String = "Point"
	Private Const sNativeProfile As String = "Input Profile"
	Private Const sFilteredProfile As String = "Filtered Profile"
	''' <summary>
	''' Rate series are built per this time unit, and period-cumulative input is converted to
	''' averages over it.
	''' </summary>
	Public Shared DefaultTimeUnits As Units.Time = Units.Time.Hours

	''' <summary>
	''' Band labels are the DateTime strings of _loadedBandTimes in the same order, so one index
	''' selects the same band in both lists; TrySetProfile matches against these labels.
	''' </summary>
	Protected _loadedBands As List(Of String)
	Protected _loadedBandTimes As List(Of DateTime)
	Public ReadOnly Property BandTimes As IList(Of DateTime) Implements IPrecipitationLayer.BandTimes
		Get
			EnsureDataLoaded()
			Return _loadedBandTimes
		End Get
	End Property

	Private _eventLayer As RASEventConditions
	''' <summary>
	''' Only features whose filtered profile exists get a gauge, so a gauge's position in this list
	''' need not match a feature id.
	''' </summary>
	Private _gauges As List(Of AccumulatedGauge)
	''' <summary>
	''' Filled by reference whenever a rasterizer is built through ChangeRasterization;
	''' GetTimeDenominator reads its time unit.
	''' </summary>
	Private _resampler As GaugedAccumulatedResampler
	''' <summary>
	''' Stays Nothing until gauges exist and the met rasterization definition is valid; until then
	''' RasterizeRatesInternal does nothing.
	''' </summary>
	Private _rasterizer As IAccumulatedRasterizer(Of Single)
	Public ReadOnly Property Rasterizer As IAccumulatedRasterizer(Of Single)
		Get
			EnsureDataLoaded()
			Return _rasterizer
		End Get
	End Property
	Public ReadOnly Property Resampler As IAccumulatedResampler(Of Single) Implements IPrecipitationLayer.Resampler
		Get
			EnsureDataLoaded()
			Return _rasterizer
		End Get
	End Property
	''' <summary>
	''' Raster and value copy from the last PlotRaster call, read by the highlight and balloon-text
	''' overrides.
	''' </summary>
	Private _raster As RasterM
	Private _renderedLastWithIndex As Integer = -1
	Private _buffer() As Single
	Private _desiredCellSize As Double = 2000
	Private _gaugeMethod As GaugeMethod = GaugeMethod.ShapeMorph
	Private _tinExtrapMethod As TinExtrapolationMethod = TinExtrapolationMethod.NearestSegment
	Private _rasterInterpMode As InterpolationMode = InterpolationMode.None
	Public Property RasterInterpMode As InterpolationMode Implements IMeteorologyLayer.RasterInterpMode
		Get
			Return _rasterInterpMode
		End Get
		Set(value As InterpolationMode)
			_rasterInterpMode = value
		End Set
	End Property

	''' <summary>
	''' Set after the first load attempt whether or not it succeeded; only AlertTimeWindowChanged
	''' clears it.
	''' </summary>
	Private _hasBeenLoaded As Boolean = False
	''' <summary>
	''' Multiplies every source value during filtering, so a new value takes effect only on the next
	''' load.
	''' </summary>
	Private _ratio As Single = 1.0
	Public Property Ratio As Single Implements IMeteorologyLayer.Ratio
		Get
			Return _ratio
		End Get
		Set(value As Single)
			_ratio = value
		End Set
	End Property

	Public Overrides ReadOnly Property UsesSurfaceFill As Boolean = True

	''' <summary>
	''' Reports an effectively unbounded extent rather than a box around the stations.
	''' </summary>
	Public Overrides ReadOnly Property Extent As RasMapperLib.Extent
		Get
			Return RasMapperLib.Extent.PracticallyInfinite
		End Get
	End Property

	Public ReadOnly Property AvailableProfiles As IList(Of String) Implements IAnimatingLayer.AvailableProfiles
		Get
			EnsureDataLoaded()
			Return _loadedBands.ToList()
		End Get
	End Property

	''' <summary>
	''' Parser messages gathered while reading station series, later replayed into the reporter
	''' passed to RasterizeSaveData.
	''' </summary>
	Private _loadMessages As ReplayProgressReporter

	''' <summary>
	''' The feature source is the event's source file; the event conditions also supply the time
	''' window and the station layer used by loading.
	''' </summary>
	Public Sub New(rec As RASEventConditions)
		MyBase.New("Precipitation", _
					  rec.SourceFilename)
		_eventLayer = rec
		Me.ResetDefaultSymbology()
	End Sub

	''' <summary>
	''' Leaves the event conditions unset, so loading and rasterization depend on the other
	''' constructor.
	''' </summary>
	Public Sub New()
		MyBase.New()
	End Sub

	Public Overrides Sub ResetDefaultSymbology()
		Symbology = Symbology.GetUserDefinedSymbology(Me).GetModified(GetDefaultSurfaceFill)
	End Sub

	''' <summary>
	''' Starts from the incremental precipitation scale and its default breaks, and replaces both
	''' with the user default for this layer type when one exists; alpha 77 is used only without
	''' such a default. The returned fill is rebuilt from scale and values and takes only the alpha
	''' from the intermediate fill.
	''' </summary>
	Private Function GetDefaultSurfaceFill() As SurfaceFill
		Dim fill As ISurfaceFill = Nothing
		Dim scale As ColorScale = ColorScales.PrecipitationIncremental
		Dim values As Double() = ColorScales.PrecipitationIncrDefaultValues
		Dim UseDatasetMinMax As Boolean = False
		If SharedData.MapTypeSurfaceFill.TryGetDefaultSurfaceFillForLayer(GetType(PointPrecipitationLayer), fill) Then
			scale = fill.ColorScale
			values = DirectCast(fill, InterpolatedSurfaceFill).Values
			UseDatasetMinMax = fill.UseDatasetMinMax
		End If
		If fill IsNot Nothing Then
			fill = New InterpolatedSurfaceFill(scale, values, True, False, fill.Alpha, UseDatasetMinMax)
		Else
			fill = New InterpolatedSurfaceFill(scale, values, True, False, 77, UseDatasetMinMax)
		End If
		Return New SurfaceFill(scale, values, True, False).GetModified(fill.Alpha)
	End Function

	''' <summary>
	''' Name and Point are shown read-only; the two profile columns hold whole series objects per
	''' feature and stay hidden.
	''' </summary>
	Protected Overrides Sub LoadDefaultAttributeColumns()
		MyBase.LoadDefaultAttributeColumns()
		AddAttributeColumn("Name", GetType(String), Nothing, DataColumnViewState.GrayedOut)
		AddAttributeColumn(sPoint, GetType(PointM), Nothing, DataColumnViewState.GrayedOut)
		AddAttributeColumn(sNativeProfile, GetType(MetTimeSeries), Nothing, DataColumnViewState.Invisible)
		AddAttributeColumn(sFilteredProfile, GetType(RateTimeSeries), Nothing, DataColumnViewState.Invisible)
	End Sub

	''' <summary>
	''' A station becomes a feature only when its dataset exists under the precipitation group, and
	''' the parsed series are assigned by position to the features added in that same order.
	''' </summary>
	Protected Overrides Sub LoadFeatureTable()
		If Not SourceFileExists() Then
			Exit Sub
		End If
		Dim mpl As MeteorologicalStationLayer = _eventLayer.MetStations
		If mpl Is Nothing Then Exit Sub
		Using H5 As New H5Reader(SourceFilename)
			Dim fullPaths As New List(Of String)()
			'For each met station, read point time-series data
			For i As Integer = 0 To mpl.FeatureCount - 1
				Dim pointName As String = mpl.GetFeatureName(i)
				Dim pointPath As String = "/Event Conditions/Meteorology/Precipitation/" & pointName
				If H5.ExistsAsDataset(pointPath) Then
					fullPaths.Add(pointPath)
					' Read before AddFeature, so it is the id the new feature receives.
					Dim id As Integer = FeatureCount
					AddFeature(mpl.Point(i))
					SetFeatureName(id, pointName)
				End If
			Next
			_loadMessages = New ReplayProgressReporter
			Dim tsClasses As List(Of MetTimeSeries) = MetParser.TryParsePointTimeSeries(H5, fullPaths, _loadMessages)
			For i As Integer = 0 To tsClasses.Count - 1
				SetNativeProfile(i, tsClasses(i))
			Next
			Dim sInterpMethod As String = ""
			' A missing attribute or unrecognised text falls back to Thiessen, replacing the
			' field's Peak Preservation default; matching uses RoughlyEquals.
			If H5.TryReadAttributeScalar("/Event Conditions/Meteorology/Precipitation", "Point Interpolation Method", sInterpMethod) Then
				If (sInterpMethod.RoughlyEquals("Thiessen Polygon")) Then
					_gaugeMethod = GaugeMethod.Thiessen
				ElseIf (sInterpMethod.RoughlyEquals("Inv Distance Sq")) Then
					_gaugeMethod = GaugeMethod.InvDistSq
				ElseIf (sInterpMethod.RoughlyEquals("Inv Distance Sq (Restricted)")) Then
					_gaugeMethod = GaugeMethod.TinRestrictedInvDistSq
				ElseIf (sInterpMethod.RoughlyEquals("Peak Preservation")) Then
					_gaugeMethod = GaugeMethod.ShapeMorph
				Else
					_gaugeMethod = GaugeMethod.Thiessen
				End If
			Else
				_gaugeMethod = GaugeMethod.Thiessen
			End If
		End Using
		' Runs after the file is closed and fills filtered profiles, gauges and band times.
		EnsureDataLoaded()
	End Sub

	''' <summary>
	''' Builds each feature's filtered profile and the gauge list, then the rasterizer for the
	''' current method. Exceptions and a window with no gauges both end in ErrorMessage being set
	''' and a False result.
	''' </summary>
	Private Function LoadFilteredTimeSeries(startTW As DateTime, endTW As DateTime, Optional prog As ProgressReporter = Nothing) As Boolean
		If prog Is Nothing Then prog = ProgressReporter.None
		Try
			'Clip and debit filter the time series for time
			For i As Integer = 0 To FeatureCount - 1
				Dim natProfile As MetTimeSeries = GetNativeProfile(i)
				If natProfile Is Nothing Then Continue For
				Dim vals As List(Of Single) = Nothing
				Dim times As List(Of DateTime) = Nothing
				natProfile.GetTimeSeries(startTW, endTW, vals, times)
				' Combines Ratio with the conversion of one source vertical unit into the shared
				' precipitation length unit; e.g. Ratio 2 with millimetre input and inch output
				' gives 2 × (1/25.4) ≈ 0.0787 per value.
				Dim valueRatio As Single = Me.Ratio
				Dim srcUnits As Units.Precipitation = GetSourceUnitType(i)
				' An unparsed unit string leaves only Ratio applied and raises a warning rather
				' than an error.
				If srcUnits Is Nothing Then
					prog.ReportWarning("Could not parse unit type: " & GetSourceUnitString(i).InDoubleQuotes & ", assuming native units.")
				Else
					valueRatio *= CSng(srcUnits.VerticalUnits.ConvertTo(SharedData.PrecipLengthUnits, 1))
				End If
				Dim srcData As Units.PrecipitationDataType = GetSourceDataType(i)
				'Treat instantaneous and period-average rates alike, as rates.
				If srcData = PrecipitationDataType.InstantaneousRate Then
					srcData = PrecipitationDataType.PeriodAverageRate
				End If
				' Cumulative depths are scaled, then turned into averages per DefaultTimeUnits;
				' any other data type throws, and the outer Catch turns that into a failed load.
				If srcData = PrecipitationDataType.PeriodCumulative Then
					Dim ts As New PeriodCumulativeTimeSeries
					For j As Integer = 0 To vals.Count - 1
						ts.Add(times(j), vals(j) * valueRatio)
					Next
					SetFilteredProfile(i, ts.ToPeriodAverage(DefaultTimeUnits))
				ElseIf srcData = PrecipitationDataType.PeriodAverageRate Then
					Dim ts As New RateTimeSeries(DefaultTimeUnits, CType(1, Geospatial.PairedData.InterpolationMethod))
					For j As Integer = 0 To vals.Count - 1
						ts.Add(times(j), vals(j) * valueRatio)
					Next
					SetFilteredProfile(i, ts)
				Else
					Throw New NotImplementedException
				End If
			Next

			' Each gauge pairs a filtered rate series with its station point; features without a
			' profile are skipped.
			_gauges = New List(Of AccumulatedGauge)
			For i As Integer = 0 To FeatureCount - 1
				Dim filteredProfile As RateTimeSeries = GetFilteredProfile(i)
				If filteredProfile IsNot Nothing Then
					_gauges.Add(New AccumulatedGauge(filteredProfile, Converter.Convert(Me.Point(i))))
				End If
			Next

			If _gauges.Count = 0 Then
				ErrorMessage = "Warning: No gauges found for this time-window."
				Return False
			End If
			' Builds the rasterizer and, through its ByRef argument, _resampler for the method
			' read from the file or chosen later.
			ChangeRasterization(_gaugeMethod)
		Catch ex As Exception
			ErrorMessage = ex.Message
			Return False
		End Try
		Return True
	End Function

	''' <summary>
	''' Loads once per time window. Later calls return True without reloading, even when the load
	''' that set the flag failed. The band lists are filled even after a failed load and may then be
	''' empty.
	''' </summary>
	Private Function EnsureDataLoaded(Optional prog As ProgressReporter = Nothing) As Boolean
		If _hasBeenLoaded Then Return True
		Dim startTW As DateTime = _eventLayer.StartTime
		Dim endTW As DateTime = _eventLayer.EndTime
		Dim success As Boolean = LoadFilteredTimeSeries(startTW, endTW, prog)
		_loadedBandTimes = GetAllDistinctDates()
		_loadedBands = _loadedBandTimes.Select(Function(a) a.ToString).ToList()
		_hasBeenLoaded = True
		Return success
	End Function

	''' <summary>
	''' Sorted, duplicate-free union of the timestamps of all filtered profiles; stations with
	''' different reporting times contribute a band for every time any one of them has.
	''' </summary>
	Private Function GetAllDistinctDates() As List(Of DateTime)
		Dim bandDates = Enumerable.Range(0, FeatureCount).Select(Function(fid) GetFilteredProfile(fid)) _
		 .Where(Function(tp) tp IsNot Nothing) _
		 .Select(Function(tp) tp.Times) _
		 .Expand _
		 .OrderBy(Function(dt) dt) _
		 .Distinct
		Return bandDates.ToList()
	End Function

	''' <summary>
	''' Writes one row of cell values per timestamp into an extendible 2D dataset. A row of zeros
	''' comes first; then, for each interval, the rasterized rate at the interval's end time is
	''' multiplied by its duration, so row j holds the depth from Times(j-1) to Times(j).
	''' Timestamps, metadata and geometry sampling follow, and each failure is reported to prog with
	''' a False result.
	''' </summary>
	Public Function RasterizeSaveData(hdfFilename As String, precipFolder As String, res As RASResults, Optional prog As ProgressReporter = Nothing) As Boolean Implements IMeteorologyLayer.RasterizeSaveData
		If prog Is Nothing Then prog = ProgressReporter.None()
		Dim geoFea As RASGeometry = res.Geometry
		Try
			If Not SourceFileExists() Then
				prog.ReportError("Source file missing: " & SourceFilename.InDoubleQuotes())
				Return False
			End If
			If FeatureCount() = 0 Then
				prog.ReportError("No Meteorological Stations could be loaded.")
				Return False
			End If
			If Not EnsureDataLoaded(prog) Then
				Return False
			End If

			Using h5 As New H5Writer(hdfFilename)
				Dim rawValues() As Single
				' Parser warnings from LoadFeatureTable reach the caller's reporter here.
				_loadMessages.Replay(prog)
				Dim st As DateTime = res.PlanAttributes.StartTime
				Dim en As DateTime = res.PlanAttributes.EndTime
				Dim Times As List(Of DateTime) = GetAllDistinctDates()
				If Times.IsNullOrEmpty Then
					prog.ReportError("No valid precipitation time-series data found for this time-window: " & st.ToString.InParentheses & " -> " & en.ToString.InParentheses)
					Return False
				End If
				Dim ras As RasterM = Converter.Convert(GetDesiredRasterDef())
				' With three or more times, the first and last stamps are replaced by
				' extrapolating the neighbouring spacing. E.g. 00:40, 01:00, 02:00, …, 04:00,
				' 05:00, 05:10 becomes 00:00 … 06:00, because the first gap repeats the
				' 01:00–02:00 gap and the last gap repeats the 04:00–05:00 gap.
				If Times.Count >= 3 Then
					Times(0) = Times(1) - (Times(2) - Times(1))
					Times(Times.Count - 1) = Times(Times.Count - 2) + (Times(Times.Count - 2) - Times(Times.Count - 3))
				End If
				' Sized to the full raster; RasterizeRatesInternal overwrites it for each
				' interval.
				ReDim rawValues(ras.CellCount - 1)
				Dim valuesGroup As String = precipFolder & "/Values"
				h5.Create2dExtendibleDataset(Of Single)(valuesGroup, 10, ras.CellCount)
				Using valuesDst As Identifiers.H5DatasetID = h5.OpenDataset(valuesGroup, 26214400)
					'Blank out data:
					h5.AddRow(Of Single)(valuesDst, Enumerable.Repeat(Of Single)(0, rawValues.Length).ToArray)
					'Changing to use base unit:
					Dim TimeDenominator As Time = GetTimeDenominator()
					For j As Integer = 1 To Times.Count - 1
						Dim precipStartTime As DateTime = Times(j - 1)
						Dim precipEndTime As DateTime = Times(j)
						Dim precipDuration As TimeSpan = precipEndTime - precipStartTime
						' Expresses the interval length in the resampler's time denominator; with
						' hours, a 90-minute gap gives 1.5, so a rate of 0.4 becomes a depth of
						' 0.6.
						Dim durationMult As Single = CSng(TimeDenominator.FromTimespan(precipDuration))
						' The rate is sampled at the interval's end time.
						RasterizeRatesInternal(ras, precipEndTime, rawValues)
						' Scales the buffer in place over index ranges handed out by SmartFor.
						SmartFor(rawValues.Count, Sub(start, fin)
													  For i As Integer = start To fin
														  rawValues(i) *= durationMult
													  Next
												  End Sub, 4000)
						'Write block to HDF file:
						h5.AddRow(valuesDst, rawValues)
					Next
				End Using
				Dim precipGroup As String = "/Event Conditions/Meteorology/Precipitation"
				Dim timestampsGroup As String = precipGroup & "/Timestamp"
				' Written after the rows, using the adjusted first and last stamps, so each
				' timestamp lines up with the row of the same index.
				h5.WriteArray(timestampsGroup, Times.Select(Function(dt) dt.ToString("ddMMMyyyy HH:mm:ss.fff")).ToArray)
				Dim periodCumUnit As Units.PeriodCumulativePrecipitation = SharedData.PrecipPeriodCumulativeUnits
				MultiBandInterpolatedLayer.SaveMetadata(h5, precipGroup, periodCumUnit.Name, periodCumUnit.DataTypeName, ras, Nothing, prog)
				' A False result from sampling the geometry fails the whole save.
				If res.Geometry.SampleElementsAndSave(h5, ras, SharedData.SRSProjection, precipGroup, prog) = False Then
					Return False
				End If
			End Using

		Catch ex As Exception
			' Exceptions are reported as a status message, not an error, and the method returns
			' False.
			prog.ReportMessage("Error processing precipitation data: " & ex.Message, MessageType.Status)
			Return False
		End Try
		Return True
	End Function

	''' <summary>
	''' Draws this layer in the <see cref="Plot"/>
	''' </summary>
	''' <param name="plot">The <see cref="Plot"/>, with which to use for drawing.</param>
	''' <param name="g">The <see cref="Plot"/>'s graphics device.</param>
	Public Overrides Sub PlotRaster(plot As Plot, g As Graphics)
		' Index -1 draws nothing; Integer.MaxValue, the "Total Accumulated" index, fails IsProfile
		' below and also draws nothing.
		If IsNullProfile Then Exit Sub
		If _loadedBands Is Nothing OrElse _loadedBands.Count = 0 Then
			If ErrorMessage = "" Then
				ErrorMessage = "No bands could be loaded from " & SourceFilename
			End If
			Exit Sub
		End If
		If Not IsProfile Then Exit Sub
		Dim raster As RasterM = plot.Raster
		_raster = raster
		' The buffer is requested with -9999 as its no-data value, the same value passed to
		' ParallelPaint.
		Dim vals() As Single = plot.BufferValues(CSng(-9999))
		Dim colors() As Integer = plot.BufferColors
		RasterizeRatesInternal(raster, _loadedBandTimes(_currentBandIndex), vals)
		SurfaceFill?.ParallelPaint(CSng(-9999), vals, colors)
		' A copy is kept so that later reuse of the plot buffer does not change what highlighting
		' and balloon text read.
		_buffer = vals.ToArray
		plot.WriteColorsToGraphics(g)
	End Sub

	''' <summary>
	''' Builds a Rasterization Parameters submenu with three checked groups and a cell-size prompt;
	''' each choice updates state and then asks the map to replot.
	''' </summary>
	Protected Overrides Sub LoadContextMenuItems(sender As Object, e As System.ComponentModel.CancelEventArgs)
		MyBase.LoadContextMenuItems(sender, e)
		Dim plyPrecipItem As New ToolStripMenuItem("Rasterization Parameters")
		ContextMenuStrip.Items.Add(plyPrecipItem)
		' Each lambda captures its own option value, and the check mark reflects the state at the
		' time the menu is built.
		Dim addBtn As Action(Of String, GaugeMethod) = Sub(name, gm)
														   Dim menuItem As New ToolStripButton(name, Nothing, Sub(ob, ev)
																												  ChangeRasterization(gm)
																												  SharedData.RASMapperReplot(Nothing)
																											  End Sub)
														   menuItem.Checked = (_gaugeMethod = gm)
														   plyPrecipItem.DropDownItems.Add(menuItem)
													   End Sub
		Dim extrpBtn As Action(Of String, TinExtrapolationMethod) = Sub(name, extr)
																		Dim menuItem As New ToolStripButton(name, Nothing, Sub(ob, ev)
																															   ChangeExtrapMethod(extr)
																															   SharedData.RASMapperReplot(Nothing)
																														   End Sub)
																		menuItem.Checked = (_tinExtrapMethod = extr)
																		plyPrecipItem.DropDownItems.Add(menuItem)
																	End Sub
		Dim intrpBtn As Action(Of String, InterpolationMode) = Sub(name, intp)
																   Dim menuItem As New ToolStripButton(name, Nothing, Sub(ob, ev)
																														  ChangeRasterInterpMode(intp)
																														  SharedData.RASMapperReplot(Nothing)
																													  End Sub)
																   menuItem.Checked = (_rasterInterpMode = intp)
																   plyPrecipItem.DropDownItems.Add(menuItem)
															   End Sub
		plyPrecipItem.DropDownItems.Add(New ToolStripLabel("Interpolation Methodology"))
		addBtn("  Thiessen Polygon", GaugeMethod.Thiessen)
		addBtn("  Inv Distance Sq", GaugeMethod.InvDistSq)
		addBtn("  Inv Distance Sq (Restricted)", GaugeMethod.TinRestrictedInvDistSq)
		addBtn("  Peak Preservation", GaugeMethod.ShapeMorph)
		' McCormack and Triangulation appear only in debug mode, matching the filter in
		' GetAllOptions; InvDist is not offered in this menu.
		If SharedData.DebugMode Then
			addBtn("  McCormack (Debug)", GaugeMethod.McCormack)
		End If
		If SharedData.DebugMode Then
			addBtn("  Triangulation (Debug)", GaugeMethod.Triangulation)
		End If
		plyPrecipItem.DropDownItems.Add(New ToolStripSeparator())
		plyPrecipItem.DropDownItems.Add(New ToolStripLabel("TIN Extrapolation"))
		' Changing extrapolation rebuilds the rasterizer, because the TIN-based interpolators
		' receive the method when they are constructed.
		extrpBtn("  None", TinExtrapolationMethod.None)
		extrpBtn("  Nearest Segment", TinExtrapolationMethod.NearestSegment)
		extrpBtn("  Nearest Triangle", TinExtrapolationMethod.NearestTriangle)
		plyPrecipItem.DropDownItems.Add(New ToolStripSeparator())
		plyPrecipItem.DropDownItems.Add(New ToolStripLabel("Resample Technique"))
		' Only the mode is stored; it is read on each RasterizeRatesInternal call, so no rebuild
		' is needed.
		intrpBtn("  None/Nearest", InterpolationMode.None)
		intrpBtn("  Linear/Render-Block", InterpolationMode.Linear)
		plyPrecipItem.DropDownItems.Add(New ToolStripSeparator())
		' Only a parsed positive number is stored and followed by a rasterizer rebuild; any other
		' input leaves the setting unchanged.
		plyPrecipItem.DropDownItems.Add("Change Raster Cell Size", Nothing, Sub(ob, ev)
																				Dim str As String = InputBox("New Cell Size?", "Cell Size", _desiredCellSize.ToString)
																				Dim dbl As Double = 0
																				If Double.TryParse(str, dbl) Then
																					If dbl > 0 Then
																						_desiredCellSize = dbl
																						ChangeRasterization(_gaugeMethod)
																					End If
																				End If
																			End Sub)
	End Sub

	''' <summary>
	''' Adds an item that plots the station's filtered rate series, so the values shown are after
	''' clipping, Ratio and unit conversion.
	''' </summary>
	Protected Overrides Sub OnFeatureRightClicked(fid As Integer, hitPt As PointM, cms As System.Windows.Forms.ContextMenuStrip)
		MyBase.OnFeatureRightClicked(fid, hitPt, cms)
		Dim pointName As String = GetFeatureName(fid)
		cms.Items.Add(New ToolStripMenuItem("  Plot Precipitation for " & pointName.InSingleQuotes, Nothing, _
			Sub(ob, ev)
				Dim thisDataUnit As Units.Precipitation = GetSourceUnitType(fid)
				Dim filteredProfile As RateTimeSeries = GetFilteredProfile(fid)
				If filteredProfile Is Nothing OrElse filteredProfile.Values Is Nothing Then
					MessageBox.Show("Could not load any precipitation data for " & pointName.InDoubleQuotes() & " in the given time-window.")
					Exit Sub
				End If
				Dim vals As List(Of Single) = filteredProfile.Values.Select(Function(d) CSng(d)).ToList()
				Dim tms As List(Of DateTime) = filteredProfile.Times.ToList()
				Dim filt_vals As New List(Of Single)
				Dim filt_tms As New List(Of DateTime)
				' -9999 values are plotted as zero and every timestamp is kept, so the lists match
				' the profile in length.
				For j As Integer = 0 To vals.Count - 1
					Dim precipVal As Single = vals(j)
					Dim TmpDate As DateTime = tms(j)
					If precipVal <> CSng(-9999) Then
						filt_vals.Add(precipVal)
					Else
						filt_vals.Add(CSng(0))
					End If
					filt_tms.Add(TmpDate)
				Next
				' Reached only when the profile holds no values, since every entry above is kept.
				If filt_vals.Count = 0 Then
					MessageBox.Show("No valid precipitation records found for this met station.")
					Exit Sub
				End If
				' The unit type is Nothing when the source unit string does not parse, which leads
				' to the placeholder label.
				Dim unitName As String = thisDataUnit?.Name
				If String.IsNullOrEmpty(unitName) Then unitName = "(Units not found)"
				Dim plotForm As New PlotTimeSeries(GetFeatureName(fid) & " Precipitation", SharedData.RasMapper)
				plotForm.SetTimeSeries(GetFeatureName(fid), "Precipitation", unitName, filt_tms.ToArray, filt_vals.ToArray)
				plotForm.Show()
			End Sub))
	End Sub

	''' <summary>
	''' Highlighting works from the raster and buffer of the last draw, not from the gauge data.
	''' </summary>
	Public Overrides Function HighlightMouseMove(row As Integer, col As Integer, ByVal point As PointM, nearDistance As Double) As Boolean
		Return InterpolatedLayer.RasterHighlightMouseMove(_raster, _buffer, row, col)
	End Function

	Public Overrides Function HighlightPaint(plot As Plot, g As IGraphics, row As Integer, col As Integer, ByVal point As PointM, nearDistance As Double, Optional ByRef balloonText As String = "") As Boolean
		Return InterpolatedLayer.RasterHighlightPaint(plot, g, _raster, _buffer, row, col, balloonText, Nothing)
	End Function

	Public Overrides Function GetBalloonText(row As Integer, col As Integer, ByVal point As PointM, nearDistance As Double) As String
		Return InterpolatedLayer.GetBalloonText(_raster, _buffer, row, col, point, nearDistance, Nothing)
	End Function

	''' <summary>
	''' Fills rasterBuffer with rates at time dt over the given raster, replacing the buffer when
	''' its length differs from the cell count; without a rasterizer it returns and leaves the
	''' buffer untouched.
	''' </summary>
	Private Sub RasterizeRatesInternal(raster As RasterM, dt As DateTime, ByRef rasterBuffer() As Single)
		If _rasterizer Is Nothing Then
			Return
		End If
		If rasterBuffer Is Nothing OrElse rasterBuffer.Length <> raster.CellCount Then
			ReDim rasterBuffer(raster.CellCount - 1)
		End If
		_rasterizer.ResampleRates(New ResampleArgs(Converter.Convert(raster), _rasterInterpMode), dt, rasterBuffer)
	End Sub


	''' <summary>
	''' Nothing when no resampler has been built, e.g. when no gauges were found.
	''' </summary>
	Private Function GetTimeDenominator() As Time
		EnsureDataLoaded()
		Return _resampler?.TimeDenominator
	End Function


	''' <summary>
	''' Without gauges the call does nothing and keeps the previous method; otherwise it stores the
	''' method and replaces both _rasterizer and _resampler.
	''' </summary>
	Public Sub ChangeRasterization(ByVal newValue As GaugeMethod)
		If _gauges Is Nothing OrElse _gauges.Count = 0 Then Exit Sub
		_gaugeMethod = newValue
		_rasterizer = GetRasterizer(newValue, _resampler)
	End Sub

	''' <summary>
	''' Builds the resampler for the method into the ByRef argument first, then returns Nothing if
	''' the met raster definition is missing or invalid, so the resampler can be set while the
	''' result is Nothing. Values not listed throw.
	''' </summary>
	Public Function GetRasterizer(value As GaugeMethod, Optional ByRef resampler As GaugedAccumulatedResampler = Nothing) As IAccumulatedRasterizer(Of Single)
		If value = GaugeMethod.InvDist Then
			Return GetRasterization_InvDistance(resampler)
		ElseIf value = GaugeMethod.InvDistSq Then
			Return GetRasterization_InvDistanceSq(resampler)
		ElseIf value = GaugeMethod.Triangulation Then
			Return GetRasterization_Triangulation(resampler)
		ElseIf value = GaugeMethod.TinRestrictedInvDistSq Then
			Return GetRasterization_TinRestrictedInvDistSq(resampler)
		ElseIf value = GaugeMethod.McCormack Then
			Return GetRasterization_McCormack(resampler)
		ElseIf value = GaugeMethod.ShapeMorph Then
			Return GetRasterization_Morphology(resampler)
		ElseIf value = GaugeMethod.Thiessen Then
			Return GetRasterization_Thiessen(resampler)
		End If
		Throw New NotImplementedException
	End Function

	Public Sub ChangeExtrapMethod(ByVal extrap As TinExtrapolationMethod)
		_tinExtrapMethod = extrap
		ChangeRasterization(_gaugeMethod)
	End Sub

	Public Sub ChangeRasterInterpMode(mode As InterpolationMode)
		_rasterInterpMode = mode
	End Sub

	''' <summary>
	''' Builds one rasterizer per GaugeMethod value; no resampler argument is passed, so _resampler
	''' and _rasterizer keep their current values.
	''' </summary>
	Public Function GetAllRasterizers() As Dictionary(Of GaugeMethod, IAccumulatedRasterizer(Of Single))
		Dim rv As New Dictionary(Of GaugeMethod, IAccumulatedRasterizer(Of Single))
		For Each gm As GaugeMethod In EnumHelpers.Enumerate(Of GaugeMethod)()
			rv(gm) = GetRasterizer(gm)
		Next
		Return rv
	End Function

	''' <summary>
	''' Keys are the enum names, and InvDist, McCormack and Triangulation are left out unless debug
	''' mode is on. Values can be Nothing when the raster definition is invalid.
	''' </summary>
	Public Function GetAllOptions() As Dictionary(Of String, IAccumulatedResampler(Of Single)) Implements IPrecipitationLayerWithOptions.GetAllOptions
		Dim allRasterizers As Dictionary(Of GaugeMethod, IAccumulatedRasterizer(Of Single)) = GetAllRasterizers()
		Dim rv As New Dictionary(Of String, IAccumulatedResampler(Of Single))
		For Each kvp As KeyValuePair(Of GaugeMethod, IAccumulatedRasterizer(Of Single)) In allRasterizers
			Dim gm As GaugeMethod = kvp.Key
			If SharedData.DebugMode OrElse _
				 (gm <> GaugeMethod.InvDist AndAlso _
					gm <> GaugeMethod.McCormack AndAlso _
					gm <> GaugeMethod.Triangulation) Then
				rv.Add(kvp.Key.ToString, kvp.Value)
			End If
		Next
		Return rv
	End Function

	''' <summary>
	''' Uses a TIN interpolator and a single hydrograph weight of 0.5.
	''' </summary>
	Public Function GetRasterization_Morphology(Optional ByRef resampler As GaugedAccumulatedResampler = Nothing) As IAccumulatedRasterizer(Of Single)
		Dim vInterp As ISpatialInterpolator = GetTinInterpolator()
		Dim hydrographWeights As New List(Of Double)
		hydrographWeights.Add(0.5)
		resampler = New HydrographMorphologyAccumulatedResampler(_gauges, hydrographWeights, vInterp)
		Dim ras As RasterDefinition = GetDesiredRasterDef()
		If ras Is Nothing OrElse Not ras.IsValid Then
			Return Nothing
		End If
		Return resampler.AsAccumulatedRasterizer(ras)
	End Function

	Public Function GetRasterization_McCormack(Optional ByRef resampler As GaugedAccumulatedResampler = Nothing) As IAccumulatedRasterizer(Of Single)
		resampler = New McCormackAccumulatedResampler(_gauges, GetTinInterpolator, TimeShiftMethod.Dasymetric)
		Dim ras As RasterDefinition = GetDesiredRasterDef()
		If ras Is Nothing OrElse Not ras.IsValid Then
			Return Nothing
		End If
		Return resampler.AsAccumulatedRasterizer(ras)
	End Function

	''' <summary>
	''' The power passed to InverseDistanceInterpolator is 1 here and 2 in the squared variant;
	''' otherwise the two methods match.
	''' </summary>
	Public Function GetRasterization_InvDistance(Optional ByRef resampler As GaugedAccumulatedResampler = Nothing) As IAccumulatedRasterizer(Of Single)
		resampler = New SimpleAccumulatedResampler(_gauges, New InverseDistanceInterpolator(1))
		Dim ras As RasterDefinition = GetDesiredRasterDef()
		If ras Is Nothing OrElse Not ras.IsValid Then
			Return Nothing
		End If
		Return resampler.AsAccumulatedRasterizer(ras)
	End Function

	Public Function GetRasterization_InvDistanceSq(Optional ByRef resampler As GaugedAccumulatedResampler = Nothing) As IAccumulatedRasterizer(Of Single)
		resampler = New SimpleAccumulatedResampler(_gauges, New InverseDistanceInterpolator(2))
		Dim ras As RasterDefinition = GetDesiredRasterDef()
		If ras Is Nothing OrElse Not ras.IsValid Then
			Return Nothing
		End If
		Return resampler.AsAccumulatedRasterizer(ras)
	End Function

	Public Function GetRasterization_Triangulation(Optional ByRef resampler As GaugedAccumulatedResampler = Nothing) As IAccumulatedRasterizer(Of Single)
		resampler = New SimpleAccumulatedResampler(_gauges, GetTinInterpolator)
		Dim ras As RasterDefinition = GetDesiredRasterDef()
		If ras Is Nothing OrElse Not ras.IsValid Then
			Return Nothing
		End If
		Return resampler.AsAccumulatedRasterizer(ras)
	End Function

	''' <summary>
	''' Combines the current TIN extrapolation method with inverse-distance power 2.
	''' </summary>
	Public Function GetRasterization_TinRestrictedInvDistSq(Optional ByRef resampler As GaugedAccumulatedResampler = Nothing) As IAccumulatedRasterizer(Of Single)
		resampler = New SimpleAccumulatedResampler(_gauges, New TinRestrictedInverseDistanceInterpolator(_tinExtrapMethod, 2))
		Dim ras As RasterDefinition = GetDesiredRasterDef()
		If ras Is Nothing OrElse Not ras.IsValid Then
			Return Nothing
		End If
		Return resampler.AsAccumulatedRasterizer(ras)
	End Function

	''' <summary>
	''' Thiessen uses the volume-interpolation resampler over a TIN interpolator instead of
	''' SimpleAccumulatedResampler.
	''' </summary>
	Public Function GetRasterization_Thiessen(Optional ByRef resampler As GaugedAccumulatedResampler = Nothing) As IAccumulatedRasterizer(Of Single)
		resampler = New VolumeInterpolationAccumulatedResampler(_gauges, GetTinInterpolator)
		Dim ras As RasterDefinition = GetDesiredRasterDef()
		If ras Is Nothing OrElse Not ras.IsValid Then
			Return Nothing
		End If
		Return resampler.AsAccumulatedRasterizer(ras)
	End Function

	''' <summary>
	''' The grid comes from the station layer's default met rasterization, and the result is Nothing
	''' when that layer has none.
	''' </summary>
	Private Function GetDesiredRasterDef() As RasterDefinition
		Dim ras As RasterM = _eventLayer.MetStations.DefaultMetRasterization
		If ras Is Nothing Then Return Nothing
		Return Converter.Convert(ras)
	End Function

	''' <summary>
	''' Built fresh on each call with the current extrapolation method, so rasterizers made earlier
	''' keep the old method.
	''' </summary>
	Private Function GetTinInterpolator() As TinInterpolator
		Return New TinInterpolator(_tinExtrapMethod)
	End Function

	''' <summary>
	''' Empty when the feature has no native profile; GetSourceUnitType parses this string.
	''' </summary>
	Public Function GetSourceUnitString(fid As Integer) As String
		Dim ts As MetTimeSeries = GetNativeProfile(fid)
		If ts Is Nothing Then Return String.Empty
		Return ts.UnitString
	End Function

	Public Function GetSourceUnitType(fid As Integer) As Units.Precipitation
		Return Units.Precipitation.TryParse(GetSourceUnitString(fid))
	End Function

	Public Function GetSourceTypeString(fid As Integer) As String
		Dim ts As MetTimeSeries = GetNativeProfile(fid)
		If (ts Is Nothing) Then Return String.Empty
		Return ts.DataType
	End Function

	Public Function GetSourceDataType(fid As Integer) As Units.PrecipitationDataType
		Return Units.Precipitation.ParseDataType(GetSourceTypeString(fid))
	End Function

	''' <summary>
	''' Reads the hidden column filled by LoadFilteredTimeSeries.
	''' </summary>
	Public Function GetFilteredProfile(fid As Integer) As RateTimeSeries
		Return FeatureTable.GetObject(Of RateTimeSeries)(fid, sFilteredProfile)
	End Function

	Public Sub SetFilteredProfile(fid As Integer, rts As RateTimeSeries)
		FeatureRow(fid)(sFilteredProfile) = DirectCast(rts, Object)
	End Sub

	''' <summary>
	''' Unset cells hold DBNull, which maps to Nothing, as does a value of any other type.
	''' </summary>
	Public Function GetNativeProfile(fid As Integer) As MetTimeSeries
		Dim ob As Object = FeatureRow(fid)(sNativeProfile)
		If IsDBNull(ob) Then Return Nothing
		Return TryCast(ob, MetTimeSeries)
	End Function

	Public Sub SetNativeProfile(fid As Integer, tp As MetTimeSeries)
		FeatureRow(fid)(sNativeProfile) = tp
	End Sub

	''' <summary>
	''' For each station it writes the name, coordinates, data type, unit string, then one "time,
	''' value" line per native record from the event start time, and a blank line. Values are the
	''' unfiltered source values, without Ratio or unit conversion.
	''' </summary>
	Public Function ExportString() As String
		Dim sb As New StringBuilder
		For fid As Integer = 0 To FeatureCount - 1
			Dim pt As Point = Point(fid)
			sb.AppendLine(GetFeatureName(fid))
			sb.AppendLine(pt.ToCSString)
			sb.AppendLine(GetSourceTypeString(fid))
			sb.AppendLine(GetSourceUnitString(fid))
			Dim natProfile As MetTimeSeries = GetNativeProfile(fid)
			Dim times As List(Of DateTime) = Nothing
			Dim vals As List(Of Single) = Nothing
			If natProfile IsNot Nothing Then
				natProfile.GetCompleteTimeSeries(_eventLayer.StartTime, vals, times)
				For i As Integer = 0 To vals.Count - 1
					sb.AppendLine(times(i).ToString & ", " & vals(i).ToString)
				Next
			End If
			sb.AppendLine()
		Next
		Return sb.ToString
	End Function

#Region "Interface Implementations"
	ReadOnly Property CanProvideMinMax As Boolean = False Implements IAnimatingLayer.CanProvideMinMax
	ReadOnly Property IsMinProfile As Boolean = False Implements IAnimatingLayer.IsMinProfile
	ReadOnly Property IsMaxProfile As Boolean = False Implements IAnimatingLayer.IsMaxProfile
	ReadOnly Property CanAnimate As Boolean = True
	''' <summary>
	''' Index convention: -1 is the null profile, Integer.MaxValue is "Total Accumulated", and 0 up
	''' to the band count minus one selects a time band.
	''' </summary>
	ReadOnly Property CurrentProfileName As String
		Get
			EnsureDataLoaded()
			If _currentBandIndex = Integer.MaxValue Then Return "Total Accumulated"
			If _currentBandIndex < 0 OrElse _currentBandIndex >= _loadedBands.Count Then Return "None"
			Return _loadedBands(_currentBandIndex)
		End Get
	End Property
	''' <summary>
	''' Reads _loadedBands without triggering a load, so it depends on an earlier load.
	''' </summary>
	ReadOnly Property IsProfile As Boolean Implements IAnimatingLayer.IsProfile
		Get
			Return (_currentBandIndex >= 0 AndAlso _currentBandIndex < _loadedBands.Count)
		End Get
	End Property

	ReadOnly Property IsNullProfile As Boolean Implements IAnimatingLayer.IsNullProfile
		Get
			Return (_currentBandIndex = -1)
		End Get
	End Property

	Protected _currentBandIndex As Integer = 0
	Public Property CurrentProfileIndex As Integer
		Get
			Return _currentBandIndex
		End Get
		Set(ByVal value As Integer)
			' The value is not range-checked; an index outside the bands makes PlotRaster draw
			' nothing.
			_currentBandIndex = value
			OnCurrentBandChanged()
		End Set
	End Property

	Protected Overridable Sub OnCurrentBandChanged()
	End Sub

	''' <summary>
	''' Band labels are matched before the "Total Accumulated" name, and an unknown name leaves the
	''' index unchanged.
	''' </summary>
	Public Sub TrySetProfile(profile As String) Implements IAnimatingLayer.TrySetProfile
		Dim idx As Integer = _loadedBands.IndexOf(profile)
		If idx <> -1 Then
			CurrentProfileIndex = idx
		ElseIf profile = "Total Accumulated" Then
			SetToMaxProfile()          ''Total Accumulated
		End If
	End Sub

	Public Sub SetToMaxProfile() Implements IAnimatingLayer.SetToMaxProfile
		CurrentProfileIndex = Integer.MaxValue
	End Sub

	Public Sub SetToMinProfile() Implements IAnimatingLayer.SetToMinProfile
		CurrentProfileIndex = -1
	End Sub

	Public Function GetTimeSeries(pt As PointM, ByRef values() As Single, ByRef times() As DateTime) As Boolean Implements IMeteorologyLayer.GetTimeSeries
		Return False
	End Function

	''' <summary>
	''' Occurs when the global time-window has changed.
	''' </summary>
	''' <param name="startDt"></param>
	''' <param name="endDt"></param>
	''' <remarks></remarks>
	Public Sub AlertTimeWindowChanged(ByVal startDt As Date, ByVal endDt As Date) Implements IMeteorologyLayer.AlertTimeWindowChanged
		' On reload the new window is read from the event conditions, not from the parameters.
		_hasBeenLoaded = False
		EnsureDataLoaded()
	End Sub

	Public Property OverrideProjection As Geospatial.GDALAssist.Projection
#End Region

	''' <summary>
	''' The enum names become the keys in GetAllOptions.
	''' </summary>
	Public Enum GaugeMethod As Integer
		McCormack = 0
		ShapeMorph = 1
		Thiessen = 2
		InvDist = 3
		InvDistSq = 4
		Triangulation = 5
		TinRestrictedInvDistSq = 6
	End Enum

End Class
