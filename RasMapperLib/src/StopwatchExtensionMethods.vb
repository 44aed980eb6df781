' Formats a stopwatch's elapsed time as s, m:ss or h:mm:ss, depending on how long it has run.
Option Strict On
Option Explicit On

Imports System.Runtime.CompilerServices
Imports System.Diagnostics

Module StopwatchExtensionMethods

  <Extension>
  Public Function PrintPrettyTimeHMS(sw As Stopwatch) As String
    Dim ts = sw.Elapsed
    If ts.TotalMinutes < 1.0 Then ' just seconds.
      Return ts.Seconds.ToString
    ElseIf ts.TotalMinutes < 60.0 Then 'minutes + seconds
      Return ts.Minutes.ToString & ":" & ts.Seconds.ToString("d2")
    Else
      ' Hours come from flooring TotalHours, so runs longer than a day keep counting up; for
      ' example, 26 h 5 min 3 s prints 26:05:03.
      Return Math.Floor(ts.TotalHours).ToString & ":" & ts.Minutes.ToString("d2") & ":" & ts.Seconds.ToString("d2")
    End If
  End Function

End Module
