Namespace Mesh
    ''' <summary>
    ''' What do the hydraulic tables look like
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum TablesStatus

        ''' <summary>
        ''' The table is still accurate
        ''' </summary>
        ''' <remarks></remarks>
        Good = 0

        ''' <summary>
        ''' The face has been modified or it never had tables
        ''' </summary>
        ''' <remarks></remarks>
        OutOfDate

        ''' <summary>
        ''' We've got a mesh error of some kind
        ''' </summary>
        ''' <remarks></remarks>
        FatalError

        ''' <summary>
        ''' the previous update failed, but I'd like to let you to continue using these tables, though they are not up to date, they are the best we've got
        ''' </summary>
        ''' <remarks></remarks>
        CantRecomputeUseOldTables

        'differentiates tables that are out of date, but can be recomputed, from inactive ones (are never computed)
        ''' <summary>
        ''' the area is not active and shouldn't get tables
        ''' </summary>
        ''' <remarks></remarks>
        NotApplicable

    End Enum

End Namespace
