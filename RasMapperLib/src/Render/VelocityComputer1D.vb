' Computes velocity, shear and depth-times-velocity values for map pixels by blending two bounding
' cross sections, upstream and downstream of one interpolation surface. UpdateXSIS must run before
' any Compute call. It resolves the cross-section IDs and station computers for the surface, and
' it stores the flows and water-surface interpolation data. Each Compute method turns a pixel's M
' coordinate into a station on each cross section. It then asks the flow distribution for a value
' at each one and weights the two values by the pixel's Z. The list overloads apply this to each
' wet point and write the results into caller-owned arrays indexed by point index.
Imports RasMapperLib.Mapping
Namespace Render

    Public Class VelocityComputer1D
        Protected _flowDist As FlowDistributionData
        Protected _USXS_ID As Integer = Integer.MinValue
        Protected _DSXS_ID As Integer = Integer.MinValue
        ''' <summary>
        ''' Integer.MinValue marks that nothing is loaded yet. Starting XSIS_ID there makes the
        ''' first UpdateXSIS load the IDs and station computers, unless a caller passes
        ''' Integer.MinValue itself.
        ''' </summary>
        Protected XSIS_ID As Integer = Integer.MinValue
        Protected _usFlow As Single
        Protected _dsFlow As Single
        ''' <summary>
        ''' Squared flows are stored once per update because the shear calls take flow squared
        ''' rather than flow.
        ''' </summary>
        Protected _usFlowSqrd As Single
        Protected _dsFlowSqrd As Single
        Protected _usWSInterpData As FlowDistributionData.WSInterpData
        Protected _dsWSInterpData As FlowDistributionData.WSInterpData
        ''' <summary>
        ''' These map a pixel's M coordinate to a station on the upstream and downstream cross
        ''' sections, and they are rebuilt only when the surface ID changes.
        ''' </summary>
        Protected _usStationComputer As Func(Of Single, Single)
        Protected _dsStationComputer As Func(Of Single, Single)
        Protected _XS As RASXS
        Protected _XSIS As RASXSInterpolationSurface
        Public Sub New(ByVal flowDist As FlowDistributionData, XS As RASXS, XSIS As RASXSInterpolationSurface)
            _flowDist = flowDist
            _XS = XS
            _XSIS = XSIS
        End Sub
        ''' <summary>
        ''' The flow and water-surface arrays are indexed by cross-section ID, so they must cover
        ''' both the upstream and the downstream ID of the surface.
        ''' </summary>
        Public Sub UpdateXSIS(ByVal xsisID As Integer, ByVal xsWaterSurfaces As Single(), xsFlows As Single())
            UpdateIDIfNecessary(xsisID)
            UpdateData(xsFlows(_USXS_ID), xsFlows(_DSXS_ID), xsWaterSurfaces(_USXS_ID), xsWaterSurfaces(_DSXS_ID))
        End Sub
        Public Sub UpdateXSIS(ByVal xsisID As Integer, ByVal usWaterSurface As Single, ByVal dsWaterSurface As Single, ByVal usFlow As Single, ByVal dsFlow As Single)
            UpdateIDIfNecessary(xsisID)
            UpdateData(usFlow, dsFlow, usWaterSurface, dsWaterSurface)
        End Sub
        ''' <summary>
        ''' Consecutive calls for the same surface skip the ID and station-computer lookups, so only
        ''' the flows and water surfaces are refreshed.
        ''' </summary>
        Private Sub UpdateIDIfNecessary(ByVal xsisID As Integer)
            If xsisID <> XSIS_ID Then
                XSIS_ID = xsisID
                _USXS_ID = _XSIS.GetUpstreamXSID(XSIS_ID)
                _DSXS_ID = _XSIS.GetDownstreamXSID(XSIS_ID)
                _usStationComputer = _XS.GetStationComputer(_USXS_ID)
                _dsStationComputer = _XS.GetStationComputer(_DSXS_ID)
            End If
        End Sub
        ''' <summary>
        ''' The water-surface interpolation data depends on the stage, so it is recomputed on every
        ''' update even when the surface is unchanged.
        ''' </summary>
        Private Sub UpdateData(ByVal usFlow As Single, ByVal dsFlow As Single, ByVal usWs As Single, ByVal dsWs As Single)
            _usFlow = usFlow
            _dsFlow = dsFlow
            _usFlowSqrd = usFlow * usFlow
            _dsFlowSqrd = dsFlow * dsFlow
            _usWSInterpData = _flowDist.ComputeWSInterpData(_USXS_ID, usWs)
            _dsWSInterpData = _flowDist.ComputeWSInterpData(_DSXS_ID, dsWs)
        End Sub

        ''' <summary>
        ''' This is a linear blend by pixel.Z, where Z = 1 gives the upstream velocity and Z = 0 the
        ''' downstream one. With Z = 0.25, usVel 2 and dsVel 4, the result is 0.5 + 3 = 3.5. The
        ''' result keeps its sign.
        ''' </summary>
        Public Function ComputeVelocity(ByVal pixel As XSISMapPoint) As Single
            Dim usStation = _usStationComputer(pixel.M)
            Dim dsStation = _dsStationComputer(pixel.M)
            Dim usVel = _flowDist.Velocity(_USXS_ID, _usWSInterpData, usStation, _usFlow)
            Dim dsVel = _flowDist.Velocity(_DSXS_ID, _dsWSInterpData, dsStation, _dsFlow)
            Return usVel * pixel.Z + dsVel * (1 - pixel.Z)
        End Function

        Public Sub ComputeVelocity(ByVal points As List(Of XSISMapPoint), ByVal clipDepths As Single(),
             ByVal outVelMag As Single(),
             ByVal outVelX As Single(),
             ByVal outVelY As Single())
            ' Only points with a positive clip depth are written, and the other output entries are
            ' left as they were.
            For Each pt In points.Where(Function(px) clipDepths(px.Index) > 0)
                Dim velMagInPlane As Single = ComputeVelocity(pt)
                ' The magnitude is stored unsigned while the components keep the sign, so a
                ' negative blend gives a vector opposite to (StreamNX, StreamNY).
                outVelMag(pt.Index) = Math.Abs(velMagInPlane)
                outVelX(pt.Index) = pt.StreamNX * velMagInPlane
                outVelY(pt.Index) = pt.StreamNY * velMagInPlane
            Next


        End Sub

        ''' <summary>
        ''' This works like the flat overload, but each array is indexed by point and then by
        ''' timeIndex, and each call fills one time slot.
        ''' </summary>
        Public Sub ComputeVelocity(ByVal points As List(Of XSISMapPoint), ByVal clipDepths As Single()(),
 ByVal outVelMag As Single()(),
 ByVal outVelX As Single()(),
 ByVal outVelY As Single()(), ByVal timeIndex As Integer)
            For Each pt In points.Where(Function(px) clipDepths(px.Index)(timeIndex) > 0)
                Dim velMagInPlane As Single = ComputeVelocity(pt)
                outVelMag(pt.Index)(timeIndex) = Math.Abs(velMagInPlane)
                outVelX(pt.Index)(timeIndex) = pt.StreamNX * velMagInPlane
                outVelY(pt.Index)(timeIndex) = pt.StreamNY * velMagInPlane
            Next


        End Sub

        ''' <summary>
        ''' This keeps a running maximum across repeated calls. Outputs change only when the new
        ''' magnitude is strictly greater, so the caller must seed velMag, and the X and Y
        ''' components always follow the winning magnitude.
        ''' </summary>
        Public Sub ComputeVelocityUpdateIfMax(ByVal points As List(Of XSISMapPoint), ByVal clipDepths As Single(),
             ByVal velMag As Single(),
             ByVal velX As Single(),
             ByVal velY As Single())
            For Each pt In points.Where(Function(px) clipDepths(px.Index) > 0)
                Dim velMagInPlane As Single = ComputeVelocity(pt)
                Dim vel = Math.Abs(velMagInPlane)
                If vel > velMag(pt.Index) Then
                    velMag(pt.Index) = vel
                    velX(pt.Index) = pt.StreamNX * velMagInPlane
                    velY(pt.Index) = pt.StreamNY * velMagInPlane
                End If
            Next


        End Sub

        ''' <summary>
        ''' Upstream and downstream shear are blended with the same pixel.Z weighting as velocity,
        ''' using the squared flows.
        ''' </summary>
        Private Function ComputeShear(ByVal pixel As XSISMapPoint) As Single
            Dim usStation = _usStationComputer(pixel.M)
            Dim dsStation = _dsStationComputer(pixel.M)
            Dim usShear = _flowDist.Shear(_USXS_ID, _usWSInterpData, usStation, _usFlowSqrd)
            Dim dsShear = _flowDist.Shear(_DSXS_ID, _dsWSInterpData, dsStation, _dsFlowSqrd)
            Return usShear * pixel.Z + dsShear * (1 - pixel.Z)
        End Function

        Public Sub ComputeShear(ByVal points As List(Of XSISMapPoint), ByVal clipDepths As Single(),
                                ByVal shear As Single())
            For Each pt In points.Where(Function(px) clipDepths(px.Index) > 0)
                Dim shearVal As Single = ComputeShear(pt)
                ' A NaN shear is written as -9999, the no-data value used throughout these
                ' renderers.
                If Single.IsNaN(shearVal) Then shearVal = -9999
                shear(pt.Index) = shearVal
            Next

        End Sub

        ''' <summary>
        ''' Returns per-subsection shear for both bounding cross sections at the current stage, and
        ''' ByRef replaces the caller's arrays.
        ''' </summary>
        Public Sub ComputeShearAlongSubsections(ByRef usShears As Single(), ByRef dsShears As Single())
            usShears = _flowDist.ComputeShearAlongSubsections(_USXS_ID, _usWSInterpData, _usFlowSqrd)
            dsShears = _flowDist.ComputeShearAlongSubsections(_DSXS_ID, _dsWSInterpData, _dsFlowSqrd)
        End Sub


        ''' <summary>
        ''' The absolute value is taken after blending, so opposite-signed upstream and downstream
        ''' values partly cancel before the sign is dropped.
        ''' </summary>
        Public Function ComputeDV(ByVal pixel As XSISMapPoint) As Single
            Dim usStation = _usStationComputer(pixel.M)
            Dim dsStation = _dsStationComputer(pixel.M)
            Dim usVal = _flowDist.DepthTimesVelocity(_USXS_ID, _usWSInterpData, usStation, _usFlow)
            Dim dsVal = _flowDist.DepthTimesVelocity(_DSXS_ID, _dsWSInterpData, dsStation, _dsFlow)
            Return Math.Abs(usVal * pixel.Z + dsVal * (1 - pixel.Z))
        End Function

        Public Sub ComputeDV(ByVal points As List(Of XSISMapPoint), ByVal clipDepths As Single(),
                             ByVal outDV As Single())
            For Each pt In points.Where(Function(px) clipDepths(px.Index) > 0)
                outDV(pt.Index) = ComputeDV(pt)
            Next
        End Sub

        ''' <summary>
        ''' Unlike ComputeDV, the blended value is returned with its sign.
        ''' </summary>
        Public Function ComputeDVSquared(ByVal pixel As XSISMapPoint) As Single
            Dim usStation = _usStationComputer(pixel.M)
            Dim dsStation = _dsStationComputer(pixel.M)
            Dim usVal = _flowDist.DepthTimesVelocitySquared(_USXS_ID, _usWSInterpData, usStation, _usFlow)
            Dim dsVal = _flowDist.DepthTimesVelocitySquared(_DSXS_ID, _dsWSInterpData, dsStation, _dsFlow)
            Return usVal * pixel.Z + dsVal * (1 - pixel.Z)
        End Function

        Public Sub ComputeDVSquared(ByVal points As List(Of XSISMapPoint), ByVal clipDepths As Single(),
                             ByVal outDVsq As Single())
            For Each pt In points.Where(Function(px) clipDepths(px.Index) > 0)
                outDVsq(pt.Index) = ComputeDVSquared(pt)
            Next
        End Sub


    End Class

End Namespace
