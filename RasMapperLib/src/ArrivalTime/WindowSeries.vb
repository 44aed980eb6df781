' Keeps a list of time windows and can pad it so the windows cover the whole span from time zero
' to a final time. Windows are added by callers and sorted by start time.
' FillWithIndeterminateRegions then appends an Indeterminate window for every gap before, between
' and after them. For each gap it asks caller-supplied functions for the minimum and maximum water
' surface over that interval.
Imports System.Runtime.InteropServices

Namespace ArrivalTime
<ComVisible(False)>
Public Class WindowSeries
    Public Windows As List(Of Window)

    Public Sub New()
        Windows = New List(Of Window)()
    End Sub

    ''' <summary>
    ''' Keeps the caller's list object itself, so both sides see the same contents until Sort
    ''' replaces it with a new list.
    ''' </summary>
    Public Sub New(ByVal windows As List(Of Window))
        Me.Windows = windows
    End Sub

    Public Sub Add(ByVal window As Window)
        Windows.Add(window)
    End Sub

    Public Function Last() As Window
        Return Windows.Last()
    End Function

    Public Sub Sort()
        ' Builds a new list rather than sorting in place. OrderBy is stable, so windows with equal
        ' start times keep their relative order.
        Windows = Windows.OrderBy(Function(s) s.StartTime).ToList()
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            ' Covers a Nothing list passed to the second constructor.
            If Windows Is Nothing Then
                Return 0
            End If
            Return Windows.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal idx As Integer) As Window
        Get
            Return Windows(idx)
        End Get
    End Property

    ''' <summary>
    ''' The two callbacks take a start time and a stop time and return the minimum and maximum
    ''' surface over that interval. With no windows at all, a single Indeterminate window covers 0
    ''' to lastTime.
    ''' </summary>
    Public Sub FillWithIndeterminateRegions(ByVal lastTime As Integer, ByVal GetAbsMinWS As Func(Of Integer, Integer, Single), ByVal GetAbsMaxWS As Func(Of Integer, Integer, Single))
        Call Sort()

        If Count = 0 Then
            Call Add(New Window(0, lastTime, GetAbsMinWS(0, lastTime), GetAbsMaxWS(0, lastTime), Slope.Indeterminate))
            Return
        End If

        ' m is fixed before any fillers are appended, and additions only go to the end of the
        ' list. Indexes 0..m therefore still refer to the original sorted windows throughout.
        Dim m As Integer = Count - 1

        'Fill starting with first window 0
        For i = 0 To m - 1
            Dim currTime As Integer = Me(i).StopTime
            Dim nextTime As Integer = Me(i + 1).StartTime

            ' Windows that meet exactly need no filler. For example, a stop at 40 followed by a
            ' start at 55 adds an Indeterminate window from 40 to 55.
            If currTime = nextTime Then
                Continue For
            End If

            Dim currMin As Single = GetAbsMinWS(currTime, nextTime)
            Dim currMax As Single = GetAbsMaxWS(currTime, nextTime)

            Call Add(New Window(currTime, nextTime, currMin, currMax, Slope.Indeterminate))
        Next

        ' Me(m) is still the last original window here, so the tail filler runs from its stop to
        ' lastTime.
        If Me(m).StopTime <> lastTime Then
            Dim currTime As Integer = Me(m).StopTime
            Dim nextTime As Integer = lastTime

            Dim currMin As Single = GetAbsMinWS(currTime, nextTime)
            Dim currMax As Single = GetAbsMaxWS(currTime, nextTime)

            Call Add(New Window(currTime, nextTime, currMin, currMax, Slope.Indeterminate))
        End If

        'Fill in the beginning
        Dim t1 As Integer = Me(0).StartTime
        ' A leading gap from zero to the first window's start is filled as well.
        If Not t1 = 0 Then
            Dim currMin As Single = GetAbsMinWS(0, t1)
            Dim currMax As Single = GetAbsMaxWS(0, t1)

            Call Add(New Window(0, t1, currMin, currMax, Slope.Indeterminate))
        End If

        ' The fillers were appended out of order, so re-sorting restores time order.
        Call Sort()

    End Sub

End Class
End Namespace
