' Reads and writes the upstream and downstream abutment profiles of each structure in HDF5. An
' attribute compound dataset stores the structure ID plus a start index and row count for each
' profile. Those point into one shared two-column values dataset. ReadCollection rebuilds the
' profiles and groups them by structure ID. WriteCollection takes an array indexed by structure
' ID, flattens it and packs all upstream rows before all downstream rows.
Imports H5Assist
Imports H5Assist.Identifiers

Namespace Structures
Public Class AbutmentData
	Private Const AttributesDatasetName As String = "Abutment Attributes"
	Private Const ProfilesDatasetName As String = "Abutment Data"
	Private Const StructIDColumn As String = "Structure ID"
	Private Const UpstreamStartColumn As String = "US Profile (Index)"
	Private Const UpstreamCountColumn As String = "US Profile (Count)"
	Private Const DownstreamStartColumn As String = "DS Profile (Index)"
	Private Const DownstreamCountColumn As String = "DS Profile (Count)"

	''' <summary>
	''' Either profile is Nothing when it was read from a file that has attributes but no values
	''' dataset.
	''' </summary>
	Public UpstreamProfile As Profile
	Public DownstreamProfile As Profile

	Public Sub New(usPf As Profile, dsPf As Profile)
		Me.UpstreamProfile = usPf
		Me.DownstreamProfile = dsPf
	End Sub


	''' <summary>
	''' Returns an empty dictionary when the attribute dataset is absent, but Nothing when any of
	''' the five columns cannot be read. Lists keep the file's row order within each structure ID.
	''' </summary>
	Public Shared Function ReadCollection(hr As H5Reader, h5Group As String) As Dictionary(Of Integer, List(Of AbutmentData))
		Dim abutmentMap As New Dictionary(Of Integer, List(Of AbutmentData))
		Dim attsDs As String = h5Group & "/" & AttributesDatasetName
		Dim valsDs As String = h5Group & "/" & ProfilesDatasetName
		If hr.ExistsAsDataset(attsDs) = False Then
			Return abutmentMap
		End If
		Dim cDs As CompoundDataset = hr.ReadCompoundDataset(attsDs)
		Dim structIDs() As Integer = cDs.GetColumn(Of Integer)(StructIDColumn)
		Dim usIndexes() As Integer = cDs.GetColumn(Of Integer)(UpstreamStartColumn)
		Dim usCounts() As Integer = cDs.GetColumn(Of Integer)(UpstreamCountColumn)
		Dim dsIndexes() As Integer = cDs.GetColumn(Of Integer)(DownstreamStartColumn)
		Dim dsCounts() As Integer = cDs.GetColumn(Of Integer)(DownstreamCountColumn)
		If structIDs Is Nothing OrElse usIndexes Is Nothing OrElse usCounts Is Nothing OrElse dsIndexes Is Nothing OrElse dsCounts Is Nothing Then
			Return Nothing
		End If
		Dim infoVals(,) As Single = Nothing
		Dim upProfs As List(Of Profile) = Nothing
		Dim dsProfs As List(Of Profile) = Nothing
		If hr.ExistsAsDataset(valsDs) Then
			hr.ReadDataset(valsDs, infoVals)
			' The i-th profile from each list is paired below with attribute row i.
			upProfs = Profile.FromInfoValues(infoVals, usIndexes, usCounts)
			dsProfs = Profile.FromInfoValues(infoVals, dsIndexes, dsCounts)
		End If
		For i As Integer = 0 To structIDs.Length - 1
			Dim structID As Integer = structIDs(i)
			Dim usProf As Profile = Nothing
			Dim dsProf As Profile = Nothing
			If upProfs IsNot Nothing Then
				usProf = upProfs(i)
			End If
			If dsProfs IsNot Nothing Then
				dsProf = dsProfs(i)
			End If
			Dim abd As New AbutmentData(usProf, dsProf)
			Dim abList As List(Of AbutmentData) = Nothing
			If abutmentMap.TryGetValue(structID, abList) = False Then
				abList = New List(Of AbutmentData)
				abutmentMap(structID) = abList
			End If
			abList.Add(abd)
		Next
		Return abutmentMap
	End Function


	''' <summary>
	''' The array index is the structure ID. Null or empty entries are allowed and write no rows.
	''' </summary>
	Public Shared Sub WriteCollection(hw As H5Writer, h5Group As String, abutmentMap As List(Of AbutmentData)())
		Dim attsDs As String = h5Group & "/" & AttributesDatasetName
		Dim valsDs As String = h5Group & "/" & ProfilesDatasetName
		Dim removeDatasets As Action =
			Sub()
				If hw.ExistsAsDataset(attsDs) Then
					hw.Delete(attsDs)
				End If
				If hw.ExistsAsDataset(valsDs) Then
					hw.Delete(valsDs)
				End If
			End Sub
		' With nothing to write, both datasets are deleted so that stale abutments are not read
		' back later.
		If abutmentMap.Length = 0 Then
			removeDatasets.Invoke()
			Return
		End If
		' Flattening in structure ID order is what the pfIndex walk at the end relies on to line
		' up rows with profiles.
		Dim abList As List(Of AbutmentData) = abutmentMap.
			Where(Function(p) p IsNot Nothing).
			SelectMany(Function(p) p).ToList
		If abList.Count = 0 Then
			removeDatasets.Invoke()
			Return
		End If

		If hw.ExistsAsGroup(h5Group) = False Then
			hw.CreateGroup(h5Group)
		End If

		Dim usProfs As List(Of Profile) = abList.Select(Function(p) p.UpstreamProfile).ToList
		Dim usInfoVals(,) As Single = Nothing
		Dim usIndexes() As Integer = Nothing
		Dim usCounts() As Integer = Nothing
		Profile.ToInfoValues(usProfs, usIndexes, usCounts, usInfoVals)
		Dim dsProfs As List(Of Profile) = abList.Select(Function(p) p.DownstreamProfile).ToList
		Dim dsInfoVals(,) As Single = Nothing
		Dim dsIndexes() As Integer = Nothing
		Dim dsCounts() As Integer = Nothing
		Profile.ToInfoValues(dsProfs, dsIndexes, dsCounts, dsInfoVals)

		' Downstream rows are stored after upstream rows, so their start indexes are shifted by
		' the end of the last upstream block. For example, a last upstream index of 5 with count 3
		' shifts a downstream index of 0 to 8.
		Dim lenn As Integer = 0
		If usIndexes.Length > 0 Then
			lenn = usIndexes.Last + usCounts.Last
		End If
		For i As Integer = 0 To dsIndexes.Count - 1
			dsIndexes(i) += lenn
		Next
		Dim usRows As Integer = usInfoVals.GetLength(0)
		Dim dsRows As Integer = dsInfoVals.GetLength(0)
		' Upstream rows fill the combined array first and downstream rows follow, matching the
		' shifted indexes.
		Dim allInfoVals(usRows + dsRows - 1, 1) As Single
		For i As Integer = 0 To usRows - 1
			allInfoVals(i, 0) = usInfoVals(i, 0)
			allInfoVals(i, 1) = usInfoVals(i, 1)
		Next
		For i As Integer = 0 To dsRows - 1
			allInfoVals(i + usRows, 0) = dsInfoVals(i, 0)
			allInfoVals(i + usRows, 1) = dsInfoVals(i, 1)
		Next
		If allInfoVals.GetLength(0) > 0 Then
			hw.WriteArray(valsDs, allInfoVals)
		End If

		Dim ctd As New CompoundTypeDefinition
		ctd.AddField(Of Integer)(StructIDColumn)
		ctd.AddField(Of Integer)(UpstreamStartColumn)
		ctd.AddField(Of Integer)(UpstreamCountColumn)
		ctd.AddField(Of Integer)(DownstreamStartColumn)
		ctd.AddField(Of Integer)(DownstreamCountColumn)
		hw.Create1DCompoundDataset(attsDs, 10, ctd)
		Dim pfIndex As Integer = 0
		' Null and empty entries are skipped here just as they were dropped when flattening, so
		' pfIndex stays aligned with the profile arrays and ends at abList.Count.
		For structID As Integer = 0 To abutmentMap.Length - 1
			abList = abutmentMap(structID)
			If Global.Utility.Extensions.IListExtensions.IsNullOrEmpty(abList) Then Continue For
			For i As Integer = 0 To abList.Count - 1
				Dim abd As AbutmentData = abList(i)
				hw.AddCompoundElement(attsDs, {structID, usIndexes(pfIndex), usCounts(pfIndex), dsIndexes(pfIndex), dsCounts(pfIndex)})
				pfIndex += 1
			Next
		Next
	End Sub


End Class
End Namespace
