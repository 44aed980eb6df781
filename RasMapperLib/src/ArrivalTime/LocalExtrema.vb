Imports System.Runtime.InteropServices

Namespace ArrivalTime
''' <summary>
''' Pairs the kind of extremum with the integer time step where it occurs. ToWindowSeries uses Time
''' as the start or stop of a window.
''' </summary>
<DebuggerDisplay("{ToString()}")>
<StructLayout(LayoutKind.Sequential)>
Public Structure LocalExtrema
    Public Extrema As ExtremaType
    Public Time As Integer

    Public Sub New(ByVal extrema As ExtremaType, ByVal time As Integer)
        Me.Extrema = extrema
        Me.Time = time
    End Sub

    Public Overrides Function ToString() As String
        ' The debugger display uses this too. For example, Maxima at step 12 shows as "Maxima at
        ' time 12".
        Return Extrema.ToString() & " at time " & Time.ToString()
    End Function
End Structure
End Namespace
