' Builds a one-line memory report in megabytes; GC.GetTotalMemory(True) forces a collection first,
' so each call can pause the process.
Option Strict On
Option Explicit On

Imports System.Runtime.CompilerServices
Module ProcessExtensionMethods

  <Extension>
  Public Function ToMemoryUsageString(proc As Process) As String
    Return "Mem Usage (Working Set): " & Format(proc.WorkingSet64 / 1024 / 1024, "0.0") & " MB   " &
      "VM Size (Private Bytes): " & Format(proc.PagedMemorySize64 / 1024 / 1024, "0.0") & " MB  " &
      "GC TotalMemory: " & Format(GC.GetTotalMemory(True) / 1024 / 1024, "0.0") & " MB"
  End Function

End Module
