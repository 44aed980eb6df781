Imports Utility.Systems
Imports RasMapperLib.Utility
Imports Utility.Extensions

Namespace Scripting
''' <summary>
''' Command to export all layers of a given geometry
''' </summary>
Public MustInherit Class ExportGeometryCommand
    Inherits Scripting.Command

    ''' <summary>
    ''' MustInherit, so the command scan skips it and "ExportGeometry" never loads from XML.
    ''' </summary>
    Public Overrides ReadOnly Property CommandName As String = "ExportGeometry"

End Class
End Namespace
