Option Strict On
Option Explicit On

Imports System.Runtime.CompilerServices
Module IntegerExtensionMethods

  ''' <summary>
  ''' Returns src, bounded by min and max.
  ''' </summary>
  <Extension>
  Public Function Bound(src As Integer, min As Integer, max As Integer) As Integer
    ' E.g. Bound(-3, 0, 10) gives 0 and Bound(15, 0, 10) gives 10.
    If src < min Then Return min
    If src > max Then Return max
    Return src
  End Function

End Module
