''' <summary>
''' For Selection functions how do we manage the state of each feature
''' </summary>
''' <remarks></remarks>
Public Enum SelectionType
    ''' <summary>
    ''' the feature is selected
    ''' </summary>
    ''' <remarks></remarks>
    Selected = 0

    ''' <summary>
    ''' the feature is deselected
    ''' </summary>
    ''' <remarks></remarks>
    Deselected

    ''' <summary>
    ''' the feature is moved to it's Open State
    ''' </summary>
    ''' <remarks></remarks>
    Opened

    ''' <summary>
    ''' the feature is moved to a Closed State
    ''' </summary>
    ''' <remarks></remarks>
    Closed

    ''' <summary>
    ''' this is specific to selectionmode=Arcobject, there is no need to modify the main object, 
    ''' but the user has flagged a vertice to be selected.
    ''' </summary>
    ''' <remarks></remarks>
    SubSelectionModified
End Enum
''' <summary>
''' How do we change the Selected property of each feature based on the SelectionRegion
''' </summary>
''' <remarks></remarks>
Public Enum SelectionMode
    ''' <summary>
    ''' This is the new selection, any previously selectioned features become deselected and only those features
    ''' in the region become selected.
    ''' </summary>
    ''' <remarks></remarks>
    SelectNew = 0

    ''' <summary>
    ''' We are adding selected faces to those already selected. Any previously selected remain selected.
    ''' </summary>
    ''' <remarks></remarks>
    Append

    ''' <summary>
    ''' reverses the selection state
    ''' </summary>
    ''' <remarks></remarks>
    Toggle

    ''' <summary>
    ''' reverses the selection state
    ''' </summary>
    ''' <remarks></remarks>
    Deselect
End Enum
''' <summary>
''' If it is not possible to select everything within a range, then we've got an issue. We can accept a single selection. We can actively refuse a multiple
''' selection in a region. Or we can ban a selection from influencing the selection state of any other features.
''' </summary>
''' <remarks></remarks>
Public Enum SelectionRange
    ''' <summary>
    ''' if this state is true then... we can only select one item.
    ''' </summary>
    ''' <remarks></remarks>
    SelectSingle = 0

    ''' <summary>
    ''' we can select as many items as we want.
    ''' </summary>
    ''' <remarks></remarks>
    SelectMultiple
End Enum
