''' <summary>
''' Holds the set of enabled plot options in a HashSet and relies on PlotOption's name-based
''' equality. Adding "Grid" and then " grid" keeps one entry, the first one, because HashSet.Add
''' does not replace an existing match. Lookups and removals by string build a temporary PlotOption
''' to compare against. The default Item property reads membership for a name, and setting it True
''' adds the name while False removes it. Enumeration yields the stored options in the HashSet's
''' order, which is not guaranteed.
''' </summary>
Public Class PlotOptionCollection
    Implements IEnumerable(Of PlotOption)
    Private _options As New HashSet(Of PlotOption)

    Public Sub New()
        'intentionally left blank
    End Sub

    Public Sub Add(ByVal po As PlotOption)
        _options.Add(po)
    End Sub

    Public Sub Add(ByVal po As String)
        _options.Add(New PlotOption(po))
    End Sub

    Public Function Contains(ByVal po As PlotOption) As Boolean
        Return _options.Contains(po)
    End Function

    Public Function Contains(ByVal po As String) As Boolean
        Return _options.Contains(New PlotOption(po))
    End Function

    Public Sub Remove(ByVal po As String)
        _options.Remove(New PlotOption(po))
    End Sub

    Public Sub Remove(ByVal po As PlotOption)
        _options.Remove(po)
    End Sub

    Default Public Property Item(ByVal name As String) As Boolean
        Get
            Return Contains(name)
        End Get
        Set(value As Boolean)
            If value Then
                Add(name)
            Else
                Remove(name)
            End If
        End Set
    End Property

    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return Me.GetEnumerator
    End Function

    Public Iterator Function GetEnumerator() As IEnumerator(Of PlotOption) Implements IEnumerable(Of PlotOption).GetEnumerator
        For Each po In _options
            Yield po
        Next
    End Function
End Class
