' User stationing along a river from stationing markers that do not sit at the river's ends
' (UserStationingComputer.LoadRiverStationing, as the cross-section river stations use it): the
' stretches past the first and last markers are extended from those markers.
<Collection("GDAL")>
Public Class UserStationingTests

    <Fact>
    Public Sub StationsBeyondTheMarkersAreExtendedFromTheNearestMarker()
        Dim dir As String = NewFolder()
        RasMapperLib.SharedData.RasMapFilename = Path.Combine(dir, "Project.rasmap")
        RasMapperLib.SharedData.RasMapper = New RasMapperLib.RASMapper()
        Try
            Dim geom = GeometryFeatureSetTests.NewGeometry(dir)
            geom.River.AddFeature(New RasMapperLib.Polyline(New RasMapperLib.PointMs({0, 1000}, {500, 500})))
            geom.River.SetRiverName(0, "Creek")
            geom.River.SetReachName(0, "Upper")
            geom.LoadSaveAllLayers()

            ' Markers 200 and 800 along the river, user stations 5000 and 2000.
            Dim markers As New List(Of Tuple(Of Double, Double)) From {Tuple.Create(200.0, 5000.0), Tuple.Create(800.0, 2000.0)}
            Dim stationing = RasMapperLib.UserStationingComputer.LoadRiverStationing(geom, "Creek", markers)
            Dim f As Double = RasMapperLib.SharedData.RSConversionFactor()
            Assert.Equal(5000 + 100 * f, stationing.InterpolateUserStation(100), 6)
            Assert.Equal(3500.0, stationing.InterpolateUserStation(500), 6)
            Assert.Equal(2000 - 100 * f, stationing.InterpolateUserStation(900), 6)
        Finally
            RasMapperLib.SharedData.RasMapper = Nothing
            RasMapperLib.SharedData.RasMapFilename = ""
        End Try
    End Sub
End Class
