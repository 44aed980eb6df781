' Compares hash sets by membership alone and adds a collection's items into a set, where
' HashSet.Add quietly skips items already present.
Option Strict On
Option Explicit On

Imports System.Runtime.CompilerServices
Module HashSetExtensionMethods
  ' Does NOT take into account ordering.

  <Extension()>
  Public Function CollectionEquals(Of T)(hs1 As HashSet(Of T), hs2 As HashSet(Of T)) As Boolean
    ' Sets hold no duplicates, so equal counts plus every hs1 item being found in hs2 proves
    ' equality.
    If hs1.Count <> hs2.Count Then Return False
    For Each item In hs1
      If Not hs2.Contains(item) Then Return False
    Next
    Return True
  End Function

  <Extension()>
  Public Sub AddRange(Of T)(hs1 As HashSet(Of T), collection As ICollection(Of T))
    If hs1 Is Nothing Then Throw New ArgumentNullException
    If collection IsNot Nothing Then
      For Each item In collection
        hs1.Add(item)
      Next
    End If
  End Sub

End Module
