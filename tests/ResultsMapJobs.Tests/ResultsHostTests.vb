''' <summary>
''' The host's messages: the host program writes its commands into the main window's
''' messenger box (WM_SETTEXT on the handle the window sends it), carriage-return separated;
''' under Mono the message is the box's text being set, which raises the window's TextChanged handler.
''' </summary>
<Collection("Window")>
Public Class ResultsHostTests

    ''' <summary>
    ''' "simulationcomplete" with the plan file the host has just computed adds that plan's results
    ''' to the Results group, loaded (its output times and 2D area); the same message again keeps
    ''' the one node.
    ''' </summary>
    <Fact>
    Public Sub SimulationCompleteLoadsTheComputedPlan()
        Window.Run(Sub()
                       Dim dir = PlanFile.NewFolder()
                       Dim terrain = PlanFile.CreateTerrain(dir)
                       PlanFile.Write(dir, terrain, Function(t, c) 12.5F)
                       Dim com As New RASMapperCom()
                       com.ShowRasMapper(PlanFile.WriteRasmap(dir), "")
                       Dim form = SharedData.RasMapper
                       Dim hdf = PlanFile.Write(dir, terrain, Function(t, c) 9.0F, "Plan.p02.hdf")
                       Dim messenger = Find(Of TextBox)(form, "tbCOMMessengerVB6")

                       messenger.Text = "simulationcomplete" & vbCr & hdf

                       Dim res = form.ResultsGroup.FindResult(hdf)
                       Assert.NotNull(res)
                       Assert.Equal(2, form.ResultsGroup.FindAllResults().Count)
                       Assert.True(res.UnsteadyHydraulics, res.ErrorMessage)
                       Assert.Equal(PlanFile.ProfileNames, res.ProfileNames.ToArray())
                       Assert.Equal(PlanFile.MeshName, res.Geometry.D2FlowArea.GetFeatureName(0))

                       messenger.Text = ""
                       messenger.Text = "simulationcomplete" & vbCr & hdf
                       Assert.Same(res, form.ResultsGroup.FindResult(hdf))
                       Assert.Equal(2, form.ResultsGroup.FindAllResults().Count)
                   End Sub)
    End Sub

    ''' <summary>
    ''' A plan shown before its computation (an error, no output) and computed again by the host is
    ''' read again when its file is rewritten: the node keeps its maps, gets the output times, and
    ''' the old file's error is not kept.
    ''' </summary>
    <Fact>
    Public Sub ARecomputedPlanIsReloadedWithoutItsOldError()
        Window.Run(Sub()
                       Dim dir = PlanFile.NewFolder()
                       Dim terrain = PlanFile.CreateTerrain(dir)
                       Dim hdf = PlanFile.Write(dir, terrain, Nothing)
                       Dim com As New RASMapperCom()
                       com.ShowRasMapper(PlanFile.WriteRasmap(dir), "")
                       Dim form = SharedData.RasMapper
                       Dim res = form.ResultsGroup.FindAllResults().Single()
                       Assert.NotEmpty(res.ErrorMessage)

                       ' The host computes into a temporary plan file and copies it over the plan.
                       File.Copy(PlanFile.Write(dir, terrain, Function(t, c) 12.5F, "Plan.p01.tmp.hdf"), hdf, True)
                       Find(Of TextBox)(form, "tbCOMMessengerVB6").Text = "simulationcomplete" & vbCr & hdf
                       ' The reload comes from the file watcher through the window's message loop.
                       Dim until = Date.Now.AddSeconds(10)
                       While Date.Now < until AndAlso (res.ProfileNames Is Nothing OrElse res.ProfileNames.Count = 0)
                           Application.DoEvents()
                           Thread.Sleep(50)
                       End While
                       Application.DoEvents()

                       Assert.Same(res, form.ResultsGroup.FindAllResults().Single())
                       Assert.Equal(PlanFile.ProfileNames, res.ProfileNames.ToArray())
                       Assert.Equal("", res.ErrorMessage)
                       Assert.Equal(3, res.FindAllMaps().Count)
                   End Sub)
    End Sub
End Class
