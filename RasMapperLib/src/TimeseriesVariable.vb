''' <summary>
''' Holds a named series of single-precision values together with its units string.
''' </summary>
Public Class TimeSeriesVariable
    Public VariableName As String
    Public Units As String
    Public TimeSeries() As Single
    Public Sub New(ByVal name As String, ByVal units As String, ByVal ts() As Single)
        VariableName = name
        Me.Units = units
        TimeSeries = ts
    End Sub
End Class
