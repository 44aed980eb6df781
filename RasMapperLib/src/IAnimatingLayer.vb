''' <summary>
''' Specifies functionality that any layer that can animate (i.e., a depth grid or velocity grid)
''' must implement.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Public Interface IAnimatingLayer

    ''' <summary>
    ''' indicates whether or not this layer can provide minimums and maximums.
    ''' </summary>
    ReadOnly Property CanProvideMinMax() As Boolean

    ''' <summary>
    ''' These flags describe the current profile. A name taken from AvailableProfiles is set
    ''' with TrySetProfile.
    ''' </summary>
    ReadOnly Property IsProfile() As Boolean
    ReadOnly Property IsMinProfile() As Boolean
    ReadOnly Property IsMaxProfile() As Boolean
    ReadOnly Property IsNullProfile() As Boolean
    ReadOnly Property AvailableProfiles() As IList(Of String)

    ''' <summary>
    ''' Sets the profile with the given name.
    ''' </summary>
    ''' <param name="profile">the name of the profile</param>
    Sub TrySetProfile(profile As String)
    ''' <summary>
    ''' Use these instead of a profile name for the min or max view, and check CanProvideMinMax
    ''' first.
    ''' </summary>
    Sub SetToMaxProfile()
    Sub SetToMinProfile()

End Interface


''' <summary>
''' An alternative animating layer that returns an AnimationContext object.
''' </summary>
Public Interface IAnimatingLayer2

    ''' <summary>
    ''' Returns the animation state as a single object, in place of IAnimatingLayer's separate
    ''' flags.
    ''' </summary>
    ReadOnly Property AnimationContext() As AnimationContext
End Interface
