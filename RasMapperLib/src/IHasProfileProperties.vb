''' <summary>
''' Gets and sets a Profile and an IProfileInfo, each keyed by an integer xsid.
''' </summary>
Public Interface IHasProfileProperties
    Function GetProfile(xsid As Integer) As Profile
    Sub SetProfile(xsid As Integer, pf As Profile)

    Function GetProfileProperties(xsid As Integer) As IProfileInfo
    Sub SetProfileProperties(xsid As Integer, pfInfo As IProfileInfo)
End Interface
