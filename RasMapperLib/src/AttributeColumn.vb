''' <summary>
''' Describes one attribute column: its name, its value type, and whether it may be edited.
''' </summary>
Public Class AttributeColumn
    Public ReadOnly Name As String
    Public ReadOnly Type As Type
    Public ReadOnly IsReadonly As Boolean
    Public Sub New(name As String, type As Type, isReadOnly As Boolean)
        Me.Name = name
        Me.Type = type
        Me.IsReadonly = isReadOnly
    End Sub
End Class
