Imports Geospatial.GDALAssist
Imports Utility.Progress

''' <summary>
''' A meteorology layer holding one value everywhere. The effective value is Value * Ratio, and
''' Ratio defaults to 1.
''' </summary>
Public Class ConstantMetLayer
    Inherits InterpolatedLayer
    Implements IMeteorologyLayer

    Public Property Value As Single
    Public Property OverrideProjection As Projection
    Public Property RasterInterpMode As Geospatial.Rasters.InterpolationMode Implements IMeteorologyLayer.RasterInterpMode
    Public Property Ratio As Single = 1 Implements IMeteorologyLayer.Ratio

    ''' <summary>
    ''' An infinite extent lets the layer cover any raster it is resampled onto.
    ''' </summary>
    Public Overrides ReadOnly Property Extent As Extent
        Get
            Return Extent.Infinite
        End Get
    End Property

    Public Sub New(layerName As String, value As Single)
        MyBase.New(layerName)
        Me.Value = value
    End Sub

    ''' <summary>
    ''' Returns False only when the raster is Nothing. The array is reused when its length already
    ''' matches the cell count; otherwise it is replaced.
    ''' </summary>
    Public Overrides Function Resample(ByVal raster As RasterM, ByRef values() As Single) As Boolean

        If raster Is Nothing Then Return False

        'Make sure the destination is the proper size
        If values Is Nothing OrElse values.Length <> raster.CellCount Then values = New Single(raster.CellCount - 1) {}

        'Simply fill in the value
        Utility.Math.ArraySetAll(values, Me.Value * Ratio)

        Return True
    End Function

    Public Overloads Function RasterizeSaveData(ByVal hdfFilename As String,
                                                ByVal folder As String,
                                                ByVal res As RASResults,
                                                Optional ByVal prog As Global.Utility.Progress.ProgressReporter = Nothing) As Boolean Implements IMeteorologyLayer.RasterizeSaveData

        If prog Is Nothing Then prog = ProgressReporter.None
        ' A Nothing res throws here, outside the Try, instead of being reported through prog.
        Dim geo As RASGeometry = res.Geometry

        'Create the geometry
        Try
            Using hdf As New H5Assist.H5Writer(hdfFilename)
                If Not hdf.ExistsAsGroup(folder) Then hdf.CreateGroup(folder)

                'Write out the dimensional value. The timestamp doesn't matter for this layer
                'we'll just use a fixed value
                Dim timestep() As String = {Date.MinValue.ToString("ddMMMyyyy HH:mm:ss.fff")}
                hdf.WriteArray(folder & "/Timestamp", timestep)

                'Write out the values dataset. There is only a single value here.
                'We create a 'dummy' point value, and write out the spatial data
                Dim val = New Single(0, 0) {}
                val(0, 0) = Me.Value * Ratio
                hdf.WriteArray(folder & "/Values", val)


                'We can discard the raster
                Dim raster As New RasterM(1, 1, Extent.PracticallyInfinite)
                ' An early return here still disposes the HDF writer through Using.
                If Not geo.SampleElementsAndSave(hdf, raster, Nothing, folder, prog) Then
                    Return False
                End If

                'Finally save the metadata
                MultiBandInterpolatedLayer.SaveMetadata(hdf, folder, "Unknown", "Generic Met Data", raster, Nothing, prog)
            End Using
        Catch ex As Exception
            ' Any exception during writing is reported through prog and turned into False.
            prog.ReportMessage("Error processing data: " & ex.Message, MessageType.Error)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' There is nothing to do here, because a constant value has no time window.
    ''' </summary>
    Public Sub AlertTimeWindowChanged(startDt As Date, endDt As Date) Implements IMeteorologyLayer.AlertTimeWindowChanged
    End Sub

    ''' <summary>
    ''' Always returns False, so no time series comes from this layer.
    ''' </summary>
    Public Overloads Function GetTimeSeries(pt As PointM, ByRef values() As Single, ByRef times() As Date) As Boolean Implements IMeteorologyLayer.GetTimeSeries
        Return False
    End Function
End Class
