Option Strict On
Option Explicit On

Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Threading.Tasks

Module ArrayExtensionMethods

  <Extension()>
  Public Function IndexOf(src() As String, value As String) As Integer
    For i = 0 To src.Length - 1
      If src(i) = value Then Return i
    Next
    Return -1
  End Function

  <Runtime.CompilerServices.Extension()>
  Public Sub SetAll(Of T As Structure)(ByRef src() As T, v As T, count As Integer)
    ' Reallocated only when missing or of another length; otherwise the values are overwritten in
    ' place.
    If src Is Nothing OrElse src.Count <> count Then
      ReDim src(count - 1)
    End If
    src.SetAll(v)
  End Sub

  ''' <summary>
  ''' Faster initialization of array values to the default.
  ''' </summary>
  <Runtime.CompilerServices.Extension()>
  Public Sub SetAll(Of T As Structure)(src() As T, v As T)
    If src Is Nothing Then Return

    Dim blocksize = 1024 ' in # of T's
    ' Arrays under 1024 items are filled by a plain loop; larger ones use block copies.
    If src.Length < blocksize Then
      For i = 0 To src.Length - 1
        src(i) = v
      Next
      Return
    End If

    'From http://msdn.microsoft.com/en-us/library/bb975366.aspx

    ' Assign the first block of values in src.
    For i = 0 To blocksize - 1
      src(i) = v
    Next

    ' Calculate the number of whole blocks and the values left over.
    Dim blocks As Integer = src.Length \ blocksize
    Dim remaining = src.Length - blocks * blocksize

    ' BlockCopy offsets are in bytes, so element counts are scaled by the marshalled size of T.
    Dim sizeofT = Marshal.SizeOf(src(0)) 'Should be powers of 2 (4 for ints, 1 for bytes, etc.)

    ' Copy the first block into each block.
    Parallel.For(0, blocks, Sub(i)
                              ' Each pass copies block 0 onto block i; e.g. 2500 ints give 2
                              ' blocks, byte offset 4096 for block 1, and 452 remaining.
                              System.Buffer.BlockCopy(src, 0, src, i * blocksize * sizeofT, blocksize * sizeofT)
                            End Sub)
    ' Copy whatever is left over
    If remaining > 0 Then
      ' The tail shorter than one block is filled from the start of block 0.
      System.Buffer.BlockCopy(src, 0, src, blocks * blocksize * sizeofT, remaining * sizeofT)
    End If
  End Sub

End Module
