''' <summary>
''' Various flags
''' </summary>
Public Class ShortCircuit

    ''' <summary>
    ''' Shared across the whole process; true unless changed at runtime.
    ''' </summary>
    Public Shared AllowGDALInitialization As Boolean = True

End Class
