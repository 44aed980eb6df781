' The jobs share the map library's static settings and meshing state, so these tests run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Inputs of the geometry job tests only.</summary>
Public Module GeometryHelpers

    ''' <summary>A UTM zone 15N projection file, for jobs that need the project's SRS.</summary>
    Public Function WriteProjection(dir As String) As String
        Dim prj As String = Path.Combine(dir, "utm15.prj")
        File.WriteAllText(prj, "PROJCS[""WGS_1984_UTM_Zone_15N"",GEOGCS[""GCS_WGS_1984"",DATUM[""D_WGS_1984"",SPHEROID[""WGS_1984"",6378137.0,298.257223563]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]],PROJECTION[""Transverse_Mercator""],PARAMETER[""False_Easting"",500000.0],PARAMETER[""False_Northing"",0.0],PARAMETER[""Central_Meridian"",-93.0],PARAMETER[""Scale_Factor"",0.9996],PARAMETER[""Latitude_Of_Origin"",0.0],UNIT[""Meter"",1.0]]")
        Return prj
    End Function

    ''' <summary>A terrain built from one raster as RasProcess CreateTerrain builds one.</summary>
    Public Function CreateTerrain(dir As String, raster As String) As String
        Dim md As New TiffAssist.TiffMetadata(Of Single)(-9999.0F, TiffAssist.RoundTo.Thousandths)
        Dim create As New RasMapperLib.TerrainComputable(md, True, Nothing, New List(Of String) From {raster}, dir, "Terrain", Single.NaN, False, False, False)
        create.Run(CType(Nothing, Global.Utility.Progress.ProgressReporter))
        Assert.True(create.Succeeded)
        Return create.TerrainFilename
    End Function

    ''' <summary>Runs the job on a new STA thread; a job still running after the limit is aborted and fails.</summary>
    Public Sub RunSta(job As Action, Optional seconds As Integer = 60)
        Dim fault As Exception = Nothing
        Dim t As New System.Threading.Thread(Sub()
                                                 Try
                                                     job()
                                                 Catch ex As Exception
                                                     fault = ex
                                                 End Try
                                             End Sub)
        t.SetApartmentState(System.Threading.ApartmentState.STA)
        t.IsBackground = True
        t.Start()
        If Not t.Join(TimeSpan.FromSeconds(seconds)) Then
            Dim open As String = String.Join("; ", System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form)().
                Select(Function(f) f.Text & ": " & String.Join(" | ", f.Controls.Cast(Of System.Windows.Forms.Control)().Select(Function(c) c.Text))))
            t.Abort()
            Assert.Fail("The job did not finish within " & seconds & " s. Open windows: " & open)
        End If
        If fault IsNot Nothing Then System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(fault).Throw()
    End Sub
End Module
