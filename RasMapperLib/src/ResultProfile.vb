' Represents a choice of one profile from a RASResults object as an integer index. Three sentinel
' indexes stand for no profile (-1), the maximum (Int32.MaxValue) and the minimum
' (Int32.MinValue). The ProfileIndex setter silently ignores indexes outside the names, and
' ProfileName turns the index back into a display name. TrySetProfile and XMLLoad resolve a name
' or saved values to an index through the attached results.
Imports System.Xml
Imports System.ComponentModel
Imports RasMapperLib.Utilities.XML

Public Class ResultProfile
    Public Sub New()

    End Sub

    Public Sub New(res As RASResults)
        Me.Results = res
    End Sub

    Private _profileIndex As Integer

    Public Const NullProfileIndex As Integer = -1
    Public Const NullProfileName As String = "None"

    Public Const MaxProfileIndex As Integer = Int32.MaxValue
    Public Const MaxProfileName As String = "Max"
    Public Const MinProfileIndex As Integer = Int32.MinValue
    Public Const MinProfileName As String = "Min"
    Private _Results As RASResults
    Public Property Results As RASResults
        Get
            Return _Results
        End Get
        Set(value As RASResults)
            _Results = value
        End Set
    End Property

    Public Property ProfileIndex As Integer
        Get
            Return _profileIndex
        End Get
        Set(value As Integer)
            ' An index is accepted when there are no results to check against, when it is below
            ' the name count (which includes -1 and Int32.MinValue), or when it is the max
            ' sentinel. Otherwise the old value is kept with no error; for example, with 3 names,
            ' setting 5 changes nothing.
            If Results Is Nothing OrElse Results.ProfileNames Is Nothing OrElse value < Results.ProfileNames.Count OrElse value = MaxProfileIndex Then
                _profileIndex = value
            End If
        End Set
    End Property

    Public ReadOnly Property ProfileName As String
        Get
            If IsMinProfile Then Return MinProfileName
            If IsMaxProfile Then Return MaxProfileName
            If IsNullProfile Then Return NullProfileName
            If Results Is Nothing OrElse Results.ProfileNames Is Nothing Then Return NullProfileName
            ' Sentinels are checked before the range, so an index past the list, such as 3 with 3
            ' names, reads as "None".
            If Results.ProfileNames.Count <= _profileIndex Then Return NullProfileName

            Return Results.ProfileNames(_profileIndex)
        End Get
    End Property

    Public ReadOnly Property IsMaxProfile As Boolean
        Get
            Return _profileIndex = MaxProfileIndex
        End Get
    End Property
    Public ReadOnly Property IsMinProfile As Boolean
        Get
            Return _profileIndex = MinProfileIndex
        End Get
    End Property

    Public ReadOnly Property IsProfile As Boolean
        Get
            ' True for any non-sentinel index, even when no results are attached to check it
            ' against.
            Return Not (IsMinProfile Or IsMaxProfile Or IsNullProfile)
        End Get
    End Property

    Public ReadOnly Property IsNullProfile As Boolean
        Get
            Return _profileIndex = NullProfileIndex
        End Get
    End Property


    Public Sub SetToMaxProfile()
        ProfileIndex = MaxProfileIndex
    End Sub

    Public Sub SetToMinProfile()
        ProfileIndex = MinProfileIndex
    End Sub

    Public Sub SetToNullProfile()
        ProfileIndex = NullProfileIndex
    End Sub

    Public Sub TrySetProfile(profileName As String)
        ' Results must be set before this is called. The closest index is kept only if it is a
        ' sentinel or names the same profile ignoring case; anything else falls back to the null
        ' profile.
        Dim profIdx = Results.ClosestProfileIndex(profileName)
        If profIdx = MaxProfileIndex OrElse profIdx = MinProfileIndex Then
            ProfileIndex = profIdx
        ElseIf profIdx >= 0 AndAlso profIdx < Results.ProfileNames.Count AndAlso Results.ProfileNames(profIdx).ToLowerInvariant = profileName.ToLowerInvariant Then
            ProfileIndex = profIdx
        Else
            ' no valid set.
            ProfileIndex = NullProfileIndex
        End If
    End Sub

    Public Sub XMLSave(parametersNode As XmlElement)
        parametersNode.SetAttribute("ProfileIndex", ProfileIndex.ToString)
        ' The name comes from ProfileName, so sentinels are saved as "Max", "Min" or "None".
        parametersNode.SetAttribute("ProfileName", ProfileName)
    End Sub

    Public Sub XMLLoad(parametersNode As XmlElement)
        ' MaxDepth and MinDepth take precedence over the saved index. Otherwise a missing
        ' ProfileIndex defaults to 0, and without results that value is stored without any range
        ' check.
        If BooleanAttribute(parametersNode, "MaxDepth", False) Then
            SetToMaxProfile()
        ElseIf BooleanAttribute(parametersNode, "MinDepth", False) Then
            SetToMinProfile()
        Else
            Dim profIdx = IntegerAttribute(parametersNode, "ProfileIndex", 0)
            Dim profName = StringAttribute(parametersNode, "ProfileName", "")

            If Results Is Nothing Then
                ProfileIndex = profIdx
            Else
                ProfileIndex = Results.SelectBestProfileIndex(profIdx, profName)
            End If
        End If
    End Sub

End Class
