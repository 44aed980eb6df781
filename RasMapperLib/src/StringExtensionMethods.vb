' Wraps a string in double quotes, single quotes, parentheses or square brackets; a Nothing input
' concatenates as empty, giving only the delimiters.
Option Strict On
Option Explicit On

Imports System.Runtime.CompilerServices

Module StringExtensionMethods

  <Extension>
  Public Function InDoubleQuotes(src As String) As String
    Return Chr(34) & src & Chr(34)
  End Function

  <Extension>
  Public Function InSingleQuotes(src As String) As String
    Return Chr(39) & src & Chr(39)
  End Function

  <Extension>
  Public Function InParentheses(src As String) As String
    Return "(" & src & ")"
  End Function

  <Extension>
  Public Function InSquareBrackets(src As String) As String
    Return "[" & src & "]"
  End Function

End Module
