
' Loads per-cross-section flow-distribution tables from a results HDF file and interpolates
' flow-normalized velocity, shear and hydraulic depth at a given water-surface elevation and
' station. For each cross section, the constructor reads a list of elevation levels and a list of
' station boundaries shifted by the geometry's stationing offset. It also reads
' elevation-by-subsection grids of velocity and shear factors. Callers first turn a water surface
' into a WSInterpData with ComputeWSInterpData, then pass it with a station to Velocity, Shear or
' the depth-times-velocity functions. These use GetHorizontalIndex to blend neighbouring
' subsections and scale the factor by flow or flow squared.
Namespace Render

  Public Class FlowDistributionData
    ''' <summary>
    ''' Dataset paths inside the results file; the constructor requires all five of them to exist.
    ''' </summary>
    Public Const sHDFGroupName As String = "Geometry/Cross Sections/Flow Distribution"
    Public Const sInfoDataset As String = sHDFGroupName & "/Info"
    Public Const sStationsDataset As String = sHDFGroupName & "/Stations"
    Public Const sWaterSurfaceDataset As String = sHDFGroupName & "/Water Surface"
    Public Const sVelocityFactorDataset As String = sHDFGroupName & "/Flow Normalized Velocity Factor"
    Public Const sShearFactorDataset As String = sHDFGroupName & "/Flow Normalized Shear Factor"

    ''' <summary>
    ''' Vertical interpolation weights for one water surface: two elevation-level indices of a cross
    ''' section and weights that sum to 1 in every case ComputeWSInterpData produces.
    ''' </summary>
    Public Structure WSInterpData
      Public IndexAbove As Integer
      Public FractionAbove As Single
      Public IndexBelow As Integer
      Public FractionBelow As Single
    End Structure

    ''' <summary>
    ''' One row of elevation levels per cross section; each row must be ascending, because
    ''' ComputeWSInterpData binary-searches it.
    ''' </summary>
    Dim _elevations()() As Single
    ''' <summary>
    ''' Returns the stored jagged array itself, so changes made through it alter this instance's
    ''' data.
    ''' </summary>
    Public ReadOnly Property Elevations() As Single()()
      Get
        Return _elevations
      End Get
    End Property
    ''' <summary>
    ''' One row of station boundaries per cross section, already shifted by the stationing offset;
    ''' subsection n lies between stations(n) and stations(n + 1).
    ''' </summary>
    Dim _stations()() As Single
    Public ReadOnly Property Stations() As Single()()
      Get
        Return _stations
      End Get
    End Property
    ''' <summary>
    ''' Per cross section, a grid indexed (elevation level, subsection) of factors that become a
    ''' velocity when multiplied by flow.
    ''' </summary>
    Private _divideAreaVelocity()(,) As Single
    ''' <summary>
    ''' Same layout as the velocity grid; these factors are multiplied by flow squared to give
    ''' shear.
    ''' </summary>
    Private _divideAreaShear()(,) As Single
    Private _hydraulicProperties()(,) As ProfileHydraulicPropertiesTable.HydraulicProperties

    Public FlowDatasetsLoaded As Boolean = False

    Public Sub Test()

      Dim xsID As Integer = 54

      Dim stations() As Single = _stations(xsID)

      Dim horizIndex As Integer
      Dim horizIndexR As Integer
      Dim fractionR As Single

      Dim s0 As Single = stations(0)
      Dim s1 As Single = stations.Last()

      For start As Single = s0 To s1 Step 0.1
        GetHorizontalIndex(xsID, start, horizIndex, horizIndexR, fractionR)

      Next

    End Sub

    Public Sub New(ByVal results As RASResults)

      Dim geom As RASGeometry = results.Geometry

      Using hdf As New H5Assist.H5Reader(results.SourceFilename)
        ' If any of the five datasets is absent, nothing is allocated and construction fails with
        ' an exception, so a built instance has elevations, stations and factor grids for every
        ' cross section.
        If Not (hdf.ExistsAsDataset(sInfoDataset) AndAlso
          hdf.ExistsAsDataset(sStationsDataset) AndAlso
          hdf.ExistsAsDataset(sShearFactorDataset) AndAlso
          hdf.ExistsAsDataset(sWaterSurfaceDataset) AndAlso
          hdf.ExistsAsDataset(sVelocityFactorDataset)) Then
          Throw New System.Exception("Some results datasets are missing. The current results file may be from a previous version of RAS. You will need to rerun the model to visualize some output for this dataset.")
        End If

        ' The readers take no row index, so each advances sequentially; every dataset must
        ' therefore list its rows in the same cross-section order as the Info dataset.
        Dim hdfInfo As New HDFBufferedReader(Of Integer)(hdf, sInfoDataset)
        Dim hdfStations As New HDFBufferedReader(Of Single)(hdf, sStationsDataset)
        Dim hdfWS As New HDFBufferedReader(Of Single)(hdf, sWaterSurfaceDataset)
        Dim hdfVF As New HDFBufferedReader(Of Single)(hdf, sVelocityFactorDataset)
        Dim hdfSF As New HDFBufferedReader(Of Single)(hdf, sShearFactorDataset)

        ReDim _elevations(hdfInfo.Rows - 1)
        ReDim _stations(hdfInfo.Rows - 1)
        ReDim _divideAreaVelocity(hdfInfo.Rows - 1)
        ReDim _divideAreaShear(hdfInfo.Rows - 1)
        ReDim _hydraulicProperties(hdfInfo.Rows - 1)
        For xs As Integer = 0 To hdfInfo.Rows - 1

          Dim profileIndex As Integer
          Dim elevIndex As Integer
          Dim stationIndex As Integer
          ' Each Info row gives the elevation-level count (elevIndex) and the subsection count
          ' (stationIndex) for this cross section.
          hdfInfo.ReadRow(profileIndex, elevIndex, stationIndex)

          ' One water-surface value is read per elevation level, consuming elevIndex rows of that
          ' dataset for this cross section.
          ReDim _elevations(xs)(elevIndex - 1)
          For n As Integer = 0 To elevIndex - 1
            hdfWS.ReadRow(_elevations(xs)(n))
          Next

          Dim numStations As Integer = stationIndex
          ' VB's upper bound makes this numStations + 1 boundaries, one more than the subsection
          ' columns in the factor grids. For example, stationIndex = 3 gives 4 stations and
          ' columns 0 to 2.
          Dim stations(numStations) As Single
          hdfStations.ReadRow(stations)
          _stations(xs) = stations

          ' Apply stationing offset
          Dim offset As Single = geom.XS.GetStationingOffset(xs)
          ' stations is the same array just stored in _stations(xs), so shifting it in place
          ' shifts the stored stations; a zero or NaN offset leaves them as read.
          If offset <> 0 AndAlso Not Single.IsNaN(offset) Then
            For i As Integer = 0 To stations.Length - 1
              stations(i) += offset
            Next
          End If

          ' Setup the arrays
          Dim divideAreaVelocity(elevIndex - 1, numStations - 1) As Single
          ' Row buffer of one subsection per element, reused for both the velocity and the shear
          ' grids.
          Dim dav(numStations - 1) As Single
          ' Populate the divide area arrays
          For cs As Integer = 0 To elevIndex - 1
            hdfVF.ReadRow(dav)
            ' A two-dimensional Single array is laid out row by row, 4 bytes per value, so this
            ' byte offset lands at the start of row cs. For example, with 3 subsections, cs = 2
            ' starts at byte 24, element (2, 0).
            System.Buffer.BlockCopy(dav, 0, divideAreaVelocity, dav.Count * cs * 4, dav.Count * 4)
          Next
          _divideAreaVelocity(xs) = divideAreaVelocity

          Dim divideAreaShear(elevIndex - 1, numStations - 1) As Single
          ' Populate the divide area arrays
          For cs As Integer = 0 To elevIndex - 1
            hdfSF.ReadRow(dav)
            System.Buffer.BlockCopy(dav, 0, divideAreaShear, dav.Count * cs * 4, dav.Count * 4)
          Next
          _divideAreaShear(xs) = divideAreaShear

          geom.XS.GetProfile(xs)

          _hydraulicProperties(xs) = Nothing
        Next

        ' The buffered readers are released inside the Using block, before the H5Reader they read
        ' from is closed.
        hdfInfo.Dispose()
        hdfStations.Dispose()
        hdfWS.Dispose()
        hdfVF.Dispose()
        hdfSF.Dispose()

      End Using

    End Sub

    ''' <summary>
    ''' Above the lowest level, Array.BinarySearch finds the two levels around ws, and ws is then
    ''' weighted linearly between them. For example, with elevs {100, 102, 106} and ws = 103, the
    ''' search returns the complement of 2. That gives fInterp = (103 - 102) / (106 - 102) = 0.25,
    ''' so level 2 gets 0.25 and level 1 gets 0.75. An empty row fails at elevs(0).
    ''' </summary>
    Public Function ComputeWSInterpData(xsID As Integer, ws As Single) As WSInterpData
      Dim ans As New WSInterpData

      Dim elevs() As Single = _elevations(xsID)


      ' Surfaces at or below the lowest level, or at or above the highest, are clamped to that
      ' level with full weight.
      If ws <= elevs(0) Then
        ans.IndexAbove = 0
        ans.FractionAbove = 0
        ans.IndexBelow = 0
        ans.FractionBelow = 1
      ElseIf ws >= elevs.Last Then
        ans.IndexAbove = elevs.Count - 1
        ans.FractionAbove = 1
        ans.IndexBelow = elevs.Count - 1
        ans.FractionBelow = 0
      Else
        Dim ind As Integer = Array.BinarySearch(elevs, ws)
        ' An exact hit puts full weight on level ind; ind cannot be 0 here because ws equal to
        ' elevs(0) was handled above.
        If ind > 0 Then
          ans.IndexAbove = ind
          ans.FractionAbove = 1
          ans.IndexBelow = ind - 1
          ans.FractionBelow = 0
        Else
          ' The complement of a negative result is the index of the first level above ws, which is
          ' at least 1 because ws exceeds elevs(0).
          ind = Not (ind)
          Dim fInterp As Single = (ws - elevs(ind - 1)) / (elevs(ind) - elevs(ind - 1))
          ans.IndexAbove = ind
          ans.FractionAbove = fInterp
          ans.IndexBelow = ind - 1
          ans.FractionBelow = 1.0F - fInterp
        End If
      End If

      Return ans

    End Function

    ''' <summary>
    ''' Blends the velocity factor vertically and across neighbouring subsections at this station,
    ''' then scales it by flow.
    ''' </summary>
    Public Function Velocity(xsID As Integer, wsinterpdata As WSInterpData, station As Single, flow As Single) As Single
      Return VelocityAndShearDividedArea1D(_divideAreaVelocity(xsID), xsID, wsinterpdata, station) * flow
    End Function

    ''' <summary>
    ''' Same blending as Velocity, but on the shear grid and scaled by flow squared.
    ''' </summary>
    Public Function Shear(xsID As Integer, wsinterpdata As WSInterpData, station As Single, flowSquared As Single) As Single
      Return VelocityAndShearDividedArea1D(_divideAreaShear(xsID), xsID, wsinterpdata, station) * flowSquared
    End Function

    ''' <summary>
    ''' Velocity is the blended factor times flow, multiplied by hydraulic depth blended with the
    ''' same vertical and horizontal weights.
    ''' </summary>
    Public Function DepthTimesVelocity(xsID As Integer, wsinterpdata As WSInterpData, station As Single, flow As Single) As Single
      Dim hydraulicDepth As Single
      Dim dv As Single
      VelocityAndHydrDepth(_divideAreaVelocity(xsID), _hydraulicProperties(xsID), xsID, wsinterpdata, station, dv, hydraulicDepth)
      dv *= flow
      Return hydraulicDepth * dv
    End Function

    ''' <summary>
    ''' Returns hydraulic depth times velocity squared, where velocity is the blended factor times
    ''' flow.
    ''' </summary>
    Public Function DepthTimesVelocitySquared(xsID As Integer, wsinterpdata As WSInterpData, station As Single, flow As Single) As Single
      Dim hydraulicDepth As Single
      Dim dv As Single
      VelocityAndHydrDepth(_divideAreaVelocity(xsID), _hydraulicProperties(xsID), xsID, wsinterpdata, station, dv, hydraulicDepth)
      dv *= flow
      Return hydraulicDepth * dv * dv
    End Function

    ''' <summary>
    ''' Gives one shear value per subsection (stations.Count - 1 values), blended only between the
    ''' two elevation levels and not across neighbouring subsections.
    ''' </summary>
    Public Function ComputeShearAlongSubsections(xsID As Integer, wsinterpdata As WSInterpData, flowSquared As Single) As Single()
      Dim stations() As Single = _stations(xsID)

      Dim shear(stations.Count - 2) As Single

      For n As Integer = 0 To stations.Count - 2

        Dim velDivQ As Single = _divideAreaShear(xsID)(wsinterpdata.IndexAbove, n) * wsinterpdata.FractionAbove + _divideAreaShear(xsID)(wsinterpdata.IndexBelow, n) * wsinterpdata.FractionBelow

        shear(n) = velDivQ * flowSquared

      Next

      Return shear

    End Function

    ''' <summary>
    ''' Gives one depth-times-velocity value per subsection, with factor and hydraulic depth both
    ''' blended vertically by the same weights.
    ''' </summary>
    Public Function ComputeDVAlongSubsections(xsID As Integer, wsinterpdata As WSInterpData, flow As Single) As Single()
      Dim stations() As Single = _stations(xsID)
      Dim hydrProperties As ProfileHydraulicPropertiesTable.HydraulicProperties(,) = _hydraulicProperties(xsID)

      Dim dv(stations.Count - 2) As Single

      For n As Integer = 0 To stations.Count - 2

        Dim velDivQ As Single = _divideAreaVelocity(xsID)(wsinterpdata.IndexAbove, n) * wsinterpdata.FractionAbove + _divideAreaVelocity(xsID)(wsinterpdata.IndexBelow, n) * wsinterpdata.FractionBelow

        Dim hydraulicDepth As Single = hydrProperties(wsinterpdata.IndexAbove, n).HydraulicDepth * wsinterpdata.FractionAbove + hydrProperties(wsinterpdata.IndexBelow, n).HydraulicDepth * wsinterpdata.FractionBelow

        dv(n) = hydraulicDepth * velDivQ * flow

      Next

      Return dv

    End Function

    ''' <summary>
    ''' Like ComputeDVAlongSubsections, but velocity is squared before being multiplied by hydraulic
    ''' depth.
    ''' </summary>
    Public Function ComputeDVSqAlongSubsections(xsID As Integer, wsinterpdata As WSInterpData, flow As Single) As Single()
      Dim stations() As Single = _stations(xsID)
      Dim hydrProperties As ProfileHydraulicPropertiesTable.HydraulicProperties(,) = _hydraulicProperties(xsID)

      Dim dv(stations.Count - 2) As Single

      For n As Integer = 0 To stations.Count - 2

        Dim velDivQ As Single = _divideAreaVelocity(xsID)(wsinterpdata.IndexAbove, n) * wsinterpdata.FractionAbove + _divideAreaVelocity(xsID)(wsinterpdata.IndexBelow, n) * wsinterpdata.FractionBelow

        Dim hydraulicDepth As Single = hydrProperties(wsinterpdata.IndexAbove, n).HydraulicDepth * wsinterpdata.FractionAbove + hydrProperties(wsinterpdata.IndexBelow, n).HydraulicDepth * wsinterpdata.FractionBelow

        Dim velDivQFR As Single = velDivQ * flow
        dv(n) = hydraulicDepth * velDivQFR * velDivQFR

      Next

      Return dv

    End Function

    ''' <summary>
    ''' Picks the subsection containing station, then blends linearly between the midpoints of that
    ''' subsection and its neighbour on the side station lies toward. For example, with stations {0,
    ''' 10, 20, 30}, station 12 is in subsection 1, whose midpoint is 15. That gives horizIndex 0,
    ''' horizIndexR 1 and fractionR = (12 - 5) / (15 - 5) = 0.7. horizIndexR is only written when a
    ''' blend applies, and it is then at least 1, so callers preset it to 0 to mean no neighbour.
    ''' </summary>
    Private Sub GetHorizontalIndex(xsID As Integer, station As Single, ByRef horizIndex As Integer, ByRef horizIndexR As Integer, ByRef fractionR As Single)


      Dim stations() As Single = _stations(xsID)
      fractionR = 0

      Dim numStations As Integer = stations.Length

      ' Stations outside the boundary range clamp to the first or last subsection with no blend.
      If station <= stations(0) Then
        horizIndex = 0
      ElseIf station >= stations(numStations - 1) Then
        horizIndex = numStations - 2
      Else
        horizIndex = Array.BinarySearch(stations, station)
        If horizIndex < 0 Then
          ' The complement of the insertion point minus one is the subsection whose left boundary
          ' precedes station.
          horizIndex = (Not horizIndex) - 1
        End If

        Dim mid_l_r As Single = CSng((stations(horizIndex) + stations(horizIndex + 1)) * 0.5)
        Dim minSt As Single
        Dim maxSt As Single
        ' Before the midpoint, the blend is with the left neighbour; the first subsection has
        ' none, so station 3 in the example above uses subsection 0 alone.
        If station < mid_l_r Then

          If horizIndex > 0 Then
            horizIndexR = horizIndex
            horizIndex -= 1
            minSt = CSng((stations(horizIndex) + stations(horizIndex + 1)) * 0.5)
            maxSt = mid_l_r
            fractionR = ((station) - (minSt)) / ((maxSt) - (minSt))
          End If
        ElseIf horizIndex < numStations - 2 Then
          horizIndexR = horizIndex + 1
          minSt = mid_l_r
          maxSt = CSng((stations(horizIndexR) + stations(horizIndexR + 1)) * 0.5)
          fractionR = ((station) - (minSt)) / ((maxSt) - (minSt))
        End If
      End If

    End Sub

    ''' <summary>
    ''' Applies GetHorizontalIndex's weights to values already computed per subsection, such as
    ''' those from ComputeShearAlongSubsections. With the example above, it returns 0.3 times value
    ''' 0 plus 0.7 times value 1.
    ''' </summary>
    Public Function AveragedMValue(xsID As Integer, station As Single, valuePerSubSection() As Single) As Single

      ' Figure out where our poitn is
      Dim horizIndex As Integer
      Dim horizIndexR As Integer = 0
      Dim fractionR As Single

      GetHorizontalIndex(xsID, station, horizIndex, horizIndexR, fractionR)

      ' No right index? Neat, just use that value
      If horizIndexR = 0 Then
        Return valuePerSubSection(horizIndex)
      End If

      ' Compute a weighted average between the shear above and below the cut
      Dim a As Single = valuePerSubSection(horizIndex)
      Dim b As Single = valuePerSubSection(horizIndexR)
      Return a * (1 - fractionR) + b * fractionR
    End Function

    ''' <summary>
    ''' Blends the grid vertically at the station's subsection, then, if there is a neighbour with a
    ''' nonzero fraction, blends that subsection's vertical value horizontally.
    ''' </summary>
    Private Function VelocityAndShearDividedArea1D(divAreas As Single(,), xsID As Integer, wsinterpdata As WSInterpData, station As Single) As Single

      Dim horizIndex As Integer
      Dim horizIndexR As Integer = 0
      Dim fractionR As Single

      GetHorizontalIndex(xsID, station, horizIndex, horizIndexR, fractionR)

      Dim ans As Single = divAreas(wsinterpdata.IndexAbove, horizIndex) * wsinterpdata.FractionAbove + divAreas(wsinterpdata.IndexBelow, horizIndex) * wsinterpdata.FractionBelow

      ' No right index? Neat, just use that value
      If horizIndexR <> 0 AndAlso fractionR > 0.0 Then
        ' Compute a weighted average between the shear above and below the cut
        Dim b As Single = divAreas(wsinterpdata.IndexAbove, horizIndexR) * wsinterpdata.FractionAbove + divAreas(wsinterpdata.IndexBelow, horizIndexR) * wsinterpdata.FractionBelow
        ans = ans * (1 - fractionR) + b * fractionR
      End If

      Return ans

    End Function

    ''' <summary>
    ''' Uses the same subsection weights for both the velocity factor and the hydraulic depth,
    ''' returning both through the ByRef arguments.
    ''' </summary>
    Private Sub VelocityAndHydrDepth(divAreas As Single(,), hydrProperties As ProfileHydraulicPropertiesTable.HydraulicProperties(,), xsID As Integer, wsinterpdata As WSInterpData, station As Single, ByRef velDivFlow As Single, ByRef d As Single)

      Dim horizIndex As Integer
      Dim horizIndexR As Integer = 0
      Dim fractionR As Single

      GetHorizontalIndex(xsID, station, horizIndex, horizIndexR, fractionR)

      velDivFlow = divAreas(wsinterpdata.IndexAbove, horizIndex) * wsinterpdata.FractionAbove + divAreas(wsinterpdata.IndexBelow, horizIndex) * wsinterpdata.FractionBelow

      ' No right index? Neat, just use that value
      If horizIndexR <> 0 Then
        ' Compute a weighted average between the shear above and below the cut
        Dim b As Single = divAreas(wsinterpdata.IndexAbove, horizIndexR) * wsinterpdata.FractionAbove + divAreas(wsinterpdata.IndexBelow, horizIndexR) * wsinterpdata.FractionBelow
        velDivFlow = velDivFlow * (1 - fractionR) + b * fractionR
      End If

      d = hydrProperties(wsinterpdata.IndexAbove, horizIndex).HydraulicDepth * wsinterpdata.FractionAbove + hydrProperties(wsinterpdata.IndexBelow, horizIndex).HydraulicDepth * wsinterpdata.FractionBelow

      If horizIndexR <> 0 Then
        ' Compute a weighted average between the shear above and below the cut
        Dim b As Single = hydrProperties(wsinterpdata.IndexAbove, horizIndexR).HydraulicDepth * wsinterpdata.FractionAbove + hydrProperties(wsinterpdata.IndexBelow, horizIndexR).HydraulicDepth * wsinterpdata.FractionBelow
        d = d * (1 - fractionR) + b * fractionR
      End If

    End Sub

    ''' <summary>
    ''' Returns only hydraulic depth, blended vertically and then across neighbouring subsections
    ''' with GetHorizontalIndex's weights.
    ''' </summary>
    Private Function HydrDepth(divAreas As Single(,), hydrProperties As ProfileHydraulicPropertiesTable.HydraulicProperties(,), xsID As Integer, wsinterpdata As WSInterpData, station As Single) As Single

      Dim horizIndex As Integer
      Dim horizIndexR As Integer = 0
      Dim fractionR As Single

      GetHorizontalIndex(xsID, station, horizIndex, horizIndexR, fractionR)

      Dim d As Single = hydrProperties(wsinterpdata.IndexAbove, horizIndex).HydraulicDepth * wsinterpdata.FractionAbove + hydrProperties(wsinterpdata.IndexBelow, horizIndex).HydraulicDepth * wsinterpdata.FractionBelow

      If horizIndexR <> 0 Then
        ' Compute a weighted average between the shear above and below the cut
        Dim b As Single = hydrProperties(wsinterpdata.IndexAbove, horizIndexR).HydraulicDepth * wsinterpdata.FractionAbove + hydrProperties(wsinterpdata.IndexBelow, horizIndexR).HydraulicDepth * wsinterpdata.FractionBelow
        d = d * (1 - fractionR) + b * fractionR
      End If

      Return d

    End Function

  End Class

End Namespace
