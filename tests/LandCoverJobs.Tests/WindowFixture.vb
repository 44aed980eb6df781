Imports System.Runtime.ExceptionServices

' Sets GDAL up once, the way the programs do (GDALSetup.InitializeMultiplatform on the GDAL folder
' beside them), before SharedData is first touched: SharedData's own setup would otherwise show a
' modal message box. Faults raised inside window messages are kept for the running test.
Public Class WindowFixture
    Public Sub New()
        Geospatial.GDALAssist.GDALSetup.InitializeMultiplatform(Path.Combine(Window.Bin, "GDAL"))
        AddHandler Application.ThreadException, Sub(o, e) Window.MessageFault = e.Exception
    End Sub
End Class

<CollectionDefinition("Window")>
Public Class WindowCollection
    Implements ICollectionFixture(Of WindowFixture)
End Class

''' <summary>Runs window jobs on their own STA thread, with a time limit, and answers dialogs as a user does.</summary>
Public Module Window

    Public MessageFault As Exception

    ''' <summary>The tests build to bin/tests/&lt;Name&gt;/; the programs are in bin/.</summary>
    Public ReadOnly Property Bin As String
        Get
            Return Path.GetFullPath(Path.Combine(Path.GetDirectoryName(GetType(WindowFixture).Assembly.Location), "..", ".."))
        End Get
    End Property

    ''' <summary>Runs the job on a new STA thread; a job still running after the limit is aborted and fails.</summary>
    Public Sub Run(job As Action, Optional seconds As Integer = 60)
        Dim fault As Exception = Nothing
        MessageFault = Nothing
        Dim t As New Thread(Sub()
                                Try
                                    job()
                                Catch ex As Exception
                                    fault = ex
                                Finally
                                    Try
                                        For Each f In Application.OpenForms.Cast(Of Form)().Where(Function(x) x IsNot SharedData.RasMapper).ToList()
                                            f.Close()
                                        Next
                                        If SharedData.RasMapper IsNot Nothing Then SharedData.RasMapper.ForceCloseProject()
                                    Catch
                                    End Try
                                End Try
                            End Sub)
        t.SetApartmentState(ApartmentState.STA)
        t.IsBackground = True
        t.Start()
        If Not t.Join(TimeSpan.FromSeconds(seconds)) Then
            t.Abort()
            Assert.Fail("The window job did not finish within " & seconds & " s.")
        End If
        If fault IsNot Nothing Then ExceptionDispatchInfo.Capture(fault).Throw()
        If MessageFault IsNot Nothing Then ExceptionDispatchInfo.Capture(MessageFault).Throw()
    End Sub

    ''' <summary>Opens the main window on a new project in the folder, as PipeServer Mapper does.</summary>
    Public Function OpenWindow(dir As String) As RASMapper
        Dim com As New RASMapperCom()
        com.ShowRasMapper(Path.Combine(dir, "landcover.rasmap"), "")
        Return SharedData.RasMapper
    End Function

    ''' <summary>The item of the main menu with the given texts.</summary>
    Public Function MenuItem(form As Form, top As String, item As String) As ToolStripMenuItem
        Dim topItem = form.MainMenuStrip.Items.OfType(Of ToolStripMenuItem)().First(Function(i) i.Text = top)
        Return topItem.DropDownItems.OfType(Of ToolStripMenuItem)().First(Function(i) i.Text = item)
    End Function

    ''' <summary>Every control of the form, at any depth.</summary>
    Public Function AllControls(c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control)().SelectMany(Function(x) {x}.Concat(AllControls(x)))
    End Function

    ''' <summary>The item of the layer's context menu (as a right click opens it) at the given texts (menu, submenu...).</summary>
    Public Function ContextItem(node As TreeNode, ParamArray texts As String()) As ToolStripMenuItem
        node.ContextMenuStrip.Show(node.TreeView, New System.Drawing.Point(5, 5))
        node.ContextMenuStrip.Close()
        Dim item As ToolStripMenuItem = Nothing
        Dim items = node.ContextMenuStrip.Items
        For Each t In texts
            item = items.OfType(Of ToolStripMenuItem)().First(Function(i) i.Text = t)
            items = item.DropDownItems
        Next
        Return item
    End Function

    Public Function Button(f As Form, text As String) As Button
        Return AllControls(f).OfType(Of Button)().FirstOrDefault(Function(b) b.Text = text)
    End Function

    ''' <summary>
    ''' When a visible form (other than the main window) matching the test is shown on this thread,
    ''' runs the answer on it once, the way a user acts on a dialog.
    ''' </summary>
    Public Sub WhenShown(match As Func(Of Form, Boolean), answer As Action(Of Form))
        Dim t As New System.Windows.Forms.Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               Dim dlg = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f IsNot SharedData.RasMapper AndAlso f.Visible AndAlso match(f))
                               If dlg Is Nothing Then Return
                               t.Stop()
                               t.Dispose()
                               Try
                                   answer(dlg)
                               Catch ex As Exception
                                   MessageFault = ex
                                   dlg.Close()
                               End Try
                           End Sub
        t.Start()
    End Sub

    Public Function NewFolder() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "landcoverjobs_" & Guid.NewGuid().ToString("N"))).FullName
    End Function

    ''' <summary>UTM zone 15N (NAD83) as an ESRI .prj.</summary>
    Public Function WritePrj(dir As String) As String
        Dim prj = Path.Combine(dir, "utm15n.prj")
        Call New Geospatial.GDALAssist.EPSGProjection(26915).ExportEsri(prj)
        Return prj
    End Function

End Module
