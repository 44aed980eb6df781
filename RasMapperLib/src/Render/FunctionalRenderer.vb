Imports H5Assist
Imports RasMapperLib.Mapping

Namespace Render
''' <summary>
''' A renderer to compute arbitrary functions on the raster.
''' </summary>
Public Class FunctionalRenderer
    ''' <summary>
    ''' Takes no arguments; the class holds no fields.
    ''' </summary>
    Public Sub New()
    End Sub

End Class
End Namespace
