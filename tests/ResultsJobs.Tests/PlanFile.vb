Imports RasMapperLib

''' <summary>
''' A small plan results file: the geometry part written by the project's own geometry code
''' (an empty geometry and one 2D flow area meshed by MeshFV2D), then the plan information and the
''' unsteady output the compute engine would write (time stamps and cell water surfaces).
''' </summary>
Public Module PlanFile

    Public Const MeshName As String = "Area1"
    Public ReadOnly ProfileNames As String() = {"01JAN2000 00:00:00", "01JAN2000 01:00:00"}

    Public ReadOnly Property Utm15N As Geospatial.GDALAssist.Projection
        Get
            Return New Geospatial.GDALAssist.EPSGProjection(32615)
        End Get
    End Property

    Public Function NewFolder() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
    End Function

    ''' <summary>A 20 x 20 GeoTIFF, cells of 1 from (0, 0) to (20, 20), elevation = column + 1, in UTM zone 15N.</summary>
    Public Function WriteElevationTiff(dir As String) As String
        Dim tif As String = Path.Combine(dir, "dem.tif")
        Dim data(19, 19) As Single
        For r = 0 To 19
            For c = 0 To 19
                data(r, c) = c + 1
            Next
        Next
        TiffAssist.FloatTiffWriter.Write(tif, data, New TiffAssist.TiffMetadata(Of Single)(-9999))
        Geospatial.GDALAssist.Metadata.SetLocationInfo(tif, 0, 20, 1)
        Geospatial.GDALAssist.Metadata.SetProjectionInfo(tif, Utm15N)
        Return tif
    End Function

    ''' <summary>A terrain built from the raster in the project's projection, as the terrain dialog builds one.</summary>
    Public Function CreateTerrain(dir As String) As String
        Dim md As New TiffAssist.TiffMetadata(Of Single)(-9999.0F, TiffAssist.RoundTo.Thousandths)
        Dim create As New TerrainComputable(md, True, Utm15N, New List(Of String) From {WriteElevationTiff(dir)}, dir, "Terrain", Single.NaN, False, False, False)
        create.Run(CType(Nothing, Global.Utility.Progress.ProgressReporter))
        Assert.True(create.Succeeded)
        Return create.TerrainFilename
    End Function

    ''' <summary>
    ''' Writes Plan.p01.hdf in dir: a 2D area over (2, 2)-(18, 18) with 4 x 4 cells of 4, its
    ''' geometry associated with the terrain (when one is given), and output times one an hour
    ''' (hours of them, two by default: ProfileNames); the water surface of every cell is
    ''' wse(time index, cell index), and the normal velocity of every face faceVelocity(time index,
    ''' face index) when given. The plan information's simulation window is the first two hours
    ''' whatever the number of output times. Without wse, the file is the plan as it stands before its
    ''' computation (no output), under the given name. With output, the compute messages (rich text)
    ''' are written to the results summary when given.
    ''' </summary>
    Public Function Write(dir As String, terrain As String, wse As Func(Of Integer, Integer, Single), Optional name As String = "Plan.p01.hdf", Optional faceVelocity As Func(Of Integer, Integer, Single) = Nothing, Optional computeMessages As String = Nothing, Optional hours As Integer = 2) As String
        Dim hdf As String = Path.Combine(dir, name)
        Dim geom As RASGeometry = RASGeometry.CreateEmpty(hdf, "Geom", SharedData.EnumUnits.SIUnits)
        If terrain IsNot Nothing Then geom.SetTerrain(New TerrainLayer("Terrain", terrain))

        Dim perim As New Polygon(New PointMs(New Double() {2, 18, 18, 2}, New Double() {2, 2, 18, 18}))
        Dim centers As New PointMs
        For y = 4 To 16 Step 4
            For x = 4 To 16 Step 4
                centers.Add(New PointM(x, y))
            Next
        Next
        Dim mesh As New MeshFV2D(perim, centers)
        Assert.True(mesh.IsComplete, mesh.StatusMessage)
        Dim areas As RASD2FlowArea = geom.D2FlowArea
        areas.AddFeature(mesh)
        areas.SetFeatureName(0, MeshName)
        areas.SetMeshUpToDate(0, True)
        areas.SetMeshHasBeenRecomputed(0, True)
        Assert.True(areas.SaveFeatureTable())
        Dim cellCount As Integer = mesh.CellCount

        Using hw As New H5Assist.H5Writer(hdf, True, False)
            WritePlanInformation(hw)
            If wse Is Nothing Then Return hdf

            Dim ts As String = RASResults.sUnsteadyProfileGroup
            For Each g In {"Results", "Results/Unsteady", "Results/Unsteady/Output", RASResults.sUnsteadyOutputBlocks,
                           RASResults.sUnsteadyBaseOutput, ts, ts & RASResults.sD2FlowAreas, ts & RASResults.sD2FlowAreas & "/" & MeshName}
                hw.CreateGroup(g)
            Next
            WriteOutputTimes(hw, hours)
            Dim ws(hours - 1, cellCount - 1) As Single
            For t = 0 To hours - 1
                For c = 0 To cellCount - 1
                    ws(t, c) = wse(t, c)
                Next
            Next
            hw.WriteArray(Names.ResultsDatasets.Unsteady.TimeSeriesOutput.FlowAreas.WaterSurface(MeshName), ws)
            If faceVelocity IsNot Nothing Then
                Dim fv(hours - 1, mesh.FaceCount - 1) As Single
                For t = 0 To hours - 1
                    For f = 0 To mesh.FaceCount - 1
                        fv(t, f) = faceVelocity(t, f)
                    Next
                Next
                hw.WriteArray(Names.ResultsDatasets.Unsteady.TimeSeriesOutput.FlowAreas.FaceVelocity(MeshName), fv)
            End If
            If computeMessages IsNot Nothing Then
                hw.CreateGroup("Results/Summary")
                hw.WriteArray("Results/Summary/Compute Messages (rtf)", {computeMessages})
            End If
        End Using
        Return hdf
    End Function

    ''' <summary>
    ''' The plan information group the compute engine writes: the plan's name and short ID and its
    ''' simulation window, the first two output times (ProfileNames).
    ''' </summary>
    Friend Sub WritePlanInformation(hw As H5Assist.H5Writer)
        Dim info As String = "Plan Data/Plan Information"
        hw.CreateGroup("Plan Data")
        hw.CreateGroup(info)
        hw.WriteAttribute(Of String)(info, "Plan Name", "Test Plan")
        hw.WriteAttribute(Of String)(info, "Plan ShortID", "P01")
        hw.WriteAttribute(Of String)(info, "Simulation Start Time", ProfileNames(0))
        hw.WriteAttribute(Of String)(info, "Simulation End Time", ProfileNames(1))
    End Sub

    ''' <summary>
    ''' The output times, one an hour from 01JAN2000 00:00, as Time (days) and Time Date Stamp in the
    ''' unsteady time series group, which must exist. Two hours give ProfileNames.
    ''' </summary>
    Friend Sub WriteOutputTimes(hw As H5Assist.H5Writer, hours As Integer)
        Dim ts As String = RASResults.sUnsteadyProfileGroup
        Dim times(hours - 1) As Double
        Dim stamps(hours - 1) As String
        For t = 0 To hours - 1
            times(t) = t / 24.0
            stamps(t) = New Date(2000, 1, 1).AddHours(t).ToString("ddMMMyyyy HH:mm:ss", Globalization.CultureInfo.InvariantCulture).ToUpperInvariant()
        Next
        hw.WriteArray(ts & "/Time", times)
        hw.WriteArray(ts & "/Time Date Stamp", stamps)
    End Sub

    ''' <summary>The project's projection as an ESRI .prj in dir.</summary>
    Public Function WritePrj(dir As String) As String
        Dim prj As String = Path.Combine(dir, "Project.prj")
        Utm15N.ExportEsri(prj)
        Return prj
    End Function

    ''' <summary>
    ''' A project file naming its projection, the terrain and the plan's results, with one Depth map at the
    ''' second output time, as the program saves one.
    ''' </summary>
    Public Function WriteRasmap(dir As String) As String
        Dim rasmap As String = Path.Combine(dir, "Project.rasmap")
        Utm15N.ExportEsri(Path.Combine(dir, "Project.prj"))
        File.WriteAllText(rasmap, "<RASMapper><Version>2.0.0</Version><RASProjectionFilename Filename="".\Project.prj"" />" &
            "<Results Checked=""True"" Expanded=""True""><Layer Name=""Test Plan"" Type=""RASResults"" Checked=""True"" Filename="".\Plan.p01.hdf"">" &
            "<Layer Name=""Depth"" Type=""RASResultsMap"" Checked=""True""><MapParameters MapType=""depth"" OutputMode=""Dynamic Surface"" ProfileIndex=""1"" ProfileName=""" & ProfileNames(1) & """ /></Layer>" &
            "</Layer></Results>" &
            "<Terrains Checked=""True""><Layer Name=""Terrain"" Type=""TerrainLayer"" Checked=""False"" Filename="".\Terrain.hdf"" /></Terrains>" &
            "</RASMapper>")
        Return rasmap
    End Function
End Module
