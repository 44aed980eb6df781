''' <summary>
''' Kinds of model element, ending with NA; the default value is OneDimensional.
''' </summary>
Public Enum ElementTypes
    OneDimensional
    TwoDimensional
    StorageArea
    NA
End Enum
