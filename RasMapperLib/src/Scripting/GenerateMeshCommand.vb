Imports Utility.Extensions

Namespace Scripting
''' <summary>
''' Used for generating the quadrilateral mesh for a single Geometry file
''' </summary>
Public MustInherit Class GenerateMeshCommand
    Inherits Scripting.Command

    ''' <summary>
    ''' MustInherit, so the command scan skips it and "GenerateMesh" never loads from XML.
    ''' </summary>
    Public Overrides ReadOnly Property CommandName As String = "GenerateMesh"

End Class
End Namespace
