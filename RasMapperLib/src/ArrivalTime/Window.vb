Imports System.Runtime.InteropServices

Namespace ArrivalTime
''' <summary>
''' Holds one span between two adjacent extrema. In windows built by ToWindowSeries, MinValue holds
''' the smaller end value and MaxValue the larger. Slope records whether the value rose or fell from
''' StartTime to StopTime.
''' </summary>
<ComVisible(False)>
<DebuggerDisplay("{ToString()}")>
<StructLayout(LayoutKind.Sequential)>
Public Structure Window
    Public StartTime As Integer
    Public StopTime As Integer
    Public MinValue As Single
    Public MaxValue As Single
    Public Slope As Slope

    ''' <summary>
    ''' The min argument comes before max. Nothing here checks that min &lt;= max or that startTime
    ''' &lt;= stopTime.
    ''' </summary>
    Public Sub New(ByVal startTime As Integer, ByVal stopTime As Integer, ByVal min As Single, ByVal max As Single, ByVal slope As Slope)
        MinValue = min
        MaxValue = max
        Me.StartTime = startTime
        Me.StopTime = stopTime
        Me.Slope = slope
    End Sub

    ''' <summary>
    ''' Turns Slope into the label that ToString places between the times and the value range.
    ''' </summary>
    Public Function DirectionString() As String
        If Slope = Slope.Decreasing Then
            Return "Decreasing"
        ElseIf Slope = Slope.Increasing Then
            Return "Increasing"
        ElseIf Slope = Slope.Indeterminate Then
            Return "Indeterminate"
        Else
            ' Any other Slope value is shown as N/A.
            Return "N/A"
        End If
    End Function

    ''' <summary>
    ''' For example, StartTime 3, StopTime 7, Increasing, MinValue 1 and MaxValue 2 give "3-&gt;7
    ''' Increasing [1, 2]".
    ''' </summary>
    Public Overrides Function ToString() As String
        Return StartTime.ToString() & "->" & StopTime.ToString() & " " & DirectionString() & " [" & MinValue.ToString() & ", " & MaxValue.ToString() & "]"
    End Function
End Structure
End Namespace
