''' <summary>
''' Maps the description strings shown to users to ElevationModificationType values and back. The
''' module constructor fills one dictionary once, and all three functions read it. GetModEnum throws
''' KeyNotFoundException for text that is not a key.
''' </summary>
Public Module ElevationStringToModtype
    Private modType As Dictionary(Of String, ElevationModificationType)

    Sub New()
        modType = New Dictionary(Of String, ElevationModificationType)
        modType.Add("Replace Terrain Value", ElevationModificationType.SetValue)
        modType.Add("Higher (Terrain/User) Value", ElevationModificationType.TakeHigher)
        modType.Add("Lower (Terrain/User) Value", ElevationModificationType.TakeLower)
        modType.Add("Add Value to Terrain", ElevationModificationType.AddValue)
    End Sub

    Public Function GetModEnum(ByVal description As String) As ElevationModificationType
        Return modType(description)
    End Function

    Public Function GetDescriptions() As List(Of String)
        Return New List(Of String)(modType.Keys)
    End Function
    ''' <summary>
    ''' Scans the entries in order and returns the first key with this value, or an empty string
    ''' when no entry maps to it.
    ''' </summary>
    Public Function GetDescription(ByVal mt As ElevationModificationType) As String
        For Each kv As KeyValuePair(Of String, ElevationModificationType) In modType
            If kv.Value = mt Then Return kv.Key
        Next
        Return String.Empty
    End Function

End Module
