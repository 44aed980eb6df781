Namespace Utility
''' <summary>
''' Parallel methods dual to those in System.Threading.Tasks.Parallel class
''' </summary>
Public Class Parallel

    ''' <summary>
    ''' Performs a Parallel.For loop on a loop with multiple items by calling the provided
    ''' method with subloops of fixed size. Automatically calculates the number of subloops from the
    ''' LoopSize parameter (default 4000) and then calls the SubLoopMethod for each.
    ''' </summary>
    ''' <param name="count">Size of the loop to be executed.</param>
    ''' <param name="startToEndSubLoop">
    ''' Method to be called to execute the whole loop (subloops are created automatically).
    ''' The method is passed the start and end of the sub loop to be executed. This can
    ''' be done as a lambda expression. Array bounds methods need to be checked, for example
    ''' to exceeding An RCT count.
    ''' </param>
    ''' <param name="LoopSize">The number of iterations per sub loop. Default is 4000.</param>
    Public Shared Sub SmartFor(count As Integer, startToEndSubLoop As Action(Of Integer, Integer), Optional LoopSize As Integer = 4000)
        ' Chunks cover indices 0 to count − 1 with inclusive ends: count 10000 and LoopSize 4000
        ' gives (0, 3999), (4000, 7999), (8000, 9999).
        ' Floating division with Ceiling counts a partial last chunk; count 0 gives no chunks and
        ' no calls.
        Dim subLoopCount As Integer = CInt(System.Math.Ceiling(count / LoopSize))
        Dim totalLoopCountMinusOne As Integer = count - 1

        ' Chunks run concurrently in any order, so startToEndSubLoop must be safe to call from
        ' several threads at once; each index belongs to exactly one chunk.
        System.Threading.Tasks.Parallel.For(0, subLoopCount, Sub(n)
                                                                 Dim iStart As Integer = n * LoopSize
                                                                 Dim iEnd As Integer = (n + 1) * LoopSize - 1
                                                                 If iEnd > totalLoopCountMinusOne Then iEnd = totalLoopCountMinusOne
                                                                 startToEndSubLoop(iStart, iEnd)
                                                             End Sub)
    End Sub


End Class

End Namespace
