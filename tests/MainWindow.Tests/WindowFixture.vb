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

''' <summary>Runs window jobs on their own STA thread, with a time limit, and drives the file dialogs.</summary>
Public Module Window

    Public MessageFault As Exception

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

    ''' <summary>The item of the main menu with the given texts.</summary>
    Public Function MenuItem(form As Form, top As String, item As String) As ToolStripMenuItem
        Dim topItem = form.MainMenuStrip.Items.OfType(Of ToolStripMenuItem)().First(Function(i) i.Text = top)
        Return topItem.DropDownItems.OfType(Of ToolStripMenuItem)().First(Function(i) i.Text = item)
    End Function

    Public Function LayerNames(group As TreeNode) As String()
        Return group.Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text).ToArray()
    End Function

    ''' <summary>
    ''' Answers the next file dialog opened on this thread: types the file name and presses Open,
    ''' as a user does.
    ''' </summary>
    Public Sub AnswerFileDialog(owner As Form, filename As String)
        ' Mono's file dialog can deadlock with its thumbnail thread when answered at once, so the
        ' answer waits about a second after the dialog shows.
        Dim t As New System.Windows.Forms.Timer With {.Interval = 100}
        Dim seen As Integer = 0
        AddHandler t.Tick, Sub()
                               Dim dlg = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f IsNot owner AndAlso f.Visible)
                               If dlg Is Nothing Then Return
                               seen += 1
                               If seen < 10 Then Return
                               t.Stop()
                               t.Dispose()
                               Try
                                   Dim name = dlg.Controls.OfType(Of ComboBox)().First(Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown)
                                   name.Text = filename
                                   dlg.Controls.OfType(Of Button)().First(Function(b) b.Text = "Open").PerformClick()
                               Catch ex As Exception
                                   MessageFault = ex
                                   dlg.Close()
                               End Try
                           End Sub
        t.Start()
    End Sub

    Public Function NewFolder() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
    End Function

    ''' <summary>A 10 x 10 GeoTIFF of cells of 1 with its top-left corner at (0, 10), value = row + column.</summary>
    Public Function WriteTiff(dir As String, name As String) As String
        Dim tif As String = Path.Combine(dir, name & ".tif")
        Dim data(9, 9) As Single
        For r = 0 To 9
            For c = 0 To 9
                data(r, c) = r + c
            Next
        Next
        TiffAssist.FloatTiffWriter.Write(tif, data, New TiffAssist.TiffMetadata(Of Single)(-9999))
        Geospatial.GDALAssist.Metadata.SetLocationInfo(tif, 0, 10, 1)
        Return tif
    End Function

    ''' <summary>A project file as the program writes it on Windows, with the rasters as map layers.</summary>
    Public Function WriteRasmap(dir As String, name As String, ParamArray layers As String()) As String
        Dim rasmap As String = Path.Combine(dir, name & ".rasmap")
        Dim xml As String = "<RASMapper><Version>2.0.0</Version><MapLayers Checked=""True"" Expanded=""True"">" &
            String.Concat(layers.Select(Function(l) "<Layer Name=""" & l & """ Type=""InterpolatedLayer"" Checked=""True"" Filename="".\" & l & ".tif"" />")) &
            "</MapLayers></RASMapper>"
        File.WriteAllText(rasmap, xml)
        Return rasmap
    End Function
End Module
