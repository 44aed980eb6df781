Imports System.Reflection
Imports RasMapperLib

<Collection("GDAL")>
Public Class ResultsFileChangeTests

    ''' <summary>
    ''' The results file of a loaded unsteady plan changes (the plan is computed again) while its maps
    ''' show the Max and the Min profile: the maps keep showing Max and Min.
    ''' </summary>
    <Fact>
    Public Sub MaxAndMinMapsKeepTheirProfileWhenTheResultsFileChanges()
        Dim dir As String = PlanFile.NewFolder()
        Dim hdf As String = PlanFile.Write(dir, Nothing, Function(t, c) 5.0F)
        SharedData.RasMapFilename = Path.Combine(dir, "Project.rasmap")
        Dim mapper As New RASMapper()
        Try
            Assert.NotEqual(IntPtr.Zero, mapper.Handle)
            Dim res = mapper.ResultsGroup.EnsureResult(hdf)
            Dim maps As New List(Of RASResultsMap) From {New RASResultsMap(res, Mapping.MapTypes.Elevation), New RASResultsMap(res, Mapping.MapTypes.Elevation)}
            res.Nodes.AddRange(maps.ToArray())
            maps(0).ProfileIndex = RASResultsMap.MaxProfileIndex
            maps(1).ProfileIndex = RASResultsMap.MinProfileIndex
            Assert.Equal(RASResultsMap.MinProfileIndex, maps(1).ProfileIndex)

            ' What the results file's watcher runs when the file is written again.
            GetType(RASResults).GetMethod("OnSourceFileChanged", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(res, New Object() {Nothing, Nothing})

            Assert.Equal(RASResultsMap.MaxProfileIndex, maps(0).ProfileIndex)
            Assert.Equal(RASResultsMap.MinProfileIndex, maps(1).ProfileIndex)
        Finally
            mapper.Dispose()
            SharedData.RasMapper = Nothing
            SharedData.RasMapFilename = ""
        End Try
    End Sub
End Class
