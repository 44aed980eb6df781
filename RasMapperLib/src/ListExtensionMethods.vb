Option Strict On
Option Explicit On

Module ListExtensionMethods

  ''' <summary>
  ''' Removes objects from the given list and puts them in the given output list.
  ''' </summary>
  <Runtime.CompilerServices.Extension()>
  Public Sub RemoveRange(Of T)(input As IList(Of T), ByRef output As List(Of T), start As Integer, count As Integer)
    ' When count is zero the precheck returns False and output is left exactly as passed in.
    Dim newLen As Integer = 0
    If Not RemoveRangePrecheck(input, start, count, newLen) Then Return

    If output Is Nothing OrElse output.Count <> newLen Then
      output = New List(Of T)(newLen)
    Else
      output.Clear()
    End If

    For i = 0 To start - 1
      output.Add(input(i))
    Next
    ' Items after the removed block follow directly; e.g. 6 items with start 2 and count 3 keep
    ' indices 0, 1 and 5.
    For i = start + count To input.Count - 1
      output.Add(input(i))
    Next

  End Sub

  ''' <summary>
  ''' Removes objects from the given list and puts them in the given output list.
  ''' </summary>
  <Runtime.CompilerServices.Extension()>
  Public Sub RemoveRange(Of T)(input As IList(Of T), ByRef output As T(), start As Integer, count As Integer)
    Dim newLen As Integer = 0
    If Not RemoveRangePrecheck(input, start, count, newLen) Then Return

    ' An array already of the new length is overwritten in place rather than reallocated.
    If output Is Nothing OrElse output.Length <> newLen Then
      ReDim output(newLen - 1)
    End If

    For i = 0 To start - 1
      output(i) = input(i)
    Next
    For i = start + count To input.Count - 1
      ' Later items shift down by count to close the gap; e.g. start 2 and count 3 put input(5) at
      ' output(2).
      output(i - count) = input(i)
    Next

  End Sub

  ''' <summary>
  ''' Returns False only for a zero count, which tells callers to do nothing; bad arguments throw
  ''' instead.
  ''' </summary>
  Private Function RemoveRangePrecheck(Of T)(input As IList(Of T), start As Integer, count As Integer, ByRef newCt As Integer) As Boolean
    If count = 0 Then Return False
    ' start may equal input.Count.
    If start < 0 OrElse start > input.Count Then Throw New ArgumentException("start")
    If count < 0 Then Throw New ArgumentException("count")

    ' newCt is the length after removal, e.g. 10 items minus 4 gives 6; a count above input.Count
    ' goes negative and throws.
    newCt = input.Count - count
    If newCt < 0 Then Throw New ArgumentException("count")

    Return True
  End Function

  <Runtime.CompilerServices.Extension()>
  Public Sub InsertRange(Of T)(input As IList(Of T), ByRef output As List(Of T), start As Integer, range As IList(Of T))
    ' Doesn't check for duplicates, simply adds all objects.

    If IsNullOrEmpty(range) Then Exit Sub
    ' start may equal input.Count, which appends range after every item.
    If start < 0 OrElse start > input.Count Then Throw New ArgumentException("start")

    ' The result holds all items plus the inserted ones, e.g. 5 + 3 gives 8.
    Dim newLen As Integer = input.Count + range.Count
    If output Is Nothing OrElse output.Count <> newLen Then
      output = New List(Of T)(newLen)
    Else
      output.Clear()
    End If

    For i = 0 To start - 1
      output.Add(input(i))
    Next
    For i = 0 To range.Count - 1
      output.Add(range(i))
    Next
    ' Items from start onward come after the inserted range.
    For i = start To input.Count - 1
      output.Add(input(i))
    Next

  End Sub

  ''' <summary>
  ''' List.Remove drops only the first match, so each entry of range removes one occurrence; entries
  ''' not in list are ignored.
  ''' </summary>
  <Runtime.CompilerServices.Extension()>
  Public Sub RemoveRange(Of T)(list As List(Of T), range As List(Of T))
    For Each item In range
      list.Remove(item)
    Next
  End Sub

  ''' <summary>
  ''' Adds all objects in "range" to the end of "list", but in reversed order.
  ''' </summary>
  <Runtime.CompilerServices.Extension()>
  Public Sub AddRangeReverse(Of T)(list As List(Of T), range As List(Of T))
    For i = range.Count - 1 To 0 Step -1
      list.Add(range(i))
    Next
  End Sub

  <Runtime.CompilerServices.Extension()>
  Public Sub DisposeAll(list As IEnumerable(Of IDisposable))
    ' list can be null
    If list Is Nothing Then Return
    For Each item In list
      ' Null entries are skipped.
      If item IsNot Nothing Then
        item.Dispose()
      End If
    Next
  End Sub

  ''' <summary>
  ''' Searches the list for an item that satisfies firstTrue[item], and returns
  ''' its index.  If no item can be found which satisfies firstTrue, returns -1.
  ''' For faster, equivalent performance for finding one object in a sorted list,
  ''' user Array.BinarySearch().
  ''' </summary>
  <Runtime.CompilerServices.Extension()>
  Public Function IndexOf(Of T)(list As IList(Of T), firstTrue As Predicate(Of T)) As Integer
    For i = 0 To list.Count - 1
      If firstTrue(list(i)) Then Return i
    Next
    Return -1
  End Function

  ''' <summary>
  ''' Searches the list for an item that has the same value as the given object, and returns
  ''' its index.  If no item can be found, then it returns -1.
  ''' </summary>
  <Runtime.CompilerServices.Extension()>
  Public Function IndexOf(Of T)(list As IList(Of T), match As T) As Integer
    For i = 0 To list.Count - 1
      ' Equals is called on the list item, so a Nothing item throws for reference types.
      If list(i).Equals(match) Then Return i
    Next
    Return -1
  End Function

  ''' <summary>
  ''' Compares the elements of each list for equality.  The order of elements matters.
  ''' </summary>
  <Runtime.CompilerServices.Extension()>
  Public Function CollectionEquals(Of T)(list As IList(Of T), other As IList(Of T)) As Boolean
    ' A null on either side throws rather than returning False.
    If list Is Nothing OrElse other Is Nothing Then Throw New NullReferenceException

    ' Different lengths return False before any element is compared.
    If list.Count <> other.Count Then Return False

    For i = 0 To list.Count - 1
      If Not list(i).Equals(other(i)) Then Return False
    Next

    Return True
  End Function

  <Runtime.CompilerServices.Extension()>
  Public Function IsNullOrEmpty(Of T)(list As IList(Of T)) As Boolean
    If list Is Nothing OrElse list.Count = 0 Then Return True
    Return False
  End Function

  ''' <summary>
  ''' Opposite of IsNullOrEmpty().
  ''' </summary>
  <Runtime.CompilerServices.Extension()>
  Public Function ContainsData(Of T)(list As IList(Of T)) As Boolean
    If list Is Nothing OrElse list.Count = 0 Then Return False
    Return True
  End Function

  ''' <summary>
  ''' Samples without replacement. Returns random order of sample.
  ''' </summary>
  <Runtime.CompilerServices.Extension()>
  Public Function SampleWithoutReplacement(Of T)(list As IList(Of T), num As Integer) As List(Of T)
    Dim r As New Random
    Dim ct = list.Count

    ' Zero gives an empty list, more than Count gives Nothing, and exactly Count gives a copy in
    ' the original order, not shuffled.
    If num = 0 Then Return New List(Of T)
    If num > list.Count Then Return Nothing
    If num = list.Count Then Return New List(Of T)(list.ToArray())

    Dim list1 As New List(Of Integer)

    ' Random indices are drawn, repeats discarded, until num distinct ones are held; the draw
    ' order sets the result order.
    Do Until list1.Count = num
      Dim k As Integer = r.Next(0, list.Count)
      If Not list1.Contains(k) Then list1.Add(k)
    Loop

    Dim list2 As New List(Of T)
    For Each index In list1
      list2.Add(list(index))
    Next

    Return list2
  End Function

  ''' <summary>
  ''' Breaks the input list up into a set of disjunct streaks according to
  ''' the given boolean functions.  These functions are evaluated in ascending
  ''' order, and TRUE means that, as an item is added to the current streak,
  ''' it should belong to that streak.  Note that the occurance of these 
  ''' functions IS the condition for a new streak to start.  This is mutually
  ''' exclusive, meaning the first function to return true causes the condition,
  ''' and a new streak is started for the next item.  If none of the functions
  ''' return TRUE for an item, then the streak type is zero.
  ''' </summary>
  <Runtime.CompilerServices.Extension()>
  Public Function MutuallyExclusiveStreaks(Of T)(input As IList(Of T), ParamArray cases() As Func(Of T, Boolean)) As List(Of Streak)
    Const hasnt As Integer = 0
    Dim list As New List(Of Streak)

    If input.Count = 0 Then Return list
    ' With no cases the whole input is one streak of type 0.
    If cases.Count = 0 Then
      list.Add(New Streak(0, input.Count - 1, hasnt))
      Return list
    End If

    ' Type is the 1-based index of the first true case, or 0 when none match.
    Dim comparison As Func(Of T, Integer) = Function(val As T) As Integer
                                              For i = 0 To cases.Count - 1
                                                If cases(i)(val) Then Return i + 1
                                              Next
                                              Return hasnt
                                            End Function

    ' Seeded from the first item so the first pass never closes an empty streak.
    Dim lastParamValue As Integer = comparison(input(0))
    Dim lastStreakStart As Integer = 0
    For i = 0 To input.Count - 1
      Dim curParamValue As Integer = comparison(input(i))
      ' A change of type closes the running streak at the previous item; e.g. types 0,0,1,1,0 give
      ' 0->1 (0), 2->3 (1), 4->4 (0).
      If curParamValue <> lastParamValue Then
        list.Add(New Streak(lastStreakStart, i - 1, lastParamValue))
        lastStreakStart = i
        lastParamValue = curParamValue
      End If
    Next
    ' The last streak always runs to the end, so the streaks cover the input without gaps.
    list.Add(New Streak(lastStreakStart, input.Count - 1, lastParamValue))
    Return list
  End Function

  ''' <summary>
  ''' Breaks the input list up into a set of disjunct streaks according to
  ''' the given index boolean functions.  These functions are evaluated in ascending
  ''' order, and TRUE means that, as an item is added to the current streak,
  ''' it should belong to that streak.  The streak type is the index of the first
  ''' function to return True, or if no function returns true, zero.
  ''' </summary>
  <Runtime.CompilerServices.Extension()>
  Public Function MutuallyExclusiveStreaksIndexed(Of T)(input As IList(Of T), ParamArray cases() As Func(Of Integer, Boolean)) As List(Of Streak)
    Dim list As New List(Of Streak)

    If input.Count = 0 Then Return list
    If cases.Count = 0 Then
      list.Add(New Streak(0, input.Count - 1, 0))
      Return list
    End If

    ' Here the type is the 0-based index of the first true case, and 0 when none match, so the
    ' first case and no match share type 0.
    Dim comparison As Func(Of Integer, Integer) = Function(val As Integer) As Integer
                                              For i = 0 To cases.Count - 1
                                                If cases(i)(val) Then Return i
                                              Next
                                              Return 0
                                            End Function

    ' The cases receive the item's index, not the item.
    Dim lastParamValue As Integer = comparison(0)
    Dim lastStreakStart As Integer = 0
    For i = 0 To input.Count - 1
      Dim curParamValue As Integer = comparison(i)
      If curParamValue <> lastParamValue Then
        list.Add(New Streak(lastStreakStart, i - 1, lastParamValue))
        lastStreakStart = i
        lastParamValue = curParamValue
      End If
    Next
    list.Add(New Streak(lastStreakStart, input.Count - 1, lastParamValue))
    Return list
  End Function

  <DebuggerDisplay("{ToString}")>
  Public Structure Streak
    Dim StartIndex As Integer
    Dim StopIndex As Integer
    Dim StreakType As Integer

    Public Sub New(startIdx As Integer, stopIdx As Integer, type As Integer)
      StartIndex = startIdx
      StopIndex = stopIdx
      StreakType = type
    End Sub

    Public Overrides Function ToString() As String
      Return StartIndex.ToString & "->" & StopIndex.ToString & ", " & StreakType.ToString.InParentheses
    End Function
  End Structure

  ''' <summary>
  ''' Returns a new list of input followed by append; List.AddRange throws if either is Nothing.
  ''' </summary>
  Public Function Connect(Of T)(input As IEnumerable(Of T), append As IEnumerable(Of T)) As IEnumerable(Of T)
    ' No checking for duplicates
    Dim list As New List(Of T)
    list.AddRange(input)
    list.AddRange(append)
    Return list
  End Function

  ''' <summary>
  ''' Compares the elements of each list for equality.  The order of elements matters.
  ''' </summary>
  Public Function CollectionEquals(Of T)(list As IEnumerable(Of T), other As IEnumerable(Of T)) As Boolean
    If list Is Nothing OrElse other Is Nothing Then Throw New NullReferenceException

    If list.Count <> other.Count Then Return False

    For i = 0 To list.Count - 1
      If Not list(i).Equals(other(i)) Then Return False
    Next

    Return True
  End Function

End Module
