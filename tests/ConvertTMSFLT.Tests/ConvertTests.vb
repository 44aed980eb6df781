Imports System.Diagnostics
Imports System.Reflection
Imports System.Threading

' ConvertTMSFLT's jobs: .flt to .tms and back from the command line, and both kinds dropped on the window.
Public Class ConvertTests

    ''' <summary>The tests build to bin/tests/ConvertTMSFLT.Tests/; the program is in bin/.</summary>
    Private Shared ReadOnly Bin As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", ".."))

    ''' <summary>
    ''' Each call returns a new temporary directory named by a fresh GUID, so tests never share
    ''' files with each other or with earlier runs.
    ''' </summary>
    Private Shared Function NewFolder() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
    End Function

    ''' <summary>A 3 x 2 ESRI float grid, lower left (100.5, 200), cells of 2, -9999 for no data.</summary>
    Private Shared Function WriteFlt(dir As String, name As String, values As Single()) As String
        Dim flt As String = Path.Combine(dir, name & ".flt")
        ' The header goes beside the .flt under the same name with the .hdr extension and gives
        ' the 3 x 2 shape, so callers must pass exactly six values in row-major order.
        File.WriteAllLines(Path.ChangeExtension(flt, "hdr"), {"ncols 3", "nrows 2", "xllcorner 100.5", "yllcorner 200", "cellsize 2", "NODATA_value -9999", "byteorder LSBFIRST"})
        Dim bytes(values.Length * 4 - 1) As Byte
        ' Buffer.BlockCopy copies the singles' raw bytes, 4 per value, so six values give 24
        ' bytes.
        Buffer.BlockCopy(values, 0, bytes, 0, bytes.Length)
        File.WriteAllBytes(flt, bytes)
        Return flt
    End Function

    ''' <summary>Runs bin/ConvertTMSFLT.exe (under mono on Mono) and kills it if it has not ended in time.</summary>
    Private Shared Function RunProgram(arguments As String, Optional timeoutSeconds As Integer = 60) As Integer
        Dim exe As String = Path.Combine(Bin, "ConvertTMSFLT.exe")
        ' Type.GetType("Mono.Runtime") is non-null only under Mono, where the exe is started by
        ' "mono" with its quoted path as the first argument.
        Dim mono As Boolean = Type.GetType("Mono.Runtime") IsNot Nothing
        Dim psi As New ProcessStartInfo(If(mono, "mono", exe), If(mono, """" & exe & """ ", "") & arguments) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True, .CreateNoWindow = True}
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p As Process = Process.Start(psi)
            ' Asynchronous reads drain the redirected output and error streams, so a chatty child
            ' cannot fill a pipe and block before WaitForExit returns.
            p.BeginOutputReadLine()
            p.BeginErrorReadLine()
            If Not p.WaitForExit(timeoutSeconds * 1000) Then
                ' Kill can throw if the process exits between the wait and the kill, and that
                ' error is swallowed so the TimeoutException is what the test reports.
                Try
                    p.Kill()
                Catch
                End Try
                Throw New TimeoutException("ConvertTMSFLT " & arguments & " did not end in " & timeoutSeconds & " s.")
            End If
            Return p.ExitCode
        End Using
    End Function

    <Fact>
    Public Sub CommandLineConvertsFltToTmsAndTmsBackToFlt()
        Dim dir As String = NewFolder()
        ' Index 0 is Values(0,0) and index 5 is Values(1,2), the two no-data cells checked below.
        Dim flt As String = WriteFlt(dir, "dtm2", {-9999, 1.234F, 2.25F, 3, -9999, -9999})
        Dim tms As String = Path.ChangeExtension(flt, "tms")

        Assert.Equal(0, RunProgram("/file """ & flt & """ /var ""Stage"" /units ""Feet"" /tol .01"))

        Dim reader As New RasMapperLib.GridReader(tms)
        Assert.Equal("Stage", reader.ValueName)
        Assert.Equal("Feet", reader.ValueUnits)
        Assert.Equal(0.01F, reader.Tolerance)
        Assert.Equal(100.5, reader.XllCorner)
        Assert.Equal(-9999.0F, reader.Values(0, 0))
        ' 1.234 is expected back as 1.23, the value kept to the .01 tolerance, with both sides
        ' compared after rounding to 5 places.
        Assert.Equal(1.23, reader.Values(0, 1), 5)
        Assert.Equal(-9999.0F, reader.Values(1, 2))

        ' Removing the .flt and .hdr ensures the second run must recreate both from the .tms.
        File.Delete(flt)
        File.Delete(Path.ChangeExtension(flt, "hdr"))
        Assert.Equal(0, RunProgram("/file """ & tms & """"))

        Dim back As Single() = New Single(5) {}
        Buffer.BlockCopy(File.ReadAllBytes(flt), 0, back, 0, 24)
        ' Cast over the 2-D array enumerates in row-major order, so the round trip must return the
        ' tolerance-rounded values, not the originals.
        Assert.Equal(reader.Values.Cast(Of Single)().ToArray(), back)
        Assert.Contains("cellsize      2", File.ReadAllText(Path.ChangeExtension(flt, "hdr")))
    End Sub

    ''' <summary>
    ''' Raises the form's DragDrop handler with a FileDrop of an .flt, a .tms and a .txt on a created frmConvert.
    ''' A dropped .flt has no variable name, so the program asks for it in an InputBox; a timer on the same
    ''' thread answers it.
    ''' </summary>
    <Fact>
    Public Sub DroppedFltAndTmsAreConvertedAndListed()
        Dim dir As String = NewFolder()
        Dim fltA As String = WriteFlt(dir, "a", {1, 2, 3, 4, 5, 6})
        Dim fltB As String = WriteFlt(dir, "b", {-9999, 7, 8, 9, -9999, -9999})
        Dim tmsB As String = Path.ChangeExtension(fltB, "tms")
        ' fltB's .tms is made through the library with Depth, Meters and 0.5, and its .flt is
        ' deleted so only the drop can recreate it.
        RasMapperLib.GridWriter.ConvertfltToTMS(fltB, New RasMapperLib.GridWriterParameters(tmsB, "Depth", "Meters", 0.5F))
        File.Delete(fltB)
        Dim txt As String = Path.Combine(dir, "c.txt")
        File.WriteAllText(txt, "not a grid")

        Dim items As String() = Nothing
        Dim failure As Exception = Nothing
        ' The form runs on its own STA thread, and any exception is stored in failure because a
        ' throw on another thread would not fail the test.
        Dim ui As New Thread(
            Sub()
                Try
                    Dim asm As Assembly = Assembly.LoadFrom(Path.Combine(Bin, "ConvertTMSFLT.exe"))
                    Using form As Form = CType(Activator.CreateInstance(asm.GetType("ConvertTMSFLT.frmConvert")), Form)
                        ' This timer ticks only while a message loop runs on this thread, such as
                        ' the InputBox's modal loop, and it treats every open form other than
                        ' frmConvert as the prompt.
                        Using answer As New Windows.Forms.Timer() With {.Interval = 100}
                            AddHandler answer.Tick,
                                Sub()
                                    For Each prompt As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f IsNot form).ToList()
                                        prompt.Controls.OfType(Of TextBox)().Single().Text = "Stage"
                                        CType(prompt.AcceptButton, Button).PerformClick()
                                    Next
                                End Sub
                            answer.Start()
                            Dim data As New DataObject(DataFormats.FileDrop, New String() {fltA, tmsB, txt})
                            Dim drop As MethodInfo = form.GetType().GetMethod("frmConvert_DragDrop", BindingFlags.Instance Or BindingFlags.NonPublic)
                            ' The handler is invoked directly with the form as sender, keystate 0
                            ' and point (0, 0).
                            drop.Invoke(form, {form, New DragEventArgs(data, 0, 0, 0, DragDropEffects.All, DragDropEffects.All)})
                        End Using
                        ' The list is read after the timer is disposed but while the form still
                        ' exists.
                        items = form.Controls.OfType(Of ListBox)().Single().Items.Cast(Of Object)().Select(Function(i) i.ToString()).ToArray()
                    End Using
                Catch ex As Exception
                    failure = ex
                End Try
            End Sub) With {.IsBackground = True}
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        ' Join waits up to 60000 ms, and IsBackground keeps a hung thread from holding the test
        ' process open.
        Assert.True(ui.Join(60000), "the drop did not end in 60 s")
        If failure IsNot Nothing Then Throw New Exception("drop failed", failure)

        ' Only the .flt and .tms get entries, in drop order; the .txt adds none.
        Assert.Equal({"FLT->TMS file:" & fltA, "TMS->FLT file:" & tmsB}, items)
        Dim a As New RasMapperLib.GridReader(Path.ChangeExtension(fltA, "tms"))
        Assert.Equal("Stage", a.ValueName)
        ' The prompt supplied only the name, so these units and this tolerance are not set
        ' anywhere in this test.
        Assert.Equal("Feet", a.ValueUnits)
        Assert.Equal(0.01F, a.Tolerance)
        Assert.Equal(6.0, a.Values(1, 2), 5)
        Dim b As Single() = New Single(5) {}
        Buffer.BlockCopy(File.ReadAllBytes(fltB), 0, b, 0, 24)
        ' With tolerance 0.5, the whole values 7, 8 and 9 and the -9999 cells come back exactly.
        Assert.Equal(New Single() {-9999, 7, 8, 9, -9999, -9999}, b)
    End Sub
End Class
