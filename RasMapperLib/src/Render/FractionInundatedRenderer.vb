Imports H5Assist
Imports RasMapperLib.Mapping
Imports RasMapperLib.Mesh

Namespace Render
''' <summary>
''' A renderer to compute, for each map point the fraction of time where the depth of water at the point exceds some threshold.
''' </summary>
Public Class FractionInundatedRenderer
    Inherits Renderer
    Private _wsNames As Names
    ''' <summary>
    ''' Workers take whole time series per cross section or mesh cell from this column cache.
    ''' </summary>
    Private _colCache As H5ColumnCache(Of Single)

    ''' <summary>
    ''' A static method used by programmers to compute percent of available time, a given point is inundated by a certain depth threshold.
    ''' </summary>
    ''' <param name="res">The associated results object.</param>
    ''' <param name="mps">The geometry map points structure defines the points (pixels) in the imagery 
    ''' from which results will be computed.</param>
    ''' <param name="terrain">The terrain elevation for each pixel (value is -9999 if the terrain value is unknown or missing).</param>
    ''' <param name="startSimTime">Simulation time of the first profile in the results dataset. This value is optionally used
    ''' to truncate the period of time where results are considered over which to compute the percent inundated.</param>
    ''' <param name="depthThreshold">The threshold above terrain at which a pixel is considered inundated.
    ''' Values below the global minimum threshold are ignored, and the global minimum threshold is used instead for computations.</param>
    ''' <param name="fracInundated">The output vector that holds the percent inundated for each point given in mps.
    ''' The vector is resized to mps.InputCount.
    ''' The returned values are within the range [0, 100]. A value of -9999 indicates there is no result at the given coordinate.</param>
    ''' <param name="cache">Preloaded cache results.</param>
    Public Shared Sub Compute(res As RASResults, mps As RASGeometryMapPoints, terrain As Single(), startSimTime As Double, depthThreshold As Single, ByRef fracInundated As Single(), Optional cache As CacheCollection = Nothing)
        Dim fic As New FractionInundatedRenderer(res, cache)
        fic.Compute(mps, terrain, startSimTime, depthThreshold, fracInundated)
    End Sub

    Public Sub New(res As RASResults, Optional cache As CacheCollection = Nothing)
        ' Names are validated against _postProcessFilename, and every read in this class uses that
        ' file.
        MyBase.New(res, cache, False, True)
        _wsNames = Me.GetWaterSurfaceDatasetNames()
        _wsNames.Validate(_postProcessFilename)

        _colCache = New H5ColumnCache(Of Single)(_postProcessFilename)
    End Sub

    ''' <summary>
    ''' Main method to compute, for each pixel in the given region, the percent of available time (from simulation time startSimTime on) when the water depth was above terrain + depthThreshold.
    ''' </summary>
    ''' <param name="mps">The geometry map points structure defines the points (pixels) in the imagery 
    ''' from which results will be computed.</param>
    ''' <param name="terrain">The terrain elevation for each pixel (value is -9999 if the terrain value is unknown or missing).</param>
    ''' <param name="startSimTime">Simulation time of the first profile in the results dataset. This value is optionally used
    ''' to truncate the period of time where results are considered over which to compute the percent inundated.</param>
    ''' <param name="depthThreshold">The threshold above terrain at which a pixel is considered inundated.
    ''' Values below the global minimum threshold are ignored, and the global minimum threshold is used instead for computations.</param>
    ''' <param name="fracInundated">The output vector that holds the percent inundated for each point given in mps.
    ''' The vector is resized to mps.InputCount.</param>
    Public Sub Compute(mps As RASGeometryMapPoints, terrain As Single(), startSimTime As Double, depthThreshold As Single, ByRef fracInundated As Single())

        ' Resize the output array and initialize every slot to NODATA.
        RasMapperLib.Utility.Math.ArraySetAll(fracInundated, -9999.0F, mps.InputCount)

        ' Set a minimum flow depth.
        Dim minWSThreshold = MinWSPlotTolerance
        ' A NaN threshold, or one below MinWSPlotTolerance, falls back to that minimum, so the
        ' threshold is never smaller than it.
        If Not Single.IsNaN(depthThreshold) AndAlso depthThreshold > minWSThreshold Then
            minWSThreshold = depthThreshold
        End If

        Dim ds1DName As String = Nothing
        Dim ds2DName As String = Nothing
        Dim ds2DList As List(Of String) = Nothing
        Dim pfStartIdx As Integer

        ' Index 0 always resolves to the per-profile datasets, so the Max and Min names are never
        ' used here.
        _wsNames.Get1D(0, ds1DName, 0)
        _wsNames.GetSA(0, ds2DName, 0)
        _wsNames.Get2D(0, ds2DList, 0)
        ' ProfileSimulationTimes must be sorted ascending. A miss returns the complement of the
        ' insertion point, and Not turns it into the first profile at or after startSimTime. For
        ' example, times {0, 1, 2} with start 1.5 give -3, which becomes 2.
        pfStartIdx = Array.BinarySearch(_result.ProfileSimulationTimes, startSimTime)
        If pfStartIdx < 0 Then pfStartIdx = Not pfStartIdx
        ' A start time after the last profile leaves nothing to count, so every output stays
        ' -9999.
        If pfStartIdx = _result.ProfileSimulationTimes.Count Then Return ' no data

        If ds1DName IsNot Nothing AndAlso mps.MappedXSISs.Count > 0 Then
            ComputeFractionInundated1D(ds1DName, mps, terrain, pfStartIdx, minWSThreshold, _colCache, fracInundated)
        End If

        If ds2DName IsNot Nothing AndAlso mps.MappedSAs.Count > 0 Then
            Dim pxWS As Single(,) = Nothing
            ' The whole storage-area dataset is read at once, with one row per profile and one
            ' column per storage area.
            Using h5reader = New H5Reader(_postProcessFilename)
                h5reader.ReadDataset(ds2DName, pxWS)
            End Using
            ComputeFractionInundatedSA(mps, pxWS, terrain, pfStartIdx, minWSThreshold, fracInundated)
        End If

        If ds2DList IsNot Nothing AndAlso ds2DList.Count > 0 AndAlso mps.AllMappedMeshIndexes.Count > 0 Then
            ComputeFractionInundated2D(ds2DList, mps, terrain, pfStartIdx, minWSThreshold, _colCache, fracInundated)
        End If
    End Sub

    ''' <summary>
    ''' Worker method for 1-D map points. For each map point, set the value of the output vector to the percentage of available time
    ''' this location was inundated by a depth above the given threshold.
    ''' </summary>
    ''' <param name="crossSectionDataset">Name of the HDF group cross section water surface elevation dataset.</param>
    ''' <param name="mps">The geometry map points that identify the cells and faces
    ''' where values are to be read and computed.</param>
    ''' <param name="terrain">The terrain elevation for each pixel (value is -9999 if the terrain value is unknown or missing).</param>
    ''' <param name="arrivalStartIndex">The profile index to begin lookback (assuming zero based indexing).</param>
    ''' <param name="depthThreshold">The threshold above terrain at which a pixel is considered inundated.</param>
    ''' <param name="cache">The cache the class will use to store results rows in memory in order to save disk reads.</param>
    ''' <param name="fracInundated">The output vector that holds the percent inundated for each point given in mps.</param>
    Private Sub ComputeFractionInundated1D(crossSectionDataset As String, mps As RASGeometryMapPoints, terrain As Single(), arrivalStartIndex As Integer, depthThreshold As Single, ByVal cache As H5ColumnCache(Of Single), ByVal fracInundated As Single())

        ' The dataset is registered on first use. GetIndex gives the handle that Item expects.
        If Not cache.Datasets.Contains(crossSectionDataset) Then cache.AddDataset(crossSectionDataset, False)
        Dim idx As Integer = cache.GetIndex(crossSectionDataset)
        For Each interpSurface In mps.MappedXSISs

            Dim upstreamCH As Single()
            Dim downstreamCH As Single()

            Dim xsID As Integer = interpSurface.ID
            Dim upstreamXS As Integer = _XSIS.GetUpstreamXSID(xsID)
            Dim downstreamXS As Integer = _XSIS.GetDownstreamXSID(xsID)
            Dim uPropsL As LeveeProperties = _XS.GetLeveeProperties(upstreamXS)
            Dim dPropsL As LeveeProperties = _XS.GetLeveeProperties(downstreamXS)

            upstreamCH = cache.Item(idx, upstreamXS)
            downstreamCH = cache.Item(idx, downstreamXS)
            ' The profile count comes from the upstream series, so the downstream series must be
            ' at least as long.
            Dim maxIdx As Integer = upstreamCH.Count

            ' monitor the number of times in the time series the flow depth is positive
            Dim pixelDepthFunc = Function(pixel As XSISMapPoint, time As Integer) As Boolean
                                     Dim ustreamWSE As Single = upstreamCH(time)
                                     Dim downstreamWSE As Single = downstreamCH(time)

                                     'identify whether or not cross section ends are embanked by levees
                                     Dim upstreamLeftInundated As Boolean = False
                                     Dim upstreamRightInundated As Boolean = False
                                     ' A levee limits the wet area only if it exists at both
                                     ' bounding cross sections and its elevation is above the
                                     ' water surface at both. Otherwise water spreads past it.
                                     If uPropsL.LeftExists AndAlso dPropsL.LeftExists AndAlso uPropsL.LeftElevation > ustreamWSE AndAlso dPropsL.LeftElevation > downstreamWSE Then
                                         upstreamLeftInundated = True
                                     End If
                                     If uPropsL.RightExists AndAlso dPropsL.RightExists AndAlso uPropsL.RightElevation > ustreamWSE AndAlso dPropsL.RightElevation > downstreamWSE Then
                                         upstreamRightInundated = True
                                     End If

                                     Dim alpha2 As Single = 1.0! - pixel.Z
                                     Dim currentWSE As Single = ustreamWSE * pixel.Z + downstreamWSE * alpha2

                                     If upstreamLeftInundated Then
                                         ' The levee station is interpolated with the same Z
                                         ' weights as the water surface. Pixels left of the
                                         ' interpolated left levee station count as dry.
                                         Dim leftM As Double = uPropsL.LeftM * pixel.Z + dPropsL.LeftM * alpha2
                                         If pixel.M < leftM Then
                                             Return False
                                         End If
                                     End If
                                     If upstreamRightInundated Then
                                         Dim rightM As Double = uPropsL.RightM * pixel.Z + dPropsL.RightM * alpha2
                                         ' Likewise, pixels right of the interpolated right levee
                                         ' station count as dry.
                                         If pixel.M > rightM Then
                                             Return False
                                         End If
                                     End If

                                     ' The comparison is strict, so water exactly at terrain plus
                                     ' threshold does not count.
                                     If currentWSE > terrain(pixel.Index) + depthThreshold Then
                                         Return True
                                     End If
                                     Return False
                                 End Function

            System.Threading.Tasks.Parallel.ForEach(interpSurface.MapPoints,
                Sub(pixel)
                    ' Pixels with unknown terrain are skipped and keep -9999.
                    If terrain(pixel.Index) = -9999.0! Then Return
                    Dim progressiveSum As Integer = 0
                    For time = arrivalStartIndex To maxIdx - 1
                        If pixelDepthFunc(pixel, time) Then
                            progressiveSum += 1
                        End If
                    Next
                    ' Pixels that were never inundated keep -9999 rather than 0.
                    If progressiveSum = 0 Then Return ' 0 means it was never inundated
                    ' VB "/" divides in floating point, so there is no integer truncation. For
                    ' example, 3 wet profiles out of 12 counted gives 25.
                    fracInundated(pixel.Index) = CSng(100 * progressiveSum / (maxIdx - arrivalStartIndex))
                End Sub)

        Next
    End Sub

    ''' <summary>
    ''' Worker method for storage area map points. For each map point, set the value of the output vector to the 
    ''' percentage of available time this location was inundated by a depth above the given threshold.
    ''' </summary>
    ''' <param name="mps">The geometry map points that identify the cells and faces
    ''' where values are to be read and computed.</param>
    ''' <param name="storageAreaWaterSurfaces">An array of water surface values of size (ProfileSimulationTimes.Count, numberOfStorageAreas).</param>
    ''' <param name="terrain">The terrain elevation for each pixel (value is -9999 if the terrain value is unknown or missing).</param>
    ''' <param name="arrivalStartIndex">Zero-based index of the first profile (time step) in the results dataset to check for inundation.</param>
    ''' <param name="depthThreshold">The threshold above terrain at which a pixel is considered inundated.</param>
    ''' <param name="fracInundated">The output vector that holds the percent inundated for each point given in mps.</param>
    Private Sub ComputeFractionInundatedSA(mps As RASGeometryMapPoints, storageAreaWaterSurfaces As Single(,), terrain As Single(), arrivalStartIndex As Integer, depthThreshold As Single, ByVal fracInundated As Single())

        ' The profile count comes from the dataset's first dimension, not from
        ' ProfileSimulationTimes.
        Dim profileCount As Integer = storageAreaWaterSurfaces.GetLength(0)
        Dim storageAreas As RASStorageArea = _geometry.StorageArea
        For Each sa In mps.MappedSAs

            ' A storage area has one flat water surface. The pixel counts only when that surface
            ' is above both the area's minimum elevation plus threshold and the pixel's terrain
            ' plus threshold.
            Dim minZ = storageAreas.MinElevation(sa.ID) + depthThreshold
            For Each pidx In sa.MapPoints
                If terrain(pidx) = -9999.0! Then Continue For
                Dim progressiveSum As Integer = 0
                For time = arrivalStartIndex To profileCount - 1
                    Dim wse = storageAreaWaterSurfaces(time, sa.ID)
                    If wse > minZ AndAlso wse - terrain(pidx) - depthThreshold > 0 Then
                        progressiveSum += 1
                    End If
                Next
                If progressiveSum = 0 Then Continue For ' 0 means it never got inundated
                ' Same percentage rule as in 1-D. The denominator counts profiles from the start
                ' index to the end.
                fracInundated(pidx) = CSng(100 * progressiveSum / (profileCount - arrivalStartIndex))
            Next

        Next

    End Sub

    ''' <summary>
    ''' Worker method for 2-D map points. For each map point, set the value of the output vector to the 
    ''' percentage of available time this location was inundated by a depth above the given threshold.
    ''' </summary>
    ''' <param name="twoD_Datasets">The list of raw HDF path datasets, one per mesh index.</param>
    ''' <param name="mps">The geometry map points that identify the cells and faces
    ''' where values are to be read and computed.</param>
    ''' <param name="terrain">The terrain elevation for each pixel (value is -9999 if the terrain value is unknown or missing).</param>
    ''' <param name="arrivalStartIndex">Zero-based index of the first profile (time step) in the results dataset to check for inundation.</param>
    ''' <param name="depthThreshold">The threshold above terrain at which a pixel is considered inundated.</param>
    ''' <param name="fracInundated">The output vector that holds the percent inundated for each point given in mps.</param>
    Private Sub ComputeFractionInundated2D(twoD_Datasets As List(Of String), mps As RASGeometryMapPoints, terrain As Single(), arrivalStartIndex As Integer, depthThreshold As Single, ByVal cache As H5ColumnCache(Of Single), ByVal fracInundated As Single())

        For Each meshIdx In mps.AllMappedMeshIndexes
            Dim mesh = CType(_geometry.D2FlowArea.Feature(meshIdx), MeshFV2D)
            ' Datasets are indexed by mesh index, so the list needs one entry per mesh, in mesh
            ' order.
            Dim ds As String = twoD_Datasets(meshIdx)
            If Not cache.Datasets.Contains(ds) Then cache.AddDataset(ds, False)
            Dim idx As Integer = cache.GetIndex(ds)

            For Each cellMap In mps.AllMappedCells(meshIdx)
                Dim cellTS As Single() = cache.Item(idx, cellMap.Index)
                Dim maxIdx As Integer = cellTS.Count

                Dim minElevation As Single = mesh.Cell(cellMap.Index).MinimumElevation

                ' monitor the number of times in the time series the flow depth is positive
                Dim pixelDepthFunc = Function(pixelIdx As Integer, time As Integer) As Boolean
                                         Dim topWS As Single = cellTS(time)
                                         ' Same double test as for storage areas, using the cell's
                                         ' minimum elevation in place of the area's.
                                         If topWS > minElevation + depthThreshold AndAlso topWS - terrain(pixelIdx) > depthThreshold Then
                                             Return True
                                         End If
                                         Return False
                                     End Function

                For Each pidx In cellMap.MapPoints
                    If terrain(pidx) = -9999.0! Then Continue For
                    Dim progressiveSum As Integer = 0
                    For time = arrivalStartIndex To maxIdx - 1
                        If pixelDepthFunc(pidx, time) Then progressiveSum += 1
                    Next
                    If progressiveSum = 0 Then Continue For ' 0 means it was never inundated
                    ' Percentage over the counted profiles. Cells with no wet profile keep -9999.
                    fracInundated(pidx) = CSng(100 * progressiveSum / (maxIdx - arrivalStartIndex))
                Next

            Next

        Next
    End Sub

End Class
End Namespace
