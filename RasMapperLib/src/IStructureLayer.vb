''' <summary>
''' Maps a structure element's feature index to the StructureIdentifier of its structure.
''' </summary>
Public Interface IStructureLayer
    ''' <summary>
    ''' Returns the <see cref="StructureIdentifier"/>
    ''' </summary>
    Function GetStructureIdentifier(fID As Integer) As StructureIdentifier

End Interface
