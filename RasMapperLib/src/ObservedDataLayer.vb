' Reads observed stage, flow and rating-curve data from an event-conditions HDF5 file, and
' prepares that data for a computation. Each of the Stage, Flow and Rating Curves groups holds an
' Attributes compound table with Type, Name and Dataset columns. Those rows are cached lazily the
' first time any public reader runs. Readers then match a name against the cache and open the file
' again to parse the referenced dataset, returning Nothing when results are absent or no entry
' matches. PrepareForComputations works per subgroup: it clips time series to the plan window and
' rewrites them, fills empty paired-data tables, and skips constant data.
Imports H5Assist
Imports H5Assist.Identifiers
Imports Utility.Extensions
Imports Utility.Progress

Public Class ObservedDataLayer

#Region "Constants"
	Public Const HDFGroupName As String = "/Event Conditions/Observed Data"

	Public Const StageGroupName As String = "/Event Conditions/Observed Data/Stage"
	Public Const FlowGroupName As String = "/Event Conditions/Observed Data/Flow"
	Public Const RCGroupName As String = "/Event Conditions/Observed Data/Rating Curves"
	''' <summary>
	''' Value of a group's "Data Type" attribute that selects the time-series branch in
	''' PrepareForComputations.
	''' </summary>
	Private Const sTimeSeries As String = "Time Series"
#End Region

#Region "ObservedDataEntry Class"
	''' <summary>
	''' One row of a group's Attributes table; Dataset holds the full HDF5 path (group path plus the
	''' stored relative name), not the bare name found in the file.
	''' </summary>
	Private Class ObservedDataEntry
		Public Type As String
		Public Name As String
		Public Dataset As String

		Public Sub New(type As String, name As String, hdfPath As String)
			Me.Type = type
			Me.Name = name
			Me.Dataset = hdfPath
		End Sub
	End Class
#End Region

#Region "Fields"
	Public EventConditions As RASEventConditions

	''' <summary>
	''' The three caches are filled together, and _stageEntries being Nothing is the only signal
	''' that loading has not happened yet.
	''' </summary>
	Private _stageEntries As List(Of ObservedDataEntry)
	Private _flowEntries As List(Of ObservedDataEntry)
	Private _rcEntries As List(Of ObservedDataEntry)
#End Region

#Region "Constructor"
	Public Sub New(ec As RASEventConditions)
		Me.EventConditions = ec
	End Sub
#End Region

#Region "Properties"
	Public ReadOnly Property Results As RASResults
		Get
			Return EventConditions.Results
		End Get
	End Property

	Public ReadOnly Property SourceFilename As String
		Get
			Return EventConditions.SourceFilename
		End Get
	End Property
#End Region

#Region "Methods"
	''' <summary>
	''' Loads at most once per instance; after that the cached lists are reused, so later changes to
	''' the Attributes tables are not seen here.
	''' </summary>
	Private Sub EnsureObservedEntriesLoaded()
		If Me._stageEntries Is Nothing Then
			LoadObservedEntries()
		End If
	End Sub
	''' <summary>
	''' The lists are created before the existence check, so a missing source file leaves three
	''' empty lists rather than Nothing, and loading is not retried.
	''' </summary>
	Private Sub LoadObservedEntries()
		Me._stageEntries = New List(Of ObservedDataEntry)()
		Me._flowEntries = New List(Of ObservedDataEntry)()
		Me._rcEntries = New List(Of ObservedDataEntry)()
		If Me.EventConditions.SourceFileExists Then
			Using hr As New H5Reader(SourceFilename)

				ObservedDataLayer.LoadFolder(hr, StageGroupName, _stageEntries)
				ObservedDataLayer.LoadFolder(hr, FlowGroupName, _flowEntries)
				ObservedDataLayer.LoadFolder(hr, RCGroupName, _rcEntries)

			End Using
		End If
	End Sub
	''' <summary>
	''' A group without an Attributes dataset adds nothing; entries is appended to, never replaced.
	''' </summary>
	Private Shared Sub LoadFolder(hr As H5Reader, folder As String, entries As List(Of ObservedDataEntry))
		If hr.ExistsAsGroup(folder) Then
			Dim atrPath As String = folder & "/Attributes"
			If hr.ExistsAsDataset(atrPath) Then
				ObservedDataLayer.LoadEntries(hr.ReadCompoundDataset(atrPath), folder, entries)
			End If
		End If
	End Sub
	''' <summary>
	''' Columns are paired by index and the loop length comes from types, so names and datasets must
	''' be at least as long. If any column is Nothing, no entries are added. Example: folder
	''' ".../Stage" with Dataset "G1" yields ".../Stage/G1".
	''' </summary>
	Private Shared Sub LoadEntries(ds As CompoundDataset, folder As String, entries As List(Of ObservedDataEntry))
		Dim types() As String = ds.GetColumn(Of String)("Type")
		Dim names() As String = ds.GetColumn(Of String)("Name")
		Dim datasets() As String = ds.GetColumn(Of String)("Dataset")
		If types IsNot Nothing AndAlso names IsNot Nothing AndAlso datasets IsNot Nothing Then
			For i As Integer = 0 To types.Length - 1
				entries.Add(New ObservedDataEntry(types(i), names(i), folder & "/" & datasets(i)))
			Next
		End If
	End Sub

	''' <summary>
	''' Every public reader follows the same steps: return Nothing if results are not available,
	''' make sure the cache is loaded, then delegate to a private lookup.
	''' </summary>
	Public Function TryReadRefICPointStage(name As String) As MetTimeSeries
		If Results Is Nothing Then Return Nothing
		EnsureObservedEntriesLoaded()
		Return TryReadRefICPointData(name, _stageEntries)
	End Function
	Private Function TryReadRefICPointData(name As String, entries As List(Of ObservedDataEntry)) As MetTimeSeries
		' FirstOrDefault means the first matching row wins when a name appears more than once.
		Dim e As ObservedDataEntry = entries.FirstOrDefault(Function(t) t.Name = name)
		If e Is Nothing Then
			Return Nothing
		Else
			' A fresh reader is opened for each lookup and is closed by Using after parsing.
			Using hr As New H5Reader(SourceFilename)
				Return MetParser.LoadProcessedTimeSeriesData(hr, e.Dataset, False, Nothing)
			End Using
		End If
	End Function

	Public Function TryReadRefBCLineStage(name As String) As MetTimeSeries
		If Results Is Nothing Then Return Nothing
		EnsureObservedEntriesLoaded()
		Return TryReadRefBCLineData(name, _stageEntries)
	End Function
	Public Function TryReadRefBCLineFlow(name As String) As MetTimeSeries
		If Results Is Nothing Then Return Nothing
		EnsureObservedEntriesLoaded()
		Return TryReadRefBCLineData(name, _flowEntries)
	End Function
	Public Function TryReadRefBCLineRatingCurve(name As String) As MetPairedData
		If Results Is Nothing Then Return Nothing
		EnsureObservedEntriesLoaded()
		Return TryReadRefBCLinePairedData(name, _rcEntries)
	End Function
	''' <summary>
	''' Always returns two elements, stage first and flow second; either may be Nothing when that
	''' kind of entry is missing.
	''' </summary>
	Public Function TryReadRefBCLineTS(name As String) As List(Of MetTimeSeries)
		If Results Is Nothing Then Return Nothing
		EnsureObservedEntriesLoaded()
		Return New List(Of MetTimeSeries) From {TryReadRefBCLineData(name, _stageEntries), TryReadRefBCLineData(name, _flowEntries)}
	End Function
	Private Function TryReadRefBCLineData(name As String, entries As List(Of ObservedDataEntry)) As MetTimeSeries
		Dim e As ObservedDataEntry = entries.FirstOrDefault(Function(t) t.Name = name)
		If e Is Nothing Then
			Return Nothing
		Else
			Using hr As New H5Reader(SourceFilename)
				Return MetParser.LoadProcessedTimeSeriesData(hr, e.Dataset, False, Nothing)
			End Using
		End If
	End Function
	Private Function TryReadRefBCLinePairedData(name As String, entries As List(Of ObservedDataEntry)) As MetPairedData
		Dim e As ObservedDataEntry = entries.FirstOrDefault(Function(t) t.Name = name)
		If e Is Nothing Then
			Return Nothing
		Else
			Using hr As New H5Reader(SourceFilename)
				Return MetParser.LoadProcessedPairedData(hr, e.Dataset, False, Nothing)
			End Using
		End If
	End Function

	Public Function TryReadCrossSectionStage(riv As String, rch As String, rs As String) As MetTimeSeries
		If Results Is Nothing Then Return Nothing
		EnsureObservedEntriesLoaded()
		Return TryReadCrossSectionData(riv, rch, rs, _stageEntries)
	End Function
	Public Function TryReadCrossSectionFlow(riv As String, rch As String, rs As String) As MetTimeSeries
		If Results Is Nothing Then Return Nothing
		EnsureObservedEntriesLoaded()
		Return TryReadCrossSectionData(riv, rch, rs, _flowEntries)
	End Function
	Public Function TryReadCrossSectionRatingCurve(riv As String, rch As String, rs As String) As MetPairedData
		If Results Is Nothing Then Return Nothing
		EnsureObservedEntriesLoaded()
		Return TryReadCrossSectionPairedData(riv, rch, rs, _rcEntries)
	End Function
	Public Function TryReadCrossSectionTS(riv As String, rch As String, rs As String) As List(Of MetTimeSeries)
		If Results Is Nothing Then Return Nothing
		EnsureObservedEntriesLoaded()
		Return New List(Of MetTimeSeries) From {TryReadCrossSectionData(riv, rch, rs, _stageEntries), TryReadCrossSectionData(riv, rch, rs, _flowEntries)}
	End Function
	Private Function TryReadCrossSectionData(riv As String, rch As String, rs As String, entries As List(Of ObservedDataEntry)) As MetTimeSeries
		' Cross-section entries are keyed by the composite name "river, reach (station)"; riv "A",
		' rch "B", rs "100" gives "A, B (100)", which must equal the Name column exactly.
		Dim s As String = riv & ", " & rch & " (" & rs & ")"
		Dim e As ObservedDataEntry = entries.FirstOrDefault(Function(t) t.Name = s)
		If e Is Nothing Then
			Return Nothing
		Else
			Using hr As New H5Reader(SourceFilename)
				Return MetParser.LoadProcessedTimeSeriesData(hr, e.Dataset, False, Nothing)
			End Using
		End If
	End Function
	Private Function TryReadCrossSectionPairedData(riv As String, rch As String, rs As String, entries As List(Of ObservedDataEntry)) As MetPairedData
		Dim s As String = riv & ", " & rch & " (" & rs & ")"
		Dim e As ObservedDataEntry = entries.FirstOrDefault(Function(t) t.Name = s)
		If e Is Nothing Then
			Return Nothing
		Else
			Using hr As New H5Reader(SourceFilename)
				Return MetParser.LoadProcessedPairedData(hr, e.Dataset, False, Nothing)
			End Using
		End If
	End Function

	''' <summary>
	''' Returns False only when the source file is missing or results are not initialized. When the
	''' observed-data root group is absent, it returns True without changes, and it also returns
	''' True after per-group errors.
	''' </summary>
	Public Function PrepareForComputations(prog As ProgressReporter) As Boolean

		If Not EventConditions.SourceFileExists Then
			prog.ReportWarning("Source file " & EventConditions.SourceFilename.InDoubleQuotes & " does not exist.")
			Return False
		End If
		If EventConditions.Results Is Nothing Then
			prog.ReportError("Results file " & EventConditions.SourceFilename.InDoubleQuotes & " not initialized.")
			Return False
		End If
		' The simulation window used to clip each observed time series.
		Dim startTime As DateTime = Results.PlanAttributes.StartTime
		Dim endTime As DateTime = Results.PlanAttributes.EndTime

		Using hw As New H5Writer(SourceFilename)
			If Not hw.ExistsAsGroup(HDFGroupName) Then Return True

			' Visits every subgroup under the root, not only the three known ones; each group's
			' own "Data Type" attribute picks how it is handled.
			For Each groupName As String In hw.GetGroupNames(HDFGroupName)
				Dim groupPath As String = HDFGroupName & "/" & groupName
				Dim entries As List(Of ObservedDataEntry) = New List(Of ObservedDataEntry)
				LoadFolder(hw, groupPath, entries)
				Dim dataType As String = hw.TryReadStringAttributeScalar(groupPath, "Data Type", "")
				If dataType = sTimeSeries Then

					' The parsed list is index-aligned with entries, so mts(i) belongs to
					' entries(i); a Nothing element leaves its dataset untouched.
					Dim mts As List(Of MetTimeSeries) = MetParser.TryParsePointTimeSeries(hw, entries.Select(Function(entry) entry.Dataset).ToList, prog)
					For i As Integer = 0 To mts.Count - 1
						Dim ts As MetTimeSeries = mts(i)
						If ts IsNot Nothing Then
							Dim entry As ObservedDataEntry = entries(i)
							Dim vals As List(Of Single) = Nothing
							Dim times As List(Of Date) = Nothing
							ts.GetTimeSeries(startTime, endTime, vals, times)
							' A series with no samples inside the window has its dataset deleted
							' rather than rewritten as an empty table.
							If times Is Nothing OrElse times.Count = 0 Then
								prog.ReportMessage("No observed data found for " & entry.Name & " within this time-window.", MessageType.Warning)
								hw.Delete(entry.Dataset)
								Continue For
							End If
							Dim strTimes() As String = times.Select(Function(dt) Utility.DSS.ConvertToDSSDateTime(dt)).ToArray
							' Simulation Time is measured in days after the start; a sample 6
							' hours after startTime gives 0.25.
							Dim dblTimes() As Double = times.Select(Function(dt) dt.Subtract(startTime).TotalDays).ToArray
							' The original dataset is moved aside so a new one can be created at
							' the same path. Its attributes are copied back afterwards and the
							' temporary copy is deleted.
							hw.Rename(entry.Dataset, "tmp")
							Dim ctd As New CompoundTypeDefinition
							' The Date field width is the longest formatted string, so no date
							' text is cut off.
							ctd.AddStringField("Date", strTimes.Max(Function(dt) dt.Length))
							ctd.AddField(Of Double)("Simulation Time")
							ctd.AddField(Of Single)("Value")
							hw.Create1DCompoundDataset(entry.Dataset, vals.Count, ctd)
							Using cw As New CompoundWriter(hw, entry.Dataset, vals.Count)
								cw.WriteColumn(0, strTimes)
								cw.WriteColumn(Of Double)(1, dblTimes)
								cw.WriteColumn(Of Single)(2, vals.ToArray)
							End Using
							hw.CopyAttributesTo("tmp", entry.Dataset)
							hw.Delete("tmp")
							' Units and type are written after the attribute copy, so the parsed
							' values are what the dataset carries.
							hw.WriteAttribute(entry.Dataset, "Data Units", ts.UnitString)
							hw.WriteAttribute(entry.Dataset, "Data Type", ts.DataType)
						End If
					Next

				ElseIf dataType = "Paired Data" Then

					Dim mpd As List(Of MetPairedData) = MetParser.TryParsePointPairedData(hw, entries.Select(Function(t) t.Dataset).ToList, prog)
					For i As Integer = 0 To mpd.Count - 1
						Dim pd As MetPairedData = mpd(i)
						If pd IsNot Nothing Then
							Dim entry As ObservedDataEntry = entries(i)
							' Dimension 0 is the row count, and only zero-row tables are filled,
							' so existing pairs are kept. The units attribute is written either
							' way.
							Dim currentCount As Long = hw.GetDatasetDimensions(entry.Dataset)(0)
							If currentCount = 0 Then
								Using ctw As New CompoundWriter(hw, entry.Dataset, pd.TotalCount)
									ctw.WriteColumn(Of Single)(0, pd.XValues.ToArray)
									ctw.WriteColumn(Of Single)(1, pd.YValues.ToArray)
								End Using
							End If
							hw.WriteAttribute(entry.Dataset, "Column Data Units", New String() {pd.XUnitString, pd.YUnitString})
						End If
					Next

				ElseIf dataType = "Constant" Then

					' Constant data needs no preparation.
					Continue For

				Else
					' An unknown type is reported, but the loop goes on and the method still
					' returns True.
					prog.ReportError(dataType.InSingleQuotes & " data type not recognized.")
				End If
			Next
		End Using

		Return True
	End Function
#End Region

End Class
