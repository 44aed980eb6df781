''' <summary>
''' Tracks which vertex indexes of one feature, identified by FID, are selected, holding each index
''' at most once in a set. Every method that changes the selection, except ClearSelection and a
''' SelectPoint call with ignoreOpenState, requires the feature to be opened with OpenFeature first
''' and throws otherwise. CloseFeature both clears and closes. SelectedPoints exposes the same set
''' read-only, and Clone copies the open state and indexes into an independent instance.
''' </summary>
Public Class SelectedFeature
    Private Const FT_UNOPENED As String = "Feature isn't opened"
    Public ReadOnly FID As Integer
    Private ReadOnly _selectedPoints As New HashSet(Of Integer)
    Public ReadOnly SelectedPoints As IReadOnlyCollection(Of Integer)
    Private _isOpen As Boolean = False
    Public ReadOnly Property IsOpen As Boolean
        Get
            Return _isOpen
        End Get
    End Property

    Public Sub New(fID As Integer)
        Me.FID = fID
        ' SelectedPoints refers to the same set object, so it reflects every later change rather
        ' than holding a snapshot.
        SelectedPoints = _selectedPoints
    End Sub

    Public Function Clone() As SelectedFeature
        Dim sf As New SelectedFeature(FID)
        sf._isOpen = Me._isOpen
        ' The clone gets its own set, so selection changes on either copy do not affect the other.
        sf._selectedPoints.UnionWith(_selectedPoints)
        Return sf
    End Function

    ReadOnly Property Count As Integer
        Get
            Return _selectedPoints.Count
        End Get
    End Property

    Public Sub ClearSelection()
        _selectedPoints.Clear()
    End Sub

    Public Sub CloseFeature()
        ClearSelection()
        _isOpen = False
    End Sub

    Public Sub OpenFeature()
        _isOpen = True
    End Sub

    ''' <summary>
    ''' ignoreOpenState lets a hover description (a feature not opened) mark a handle index.
    ''' </summary>
    Public Sub SelectPoint(ptIdx As Integer, Optional ignoreOpenState As Boolean = False)
        If _isOpen = False AndAlso Not ignoreOpenState Then Throw New Exception(FT_UNOPENED)
        _selectedPoints.Add(ptIdx)
    End Sub

    Public Sub SelectPoints(pts As IList(Of Integer))
        If _isOpen = False Then Throw New Exception(FT_UNOPENED)
        For Each i In pts
            _selectedPoints.Add(i)
        Next
    End Sub

    Public Sub SelectAllPoints(pointCount As Integer)
        ' Selects indexes 0 to pointCount - 1; for example, 4 gives {0, 1, 2, 3}.
        SelectRange(0, pointCount)
    End Sub

    Public Sub SelectRange(start As Integer, count As Integer)
        If _isOpen = False Then Throw New Exception(FT_UNOPENED)
        ' The last index is start + count - 1, so start 2 with count 3 adds 2, 3 and 4, and a
        ' count of zero or less adds nothing.
        For i = start To start + count - 1
            _selectedPoints.Add(i)
        Next
    End Sub

    Public Sub RemovePoint(ptIdx As Integer)
        If _isOpen = False Then Throw New Exception(FT_UNOPENED)
        ' Removing an index that is not selected has no effect.
        _selectedPoints.Remove(ptIdx)
    End Sub

    Public Sub TogglePoint(ptIdx As Integer)
        If _isOpen = False Then Throw New Exception(FT_UNOPENED)
        If _selectedPoints.Contains(ptIdx) Then
            _selectedPoints.Remove(ptIdx)
        Else
            _selectedPoints.Add(ptIdx)
        End If
    End Sub

    Public Function Contains(ptIdx As Integer) As Boolean
        ' Reading the selection does not require the feature to be open.
        Return _selectedPoints.Contains(ptIdx)
    End Function

    Public Function GetSortedPoints() As Integer()
        ' Sorted ascending because the set has no defined order of its own.
        Return _selectedPoints.OrderBy(Function(f) f).ToArray
    End Function

    Private Enum SelectionType
        Individual
        All
        Range
        None
    End Enum

End Class
