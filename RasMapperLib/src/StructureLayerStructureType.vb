Partial Public Class StructureLayer
    ''' <summary>The kinds of structure the structure layer holds; None when a feature has no type.</summary>
    Public Enum StructureType
        None
        Bridge
        Inline
        Lateral
        Connection
    End Enum
End Class
