''' <summary>
''' Describes one profile saved as a block of rows in an HDF5 dataset and reads it only when
''' GetProfile is called. The file, dataset, starting row, row count and station range are fixed at
''' construction. SetStationingOffset shifts both the reported first and last stations and any
''' profile loaded afterwards.
''' </summary>
Public Class SavedProfileInfo
    Implements IProfileInfo

    Private _filename As String
    Private _valuesDataset As String

    Private _pfStartIndex As Integer

    Private _firstStation As Single
    Private _lastStation As Single
    Private _stationOffset As Single = 0

    Private _Count As Integer
    Public ReadOnly Property Count As Integer Implements IProfileInfo.Count
        Get
            Return _Count
        End Get
    End Property

    Public ReadOnly Property FirstStation As Single Implements IProfileInfo.FirstStation
        Get
            ' The offset is added on every read, so the stored stations never change and a new
            ' offset replaces the previous one rather than adding to it.
            Return _firstStation + _stationOffset
        End Get
    End Property
    Public ReadOnly Property LastStation As Single Implements IProfileInfo.LastStation
        Get
            Return _lastStation + _stationOffset
        End Get
    End Property

    Public Sub New(startIndex As Integer, count As Integer,
                   firstStation As Single, lastStation As Single, filename As String, valuesDataset As String)
        _pfStartIndex = startIndex
        _Count = count
        _firstStation = firstStation
        _lastStation = lastStation
        _filename = filename
        _valuesDataset = valuesDataset
    End Sub

    Public Sub SetStationingOffset(offsetValue As Single) Implements IProfileInfo.SetStationingOffset
        _stationOffset = offsetValue
    End Sub

    Public Function GetProfile() As Profile Implements IProfileInfo.GetProfile
        Dim prof = New Profile(SharedData.LengthUnits, SharedData.LengthUnits)
        ' A zero count, a missing file or a missing dataset all give an empty profile, while an
        ' exception during reading gives Nothing, so callers must handle both results.
        If Count = 0 Then Return prof

        If IO.File.Exists(_filename) = False Then
            Return prof
        End If

        Try
            Using rd = New H5Assist.H5Reader(_filename)
                Dim pfva(0, 0) As Single
                Dim ds As String = _valuesDataset
                If rd.ExistsAsDataset(ds) Then
                    rd.ReadRows(ds, _pfStartIndex, Count, pfva)
                    prof.AddRange(pfva, 0, 1)
                End If
            End Using
            ' The offset is applied after reading, so the file data itself stays in unshifted
            ' stations.
            If _stationOffset <> 0 Then
                prof.AdjustStationing(_stationOffset)
            End If

            Return prof
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Overrides Function ToString() As String
        Return "(" & Count.ToString & " Points)"
    End Function

End Class
