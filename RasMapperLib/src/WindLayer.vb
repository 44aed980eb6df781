' Wraps a pair of time-series rasters, one of wind speed and one of wind direction, as a map
' layer. The layer can be animated by profile index, and each profile is labelled with a DSS-style
' date string. For drawing and highlighting, both rasters are reprojected into the project
' projection when an override projection is set, then resampled onto the plot grid and turned into
' magnitudes and X/Y components. A shared parser reads the wind settings from a RAS HDF file and
' builds a wind layer of the right kind, or no layer at all. RasterizeSaveData writes X/Y
' components for the in-range time steps on the native speed grid, then writes element samples and
' metadata.
Imports System.Xml
Imports System.Runtime.InteropServices
Imports H5Assist
Imports Geospatial.GDALAssist
Imports Geospatial.Rasters
Imports RasMapperLib.Utilities
Imports Geospatial.PairedData
Imports Utility.Progress
Imports Utility.Extensions


'''<summary>
'''Layer showing wind built from speed and direction time series rasters
'''</summary>
Public Class WindLayer
    Inherits Layer
    Implements IWindLayer
    Implements IVelocityLayer

    ''' <summary>
    ''' Group paths inside the RAS HDF file; the direction and speed groups carry the Enabled, Mode,
    ''' Source, Ratio and projection attributes that TryParseWindLayer reads.
    ''' </summary>
    Public Const HDFWindGroupName As String = "Event Conditions/Meteorology/Wind"
    Public Const HDFWindDirectionGroupName As String = "Event Conditions/Meteorology/Wind Direction"
    Public Const HDFWindSpeedGroupName As String = "Event Conditions/Meteorology/Wind Speed"

    ''' <summary>
    ''' Component groups that EnsureClean deletes together with the speed and direction groups.
    ''' </summary>
    Public Const HDFWindVxGroupName As String = "Event Conditions/Meteorology/Wind Velocity X"
    Public Const HDFWindVyGroupName As String = "Event Conditions/Meteorology/Wind Velocity Y"

    ''' <summary>
    ''' Keys passed to RASEventConditions.GetImportedMetRasterDatasetName to find the imported speed
    ''' and direction rasters inside the same HDF file.
    ''' </summary>
    Public Const sWindSpeed As String = "Wind Speed"
    Public Const sWindDirection As String = "Wind Direction"

#Region "Members / Properties"

    ''' <summary>
    ''' Source rasters, fixed at construction; either may be Nothing, and every reader here checks
    ''' for that before use.
    ''' </summary>
    Private ReadOnly _spd As ITimeSeriesRaster(Of Single)
    Private ReadOnly _dir As ITimeSeriesRaster(Of Single)
    Private _UsesSurfaceFill As Boolean = True
    Public Overrides ReadOnly Property UsesSurfaceFill As Boolean
        Get
            Return _UsesSurfaceFill
        End Get
    End Property

    Public Overrides ReadOnly Property Extent As Extent
        Get
            ' The extent is computed once and cached; later changes to OverrideProjection or the
            ' project projection do not refresh it here.
            If Not _lastKnownExtent Is Nothing Then
                Return _lastKnownExtent
            End If
            If _spd Is Nothing Then Return Extent.NullExtent
            ' Uses the reprojected speed raster's valid extent when a reprojection applies,
            ' otherwise the native one.
            Dim repro = Me.GetReprojected(_spd)
            If repro Is Nothing Then
                _lastKnownExtent = _spd.ValidExtent.Convert
            Else
                _lastKnownExtent = repro.ValidExtent.Convert
            End If
            Return _lastKnownExtent
        End Get
    End Property

    Private _windOverrideProj As Projection
    ''' <summary>
    ''' Projection of the source rasters when it differs from the project; GetReprojected only
    ''' reprojects when both this and the project projection are set.
    ''' </summary>
    Public Property OverrideProjection As Projection
        Get
            Return _windOverrideProj
        End Get
        Set(value As Projection)
            _windOverrideProj = value
        End Set
    End Property

    Private _Ratio As Single = 1.0F
    ''' <summary>
    ''' Multiplier applied to speed values, never to directions; cells holding -9999 are skipped by
    ''' ArrayMultiplyAll.
    ''' </summary>
    Public Property Ratio As Single Implements IMeteorologyLayer.Ratio
        Get
            Return _Ratio
        End Get
        Set(value As Single)
            _Ratio = value
        End Set
    End Property

    '''<summary>
    '''Attributes that determine what capabilities are available for the current layer
    '''</summary>
    Private _CanProvideMinMax As Boolean = False
    ''' <summary>
    ''' No code in this class changes these capability flags: min/max stays off and animation stays
    ''' on.
    ''' </summary>
    Private _CanAnimate As Boolean = True
    Public ReadOnly Property CanProvideMinMax As Boolean Implements IAnimatingLayer.CanProvideMinMax
        Get
            Return Me._CanProvideMinMax
        End Get
    End Property

    Public ReadOnly Property CanAnimate As Boolean
        Get
            Return Me._CanAnimate
        End Get
    End Property

    '''<summary>
    '''Properties that indicate which aspect of the raster set is being represented
    '''</summary>
    Private _IsMinProfile As Boolean = False
    Private _IsMaxProfile As Boolean = False
    Public ReadOnly Property IsProfile As Boolean Implements IAnimatingLayer.IsProfile
        Get
            ' A profile counts as selected only when the index lies in [0, ProfileCount); for
            ' example, -1 from XML load or any index on a layer whose constructor failed gives a
            ' null profile.
            Return _currentBandIndex >= 0 AndAlso _currentBandIndex < ProfileCount
        End Get
    End Property

    Public ReadOnly Property IsMinProfile As Boolean Implements IAnimatingLayer.IsMinProfile
        Get
            Return Me._IsMinProfile
        End Get
    End Property

    Public ReadOnly Property IsMaxProfile As Boolean Implements IAnimatingLayer.IsMaxProfile
        Get
            Return Me._IsMaxProfile
        End Get
    End Property

    Public ReadOnly Property IsNullProfile As Boolean Implements IAnimatingLayer.IsNullProfile
        Get
            Return Not IsProfile
        End Get
    End Property


    ''' <summary>
    ''' More minimal way of determining a Profile, merely by index. (Basically, an easy way to "jump in"
    ''' to an input wind Raster)
    ''' </summary>
    Private _currentBandIndex As Integer
    ''' <summary>
    ''' The setter does not range-check, so callers rely on IsProfile and IsNullProfile to catch
    ''' out-of-range values.
    ''' </summary>
    Public Property CurrentProfileIndex As Integer
        Get
            Return Me._currentBandIndex
        End Get
        Set(value As Integer)
            _currentBandIndex = value
        End Set
    End Property

    ''' <summary>
    ''' Returns just a string name of the current profile.
    ''' </summary>
    Public ReadOnly Property CurrentProfileName As String
        Get
            ' Guarded, so _profiles is only indexed when the index is in range.
            If IsNullProfile Then Return "None"
            Return _profiles(CurrentProfileIndex)
        End Get
    End Property


    ''' <summary>
    ''' Both lists are filled only when the constructor succeeds; otherwise they stay Nothing and
    ''' ProfileCount reports 0.
    ''' </summary>
    Private _dateTimes As List(Of Date)
    ''' <summary>
    ''' Display names parallel to _dateTimes, one per time step, which TrySetProfile matches
    ''' against.
    ''' </summary>
    Private _profiles As List(Of String)

    Public ReadOnly Property AvailableProfiles As IList(Of String) Implements IAnimatingLayer.AvailableProfiles
        Get
            Return _profiles
        End Get
    End Property

    Public ReadOnly Property ProfileCount As Integer
        Get
            If AvailableProfiles Is Nothing Then Return 0
            Return AvailableProfiles.Count
        End Get
    End Property


    Private _RasterInterpMode As InterpolationMode = InterpolationMode.Default
    Public Property RasterInterpMode As InterpolationMode Implements IMeteorologyLayer.RasterInterpMode
        Get
            Return _RasterInterpMode
        End Get
        Set(value As InterpolationMode)
            _RasterInterpMode = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' The early returns leave the layer constructed but with ErrorMessage set and no profiles, so
    ''' it never plots.
    ''' </summary>
    Public Sub New(lyrName As String, speedComponent As ITimeSeriesRaster(Of Single), directionComponent As ITimeSeriesRaster(Of Single))
        MyBase.New(lyrName)
        _spd = speedComponent
        _dir = directionComponent

        If _spd Is Nothing AndAlso _dir Is Nothing Then
            Me.ErrorMessage = "Wind Speed/Direction components missing."
            Return
        ElseIf _spd Is Nothing Then
            Me.ErrorMessage = "Wind Speed component is missing."
            Return
        ElseIf _dir Is Nothing Then
            Me.ErrorMessage = "Wind Direction component is missing."
            Return
        End If

        ' Speed and direction must share the same time steps, because a single profile index
        ' addresses both rasters.
        If _spd.Times Is Nothing OrElse _dir.Times Is Nothing OrElse Not _spd.Times.CollectionEquals(_dir.Times) Then
            Me.ErrorMessage = "Speed/Direction timesteps disagree."
            Return
        End If

        Me._dateTimes = _spd.Times.ToList()
        ' Each time step becomes its DSS date-time string; these strings are the profile names
        ' shown and matched.
        Me._profiles = _dateTimes.Select(Function(dt) Utility.DSS.ConvertToDSSDateTime(dt)).ToList()
    End Sub

    Private _xformer As ReprojectionTransformer

    ''' <summary>
    ''' Builds a fresh transformer on each call from OverrideProjection to the project projection,
    ''' and otherwise returns the input unchanged.
    ''' </summary>
    Private Function GetReprojected(input As ITimeSeriesRaster(Of Single)) As ITimeSeriesRaster(Of Single)
        If SharedData.SRSProjection Is Nothing Then Return input
        If Me.OverrideProjection Is Nothing Then Return input
        Dim trns = New ReprojectionTransformer(Me.OverrideProjection, SharedData.SRSProjection)
        Return input.WithTransformer_Raster(trns, Nothing)
    End Function


#Region "Plotting"

    ''' <summary>
    ''' Plot grid from the last draw; GetCurrentVelocities and the highlight methods reuse it
    ''' together with the cached magnitudes.
    ''' </summary>
    Private _lastPlottedRaster As RasterM
    Public Overrides Sub PlotLayer(plot As Plot, g As IGraphics)
        'Wind bailout point
        If IsNullProfile Then Return

        ' The value buffer is passed as the magnitude output of ResampleVelocities, so after the
        ' call it holds the scaled speed per cell, with -9999 for no data.
        Dim numValues = plot.BufferValues(-9999.0F)
        Dim colors = plot.BufferColors()
        Dim vx As Single() = Nothing
        Dim vy As Single() = Nothing
        ' Only the magnitudes are painted here; the X/Y outputs are computed and then discarded.
        Me.ResampleVelocities(_currentBandIndex, plot.Raster, vx, vy, numValues)

        'Do our custom paint thing if that's what's supported
        SurfaceFill?.ParallelPaint(-9999.0F, numValues, colors)

        'Write our colors to graphics
        plot.WriteColorsToGraphics(g)

        ' cache out the values
        _lastPlottedRaster = plot.Raster
        ' Copies the magnitudes instead of keeping a reference to the plot's buffer; the byte
        ' count is four per Single.
        Global.Utility.Math.EnsureArraySize(_lastPlottedValues, numValues.Count)
        Buffer.BlockCopy(numValues, 0, _lastPlottedValues, 0, numValues.Count * 4)

    End Sub


    ''' <summary>
    ''' Samples both rasters at one point for every time step and returns speeds, directions and the
    ''' matching dates; Ratio is not applied here.
    ''' </summary>
    Public Function GetWindTimeSeries(pt As PointM,
                                      ByRef magnitudes As Single(),
                                      ByRef directions As Single(),
                                      ByRef times As Date()) As Boolean Implements IWindLayer.GetWindTimeSeries

        If _spd Is Nothing OrElse _dir Is Nothing Then Return False

        ' Sampling goes through GetReprojected, so the point is expected in project coordinates.
        Dim resampledMag As TimeSeries = GetReprojected(_spd).SamplePointTimeSeries(pt.Convert)
        Dim resampledDir As TimeSeries = GetReprojected(_dir).SamplePointTimeSeries(pt.Convert)

        ' Times come from the constructor's list, so they are Nothing if construction failed even
        ' when both rasters exist.
        times = _dateTimes.ToArray()
        magnitudes = resampledMag.Values.Select(Function(d) CSng(d)).ToArray()
        directions = resampledDir.Values.Select(Function(d) CSng(d)).ToArray()

        Return True
    End Function


    Public Function GetTimeSeries(pt As PointM,
                                  ByRef values As Single(),
                                  ByRef times As Date()) As Boolean Implements IMeteorologyLayer.GetTimeSeries

        ' Passing Nothing for the directions argument sends the direction series to a discarded
        ' temporary, so callers get speeds only.
        Return GetWindTimeSeries(pt, values, Nothing, times)
    End Function

    Private _lastPlottedValues As Single()
    ''' <summary>
    ''' Uses the grid and band from the last plot; if nothing has been plotted yet,
    ''' ResampleVelocities returns without touching the outputs.
    ''' </summary>
    Public Sub GetCurrentVelocities(ByRef vx As Single(), ByRef vy As Single(), Optional ByRef velMag As Single() = Nothing) Implements IVelocityLayer.GetCurrentVelocities
        'Resample velocities for the last plotted raster
        ResampleVelocities(_currentBandIndex, _lastPlottedRaster, vx, vy, velMag)
    End Sub

    ''' <summary>
    ''' Resamples speed and direction onto the given grid for one profile, scales speed by Ratio,
    ''' and fills vx and vy; velMag comes back holding the scaled speeds.
    ''' </summary>
    Public Sub ResampleVelocities(profileIndex As Integer, raster As RasterM, ByRef vx As Single(), ByRef vy As Single(), Optional ByRef velMag As Single() = Nothing)
        If raster Is Nothing OrElse _spd Is Nothing OrElse _dir Is Nothing Then Return
        Dim dir As Single() = Nothing

        ' A single ResampleArgs serves both rasters, so the speed and direction outputs line up
        ' cell for cell.
        Dim args = New ResampleArgs(raster.Convert)
        GetReprojected(_spd).Resample(args, profileIndex, velMag)
        GetReprojected(_dir).Resample(args, profileIndex, dir)
        ' On an empty resample the method leaves vx and vy as the caller passed them.
        If velMag.IsNullOrEmpty OrElse dir.IsNullOrEmpty Then Return
        If Ratio <> 1.0F Then
            Global.Utility.Math.ArrayMultiplyAll(velMag, Ratio, -9999.0F)
        End If

        ConvertToVxVy(velMag, dir, vx, vy)
    End Sub

    Public Overrides Function HighlightMouseMove(row As Integer, col As Integer, point As PointM, nearDistance As Double) As Boolean
        Return InterpolatedLayer.RasterHighlightMouseMove(_lastPlottedRaster, _lastPlottedValues, row, col)
    End Function

    Public Overrides Function HighlightPaint(plot As Plot, g As IGraphics, row As Integer, col As Integer, point As PointM, nearDistance As Double, Optional ByRef balloonText As String = "") As Boolean
        Return InterpolatedLayer.RasterHighlightPaint(plot, g, _lastPlottedRaster, _lastPlottedValues, row, col, balloonText, Nothing)
    End Function

    ''' <summary>
    ''' Resizes vx and vy to the magnitude length and fills them with -9999, so cells where either
    ''' input is -9999 stay no-data; dir must be at least as long as mag.
    ''' </summary>
    Public Shared Sub ConvertToVxVy(mag As Single(), dir As Single(), ByRef vx As Single(), ByRef vy As Single())
        Utility.Math.ArraySetAll(vx, -9999.0F, mag.Length)
        Utility.Math.ArraySetAll(vy, -9999.0F, mag.Length)
        For i As Integer = 0 To mag.Length - 1
            Dim spd = mag(i)
            Dim direction = dir(i)
            If spd <> -9999.0F AndAlso direction <> -9999.0F Then
                ' The negated speed makes the vector point opposite to the direction value, scaled
                ' by the constant before the sine and cosine.
                vx(i) = CSng(Math.Sin(direction * 0.0174533) * -spd)
                vy(i) = CSng(Math.Cos(direction * 0.0174533) * -spd)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Single-value version of the same formula, used for constant wind; either input equal to
    ''' -9999 gives -9999 for both outputs.
    ''' </summary>
    Public Shared Sub ConvertToVxVy(mag As Single, dir As Single, ByRef vx As Single, ByRef vy As Single)
        If mag = -9999.0F OrElse dir = -9999.0F Then
            vx = -9999.0F
            vy = -9999.0F
            Return
        End If

        vx = CSng(Math.Sin(dir * 0.0174533) * -mag)
        vy = CSng(Math.Cos(dir * 0.0174533) * -mag)
    End Sub
    ''' <summary>
    ''' Inverts ConvertToVxVy: the magnitude is the segment length, and the direction is 270 minus
    ''' the segment bearing, wrapped into [0, 360).
    ''' </summary>
    Public Shared Sub ConvertToMagDir(vx As Single, vy As Single, ByRef mag As Single, ByRef dir As Single)
        If vx = -9999.0F OrElse vy = -9999.0F Then
            mag = -9999.0F
            dir = -9999.0F
            Return
        End If


        'Compute angle from base X axis using SegmentM
        Dim seg = New SegmentM(New PointM(0, 0), New PointM(vx, vy))
        mag = CSng(seg.Length)

        'Angle based on trig from 0 to 360
        Dim bearing As Double = seg.Bearing()

        'Reverse to convert back to RAS direction
        bearing = 360 - bearing
        'Apply 90 degree offset (strange, I know)
        bearing = bearing - 90
        ' Worked numbers: a bearing of 0 gives 360 - 0 - 90 = 270; a bearing of 300 gives 60 - 90
        ' = -30, which wraps to 330.
        If bearing < 0 Then bearing += 360.0
        If bearing >= 360.0 Then bearing -= 360.0

        dir = CSng(bearing)
    End Sub

#End Region


#Region "Code to write properly to HDF5"

    ''' <summary>
    ''' Removes the direction, speed, X and Y wind groups when present; the parent wind group is
    ''' left in place.
    ''' </summary>
    Public Shared Sub EnsureClean(h5w As H5Writer)
        If h5w.ExistsAsGroup(HDFWindDirectionGroupName) Then h5w.Delete(HDFWindDirectionGroupName)
        If h5w.ExistsAsGroup(HDFWindSpeedGroupName) Then h5w.Delete(HDFWindSpeedGroupName)

        If h5w.ExistsAsGroup(HDFWindVxGroupName) Then h5w.Delete(HDFWindVxGroupName)
        If h5w.ExistsAsGroup(HDFWindVyGroupName) Then h5w.Delete(HDFWindVyGroupName)
    End Sub

    ''' <summary>
    ''' Returns True with lyr Nothing when the file has no wind or wind is disabled. Returns False,
    ''' after reporting an error, when the settings are unusable. Otherwise it builds a result,
    ''' constant or gridded wind layer.
    ''' </summary>
    Public Shared Function TryParseWindLayer(h5r As H5Reader, res As RASResults, ByRef lyr As IWindLayer, prog As ProgressReporter) As Boolean
        ' Once the results have been run, the layer is built from the results rather than from the
        ' event settings.
        Dim resHasRun As Boolean = res IsNot Nothing AndAlso res.HasBeenRun()

        lyr = Nothing
        Dim dirExists As Boolean = h5r.ExistsAsGroup(HDFWindDirectionGroupName)
        Dim spdExists As Boolean = h5r.ExistsAsGroup(HDFWindSpeedGroupName)
        If Not dirExists AndAlso Not spdExists Then ' No wind layer
            Return True
        End If

        ' If either Wind Direction or Wind Speed layers are "turned off", we "turn off" wind
        Dim enabled As Boolean = True
        ' Enabled may be stored as a typed scalar or as a string; either form set to False on
        ' either group switches wind off.
        If h5r.TryReadAttributeScalar(HDFWindDirectionGroupName, "Enabled", enabled) Then
            If enabled = False Then
                Return True
            End If
        ElseIf h5r.TryReadStringAttributeScalar(HDFWindDirectionGroupName, "Enabled", "").RoughlyEquals("False") Then
            Return True
        End If
        If h5r.TryReadAttributeScalar(HDFWindSpeedGroupName, "Enabled", enabled) Then
            If enabled = False Then
                Return True
            End If
        ElseIf h5r.TryReadStringAttributeScalar(HDFWindSpeedGroupName, "Enabled", "").RoughlyEquals("False") Then
            Return True
        End If


        ' Beyond this point both groups are required; only one of them being present is an error.
        If Not dirExists Then
            prog.ReportError("Wind layer has a speed dataset without a direction dataset, could not use.")
            Return False
        End If
        If Not spdExists Then
            prog.ReportError("Wind layer has a direction dataset without a speed dataset, could not use.")
            Return False
        End If

        If SharedData.DebugMode Then
            prog.ReportMessage("(DEBUG) Wind data detected, parsing...", MessageType.Info)
        End If

        ' Special case for "result" wind layers.
        ' Unlike HR, RASMapper is "smart" enough to present the user with the option of either
        ' infinite settings at runtime OR simply a snapshot of the "end of run" temp files
        ' for wind/rain/etc.
        If resHasRun Then
            ' Returns before the Ratio attribute is read, so the result layer's Ratio is not set
            ' here.
            lyr = New ResultWindLayer(res)
            Return True
        End If


        'It is discouraged to control this from RAS Mapper still - rather, write the "Ratio" attribute
        ' manually via H5View.
        Dim windRatio As Single = h5r.TryReadSingleAttributeScalar(HDFWindSpeedGroupName, "Ratio", Single.NaN)
        ' A missing or non-numeric Ratio attribute comes back as NaN and falls back to 1.
        If Single.IsNaN(windRatio) Then windRatio = 1.0F
        If Not windRatio = 1.0F Then
            prog.ReportMessage("Wind Speed being magnified by a factor of " & windRatio.ToString(), Global.Utility.Progress.MessageType.Info)
        End If

        Dim dirMode As MeteorologyMode = MetParser.ParseMeteorologyMode(h5r.TryReadStringAttributeScalar(HDFWindDirectionGroupName, "Mode", ""))
        Dim spdMode As MeteorologyMode = MetParser.ParseMeteorologyMode(h5r.TryReadStringAttributeScalar(HDFWindSpeedGroupName, "Mode", ""))

        ' Speed and direction must use the same mode, because one layer type is built for both.
        If Not dirMode = spdMode Then
            prog.ReportError("Wind and direction were specified with different modes, which is not supported at this time.")
            Return False
        End If

        Select Case dirMode
            Case MeteorologyMode.Constant
                Dim windSpeed As Single
                Dim windDirection As Single
                Dim windSpeedUnit As String = ""
                Dim windDirUnit As String = ""


                ' All four attributes are required; OrElse stops at the first one that is missing.
                If Not h5r.TryReadAttributeScalar(HDFWindSpeedGroupName, "Constant Value", windSpeed) OrElse
                    Not h5r.TryReadAttributeScalar(HDFWindDirectionGroupName, "Constant Value", windDirection) OrElse
                    Not h5r.TryReadAttributeScalar(HDFWindSpeedGroupName, "Constant Units", windSpeedUnit) OrElse
                    Not h5r.TryReadAttributeScalar(HDFWindDirectionGroupName, "Constant Units", windDirUnit) Then
                    prog.ReportError("Wind layer with mode ""Constant"" requires the attributes " & "Constant Value".InDoubleQuotes() & " and " & "Constant Units".InDoubleQuotes() & ", which are missing.")
                    Return False
                Else


                    ' An unparsed unit is only warned about and the speed is used as is; a
                    ' different parsed unit is scaled into the project wind speed units.
                    Dim parsedunit = Global.Utility.Units.WindSpeed.TryParse(windSpeedUnit)
                    If parsedunit Is Nothing Then
                        prog.ReportWarning("Wind layer could not parse unit string " & windSpeedUnit.InDoubleQuotes() & ". Length/Second will be assumed based on project USC/SI settings.")
                    ElseIf Not parsedunit.Equals(SharedData.WindSpeedUnits) Then
                        windSpeed *= CSng(parsedunit.ConvertTo(SharedData.WindSpeedUnits, 1.0))
                    End If

                    Dim Vx As Single
                    Dim Vy As Single
                    ' Constant speed and direction become one fixed X/Y vector for the whole
                    ' domain.
                    ConvertToVxVy(windSpeed, windDirection, Vx, Vy)

                    lyr = New ConstantWindLayer("Constant Wind Layer", Vx, Vy)
                End If
            Case MeteorologyMode.Gridded
                If SharedData.DebugMode Then
                    prog.ReportMessage("(DEBUG) Gridded Wind data detected", MessageType.Info)
                End If
                ' Not so fast!  time to check for Override Projections.
                ' (First, for now - assume that the projections between DIR/VEL match.)
                Dim dirOverride$ = h5r.TryReadStringAttributeScalar(HDFWindDirectionGroupName, "Projection Override", "")
                Dim magOverride$ = h5r.TryReadStringAttributeScalar(HDFWindSpeedGroupName, "Projection Override", "")
                ' The direction group's override wins, and the speed group's override is used only
                ' when the direction one is empty; the value is treated as a file path.
                Dim overrideWindProj$ = dirOverride
                If String.IsNullOrEmpty(overrideWindProj) Then
                    overrideWindProj = magOverride
                End If

                Dim overrideProj As ESRIProjection = Nothing

                If Not String.IsNullOrEmpty(overrideWindProj) Then
                    If Global.Utility.Files.Paths.FileExistsLong(overrideWindProj) Then
                        Try
                            overrideProj = New ESRIProjection(overrideWindProj)
                            prog.ReportMessage("Override projection for Wind layer detected, using " & overrideWindProj, MessageType.Info)
                        Catch ex As Exception
                            overrideProj = Nothing
                            prog.ReportError("Override projection for Wind layer detected, but had an error: " & overrideWindProj & ", " & ex.Message)
                        End Try
                    Else
                        prog.ReportError("Override projection for Wind layer detected, but file does not exist: " & overrideWindProj)
                    End If
                End If


                ' Both groups must name the same source, which decides between DSS and the
                ' imported rasters.
                Dim dirSource As MeteorologyGriddedSource = MetParser.ParseMeteorologyGriddedSource(h5r.TryReadStringAttributeScalar(HDFWindDirectionGroupName, "Source", ""))
                Dim magSource As MeteorologyGriddedSource = MetParser.ParseMeteorologyGriddedSource(h5r.TryReadStringAttributeScalar(HDFWindSpeedGroupName, "Source", ""))

                If Not dirSource = magSource Then
                    prog.ReportError("Wind and direction were specified with different source file(s), which is not supported at this time.")
                    Return False
                End If

                Dim dssFilename As String
                Select Case dirSource
                    Case MeteorologyGriddedSource.DSS
                        dssFilename = h5r.TryReadStringAttributeScalar(HDFWindDirectionGroupName, "DSS Filename", "")
                        ' A relative DSS path is resolved against the RAS Mapper file's location.
                        dssFilename = Path.MakeAbsolute(dssFilename, SharedData.RasMapFilename)
                        If Not Global.Utility.Files.Paths.FileExistsLong(dssFilename) Then
                            prog.ReportError("Wind filename " & dssFilename.InDoubleQuotes() & " not found.")
                            Return False
                        End If
                        If String.IsNullOrEmpty(h5r.TryReadStringAttributeScalar(HDFWindDirectionGroupName, "DSS Pathname", "")) Then
                            prog.ReportError("Wind pathname attribute is missing.")
                            Return False
                        End If

                        ' Even when the file and pathname checks pass, the DSS branch always ends
                        ' here with False.
                        prog.ReportError("DSS Wind files not yet supported")
                        Return False

                    Case Else
                        If SharedData.DebugMode Then
                            prog.ReportMessage("(DEBUG) Using imported Wind data.", MessageType.Info)
                        End If
                        Dim dbgprogress As ActionProgressReporter = ProgressReporter.DebugPrint()
                        ' Both imported rasters are read from the same HDF file as the settings;
                        ' the third argument is passed as False and progress goes to a debug
                        ' reporter.
                        Dim windSpeedReader = Geospatial.IO.H5RasterWriter.TryReadTimeSeriesRaster(Of Single)(h5r.Filename, RASEventConditions.GetImportedMetRasterDatasetName(WindLayer.sWindSpeed), False, dbgprogress)
                        Dim windDirectionReader = Geospatial.IO.H5RasterWriter.TryReadTimeSeriesRaster(Of Single)(h5r.Filename, RASEventConditions.GetImportedMetRasterDatasetName(WindLayer.sWindDirection), False, dbgprogress)

                        If windSpeedReader Is Nothing OrElse windDirectionReader Is Nothing Then
                            prog.ReportError("Error reading imported Wind Speed/Direction data.")
                            Return False
                        End If

                        ' Construction can still set ErrorMessage if the time steps of the two
                        ' rasters differ; the parser does not check for that here.
                        lyr = New WindLayer("Wind", windSpeedReader.AsTimeSeriesRasterizer, windDirectionReader.AsTimeSeriesRasterizer)

                        ' A WKT projection stored on the imported speed dataset becomes the
                        ' override; a failed parse is ignored and the layer keeps no override.
                        Dim speedOverride As String = h5r.TryReadStringAttributeScalar(RASEventConditions.GetImportedMetRasterDatasetName(WindLayer.sWindSpeed), "Projection", "")
                        If Not String.IsNullOrEmpty(speedOverride) Then
                            Try
                                Dim override = New WKTProjection(speedOverride)
                                DirectCast(lyr, WindLayer).OverrideProjection = override
                            Catch ex As Exception

                            End Try
                        End If

                        'If an override projection file was found, use it as the projection instead
                        If overrideProj IsNot Nothing Then
                            ' Assigned after the WKT override, so a valid projection file takes
                            ' precedence over the embedded WKT.
                            DirectCast(lyr, WindLayer).OverrideProjection = overrideProj
                        End If
                End Select

            Case MeteorologyMode.Point
                prog.ReportError("Point wind field not currently supported.")
                Return False
            Case Else
                prog.ReportError("Could not parse the WindMode data - exiting...")
                Return False
        End Select

        ' Reached only from the constant and imported-gridded paths, which are the only ones that
        ' leave lyr set.
        lyr.Ratio = windRatio
        Return True
    End Function

    ''' <summary>
    ''' Writes, under windFolder, the in-range time steps and one row of X and Y components per
    ''' step. It then writes element samples and metadata, all on the native speed grid. The results
    ''' argument is dereferenced at once, so it must not be Nothing.
    ''' </summary>
    Public Function RasterizeSaveData(hdfFilename As String, windFolder As String, res As RASResults, Optional prog As ProgressReporter = Nothing) As Boolean Implements IMeteorologyLayer.RasterizeSaveData
        prog = If(prog, ProgressReporter.None())

        Dim geom As RASGeometry = res.Geometry

        If _dir Is Nothing Then
            prog.ReportError("Error: Wind Directional component missing.")
            Return False
        ElseIf _spd Is Nothing Then
            prog.ReportError("Error: Wind Speed component missing.")
            Return False
        ElseIf SharedData.SRSProjection Is Nothing Then
            prog.ReportError("Error: No projection set, so HEC-RAS cannot reproject Wind rasters. Under RAS Mapper, go to ""Tools""->""Set Projection for Project""")
            Return False
        End If

        If Not Me.Ratio = 1.0F Then
            prog.ReportMessage("Wind Magnification Ratio: " & Me.Ratio.ToString() & "x", MessageType.Info)
        End If

        Try
            ' The output grid is the speed raster's own definition; direction is assumed to share
            ' it, since ReadNativeRaster combines them by cell.
            Dim destBounds = _spd.RasterDefinition.Convert()
            Using h5w As New H5Writer(hdfFilename)
                ' Clears the target group first, so a rerun replaces the earlier output instead of
                ' appending to it.
                h5w.CleanGroup(windFolder)

                Dim inRange As List(Of Tuple(Of Integer, Date)) = Nothing
                ' Fills inRange with pairs of source profile index and date for the time steps
                ' that fall within the run window; a False result ends the save.
                If Not MultiBandInterpolatedLayer.SaveInRangeDateTimes(h5w, windFolder, res, _dateTimes, inRange, "ddMMMyyyy HH:mm:ss.fff", prog) Then
                    Return False
                End If

                Dim vxGroup As String = windFolder & "/VX"
                Dim vyGroup As String = windFolder & "/VY"
                ' Each dataset is two-dimensional, one row per saved time step and one column per
                ' grid cell, and grows as rows are added.
                h5w.Create2dExtendibleDataset(Of Single)(vxGroup, 10, destBounds.CellCount)
                h5w.Create2dExtendibleDataset(Of Single)(vyGroup, 10, destBounds.CellCount)

                Dim vxBuf As Single() = Nothing
                Dim vyBuf As Single() = Nothing

                Using vxHandle = h5w.OpenDataset(vxGroup, 26214400), vyHandle = h5w.OpenDataset(vyGroup, 26214400)
                    For i As Integer = 0 To inRange.Count - 1
                        Dim srcIndex As Integer = inRange(i).Item1

                        ' Rows are appended in the order of inRange, so row i of VX and VY matches
                        ' the i-th saved date; the buffers are reused on every pass.
                        Me.ReadNativeRaster(srcIndex, vxBuf, vyBuf)
                        h5w.AddRow(Of Single)(vxHandle, vxBuf)
                        h5w.AddRow(Of Single)(vyHandle, vyBuf)
                    Next
                End Using

                ' Sampling is given the override projection so the element values can be taken
                ' from the native grid.
                geom.SampleElementsAndSave(h5w, _spd.RasterDefinition.Convert(), Me.OverrideProjection, windFolder, prog)
                MultiBandInterpolatedLayer.SaveMetadata(h5w, windFolder, SharedData.ShortVelocityUnits, "Wind", destBounds, Me.OverrideProjection, prog)
            End Using
        Catch ex As Exception
            ' Any failure, including one from a single profile, ends with False; what was written
            ' before the failure stays in the file.
            prog.ReportMessage("Error processing wind data: " & ex.Message, Global.Utility.Progress.MessageType.Info)
            Return False
        End Try


        Return True
    End Function

    ''' <summary>
    ''' Magnitude is used as a buffer - and is not returned to the user. 
    ''' </summary>
    Public Function ReadNativeRaster(profileIndex As Integer, ByRef vx As Single(), ByRef vy As Single()) As Boolean
        ' Reads one profile on the native grid, without reprojection, scales speed by Ratio, and
        ' converts it to X/Y; the magnitude array is only a temporary buffer.
        If _spd Is Nothing OrElse _dir Is Nothing Then
            Return False
        End If

        Dim mag As Single() = Nothing
        Dim dir As Single() = Nothing

        'helpful function - allocates the array and fills it for you
        _spd.GetProfile(profileIndex, mag)
        ' GetProfile allocates and fills each array for the given profile index.
        _dir.GetProfile(profileIndex, dir)
        If Not Me.Ratio = 1.0F Then
            'If a magnification ratio is set, apply it
            Global.Utility.Math.ArrayMultiplyAll(mag, Me.Ratio, -9999.0F)
        End If

        ConvertToVxVy(mag, dir, vx, vy)

        Return True
    End Function

#End Region

#Region "XML Save/Load"
    Protected Overrides Sub XMLLoadMetadata(xmlLayer As XmlElement)
        MyBase.XMLLoadMetadata(xmlLayer)
        Dim metadataElement As XmlNode = xmlLayer.SelectSingleNode("Metadata")
        If Not metadataElement Is Nothing Then
            ' A missing BandIndex attribute gives -1, which counts as the null profile; without a
            ' Metadata node, the index keeps its current value.
            Me._currentBandIndex = XML.IntegerAttribute(metadataElement, "BandIndex", -1)
        End If
    End Sub

    Protected Overrides Sub XMLSaveMetadata(doc As XmlDocument, xmlLayer As XmlElement)
        MyBase.XMLSaveMetadata(doc, xmlLayer)
        Dim xmlMetadata As XmlElement = doc.CreateElement("Metadata")
        xmlLayer.AppendChild(xmlMetadata)
        ' Only the band index is saved, so a reload restores the selected time step by position,
        ' not by name.
        xmlMetadata.SetAttribute("BandIndex", Me._currentBandIndex.ToString)
    End Sub
#End Region

#Region "Profile functions"

    ''' <summary>
    ''' Selects the first profile whose name matches; with no match, the current index stays as it
    ''' was.
    ''' </summary>
    Public Sub TrySetProfile(profile As String) Implements IAnimatingLayer.TrySetProfile
        For i As Integer = 0 To _profiles.Count - 1
            If profile.RoughlyEquals(_profiles(i)) Then
                CurrentProfileIndex = i
                Return
            End If
        Next
    End Sub

    'Min/max profiles are not supported for this layer
    Public Sub SetToMaxProfile() Implements IAnimatingLayer.SetToMaxProfile
    End Sub

    ''' <summary>
    ''' These interface members are left empty, in line with the min/max flags above.
    ''' </summary>
    Public Sub SetToMinProfile() Implements IAnimatingLayer.SetToMinProfile
    End Sub

    ''' <summary>
    ''' The time window is not used by this layer; the time steps that get saved are chosen in
    ''' RasterizeSaveData instead.
    ''' </summary>
    Public Sub AlertTimeWindowChanged(startDt As Date, endDt As Date) Implements IMeteorologyLayer.AlertTimeWindowChanged
    End Sub

#End Region

End Class
