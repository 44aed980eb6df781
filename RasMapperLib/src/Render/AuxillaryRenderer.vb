' Maps an arbitrary time-series result variable, chosen by a dataset base name, onto map points
' from 1D cross sections, storage areas and 2D flow areas. The constructor resolves the water
' surface dataset names and the auxiliary dataset names for each domain, validates both against
' the results HDF file, and sets up a shared row cache and a depth renderer. ComputeVariable fills
' the output with -9999, computes depths, then lets the 1D, storage-area and 2D passes overwrite
' only wet points. For 2D, the shape of the first auxiliary dataset decides whether its values are
' treated as per-cell or per-face.
Namespace Render
Public Class AuxillaryRenderer
    Inherits RasMapperLib.Render.Renderer

    Private _wsNames As Names
    Private _auxNames As Names
    Private _rowCache As H5Assist.Caching.H5RowCache(Of Single)
    Private _dr As DepthRenderer

    ''' <summary>
    ''' Builds a renderer and computes one profile into values. The constructor validates dataset
    ''' names against the file on every call, so keeping an instance and calling ComputeVariable is
    ''' cheaper when computing many profiles.
    ''' </summary>
    Public Shared Sub Compute(
          ByVal res As RASResults,
          ByVal datasetBaseName As String, ByVal profile As Integer,
          ByVal mps As RASGeometryMapPoints, ByVal terrain As Single(),
          ByRef values As Single(),
          Optional ByVal cache As H5Assist.Caching.CacheCollection = Nothing)

        Dim r As New RasMapperLib.Render.AuxillaryRenderer(res, datasetBaseName, cache)
        r.ComputeVariable(profile, mps, terrain, values)
    End Sub

    Public Sub New(ByVal res As RASResults, ByVal datasetBaseName As String, Optional ByVal cache As H5Assist.Caching.CacheCollection = Nothing)
        MyBase.New(res, cache, True, False)

        _wsNames = GetWaterSurfaceDatasetNames()
        _wsNames.Validate(_hdfFilename)

        _auxNames = New Names()
        _auxNames.Profile1D = RasMapperLib.Names.ResultsDatasets.Unsteady.TimeSeriesOutput.CrossSections.ArbitraryVar(datasetBaseName)
        _auxNames.ProfileSA = RasMapperLib.Names.ResultsDatasets.Unsteady.TimeSeriesOutput.StorageAreas.ArbitraryVar(datasetBaseName)
        Dim tmp As New List(Of String)
        ' Builds one auxiliary dataset name per 2D flow area, in the order of _d2FlowAreaNames, so
        ' entry i of Profile2D lines up with mesh index i when ReadMappedMeshProfile reads it.
        For i As Integer = 0 To _d2FlowAreaNames.Count - 1
            tmp.Add(RasMapperLib.Names.ResultsDatasets.Unsteady.TimeSeriesOutput.FlowAreas.ArbitraryVar(_d2FlowAreaNames(i), datasetBaseName))
        Next
        _auxNames.Profile2D = tmp
        _auxNames.Validate(_hdfFilename)

        _rowCache = _cache.GetRowCache(Of Single)(_hdfFilename)
        ' Depths from this renderer serve as the wet/dry mask: every pass below writes a point
        ' only where its depth is above zero.
        _dr = New DepthRenderer(res, cache, 0.0)

    End Sub

    Public Sub ComputeVariable(ByVal profile As Integer, ByVal mps As RASGeometryMapPoints, ByVal terrain As Single(), ByRef values As Single())

        ' Max and min profiles are passed as Integer.MaxValue and Integer.MinValue; the auxiliary
        ' datasets read here are per-time-step rows, so those profiles are rejected instead of
        ' returning nodata.
        If (profile = Integer.MaxValue OrElse profile = Integer.MinValue) Then
            Throw New ArgumentException("[EXPERIMENTAL VARIABLE] RAS only supports auxillary variables for time-series data, not max/min profiles.")
        End If

        ' Every point starts as -9999, so points that no domain covers, or that are dry, stay
        ' nodata in the output of length mps.InputCount.
        RasMapperLib.Utility.Math.ArraySetAll(values, -9999.0!, mps.InputCount)
        Dim depths As Single() = Nothing
        _dr.Compute(profile, mps, terrain, depths, False)

        ' Each domain pass runs only when its dataset name resolved to a non-empty string and the
        ' map points actually reach that domain.
        If Not String.IsNullOrEmpty(_auxNames.Profile1D) AndAlso mps.MappedXSISs.Count > 0 Then
            ComputeVariableInternal1D(_auxNames.Profile1D, profile, mps, _rowCache, depths, values)
        End If

        If Not String.IsNullOrEmpty(_auxNames.ProfileSA) AndAlso mps.MappedSAs.Count > 0 Then
            ComputeVariableInternalSA(_auxNames.ProfileSA, profile, mps, _rowCache, depths, values)
        End If

        ' 2D needs both the auxiliary and the water surface names plus mapped cells; otherwise the
        ' output keeps only the 1D and storage-area results.
        If _auxNames.Profile2D.IsNullOrEmpty() OrElse _wsNames.Profile2D.IsNullOrEmpty() OrElse Not mps.HasMapped2DCells Then Return
        Dim flowPerpValuesCells As Boolean = False
        Dim flowPerpValuesFaces As Boolean = False
        Using reader As New H5Assist.H5Reader(_hdfFilename)
            ' The layout is classified only by the second dimension of the first flow area's
            ' dataset compared with mesh 0. Example: dims (120, 5000) with mesh 0 having 5000
            ' cells selects the per-cell path; if neither count matches, no 2D values are written.
            Dim flowdims As Long() = reader.GetDatasetDimensions(_auxNames.Profile2D(0))
            Dim mesh As MeshFV2D = _d2FlowArea.Meshes()(0)
            If flowdims(1) = mesh.CellCount Then flowPerpValuesCells = True
            If flowdims(1) = mesh.FaceCount Then flowPerpValuesFaces = True
        End Using

        Dim cellVals As Single()()
        Dim flowFaceVals As Single()()
        ' Both reads are jagged by mesh index and use the same profile row, so water surface and
        ' auxiliary values for a mesh refer to the same time step.
        cellVals = ReadMappedMeshProfile(_wsNames.Profile2D, profile, _rowCache, mps)
        flowFaceVals = ReadMappedMeshProfile(_auxNames.Profile2D, profile, _rowCache, mps)

        ' The per-cell check comes first, so if a mesh's cell and face counts were equal the
        ' per-cell path would win and return.
        If flowPerpValuesCells Then
            ComputeFromCellValues(mps, flowFaceVals, cellVals, values, depths)
            Return
        End If

        If flowPerpValuesFaces Then
            ' Scratch buffers are sized to the output so the face-based routine can hold per-point
            ' intermediate values.
            Dim cflScratch As Single() = New Single(values.Count - 1) {}
            Dim flowValsScratch As Single() = New Single(values.Count - 1) {}

            ComputeFromFacePerpendicular2DValues(flowFaceVals, cellVals, mps, depths, cflScratch, flowValsScratch, values)
            Return
        End If

    End Sub

    ''' <summary>
    ''' Reads one row of cross-section values and, for each mapped interpolation surface, blends its
    ''' upstream and downstream values by the point's Z weight. Example: upstream 2.0, downstream
    ''' 1.0, Z 0.25 gives 2.0*0.25 + 1.0*0.75 = 1.25; Z of 1 gives the upstream value.
    ''' </summary>
    Private Sub ComputeVariableInternal1D(ByVal crossSectionDataset As String, ByVal readRow As Integer, ByVal mps As RASGeometryMapPoints, ByVal cache As H5Assist.Caching.H5RowCache(Of Single), ByVal depths As Single(), ByVal values As Single())
        Dim xsValues As Single() = cache.EnsureGetRow(crossSectionDataset, readRow)
        For Each mappedXsIs As RasMapperLib.Mapping.MappedXSIS In mps.MappedXSISs
            Dim interpid As Integer = mappedXsIs.ID
            Dim usXSID As Integer = _XSIS.GetUpstreamXSID(interpid)
            Dim dsXSID As Integer = _XSIS.GetDownstreamXSID(interpid)
            Dim usValue As Single = xsValues(usXSID)
            Dim dsValue As Single = xsValues(dsXSID)
            For Each mp As RasMapperLib.Mapping.XSISMapPoint In mappedXsIs.MapPoints
                If depths(mp.Index) > 0 Then
                    values(mp.Index) = usValue * mp.Z + dsValue * (1.0F - mp.Z)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Storage areas carry one value each: the row is indexed by storage area ID and that single
    ''' value is copied to every wet point mapped to the area.
    ''' </summary>
    Private Sub ComputeVariableInternalSA(ByVal storageAreaDataset As String, ByVal readRow As Integer, ByVal mps As RASGeometryMapPoints, ByVal cache As H5Assist.Caching.H5RowCache(Of Single), ByVal depths As Single(), ByVal values As Single())
        Dim saValues As Single() = cache.EnsureGetRow(storageAreaDataset, readRow)


        For Each mappedSA As RasMapperLib.Mapping.SAMap In mps.MappedSAs
            Dim sa As Integer = mappedSA.ID
            Dim value As Single = saValues(sa)

            For Each i As Integer In mappedSA.MapPoints
                If depths(i) > 0 Then
                    values(i) = value
                End If
            Next
        Next

    End Sub

End Class
End Namespace
