Imports System.Runtime.InteropServices

Namespace ArrivalTime
<ComVisible(False)>
Public Class MultiLocationWindowSeries
    Public Locations As List(Of WindowSeries)

    ''' <summary>
    ''' Stores the given list itself, not a copy, so later Add calls also change the caller's list.
    ''' </summary>
    Public Sub New(ByVal locations As List(Of WindowSeries))
        Me.Locations = locations
    End Sub

    Public Sub New()
        Me.Locations = New List(Of WindowSeries)()
    End Sub

    Public Sub Add(ByVal location As WindowSeries)
        Locations.Add(location)
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            ' Returns 0 when Locations is Nothing, as after New(Nothing). Item and Add do not make
            ' this check.
            If Locations Is Nothing Then
                Return 0
            End If
            Return Locations.Count
        End Get
    End Property

    ''' <summary>
    ''' This is the default property, so series(i) indexes straight into Locations. It throws for
    ''' any i outside 0 to Count - 1.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal idx As Integer) As WindowSeries
        Get
            Return Locations(idx)
        End Get
    End Property
End Class
End Namespace
