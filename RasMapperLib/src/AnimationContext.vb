''' <summary>
''' Provides a wrapper for how we want communicating what profile/animation-state layer is in
''' </summary>
Public Class AnimationContext
    Implements IAnimatingLayer
    ''' <summary>
    ''' NOTE GLOBAL FLAGS ONLY PREFIXED BY 'Profile'---> NOT 'ANIMATION'!!!!!!   Since animation can refer to time-series animations, too
    '''    - just less loss of context to treat min/max + time-snapshots of timeseries as 'profiles'... which they basically are
    ''' </summary>
    Public Const MaxProfileIndex As Integer = Integer.MaxValue
    ''' <summary>
    ''' Max and Min are sentinels that can never be real list positions. -1 marks no profile.
    ''' </summary>
    Public Const MinProfileIndex As Integer = Integer.MinValue
    Public Const NullProfileIndex As Integer = -1
    Public Const MaxProfileName As String = "Max"
    Public Const MinProfileName As String = "Min"
    Public Const NullProfileName As String = "None"

    ''' <summary>
    '''  Index only really has meaning for a timseries of data (timeseries of say bathymetrry in RAS)... the current index
    ''' </summary>
    Dim _curPfIdx As Integer '  Index
    Public ReadOnly Property CanProvideMinMax As Boolean Implements IAnimatingLayer.CanProvideMinMax
    Private _profiles As List(Of String)
    Public Sub New(profiles As IList(Of String), allowMinMax As Boolean, Optional startingProfile As Integer = 0)
        ' Copies the caller's list, so later changes to it are not seen. The index starts at
        ' startingProfile, which becomes the null profile when it is out of range.
        _profiles = profiles.ToList
        _CanProvideMinMax = allowMinMax
        CurrentProfileIndex = startingProfile
    End Sub
    Public Sub New(getProfiles As Func(Of IList(Of String)))

    End Sub

#Region " IAnimating Members"

    Public Sub TrySetProfile(profile As String) Implements IAnimatingLayer.TrySetProfile
    End Sub
    ''' <summary>
    ''' When you want to plot the maximum layer snapshot
    '''    Not called move_*() because that is more what you do when you are representing a timeseries or feat filter and want to animate
    ''' </summary>
    Public Sub SetToMaxProfile() Implements IAnimatingLayer.SetToMaxProfile
        ' Without min/max support this falls back to the null profile instead of staying on the
        ' current one.
        If CanProvideMinMax Then
            CurrentProfileIndex = MaxProfileIndex
        Else
            CurrentProfileIndex = NullProfileIndex
        End If
    End Sub

    ''' <summary>
    ''' Set layer to plot a minimum snapshot
    '''    Not called move_*() because that is more what you do when you are representing a timeseries or feat filter and want to animate
    ''' </summary>
    Public Sub SetToMinProfile() Implements IAnimatingLayer.SetToMinProfile
        If CanProvideMinMax Then
            CurrentProfileIndex = MinProfileIndex
        Else
            CurrentProfileIndex = NullProfileIndex
        End If
    End Sub

    Public ReadOnly Property IsProfile As Boolean Implements IAnimatingLayer.IsProfile
        Get
            ' True only for 0 through ProfileCount-1.
            Return CurrentProfileIndex >= 0 AndAlso CurrentProfileIndex < ProfileCount
        End Get
    End Property
    Public ReadOnly Property IsMinProfile As Boolean Implements IAnimatingLayer.IsMinProfile
        Get
            Return CurrentProfileIndex = MinProfileIndex
        End Get
    End Property
    Public ReadOnly Property IsMaxProfile As Boolean Implements IAnimatingLayer.IsMaxProfile
        Get
            Return CurrentProfileIndex = MaxProfileIndex
        End Get
    End Property

    Public ReadOnly Property IsNullProfile As Boolean Implements IAnimatingLayer.IsNullProfile
        Get
            ' Anything that is neither a listed profile nor min/max counts as null, including -1.
            Return IsProfile = False AndAlso IsMinProfile = False AndAlso IsMaxProfile = False
        End Get
    End Property


    Public Property CurrentProfileIndex As Integer
        Get
            Return _curPfIdx
        End Get
        Set(value As Integer)
            ' Min and Max are accepted only with CanProvideMinMax; otherwise they fail the range
            ' check below. Example: with 3 profiles, 2 is kept, and 5 or -7 become -1.
            If CanProvideMinMax AndAlso (value = MinProfileIndex OrElse value = MaxProfileIndex) Then
                'max and min profiles are ALWAYS allowed and are not restricted to being inside the range [0, ProfileCount)
                _curPfIdx = value
                Exit Property
            End If
            If value >= 0 AndAlso value < ProfileCount Then
                _curPfIdx = value
            Else
                _curPfIdx = NullProfileIndex
            End If
        End Set
    End Property

    Public ReadOnly Property CurrentProfileName As String
        Get 'I never store current name directly... I get it indirectly because we already store current index
            If IsProfile Then
                Return AvailableProfiles(CurrentProfileIndex)
            ElseIf IsMaxProfile Then
                Return MaxProfileName
            ElseIf IsMinProfile Then
                Return MinProfileName
            Else
                Return NullProfileName
            End If
        End Get
    End Property


    Public ReadOnly Property AvailableProfiles As IList(Of String) Implements IAnimatingLayer.AvailableProfiles
        Get
            Return _profiles
        End Get
    End Property

    Public ReadOnly Property CanAnimate As Boolean
        Get
            ' Needs at least one listed profile. Min/max alone do not count.
            Return ProfileCount > 0
        End Get
    End Property
    Public ReadOnly Property ProfileCount As Integer
        Get
            Return AvailableProfiles.Count
        End Get
    End Property

#End Region
End Class
