' Sets GDAL up once, the way the programs do (GDALSetup.InitializeMultiplatform on the GDAL folder
' beside them), before SharedData is first touched: SharedData's own setup would otherwise show a
' modal message box. Faults raised inside window messages are kept for the running test.
' Linked into each window test project; it compiles into that project's namespace.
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

    ''' <summary>
    ''' The tests build to bin/tests/&lt;Name&gt;/; the programs are in bin/. The test host may run a
    ''' shadow copy of the test assembly, so the folder is the domain's, not the assembly's.
    ''' </summary>
    Public ReadOnly Property Bin As String
        Get
            Return Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", ".."))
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
            Dim open As String = ""
            Try
                open = String.Join("; ", Application.OpenForms.Cast(Of Form)().Select(Function(f) f.GetType().Name & " '" & f.Text & "'"))
            Catch
            End Try
            t.Abort()
            Assert.Fail("The window job did not finish within " & seconds & " s. Open windows: " & open)
        End If
        If fault IsNot Nothing Then System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(fault).Throw()
        If MessageFault IsNot Nothing Then System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(MessageFault).Throw()
    End Sub

    ''' <summary>Opens the main window on a new project in the folder, as PipeServer Mapper does.</summary>
    Public Function OpenWindow(dir As String) As RASMapper
        Dim com As New RASMapperCom()
        com.ShowRasMapper(Path.Combine(dir, "project.rasmap"), "")
        Return SharedData.RasMapper
    End Function

    ''' <summary>The item of the main menu with the given texts.</summary>
    Public Function MenuItem(form As Form, top As String, item As String) As ToolStripMenuItem
        Dim topItem = form.MainMenuStrip.Items.OfType(Of ToolStripMenuItem)().First(Function(i) i.Text = top)
        Return topItem.DropDownItems.OfType(Of ToolStripMenuItem)().First(Function(i) i.Text = item)
    End Function

    ''' <summary>Opens the node's right-click menu and returns its item at the path of texts.</summary>
    Public Function ContextItem(node As TreeNode, ParamArray texts As String()) As ToolStripMenuItem
        Dim cms = node.ContextMenuStrip
        cms.Show(node.TreeView, New System.Drawing.Point(5, 5))
        Dim items As ToolStripItemCollection = cms.Items
        Dim found As ToolStripMenuItem = Nothing
        For Each t In texts
            found = items.OfType(Of ToolStripMenuItem)().FirstOrDefault(Function(i) i.Text = t)
            If found Is Nothing Then Assert.Fail("No item " & t & " among: " & String.Join(", ", items.Cast(Of ToolStripItem)().Select(Function(i) i.Text)))
            items = found.DropDownItems
        Next
        cms.Close()
        Return found
    End Function

    ''' <summary>Every control of the form, at any depth.</summary>
    Public Function AllControls(c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control)().SelectMany(Function(x) {x}.Concat(AllControls(x)))
    End Function

    Public Function Button(f As Form, text As String) As Button
        Return AllControls(f).OfType(Of Button)().FirstOrDefault(Function(b) b.Text = text)
    End Function

    ''' <summary>
    ''' When a visible form (other than the main window) matching the test is shown on this thread,
    ''' runs the answer on it once, the way a user acts on a dialog.
    ''' </summary>
    Public Sub WhenShown(match As Func(Of Form, Boolean), answer As Action(Of Form), Optional settleTicks As Integer = 0)
        Dim t As New System.Windows.Forms.Timer With {.Interval = 100}
        Dim seen As Integer = 0
        AddHandler t.Tick, Sub()
                               Dim dlg = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f IsNot SharedData.RasMapper AndAlso f.Visible AndAlso match(f))
                               If dlg Is Nothing Then Return
                               seen += 1
                               If seen <= settleTicks Then Return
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

    ''' <summary>
    ''' Answers the next file dialog shown over the owner (or over the main window): types the file name
    ''' and presses Open or Save. The dialog is left a second first: Mono's file view makes thumbnails of
    ''' the images listed on a thread, and closing the dialog while it runs can deadlock.
    ''' </summary>
    Public Sub AnswerFileDialog(owner As Form, filename As String)
        WhenShown(Function(f) f IsNot owner AndAlso f.GetType().FullName.StartsWith("System.Windows.Forms"),
                  Sub(dlg)
                      Dim name = AllControls(dlg).OfType(Of ComboBox)().First(Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown)
                      name.Text = filename
                      AllControls(dlg).OfType(Of Button)().First(Function(b) b.Text = "Open" OrElse b.Text = "Save").PerformClick()
                  End Sub, 10)
    End Sub

    Public Sub AnswerFileDialog(filename As String)
        AnswerFileDialog(Nothing, filename)
    End Sub

    ''' <summary>A new empty folder under the temporary folder, named after the test project.</summary>
    Public Function NewFolder() As String
        Dim project As String = GetType(WindowFixture).Assembly.GetName().Name.ToLowerInvariant()
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), project & "_" & Guid.NewGuid().ToString("N"))).FullName
    End Function

    ''' <summary>UTM zone 15N (NAD83) as an ESRI .prj.</summary>
    Public Function WritePrj(dir As String) As String
        Dim prj = Path.Combine(dir, "utm15n.prj")
        Call New Geospatial.GDALAssist.EPSGProjection(26915).ExportEsri(prj)
        Return prj
    End Function
End Module
