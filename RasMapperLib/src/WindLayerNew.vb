' Presents a time-varying wind field as a map layer: one velocity rasterizer holding Vx/Vy per
' time step is drawn as a magnitude surface, sampled at a point as speed and direction series, and
' written to an HDF file as VX/VY rows for each in-range time. The nested Parser reads the
' meteorology groups of an HDF file, chooses Speed/Direction or Vx/Vy input and a constant,
' gridded or gauged mode, applies unit factors and ratios, and builds the layer.
' OverrideProjection, set by the parser, drives GetReprojected at draw and sample time, while the
' save path writes the native grid. PlotLayer keeps its last raster and magnitudes so highlighting
' and GetCurrentVelocities can reuse them.
Imports Geospatial
Imports H5Assist
Imports Geospatial.Rasters
Imports Geospatial.IO
Imports Geospatial.Rasterizers
Imports Geospatial.GDALAssist
Imports Geospatial.Transformers
Imports Geospatial.PairedData
Imports Geospatial.Vectors
Imports Utility.Units
Imports Utility.Extensions
Imports Utility.DataStructures

Public Class WindLayerNew
    Inherits Layer
    Implements IWindLayer
    Implements IVelocityLayer

    ''' <summary>
    ''' HDF group paths the Parser probes for enabled state, Mode, Source, Ratio, constant and DSS
    ''' attributes; EnsureClean deletes only the Speed and Direction groups.
    ''' </summary>
    Public Const HDFWindGroupName As String = "Event Conditions/Meteorology/Wind"
    Public Const HDFWindDirectionGroupName As String = "Event Conditions/Meteorology/Wind Direction"
    Public Const HDFWindSpeedGroupName As String = "Event Conditions/Meteorology/Wind Speed"
    Public Const HDFWindVxGroupName As String = "Event Conditions/Meteorology/Wind Velocity X"
    Public Const HDFWindVyGroupName As String = "Event Conditions/Meteorology/Wind Velocity Y"

    ''' <summary>
    ''' Short met-variable names passed to RASEventConditions.GetImportedMetRasterDatasetName to
    ''' locate imported gridded rasters and their Units and Projection attributes.
    ''' </summary>
    Public Const sWindSpeed As String = "Wind Speed"
    Public Const sWindDirection As String = "Wind Direction"
    Public Const sWindVx As String = "Wind Velocity X"
    Public Const sWindVy As String = "Wind Velocity Y"

    ''' <summary>
    ''' The wind vector data, reprojected
    ''' </summary>
    Private ReadOnly _wind As IVelocityRasterizer(Of Single)
    ''' <summary>
    ''' Fixed flags returned by the read-only properties below; in the shown code only
    ''' _currentBandIndex changes after construction.
    ''' </summary>
    Private _UsesSurfaceFill As Boolean = True
    ''' <summary>
    ''' Projection of the native wind data, or Nothing when the data is already in the project
    ''' projection; read by GetReprojected and passed to the save routines.
    ''' </summary>
    Private _windOverrideProj As Projection
    Private _CanProvideMinMax As Boolean = False
    Private _CanAnimate As Boolean = True
    Private _IsMinProfile As Boolean = False
    Private _IsMaxProfile As Boolean = False
    ''' <summary>
    ''' Index of the displayed time step; 0 by default, set to -1 by XMLLoadMetadata when no
    ''' BandIndex is stored, and any value outside 0..ProfileCount-1 means no profile is shown.
    ''' </summary>
    Private _currentBandIndex As Int32
    ''' <summary>
    ''' Times of the wind rasterizer in order; _profiles holds the same times as DSS-style strings,
    ''' so an index into one matches the other and the rasterizer's profile index.
    ''' </summary>
    Private _dateTimes As List(Of Date)
    Private _profiles As List(Of String)
    Private _xformer As ReprojectionTransformer

    Public Overrides ReadOnly Property UsesSurfaceFill As Boolean
        Get
            Return _UsesSurfaceFill
        End Get
    End Property
    ''' <summary>
    ''' Computed once and cached in the inherited _extent field; later changes to OverrideProjection
    ''' or the project projection are not reflected because the cached value is returned first.
    ''' </summary>
    Public Overrides ReadOnly Property Extent As Extent
        Get
            If _extent IsNot Nothing Then
                Return _extent
            Else
                If _wind Is Nothing Then
                    Return RasMapperLib.Extent.NullExtent
                Else
                    ' Uses the reprojected rasterizer when one is produced, so the extent is in
                    ' project coordinates whenever an override projection and a project projection
                    ' both exist.
                    Dim w = GetReprojected(_wind)
                    If w Is Nothing Then
                        _extent = Utilities.Converter.Convert(_wind.ValidExtent)
                    Else
                        _extent = Utilities.Converter.Convert(w.ValidExtent)
                    End If
                    Return _extent
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' An override projection for the Wind data (if specified as a constant input)
    ''' </summary>
    Public Property OverrideProjection As Projection
        Get
            Return _windOverrideProj
        End Get
        Set(value As Projection)
            _windOverrideProj = value
        End Set
    End Property

    ''' <summary>
    ''' A ratio to scale the wind layer by
    ''' </summary>
    Public Property Ratio As Single = 1.0 Implements IMeteorologyLayer.Ratio

    ''' <summary>
    ''' Returns True if this layer can provide min/max values
    ''' </summary>
    Public ReadOnly Property CanProvideMinMax As Boolean Implements IAnimatingLayer.CanProvideMinMax
        Get
            Return _CanProvideMinMax
        End Get
    End Property

    ''' <summary>
    ''' Returns True if this layer can be animated
    ''' </summary>
    Public ReadOnly Property CanAnimate() As Boolean
        Get
            Return _CanAnimate
        End Get
    End Property

    ''' <summary>
    ''' Returns True if a profile is selected
    ''' </summary>
    Public ReadOnly Property IsProfile() As Boolean Implements IAnimatingLayer.IsProfile
        Get
            ' Both bounds are checked, so -1 from XML metadata or an index past the end after the
            ' data changed both count as no profile; with no wind data ProfileCount is 0 and this
            ' is always False.
            Return _currentBandIndex >= 0 AndAlso _currentBandIndex < ProfileCount
        End Get
    End Property

    ''' <summary>
    ''' Returns True if the minimum profile is displayed
    ''' </summary>
    Public ReadOnly Property IsMinProfile() As Boolean Implements IAnimatingLayer.IsMinProfile
        Get
            Return _IsMinProfile
        End Get
    End Property

    ''' <summary>
    ''' Returns True if the maximum profile is displayed
    ''' </summary>
    Public ReadOnly Property IsMaxProfile() As Boolean Implements IAnimatingLayer.IsMaxProfile
        Get
            Return _IsMaxProfile
        End Get
    End Property

    ''' <summary>
    ''' True if no profile is selected
    ''' </summary>
    Public ReadOnly Property IsNullProfile() As Boolean Implements IAnimatingLayer.IsNullProfile
        Get
            Return Not IsProfile
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets the current profile index
    ''' </summary>
    Public Property CurrentProfileIndex() As Integer
        Get
            Return _currentBandIndex
        End Get
        Set(value As Integer)
            _currentBandIndex = value
        End Set
    End Property

    ''' <summary>
    ''' Gets the current profile name
    ''' </summary>
    Public ReadOnly Property CurrentProfileName() As String
        Get
            ' Returns the literal "None" for an out-of-range index instead of indexing _profiles,
            ' which would throw.
            If IsNullProfile Then
                Return "None"
            Else
                Return _profiles(CurrentProfileIndex)
            End If
        End Get
    End Property

    Public ReadOnly Property AvailableProfiles As IList(Of String) Implements IAnimatingLayer.AvailableProfiles
        Get
            Return _profiles
        End Get
    End Property

    Public ReadOnly Property ProfileCount As Integer
        Get
            ' _profiles stays Nothing when the constructor got no wind, so the count falls back to
            ' 0 rather than failing.
            If AvailableProfiles Is Nothing Then
                Return 0
            Else
                Return AvailableProfiles.Count
            End If
        End Get
    End Property

    Public Property RasterInterpMode As Geospatial.Rasters.InterpolationMode = InterpolationMode.DefaultMethod Implements IMeteorologyLayer.RasterInterpMode

    ''' <summary>
    ''' With a Nothing rasterizer the layer is still created but carries an error message and no
    ''' time lists, so every profile-based member treats it as empty.
    ''' </summary>
    Public Sub New(lyrName As String, wind As IVelocityRasterizer(Of Single))
        MyBase.New(lyrName)

        ' Store the wind
        _wind = wind

        If _wind Is Nothing Then
            Me.ErrorMessage = "Wind missing."
            Exit Sub
        End If

        _dateTimes = wind.Times.ToList
        ' Profile names are derived from the rasterizer's times, so TrySetProfile matches user
        ' strings against this DSS date formatting rather than against Date values.
        _profiles = _dateTimes.Select(Function(dt) Utility.DSS.ConvertToDSSDateTime(dt)).ToList
    End Sub

    ''' <summary>
    ''' Wraps the input in a reprojection from OverrideProjection to the project projection only
    ''' when both are set; if either is Nothing the native rasterizer is returned unchanged, so for
    ''' example an override with no project projection draws in native coordinates. A new
    ''' transformer and wrapper are built on every call.
    ''' </summary>
    Private Function GetReprojected(input As IVelocityRasterizer(Of Single)) As IVelocityRasterizer(Of Single)
        If SharedData.SRSProjection Is Nothing Then
            Return input
        End If
        If OverrideProjection Is Nothing Then
            Return input
        End If

        Dim xformer = New ReprojectionTransformer(OverrideProjection, SharedData.SRSProjection)
        Return input.WithTransformer_Raster(xformer)
    End Function

    ''' <summary>
    ''' Draw path: resample the current time step onto the plot grid, colour the magnitudes, write
    ''' the colour buffer out, then keep a copy of the magnitudes for highlighting.
    ''' </summary>
    Public Overrides Sub PlotLayer(plot As Plot, g As IGraphics)
        If IsNullProfile Then Exit Sub

        ' Paint the surface fill
        Dim values As Single() = plot.BufferValues(-9999)
        Dim colors As Integer() = plot.BufferColors

        Dim vx As Single() = Nothing
        Dim vy As Single() = Nothing

        ' The values buffer is passed as the magnitude output, so the resampled wind speed, after
        ' Ratio scaling, is what gets coloured.
        ResampleVelocities(_currentBandIndex, plot.Raster, vx, vy, values)

        SurfaceFill?.ParallelPaint(-9999, values, colors)

        ' Write buffer to graphics
        plot.WriteColorsToGraphics(g)

        ' The raster and a private copy of the values are kept because the plot buffers are
        ' reused; the highlight methods and GetCurrentVelocities read these copies later.
        _lastPlottedRaster = plot.Raster
        Global.Utility.Math.EnsureArraySize(_lastPlottedValues, values.Count)
        ' BlockCopy counts bytes, so the length is values.Count times 4, the size of a Single;
        ' EnsureArraySize is called first so the target can hold that many values.
        Buffer.BlockCopy(values, 0, _lastPlottedValues, 0, values.Count * 4)
    End Sub

#Region " GetTimeSeries "

    ''' <summary>
    ''' Samples Vx/Vy for every time step at one point after reprojection, then converts each pair
    ''' to magnitude and direction; the times output is a copy of _dateTimes, so its length matches
    ''' the per-time arrays only when the sampler returns one value per stored time.
    ''' </summary>
    Public Function GetWindTimeSeries(pt As PointM, ByRef magnitudes As Single(),
                                      ByRef directions As Single(),
                                      ByRef times As Date()) As Boolean Implements IWindLayer.GetWindTimeSeries
        If _wind Is Nothing Then Return False

        Dim wind = GetReprojected(_wind)
        Dim vx As Single() = Nothing
        Dim vy As Single() = Nothing
        wind.SamplePointVxVy(Utilities.Converter.Convert(pt), vx, vy)

        times = _dateTimes.ToArray

        ReDim directions(0 To vx.Length - 1)
        ReDim magnitudes(0 To vx.Length - 1)
        ' Both outputs are pre-filled with -9999 so any time step the conversion skips as NoData
        ' stays marked as missing instead of reading as zero.
        Utility.Math.ArraySetAll(magnitudes, -9999)
        Utility.Math.ArraySetAll(directions, -9999)
        VelocityMath.ConvertToMagDir(vx, vy, directions, magnitudes, -9999)

        Return True
    End Function

    ''' <summary>
    ''' Returns only magnitudes; a Nothing is passed for the ByRef directions, so VB uses a
    ''' temporary and the directions are discarded.
    ''' </summary>
    Public Function GetTimeSeries(pt As PointM, ByRef values As Single(), ByRef times As Date()) As Boolean Implements IMeteorologyLayer.GetTimeSeries
        Return GetWindTimeSeries(pt, values, Nothing, times)
    End Function

#End Region

    ''' <summary>
    ''' Reuses the raster from the last PlotLayer call; before anything has been drawn that raster
    ''' is Nothing and the arrays are left as they were.
    ''' </summary>
    Public Sub GetCurrentVelocities(ByRef vx() As Single, ByRef vy() As Single, Optional ByRef velMag() As Single = Nothing) Implements IVelocityLayer.GetCurrentVelocities
        ResampleVelocities(_currentBandIndex, _lastPlottedRaster, vx, vy, velMag)
    End Sub

    ''' <summary>
    ''' Resamples the (reprojected) wind velocities at the given profile onto the raster
    ''' </summary>
    Public Sub ResampleVelocities(profileIndex As Integer, raster As RasterM, ByRef vx() As Single, ByRef vy() As Single, Optional ByRef velMag() As Single = Nothing)
        If raster Is Nothing Then Exit Sub
        If _wind Is Nothing Then Exit Sub

        Dim args = New ResampleArgs(Utilities.Converter.Convert(raster))
        Dim wind = GetReprojected(_wind)
        wind.ResampleVxVy(args, profileIndex, vx, vy, velMag)

        ' If no magnitudes came back the Ratio step is skipped, because the scaling works through
        ' the magnitude array.
        If velMag.IsNullOrEmpty Then Exit Sub

        ' Ratio is applied by multiplying the magnitudes, leaving -9999 cells alone, and then
        ' rescaling each Vx/Vy pair to the new magnitude, which keeps direction unchanged; for
        ' example Ratio 2 turns (3, 4) with magnitude 5 into (6, 8) with magnitude 10.
        If Ratio <> 1.0F Then
            Global.Utility.Math.ArrayMultiplyAll(velMag, Ratio, -9999)
            VelocityMath.ChangeMagnitude(vx, vy, velMag)
        End If
    End Sub

    Private _lastPlottedRaster As RasterM
    Private _lastPlottedValues As Single()

    ''' <summary>
    ''' Both highlight methods depend on PlotLayer having filled _lastPlottedRaster and
    ''' _lastPlottedValues; they share the raster highlighting code with interpolated layers.
    ''' </summary>
    Public Overrides Function HighlightMouseMove(row As Integer, col As Integer, point As PointM, nearDistance As Double) As Boolean
        Return InterpolatedLayer.RasterHighlightMouseMove(_lastPlottedRaster, _lastPlottedValues, row, col)
    End Function

    Public Overrides Function HighlightPaint(plot As Plot, g As IGraphics, row As Integer, col As Integer, point As PointM, nearDistance As Double, Optional ByRef balloonText As String = "") As Boolean
        Return InterpolatedLayer.RasterHighlightPaint(plot, g, _lastPlottedRaster, _lastPlottedValues, row, col, balloonText)
    End Function

#Region " Utilities "

    ''' <summary>
    ''' Converts arrays of magnitude and direction in degrees to Vx/Vy, multiplying by about pi/180
    ''' to get radians; the outputs are first filled with -9999 for mag.Length entries, and any pair
    ''' with a -9999 in either input keeps that marker.
    ''' </summary>
    Public Shared Sub ConvertToVxVy(mag() As Single, dir() As Single, ByRef vx() As Single, ByRef vy() As Single)
        Utility.Math.ArraySetAll(vx, -9999, mag.Length)
        Utility.Math.ArraySetAll(vy, -9999, mag.Length)
        For i As Integer = 0 To mag.Length - 1
            Dim m As Single = mag(i)
            Dim d As Single = dir(i)
            If m = -9999 OrElse d = -9999 Then Continue For
            ' The negated magnitude makes the vector point away from the given direction:
            ' magnitude 10 at direction 90 gives vx = sin(90°)·-10 = -10 and vy ≈ 0, while
            ' direction 0 gives vx ≈ 0 and vy = -10.
            vx(i) = Math.Sin(d * 0.0174533) * -m
            vy(i) = Math.Cos(d * 0.0174533) * -m
        Next
    End Sub

    ''' <summary>
    ''' Single-value form of the array conversion above, with the same -9999 rule and the same sign
    ''' convention.
    ''' </summary>
    Public Shared Sub ConvertToVxVy(mag As Single, dir As Single, ByRef vx As Single, ByRef vy As Single)
        If mag = -9999 OrElse dir = -9999 Then
            vx = -9999
            vy = -9999
            Exit Sub
        End If

        vx = Math.Sin(dir * 0.0174533) * -mag
        vy = Math.Cos(dir * 0.0174533) * -mag
    End Sub

    ''' <summary>
    ''' Reverses ConvertToVxVy: the magnitude is the length of the segment from the origin to (vx,
    ''' vy), and the direction is derived from that segment's bearing.
    ''' </summary>
    Public Shared Sub ConvertToMagDir(vx As Single, vy As Single, ByRef mag As Single, ByRef dir As Single)
        If vx = -9999 OrElse vy = -9999 Then
            mag = -9999
            dir = -9999
            Exit Sub
        End If

        Dim seg As New SegmentM(New PointM(0, 0), New PointM(vx, vy))
        mag = seg.Length
        Dim b = seg.Bearing
        ' The bearing b is mapped to 360 - b - 90 and wrapped once into [0, 360): b = 0 gives 270,
        ' b = 300 gives -30 and then 330, and b = 270 gives exactly 0.
        b = 360 - b
        b -= 90.0
        If b < 0.0 Then b += 360.0
        If b >= 360.0 Then b -= 360.0
        dir = b
    End Sub
#End Region

    ''' <summary>
    ''' Removes the Speed and Direction groups from a writer; the Vx/Vy and top-level Wind groups
    ''' are left in place.
    ''' </summary>
    Public Shared Sub EnsureClean(h5w As H5Writer)
        If h5w.ExistsAsGroup(HDFWindDirectionGroupName) Then h5w.Delete(HDFWindDirectionGroupName)
        If h5w.ExistsAsGroup(HDFWindSpeedGroupName) Then h5w.Delete(HDFWindSpeedGroupName)
    End Sub

    ''' <summary>
    ''' Reads the group's Ratio attribute with NaN as the default, so a missing group or a missing
    ''' or unreadable attribute both give 1.0 and never apply scaling.
    ''' </summary>
    Private Shared Function ReadSanitizeRatio(hr As H5Reader, grpName As String) As Single
        If Not hr.ExistsAsGroup(grpName) Then Return 1.0F

        Dim ratio = hr.TryReadSingleAttributeScalar(grpName, "Ratio", Single.NaN)
        If Single.IsNaN(ratio) Then ratio = 1.0F
        Return ratio
    End Function

    Public Shared Function TryParseWindLayer(h5r As H5Reader, res As RASResults, metLayer As MeteorologicalStationLayer,
                                             ByRef lyr As IWindLayer, prog As Global.Utility.Progress.ProgressReporter) As Boolean
        Return Parser.TryParseWindLayer(h5r, res, metLayer, lyr, prog)
    End Function

    ''' <summary>
    ''' Constant layers store their two bands at Date.MinValue and Date.MaxValue; that exact pair is
    ''' replaced by the plan's start and end times so the saved time range is finite. Any other list
    ''' passes through unchanged.
    ''' </summary>
    Private Shared Function SanitizeDateTimes(dts As List(Of Date), res As RasResults) As List(Of Date)
        If dts.Count = 2 AndAlso dts(0) = Date.MinValue AndAlso dts(1) = Date.MaxValue Then
            Return New List(Of Date) From {res.PlanAttributes.StartTime, res.PlanAttributes.EndTime}
        End If
        Return dts
    End Function

    ''' <summary>
    ''' Save path: validate inputs, clear the target folder, write in-range times, append one VX and
    ''' one VY row per kept time step from the native grid, then save geometry sampling and
    ''' metadata. Every failure is reported through prog and returns False.
    ''' </summary>
    Public Function RasterizeSaveData(hdfFilename As String, windFolder As String, res As RasResults, Optional prog As Global.Utility.Progress.ProgressReporter = Nothing) As Boolean Implements IMeteorologyLayer.RasterizeSaveData
        If prog Is Nothing Then prog = Global.Utility.Progress.ProgressReporter.None

        Dim geo = If(res Is Nothing, Nothing, res.Geometry)
        If res Is Nothing OrElse geo Is Nothing Then
            prog.ReportError("Error: Result failed to load correctly.")
            Return False
        End If

        If _wind Is Nothing Then
            prog.ReportError("Error: Wind Speed component missing.")
            Return False
        End If

        If SharedData.SRSProjection Is Nothing Then
            ' Only a warning; saving continues and the native grid is written as is.
            prog.ReportWarning("No projection set, so HEC-RAS cannot reproject Wind rasters. Native projection will be assumed. To set a projection, go to ""Tools""->""Set Projection for Project"" in RAS Mapper")
        End If

        If Ratio <> 1.0 Then
            prog.ReportMessage("Wind Magnification Ratio: " & Ratio.ToString() & "x")
        End If

        Try
            ' The raster definition of the unreprojected data sets the dataset width, so each row
            ' holds one full native grid of rd.CellCount values.
            Dim rd = Utilities.Converter.Convert(_wind.RasterDefinition)
            Using h5w As New H5Writer(hdfFilename)
                ' The folder is cleaned first so rows from an earlier save are not appended after
                ' the new ones.
                h5w.CleanGroup(windFolder)

                Dim dtIndices As List(Of Tuple(Of Integer, Date)) = Nothing
                ' Writes the times that fall in the plan window and returns dtIndices as pairs of
                ' native profile index and time; only these profiles are saved, in the order
                ' given.
                If Not MultiBandInterpolatedLayer.SaveInRangeDateTimes(h5w, windFolder, res,
                                                                       SanitizeDateTimes(_dateTimes, res), dtIndices,
                                                                       "ddMMMyyyy HH:mm:ss.fff", prog) Then
                    Return False
                End If

                Dim vxName As String = windFolder & "/VX"
                Dim vyName As String = windFolder & "/VY"

                ' Create the rasters
                h5w.Create2dExtendibleDataset(Of Single)(vxName, 10, rd.CellCount)
                h5w.Create2dExtendibleDataset(Of Single)(vyName, 10, rd.CellCount)

                ' Save the data
                Dim vx As Single() = Nothing
                Dim vy As Single() = Nothing
                Using dsVx = h5w.OpenDataset(vxName, 25 * 1024 * 1024),
                    dsVy = h5w.OpenDataset(vyName, 25 * 1024 * 1024)

                    For i = 0 To dtIndices.Count - 1
                        ' Load the native profile
                        ReadNativeRaster(dtIndices(i).Item1, vx, vy)

                        ' Sanitize NoData handling (replace NoData with 0-directional or 0.0-magnitude)
                        Global.Utility.Math.ReplaceValue(vx, -9999.0F, 0.0F)
                        Global.Utility.Math.ReplaceValue(vy, -9999.0F, 0.0F)

                        ' Save to HDF
                        h5w.AddRow(dsVx, vx)
                        h5w.AddRow(dsVy, vy)
                    Next
                End Using

                ' Geometry sampling receives the native raster definition and OverrideProjection
                ' so it can map the native grid to the model, which is why the rows above are not
                ' reprojected.
                geo.SampleElementsAndSave(h5w, rd, OverrideProjection, windFolder, prog)

                MultiBandInterpolatedLayer.SaveMetadata(h5w, windFolder, SharedData.ShortVelocityUnits, "Wind", rd, OverrideProjection, prog)
            End Using
        Catch ex As Exception
            ' Exceptions from reading, writing or sampling are caught here, reported as a message
            ' and turned into a False result.
            prog.ReportMessage("Error processing wind data: " & ex.Message)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Reads Vx/Vy rasters at the given profile index
    ''' </summary>
    ''' <remarks>This is *not* reprojected</remarks>
    Public Function ReadNativeRaster(profileIndex As Integer, ByRef vx() As Single, ByRef vy() As Single) As Boolean
        If _wind Is Nothing Then Return False

        Dim vm As Single() = Nothing

        _wind.GetProfileVxVy(profileIndex, vx, vy, vm)

        If Ratio <> 1.0 Then
            Global.Utility.Math.ArrayMultiplyAll(vm, Ratio, -9999)
            VelocityMath.ChangeMagnitude(vx, vy, vm)
        End If

        Return True
    End Function

#Region " XML "

    ''' <summary>
    ''' Restores the displayed time step; a missing BandIndex attribute yields -1, which the profile
    ''' properties treat as no profile, and a missing Metadata node leaves the current index as it
    ''' is.
    ''' </summary>
    Protected Overrides Sub XMLLoadMetadata(xmlLayer As Xml.XmlElement)
        MyBase.XMLLoadMetadata(xmlLayer)

        Dim xmlNode = xmlLayer.SelectSingleNode("Metadata")
        If xmlNode IsNot Nothing Then
            _currentBandIndex = Utilities.XML.IntegerAttribute(xmlNode, "BandIndex", -1)
        End If
    End Sub

    ''' <summary>
    ''' Stores only the time-step index; the wind data itself is rebuilt by the parser, not saved in
    ''' the XML.
    ''' </summary>
    Protected Overrides Sub XMLSaveMetadata(doc As Xml.XmlDocument, xmlLayer As Xml.XmlElement)
        MyBase.XMLSaveMetadata(doc, xmlLayer)

        Dim el = doc.CreateElement("Metadata")
        xmlLayer.AppendChild(el)
        el.SetAttribute("BandIndex", _currentBandIndex.ToString)
    End Sub

#End Region


    ''' <summary>
    ''' Turns the HDF meteorology groups into a wind layer. Each path ends in a WindLayerNew holding
    ''' Vx/Vy, or a ResultWindLayer when results exist, with unit conversion and ratios folded into
    ''' the data.
    ''' </summary>
    Private Class Parser

        Private Const LoadConstantAsWindLayerNew As Boolean = True

        ''' <summary>
        ''' Returns True with lyr left untouched when no wind group is enabled, so a True result
        ''' does not imply a layer was created; False means an error was already reported through
        ''' prog.
        ''' </summary>
        Public Shared Function TryParseWindLayer(h5r As H5Reader, res As RasResults, metLayer As MeteorologicalStationLayer,
                                                 ByRef lyr As IWindLayer, Optional prog As Global.Utility.Progress.ProgressReporter = Nothing) As Boolean
            If prog Is Nothing Then prog = Global.Utility.Progress.ProgressReporter.None

            ' Once the plan has run, the computed results take precedence and the input groups are
            ' not read at all.
            If res IsNot Nothing AndAlso res.HasBeenRun Then
                lyr = New ResultWindLayer(res)
                Return True
            End If

            Dim dirEnabled = TryParseEnabledState(h5r, WindLayerNew.HDFWindDirectionGroupName)
            Dim spdEnabled = TryParseEnabledState(h5r, WindLayerNew.HDFWindSpeedGroupName)
            Dim vxEnabled = TryParseEnabledState(h5r, WindLayerNew.HDFWindVxGroupName)
            Dim vyEnabled = TryParseEnabledState(h5r, WindLayerNew.HDFWindVyGroupName)

            ' Speed/Direction is checked before Vx/Vy, so when all four groups are enabled the
            ' Vx/Vy input is ignored; a single enabled group in either pair counts as no wind.
            If dirEnabled AndAlso spdEnabled Then
                Return TryParseWindLayer_MagDir(h5r, res, metLayer, lyr, prog)
            ElseIf vxEnabled AndAlso vyEnabled Then
                Return TryParseWindLayer_VxVy(h5r, res, metLayer, lyr, prog)
            Else
                ' No wind data
                If SharedData.DebugMode Then prog.ReportMessage("(DEBUG) No wind data detected.")
                Return True
            End If
        End Function

        ''' <summary>
        ''' Reads one ratio per component, requires both groups to use the same Mode, then
        ''' dispatches to the constant, gridded or point reader; an unparsable or unknown Mode ends
        ''' in an error.
        ''' </summary>
        Private Shared Function TryParseWindLayer_VxVy(h5r As H5Reader, res As RasResults, metLayer As MeteorologicalStationLayer,
                                                       ByRef lyr As IWindLayer, prog As Global.Utility.Progress.ProgressReporter) As Boolean
            If SharedData.DebugMode Then prog.ReportMessage("(DEBUG) Wind Vx/Vy data detected, parsing...")

            Dim ratioVx = WindLayerNew.ReadSanitizeRatio(h5r, WindLayerNew.HDFWindVxGroupName)
            If ratioVx <> 1.0! Then prog.ReportMessage("Wind Vx is being scaled by " & ratioVx.ToString)

            Dim ratioVy = WindLayerNew.ReadSanitizeRatio(h5r, WindLayerNew.HDFWindVyGroupName)
            If ratioVy <> 1.0! Then prog.ReportMessage("Wind Vy is being scaled by " & ratioVy.ToString)

            Dim vxMode As MeteorologyMode = MetParser.ParseMeteorologyMode(h5r.TryReadStringAttributeScalar(WindLayerNew.HDFWindVxGroupName, "Mode", ""))
            Dim vyMode As MeteorologyMode = MetParser.ParseMeteorologyMode(h5r.TryReadStringAttributeScalar(WindLayerNew.HDFWindVyGroupName, "Mode", ""))

            If vxMode <> vyMode Then
                prog.ReportError("Wind inputs were specified with different modes (" & vxMode.ToString() & " and " & vyMode.ToString() & "), which is not supported at this time.")
                Return False
            End If

            ' Either constant, gridded or gauged
            If vxMode = MeteorologyMode.Constant Then
                Return TryParseWindLayer_VxVy_Constant(h5r, ratioVx, ratioVy, lyr, prog)
            ElseIf vxMode = MeteorologyMode.Gridded Then
                Return TryParseWindLayer_VxVy_Gridded(h5r, ratioVx, ratioVy, lyr, prog)
            ElseIf vxMode = MeteorologyMode.Point Then
                Return TryParseWindLayer_VxVy_Point(h5r, res, metLayer, ratioVx, ratioVy, lyr, prog)
            Else
                prog.ReportError("Could not parse the Wind Mode data - exiting...")
                Return False
            End If
        End Function

        ''' <summary>
        ''' Only the Speed group's Ratio is read; direction is never scaled. Both groups must share
        ''' one Mode before the same three-way dispatch as the Vx/Vy path.
        ''' </summary>
        Private Shared Function TryParseWindLayer_MagDir(h5r As H5Reader, res As RasResults, metLayer As MeteorologicalStationLayer,
                                                         ByRef lyr As IWindLayer, prog As Global.Utility.Progress.ProgressReporter) As Boolean
            If SharedData.DebugMode Then prog.ReportMessage("(DEBUG) Wind Speed/Direction data detected, parsing...")

            Dim ratioMag = WindLayerNew.ReadSanitizeRatio(h5r, WindLayerNew.HDFWindSpeedGroupName)
            If ratioMag <> 1.0! Then prog.ReportMessage("Wind Speed being magnified by a factor of " & ratioMag.ToString)

            Dim spdMode As MeteorologyMode = MetParser.ParseMeteorologyMode(h5r.TryReadStringAttributeScalar(WindLayerNew.HDFWindSpeedGroupName, "Mode", ""))
            Dim dirMode As MeteorologyMode = MetParser.ParseMeteorologyMode(h5r.TryReadStringAttributeScalar(WindLayerNew.HDFWindDirectionGroupName, "Mode", ""))

            If spdMode <> dirMode Then
                prog.ReportError("Wind inputs were specified with different modes (" & spdMode.ToString() & " and " & dirMode.ToString() & "), which is not supported at this time.")
                Return False
            End If

            ' Either constant, gridded or gauged
            If spdMode = MeteorologyMode.Constant Then
                Return TryParseWindLayer_MagDir_Constant(h5r, ratioMag, lyr, prog)
            ElseIf spdMode = MeteorologyMode.Gridded Then
                Return TryParseWindLayer_MagDir_Gridded(h5r, ratioMag, lyr, prog)
            ElseIf spdMode = MeteorologyMode.Point Then
                Return TryParseWindLayer_MagDir_Point(h5r, res, metLayer, ratioMag, lyr, prog)
            Else
                prog.ReportError("Could not parse the Wind Mode data - exiting...")
                Return False
            End If
        End Function

#Region " Constant "

        ''' <summary>
        ''' Reads one constant value and unit string per component, insists on identical units,
        ''' converts each to the project wind speed units, applies the ratios and builds a one-cell
        ''' layer valid for all times.
        ''' </summary>
        Private Shared Function TryParseWindLayer_VxVy_Constant(h5r As H5Reader, ratioVx As Single, ratioVy As Single, ByRef lyr As IWindLayer, prog As Global.Utility.Progress.ProgressReporter) As Boolean
            If SharedData.DebugMode Then prog.ReportMessage("(DEBUG) Constant Vx/Vy Wind data detected.")

            Dim vx As Single, vy As Single
            Dim vxUnits As String = "", vyUnits As String = ""

            If Not TryReadConstantAttributes(h5r, WindLayerNew.HDFWindVxGroupName, vxUnits, vx, prog) Then Return False
            If Not TryReadConstantAttributes(h5r, WindLayerNew.HDFWindVyGroupName, vyUnits, vy, prog) Then Return False
            If vxUnits <> vyUnits Then
                prog.ReportError("Wind VX units don't match Wind VY units (" & vxUnits & " vs " & vyUnits & "), which is unsupported at this time.")
                Return False
            End If

            ' Convert the units
            vx = ConvertToNative(vxUnits, vx, prog)
            vy = ConvertToNative(vyUnits, vy, prog)

            ' Magnify
            vx *= ratioVx
            vy *= ratioVy

            lyr = CreateConstantWindLayerVxVy(vx, vy)
            Return True
        End Function

        ''' <summary>
        ''' Only the speed is converted and scaled; the direction value goes through unchanged and
        ''' its unit string is read but not used.
        ''' </summary>
        Private Shared Function TryParseWindLayer_MagDir_Constant(h5r As H5Reader, ratioMag As Single, ByRef lyr As IWindLayer, prog As Global.Utility.Progress.ProgressReporter) As Boolean
            If SharedData.DebugMode Then prog.ReportMessage("(DEBUG) Constant Mag/Dir Wind data detected.")

            Dim mag As Single, dir As Single
            Dim magUnits As String = "", dirUnits As String = ""

            If Not TryReadConstantAttributes(h5r, WindLayerNew.HDFWindSpeedGroupName, magUnits, mag, prog) Then Return False
            If Not TryReadConstantAttributes(h5r, WindLayerNew.HDFWindDirectionGroupName, dirUnits, dir, prog) Then Return False

            ' Convert the units
            mag = ConvertToNative(magUnits, mag, prog)
            mag *= ratioMag

            lyr = CreateConstantWindLayerMagDir(mag, dir)
            Return True
        End Function

#End Region

#Region " Gridded "

        ''' <summary>
        ''' A projection override file is looked up on either component but only produces a warning;
        ''' the layer is built without it, and the DSS path may still set a projection from the grid
        ''' itself.
        ''' </summary>
        Private Shared Function TryParseWindLayer_VxVy_Gridded(h5r As H5Reader, ratioVx As Single, ratioVy As Single,
                                                               ByRef lyr As IWindLayer, prog As Global.Utility.Progress.ProgressReporter) As Boolean
            If SharedData.DebugMode Then prog.ReportMessage("(DEBUG) Gridded Wind data detected")

            Dim ovride = TryGetOverrideProjection(h5r, WindLayerNew.HDFWindVxGroupName, prog)
            If ovride Is Nothing Then ovride = TryGetOverrideProjection(h5r, WindLayerNew.HDFWindVyGroupName, prog)
            If ovride IsNot Nothing Then
                prog.ReportWarning("Warning: Wind Override Projection not currently implemented.")
            End If

            ' The Source attribute must match for both components; DSS goes to the DSS reader and
            ' every other parsed source is treated as data imported into this HDF file.
            Dim vxSource As MeteorologyGriddedSource = MetParser.ParseMeteorologyGriddedSource(h5r.TryReadStringAttributeScalar(WindLayerNew.HDFWindVxGroupName, "Source", ""))
            Dim vySource As MeteorologyGriddedSource = MetParser.ParseMeteorologyGriddedSource(h5r.TryReadStringAttributeScalar(WindLayerNew.HDFWindVyGroupName, "Source", ""))

            If vxSource <> vySource Then
                prog.ReportError("Wind inputs were specified with different sources, which is not supported at this time.")
                Return False
            End If

            If vxSource = MeteorologyGriddedSource.DSS Then
                Return TryParseWindLayer_VxVy_Gridded_Dss(h5r, ratioVx, ratioVy, lyr, prog)
            Else
                Return TryParseWindLayer_VxVy_Gridded_Imported(h5r, ratioVx, ratioVy, lyr, prog)
            End If
        End Function

        Private Shared Function TryParseWindLayer_MagDir_Gridded(h5r As H5Reader, magRatio As Single,
                                                                 ByRef lyr As IWindLayer, prog As Global.Utility.Progress.ProgressReporter) As Boolean
            If SharedData.DebugMode Then prog.ReportMessage("(DEBUG) Gridded Wind data detected")

            Dim ovride = TryGetOverrideProjection(h5r, WindLayerNew.HDFWindSpeedGroupName, prog)
            If ovride Is Nothing Then ovride = TryGetOverrideProjection(h5r, WindLayerNew.HDFWindDirectionGroupName, prog)
            If ovride IsNot Nothing Then
                prog.ReportWarning("Warning: Wind Override Projection not currently implemented.")
            End If

            Dim spdSource As MeteorologyGriddedSource = MetParser.ParseMeteorologyGriddedSource(h5r.TryReadStringAttributeScalar(WindLayerNew.HDFWindSpeedGroupName, "Source", ""))
            Dim dirSource As MeteorologyGriddedSource = MetParser.ParseMeteorologyGriddedSource(h5r.TryReadStringAttributeScalar(WindLayerNew.HDFWindDirectionGroupName, "Source", ""))

            If spdSource <> dirSource Then
                prog.ReportError("Wind inputs were specified with different gridded sources, which is not supported at this time.")
                Return False
            End If

            If spdSource = MeteorologyGriddedSource.DSS Then
                Return TryParseWindLayer_MagDir_Gridded_Dss(h5r, magRatio, lyr, prog)
            Else
                Return TryParseWindLayer_MagDir_Gridded_Imported(h5r, magRatio, lyr, prog)
            End If
        End Function

        ''' <summary>
        ''' Opens one time series per component from DSS, requires data in both and equal profile
        ''' counts, folds the unit factor into both ratios, wraps each series in a value scaler when
        ''' needed and pairs them into a Vx/Vy velocity raster.
        ''' </summary>
        Private Shared Function TryParseWindLayer_VxVy_Gridded_Dss(h5r As H5Reader,
                                                                   ratioVx As Single, ratioVy As Single,
                                                                   ByRef lyr As IWindLayer, prog As Global.Utility.Progress.ProgressReporter) As Boolean
            If SharedData.DebugMode Then prog.ReportMessage("(DEBUG) Gridded Wind source is DSS.")

            Dim vxDssFilename As String = "", vxPath As String = ""
            If Not TryParseDssFilePath(h5r, WindLayerNew.HDFWindVxGroupName, vxDssFilename, vxPath, prog) Then Return False

            Dim vyDssFilename As String = "", vyPath As String = ""
            If Not TryParseDssFilePath(h5r, WindLayerNew.HDFWindVyGroupName, vyDssFilename, vyPath, prog) Then Return False

            Dim ts As New DssTimeSeriesRasterDataSource(vxDssFilename, vxPath, False)
            Dim tsV As New DssTimeSeriesRasterDataSource(vyDssFilename, vyPath, False)

            If ts.ProfileCount = 0 Then
                prog.ReportError("Wind data error, could not load any data for " & vxDssFilename & ": " & vxPath)
                Return False
            End If

            If tsV.ProfileCount = 0 Then
                prog.ReportError("Wind data error, could not load any data for " & vyDssFilename & ": " & vyPath)
                Return False
            End If

            If ts.ProfileCount <> tsV.ProfileCount Then
                prog.ReportError("Wind data error, Vx/Vy data has different number of bands. VX: " & ts.ProfileCount.ToString() & ", VY: " & tsV.ProfileCount.ToString)
                Return False
            End If

            ' Parse DSS data units and correct gridded ratio
            Dim grd = ts.GetGrid(0)
            Dim unitFactor = ConvertToNative(grd.DataUnits, 1.0F, prog)
            ratioVx *= unitFactor
            ratioVy *= unitFactor

            Dim timesAtGrid As ITimeSeriesRaster(Of Single) = ts.AsTimeSeriesRasterizer
            If ratioVx <> 1.0F Then
                timesAtGrid = timesAtGrid.WithTransformer_Raster(Nothing, New ScaleValueTransformer(ratioVx))
            End If
            Dim timesAtGridV As ITimeSeriesRaster(Of Single) = tsV.AsTimeSeriesRasterizer
            If ratioVy <> 1.0F Then
                timesAtGridV = timesAtGridV.WithTransformer_Raster(Nothing, New ScaleValueTransformer(ratioVy))
            End If

            Dim vel = VelocityRaster.FromVxVy(timesAtGrid, timesAtGridV)

            lyr = New WindLayerNew("Wind", vel)

            ' Reset the projection from DSS
            If Not String.IsNullOrEmpty(grd.SRSDefinition) Then
                DirectCast(lyr, WindLayerNew).OverrideProjection = New WKTProjection(grd.SRSDefinition)
            End If

            Return True
        End Function

        ''' <summary>
        ''' Reads the imported Vx and Vy time-series rasters from this HDF file, with low-level read
        ''' messages sent to the debug reporter instead of prog; both must load or the parse fails.
        ''' </summary>
        Private Shared Function TryParseWindLayer_VxVy_Gridded_Imported(h5r As H5Reader, ratioVx As Single, ratioVy As Single,
                                                                        ByRef lyr As IWindLayer, prog As Global.Utility.Progress.ProgressReporter) As Boolean
            If SharedData.DebugMode Then prog.ReportMessage("(DEBUG) Gridded Wind source is Imported/HDF5.")

            Dim pr = Global.Utility.Progress.ProgressReporter.DebugPrint
            Dim tsVx As H5TimeSeriesRasterDataSource(Of Single) = H5RasterWriter.TryReadTimeSeriesRaster(Of Single)(h5r.Filename, RASEventConditions.GetImportedMetRasterDatasetName(WindLayerNew.sWindVx), False, pr)
            Dim tsVy As H5TimeSeriesRasterDataSource(Of Single) = H5RasterWriter.TryReadTimeSeriesRaster(Of Single)(h5r.Filename, RASEventConditions.GetImportedMetRasterDatasetName(WindLayerNew.sWindVy), False, pr)
            If tsVx Is Nothing OrElse tsVy Is Nothing Then
                prog.ReportError("Error reading imported Wind Vx/Vy data.")
                Return False
            End If

            Dim timesAtGrid As ITimeSeriesRaster(Of Single) = tsVx.AsTimeSeriesRasterizer
            Dim timesAtGridV As ITimeSeriesRaster(Of Single) = tsVy.AsTimeSeriesRasterizer


            ' Only the Vx dataset's Units attribute is read and its factor multiplies both ratios;
            ' an empty or unparsable unit string gives a factor of 1 and a warning.
            Dim multiplierVx As Single = ConvertToNative(h5r.TryReadStringAttributeScalar(RASEventConditions.GetImportedMetRasterDatasetName(WindLayerNew.sWindVx), "Units", ""), 1.0, prog)
            ratioVx *= multiplierVx
            ratioVy *= multiplierVx ' Same as Vx here, since everything will be in base unit

            If ratioVx <> 1.0F Then
                timesAtGrid = timesAtGrid.WithTransformer_Raster(Nothing, New ScaleValueTransformer(ratioVx))
            End If
            If ratioVy <> 1.0F Then
                timesAtGridV = timesAtGridV.WithTransformer_Raster(Nothing, New ScaleValueTransformer(ratioVy))
            End If

            Dim vel = VelocityRaster.FromVxVy(timesAtGrid, timesAtGridV)
            lyr = New WindLayerNew("Wind", vel)
            ' The projection attribute on the Vx dataset decides the override; LoadProjection
            ' returns Nothing whenever the data should be treated as native.
            DirectCast(lyr, WindLayerNew).OverrideProjection = LoadProjection(h5r, RASEventConditions.GetImportedMetRasterDatasetName(WindLayerNew.sWindVx), prog)

            Return True
        End Function

        ''' <summary>
        ''' Returns a projection only when the attribute parses and a project projection exists; an
        ''' empty attribute, a parse error or a missing project projection all give Nothing, each
        ''' with its own message.
        ''' </summary>
        Private Shared Function LoadProjection(h5r As H5Reader, folder As String, prog As Global.Utility.Progress.ProgressReporter) As Projection
            Dim projStr = h5r.TryReadStringAttributeScalar(folder, "Projection", "")
            If Not String.IsNullOrEmpty(projStr) Then
                Try
                    Dim proj = New WKTProjection(projStr)
                    If SharedData.SRSProjection Is Nothing Then
                        prog.ReportMessage("No RasMapper projection set, treating Wind data as native projection.")
                    Else
                        Return proj
                    End If
                Catch
                    prog.ReportError("Error parsing projection string " & projStr.InDoubleQuotes & " (Treating as native projection)")
                End Try
            Else
                If SharedData.DebugMode Then prog.ReportMessage("(DEBUG) No Wind projection set for imported data, treating as native.")
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Same checks as the Vx/Vy DSS reader for a speed and a direction series; only the speed
        ''' series gets the unit factor and ratio, and the pair is combined with
        ''' FromMagnitudeDirection.
        ''' </summary>
        Private Shared Function TryParseWindLayer_MagDir_Gridded_Dss(h5r As H5Reader, magRatio As Single,
                                                                     ByRef lyr As IWindLayer, prog As Global.Utility.Progress.ProgressReporter) As Boolean
            If SharedData.DebugMode Then prog.ReportMessage("(DEBUG) Gridded Wind source is DSS.")

            Dim spdDssFilename As String = "", spdPath As String = ""
            If Not TryParseDssFilePath(h5r, WindLayerNew.HDFWindSpeedGroupName, spdDssFilename, spdPath, prog) Then Return False

            Dim dirDssFilename As String = "", dirPath As String = ""
            If Not TryParseDssFilePath(h5r, WindLayerNew.HDFWindDirectionGroupName, dirDssFilename, dirPath, prog) Then Return False

            Dim ts As New DssTimeSeriesRasterDataSource(spdDssFilename, spdPath, False)
            Dim tsD As New DssTimeSeriesRasterDataSource(dirDssFilename, dirPath, False)

            If ts.ProfileCount = 0 Then
                prog.ReportError("Wind data error, could not load any data for " & spdDssFilename & ": " & spdPath)
                Return False
            End If

            If tsD.ProfileCount = 0 Then
                prog.ReportError("Wind data error, could not load any data for " & dirDssFilename & ": " & dirPath)
                Return False
            End If


            If ts.ProfileCount <> tsD.ProfileCount Then
                prog.ReportError("Wind data error, Magnitude/Direction data has different number of bands. Magnitude: " & ts.ProfileCount.ToString() & ", Direction: " & tsD.ProfileCount.ToString)
                Return False
            End If

            Dim dssVers As Integer = 0
            ts.UseReader(Sub(dssr)
                             dssVers = dssr.GetDSSFileVersion
                         End Sub)

            ' Parse DSS data units and correct gridded ratio
            Dim timesAtGrid As ITimeSeriesRaster(Of Single) = ts.AsTimeSeriesRasterizer
            Dim timesAtGridD As ITimeSeriesRaster(Of Single) = tsD.AsTimeSeriesRasterizer
            Dim grd = ts.GetGrid(0)

            ' Unit factor of the first speed grid only; the direction series is left in the values
            ' it was stored with.
            Dim ratioGrid = ConvertToNative(grd.DataUnits, 1.0F, prog)

            ' Adjust the multiplier
            magRatio *= ratioGrid

            If magRatio <> 1.0F Then
                timesAtGrid = timesAtGrid.WithTransformer_Raster(Nothing, New ScaleValueTransformer(magRatio))
            End If

            Dim vel = VelocityRaster.FromMagnitudeDirection(timesAtGrid, timesAtGridD)
            lyr = New WindLayerNew("Wind", vel)

            ' Reset the projection from DSS
            If Not String.IsNullOrEmpty(grd.SRSDefinition) Then
                Dim srs = grd.SRSDefinition
                ' The DSS SRS string goes through DSSRasterLayer.SanitizeDranevoProjection
                ' before it is parsed.
                srs = DSSRasterLayer.SanitizeDranevoProjection(srs)
                DirectCast(lyr, WindLayerNew).OverrideProjection = New WKTProjection(srs)
            End If
            Return True
        End Function

        ''' <summary>
        ''' Resolves the DSS Filename attribute against the project file path, requires the file to
        ''' exist and requires a non-empty DSS Pathname; the ByRef outputs may hold partial values
        ''' when False is returned.
        ''' </summary>
        Private Shared Function TryParseDssFilePath(h5r As H5Reader, groupname As String,
                                                    ByRef dssFilename As String, ByRef dssPath As String,
                                                    prog As Global.Utility.Progress.ProgressReporter) As Boolean
            dssFilename = h5r.TryReadStringAttributeScalar(groupname, "DSS Filename", "")
            dssFilename = Utilities.Path.MakeAbsolute(dssFilename, SharedData.RasMapFilename)
            If Not Global.Utility.Files.Paths.FileExistsLong(dssFilename) Then
                prog.ReportError("DSS File " & dssFilename.InDoubleQuotes & " not found.")
                Return False
            End If

            dssPath = h5r.TryReadStringAttributeScalar(groupname, "DSS Pathname", "")
            If String.IsNullOrEmpty(dssPath) Then
                prog.ReportError("'DSS Pathname' attribute is missing from " & groupname)
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Imported counterpart of the Speed/Direction DSS reader: loads both rasters from this HDF
        ''' file, scales speed by its Units factor times the ratio, and takes the projection from
        ''' the speed dataset.
        ''' </summary>
        Private Shared Function TryParseWindLayer_MagDir_Gridded_Imported(h5r As H5Reader, magRatio As Single,
                                                                          ByRef lyr As IWindLayer, prog As Global.Utility.Progress.ProgressReporter) As Boolean
            If SharedData.DebugMode Then prog.ReportMessage("(DEBUG) Gridded Wind source is Imported/HDF5.")

            Dim pr = Global.Utility.Progress.ProgressReporter.DebugPrint
            Dim tsSpd As H5TimeSeriesRasterDataSource(Of Single) = H5RasterWriter.TryReadTimeSeriesRaster(Of Single)(h5r.Filename, RASEventConditions.GetImportedMetRasterDatasetName(WindLayerNew.sWindSpeed), False, pr)
            Dim tsDir As H5TimeSeriesRasterDataSource(Of Single) = H5RasterWriter.TryReadTimeSeriesRaster(Of Single)(h5r.Filename, RASEventConditions.GetImportedMetRasterDatasetName(WindLayerNew.sWindDirection), False, pr)
            If tsSpd Is Nothing OrElse tsDir Is Nothing Then
                prog.ReportError("Error reading imported Wind Speed/Direction data.")
                Return False
            End If

            Dim timesAtGrid As ITimeSeriesRaster(Of Single) = tsSpd.AsTimeSeriesRasterizer
            Dim timesAtGridDir As ITimeSeriesRaster(Of Single) = tsDir.AsTimeSeriesRasterizer

            Dim multiplierSpd As Single = ConvertToNative(h5r.TryReadStringAttributeScalar(RASEventConditions.GetImportedMetRasterDatasetName(WindLayerNew.sWindSpeed), "Units", ""), 1.0, prog)
            magRatio *= multiplierSpd
            ' multiplierDir = 1.0 (Degrees); ignored here

            If magRatio <> 1.0F Then
                timesAtGrid = timesAtGrid.WithTransformer_Raster(Nothing, New ScaleValueTransformer(magRatio))
            End If

            Dim vel As IVelocityRasterizer(Of Single) = VelocityRaster.FromMagnitudeDirection(timesAtGrid, timesAtGridDir)
            lyr = New WindLayerNew("Wind", vel)
            DirectCast(lyr, WindLayerNew).OverrideProjection = LoadProjection(h5r, RASEventConditions.GetImportedMetRasterDatasetName(WindLayerNew.sWindSpeed), prog)

            Return True
        End Function

#End Region

#Region " Stations "

        ''' <summary>
        ''' Both point variants forward to one shared routine; the Boolean picks Vx/Vy handling, and
        ''' for Speed/Direction the second ratio is fixed at 1 so direction is never scaled.
        ''' </summary>
        Private Shared Function TryParseWindLayer_VxVy_Point(h5r As H5Reader, res As RasResults, metLayer As MeteorologicalStationLayer,
                                                    vxRatio As Single, vyRatio As Single,
                                                    ByRef lyr As IWindLayer, prog As Global.Utility.Progress.ProgressReporter) As Boolean
            Return TryParseWindLayer_VxVyMagDir_Point(h5r, res, metLayer, vxRatio, vyRatio, True, lyr, prog)
        End Function

        Private Shared Function TryParseWindLayer_MagDir_Point(h5r As H5Reader, res As RasResults, metLayer As MeteorologicalStationLayer,
                                                        magRatio As Single,
                                                        ByRef lyr As IWindLayer, prog As Global.Utility.Progress.ProgressReporter) As Boolean
            Return TryParseWindLayer_VxVyMagDir_Point(h5r, res, metLayer, magRatio, 1.0!, False, lyr, prog)
        End Function

        Private Shared Function TryParseWindLayer_VxVyMagDir_Point(h5r As H5Reader, res As RasResults, metLayer As MeteorologicalStationLayer,
                                                                   aRatio As Single, bRatio As Single, isVxVy As Boolean,
                                                                   ByRef lyr As IWindLayer, prog As Global.Utility.Progress.ProgressReporter) As Boolean
            'HACK: Convert to Vx/Vy so we don't have accuracy issues with direction at low velocities
            '      Then we CAN just sample to get the Vx/Vy at a point and convert it back if needed

            Dim sModeName = If(isVxVy, "Vx/Vy", "Speed/Direction")
            Dim sAName = If(isVxVy, "Vx", "Speed")
            Dim sBName = If(isVxVy, "Vy", "Direction")

            Dim nativeVelUnits = SharedData.WindSpeedUnits

            If SharedData.DebugMode Then prog.ReportMessage("(DEBUG) Gauged " & sModeName & " Wind data detected")
            ' The plan start time, when results exist, is where each gauge series starts; with no
            ' results the default Date value is passed instead.
            Dim startTime As Date = Nothing
            If res IsNot Nothing Then
                startTime = res.PlanAttributes.StartTime
            End If

            If metLayer Is Nothing Then
                prog.ReportError("Error loading Meteorological Stations")
                Return False
            End If

            If metLayer.FeatureCount = 0 Then
                prog.ReportError("Error: Gauged " & sModeName & " Wind selected, but no gauges have been added.")
                Return False
            End If

            ' Attempt to parse the time series
            Dim gaugeNamesA = If(isVxVy, metLayer.GetWindVelocityXDatasetNames, metLayer.GetWindSpeedDatasetNames)
            Dim gaugeNamesB = If(isVxVy, metLayer.GetWindVelocityYDatasetNames, metLayer.GetWindDirectionDatasetNames)

            ' Load valid stations
            Dim validGaugeNamesA As New List(Of String)
            Dim validGaugeNamesB As New List(Of String)
            Dim validPoints As New List(Of PointM)
            Dim validGaugeNames As New List(Of String)
            ' Keeps four parallel lists for stations that have both datasets; a station with
            ' neither is skipped quietly, while a station with only one of them stops the whole
            ' parse.
            For i As Integer = 0 To metLayer.FeatureCount - 1
                Dim gn = metLayer.GetFeatureName(i)
                Dim gaugeNameA = gaugeNamesA(i)
                Dim gaugeNameB = gaugeNamesB(i)
                Dim hasA = h5r.ExistsAsDataset(gaugeNameA)
                Dim hasB = h5r.ExistsAsDataset(gaugeNameB)

                If hasA AndAlso hasB Then
                    validGaugeNamesA.Add(gaugeNameA)
                    validGaugeNamesB.Add(gaugeNameB)
                    validPoints.Add(metLayer.Point(i).PointM)
                    validGaugeNames.Add(gn)
                ElseIf hasA Then
                    prog.ReportError("Error: Gauge " & gn.InDoubleQuotes & " has Wind " & sAName & " data, but no " & sBName & " data specified.")
                    Return False
                ElseIf hasB Then
                    prog.ReportError("Error: Gauge " & gn.InDoubleQuotes & " has Wind " & sBName & " data, but no " & sAName & " data specified.")
                    Return False
                Else
                    ' No Wind data
                End If
            Next

            ' Parse the data for each gauge
            Dim tsA = MetParser.TryParsePointTimeSeries(h5r, validGaugeNamesA, prog)
            Dim tsB = MetParser.TryParsePointTimeSeries(h5r, validGaugeNamesB, prog)
            If tsA Is Nothing OrElse tsB Is Nothing OrElse tsA.Count <> tsB.Count Then
                prog.ReportError("Error loading Wind " & sModeName & " time-series data.")
                Return False
            End If

            Dim timeSeriesVel As New List(Of IDiscreteVelocityTimeSeries)
            For i As Integer = 0 To tsA.Count - 1
                Dim tsAi As MetTimeSeries = tsA(i)
                Dim tsBi As MetTimeSeries = tsB(i)
                If tsAi Is Nothing OrElse tsBi Is Nothing Then
                    prog.ReportError("Could not load data for gauge " & validGaugeNames(i))
                    Return False
                End If

                Dim vals As List(Of Single) = Nothing           ' For Vx or Speed
                Dim times As List(Of Date) = Nothing
                ' Each series is expanded from the start time; only the times from the first
                ' component are kept, and the second component's times are used just to compare
                ' entry counts.
                tsAi.GetCompleteTimeSeries(startTime, vals, times)

                Dim valsD As List(Of Single) = Nothing          ' For Vy or Direction
                Dim timesD As List(Of Date) = Nothing
                tsBi.GetCompleteTimeSeries(startTime, valsD, timesD)

                If vals Is Nothing OrElse times Is Nothing OrElse valsD Is Nothing OrElse timesD Is Nothing Then
                    prog.ReportError("Could not load any data for gauge " & validGaugeNames(i))
                    Return False
                End If
                If times.Count <> timesD.Count Then
                    prog.ReportError("Gauge " & validGaugeNames(i).InDoubleQuotes & " has a different number of entries for Wind " & sModeName & ", which is not currently supported.")
                    Return False
                End If
                If times.Count = 0 Then
                    prog.ReportError("Gauge " & validGaugeNames(i) & " has no valid Wind data.")
                    Return False
                End If

                ' Convert to default units
                Dim origUnitsA = 1.0F
                Dim origUnitsB = 1.0F
                If isVxVy Then
                    origUnitsA = ConvertToNative(tsAi.UnitString, 1.0F, prog)
                    origUnitsB = ConvertToNative(tsBi.UnitString, 1.0F, prog)
                Else
                    origUnitsA = ConvertToNative(tsAi.UnitString, 1.0F, prog)
                End If
                If isVxVy Then
                    ' Values become Double after multiplying by ratio and unit factor; for example
                    ' a Vx of 4 with ratio 1.5 and factor 2 is stored as 12.
                    timeSeriesVel.Add(New VelocityTimeSeries(times, vals.Select(Function(s) CDbl(s * aRatio * origUnitsA)).ToArray(), valsD.Select(Function(s) CDbl(s * bRatio * origUnitsB)).ToArray()))
                Else    ' Mag,Dir
                    timeSeriesVel.Add(VelocityTimeSeries.FromMagnitudeDirection(times, vals.Select(Function(s) CDbl(s * aRatio * origUnitsA)).ToArray(), valsD.Select(Function(s) CDbl(s * bRatio)).ToArray()))
                End If
            Next

            ' Create time series
            Dim ptCoords = Utilities.Converter.Convert(validPoints)
            ' Station velocity series are spread over space by a TIN interpolator that uses
            ' nearest extrapolation outside the hull, with -9999 as NoData.
            Dim resampler As New GaugedVelocityResampler(ptCoords, timeSeriesVel, New TinInterpolator(TinExtrapolationMethod.Nearest), -9999)

            ' Rasterize at default resolution
            Dim metRaster As RasterM = metLayer.DefaultMetRasterization
            If metRaster Is Nothing Then
                prog.ReportError("Met station layer does not have a valid default rasterization.")
                Return False
            End If

            ' Rasterizes on the met station layer's default grid, so the gauged layer's resolution
            ' and extent come from that grid and not from the plot.
            Dim velTime As IVelocityRasterizer(Of Single) = resampler.AsVelocityRaster(Utilities.Converter.Convert(metRaster))

            ' Done!
            lyr = New WindLayerNew("Wind", velTime)
            Return True
        End Function

#End Region

#Region " Utility "

        ''' <summary>
        ''' Both attributes are required; because of OrElse the units are not read at all when the
        ''' value attribute is missing.
        ''' </summary>
        Private Shared Function TryReadConstantAttributes(h5r As H5Reader, group As String, ByRef units As String, ByRef value As Single, prog As Global.Utility.Progress.ProgressReporter) As Boolean
            If Not h5r.TryReadAttributeScalar(Of Single)(group, "Constant Value", value) OrElse
               Not h5r.TryReadAttributeScalar(Of String)(group, "Constant Units", units) Then

                prog.ReportError("Missing required attributes " & "Constant Value".InDoubleQuotes & " and/or " & "Constant Units".InDoubleQuotes)
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Returns the value converted to the project wind speed units, and callers pass 1.0 to get
        ''' just the factor; an unparsable unit string gives a warning and returns the value
        ''' unchanged, as do units equal to the project units.
        ''' </summary>
        Private Shared Function ConvertToNative(vxUnits As String, vxValue As Single, prog As Global.Utility.Progress.ProgressReporter) As Single
            Dim newUnit = WindSpeed.TryParse(vxUnits)
            If newUnit Is Nothing Then
                prog.ReportWarning("Wind layer could not parse unit string " & vxUnits.InDoubleQuotes & ". Length/Second will be assumed based on project USC/SI settings.")
            ElseIf Not newUnit.Equals(SharedData.WindSpeedUnits) Then
                Dim factor = CSng(newUnit.ConvertTo(SharedData.WindSpeedUnits, 1.0))
                vxValue *= factor
                If SharedData.DebugMode Then prog.ReportMessage("DEBUG: Wind dimension converting from " & newUnit.Name & " to " & SharedData.WindSpeedUnits.Name & ": Factor of " & factor.ToString)
            End If

            Return vxValue
        End Function

        ''' <summary>
        ''' Builds a one-cell raster over an effectively infinite extent with two identical bands at
        ''' Date.MinValue and Date.MaxValue, so interpolation at any time returns the same constant
        ''' vector; SanitizeDateTimes relies on this exact pair of times.
        ''' </summary>
        Public Shared Function CreateConstantWindLayerVxVy(vx As Single, vy As Single) As WindLayerNew
            Dim rdBox As RasterDefinition = New RasterDefinition(Geospatial.Vectors.Extent.EffectivelyInfinite,
                                                                 1,
                                                                 1)

            ' Create as Bands to interpolate over time
            Dim vxBands As New List(Of Any(Of Single()))
            vxBands.Add(New Single() {vx})
            vxBands.Add(New Single() {vx})
            Dim vxBand As ITimeSeriesRaster(Of Single) = (New BandedRaster(rdBox, vxBands)).AsTimeSeriesRaster(New Date() {Date.MinValue, Date.MaxValue})

            Dim vyBands As New List(Of Any(Of Single()))
            vyBands.Add(New Single() {vy})
            vyBands.Add(New Single() {vy})
            Dim vyBand As ITimeSeriesRaster(Of Single) = (New BandedRaster(rdBox, vyBands)).AsTimeSeriesRaster(New Date() {Date.MinValue, Date.MaxValue})

            Dim velBands As VelocityRaster = VelocityRaster.FromVxVy(vxBand, vyBand)

            Return New WindLayerNew("Wind", velBands)
        End Function

        ''' <summary>
        ''' Same two-band constant layout, but the list named vxBands holds the magnitude and the
        ''' one named vyBands holds the direction, combined through FromMagnitudeDirection.
        ''' </summary>
        Public Shared Function CreateConstantWindLayerMagDir(mag As Single, dir As Single) As WindLayerNew
            Dim rdBox As RasterDefinition = New RasterDefinition(Geospatial.Vectors.Extent.EffectivelyInfinite,
                                                                 1,
                                                                 1)

            ' Create as Bands to interpolate over time
            Dim vxBands As New List(Of Any(Of Single()))
            vxBands.Add(New Single() {mag})
            vxBands.Add(New Single() {mag})
            Dim vxBand As ITimeSeriesRaster(Of Single) = (New BandedRaster(rdBox, vxBands)).AsTimeSeriesRaster(New Date() {Date.MinValue, Date.MaxValue})

            Dim vyBands As New List(Of Any(Of Single()))
            vyBands.Add(New Single() {dir})
            vyBands.Add(New Single() {dir})
            Dim vyBand As ITimeSeriesRaster(Of Single) = (New BandedRaster(rdBox, vyBands)).AsTimeSeriesRaster(New Date() {Date.MinValue, Date.MaxValue})

            Dim velBands As VelocityRaster = VelocityRaster.FromMagnitudeDirection(vxBand, vyBand)

            Return New WindLayerNew("Wind", velBands)
        End Function

        ''' <summary>
        ''' Gets whether groupname is enabled (or not true | false | None)
        ''' </summary>
        Private Shared Function TryParseEnabledState(h5r As H5Assist.H5Reader, groupName As String) As Boolean
            If Not h5r.ExistsAsGroup(groupName) Then
                Return False
            End If

            Dim enabled As Boolean = True
            If h5r.TryReadAttributeScalar(Of Boolean)(groupName, "Enabled", enabled) Then
                Return enabled
            End If

            If h5r.TryReadStringAttributeScalar(groupName, "Enabled", "").RoughlyEquals("False") Then
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' The Projection Override attribute is treated as a path to a projection file; an empty
        ''' attribute, a missing file or a projection that fails to load all return Nothing, with an
        ''' error reported for the last two.
        ''' </summary>
        Private Shared Function TryGetOverrideProjection(h5r As H5Reader, group As String, prog As Global.Utility.Progress.ProgressReporter) As Projection
            Dim ovrideStr As String = h5r.TryReadStringAttributeScalar(group, "Projection Override", "")
            If String.IsNullOrEmpty(ovrideStr) Then Return Nothing

            Dim proj As ESRIProjection = Nothing
            If Not String.IsNullOrEmpty(ovrideStr) Then
                If Global.Utility.Files.Paths.FileExistsLong(ovrideStr) Then
                    Try
                        proj = New ESRIProjection(ovrideStr)
                        prog.ReportMessage("Override projection for Wind layer detected, using " & ovrideStr)
                    Catch ex As Exception
                        proj = Nothing
                        prog.ReportError("Override projection for Wind layer detected, but had an error: " & ovrideStr & ", " & ex.Message)
                    End Try
                Else
                    prog.ReportError("Override projection for Wind layer detected, but file does not exist: " & ovrideStr)
                End If
            End If
            Return proj
        End Function

#End Region

    End Class


#Region " Time Extension "

    ''' <summary>
    ''' Linear search for the first profile name matching by RoughlyEquals; with no match the
    ''' current index is left unchanged.
    ''' </summary>
    Public Sub TrySetProfile(profile As String) Implements IAnimatingLayer.TrySetProfile
        Dim index As Integer
        For index = 0 To _profiles.Count - 1
            If profile.RoughlyEquals(_profiles(index)) Then
                CurrentProfileIndex = index
                Exit Sub
            End If
        Next
    End Sub

    Public Sub SetToMaxProfile() Implements IAnimatingLayer.SetToMaxProfile
    End Sub

    Public Sub SetToMinProfile() Implements IAnimatingLayer.SetToMinProfile
    End Sub

#End Region


    Public Sub AlertTimeWindowChanged(startDt As Date, endDt As Date) Implements IMeteorologyLayer.AlertTimeWindowChanged

    End Sub
End Class
