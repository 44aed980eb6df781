''' <summary>
''' The interface for a structure line that has a polyline and a separate width field
''' </summary>
''' <remarks></remarks>
Public Interface IPolylineStructureElementLayer
    Inherits Structures.IStructureElementLayer
    ''' <summary>
    ''' Width is looked up per feature id, separately from the line geometry.
    ''' </summary>
    Function GetWidth(fID As Int32) As Single
End Interface
''' <summary>
''' The interface for a structure that is point-based (such as mulitple openings), but has a width for the element
''' It also includes a group id column for determining which elements belong in the same structure
''' </summary>
''' <remarks></remarks>
Public Interface IGroupStructureElementLayer
    Inherits Structures.IStructureElementLayer
    Function GetWidth(fID As Int32) As Single
End Interface
''' <summary>
''' Elements are tied together by group name and group index columns rather than by geometry.
''' </summary>
Public Interface IGroupedStructureElementLayer
    Inherits Structures.IStructureElementLayer

    ''' <summary>
    ''' Returns the column that contains the group names for the layer. Returns empty string if user
    ''' is allowed to type in their own group names.
    ''' </summary>
    ReadOnly Property H5GroupNameColumn As String

    ''' <summary>
    ''' Paired with H5GroupNameColumn. FindAllElementsWithinGroup returns the integer ids of all
    ''' elements in one group.
    ''' </summary>
    ReadOnly Property H5GroupIndexColumn As String

    Function FindAllElementsWithinGroup(sgi As StructureGroupIdentifier) As List(Of Integer)

End Interface
