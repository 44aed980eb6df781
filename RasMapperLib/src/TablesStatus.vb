''' <summary>
''' Identifies the different statii for the loaded DSS Tables.
''' </summary>
Public Enum TablesStatus

    ''' <summary>
    ''' Default, there are no errors and the data is working correctly.
    ''' </summary>
    Good

    ''' <summary>
    ''' At lease one of the tables used for a the current view and defined NWM
    ''' attributes is out of date and needs refreshing.
    ''' </summary>
    OutOfDate

    ''' <summary>
    ''' At least one of the tables used for the current view could not be created,
    ''' and the status view will show an error with the message as to what happened.
    ''' 
    ''' Table Computations depended on issues in the Terrain or in the NWM Attributes
    ''' </summary>
    FatalError

    ''' <summary>
    ''' Cant recompute, but using an old version of the tables.
    ''' </summary>
    CantRecomputeUseOldTables

    ''' <summary>
    ''' Not Applicable --> Views with no Tables (i.e., the attribute is not valid for a particular generation threshold, e.g., Return Period for 2-year generation threshold).
    ''' </summary>
    NotApplicable

End Enum
