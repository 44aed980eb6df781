''' <summary>
''' What add new items look like when you hover over them
''' </summary>
''' <remarks></remarks>
Public Enum MouseHoverState
    ''' <summary>
    ''' The default return of this method should be None. The other values are allowed to affect the cursor when hovering over the feature on the screen.
    ''' </summary>
    ''' <remarks></remarks>
    None = 0
    ''' <summary>
    ''' After None, the values are AddNew 1, Insert 2 and Move 3.
    ''' </summary>
    AddNew
    Insert
    Move
    ''' <summary>
    ''' Rotate and Scale are the affine editors' handle states.
    ''' </summary>
    Rotate
    Scale
End Enum
