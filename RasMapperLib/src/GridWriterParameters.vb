''' <summary>
''' What a .tms grid stores beside its values: the value's name and units, and the storage
''' tolerance that the values are rounded to.
''' </summary>
Public Class GridWriterParameters
    Public Filename As String
    Public ValueName As String
    Public ValueUnits As String
    Public Tolerance As Single

    Public Sub New(ByVal tmsFilename As String, ByVal valueName As String, ByVal valueUnits As String, ByVal tolerance As Single)
        Filename = tmsFilename
        Me.ValueName = valueName
        Me.ValueUnits = valueUnits
        Me.Tolerance = tolerance
    End Sub

    ''' <summary>
    ''' The name and units must be given and the tolerance must be a number.
    ''' </summary>
    Public Function AllParametersSet() As Boolean
        Return Not String.IsNullOrWhiteSpace(ValueName) AndAlso Not String.IsNullOrWhiteSpace(ValueUnits) AndAlso Not Single.IsNaN(Tolerance)
    End Function

    ''' <summary>
    ''' Asks the user for each parameter that is missing; an answer left empty keeps the parameter as it was.
    ''' </summary>
    Public Sub PromptForParameters()
        Dim title As String = IO.Path.GetFileName(Filename)
        If String.IsNullOrWhiteSpace(ValueName) Then ValueName = InputBox("Variable name:", title, ValueName)
        If String.IsNullOrWhiteSpace(ValueUnits) Then ValueUnits = InputBox("Variable units:", title, ValueUnits)
        If Single.IsNaN(Tolerance) Then
            Dim answer As Single
            If Single.TryParse(InputBox("Storage tolerance:", title, "0.01"), answer) Then Tolerance = answer
        End If
    End Sub
End Class
