Imports H5Assist
Imports RasMapperLib.Mapping

Namespace Render
''' <summary>
''' A renderer whose purpose is to render flow data (1-D or 2-D). Use the static convenience methods
''' to compute the value of flow results at one or more arbitrary points.
''' </summary>
Public Class FlowRenderer
    Inherits Renderer


    Private _flowNames As Names
    Private _depthRenderer As DepthRenderer


    ''' <summary>
    ''' Static convenience method for computing flows at arbitrary points.
    ''' </summary>
    ''' <param name="res">The results to process.</param>
    ''' <param name="profile">
    ''' The profile index at which to compute flows. 
    ''' The value can be a positive integer (0 <= value < res.ProfileCount),
    ''' or one of two special values: PF_MAX = Integer.MaxValue,
    ''' PF_MIN = Integer.MinValue. Use PF_MAX to access the maximum-of-maximum
    ''' values (the highest value observed over the modeling time interval).
    ''' Use PF_MIN to access the minimum of maximum values. Note that
    ''' minimum of minimums is never a reported time series. 
    ''' </param>
    ''' <param name="mps">The geometry map points that identify the cells and faces
    ''' where values are to be read and computed.</param>
    ''' <param name="terrain">Perimeter terrain.</param>
    ''' <param name="outFlows">The output flows.</param>
    ''' <param name="cache">Preloaded cache.</param>
    Public Shared Sub Compute(res As RASResults, profile As Integer, mps As RASGeometryMapPoints, terrain As Single(), ByRef outFlows As Single(), Optional cache As CacheCollection = Nothing)
        ' Each call builds a new renderer, so the dataset names are looked up and checked against
        ' the file again; reuse one instance when computing many profiles.
        Dim fr As New FlowRenderer(res, cache)
        fr.Compute(profile, mps, terrain, outFlows)
    End Sub

    Public Sub New(res As RASResults, Optional cache As CacheCollection = Nothing)
        MyBase.New(res, cache, True, False)
        Dim secondaryNames As Names = Nothing
        Me.GetFlowDatasetNames(_flowNames, secondaryNames)

        ' Validate clears any name whose dataset is missing from the file, or every name if the
        ' file is missing, so Compute then leaves the output at -9999 instead of failing.
        _flowNames.Validate(Me._hdfFilename)

        ' Depths from this renderer decide which pixels get a flow; only pixels with a positive
        ' depth are written.
        _depthRenderer = New DepthRenderer(res, cache, 0.0)
    End Sub


    ''' <summary>
    ''' A static convenience method for reading 1-D results at a single cross section.
    ''' </summary>
    ''' <param name="res">The 1D results to read from.</param>
    ''' <param name="xsidx">The cross section index at which to read.</param>
    ''' <returns>An array of flows over time at the specified cross section.</returns>
    Public Shared Function Read1DTimeSeries(res As RASResults, xsidx As Integer) As Single()

        Dim fr As New FlowRenderer(res, Nothing)
        Return fr.Read1DTimeSeries(xsidx)

    End Function

    ''' <summary>
    ''' Instance method for reading a 1-D flow time-series.
    ''' </summary>
    ''' <param name="xsIdx">Cross section index.</param>
    ''' <returns>An array of flows over time at the specified cross section.</returns>
    Public Function Read1DTimeSeries(xsIdx As Integer) As Single()

        Dim ts As Single() = New Single(Me._result.ProfileCount - 1) {}

        Dim reader = _cache.GetColumnCache(Of Single)(_postProcessFilename)
        Dim ds As String = Nothing
        ' Profile 0 resolves to Profile1D. The row is not used because the whole column for the
        ' cross section is read, which gives one value per profile.
        _flowNames.Get1D(0, ds, 0)
        ' This reads from the post-processing file's column cache, while Compute reads rows from
        ' _hdfFilename.
        Return reader.EnsureGetColumn(ds, xsIdx)

    End Function

    ''' <summary>
    ''' Retrieve depth-averaged flow results at various points in the mesh.
    ''' </summary>
    ''' <param name="profile">
    ''' The desired results profile. Set to the constant, RasMapperLib.Resultspfmax or RasMapperLib.pfmin for maximum or 
    ''' minimum profiles, respectively. Use RasMapperLib.Resultspfmaxmax for result profile = 0 and output = Maximum
    ''' </param>
    ''' <param name="mps">A collection of geometry points at which results values should be computed.</param>
    ''' <param name="terrain">The terrain elevation at these points. The corresponding vector is computed outside this subroutine.</param>
    ''' <param name="outFlows">If the renderer is associated with 2-dimensional results, this is the corresponding h5 cell value.</param>
    ''' <remarks>
    ''' To create the mapped point vector, use the Mapper class method, <see cref="RasMapperLib.Mapping.Mapper.Compute"/>.
    ''' </remarks>
    Public Sub Compute(profile As Integer, mps As RASGeometryMapPoints, terrain As Single(), ByRef outFlows As Single())
        Dim flowDepths As Single() = Nothing
        ' Depths must exist before flows are mapped, since ComputeFlowInternal1D skips every pixel
        ' whose depth is not positive.
        _depthRenderer.Compute1D(profile, mps, terrain, flowDepths)


        Dim rowReader = Me._cache.GetRowCache(Of Single)(Me._hdfFilename)

        ' 1-D.
        RasMapperLib.Utility.Math.ArraySetAll(outFlows, -9999.0F, mps.InputCount)

        ' Max and min profiles resolve to their own datasets. A name cleared by Validate comes
        ' back as Nothing and the output stays all -9999.
        Dim ds As String = Nothing
        Dim row As Integer
        Me._flowNames.Get1D(profile, ds, row)
        If ds IsNot Nothing Then

            ' One row holds the flow at every cross section for this profile, indexed by
            ' cross-section ID.
            Dim pxFlow As Single() = rowReader.EnsureGetRow(ds, row)
            ComputeFlowInternal1D(pxFlow, mps, outFlows, flowDepths)
        End If ' 1-D flows
    End Sub

    ''' <summary>
    ''' Interpolates flow linearly between the two cross sections that bound each surface, writing
    ''' only to pixels that have positive depth.
    ''' </summary>
    Private Sub ComputeFlowInternal1D(perXSFlow As Single(), mps As RASGeometryMapPoints, outFlows As Single(), clipPixelDepths As Single())

        System.Threading.Tasks.Parallel.ForEach(mps.MappedXSISs, Sub(interpSurface)
                                              Dim xsID As Integer = interpSurface.ID
                                              ' Each interpolation surface lies between an
                                              ' upstream and a downstream cross section, and both
                                              ' of their flows are needed.
                                              Dim upstreamXS As Integer = _XSIS.GetUpstreamXSID(xsID)
                                              Dim downstreamXS As Integer = _XSIS.GetDownstreamXSID(xsID)
                                              Dim upstreamFlow As Single = perXSFlow(upstreamXS)
                                              Dim downstreamFlow As Single = perXSFlow(downstreamXS)

                                              Dim mapPoints = interpSurface.MapPoints
                                              RasMapperLib.Utility.Parallel.SmartFor(mapPoints.Count, Sub(start, finish)
                                                                                     For ptIdx = start To finish
                                                                                         Dim pixel As XSISMapPoint = mapPoints(ptIdx)

                                                                                         ' Written as Not (depth > 0) so that NaN depths are
                                                                                         ' skipped as well as zero and negative ones.
                                                                                         If Not (clipPixelDepths(pixel.Index) > 0.0!) Then Continue For

                                                                                         ' Z is the upstream weight. With Z = 0.25, upstream
                                                                                         ' 100 and downstream 200, the result is 25 + 150 =
                                                                                         ' 175.
                                                                                         outFlows(pixel.Index) = upstreamFlow * pixel.Z + downstreamFlow * (1 - pixel.Z)
                                                                                     Next
                                                                                 End Sub, 4000)
                                          End Sub)
    End Sub

End Class
End Namespace
