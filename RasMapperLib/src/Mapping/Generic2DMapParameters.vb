Imports H5Assist
Imports Utility.Extensions

Namespace Mapping
''' <summary>
''' Describes one generic 2D output dataset as read from its HDF5 attributes: where it sits in the
''' mesh, how it covers it, and how it may be plotted.
''' </summary>
Public Class Generic2DMapParameters

    'these are available if HasGroup is true
    Public Const sGroup As String = "Group"
    Public Const sName As String = "Name"
    Public Const sUnits As String = "Units"
    Public Const sLocation As String = "Location"
    Public Const sCoverage As String = "Coverage"
    Public Const sOrientation As String = "Orientation"
    Public Const sCanPlot As String = "Can Plot"
    Public Const sIndex As String = "Index"
    Public Const sMax As String = "Maximum Value of Data Set"
    Public Const sMin As String = "Minimum Value of Data Set"
    Public Const sCanInterpolate As String = "Can Interpolate"
    Public Const sRow As String = "Row"

    ''' <summary>
    ''' Holds the dataset's own name when no Group attribute is present; entries are grouped under
    ''' this key.
    ''' </summary>
    Public Group As String  'if it has a group, then it is complex data. 
    Public HasGroup As Boolean 'will be true if was read with a group
    Public Name As String
    Public Units As String
    Public Location As Location
    Public Coverage As Coverage
    Public Orientation As Orientation
    Public CanPlot As Boolean
    Public Index As Integer
    ''' <summary>
    ''' True only when both the maximum and minimum attributes exist.
    ''' </summary>
    Public HasMinMax As Boolean
    Public Max As Single
    Public Min As Single
    Public CanInterpolate As Boolean
    ''' <summary>
    ''' -1 when there is no Row attribute or reading it threw.
    ''' </summary>
    Public Row As Integer
    Public HDFDataset As String
    Public OutputBlockLocation As OutputBlockLocation

    Public AlreadyMadeMaptype As Generic2DMapType

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Copies every field except AlreadyMadeMaptype, which callers set on each copy.
    ''' </summary>
    Public Sub New(copy As Generic2DMapParameters)
        Me.Group = copy.Group
        Me.HasGroup = copy.HasGroup
        Me.Name = copy.Name
        Me.Units = copy.Units
        Me.Location = copy.Location
        Me.Coverage = copy.Coverage
        Me.Orientation = copy.Orientation
        Me.CanPlot = copy.CanPlot
        Me.Index = copy.Index
        Me.HasMinMax = copy.HasMinMax
        Me.Row = copy.Row
        Me.Max = copy.Max
        Me.Min = copy.Min
        Me.CanInterpolate = copy.CanInterpolate
        Me.OutputBlockLocation = copy.OutputBlockLocation
        Me.HDFDataset = copy.HDFDataset
    End Sub

    Public Shared Function AvailableGenericDatasets(ByVal hr As H5Reader, ByVal d2FlowAreaName As String) As Dictionary(Of String, List(Of Generic2DMapParameters))
        ' Uses the "Base Output" block.
        Return AvailableGenericDatasets(hr, "Base Output", d2FlowAreaName)
    End Function

    ''' <summary>
    ''' Returns True at the first dataset in any output location that carries the required
    ''' attributes. Attribute values are not parsed here, so unrecognised ones still count.
    ''' </summary>
    Public Shared Function HasGenericDatasets(ByVal hr As H5Reader, ByVal outputBlockName As String, ByVal d2FlowAreaName As String) As Boolean

        ' Every OutputBlockLocation value is searched, not just the time series.
        Dim outputLocations As OutputBlockLocation() = DirectCast([Enum].GetValues(GetType(OutputBlockLocation)), OutputBlockLocation())
        For Each outputLoc In outputLocations

            Dim groupPath = "Results/Unsteady/Output/Output Blocks/" & outputBlockName & "/" & Generic2DMapType.OutputBlockLocationToStr(outputLoc) _
                       & "/2D Flow Areas/" & d2FlowAreaName

            'Check each output location for a dataset with the generic attributes
            If hr.ExistsAsGroup(groupPath) Then
                Dim dsets As List(Of String) = hr.GetDatasetNames(groupPath)
                For Each dsetName In dsets
                    Dim fullDset As String = groupPath & "/" & dsetName
                    If IsValid(hr, fullDset) Then
                        Return True
                    End If
                Next
            End If

        Next

        Return False

    End Function

    ''' <summary>
    ''' Read HDF file for any generic datasets available.  
    ''' Formatting is much more strict and the most important criteria is that it be in the 2D area group and has the correct attributes.
    ''' </summary>
    ''' <param name="hr"></param>
    ''' <returns>returns Dictionary with Key = Location Cell/Face/Etc with possible attributes so it can be recognized and plottable.</returns>
    ''' <remarks>This method comes into play when wanting to plot data not included or dictated by another format.  This is primarily through a GUI functionality.  Although, possibly useful in API programming.</remarks>
    Public Shared Function AvailableGenericDatasets(ByVal hr As H5Reader, ByVal outputBlockName As String, ByVal d2FlowAreaName As String) As Dictionary(Of String, List(Of Generic2DMapParameters))

        'The processing here is different than 1D (RRC_RASResults.Plan.UnsteadyProfiles_StationInformation.vb) because all results names are under base output and it does not use Time Series to determine Index locations

        'Caller should accept Base Output.  Add other output blocks (Detailed, Precipitation, and HydParam) to have output visible to the caller. 

        Dim output As New Dictionary(Of String, List(Of Generic2DMapParameters))
        Dim outputLocations As OutputBlockLocation() = DirectCast([Enum].GetValues(GetType(OutputBlockLocation)), OutputBlockLocation())
        For Each outputLoc In outputLocations

            'Make sure that the group path exists (Group path would be \Base Output\Time Series\2D Flow Areas\Mesh 1
            Dim groupPath As String = "Results/Unsteady/Output/Output Blocks/" & outputBlockName & "/" & Generic2DMapType.OutputBlockLocationToStr(outputLoc) _
                   & "/2D Flow Areas/" & d2FlowAreaName
            If hr.ExistsAsGroup(groupPath) Then

                Dim dsets As List(Of String) = hr.GetDatasetNames(groupPath)
                For Each dsetName In dsets

                    Dim fullPath As String = groupPath & "/" & dsetName

                    ' Only datasets with Location, Coverage and Orientation attributes are parsed.
                    If IsValid(hr, fullPath) Then

                        Dim dataParams As Generic2DMapParameters = Nothing
                        If Not Parse(hr, fullPath, dataParams) Then Continue For

                        ' Datasets sharing a Group attribute collect in one list; ungrouped ones
                        ' get a list keyed by their dataset name.
                        If Not output.ContainsKey(dataParams.Group) Then
                            output(dataParams.Group) = New List(Of Generic2DMapParameters)
                        End If
                        output(dataParams.Group).Add(dataParams)

                        'Now create an entry for each type.  If it is already a Max or a Min or direction type, then also create a "Magnitude" type that is of Unknown Orientation as a a "Generic" value
                        'this will allow plotting both "values" and "Max Values" in the Maps generator as well as Velocity and Velocity Direction

                        'For Each dataset, there will always be an entry for the exact dataset
                        'Sometimes, associated data technically should be a separate HDF dataset
                        'In this routine, associated data shows up as a separate Maptype.
                        Dim ourTypes As List(Of Generic2DMapType) = MapTypes.UnsteadyGeneric2DDefinedTypes.FindAll(Function(maptype) maptype.HDF5Dataset = dsetName)
                        For Each mapType In ourTypes

                            'for each type, create a new entry in the Output dictionary, 
                            Dim anotherEntry As New Generic2DMapParameters(dataParams)
                            anotherEntry.Name = mapType.DefaultLayerName

                            'store a reference to the maptype so that it may be used later.
                            anotherEntry.AlreadyMadeMaptype = mapType

                            ' A type with no virtual dataset is another view of the same data. It
                            ' takes the place of the plain entry instead of adding one.
                            If String.IsNullOrEmpty(mapType.VirtualHDF5Dataset) Then
                                'We are replacing an already made Map Type so that plotting can (for example) be either velocity or the Direction of velocity throught the mesh.  
                                'In this case, direction is not it's own data
                                Dim entryIndex As Integer = output(dataParams.Group).IndexOf(dataParams)
                                output(dataParams.Group)(entryIndex) = anotherEntry
                            Else
                                'This is associated data that appears as its own output in HDF - explicit as in meshPointWSE_Min
                                output(dataParams.Group).Add(anotherEntry)
                            End If

                        Next

                    End If

                Next
            End If

        Next

        Return output
    End Function

    ''' <summary>
    ''' Convenience routine for getting a generic map parameter that maybe were not parsed before because of um circumstances
    ''' </summary>
    ''' <param name="hr"></param>
    ''' <param name="d2FlowAreaName"></param>
    ''' <param name="dataset"></param>
    Public Shared Function Generic2DParametersFromDataSet(hr As H5Reader, outputBlockname As String, d2FlowAreaName As String, dataset As String) As Generic2DMapParameters

        ' Only the Unsteady Time Series location is searched, unlike AvailableGenericDatasets,
        ' which tries every location.
        Dim groupPath = "Results/Unsteady/Output/Output Blocks/" & outputBlockname & "/Unsteady Time Series/2D Flow Areas/" & d2FlowAreaName

        Dim dsets As List(Of String) = hr.GetDatasetNames(groupPath)
        For Each dsetName In dsets
            Dim fullDset As String = groupPath & "/" & dsetName
            ' The dataset name must match exactly; the first valid match is returned.
            If dsetName = dataset AndAlso IsValid(hr, fullDset) Then
                Dim dataParams As Generic2DMapParameters = Nothing
                If Parse(hr, fullDset, dataParams) Then Return dataParams
            End If
        Next

        'if we got here, then we did not find this dataset in the time series.  weird...
        Return Nothing

    End Function

    ''' <summary>
    ''' verifies that a dataset is likely to be a genric 2d data set. verifies attributes are present.
    ''' </summary>
    ''' <param name="hr"></param>
    ''' <param name="fullDset"></param>
    ''' <returns></returns>
    Private Shared Function IsValid(hr As H5Reader, fullDset As String) As Boolean
        ' Only presence is checked; Parse decides whether the values are recognised.
        Return (hr.ExistsAsAttribute(fullDset, sLocation) AndAlso
            hr.ExistsAsAttribute(fullDset, sCoverage) AndAlso
            hr.ExistsAsAttribute(fullDset, sOrientation))
    End Function

    ''' <summary>
    ''' Returns False and leaves mapParams unchanged when the dataset is missing. It also returns
    ''' False when Location, Coverage or Orientation is unrecognised, but mapParams is then already
    ''' set and partly filled.
    ''' </summary>
    Public Shared Function Parse(hr As H5Reader, datasetFullPath As String, ByRef mapParams As Generic2DMapParameters) As Boolean

        If Not hr.ExistsAsDataset(datasetFullPath) Then Return False


        mapParams = New Generic2DMapParameters

        Dim locationStr As String = hr.TryReadStringAttributeScalar(datasetFullPath, sLocation, "")
        Dim coverageStr As String = hr.TryReadStringAttributeScalar(datasetFullPath, sCoverage, "")
        Dim orientationStr As String = hr.TryReadStringAttributeScalar(datasetFullPath, sOrientation, "")


        ' Missing string attributes read as empty and are trimmed.
        mapParams.Group = hr.TryReadStringAttributeScalar(datasetFullPath, sGroup, "").Trim
        mapParams.Name = hr.TryReadStringAttributeScalar(datasetFullPath, sName, "").Trim
        mapParams.Units = hr.TryReadStringAttributeScalar(datasetFullPath, sUnits, "").Trim
        Dim indexVal As Integer = 0
        ' Index stays 0 if the attribute is missing or unreadable.
        If hr.TryReadAttributeScalar(datasetFullPath, sIndex, indexVal) Then mapParams.Index = indexVal

        If hr.ExistsAsAttribute(datasetFullPath, sMax) AndAlso
                hr.ExistsAsAttribute(datasetFullPath, sMin) Then
            Dim tmpMax As Single = 0
            ' If either read fails, that value stays 0 while HasMinMax is still set to True.
            If hr.TryReadAttributeScalar(datasetFullPath, sMax, tmpMax) Then mapParams.Max = tmpMax
            Dim tmpMin As Single = 0
            If hr.TryReadAttributeScalar(datasetFullPath, sMin, tmpMin) Then mapParams.Min = tmpMin
            mapParams.HasMinMax = True
        Else
            mapParams.HasMinMax = False
        End If

        ' CanInterpolate is False only when the attribute parses as a Boolean false; a missing or
        ' unparseable value means True. Boolean.TryParse ignores case and surrounding spaces, so "
        ' FALSE " counts as false.
        If hr.ExistsAsAttribute(datasetFullPath, sCanInterpolate) Then
            'defaults to true if not present 
            Dim CanInterp As String = hr.TryReadStringAttributeScalar(datasetFullPath, sCanInterpolate, "")
            Dim tmp As Boolean = True
            If Boolean.TryParse(CanInterp, tmp) Then
                mapParams.CanInterpolate = tmp
            Else
                mapParams.CanInterpolate = True
            End If
        Else
            mapParams.CanInterpolate = True
        End If

        'Parse dataset to endwith the type of data it represents
        Dim dataLocation As String() = datasetFullPath.Split("/"c)
        Dim dataGroup As OutputBlockLocation = Generic2DMapType.OutputBlockLocationStrToEnum(dataLocation(dataLocation.Length - 4))
        Dim datasetFromPath As String = dataLocation.Last

        mapParams.OutputBlockLocation = dataGroup
        mapParams.HDFDataset = datasetFromPath

        ' Grouping falls back to the dataset name; HasGroup then stays False from the default.
        If String.IsNullOrWhiteSpace(mapParams.Group) Then
            mapParams.Group = mapParams.HDFDataset
        Else
            mapParams.HasGroup = True
        End If

        ' Checks stop at the first unknown value, so CanPlot is left False and Row 0.
        mapParams.Location = ParseLocation(locationStr)
        If mapParams.Location = Location.Unknown Then Return False

        mapParams.Coverage = ParseCoverage(coverageStr)
        If mapParams.Coverage = Coverage.Unknown Then Return False

        mapParams.Orientation = ParseOrientation(orientationStr)
        If mapParams.Orientation = Orientation.Unknown Then Return False

        If hr.ExistsAsAttribute(datasetFullPath, sCanPlot) Then
            'defaults to true if not present 
            Dim canPlotStr As String = hr.TryReadStringAttributeScalar(datasetFullPath, sCanPlot, "")
            Dim tmp As Boolean = True
            If Boolean.TryParse(canPlotStr, tmp) Then
                mapParams.CanPlot = tmp
            Else
                mapParams.CanPlot = True
            End If
        Else
            mapParams.CanPlot = True
        End If

        Try
            'This should only be a single 1d Isolated point as opposed to other outputs that use the full dataset.
            'Since this information comes from XML output file, the row will give index to the geopackage
            If hr.ExistsAsAttribute(datasetFullPath, sRow) Then
                Dim rowVal As Integer = -1
                ' If Row exists but cannot be read as an integer, Row stays at its default of 0,
                ' not -1.
                If hr.TryReadAttributeScalar(datasetFullPath, sRow, rowVal) Then mapParams.Row = rowVal
            Else
                mapParams.Row = -1
            End If
        Catch ex As Exception
            mapParams.Row = -1
        End Try


        Return True

    End Function

    Public Shared Function Parse(hr As H5Reader, d2FlowAreaName As String, dsetName As String, ByRef mapParams As Generic2DMapParameters) As Boolean

        ' Always looks under Base Output and Unsteady Time Series.
        Dim fullpath As String = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/2D Flow Areas/" & d2FlowAreaName & "/" & dsetName

        Return Parse(hr, fullpath, mapParams)

    End Function

    Public Shared Function ParseLocation(str As String) As Location
        ' Singular and plural forms are both accepted.
        If str.RoughlyEquals("cell") OrElse str.RoughlyEquals("cells") Then
            Return Location.Cell
        ElseIf str.RoughlyEquals("face") OrElse str.RoughlyEquals("faces") Then
            Return Location.Face
        ElseIf str.RoughlyEquals("subcell") OrElse str.RoughlyEquals("subcells") Then
            Return Location.SubCell
        ElseIf str.RoughlyEquals("subface") OrElse str.RoughlyEquals("subfaces") Then
            Return Location.SubFace
        Else
            Return Location.Unknown
        End If
    End Function

    Public Shared Function ParseCoverage(str As String) As Coverage
        If str.RoughlyEquals("average") Then
            Return Coverage.Average
        ElseIf str.RoughlyEquals("wet") Then
            Return Coverage.Wet
        ElseIf str.RoughlyEquals("dry") Then
            Return Coverage.Dry
        Else
            Return Coverage.Unknown
        End If
    End Function

    Public Shared Function ParseOrientation(str As String) As Orientation
        If str.RoughlyEquals("scalar") Then
            Return Orientation.Scalar
        ElseIf str.RoughlyEquals("normal") Then
            Return Orientation.Normal
        Else
            Return Orientation.Unknown
        End If
    End Function

End Class
End Namespace
