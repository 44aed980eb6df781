Option Strict On

Namespace Mesh

    ''' <summary>
    ''' Pairs a TablesStatus with an optional text message; both fields are public and writable, so
    ''' either can be changed after construction.
    ''' </summary>
    Public Class PropertyTablesState


        Public Sub New(ByVal status As TablesStatus)
            Me.Status = status
        End Sub

        ''' <summary>
        ''' With the one-argument constructor, Message stays Nothing.
        ''' </summary>
        Public Sub New(ByVal status As TablesStatus, ByVal message As String)
            Me.Status = status
            Me.Message = message
        End Sub

        ''' <summary>
        ''' Stored exactly as passed to the constructor, with no validation.
        ''' </summary>
        Public Status As TablesStatus
        Public Message As String

    End Class

End Namespace
