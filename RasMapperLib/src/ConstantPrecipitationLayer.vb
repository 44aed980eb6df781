' Supplies one precipitation value that is uniform in space and time, both as a layer and as a
' provider. The layer multiplies its stored value by Ratio in GetActualPrecipValue, and every
' output reads that product at call time: Resample fills a cell array, Resampler builds a one-cell
' accumulated raster spanning Date.MinValue to Date.MaxValue, and RasterizeSaveData writes an
' hourly timestamp and value table to HDF. The provider keeps an unscaled value with units and
' data type. TryLoad builds it from a "Constant Value" attribute, and GetProfile fills arrays with
' the raw value.
Imports Geospatial.GDALAssist
Imports Geospatial.IO
Imports Geospatial.Rasters
Imports Geospatial.Rendering
Imports Utility
Imports Utility.DataStructures
Imports Utility.Extensions
Imports Utility.Units
Imports H5Assist
Imports System.Linq

''' <summary>Precipitation stored as an event layer and direct provider</summary>
''' 
Public Class ConstantPrecipitationLayer
    Inherits InterpolatedLayer
    Implements IPrecipitationLayer

    Const ProfileDisplayName As String = "Constant Value"

    ''' <summary>
    ''' One-by-one raster over a practically infinite extent, so any location falls in its single
    ''' cell; it is shared by every instance and is also passed as the native raster when saving.
    ''' </summary>
    Private Shared _defaultRaster As New RasterM(1, 1, Extent.PracticallyInfinite)

    Private _precipVal As Single = 0
    ''' <summary>
    ''' Multiplier on the stored value; the default of 1 leaves the value unchanged.
    ''' </summary>
    Private _ratio As Single = 1.0

    Public ReadOnly Property PrecipitationValue As Single
        Get
            Return _precipVal
        End Get
    End Property
    Public Property Ratio As Single Implements IPrecipitationLayer.Ratio
        Get
            Return _ratio
        End Get
        Set(value As Single)
            _ratio = value
        End Set
    End Property

    Public Sub New()
        MyBase.New("Constant Precipitation")
    End Sub
    Public Sub New(ByVal lyrName As String, value As Single)
        MyBase.New(lyrName)
        ' The other constructors leave the value at 0.
        _precipVal = value
    End Sub
    Public Sub New(ByVal res As RASResults)
        MyBase.New("Constant Precipitation", res.SourceFilename)
    End Sub

    Public Function GetActualPrecipValue() As Single
        ' Evaluated on each call, so a Ratio change takes effect at once; for example, a value of
        ' 2.5 with Ratio 0.4 gives 1.0.
        Return _precipVal * Ratio
    End Function


    Public Overrides ReadOnly Property CanZoomToLayer As Boolean
        Get
            Return False
        End Get
    End Property

    Public Property OverrideProjection As Projection

    ''' <summary>
    ''' Builds a new accumulated raster on each call, with two identical one-cell profiles paired
    ''' with the two BandTimes, so the rate is the same over the whole time range.
    ''' </summary>
    Private Function MakeResampler() As IAccumulatedResampler(Of Single)

        'Just assign constant value. Assume we don't have to worry about rasters where the data portion doesn't cover the whole raster extent
        Dim val = GetActualPrecipValue()

        ' The number of profiles must match the two BandTimes entries.
        Dim allTimes = New List(Of Any(Of Single()))
        allTimes.Add(New Single() {val})
        allTimes.Add(New Single() {val})

        Return New AccumulatedRaster(Utilities.Converter.Convert(_defaultRaster), Me.BandTimes, allTimes, Time.Hours)
    End Function

    ''' <summary>
    ''' Each read builds a fresh resampler from the current Ratio; repeated reads return different
    ''' instances.
    ''' </summary>
    Public ReadOnly Property Resampler As IAccumulatedResampler(Of Single) Implements IPrecipitationLayer.Resampler
        Get
            Return MakeResampler()
        End Get
    End Property

    Public Property RasterInterpMode As Geospatial.Rasters.InterpolationMode = Geospatial.Rasters.InterpolationMode.NearestNeighbor Implements IPrecipitationLayer.RasterInterpMode

    Public ReadOnly Property BandTimes As System.Collections.Generic.IList(Of Date) Implements IPrecipitationLayer.BandTimes
        Get
            ' A new array on each read; the two date extremes enclose any simulation window.
            Return {Date.MinValue, Date.MaxValue}
        End Get
    End Property

    ''' <summary>
    ''' Ignores the raster's geometry and only sizes the output to its cell count. The caller's
    ''' array is reused when its length already matches. Returns False only when the raster is
    ''' Nothing.
    ''' </summary>
    Public Overrides Function Resample(raster As RasterM, ByRef values() As Single) As Boolean
        If raster Is Nothing Then Return False

        If values Is Nothing OrElse values.Length <> raster.CellCount Then
            values = New Single(raster.CellCount - 1) {}
        End If

        Utility.Math.ArraySetAll(values, GetActualPrecipValue())

        Return True
    End Function

    Public Overloads Function RasterizeSaveData(ByVal hdfFilename As String, ByVal precipFolder As String, ByVal res As RASResults, Optional prog As Global.Utility.Progress.ProgressReporter = Nothing) As Boolean Implements IPrecipitationLayer.RasterizeSaveData
        If prog Is Nothing Then prog = Global.Utility.Progress.ProgressReporter.None

        Dim geom = res.Geometry
        Dim pat = res.PlanAttributes
        Dim s = pat.StartTime
        Dim e = pat.EndTime
        'resample DSS data to raster geometry and save to HDF

        Try
            Using h5f As New H5Assist.H5Writer(hdfFilename)
                If Not h5f.ExistsAsGroup(precipFolder) Then
                    h5f.CreateGroup(precipFolder)
                End If
                'write hourly times
                Dim sp = New Date(s.Year, s.Month, s.Day, s.Hour, 0, 0)
                ' Start is cut down to its whole hour, and end is raised to the next whole hour
                ' when it has any minutes, seconds or milliseconds. Example: a start of 08:20 and
                ' an end of 11:05 give 08:00 and 12:00. The loop then writes 08:00 through 11:00,
                ' and the final append adds 12:00, for five stamps.
                Dim flr As Integer = 0
                If e.Minute > 0 OrElse e.Second > 0 OrElse e.Millisecond > 0 Then flr = 1
                Dim ep = New Date(e.Year, e.Month, e.Day, e.Hour, 0, 0).AddHours(flr)
                Dim dateStrs As New List(Of String)
                Dim currDt As Date
                currDt = sp
                While (currDt < ep)
                    dateStrs.Add(currDt.ToString("ddMMMyyyy HH:mm:ss.fff"))
                    currDt = currDt.AddHours(1)
                End While
                ' Appending after the loop always closes the series at the end hour; when start
                ' and end round to the same hour, the series has that single stamp.
                dateStrs.Add(ep.ToString("ddMMMyyyy HH:mm:ss.fff"))
                Dim arryToWrite = dateStrs.ToArray
                Dim timestampPath = precipFolder & "/Timestamp"
                h5f.WriteArray(timestampPath, arryToWrite)

                Dim valPath = precipFolder & "/Values"
                Dim constVal = GetActualPrecipValue()
                ' One row per timestamp and a single column, each holding the same scaled value.
                Dim arrVals(arryToWrite.Length - 1, 0) As Single
                For i = 0 To arryToWrite.Length - 1
                    arrVals(i, 0) = constVal
                Next
                h5f.WriteArray(valPath, arrVals)
                ' Returning here inside the Using still disposes the writer; Nothing is passed
                ' where a projection would go.
                If Not geom.SampleElementsAndSave(h5f, _defaultRaster, Nothing, precipFolder, prog) Then Return False


                ' Records the data type as "PER-CUM" alongside the project precipitation length
                ' units.
                MultiBandInterpolatedLayer.SaveMetadata(h5f, precipFolder, SharedData.PrecipLengthUnits.Name, "PER-CUM", _defaultRaster, Nothing, prog)
            End Using
        Catch ex As Exception
            ' Any exception while writing is reported as an error and turns into a False result.
            prog.ReportMessage("Error processing precipitation data: " & ex.Message, Global.Utility.Progress.MessageType.Error)
            Return False
        End Try

        Return True
    End Function

    Public Function GetTimeSeries(pt As PointM, ByRef values() As Single, ByRef times() As Date) As Boolean Implements IPrecipitationLayer.GetTimeSeries
        ' No point series is offered; always False, and the ByRef arrays are left untouched.
        Return False
    End Function

    Public Sub AlertTimeWindowChanged(startDt As Date, endDt As Date) Implements IPrecipitationLayer.AlertTimeWindowChanged
        'Do nothing - applies to GriddedPrecipLayer
    End Sub

End Class

''' <summary>Provider class for <see cref="ConstantPrecipitationLayer"/></summary>
Public Class ConstantPrecipitationProvider
    Implements IPrecipitationProvider

    Private _precipVal As Single = 0
    Private _NativeProjection As Projection = Nothing
    Private _units As Length
    Private _dt As PrecipitationDataType


    Public ReadOnly Property PrecipitationValue As Single
        Get
            Return _precipVal
        End Get
    End Property

    Public ReadOnly Property NativeProjection As Projection Implements IPrecipitationProvider.NativeProjection
        Get
            Return _NativeProjection
        End Get
    End Property
    Public ReadOnly Property NativeRaster As RasterM Implements IPrecipitationProvider.NativeRaster
        Get
            ' A new one-cell raster over an infinite extent on each read.
            Return New RasterM(1, 1, Extent.Infinite)
        End Get
    End Property

    Public ReadOnly Property NativeUnits As Length Implements IPrecipitationProvider.NativeUnits
        Get
            Return _units
        End Get
    End Property

    Public ReadOnly Property NativeDataType As PrecipitationDataType Implements IPrecipitationProvider.NativeDataType
        Get
            Return _dt
        End Get
    End Property

    Public ReadOnly Property Resampler As IAccumulatedResampler(Of Single) Implements IPrecipitationProvider.Resampler
        Get
            Throw New NotImplementedException
        End Get
    End Property

    Public ReadOnly Property ProfileTimes As System.Collections.Generic.IList(Of Date) Implements IPrecipitationProvider.ProfileTimes
        Get
            Return {Date.MinValue, Date.MaxValue}
        End Get
    End Property


    Public Sub New(len As Length, pdt As PrecipitationDataType, value As Single)
        _units = len
        _dt = pdt
        _precipVal = value
    End Sub


    ''' <summary>Trys to load provider from HDF, else returns Nothing</summary>
    ''' <param name="h5r">Open HDF file.</param>
    ''' <param name="hdfGroup">HDF 'dataset' or folder in which precip timeseries data is stored</param>
    ''' <param name="prog">Progress reporter</param>
    Public Shared Function TryLoad(ByVal h5r As H5Assist.H5Reader, ByVal hdfGroup As String, ByRef cpp As ConstantPrecipitationProvider, ByVal prog As Global.Utility.Progress.ProgressReporter) As Boolean
        Dim val As Single
        ' A missing attribute reports an error and returns False, leaving cpp unchanged.
        If Not h5r.TryReadAttributeScalar(hdfGroup, "Constant Value", val) Then
            prog.ReportError("Precipitation layer with mode ""Constant"" requires the attribute " & "Constant Value".InDoubleQuotes & ", which is missing.")
            Return False
        End If

        ' Units come from the shared project precipitation length units and the type is fixed as
        ' instantaneous rate; no Ratio is applied in the provider.
        cpp = New ConstantPrecipitationProvider(SharedData.PrecipLengthUnits, PrecipitationDataType.InstantaneousRate, val)
        Return True
    End Function

    Public Sub GetProfile(pfIdx As Integer, ByRef values() As Single) Implements IPrecipitationProvider.GetProfile
        ' The profile index is ignored, because every profile holds the same unscaled value.
        Utility.Math.ArraySetAll(values, PrecipitationValue)
    End Sub

    Public Function EnsureDataLoaded(forceReload As Boolean, prog As Global.Utility.Progress.ProgressReporter) As Boolean Implements IPrecipitationProvider.EnsureDataLoaded
        ' Nothing needs loading, so the result is always True.
        Return True
    End Function


End Class
