''' <summary>
''' Holds one geometry validation message with the process that raised it and its severity, which
''' defaults to Fatal.
''' </summary>
Public Class GeometryError

    Public Message As String
    Public Level As GeometryErrorLevel
    Public Process As String

    Public Sub New(msg As String, Optional proc As String = "", Optional lvl As GeometryErrorLevel = GeometryErrorLevel.Fatal)
        Message = msg
        Level = lvl
        Process = proc
    End Sub

End Class
