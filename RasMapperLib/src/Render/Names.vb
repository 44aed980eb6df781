Imports System.IO
Imports H5Assist

Namespace Render
''' <summary>
''' A class used to remember and access the hdf path names of results datasets.
''' </summary>
Public Class Names
    ''' <summary>
    ''' Each row field goes with the Max or Min dataset name above it. Per-profile datasets use the
    ''' profile index itself as the row.
    ''' </summary>
    Public Max1D As String
    Public Max1DRow As Integer
    Public MaxSA As String
    Public MaxSARow As Integer
    Public Max2D As List(Of String)
    Public Max2DRow As Integer

    Public Min1D As String
    Public Min1DRow As Integer
    Public MinSA As String
    Public MinSARow As Integer
    Public Min2D As List(Of String)
    Public Min2DRow As Integer

    Public Profile1D As String
    Public ProfileSA As String
    Public Profile2D As List(Of String)

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Boolean indexing, of which there are three cases: profile index >= 0 AND less than the profile count, the profile index is pfmax, the profile index is pfmin.
    ''' </summary>
    ''' <param name="pfIndex">A special profile index value. We use Integer.MaxValue and Integer.MinValue to indicate that this is the maximum and minimum result value array, respectively.</param>
    Public Sub Get1D(pfIndex As Integer, ByRef dataset As String, Optional ByRef row As Integer = 0)
        ' Any value other than Integer.MaxValue or Integer.MinValue, negatives included, selects
        ' the per-profile dataset with row = pfIndex, without a range check.
        If pfIndex = Integer.MaxValue Then
            dataset = Me.Max1D
            row = Max1DRow
            Return
        End If
        If pfIndex = Integer.MinValue Then
            dataset = Me.Min1D
            row = Min1DRow
            Return
        End If
        dataset = Me.Profile1D
        row = pfIndex
        Return
    End Sub

    ''' <summary>
    ''' Boolean indexing, of which there are three cases: profile index >= 0 AND less than the profile count, the profile index is pfmax, the profile index is pfmin.
    ''' </summary>
    ''' <param name="pfIndex">A special profile index value. We use Integer.MaxValue and Integer.MinValue to indicate that this is the maximum and minimum result value array, respectively.</param>
    Public Sub GetSA(pfIndex As Integer, ByRef dataset As String, ByRef row As Integer)
        If pfIndex = Integer.MaxValue Then
            dataset = Me.MaxSA
            row = MaxSARow
            Return
        End If
        If pfIndex = Integer.MinValue Then
            dataset = Me.MinSA
            row = MinSARow
            Return
        End If
        dataset = Me.ProfileSA
        row = pfIndex
        Return
    End Sub

    ''' <summary>
    ''' Boolean indexing, of which there are three cases: profile index >= 0 AND less than the profile count, the profile index is pfmax, the profile index is pfmin.
    ''' </summary>
    ''' <param name="pfIndex">A special profile index value. We use Integer.MaxValue and Integer.MinValue to indicate that this is the maximum and minimum result value array, respectively.</param>
    Public Sub Get2D(pfIndex As Integer, ByRef datasets As List(Of String), Optional ByRef row As Integer = 0)
        If pfIndex = Integer.MaxValue Then
            datasets = Me.Max2D
            row = Max2DRow
            Return
        End If
        If pfIndex = Integer.MinValue Then
            datasets = Me.Min2D
            row = Min2DRow
            Return
        End If
        datasets = Me.Profile2D
        row = pfIndex
        Return
    End Sub

    Public Sub Validate(filename As String)
        If Not File.Exists(filename) Then
            ' A missing file clears every name, so later Get calls return Nothing. Row fields are
            ' left as they are.
            Max1D = Nothing : MaxSA = Nothing : Max2D = Nothing : Min1D = Nothing : MinSA = Nothing : Min2D = Nothing
            Profile1D = Nothing : ProfileSA = Nothing : Profile2D = Nothing
            Return
        End If

        Using h5r = New H5Reader(filename)
            ' Each name is checked on its own, and only the missing ones are cleared.
            ValidateInternal(h5r, Max1D)
            ValidateInternal(h5r, MaxSA)
            ValidateInternal(h5r, Max2D)
            ValidateInternal(h5r, Min1D)
            ValidateInternal(h5r, MinSA)
            ValidateInternal(h5r, Min2D)
            ValidateInternal(h5r, Profile1D)
            ValidateInternal(h5r, ProfileSA)
            ValidateInternal(h5r, Profile2D)
        End Using
    End Sub

    Private Shared Sub ValidateInternal(ByVal h5r As H5Reader, ByRef dset As String)
        If dset Is Nothing Then Return
        If Not h5r.ExistsAsDataset(dset) Then
            dset = Nothing
        End If
    End Sub

    ''' <summary>
    ''' A 2-D list is all-or-nothing. If any mesh dataset is missing, the list is cleared in place
    ''' rather than set to Nothing, so callers must test for emptiness as well as Nothing.
    ''' </summary>
    Private Shared Sub ValidateInternal(ByVal h5r As H5Reader, ByRef dsets As List(Of String))
        If dsets Is Nothing Then Return

        Dim allExist As Boolean = True

        For Each ds In dsets
            If Not h5r.ExistsAsDataset(ds) Then
                allExist = False
                Exit For
            End If
        Next

        If (allExist = False) Then dsets.Clear()
    End Sub
End Class

End Namespace
