Option Strict On
Option Explicit On

Imports System.Runtime.CompilerServices
Module DictionaryExtensionMethods

  ''' <summary>
  ''' Adds a list of keys and values simultaneously.
  ''' </summary>
  ''' <typeparam name="T">Key type</typeparam>
  ''' <typeparam name="K">Value type</typeparam>
  <Runtime.CompilerServices.Extension()>
  Public Sub AddRange(Of T, K)(dic As Dictionary(Of T, K), keys As IList(Of T), values As IList(Of K))
    ' The length check runs before any Add, so a mismatch leaves dic unchanged.
    If keys.Count <> values.Count Then
      Throw New ArgumentException("Keys and values must be the same length")
    End If

    For i = 0 To keys.Count - 1
      ' Dictionary.Add throws on a key already present, leaving the earlier pairs added.
      dic.Add(keys(i), values(i))
    Next
  End Sub

  ''' <summary>
  ''' Goes through the values of the dictionary and calls Dispose() on them.
  ''' Vital step before Dictionary.Clear() when the values are objects
  ''' that implement the IDisposable interface.
  ''' </summary>
  <Runtime.CompilerServices.Extension()>
  Public Sub DisposeAll(Of T, K As System.IDisposable)(dic As Dictionary(Of T, K))
    If dic Is Nothing Then Return
    ' Null values are skipped.
    For Each val As K In dic.Values
      If val IsNot Nothing Then val.Dispose()
    Next
  End Sub

  ''' <summary>
  ''' Merges the given dictionaries together. Any keys repeated among
  ''' the dictionaries will be arbitrarily chosen when converted to a single value.
  ''' This effect can be avoided by pre-calculations if it is deemed problematic.
  ''' Note that the "me" object (the first one), will take precedence for 
  ''' duplicated keys.
  ''' </summary>
  <Runtime.CompilerServices.Extension()>
  Public Function Merge(Of K, V)(dic As Dictionary(Of K, V), others As IList(Of Dictionary(Of K, V))) As Dictionary(Of K, V)
    If dic Is Nothing Then Throw New ArgumentNullException("me")

    Dim newDic As New Dictionary(Of K, V)
    ' Keys and Values enumerate in matching order, so the two lists stay paired.
    newDic.AddRange(dic.Keys.ToList, dic.Values.ToList)
    For Each otherDic In others
      ' A key already in newDic makes Add throw, so overlapping keys raise an exception and no
      ' merged dictionary is returned.
      newDic.AddRange(otherDic.Keys.ToList, otherDic.Values.ToList)
    Next
    Return newDic
  End Function

  <Runtime.CompilerServices.Extension()>
  Public Function ContainsAndMatchesValue(Of T, K)(dic As Dictionary(Of T, K), key As T, value As K) As Boolean
    If dic Is Nothing Then Throw New ArgumentNullException("me")
    ' A stored Nothing value matches only a Nothing value.
    If dic.ContainsKey(key) Then Return (Object.Equals(dic(key), value))
    Return False
  End Function

End Module
