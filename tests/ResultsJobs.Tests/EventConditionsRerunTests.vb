Imports RasMapperLib

<Collection("GDAL")>
Public Class EventConditionsRerunTests

    ''' <summary>
    ''' RasProcess CompleteEventConditions run again on a plan it has already completed, after the
    ''' constant precipitation lost its value: the second run fails, and the file no longer reports
    ''' complete with the first run's data.
    ''' </summary>
    <Fact>
    Public Sub AFailedRerunNoLongerReportsTheEventFileComplete()
        Dim hdf As String = EventConditionsTests.PlanWithConstantPrecipitation()
        Dim precip As String = PrecipitationLayer.HDFPrecipGroupName
        Dim first = ProgramRunner.Run("RasProcess.exe", "CompleteEventConditions ResultFilename=" & ProgramRunner.Q(hdf))
        Assert.True(RASEventConditions.EventFileComplete(hdf), first.Item2)

        Using hw As New H5Assist.H5Writer(hdf, True, False)
            hw.DeleteAttribute(precip, PrecipitationLayer.PrecipConstantAttribute)
        End Using
        Dim second = ProgramRunner.Run("RasProcess.exe", "CompleteEventConditions ResultFilename=" & ProgramRunner.Q(hdf))

        Assert.DoesNotContain("Completed Writing Event Condition Data", second.Item2)
        Assert.False(RASEventConditions.EventFileComplete(hdf), second.Item2)
    End Sub
End Class
