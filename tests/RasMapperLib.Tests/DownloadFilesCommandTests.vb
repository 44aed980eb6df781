Imports System.Net
Imports System.Windows.Forms
Imports Utility.Progress

' Downloads from a local server that lists a file (HEAD) but fails to send it (GET).
Public Class DownloadFilesCommandTests

    ''' <summary>
    ''' The local server answers HEAD with a length of 1000 and every other method with status 500.
    ''' The file therefore looks available, but its GET fails.
    ''' </summary>
    <Fact>
    Public Sub AFailedDownloadIsReportedAndNotShownAsDownloaded()
        Dim dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName
        ' Port 0 lets the system choose a free port. The listener is stopped at once, and only its
        ' port is kept for the HttpListener prefix, which ends in "/".
        Dim free As New Sockets.TcpListener(IPAddress.Loopback, 0)
        free.Start()
        Dim url As String = "http://127.0.0.1:" & CType(free.LocalEndpoint, IPEndPoint).Port & "/"
        free.Stop()
        Dim server As New HttpListener()
        server.Prefixes.Add(url)
        server.Start()
        ' The loop serves requests until server.Stop makes GetContext throw. The empty Catch ends
        ' the task there.
        Threading.Tasks.Task.Run(Sub()
                                     Try
                                         While True
                                             Dim ctx = server.GetContext()
                                             If ctx.Request.HttpMethod = "HEAD" Then ctx.Response.ContentLength64 = 1000 Else ctx.Response.StatusCode = 500
                                             ctx.Response.Close()
                                         End While
                                     Catch
                                     End Try
                                 End Sub)

        Dim errors As New List(Of String), boxes As New List(Of String)
        ' The STA thread carries the WinForms work. The timer ticks only while a message loop runs
        ' on this thread, such as a modal box shown by Execute; each tick records and closes every
        ' visible form, so no box blocks the run.
        Dim t As New Threading.Thread(Sub()
                                          Dim timer As New Timer With {.Interval = 100}
                                          AddHandler timer.Tick, Sub()
                                                                     For Each f In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Visible).ToList()
                                                                         boxes.Add(f.Text)
                                                                         f.Close()
                                                                     Next
                                                                 End Sub
                                          timer.Start()
                                          Dim prog As New ProgressReporter()
                                          ' Only FatalError messages are kept. The test expects
                                          ' one that names "dem.tif".
                                          AddHandler prog.MessageReported, Sub(msg, type) If type = MessageType.FatalError Then errors.Add(msg)
                                          Call New RasMapperLib.Scripting.DownloadFilesCommand(dir, {url & "dem.tif"}, False).Execute(prog)
                                          timer.Stop()
                                      End Sub)
        t.SetApartmentState(Threading.ApartmentState.STA)
        t.Start()
        ' The 60-second bound makes a hanging download fail the test instead of blocking it.
        Assert.True(t.Join(TimeSpan.FromSeconds(60)))
        server.Stop()

        ' No form titled "Download Complete" may have appeared for a failed GET.
        Assert.DoesNotContain("Download Complete", boxes)
        Assert.Contains(errors, Function(e) e.Contains("dem.tif"))
    End Sub
End Class
