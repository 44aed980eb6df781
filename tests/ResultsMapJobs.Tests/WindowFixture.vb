Imports System.Runtime.ExceptionServices

' Sets GDAL up once, the way the programs do (GDALSetup.InitializeMultiplatform on the GDAL folder
' beside them), before SharedData is first touched: SharedData's own setup would otherwise show a
' modal message box. Faults raised inside window messages are kept for the running test.
Public Class WindowFixture
    Public Sub New()
        Dim bin As String = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(GetType(WindowFixture).Assembly.Location), "..", ".."))
        Geospatial.GDALAssist.GDALSetup.InitializeMultiplatform(Path.Combine(bin, "GDAL"))
        AddHandler Application.ThreadException, Sub(o, e) Window.MessageFault = e.Exception
    End Sub
End Class

<CollectionDefinition("Window")>
Public Class WindowCollection
    Implements ICollectionFixture(Of WindowFixture)
End Class

''' <summary>Runs window jobs on one STA thread, with a time limit, and answers their dialogs.</summary>
Public Module Window

    Public MessageFault As Exception

    Private ReadOnly Jobs As New System.Collections.Concurrent.BlockingCollection(Of Action)
    Private UiThread As Thread

    ''' <summary>
    ''' Runs the job on the tests' one STA window thread, as the program has one window thread
    ''' (Mono posts the completions of every background worker to the first thread that made a
    ''' window); a job still running after the limit is aborted with its thread, and fails.
    ''' </summary>
    Public Sub Run(job As Action, Optional seconds As Integer = 60)
        Dim fault As Exception = Nothing
        MessageFault = Nothing
        If UiThread Is Nothing OrElse Not UiThread.IsAlive Then
            UiThread = New Thread(Sub()
                                      For Each j In Jobs.GetConsumingEnumerable()
                                          j()
                                      Next
                                  End Sub)
            UiThread.SetApartmentState(ApartmentState.STA)
            UiThread.IsBackground = True
            UiThread.Start()
        End If
        Using done As New ManualResetEventSlim()
            Jobs.Add(Sub()
                         Try
                             job()
                         Catch ex As Exception
                             fault = ex
                         Finally
                             Try
                                 For Each f In Application.OpenForms.Cast(Of Form)().Where(Function(o) o IsNot SharedData.RasMapper).ToList()
                                     f.Close()
                                 Next
                                 If SharedData.RasMapper IsNot Nothing Then SharedData.RasMapper.ForceCloseProject()
                             Catch
                             End Try
                             done.Set()
                         End Try
                     End Sub)
            If Not done.Wait(TimeSpan.FromSeconds(seconds)) Then
                UiThread.Abort()
                UiThread = Nothing
                Assert.Fail("The window job did not finish within " & seconds & " s. Open windows: " &
                            String.Join(", ", Application.OpenForms.Cast(Of Form)().Select(Function(f) f.GetType().Name & " '" & f.Text & "'")))
            End If
        End Using
        If fault IsNot Nothing Then ExceptionDispatchInfo.Capture(fault).Throw()
        If MessageFault IsNot Nothing Then ExceptionDispatchInfo.Capture(MessageFault).Throw()
    End Sub

    ''' <summary>The item of the main menu with the given texts.</summary>
    Public Function MenuItem(form As Form, top As String, item As String) As ToolStripMenuItem
        Dim topItem = form.MainMenuStrip.Items.OfType(Of ToolStripMenuItem)().First(Function(i) i.Text = top)
        Return topItem.DropDownItems.OfType(Of ToolStripMenuItem)().First(Function(i) i.Text = item)
    End Function

    ''' <summary>The control of the form with the given name.</summary>
    Public Function Find(Of T As Control)(form As Control, name As String) As T
        Return CType(form.Controls.Find(name, True).Single(), T)
    End Function

    ''' <summary>
    ''' Answers the next dialog of type T (that fits which) shown on this thread, the way a user fills it; a fault
    ''' inside the answer is kept for the test and the dialog is closed.
    ''' </summary>
    Public Sub Answer(Of T As Form)(answer As Action(Of T), Optional which As Func(Of T, Boolean) = Nothing)
        Dim timer As New System.Windows.Forms.Timer With {.Interval = 100}
        Dim seen As T = Nothing
        AddHandler timer.Tick, Sub()
                                   Dim dlg = Application.OpenForms.OfType(Of T)().FirstOrDefault(Function(f) f.Visible AndAlso (which Is Nothing OrElse which(f)))
                                   ' A dialog is answered once it has stayed up for a tick, so that its
                                   ' modal loop is running (Mono loses a close that comes while it starts).
                                   If dlg Is Nothing OrElse dlg IsNot seen Then
                                       seen = dlg
                                       Return
                                   End If
                                   timer.Stop()
                                   timer.Dispose()
                                   Try
                                       answer(dlg)
                                   Catch ex As Exception
                                       MessageFault = ex
                                       dlg.Close()
                                   End Try
                               End Sub
        timer.Start()
    End Sub
End Module
