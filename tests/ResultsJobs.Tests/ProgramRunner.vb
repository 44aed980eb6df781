Imports System.Diagnostics
Imports System.Text

''' <summary>
''' Starts a program of bin/ (under mono when the tests run on Mono) with a command line, waits a
''' bounded time, and kills it when it runs over.
''' </summary>
Public Module ProgramRunner

    ''' <summary>The tests build to bin/tests/&lt;Name&gt;/; the programs are in bin/.</summary>
    Public ReadOnly Property BinFolder As String
        Get
            Return Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", ".."))
        End Get
    End Property

    ''' <summary>Exit code and all output of the run.</summary>
    Public Function Run(exe As String, arguments As String, Optional timeoutSeconds As Integer = 120) As Tuple(Of Integer, String)
        Dim exePath As String = Path.Combine(BinFolder, exe)
        Dim mono As Boolean = Type.GetType("Mono.Runtime") IsNot Nothing
        Dim psi As New ProcessStartInfo With {
            .FileName = If(mono, "mono", exePath),
            .Arguments = If(mono, """" & exePath & """ " & arguments, arguments),
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True,
            .CreateNoWindow = True, .WorkingDirectory = BinFolder}
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Dim output As New StringBuilder()
        Using p As New Process With {.StartInfo = psi}
            AddHandler p.OutputDataReceived, Sub(s, e) If e.Data IsNot Nothing Then SyncLock output : output.AppendLine(e.Data) : End SyncLock
            AddHandler p.ErrorDataReceived, Sub(s, e) If e.Data IsNot Nothing Then SyncLock output : output.AppendLine(e.Data) : End SyncLock
            p.Start()
            p.BeginOutputReadLine()
            p.BeginErrorReadLine()
            If Not p.WaitForExit(timeoutSeconds * 1000) Then
                Try
                    p.Kill()
                Catch
                End Try
                p.WaitForExit(5000)
                Throw New TimeoutException(exe & " " & arguments & " did not finish in " & timeoutSeconds & " s. Output so far:" & vbLf & output.ToString())
            End If
            p.WaitForExit()
            SyncLock output
                Return Tuple.Create(p.ExitCode, output.ToString())
            End SyncLock
        End Using
    End Function

    Public Function Q(s As String) As String
        Return """" & s & """"
    End Function
End Module
