''' <summary>
''' Extends DataColumn with a view state and an optional group; the parameterless constructor leaves
''' both Nothing.
''' </summary>
<System.ComponentModel.DesignerCategory("Code")> _
Public Class CustomDataColumn
    Inherits System.Data.DataColumn

    Public ReadOnly Property ViewState As DataColumnViewState

    Public ReadOnly Property [Group] As DataColumnGroup

    Public Sub New(header As String, type As System.Type, viewState As DataColumnViewState, Optional group As DataColumnGroup = Nothing)
        MyBase.New(header, type)
        _ViewState = viewState
        _Group = group
    End Sub

    Public Sub New()

    End Sub
End Class

''' <summary>
''' One group object can be shared by several columns, so toggling IsVisible affects all of them.
''' </summary>
Public Class DataColumnGroup
    Public ReadOnly Property DisplayName As String
    Public Property IsVisible As Boolean

    Public Sub New(displayName As String, isVisible As Boolean)
        _DisplayName = displayName
        Me.IsVisible = isVisible
    End Sub
End Class
