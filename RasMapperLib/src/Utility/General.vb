' Supplies shared helpers: a string round trip for Boolean values, a direct write to standard
' error, null-tolerant comparison and copying of string arrays, and running an external program to
' completion. LaunchProcess starts the child with its streams redirected and hands stdout and
' stderr to two BackgroundWorkers, which run StdOutDoWork and StdErrDoWork to read each stream
' until it ends. Meanwhile the calling thread blocks in WaitForExit. All members are shared, so no
' state is kept between calls.
Imports System.ComponentModel
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace Utility
    Public MustInherit Class General
        Public Shared Function BooleanToString(ByVal value As Boolean) As String
            If (value) Then
                Return "True"
            End If
            Return "False"
        End Function
        ''' <summary>
        ''' Matches only the exact, case-sensitive text "True" that BooleanToString writes, so
        ''' "true", Nothing or anything else gives False.
        ''' </summary>
        Public Shared Function StringToBoolean(ByVal value As String) As Boolean
            If (value = "True") Then
                Return True
            End If
            Return False
        End Function
        Public Shared Sub ConsoleWriteLineToStdErr(errMessage As String)
            ' Opens a new handle to standard error on each call and closes it after writing; the
            ' text is ASCII-encoded with a newline appended.
            Dim stream As System.IO.Stream = Console.OpenStandardError()
            Dim buffer As Byte() = System.Text.ASCIIEncoding.ASCII.GetBytes(errMessage + System.Environment.NewLine)
            stream.Write(buffer, 0, buffer.Count)
            stream.Close()
        End Sub
        Public Shared Function EqualStringArrays(ByVal a() As String, ByVal b() As String) As Boolean
            ' Like all of the methods that compare a and b, handles nulls
            If ((a Is Nothing) And (b Is Nothing)) Then
                Return True
            End If
            ' Reached only when at most one array is Nothing, so one null array and one non-null
            ' array are unequal.
            If ((a Is Nothing) Or (b Is Nothing)) Then
                Return False
            End If
            If ((a.Length <> b.Length)) Then
                Return False
            End If
            For i = 0 To (a.Length - 1)
                ' Uses VB string equality, under which a Nothing element matches an empty string.
                If (Not (a(i) = b(i))) Then
                    Return False
                End If
            Next
            Return True
        End Function
        Public Shared Sub CopyStringArray(ByVal a() As String, ByRef b() As String)
            ' Like all of the methods that compare a and b, handles nulls
            If (a Is Nothing) Then
                b = Nothing
                Return
            End If
            ' ReDim gives b a new array of a's length, so an empty a yields an empty b, not
            ' Nothing.
            ReDim b((a.Count) - 1)
            Array.Copy(a, b, a.Length)
        End Sub

        Public Shared Sub LaunchProcess(exeFilename As String, args As String)
            Dim StartInfo As New System.Diagnostics.ProcessStartInfo(exeFilename)
            StartInfo.Arguments = args
            StartInfo.RedirectStandardInput = True
            StartInfo.RedirectStandardOutput = True
            StartInfo.RedirectStandardError = True
            StartInfo.CreateNoWindow = True
            StartInfo.UseShellExecute = False
            Using p As System.Diagnostics.Process = New System.Diagnostics.Process()
            p.StartInfo = StartInfo
            p.Start()

            ' Reading stdout and stderr concurrently keeps the child from stalling on a full pipe
            ' buffer while WaitForExit below waits; the output itself is discarded.
            Dim StdOutWorker As New System.ComponentModel.BackgroundWorker()
            AddHandler StdOutWorker.DoWork, AddressOf StdOutDoWork
            AddHandler StdOutWorker.RunWorkerCompleted, AddressOf ConsoleProcessRWC
            StdOutWorker.RunWorkerAsync(p.StandardOutput)

            Dim StdErrWorker As New System.ComponentModel.BackgroundWorker()
            AddHandler StdErrWorker.DoWork, AddressOf StdErrDoWork
            StdErrWorker.RunWorkerAsync(p.StandardError)

            p.WaitForExit()
            End Using
        End Sub
        Public Shared Sub StdOutDoWork(ob As Object, ev As System.ComponentModel.DoWorkEventArgs)
            Dim sr As StreamReader = ev.Argument
            ' Reads one character at a time only to drain the stream; EndOfStream turns True once
            ' the child closes its output.
            Do
                sr.Read()
            Loop Until (sr.EndOfStream)
        End Sub
        Public Shared Sub StdErrDoWork(ob As Object, ev As System.ComponentModel.DoWorkEventArgs)
            Dim sr As StreamReader = ev.Argument
            Do
                sr.Read()
            Loop Until (sr.EndOfStream)
        End Sub
        Public Shared Sub ConsoleProcessRWC(ob As Object, ev As System.ComponentModel.RunWorkerCompletedEventArgs)
        End Sub
    End Class
End Namespace
