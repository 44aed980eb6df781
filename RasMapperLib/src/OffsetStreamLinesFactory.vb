''' <summary>
''' class to facilitate building offset stream lines.
''' </summary>
Public Class OffsetStreamLinesFactory
    ''' <summary>
    ''' The working buffers below belong to the instance and are reused on every call, so one
    ''' instance must not run two ComputeOffset calls at once.
    ''' </summary>
    Public DebugMode As Boolean = False
    ''' <summary>
    ''' If the cross-sections at both ends are shorter than this, no offset is made and the stream
    ''' is returned unchanged.
    ''' </summary>
    Private _minimumOffset As Double = 0.1

    Dim _stream As PointMs = New PointMs
    Dim _usxs As PointMs = New PointMs
    Dim _dsxs As PointMs = New PointMs
    Dim _resampledStream As PointMs = New PointMs
    Dim _intersections As List(Of PointIntersect) = New List(Of PointIntersect)

    Public Sub New(Optional minimumOffset As Double = 0.1)
        MyBase.New
        _minimumOffset = minimumOffset
    End Sub

    Public Shared Sub ComputeSimpleOffset(width As Double, stream As PointMs, leftOffset As PointMs, rightOffset As PointMs)
        Dim OffsetWidth As Double = width * 0.5
        ' The spacing is one sixteenth of the half-width. For example, a width of 100 gives
        ' offsets of 50 with points no closer than 3.125.
        Dim MinimumSpacing As Double = OffsetWidth / 16
        stream.FilterXY(MinimumSpacing)
        For i = 0 To stream.SegmentCount - 1
            Dim Seg As SegmentM = stream.Segment(i)
            Dim leftUnitVector As PointM = Seg.PerpendicularUnitVector.Ratio(OffsetWidth)
            Dim rightUnitVector As PointM = leftUnitVector.NegateXY
            ' Each segment adds both its ends, shifted by its own perpendicular, so neighbouring
            ' segments overlap on inside bends. The trimming below removes those loops.
            Dim lAP As PointM = Seg.A.Translate(leftUnitVector)
            Dim rAP As PointM = Seg.A.Translate(rightUnitVector)
            Dim lBP As PointM = Seg.B.Translate(leftUnitVector)
            Dim rbp As PointM = Seg.B.Translate(rightUnitVector)
            If i > 0 Then
                stream.Segment(i - 1).PointIsLeft(Seg.B)
            End If
            leftOffset.Add(lAP)
            leftOffset.Add(lBP)
            rightOffset.Add(rAP)
            rightOffset.Add(rbp)
        Next
        leftOffset.TrimSelfIntersections
        rightOffset.TrimSelfIntersections
    End Sub

    Public Shared Sub ComputeDirectionalOffset(distanceLeft As Double, distanceRight As Double, stream As PointMs, leftOffset As PointMs, rightOffset As PointMs, Optional anchorToStream As Boolean = False)
        ' The spacing is the mean of the two distances divided by 16. For example, 40 and 60 give
        ' 3.125.
        Dim MinimumSpacing As Double = (distanceLeft + distanceRight) / 2 / 16.0
        stream.FilterXY(MinimumSpacing)
        If anchorToStream Then
            ' Anchoring starts both sides at the stream's first point and later ends them at its last
            ' point, so trimming works on lines anchored to the centerline.
            leftOffset.Add(stream.FirstPointM)
            rightOffset.Add(stream.FirstPointM)
        End If
        For i = 0 To stream.SegmentCount - 1
            Dim Seg As SegmentM = stream.Segment(i)
            Dim leftUnitVector As PointM = Seg.PerpendicularUnitVector.Ratio(distanceLeft)
            Dim rightUnitVector As PointM = Seg.PerpendicularUnitVector.Ratio(-1.0 * distanceRight)
            Dim lAP As PointM = Seg.A.Translate(leftUnitVector)
            Dim rAP As PointM = Seg.A.Translate(rightUnitVector)
            Dim lBP As PointM = Seg.B.Translate(leftUnitVector)
            Dim rbp As PointM = Seg.B.Translate(rightUnitVector)
            leftOffset.Add(lAP)
            leftOffset.Add(lBP)
            rightOffset.Add(rAP)
            rightOffset.Add(rbp)
        Next
        If anchorToStream Then
            Dim lastPointlAP As PointM = leftOffset.LastPointM
            Dim lastPointrAP As PointM = rightOffset.LastPointM
            Dim secondpointlAP As PointM = leftOffset(1)
            Dim secondpointrAP As PointM = rightOffset(1)
            leftOffset.Add(stream.LastPointM)
            rightOffset.Add(stream.LastPointM)
            ' Trimming happens while the anchor points are still present; the first and last
            ' points are dropped only afterwards.
            leftOffset.TrimSelfIntersections
            rightOffset.TrimSelfIntersections
            leftOffset.RemoveAt(0)
            leftOffset.RemoveAt(leftOffset.Count - 1)
            rightOffset.RemoveAt(0)
            rightOffset.RemoveAt(rightOffset.Count - 1)
        Else
            leftOffset.TrimSelfIntersections
            rightOffset.TrimSelfIntersections
        End If
    End Sub

    ''' <summary>
    ''' Finds an offset stream line to the stream lines input, between the cross-section bounds.
    ''' </summary>
    Public Sub ComputeOffset(
            streamPart As PointMs,
            usStreamPt As PointOnPolyline,
            dsStreamPt As PointOnPolyline,
            usxsPolyline As Polyline,
            usxsPt As PointOnPolyline,
            dsxsPolyline As Polyline,
            dsxsPt As PointOnPolyline,
            offset As PointMs)
        ' This takes the cross-section part between the stream crossing and the cross-section
        ' point. It is reversed when the stream point comes later, so it always starts at the
        ' stream.
        If usStreamPt.LessThan(usxsPt) Then
            usxsPolyline.PointSubsection(usStreamPt, usxsPt, _usxs)
        Else
            usxsPolyline.PointSubsection(usxsPt, usStreamPt, _usxs)
            _usxs.Reverse
        End If

        If dsStreamPt.LessThan(dsxsPt) Then
            dsxsPolyline.PointSubsection(dsStreamPt, dsxsPt, _dsxs)
        Else
            dsxsPolyline.PointSubsection(dsxsPt, dsStreamPt, _dsxs)
            _dsxs.Reverse
        End If
        ' _usxs and _dsxs are passed as themselves; the overload detects this by reference and
        ' does not copy them onto themselves.
        ComputeOffset(streamPart, _usxs, _dsxs, offset)
    End Sub

    ''' <summary>
    ''' Finds an offset stream line to the stream lines input, between the cross-section bounds.
    ''' </summary>
    Public Sub ComputeOffset(stream As PointMs, usxs As PointMs, dsxs As PointMs, offset As PointMs)
        offset.Clear
        stream.CopyTo(_stream)

        If usxs IsNot _usxs Then
            usxs.CopyTo(_usxs)
        End If
        If dsxs IsNot _dsxs Then
            dsxs.CopyTo(_dsxs)
        End If

        ' trap error conditions: 
        If _usxs.Count = 0 Then
            ' A missing cross-section collapses to the stream end, which gives it zero length and
            ' no lateral shift at that end.
            _usxs.Add(_stream.First)
        End If
        If _dsxs.Count = 0 Then
            _dsxs.Add(_stream.Last)
        End If

        If DebugMode Then
            _stream.ToImmediateWindow("Stream line")
            _usxs.ToImmediateWindow("upstream xs")
            _dsxs.ToImmediateWindow("dpstream xs")
        End If
        Dim originalCenterLineLength As Double = _stream.ComputeLength
        Dim upstreamXsLength As Double = _usxs.ComputeLength
        Dim dnstreamXsLength As Double = _dsxs.ComputeLength
        ' For example, cross-sections of 200 and 100 give an averaged width of 150.
        Dim averagedOffsetWidth As Double = 0.5 * (upstreamXsLength + dnstreamXsLength)

        'Set the target spacing
        If upstreamXsLength < _minimumOffset AndAlso dnstreamXsLength < _minimumOffset Then
            ' no offset to be made (we have no cross sections)
            _stream.CopyTo(offset)
            Exit Sub
        End If
        ' use at least 8 points between cross-sections to be captured in the offset column.
        Dim cuts As Integer = 4
        ' Cuts rise from 4 until the stream holds at least 8 steps or cuts reaches 16; at 16,
        ' fewer steps are accepted. For example, width 150 and length 100 stop at 12 cuts: step
        ' 12.5, 8 points. CInt rounds to the nearest value.
        Dim [step] As Double = averagedOffsetWidth / cuts
        Dim pointsBetweenCutlines As Integer = CInt(originalCenterLineLength / [step])
        Do Until pointsBetweenCutlines >= 8 Or cuts = 16
            cuts = cuts + 1
            [step] = averagedOffsetWidth / cuts
            pointsBetweenCutlines = CInt(originalCenterLineLength / [step])
        Loop

        ' set the spacing for the stream line
        Dim MinimumSpacing As Double = averagedOffsetWidth / 64
        ' For example, a width of 150 gives 150/64, about 2.34.
        If MinimumSpacing < 0.001 Then
            MinimumSpacing = 0.001    'don't go less than a millimeter for filtering.
        End If
        Dim Tolerance As Double = 0.000001

        ' filter the stream line and the cross-sections to the desired spacing
        _stream.FilterXY(MinimumSpacing)
        _usxs.FilterXY(MinimumSpacing)
        _dsxs.FilterXY(MinimumSpacing)

        'Begin cutting lines
        For i = 1 To cuts
            ' get the new image position on the stream.
            Dim newPointFraction As Double = 1.0 / (cuts - i + 1)
            ' For four cuts this gives 1/4, 1/3, 1/2 and 1. Each cross-section is trimmed at its
            ' image point after every cut, so each cut takes an equal share of what remains, and
            ' the last cut lands on the cross-section ends.
            Dim usImagePoint As PointOnPolyline = _usxs.PointAtFraction(newPointFraction)
            Dim dsImagePoint As PointOnPolyline = _dsxs.PointAtFraction(newPointFraction)

            'set the lateral offset distances
            Dim usImageDistance As Double = usImagePoint.PointM.DistanceTo(_stream.First)
            Dim dsImageDistance As Double = dsImagePoint.PointM.DistanceTo(_stream.Last)
            Dim tarDist As Double = (usImageDistance + dsImageDistance) * 0.5
            _stream.Resample(tarDist, _resampledStream)

            'GetLateral Step DeltaDistance
            Dim uDist As Double = usImageDistance
            Dim dDist As Double = dsImageDistance
            If _resampledStream.SegmentCount <> 0 Then
                Dim usSeg As SegmentM = _resampledStream.SegmentFirst
                Dim ds As SegmentM = _resampledStream.SegmentLast
                ' Signed distances keep the side of the stream. With no resampled segment, the
                ' unsigned point distances are used instead.
                uDist = usSeg.PerpendicularSignedDistance(usImagePoint.PointM)
                dDist = ds.PerpendicularSignedDistance(dsImagePoint.PointM)
            End If
            Dim lateralStepDeltaDistance As Double = dDist - uDist

            ' create a temporary stream line with offset applied.
            offset.Clear
            offset.Add(usImagePoint.PointM)
            Dim segaa As SegmentM
            ' The first two and last two resampled points are skipped because the image points
            ' stand in for the ends. With fewer than five points, only the two image points are
            ' kept.
            For ii = 2 To _resampledStream.Count - 3
                segaa = New SegmentM(_resampledStream(ii - 1), _resampledStream(ii + 1))
                ' ii/Count stays below 1, so inside the loop the curve never fully reaches the
                ' downstream distance.
                Dim fractionAlong As Double = ii / _resampledStream.Count
                Dim offsetDist As Double = SmoothOffset(fractionAlong, uDist, lateralStepDeltaDistance)
                Dim tPt As PointM = segaa.PerpendicularUnitVector.Ratio(offsetDist)
                Dim TranPt As PointM = segaa.MidPoint.Translate(tPt)
                offset.Add(TranPt, Tolerance)
            Next
            offset.Add(dsImagePoint.PointM, Tolerance)
            If DebugMode Then
                offset.ToImmediateWindow("Lateral Step " & i.ToString)
            End If

            ' Simple self-intersection trimming works better, though may compromise some details
            _usxs.TrimBeginning(usImagePoint)
            _dsxs.TrimBeginning(dsImagePoint)
            offset.TrimSelfIntersections()

            'Next find the first self-intersection of the cut line and upstream cross section
            offset.Intersections(_usxs, _intersections)

            'Check for self-intersections
            If _intersections.Count > 1 Then
                ' The offset starts on the cross-section, so one intersection is expected. More
                ' than one means the line crosses it again, and it is cut back there.
                _intersections.Sort(AddressOf PointIntersect.CompareB)    'back to from
                offset.TrimBeginning(_intersections.Last.APointOnPolyline)    'sets ptFrom to be at the last self intersection
                _usxs.TrimBeginning(_intersections.Last.BPointOnPolyline)    'sets ptFrom to be at the intersection of the cut line and the upstream cross section
            End If

            offset.Intersections(_dsxs, _intersections)
            'Check for self-intersections
            If _intersections.Count > 1 Then
                _intersections.Sort(AddressOf PointIntersect.CompareB)    'back to from
                offset.TrimEnd(_intersections.Last.APointOnPolyline)    'trims the end at the last self intersection
                _dsxs.TrimBeginning(_intersections.Last.BPointOnPolyline)    'sets ptFrom to be at the intersection of the cut line and the downstream cross section
            End If

            ' Only the last cut is the result. Earlier cuts replace the working stream, so each
            ' cut steps out from the previous one, not from the centerline.
            If i = cuts Then
                offset.FilterXY(MinimumSpacing)
            Else
                offset.CopyTo(_stream)    'change the stream line to this offset.
            End If

        Next
    End Sub

    ''' <summary>
    ''' This is 3t²−2t³: 0 at t=0, 1 at t=1, with a level slope at both ends. For example, t=0.5,
    ''' start 10 and delta 20 give 20.
    ''' </summary>
    Private Function SmoothOffset(fractionAlong As Double, startingDistance As Double, DeltaDistance As Double) As Double
        Dim a As Double = (-2.0 * Math.Pow(fractionAlong, 3)) + (3.0 * Math.Pow(fractionAlong, 2))
        Return startingDistance + (DeltaDistance * a)
    End Function

End Class
