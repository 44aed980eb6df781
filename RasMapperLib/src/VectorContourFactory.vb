' Turns gridded values into contour lines, masked by a matching depth grid. StartFactory fixes the
' contour interval and creates one segment list per thread. WorkOnRenderBlocksForTile then walks
' each 2x2 block of cell centres in a tile and splits it into triangles around a fifth interior
' point. WorkOnTriangle cuts each triangle at every multiple of the interval, trimming or dropping
' pieces where interpolated depth is at or below RASResults.MinWSPlotTolerance. EndFactory merges
' every thread's segments, has PolylineFeatureLayer join them into polylines, and returns each
' polyline with its contour value. StartFactory must run before the other two, since it creates
' the shared per-thread store.
Imports System.Threading
Imports Utility.Progress

Public Class VectorContourFactory

    ''' <summary>
    ''' Names the triangle edge on which a contour segment fell exactly, using the order in which
    ''' WorkOnTriangle received its points (A, B, C); None means no segment lay on an edge. Callers
    ''' use it to skip the neighbouring triangle that shares that edge.
    ''' </summary>
    Public Enum TriangleSide
        None
        AToB
        BToC
        CToA
    End Enum

    ''' <summary>
    ''' Sentinel compared against the values array to spot missing cells; depth values are never
    ''' checked against it.
    ''' </summary>
    Private _noData As Single = -9999.0
    Private _contourInterval As Double
    ''' <summary>
    ''' One segment list per thread, created with value tracking on so EndFactory can read every
    ''' thread's list through Values.
    ''' </summary>
    Private _contourSegmentList As Threading.ThreadLocal(Of List(Of SegmentM))
    ''' <summary>
    ''' Set by StartFactory; WorkOnRenderBlocksForTile throws while it is False.
    ''' </summary>
    Private _factoryRunning As Boolean = False


    Public Sub New()
    End Sub

    ''' <summary>
    ''' Must be called before any tile is processed; calling it again replaces the per-thread store,
    ''' so segments gathered before are no longer reachable from this class.
    ''' </summary>
    Public Sub StartFactory(ByVal contourInterval As Double)
        _contourInterval = contourInterval
        _contourSegmentList = New Threading.ThreadLocal(Of List(Of SegmentM))(Function() New List(Of SegmentM), True)
        _factoryRunning = True
    End Sub

    ''' <summary>
    ''' Collects the segments from every thread, joins them into polylines and returns only those
    ''' with at least one point. contourValsPerPolyline is replaced with a list of the same length,
    ''' whose entry i is the contour value of returned polyline i. Needs StartFactory to have run.
    ''' </summary>
    Public Function EndFactory(extent As Extent, filterTol As Double, ByRef contourValsPerPolyline As List(Of Double), Optional reporter As ProgressReporter = Nothing) As List(Of Feature)
        If reporter Is Nothing Then reporter = ProgressReporter.None

        ''Dump all points into a big list
        Dim segList As New List(Of SegmentM)
        ' Values holds every list created on any thread because the ThreadLocal was built with
        ' value tracking enabled.
        For Each threadSegList As List(Of SegmentM) In _contourSegmentList.Values
            segList.AddRange(threadSegList)
        Next

        ''Find decimal place
        Dim dp As Integer = 0
        ' Finds the fewest decimal places that make the interval a whole number. For example, 0.25
        ' gives 0.25, 2.5, 25, so dp = 2, while an interval of 5 gives dp = 0. Contour values are
        ' rounded to this many places to strip floating-point drift from the interpolated Z.
        Do
            If _contourInterval * (10 ^ dp) = Math.Round(_contourInterval * (10 ^ dp)) Then Exit Do
            dp += 1
        Loop

        '''Assemble the polylines
        Dim contourLines As List(Of Feature) = PolylineFeatureLayer.MakePolylinesWithSegmentList(extent, segList, filterTol, reporter)
        contourValsPerPolyline = New List(Of Double)(contourLines.Count)
        Dim lineFeatures As New List(Of Feature)(contourLines.Count)
        For Each pl As Polyline In contourLines
            ' Empty polylines are dropped from both lists together so their indices stay aligned.
            If pl.Count > 0 Then
                ' Every segment carries its contour value in Z, so the first point's Z stands for
                ' the whole polyline; with an interval of 0.5 (dp 1), a drifted 2.9999999 rounds
                ' to 3.
                contourValsPerPolyline.Add(Math.Round(pl.FirstPointM.Z, dp))
                lineFeatures.Add(pl)
            End If
        Next
        Return lineFeatures
    End Function

    ''' <summary>
    ''' Points A to D are the centres of the cells at (row, col), (row, col+1), (row+1, col+1) and
    ''' (row+1, col), going round the block; every WorkOnTriangle call relies on this corner order.
    ''' </summary>
    Private Function RenderBlockPointA(raster As RasterM, rbrow As Integer, rbcol As Integer) As PointM
        Return New PointM(raster.CellCenterX(rbcol), raster.CellCenterY(rbrow))
    End Function
    Private Function RenderBlockPointB(raster As RasterM, rbrow As Integer, rbcol As Integer) As PointM
        Return New PointM(raster.CellCenterX(rbcol + 1), raster.CellCenterY(rbrow))
    End Function
    Private Function RenderBlockPointC(raster As RasterM, rbrow As Integer, rbcol As Integer) As PointM
        Return New PointM(raster.CellCenterX(rbcol + 1), raster.CellCenterY(rbrow + 1))
    End Function
    Private Function RenderBlockPointD(raster As RasterM, rbrow As Integer, rbcol As Integer) As PointM
        Return New PointM(raster.CellCenterX(rbcol), raster.CellCenterY(rbrow + 1))
    End Function
    ''' <summary>
    ''' Point E sits at the max-X edge of column col and the min-Y edge of row row, and serves as
    ''' the interior vertex shared by every triangle in the block.
    ''' </summary>
    Private Function RenderBlockPointE(raster As RasterM, rbrow As Integer, rbcol As Integer) As PointM
        Return New PointM(raster.CellMaxX(rbcol), raster.CellMinY(rbrow))
    End Function

    ''' <summary>
    ''' Gives where contourVal falls between min and max as a 0-1 fraction: min 2, max 6, value 3
    ''' gives 0.25. Values outside the range give fractions outside 0-1, and min = max would divide
    ''' by zero; the callers only pass distinct bounds.
    ''' </summary>
    Private Function ContourValFraction(min As Double, max As Double, contourVal As Double) As Double
        Return (contourVal - min) / (max - min)
    End Function

    ''' <summary>
    ''' Linear interpolation: frac 0 returns min, 1 returns max, and 0.25 between 2 and 6 returns 3.
    ''' The two bounds need not be ordered.
    ''' </summary>
    Private Function Lerp(min As Double, max As Double, frac As Double) As Double
        Return (1.0 - frac) * min + frac * max
    End Function

    ''' <summary>
    ''' Contours a triangle whose side A-B has one value at both ends and whose third point C
    ''' differs. Each crossing runs from a point on B-C to the point at the same fraction on A-C,
    ''' since the value changes equally fast along both edges. Kept segments go to this thread's
    ''' list. The last segment built is returned (after any trimming, whether kept or not, or
    ''' NullSegment if no contour value fell in range) so WorkOnTriangle can test whether it lies on
    ''' A-B.
    ''' </summary>
    Private Function SingleElevatedDepressedCase(ptA As PointM, ptB As PointM, sameVal As Single, depthA As Single, depthB As Single, ptc As PointM, depressedElevatedVal As Single, depthC As Single) As SegmentM
        Dim segList As List(Of SegmentM) = _contourSegmentList.Value

        Dim maxval As Double
        Dim minVal As Double

        ' Orders the two values so the loop can step upward from the lower one.
        If depressedElevatedVal < sameVal Then
            minVal = depressedElevatedVal
            maxval = sameVal
        Else
            minVal = sameVal
            maxval = depressedElevatedVal
        End If

        ' Both edges run from the same-valued end toward C, so one fraction locates the crossing
        ' on each.
        Dim segCA As New SegmentM(ptA, ptc)
        Dim segCB As New SegmentM(ptB, ptc)
        Dim seg As SegmentM = SegmentM.NullSegment

        ''Contour between min and max
        For cv As Double = Math.Floor(minVal / _contourInterval) * _contourInterval To maxval Step _contourInterval
            ' The loop starts at the interval multiple at or below minVal, so this check drops a
            ' start below the range. With sameVal 3, C at 1 and interval 1, cv runs 1, 2, 3: cv 1
            ' collapses onto C, cv 2 crosses both edges halfway, and cv 3 gives fraction 0, so the
            ' segment is A-B itself.
            If cv >= minVal AndAlso cv <= maxval Then
                Dim frac As Double = ContourValFraction(minVal, maxval, cv)
                ' Fractions are measured from the same-valued end, so the fraction is flipped when
                ' C holds the minimum. With C = 1 and sameVal 3, cv 2 gives 0.5 either way, but cv
                ' 1 gives 0, which becomes 1 and lands on C.
                If minVal = depressedElevatedVal Then frac = 1.0 - frac
                Dim ptCA As PointM = segCA.PointAtFraction(frac)
                seg = New SegmentM(segCB.PointAtFraction(frac).SetZ(cv), ptCA.SetZ(cv))

                If ModifySegmentBasedOnDepthsSingleElevatedDepressedCase(cv, depthA, depthB, depthC, segCA, segCB, frac, seg) Then
                    segList.Add(seg)
                End If
            End If
        Next

        Return seg
    End Function

    ''' <summary>
    ''' Depth-masks a segment from SingleElevatedDepressedCase, whose start lies on B-C and whose
    ''' end lies on A-C. Depths at both ends are interpolated at the same fraction. If both are at
    ''' or below RASResults.MinWSPlotTolerance, it returns False and leaves seg untouched. If only
    ''' one is, seg is cut back to where depth, taken as linear along it, reaches the tolerance.
    ''' Otherwise seg stays whole.
    ''' </summary>
    Private Function ModifySegmentBasedOnDepthsSingleElevatedDepressedCase(contourVal As Double, depthA As Single, depthB As Single, depthC As Single, caSeg As SegmentM, bcSeg As SegmentM, frac As Double, ByRef seg As SegmentM) As Boolean
        Dim ptCA As PointM = caSeg.PointAtFraction(frac)
        Dim ptCB As PointM = bcSeg.PointAtFraction(frac)

        Dim depthAtCA As Double = Lerp(depthA, depthC, frac)
        Dim depthAtCB As Double = Lerp(depthB, depthC, frac)

        If depthAtCA <= RASResults.MinWSPlotTolerance AndAlso depthAtCB <= RASResults.MinWSPlotTolerance Then
            Return False
        Else

            ' shortFrac is measured from the A-C end, but seg starts at the B-C end, hence 1 -
            ' shortFrac. With depth tolerance-0.3 at the A-C end and tolerance+0.1 at the other,
            ' shortFrac is 0.75, so the kept piece is the quarter of seg nearest its start.
            If depthAtCA <= RASResults.MinWSPlotTolerance Then
                Dim shortFrac As Double = ContourValFraction(depthAtCA, depthAtCB, RASResults.MinWSPlotTolerance)
                Dim pt As PointM = seg.PointAtFraction(1.0 - shortFrac)
                seg = New SegmentM(ptCB.SetZ(contourVal), pt.SetZ(contourVal))
            ElseIf depthAtCB <= RASResults.MinWSPlotTolerance Then
                Dim shortFrac As Double = ContourValFraction(depthAtCB, depthAtCA, RASResults.MinWSPlotTolerance)
                Dim pt As PointM = seg.PointAtFraction(shortFrac)
                seg = New SegmentM(pt.SetZ(contourVal), ptCA.SetZ(contourVal))
            Else
                'do nothing
            End If
            Return True
        End If
    End Function

    ''' <summary>
    ''' Applies the same depth masking to the all-values-different case, but here seg starts on the
    ''' min-max edge and ends on otherSeg. otherSeg starts at the min point when it is the
    ''' min-to-middle edge and at the middle point otherwise. Comparing start points picks which
    ''' pair of corner depths to interpolate for the far end.
    ''' </summary>
    Private Function ModifySegmentBasedOnDepthsAllPointsDifferentCase(contourVal As Double, minValDepth As Single, nonMinMaxValDepth As Single, maxValDepth As Single, minMaxSeg As SegmentM, otherSeg As SegmentM,
                                                                        minMaxFrac As Double, otherFrac As Double, ByRef seg As SegmentM) As Boolean
        Dim ptCA As PointM = minMaxSeg.PointAtFraction(minMaxFrac)
        Dim ptCB As PointM = otherSeg.PointAtFraction(otherFrac)

        Dim depthAtCA As Double = Lerp(minValDepth, maxValDepth, minMaxFrac)
        Dim depthAtCB As Double
        If minMaxSeg.A.EqualXY(otherSeg.A) Then
            depthAtCB = Lerp(minValDepth, nonMinMaxValDepth, otherFrac)
        Else
            depthAtCB = Lerp(nonMinMaxValDepth, maxValDepth, otherFrac)
        End If

        If depthAtCA <= RASResults.MinWSPlotTolerance AndAlso depthAtCB <= RASResults.MinWSPlotTolerance Then
            Return False
        Else

            ' seg starts at the min-max end, so the fraction from that dry end is used as is; the
            ' ElseIf branch measures from the other end and so takes 1 - shortFrac.
            If depthAtCA <= RASResults.MinWSPlotTolerance Then
                Dim shortFrac As Double = ContourValFraction(depthAtCA, depthAtCB, RASResults.MinWSPlotTolerance)
                Dim pt As PointM = seg.PointAtFraction(shortFrac)
                seg = New SegmentM(pt.SetZ(contourVal), ptCB.SetZ(contourVal))
            ElseIf depthAtCB <= RASResults.MinWSPlotTolerance Then
                Dim shortFrac As Double = ContourValFraction(depthAtCB, depthAtCA, RASResults.MinWSPlotTolerance)
                Dim pt As PointM = seg.PointAtFraction(1.0 - shortFrac)
                seg = New SegmentM(ptCA.SetZ(contourVal), pt.SetZ(contourVal))
            Else
                'do nothing
            End If
            Return True
        End If
    End Function

    ''' <summary>
    ''' Contours one triangle. All-equal corners give nothing. Two equal corners go to
    ''' SingleElevatedDepressedCase, and the shared edge is reported when the returned segment lies
    ''' on it. With three different values, the corners are sorted into min, middle and max, and
    ''' each contour value strictly between min and max crosses the min-max edge and one of the
    ''' other two edges. Returns None except when a segment lies on the equal-valued edge.
    ''' </summary>
    Private Function WorkOnTriangle(ptA As PointM, valA As Single, depthA As Single,
                                   ptB As PointM, valB As Single, depthB As Single,
                                   ptC As PointM, valC As Single, depthC As Single) As TriangleSide

        Dim segList As List(Of SegmentM) = _contourSegmentList.Value

        ''If they are all equal then we don't need to do anything.
        If valA <> valB OrElse valA <> valC Then
            ''Handle special case: A equals B but not C
            ''Handle special case: B equals C but not A
            ''Handle special case: C equals A but not B

            If valA = valB AndAlso valA <> valC Then 'C 
                ' A and B share a value; the returned segment equals edge A-B, in either
                ' direction, only when a contour value hits that shared value exactly.
                Dim seg As SegmentM = SingleElevatedDepressedCase(ptA, ptB, valA, depthA, depthB, ptC, valC, depthC)
                If (seg.A.EqualXY(ptA) AndAlso seg.B.EqualXY(ptB)) OrElse
                   (seg.B.EqualXY(ptA) AndAlso seg.A.EqualXY(ptB)) Then
                    Return TriangleSide.AToB
                End If
            ElseIf valC = valB AndAlso valA <> valC Then  'A
                ' Rotated so the equal pair comes first: B and C match, A is the odd point, and a
                ' hit on B-C is reported as BToC.
                Dim seg As SegmentM = SingleElevatedDepressedCase(ptB, ptC, valB, depthB, depthC, ptA, valA, depthA)
                If (seg.A.EqualXY(ptB) AndAlso seg.B.EqualXY(ptC)) OrElse
                   (seg.B.EqualXY(ptB) AndAlso seg.A.EqualXY(ptC)) Then
                    Return TriangleSide.BToC
                End If
            ElseIf valC = valA AndAlso valB <> valC Then  'B
                Dim seg As SegmentM = SingleElevatedDepressedCase(ptC, ptA, valC, depthC, depthA, ptB, valB, depthB)
                If (seg.A.EqualXY(ptC) AndAlso seg.B.EqualXY(ptA)) OrElse
                   (seg.B.EqualXY(ptC) AndAlso seg.A.EqualXY(ptA)) Then
                    Return TriangleSide.CToA
                End If
            Else
                '' Handle situations where all three points have a different value
                Dim minVal As Single = Single.MaxValue
                ' Picks the extreme corners by value, with their depths and positions; with all
                ' three values distinct, each extreme ends up at a different corner.
                Dim minValDepth As Single
                Dim minValPt As PointM
                Dim maxVal As Single = Single.MinValue
                Dim maxValDepth As Single
                Dim maxValPt As PointM
                If valA < minVal Then
                    minVal = valA
                    minValDepth = depthA
                    minValPt = ptA
                End If
                If valA > maxVal Then
                    maxVal = valA
                    maxValDepth = depthA
                    maxValPt = ptA
                End If
                If valB < minVal Then
                    minVal = valB
                    minValDepth = depthB
                    minValPt = ptB
                End If
                If valB > maxVal Then
                    maxVal = valB
                    maxValDepth = depthB
                    maxValPt = ptB
                End If
                If valC < minVal Then
                    minVal = valC
                    minValDepth = depthC
                    minValPt = ptC
                End If
                If valC > maxVal Then
                    maxVal = valC
                    maxValDepth = depthC
                    maxValPt = ptC
                End If

                Dim nonMinMaxVal As Single
                Dim nonMinMaxValDepth As Single
                Dim nonMinMaxPt As PointM
                ' Finds the middle corner by elimination: whichever pair holds the extremes, the
                ' remaining point is the middle. It compares positions, so it relies on the three
                ' corners having different XY.
                If (ptA.EqualXY(maxValPt) AndAlso ptB.EqualXY(minValPt)) OrElse
                    (ptB.EqualXY(maxValPt) AndAlso ptA.EqualXY(minValPt)) Then
                    nonMinMaxVal = valC
                    nonMinMaxValDepth = depthC
                    nonMinMaxPt = ptC
                ElseIf (ptB.EqualXY(maxValPt) AndAlso ptC.EqualXY(minValPt)) OrElse
                    (ptC.EqualXY(maxValPt) AndAlso ptB.EqualXY(minValPt)) Then
                    nonMinMaxVal = valA
                    nonMinMaxValDepth = depthA
                    nonMinMaxPt = ptA
                Else
                    nonMinMaxVal = valB
                    nonMinMaxValDepth = depthB
                    nonMinMaxPt = ptB
                End If

                Dim seg As SegmentM
                Dim segMaxMin As SegmentM = SegmentM.NullSegment
                Dim segMaxNonMinMax As SegmentM = SegmentM.NullSegment
                Dim segMinNonMinMax As SegmentM = SegmentM.NullSegment
                ' With interval 1 and A 0.5, B 2.3, C 1.2, min is A, max is B and middle is C, and
                ' cv runs 0, 1, 2. 0 is below min and skipped. 1 lies in (0.5, 1.2], so it cuts
                ' A-B at 0.5/1.8 = 0.278 and A-C at 0.5/0.7 = 0.714. 2 lies in (1.2, 2.3), so it
                ' cuts A-B at 1.5/1.8 = 0.833 and C-B at 0.8/1.1 = 0.727.
                For cv As Double = Math.Floor(minVal / _contourInterval) * _contourInterval To maxVal Step _contourInterval
                    If cv >= minVal AndAlso cv <= maxVal Then
                        ' cv equal to min or max would touch a single corner and is skipped; cv
                        ' equal to the middle value is taken here and ends exactly on the middle
                        ' corner.
                        If cv > minVal AndAlso cv <= nonMinMaxVal Then
                            'create a contour segment
                            Dim fracMaxMin As Double = ContourValFraction(minVal, maxVal, cv)
                            ' Edges are built only once per triangle, on the first contour value
                            ' that needs them. segMaxNonMinMax runs from min to middle, not from
                            ' max to middle.
                            If segMaxMin.IsNull Then segMaxMin = New SegmentM(minValPt, maxValPt)
                            Dim ptMaxMin As PointM = segMaxMin.PointAtFraction(fracMaxMin)

                            Dim fracMinNonMinMax As Double = ContourValFraction(minVal, nonMinMaxVal, cv)
                            If segMaxNonMinMax.IsNull Then segMaxNonMinMax = New SegmentM(minValPt, nonMinMaxPt)
                            Dim ptMinNonMinMax As PointM = segMaxNonMinMax.PointAtFraction(fracMinNonMinMax)

                            seg = New SegmentM(ptMaxMin.SetZ(cv), ptMinNonMinMax.SetZ(cv))

                            If ModifySegmentBasedOnDepthsAllPointsDifferentCase(cv, minValDepth, nonMinMaxValDepth, maxValDepth, segMaxMin, segMaxNonMinMax, fracMaxMin, fracMinNonMinMax, seg) Then
                                segList.Add(seg)
                            End If

                        ElseIf cv > nonMinMaxVal AndAlso cv < maxVal Then
                            'create a contour segment
                            Dim fracMaxMin As Double = ContourValFraction(minVal, maxVal, cv)
                            If segMaxMin.IsNull Then segMaxMin = New SegmentM(minValPt, maxValPt)
                            Dim ptMaxMin As PointM = segMaxMin.PointAtFraction(fracMaxMin)

                            Dim fracNonMinMaxMin As Double = ContourValFraction(nonMinMaxVal, maxVal, cv)
                            ' segMinNonMinMax runs from middle to max, so its fraction is measured
                            ' from the middle value.
                            If segMinNonMinMax.IsNull Then segMinNonMinMax = New SegmentM(nonMinMaxPt, maxValPt)
                            Dim ptNonminMaxMax As PointM = segMinNonMinMax.PointAtFraction(fracNonMinMaxMin)

                            seg = New SegmentM(ptMaxMin.SetZ(cv), ptNonminMaxMax.SetZ(cv))

                            If ModifySegmentBasedOnDepthsAllPointsDifferentCase(cv, minValDepth, nonMinMaxValDepth, maxValDepth, segMaxMin, segMinNonMinMax, fracMaxMin, fracNonMinMaxMin, seg) Then
                                segList.Add(seg)
                            End If

                        End If
                    End If
                Next
            End If
        End If

        Return TriangleSide.None
    End Function

    ''' <summary>
    ''' Worker function to work on an enitre render block of a terrain.  This function will call into the private WorkOnTriangle function
    ''' for the triangles of each render block to handle the creation of contour segments.
    ''' </summary>
    ''' <param name="raster"></param>
    ''' <param name="values"></param>
    ''' <param name="depthValues"></param>
    Public Sub WorkOnRenderBlocksForTile(ByVal raster As RasterM, ByVal values() As Single, ByVal depthValues() As Single)
        ' Contours one tile. values and depthValues are row-major arrays of raster.Rows x
        ' raster.Cols, read with the same index. Segments go to the calling thread's own list, so
        ' different tiles can be processed on separate threads. A block is skipped if no corner
        ' depth is above RASResults.MinWSPlotTolerance or if fewer than three corner values are
        ' valid.
        If Not _factoryRunning Then Throw New Exception("Start the factory through StartFactory before commencing work")

        Dim rows As Integer = raster.Rows
        Dim cols As Integer = raster.Cols

        Dim blockPoints As New PointMs


        ''A hashset will be used to avoid processing a lower cell (pt C and pt D on renderblockpoints in WorkOnBlock function)
        ''when the cell above (pt A and pt B) had a special case
        Dim specialCasePoints As New HashSet(Of Integer)

        ' Each block joins the cell at (row, col) with its right, lower and lower-right
        ' neighbours, so the last row and column start no block.
        For rowCtr As Integer = 0 To rows - 2
            For colCtr As Integer = 0 To cols - 2

                ''Get the index to all 4 points in the value array
                Dim i1 As Integer = colCtr + rowCtr * cols

                ' specialCasePoints holds blocks whose shared edge already produced a contour
                ' segment in an earlier block; the whole block is skipped, not just the shared
                ' edge.
                If specialCasePoints.Contains(i1) Then
                    Continue For
                End If

                If i1 - rowCtr = 22753 Then
                    Console.WriteLine()
                End If

                ''Creates the special render block point A, and its associated value
                Dim valPtA As Single = values(i1)
                ' B is one to the right (i1+1), D is one row down (i1+cols), and C is diagonally
                ' down-right (i1+cols+1).
                Dim valPtB As Single = values(i1 + 1)
                Dim valPtC As Single = values(i1 + cols + 1)
                Dim valPtD As Single = values(i1 + cols)

                Dim depthPtA As Single = depthValues(i1)
                Dim depthPtB As Single = depthValues(i1 + 1)
                Dim depthPtC As Single = depthValues(i1 + cols + 1)
                Dim depthPtD As Single = depthValues(i1 + cols)

                ''Make sure that at least one has water in it.
                Dim wetCnt As Integer = 0
                ' Depths of all four corners are counted, including corners whose value is noData.
                If depthPtA > RASResults.MinWSPlotTolerance Then wetCnt += 1
                If depthPtB > RASResults.MinWSPlotTolerance Then wetCnt += 1
                If depthPtC > RASResults.MinWSPlotTolerance Then wetCnt += 1
                If depthPtD > RASResults.MinWSPlotTolerance Then wetCnt += 1
                If wetCnt = 0 Then
                    Continue For
                End If

                Dim nValidQuadrilateralPoints As Integer = 0
                If valPtA <> _noData Then nValidQuadrilateralPoints += 1
                If valPtB <> _noData Then nValidQuadrilateralPoints += 1
                If valPtC <> _noData Then nValidQuadrilateralPoints += 1
                If valPtD <> _noData Then nValidQuadrilateralPoints += 1

                ' Blocks with fewer than three valid corners fall through both branches and
                ' produce nothing.
                If nValidQuadrilateralPoints = 4 Then
                    ''We are in the middle of the raster with no nodata values 
                    ''to complect our life.

                    Dim midVal As Single = CSng((valPtA + valPtB + valPtC + valPtD) * 0.25)
                    ' With four valid corners, E takes the mean value and depth of A to D, and the
                    ' block is fanned into triangles ABE, BCE, CDE and DAE.
                    Dim midDepth As Single = CSng((depthPtA + depthPtB + depthPtC + depthPtD) * 0.25)

                    Dim ptA As PointM = RenderBlockPointA(raster, rowCtr, colCtr)
                    Dim ptB As PointM = RenderBlockPointB(raster, rowCtr, colCtr)
                    Dim ptC As PointM = RenderBlockPointC(raster, rowCtr, colCtr)
                    Dim ptD As PointM = RenderBlockPointD(raster, rowCtr, colCtr)
                    Dim ptE As PointM = RenderBlockPointE(raster, rowCtr, colCtr)

                    Dim ab As TriangleSide = TriangleSide.None
                    Dim bc As TriangleSide = TriangleSide.None
                    Dim cd As TriangleSide = TriangleSide.None

                    ' Each later triangle is skipped when an earlier one returned the side the two
                    ' share. BToC of ABE is edge B-E, shared with BCE, and so on round the block,
                    ' while CToA of ABE is E-A, shared with DAE. This keeps a contour lying
                    ' exactly on an internal edge from being added twice.
                    ab = WorkOnTriangle(ptA, valPtA, depthPtA, ptB, valPtB, depthPtB, ptE, midVal, midDepth)
                    If ab <> TriangleSide.BToC Then bc = WorkOnTriangle(ptB, valPtB, depthPtB, ptC, valPtC, depthPtC, ptE, midVal, midDepth)
                    If bc <> TriangleSide.BToC Then cd = WorkOnTriangle(ptC, valPtC, depthPtC, ptD, valPtD, depthPtD, ptE, midVal, midDepth)
                    If cd <> TriangleSide.BToC AndAlso ab <> TriangleSide.CToA Then WorkOnTriangle(ptD, valPtD, depthPtD, ptA, valPtA, depthPtA, ptE, midVal, midDepth)

                    '' We don't want to process the pt C and pt D on the next row on 90% of the cases when bc gets processed, because they will get processed twice.
                    '' We know we don't have to process the next two values when the following case is present:
                    If (bc = TriangleSide.AToB AndAlso i1 <> colCtr) OrElse (cd = TriangleSide.AToB) Then
                        ' An AToB from BCE is the block's right edge B-C, shared with the next
                        ' block in the row (i1+1). An AToB from CDE is the bottom edge C-D, shared
                        ' with the block below (i1+cols). If both happen, only the right neighbour
                        ' is recorded. The right-edge case is not used in the first row, where i1
                        ' equals colCtr.
                        If bc = TriangleSide.AToB AndAlso i1 <> colCtr Then
                            specialCasePoints.Add(i1 + 1)
                        Else
                            specialCasePoints.Add(i1 + cols)
                        End If
                    End If

                ElseIf nValidQuadrilateralPoints = 3 Then

                    'A triangle is present.   Even though there are five points in this render block, we will handle this as a four point block
                    'with the missing value getting the average value of the other points

                    Dim valPt As Single = 0
                    ' With three valid corners, E takes the mean of the three valid values and
                    ' depths, and only the triangles with no noData corner are contoured.
                    Dim valDepth As Single = 0
                    If valPtA <> _noData Then
                        valPt += valPtA
                        valDepth += depthPtA
                    End If
                    If valPtB <> _noData Then
                        valPt += valPtB
                        valDepth += depthPtB
                    End If
                    If valPtC <> _noData Then
                        valPt += valPtC
                        valDepth += depthPtC
                    End If
                    If valPtD <> _noData Then
                        valPt += valPtD
                        valDepth += depthPtD
                    End If
                    valPt /= 3.0
                    valDepth /= 3.0

                    Dim ptA As PointM = RenderBlockPointA(raster, rowCtr, colCtr)
                    Dim ptB As PointM = RenderBlockPointB(raster, rowCtr, colCtr)
                    Dim ptC As PointM = RenderBlockPointC(raster, rowCtr, colCtr)
                    Dim ptD As PointM = RenderBlockPointD(raster, rowCtr, colCtr)
                    Dim ptE As PointM = RenderBlockPointE(raster, rowCtr, colCtr)

                    ' With A missing, only BCE and CDE remain, sharing C-E; the same edge rules as
                    ' the four-corner case decide which neighbour to skip.
                    If valPtA = _noData Then
                        Dim bc As TriangleSide = WorkOnTriangle(ptB, valPtB, depthPtB, ptC, valPtC, depthPtC, ptE, valPt, valDepth)
                        Dim cd As TriangleSide = TriangleSide.None
                        If bc <> TriangleSide.BToC Then cd = WorkOnTriangle(ptC, valPtC, depthPtC, ptD, valPtD, depthPtD, ptE, valPt, valDepth)
                        If (bc = TriangleSide.AToB AndAlso i1 <> colCtr) OrElse (cd = TriangleSide.AToB) Then
                            If bc = TriangleSide.AToB AndAlso i1 <> colCtr Then
                                specialCasePoints.Add(i1 + 1)
                            Else
                                specialCasePoints.Add(i1 + cols)
                            End If
                        End If
                    ElseIf valPtB = _noData Then
                        ' With B missing, CDE and DAE remain, sharing D-E; only a contour on C-D
                        ' marks the block below.
                        Dim cd As TriangleSide = WorkOnTriangle(ptC, valPtC, depthPtC, ptD, valPtD, depthPtD, ptE, valPt, valDepth)
                        If cd <> TriangleSide.BToC Then WorkOnTriangle(ptD, valPtD, depthPtD, ptA, valPtA, depthPtA, ptE, valPt, valDepth)
                        If cd = TriangleSide.AToB Then
                            specialCasePoints.Add(i1 + cols)
                        End If
                    ElseIf valPtC = _noData Then
                        ' With C missing, ABE and DAE remain, sharing E-A, which is CToA of ABE.
                        Dim da As TriangleSide = WorkOnTriangle(ptA, valPtA, depthPtA, ptB, valPtB, depthPtB, ptE, valPt, valDepth)
                        If da <> TriangleSide.CToA Then WorkOnTriangle(ptD, valPtD, depthPtD, ptA, valPtA, depthPtA, ptE, valPt, valDepth)
                    ElseIf valPtD = _noData Then
                        ' With D missing, ABE and BCE remain, sharing B-E; only a contour on B-C
                        ' marks the block to the right.
                        Dim da As TriangleSide = WorkOnTriangle(ptA, valPtA, depthPtA, ptB, valPtB, depthPtB, ptE, valPt, valDepth)
                        Dim bc As TriangleSide = TriangleSide.None
                        If da <> TriangleSide.BToC Then bc = WorkOnTriangle(ptB, valPtB, depthPtB, ptC, valPtC, depthPtC, ptE, valPt, valDepth)
                        If bc = TriangleSide.AToB AndAlso i1 <> colCtr Then
                            specialCasePoints.Add(i1 + 1)
                        End If
                    End If
                End If
            Next
        Next
    End Sub

End Class
