' Reads and writes per-structure pier records in an HDF5 group as two datasets: a compound
' attribute table with one row per pier, and a two-column Single array holding the points of every
' pier's upstream and downstream profile. Each attribute row stores its structure ID, stations and
' debris settings, plus a start index and a count for each profile into that shared array.
' ReadCollection rebuilds the profiles from those index pairs and groups piers by structure ID.
' WriteCollection flattens piers from an array indexed by structure ID, packs all upstream
' profiles first and downstream profiles after, and writes matching rows in the same order.
Imports H5Assist
Imports Utility.Extensions

Namespace Structures
    Public Class PierData

        ''' <summary>
        ''' These dataset and column names define the file layout, and both ReadCollection and
        ''' WriteCollection use them, so a written file reads back only while they stay the same.
        ''' </summary>
        Private Const AttributesDatasetName = "Pier Attributes"
        Private Const ProfilesDatasetName = "Pier Data"
        Private Const StructIDColumn = "Structure ID"
        Private Const UpstreamStartColumn = "US Profile (Index)"
        Private Const UpstreamCountColumn = "US Profile (Count)"
        Private Const DownstreamStartColumn = "DS Profile (Index)"
        Private Const DownstreamCountColumn = "DS Profile (Count)"
        Private Const USStationColumn = "US Station"
        Private Const DSStationColumn = "DS Station"
        Private Const UseDebrisColumn = "Use Debris"
        Private Const DebrisWidthColumn = "Debris Width"
        Private Const DebrisHeightColumn = "Debris Height"

        '''<summary>Profile of the last (upstream) cell crossed by the profile line.</summary>
        Private _upstreamProfile As Profile
        '''<summary>Profile of the last (downstream) cell crossed by the profile line.</summary>
        Private _downstreamProfile As Profile

        ''' <summary>
        ''' Stations and debris settings are public fields, while the profiles stay private behind
        ''' copying properties.
        ''' </summary>
        Public UpstreamStation As Single
        Public DownstreamStation As Single

        ''' <summary>
        ''' Builds a fresh Profile from the stored one, so callers who edit the result leave this
        ''' pier unchanged. When no profile was given, it returns an empty Profile rather than
        ''' Nothing.
        ''' </summary>
        Public ReadOnly Property UpstreamProfile As Profile
            Get
                Dim pfile = New Profile()
                If _upstreamProfile IsNot Nothing Then pfile.AddRange(_upstreamProfile)
                Return pfile
            End Get
        End Property

        Public ReadOnly Property DownstreamProfile As Profile
            Get
                Dim pfile = New Profile()
                If _downstreamProfile IsNot Nothing Then pfile.AddRange(_downstreamProfile)
                Return pfile
            End Get
        End Property

        Public UseDebris As Boolean
        Public DebrisWidth As Single
        Public DebrisHeight As Single

        ''' <summary>
        ''' Either profile may be Nothing, and the properties then report an empty Profile.
        ''' </summary>
        Public Sub New(ByVal usStation As Single, ByVal dsStation As Single, ByVal useDeb As Boolean, ByVal debWd As Single, ByVal debHt As Single, ByVal usPf As Profile, ByVal dsPf As Profile)
            Me.UpstreamStation = usStation
            Me.DownstreamStation = dsStation
            Me.UseDebris = useDeb
            Me.DebrisWidth = debWd
            Me.DebrisHeight = debHt
            Me._upstreamProfile = usPf
            Me._downstreamProfile = dsPf
        End Sub

        Public Shared Function ReadCollection(ByVal hr As H5Assist.H5Reader, ByVal h5Group As String) As Dictionary(Of Integer, List(Of PierData))
            ' Read in structure->wall map
            ' use group attributes to interpret file output
            ' looks like
            ' struct ID -> startIndex, count
            ' struct ID -> startIndex2, count2

            Dim map As New Dictionary(Of Integer, List(Of PierData))

            Dim aGroup = h5Group & "/" & AttributesDatasetName
            Dim dGroup = h5Group & "/" & ProfilesDatasetName

            ' A missing attribute dataset gives an empty map, but a missing column below gives
            ' Nothing, so callers must handle both results.
            If Not hr.ExistsAsDataset(aGroup) Then Return map
            ' Look for profile datasets
            Dim propDS = hr.ReadCompoundDataset(aGroup)

            ' Must have structure IDs...
            Dim structIDs As Integer() = propDS.GetColumn(Of Integer)(StructIDColumn)
            If structIDs Is Nothing Then Return Nothing

            Dim upstreamStarts As Integer() = propDS.GetColumn(Of Integer)(UpstreamStartColumn)
            If upstreamStarts Is Nothing Then Return Nothing

            Dim upstreamCounts As Integer() = propDS.GetColumn(Of Integer)(UpstreamCountColumn)
            If upstreamCounts Is Nothing Then Return Nothing

            Dim dnstreamStarts As Integer() = propDS.GetColumn(Of Integer)(DownstreamStartColumn)
            If dnstreamStarts Is Nothing Then Return Nothing

            Dim dnstreamCounts As Integer() = propDS.GetColumn(Of Integer)(DownstreamCountColumn)
            If dnstreamCounts Is Nothing Then Return Nothing

            Dim usStations As Single() = propDS.GetColumn(Of Single)(USStationColumn)
            If usStations Is Nothing Then Return Nothing

            Dim dsStations As Single() = propDS.GetColumn(Of Single)(DSStationColumn)
            If dsStations Is Nothing Then Return Nothing

            Dim useDebrisFlags As Boolean() = propDS.GetColumn(Of Boolean)(UseDebrisColumn)
            If useDebrisFlags Is Nothing Then Return Nothing

            Dim debrisWidths As Single() = propDS.GetColumn(Of Single)(DebrisWidthColumn)
            If debrisWidths Is Nothing Then Return Nothing

            Dim debrisHeights As Single() = propDS.GetColumn(Of Single)(DebrisHeightColumn)
            If debrisHeights Is Nothing Then Return Nothing

            'Read profile data
            Dim allUslines As Single(,) = Nothing
            Dim usProfiles As List(Of Profile) = Nothing
            Dim dnProfiles As List(Of Profile) = Nothing
            ' The profile dataset is optional, and without it every pier gets Nothing profiles.
            ' The upstream and downstream index pairs both point into this one array, which is how
            ' WriteCollection lays it out.
            If hr.ExistsAsDataset(dGroup) Then
                hr.ReadDataset(dGroup, allUslines)
                usProfiles = Profile.FromInfoValues(allUslines, upstreamStarts, upstreamCounts)
                dnProfiles = Profile.FromInfoValues(allUslines, dnstreamStarts, dnstreamCounts)
            End If

            ' Every column array is indexed by the same i as structIDs. Rows are grouped by
            ' Structure ID in file order, and rows sharing an ID append to one list, so a
            ' structure's piers keep their stored order.
            For i As Integer = 0 To structIDs.Length - 1
                Dim structID As Integer = structIDs(i)
                Dim usStation As Single = usStations(i)
                Dim dsStation As Single = dsStations(i)
                Dim useDeb As Boolean = useDebrisFlags(i)
                Dim debWidth As Single = debrisWidths(i)
                Dim debHeight As Single = debrisHeights(i)
                Dim usProf As Profile = Nothing
                Dim dnProf As Profile = Nothing
                If usProfiles IsNot Nothing Then
                    usProf = usProfiles(i)
                End If
                If dnProfiles IsNot Nothing Then
                    dnProf = dnProfiles(i)
                End If
                Dim pier As New PierData(usStation, dsStation, useDeb, debWidth, debHeight, usProf, dnProf)

                Dim list As List(Of PierData) = Nothing
                If Not map.TryGetValue(structID, list) Then
                    list = New List(Of PierData)
                    map(structID) = list
                End If
                list.Add(pier)
            Next

            Return map
        End Function

        ''' <summary>
        ''' pierMap is indexed by structure ID. Entries that are Nothing or empty are skipped but
        ''' still use up an ID, so the written IDs match array positions.
        ''' </summary>
        Public Shared Sub WriteCollection(ByVal hw As H5Writer, ByVal h5Group As String, ByVal pierMap As List(Of PierData)())
            Dim aGroup = h5Group & "/" & AttributesDatasetName
            Dim dGroup = h5Group & "/" & ProfilesDatasetName
            Dim deleteProfileDatasets = Sub()
                                            If hw.ExistsAsDataset(aGroup) Then
                                                hw.Delete(aGroup)
                                            End If
                                            If hw.ExistsAsDataset(dGroup) Then
                                                hw.Delete(dGroup)
                                            End If
                                        End Sub
            ' With no piers at all, any existing datasets are deleted so that stale data does not
            ' remain in the file.
            If pierMap.Length = 0 Then
                deleteProfileDatasets()
                Return
            End If

            ' allPiers flattens in the same order that the attribute loop below visits piers, so
            ' position propID in the profile index arrays matches the row being written.
            Dim allPiers = pierMap.
            Where(Function(lst) lst IsNot Nothing).
            SelectMany(Function(lst) lst).
            ToList

            If allPiers.Count = 0 Then
                deleteProfileDatasets()
                Return
            End If

            If Not hw.ExistsAsGroup(h5Group) Then
                hw.CreateGroup(h5Group)
            End If

            'Write all Profiles
            ' Create take upstream profile and downstream profile and write to a single dataset
            Dim usLines As Single(,) = Nothing
            Dim usProfileStarts As Integer() = Nothing
            Dim usProfileCounts As Integer() = Nothing
            ' Going through the properties gives an empty Profile instead of Nothing for piers
            ' that have none, so ToInfoValues never receives Nothing.
            Profile.ToInfoValues(allPiers.Select(Function(s) s.UpstreamProfile).ToList(), usProfileStarts, usProfileCounts, usLines)

            Dim dsLines As Single(,) = Nothing
            Dim dsProfileStarts As Integer() = Nothing
            Dim dsProfileCounts As Integer() = Nothing
            Profile.ToInfoValues(allPiers.Select(Function(s) s.DownstreamProfile).ToList(), dsProfileStarts, dsProfileCounts, dsLines)

            ' offset the downstream profile starts
            Dim offset As Integer = 0
            ' Downstream starts are shifted past the upstream block, because downstream rows are
            ' appended after upstream rows in allLines. For example, upstream profiles of 3 and 2
            ' points give starts 0,3 and counts 3,2, so offset is 3+2=5 and downstream starts 0,4
            ' become 5,9.
            If usProfileStarts.Length > 0 Then
                offset = usProfileStarts.Last + usProfileCounts.Last
            End If
            For i As Integer = 0 To dsProfileStarts.Length - 1
                dsProfileStarts(i) += offset
            Next

            ' write all the profile elevations to a single dataset
            Dim nUslines = usLines.GetLength(0)
            Dim nDslines = dsLines.GetLength(0)
            ' Each row has two columns, matching the Single(,) layout that ReadCollection passes
            ' to Profile.FromInfoValues.
            Dim allLines = New Single(nUslines + nDslines - 1, 1) {}
            For i As Integer = 0 To nUslines - 1
                allLines(i, 0) = usLines(i, 0)
                allLines(i, 1) = usLines(i, 1)
            Next
            For i As Integer = 0 To nDslines - 1
                allLines(i + nUslines, 0) = dsLines(i, 0)
                allLines(i + nUslines, 1) = dsLines(i, 1)
            Next
            ' An empty array is not written, so the profile dataset is created only when at least
            ' one point exists.
            If allLines.GetLength(0) > 0 Then
                hw.WriteArray(dGroup, allLines)
            End If

            ' Create table with structure IDs, xs positions, and profile references
            Dim propToWrite As H5Assist.Identifiers.CompoundTypeDefinition = New H5Assist.Identifiers.CompoundTypeDefinition()

            ' The field order must match the order of values passed to AddCompoundElement below.
            propToWrite.AddField(Of Integer)(StructIDColumn)
            propToWrite.AddField(Of Single)(USStationColumn)
            propToWrite.AddField(Of Single)(DSStationColumn)
            propToWrite.AddField(Of Boolean)(UseDebrisColumn)
            propToWrite.AddField(Of Single)(DebrisWidthColumn)
            propToWrite.AddField(Of Single)(DebrisHeightColumn)
            propToWrite.AddField(Of Integer)(UpstreamStartColumn)
            propToWrite.AddField(Of Integer)(UpstreamCountColumn)
            propToWrite.AddField(Of Integer)(DownstreamStartColumn)
            propToWrite.AddField(Of Integer)(DownstreamCountColumn)

            hw.Create1DCompoundDataset(aGroup, 10, propToWrite)

            Dim propID As Integer = 0
            ' structID is the array index written as the Structure ID. propID counts only piers in
            ' non-empty lists, which keeps it aligned with allPiers.
            For structID As Integer = 0 To pierMap.Length - 1
                Dim pierList As List(Of PierData) = pierMap(structID)
                If pierList.IsNullOrEmpty Then Continue For
                For j As Integer = 0 To pierList.Count - 1
                    Dim strData As PierData = pierList(j)
                    hw.AddCompoundElement(aGroup, {
                                          structID,
                                          strData.UpstreamStation,
                                          strData.DownstreamStation,
                                          strData.UseDebris,
                                          strData.DebrisWidth,
                                          strData.DebrisHeight,
                                          usProfileStarts(propID),
                                          usProfileCounts(propID),
                                          dsProfileStarts(propID),
                                          dsProfileCounts(propID)})
                    propID += 1
                Next
            Next

        End Sub

    End Class
End Namespace
