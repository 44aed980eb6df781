' Spatial queries, value transfer and export routines for the 2D finite-volume mesh, all reading
' the same _cells, Faces, FacePoints and _perimeter data. Point and line queries first narrow
' candidates through the cell and face spatial indexes held by SharedData, then test exact
' geometry. The value routines move data between cells, faces and facepoints, treating -9999 as
' no-data and fitting a PlanarRegressionZ through whatever valid neighbours remain. The export
' routines turn the mesh into map layers, a terrain TIN or an HDF currency check. FaceNormal reads
' an array that only EnsureFaceNormals fills, so that call must come first.
Imports System.Drawing
Imports RasMapperLib.Mesh
Imports H5Assist
Imports RasMapperLib.TinHelpers

Partial Public Class MeshFV2D
    Inherits Feature

    ''' <summary>
    ''' Snaps pt onto the perimeter, then searches only the indexed faces near that snapped point
    ''' for perimeter faces, keeping the one whose polyline lies closest. Returns -1 when no
    ''' perimeter face is near the snapped point, with ptOnPoly still set.
    ''' </summary>
    Private Function NearestPerimeterFace(pt As PointM, ByRef ptOnPoly As PointOnPolyline) As Integer
        ptOnPoly = Perimeter.NearestPointOnPolyline(pt, 0)
        Dim sIdx = SharedData.GetMeshFaceSpatialIndex(Me)
        Dim bestPerimFace = -1
        Dim bestDist = Double.MaxValue
        For Each f In sIdx.GetElements(ptOnPoly.PointM)
            If Not FaceIsPerimeter(f) Then Continue For
            Dim pLine = FacePolyline(f)
            Dim fDist As Double = 0
            pLine.NearestPointOnPolyline(ptOnPoly.PointM, fDist)

            If fDist < bestDist Then
                bestDist = fDist
                bestPerimFace = f

                ' A distance under 1e-6 means the snapped point lies on this face, so no later
                ' candidate can beat it.
                If fDist < 0.000001F Then
                    Exit For
                End If

            End If
        Next
        Return bestPerimFace
    End Function

    ''' <summary>
    ''' Stations of each segment's ranges are shifted by the summed length of the earlier segments.
    ''' With segments of length 10 and 5, a range 2..4 on the second segment becomes 12..14 along
    ''' the whole polyline.
    ''' </summary>
    Public Function CellsUnderPolyline(polyline As Polyline, Optional mergeSplitSegments As Boolean = True) As List(Of ProfileCellRange)
        Dim results As New List(Of ProfileCellRange)
        Dim priorLength As Double = 0
        For i = 0 To polyline.SegmentCount - 1
            Dim seg = polyline.Segment(i)
            Dim c2 = CellsUnderSegment(seg)
            For Each rng In c2
                Dim existsIdx = -1
                For k = 0 To results.Count - 1
                    If results(k).Cell = rng.Cell Then
                        existsIdx = -1
                        Exit For
                    End If
                Next
                rng.StationStart += priorLength
                rng.StationEnd += priorLength
                If existsIdx = -1 Then
                    results.Add(rng)
                Else
                    Dim crng = results(existsIdx)
                    crng.StationStart = Math.Min(crng.StationStart, rng.StationStart)
                    crng.StationStart = Math.Max(crng.StationEnd, rng.StationEnd)
                    results(existsIdx) = crng
                End If
            Next
            priorLength += seg.Length
        Next
        ' Sorting by start station puts runs of the same cell next to each other, which the merge
        ' pass below depends on.
        results.Sort(AddressOf ProfileCellRange.CompareStationStart)

        ' Collapses consecutive entries for one cell into a single range from the first start to
        ' the last end. Cell 7 at 0..10 followed by cell 7 at 10..15 becomes cell 7 at 0..15. A
        ' cell that recurs after a different cell stays as a separate entry.
        If mergeSplitSegments Then
            Dim results2 As New List(Of ProfileCellRange)
            Dim runningStart As Double = Double.NaN
            Dim runningCellId As Integer = -1
            For i = 0 To results.Count - 1
                Dim a = results(i)
                If a.Cell = runningCellId Then
                    ' The run starts at the first entry of the repeated cell, which is the
                    ' previous row, not the current one.
                    If Double.IsNaN(runningStart) Then
                        runningStart = results(i - 1).StationStart
                    End If
                Else
                    ' A run just ended, so its placeholder entry in results2 is replaced by the
                    ' widened range.
                    If Not Double.IsNaN(runningStart) Then
                        Dim stationEnd = results(i - 1).StationEnd
                        results2(results2.Count - 1) = New ProfileCellRange(runningCellId, runningStart, stationEnd)
                        runningStart = Double.NaN
                    End If
                    results2.Add(a)
                    runningCellId = a.Cell
                End If
            Next
            ' A run still open at the end of the list closes at the last entry's end station.
            If Not Double.IsNaN(runningStart) Then
                results2(results2.Count - 1) = New ProfileCellRange(runningCellId, runningStart, results.Last.StationEnd)
            End If

            results = results2
        End If

        Return results
    End Function

    ''' <summary>
    ''' Returns the first candidate cell whose polygon contains pt, or -1 when none does, such as
    ''' for points outside the mesh.
    ''' </summary>
    Public Function GetCell(pt As PointM) As Integer
        Dim possCells = SharedData.GetMeshCellSpatialIndex(Me).GetElements(pt.X, pt.Y)

        For Each pc In possCells
            If CellPolygon(pc).Contains(pt) Then Return pc
        Next
        Return -1 ' not found
    End Function

    ''' <summary>
    ''' Stations run from 0 at segment.A to segment.Length at segment.B. Candidates that contain
    ''' neither endpoint and have no crossings add nothing.
    ''' </summary>
    Public Function CellsUnderSegment(segment As SegmentM) As List(Of ProfileCellRange)
        Dim possCells = SharedData.GetMeshCellSpatialIndex(Me).GetElements(segment)

        Dim results As New List(Of ProfileCellRange)
        For Each pc In possCells
            Dim poly = CellPolygon(pc)
            Dim aCont = poly.Contains(segment.A)
            Dim bCont = poly.Contains(segment.B)
            ' Both endpoints inside the cell means the whole segment is taken as lying in that
            ' cell.
            If aCont And bCont Then
                results.Add(New ProfileCellRange(pc, 0, segment.Length))
            Else
                ' The smallest and largest BFraction among the crossings bound the part of the
                ' segment inside the polygon. With length 20, A inside and a crossing at 0.4, the
                ' range is 0..8. With neither end inside and crossings at 0.25 and 0.75, the range
                ' is 5..15.
                Dim ints = poly.GetLineIntersectionMulti(segment)
                If ints IsNot Nothing AndAlso ints.Count > 0 Then
                    Dim minFrac = ints(0).BFraction
                    Dim maxFrac = ints(0).BFraction
                    For k As Integer = 1 To ints.Count - 1
                        minFrac = Math.Min(minFrac, ints(k).BFraction)
                        maxFrac = Math.Max(maxFrac, ints(k).BFraction)
                    Next
                    Dim lngth = segment.Length
                    If aCont Then
                        results.Add(New ProfileCellRange(pc, 0, lngth * maxFrac))
                    ElseIf bCont Then
                        results.Add(New ProfileCellRange(pc, lngth * minFrac, lngth))
                    Else
                        results.Add(New ProfileCellRange(pc, lngth * minFrac, lngth * maxFrac))
                    End If
                End If
            End If
        Next
        results.Sort(AddressOf ProfileCellRange.CompareStationStart)

        Return results
    End Function

    ''' <summary>
    ''' Collects cellA and cellB from every listed face and removes duplicates. A -1 cell index on
    ''' any face passes through as its own entry.
    ''' </summary>
    Public Function UniqueCellsAroundFaces(uniqueFaces As List(Of Integer)) As List(Of Integer)
        Return (From f In uniqueFaces Select Faces(f).cellA).Concat(From f In uniqueFaces Select Faces(f).cellB).Distinct().ToList()
    End Function

    ''' <summary>
    ''' Clears pts first so a caller can reuse one buffer. The result runs from fpA, through the
    ''' face's internal points in order, to fpB.
    ''' </summary>
    Public Sub PointsOnFace(f As Integer,
                            pts As PointMs)
        pts.Clear()
        With Faces(f)
            pts.Add(New PointM(FacePoints(.fpA).Point))
            If .InternalPoints IsNot Nothing Then
                pts.AddRange(.InternalPoints)
            End If
            pts.Add(New PointM(FacePoints(.fpB).Point))
        End With
    End Sub

    Public Function PointsOnFace(f As Integer) As PointMs
        Dim pts As New PointMs
        PointsOnFace(f, pts)
        Return pts
    End Function

    ''' <summary>
    ''' Gives the part of the face from fpA up to the midside point. It uses internal points with
    ''' index below mPt.SegmentIndex. With three internal points and SegmentIndex 1, the result is
    ''' fpA, ip0, midside. The midside point gets only X and Y.
    ''' </summary>
    Public Sub PointsOnFaceBeforeMidside(face As Face,
                                         mPt As FaceMidside,
                                         pts As PointMs)
        pts.Clear()
        pts.Add(New PointM(FacePoints(face.fpA).Point))
        If face.InternalPoints IsNot Nothing Then
            For i = 0 To mPt.SegmentIndex - 1
                pts.Add(face.InternalPoints(i))
            Next
        End If
        pts.Add(New PointM(mPt.Point.X, mPt.Point.Y))
    End Sub

    ''' <summary>
    ''' The mirror of PointsOnFaceBeforeMidside, so the two lists share the midside point as their
    ''' joint. With three internal points and SegmentIndex 1, the result is midside, ip1, ip2, fpB.
    ''' </summary>
    Public Sub PointsOnFaceAfterMidside(face As Face,
                                        mPt As FaceMidside,
                                        pts As PointMs)
        pts.Clear()
        pts.Add(New PointM(mPt.Point.X, mPt.Point.Y))
        If face.InternalPoints IsNot Nothing Then
            For i = mPt.SegmentIndex To face.InternalPoints.Count - 1
                pts.Add(face.InternalPoints(i))
            Next
        End If
        pts.Add(New PointM(FacePoints(face.fpB).Point))
    End Sub

    ''' <summary>
    ''' Linear scan over the cell's own faces by polyline distance. For a cell with no faces it
    ''' returns -1 and leaves fDistance at Double.MaxValue.
    ''' </summary>
    Public Function NearestFaceInCell(c As Integer,
                                      point As PointM,
                                      Optional ByRef fDistance As Double = Double.NaN) As Integer
        Dim cLoc = _cells(c)
        Dim bestFace As Integer = -1
        fDistance = Double.MaxValue
        For Each f In cLoc.Faces
            Dim pline = FacePolyline(f)
            Dim fDist = pline.DistanceToPoint(point)
            If bestFace = -1 OrElse fDist < fDistance Then
                bestFace = f
                fDistance = fDist
            End If
        Next
        Return bestFace
    End Function

    Public Function ComputePerimeterSpatialIndex() As DistinctSpatialIndex
        Return DistinctSpatialIndex.CreateSegmentIndex(_perimeter)
    End Function

    ''' <summary>
    ''' Built lazily, once. Each normal is the face segment's perpendicular unit vector negated and
    ''' stored as Single. Once the array exists, later calls leave it unchanged.
    ''' </summary>
    Public Sub EnsureFaceNormals()
        If _faceNormal Is Nothing Then
            ReDim _faceNormal(Faces.Count - 1)
            For iFace = 0 To Faces.Count - 1
                Dim fNorm = FaceSegment(iFace).PerpendicularUnitVector
                _faceNormal(iFace) = New Vector2D()
                _faceNormal(iFace).X = CSng(-fNorm.X)
                _faceNormal(iFace).Y = CSng(-fNorm.Y)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Reads the cache directly, so EnsureFaceNormals must already have run.
    ''' </summary>
    Public Function FaceNormal(f As Integer) As Vector2D
        Return _faceNormal(f)
    End Function

    ''' <summary>
    ''' Fits a plane through the valid face values, each placed at the point the caller's delegate
    ''' returns for that face. The solved value comes from the regression built on the cell point.
    ''' Faces holding -9999 are ignored, and a cell with no valid face returns -9999.
    ''' </summary>
    Public Function GetCellValueFromFaces(cIdx As Integer,
                                          faceValues As Single(),
                                          GetFaceApplicationPoint As Func(Of Integer, Point2Double)) As Single
        Dim cLoc = _cells(cIdx)
        Dim rg As New PlanarRegressionZ(cLoc.Point)
        For Each f In cLoc.Faces
            Dim fv = faceValues(f)
            If fv = -9999 Then
                Continue For
            End If
            rg.Add(GetFaceApplicationPoint(f), fv)
        Next

        If rg.Count = 0 Then
            Return -9999
        End If

        Return CSng(rg.SolveZ())
    End Function

    ''' <summary>
    ''' Same fit, but each face stores one value per side. The cell takes ValueA when it is the
    ''' face's cellA, and ValueB otherwise.
    ''' </summary>
    Public Function GetCellValueFromFaces(cidx As Integer, faceValues As FaceValues(), GetFaceApplicationPoint As Func(Of Integer, Point2Double)) As Single
        Dim cLoc = _cells(cidx)
        Dim rg As New PlanarRegressionZ(cLoc.Point)
        For Each f In cLoc.Faces
            Dim fLoc = Faces(f)
            Dim fv As Single
            If cidx = fLoc.cellA Then
                fv = faceValues(f).ValueA
            Else
                fv = faceValues(f).ValueB
            End If
            If fv = -9999 Then
                Continue For
            End If
            rg.Add(GetFaceApplicationPoint(f), fv)
        Next

        If rg.Count = 0 Then
            Return -9999
        End If

        Return CSng(rg.SolveZ())

    End Function

    ''' <summary>
    ''' The facepoint counterpart of GetCellValueFromFaces. It fits the faces meeting at the
    ''' facepoint, and returns -9999 when all of them are no-data.
    ''' </summary>
    Public Function GetFacepointValueFromFaces(fpIdx As Integer,
                                               faceValues As Single(),
                                               GetFaceApplicationPoint As Func(Of Integer, Point2Double)) As Single
        Dim fpLoc = FacePoints(fpIdx)
        Dim rg As New PlanarRegressionZ(fpLoc.Point)
        For Each f In fpLoc.Faces
            Dim fv = faceValues(f)
            If fv = -9999 Then
                Continue For
            End If
            rg.Add(GetFaceApplicationPoint(f), fv)
        Next

        If rg.Count = 0 Then
            Return -9999
        End If

        Return CSng(rg.SolveZ())
    End Function

    ''' <summary>
    ''' Takes one facepoint per face of the cell, chosen by GetFPNext relative to this cell. The fit
    ''' uses the facepoint positions themselves and skips -9999 values.
    ''' </summary>
    Public Function GetCellValueFromFacePoints(cidx As Integer, fpValues As Single()) As Single
        Dim cLoc = _cells(cidx)
        Dim rg As New PlanarRegressionZ(cLoc.Point)
        For Each f In cLoc.Faces
            Dim fpIdx = Faces(f).GetFPNext(cidx)
            Dim fv = fpValues(fpIdx)
            If fv = -9999 Then
                Continue For
            End If
            Dim fpLoc = FacePoints(fpIdx)
            rg.Add(fpLoc.Point, fv)
        Next

        If rg.Count = 0 Then
            Return -9999
        End If

        Return CSng(rg.SolveZ())
    End Function

    ''' <summary>
    ''' Averages the two adjacent cell values, falling back to whichever one is valid. For 2 and 4
    ''' it gives 3, and for -9999 and 4 it gives 4. When both are -9999 it returns -9999. Both cellA
    ''' and cellB must be valid indexes into cellValues.
    ''' </summary>
    Public Function GetFaceValueFromCells(fIdx As Integer,
                                          cellValues As Single()) As Single
        Dim faceLoc = Faces(fIdx)
        Dim cAidx = faceLoc.cellA
        Dim cBidx = faceLoc.cellB
        Dim vA = cellValues(cAidx)
        Dim vB = cellValues(cBidx)
        If vA = -9999 Then Return vB
        If vB = -9999 Then Return vA
        Return (vA + vB) / 2
    End Function

    ''' <summary>
    ''' Reorders global facepoint values into the cell's face order. Slot i holds the value of the
    ''' facepoint that GetFPPrev gives for the cell's i-th face.
    ''' </summary>
    Public Function GetFPLocalValues(cIdx As Integer,
                                     fpGlobalValues As Single()) As Single()
        Dim cLoc = _cells(cIdx)
        Dim fpValues(cLoc.Faces.Count - 1) As Single
        For iff = 0 To fpValues.Count - 1
            Dim iFc = cLoc.Faces(iff)
            Dim fpG = Faces(iFc).GetFPPrev(cIdx)

            fpValues(iff) = fpGlobalValues(fpG)
        Next
        Return fpValues
    End Function

    Public Function GetFPLocalValues(cIdx As Integer,
                                     fpGlobalValues As Vector2D()) As Vector2D()
        Dim cLoc = _cells(cIdx)
        Dim fpValues(cLoc.Faces.Count - 1) As Vector2D
        For iff = 0 To fpValues.Count - 1
            Dim iFc = cLoc.Faces(iff)
            Dim fpG = Faces(iFc).GetFPPrev(cIdx)

            fpValues(iff) = fpGlobalValues(fpG)
        Next
        Return fpValues
    End Function

    ''' <summary>
    ''' Each facepoint carries one value per attached face, in the order of that facepoint's Faces
    ''' list. If facepoint 12 has faces [3, 8, 5] and the cell's face is 8, the value read is
    ''' fpValuesPerCell(12)(1).
    ''' </summary>
    Public Function GetFPLocalValues(cIdx As Integer,
                                     fpValuesPerCell As Single()()) As Single()
        Dim cLoc = _cells(cIdx)
        Dim fpValues(cLoc.Faces.Count - 1) As Single
        For iff = 0 To fpValues.Count - 1
            Dim iFc = cLoc.Faces(iff)
            Dim fpG = Faces(iFc).GetFPPrev(cIdx)

            fpValues(iff) = fpValuesPerCell(fpG)(FacePoints(fpG).Faces.IndexOf(iFc))
        Next
        Return fpValues
    End Function

    ''' <summary>
    ''' Runs only when a RasMapper instance is attached. Each layer replaces any existing layer of
    ''' the same name in MapLayersGroup. The three TIN layers are added unchecked, and the perimeter
    ''' layer is added only when ExportPerimeterLayer returns one.
    ''' </summary>
    Public Sub DebugExportAll()
        If SharedData.RasMapper IsNot Nothing Then
            Dim fLayer As FeatureLayer
            Dim layerName As String

            layerName = "Graph Nodes (No virtual)"
            Dim mapper As RASMapper = SharedData.RasMapper
            fLayer = ExportNodeLayer(layerName)
            If mapper.MapLayersGroup.Nodes.ContainsKey(layerName) Then
                mapper.MapLayersGroup.Nodes.RemoveByKey(layerName)
            End If
            mapper.MapLayersGroup.Nodes.Add(fLayer)
            fLayer.Checked = True

            layerName = "Graph Edges"
            fLayer = ExportEdgeLayer(layerName)
            If mapper.MapLayersGroup.Nodes.ContainsKey(layerName) Then
                mapper.MapLayersGroup.Nodes.RemoveByKey(layerName)
            End If
            mapper.MapLayersGroup.Nodes.Add(fLayer)
            fLayer.Checked = True

            layerName = "Mesh Perimeter"
            fLayer = ExportPerimeterLayer(layerName)
            If fLayer IsNot Nothing Then
                If mapper.MapLayersGroup.Nodes.ContainsKey(layerName) Then
                    mapper.MapLayersGroup.Nodes.RemoveByKey(layerName)
                End If
                mapper.MapLayersGroup.Nodes.Add(fLayer)
                fLayer.Checked = True
            End If

            layerName = "Mesh FacePoints"
            fLayer = ExportFacePointLayer(layerName)
            If mapper.MapLayersGroup.Nodes.ContainsKey(layerName) Then
                mapper.MapLayersGroup.Nodes.RemoveByKey(layerName)
            End If
            mapper.MapLayersGroup.Nodes.Add(fLayer)
            fLayer.Checked = True

            layerName = "Mesh Faces"
            fLayer = ExportFaceLayer(layerName)
            If mapper.MapLayersGroup.Nodes.ContainsKey(layerName) Then
                mapper.MapLayersGroup.Nodes.RemoveByKey(layerName)
            End If
            mapper.MapLayersGroup.Nodes.Add(fLayer)
            fLayer.Checked = True

            layerName = "Mesh TIN"
            fLayer = ExportMeshTINLayer(layerName)
            If mapper.MapLayersGroup.Nodes.ContainsKey(layerName) Then
                mapper.MapLayersGroup.Nodes.RemoveByKey(layerName)
            End If
            mapper.MapLayersGroup.Nodes.Add(fLayer)
            fLayer.Checked = False

            layerName = "Perimeter TIN"
            fLayer = ExportPerimTINLayer(layerName)
            If mapper.MapLayersGroup.Nodes.ContainsKey(layerName) Then
                mapper.MapLayersGroup.Nodes.RemoveByKey(layerName)
            End If
            mapper.MapLayersGroup.Nodes.Add(fLayer)
            fLayer.Checked = False

            layerName = "Merged TIN (experimental)"
            fLayer = ExportMergedTINLayer(layerName)
            If mapper.MapLayersGroup.Nodes.ContainsKey(layerName) Then
                mapper.MapLayersGroup.Nodes.RemoveByKey(layerName)
            End If
            mapper.MapLayersGroup.Nodes.Add(fLayer)
            fLayer.Checked = False
        End If
    End Sub

    Public Function ExportPerimTINLayer(name As String) As FeatureLayer
        Dim perimTin = GetPerimeterTin(_perimeter)
        Return ExportTINLayer(name, perimTin)
    End Function

    ''' <summary>
    ''' Triangulates the cell centres of every cell with more than one face, with the perimeter
    ''' passed to ComputeTIN and 1e-6 as the factory tolerance.
    ''' </summary>
    Public Function ExportMergedTINLayer(name As String) As FeatureLayer
        Dim tolIncrem = 0.000001
        Dim trf As New DelaunayTINFactory(tolIncrem)
        Dim featurePts As New PointMs
        For Each c In _cells
            If c.Faces IsNot Nothing AndAlso
                c.Faces.Count > 1 Then
                featurePts.Add(New PointM(c.Point))
            End If
        Next
        Dim fullExtent = _perimeter.GetExtent()
        Dim allPts = featurePts
        Dim mergedTin = trf.ComputeTIN(_perimeter,
                                 Nothing, featurePts,
                                 Nothing, False, Double.NaN,
                                 Nothing, Nothing, Nothing, Nothing, Double.NaN)

        Return ExportTINLayer(name, mergedTin)
    End Function

    ''' <summary>
    ''' Uses the same cell-centre selection as ExportMergedTINLayer but builds the TIN through
    ''' GetValidateMeshTIN over _extent. The empty lambda discards progress reports.
    ''' </summary>
    Public Function ExportMeshTINLayer(name As String) As FeatureLayer
        Dim featurePts As New PointMs
        For Each c In _cells
            If c.Faces IsNot Nothing AndAlso
                c.Faces.Count > 1 Then
                featurePts.Add(New PointM(c.Point))
            End If
        Next
        Dim fullExtent = _perimeter.GetExtent()
        Dim allPts = featurePts
        Dim meshTin As DevelopmentTin = Nothing
        GetValidateMeshTIN(featurePts, meshTin, _extent, Sub(pct)
                                                         End Sub)

        Return ExportTINLayer(name, meshTin)
    End Function

    ''' <summary>
    ''' The layer shows the TIN produced by MakeTinWithDeletedTris, drawn with a black pen, the
    ''' default polygon fill and pink circles at vertices.
    ''' </summary>
    Private Function ExportTINLayer(name As String, devTin As DevelopmentTin) As FeatureLayer
        Dim layer As New TinFeatureLayer(name)
        layer.AddFeature(devTin.MakeTinWithDeletedTris)
        layer.Symbology = New Symbology(New Pen(Brushes.Black, 1), CType(DefaultSettings.Symbologies.PolyFillBrush, Brush), New PointSymbol(PointSymbolType.Circle, 5, Color.DeepPink, Color.DeepPink))
        Return layer
    End Function

    ''' <summary>
    ''' Only cells whose Faces list exists and does not have exactly one face are drawn. The Index
    ''' attribute keeps the cell index, since skipped cells make feature order differ from cell
    ''' order.
    ''' </summary>
    Public Function ExportNodeLayer(name As String) As FeatureLayer
        Dim ptLayer As New PointFeatureLayer(name)
        Dim columnIndex = "Index"
        ptLayer.AddAttributeColumn(columnIndex, GetType(Integer), Nothing, DataColumnViewState.FreeRange)
        For iCell = 0 To _cells.Count - 1
            Dim c = _cells(iCell)
            If c.Faces IsNot Nothing AndAlso
                c.Faces.Count <> 1 Then
                Dim pt As New Point(c.Point)
                Dim r = ptLayer.AddFeature(pt)
                r(columnIndex) = iCell
            End If
        Next

        ptLayer.Symbology = ptLayer.Symbology.GetModified(New PointSymbol(PointSymbolType.Circle, 7, Color.Black, Color.Cyan))
        Return ptLayer
    End Function

    ''' <summary>
    ''' One point per facepoint, with its facepoint index in the Index attribute.
    ''' </summary>
    Public Function ExportFacePointLayer(name As String) As FeatureLayer
        Dim ptLayer As New PointFeatureLayer(name)
        Dim columnIndex = "Index"
        ptLayer.AddAttributeColumn(columnIndex, GetType(Integer), Nothing, DataColumnViewState.FreeRange)

        For iFP = 0 To FacePoints.Count - 1
            Dim fp = FacePoints(iFP)
            Dim pt As New Point(fp.Point)
            Dim r = ptLayer.AddFeature(pt)
            r(columnIndex) = iFP
        Next

        ptLayer.ChangeSymbology(New PointSymbol(PointSymbolType.Circle, 5, Color.Black, Color.Blue))
        Return ptLayer
    End Function

    ''' <summary>
    ''' Faces with a negative facepoint index on either end are skipped. Each drawn polyline runs
    ''' fpA, internal points, fpB, and the Index attribute holds the face index.
    ''' </summary>
    Public Function ExportFaceLayer(name As String) As FeatureLayer
        Dim ftLayer As New PolylineFeatureLayer(name)
        Dim columnIndex = "Index"
        ftLayer.AddAttributeColumn(columnIndex, GetType(Integer), Nothing, DataColumnViewState.FreeRange)
        For iFace = 0 To Faces.Count - 1
            Dim f = Faces(iFace)
            Dim pts As New PointMs
            Dim pA = f.fpA
            Dim pB = f.fpB
            If pA >= 0 AndAlso pB >= 0 Then
                Dim fpA = FacePoints(pA)
                Dim fpB = FacePoints(pB)

                pts.Add(New PointM(fpA.Point.X, fpA.Point.Y))
                If f.InternalPoints IsNot Nothing Then
                    For iip = 0 To f.InternalPoints.Count - 1
                        pts.Add(f.InternalPoints(iip))
                    Next
                End If
                pts.Add(New PointM(fpB.Point.X, fpB.Point.Y))
                Dim r = ftLayer.AddFeature(New Polyline(pts))
                r(columnIndex) = iFace
            End If
        Next
        ftLayer.ChangeSymbology(New Pen(Brushes.Black, 2))
        Return ftLayer
    End Function

    ''' <summary>
    ''' Draws a straight link between the two cell centres of each face that has a cell on both
    ''' sides. Both cell indexes are kept as attributes.
    ''' </summary>
    Public Function ExportEdgeLayer(name As String) As FeatureLayer
        Dim lnLayer As New PolylineFeatureLayer(name)
        Dim columnA = "Cell A"
        Dim columnB = "Cell B"
        lnLayer.AddAttributeColumn(columnA, GetType(Integer), Nothing, DataColumnViewState.FreeRange)
        lnLayer.AddAttributeColumn(columnB, GetType(Integer), Nothing, DataColumnViewState.FreeRange)
        For iFC = 0 To Faces.Count - 1
            Dim fc = Faces(iFC)
            If fc.cellA <> -1 AndAlso
                fc.cellB <> -1 Then
                Dim pts As New PointMs
                pts.Add(New PointM(_cells(fc.cellA).Point))
                pts.Add(New PointM(_cells(fc.cellB).Point))
                Dim r = lnLayer.AddFeature(New Polyline(pts))
                r(columnA) = fc.cellA
                r(columnB) = fc.cellB
            End If
        Next
        lnLayer.Symbology = lnLayer.Symbology.GetModified(New Pen(Brushes.Black, 1))
        Return lnLayer
    End Function

    ''' <summary>
    ''' Returns Nothing for an invalid perimeter. Otherwise it adds one two-point polyline per ring
    ''' segment rather than one feature for the whole ring.
    ''' </summary>
    Public Function ExportPerimeterLayer(name As String) As FeatureLayer
        If Not _perimeter.IsValid Then Return Nothing
        Dim lnLayer As New PolylineFeatureLayer(name)
        ' The ring repeats its first point at the end, so this loop also draws the closing segment.
        For i = 0 To _perimeter.Count - 2
            Dim seg As New PointMs
            seg.Add(_perimeter.PointM(i))
            seg.Add(_perimeter.PointM(i + 1))
            lnLayer.AddFeature(New Polyline(seg))
        Next

        lnLayer.ChangeSymbology(New PointSymbol(PointSymbolType.Circle, 7, Color.Black, Color.Red))
        lnLayer.ChangeSymbology(New Pen(Brushes.Black, 3))

        Return lnLayer
    End Function

    ''' <summary>
    ''' Vertices are the non-virtual cell centres followed by all facepoints, so facepoint k sits at
    ''' index NonVirtualCellCount + k. All vertices take their Z from the terrain layer.
    ''' </summary>
    Public Function ExportAsTIN(trLayer As TerrainLayer) As Tin
        Dim allPts As New PointMs(NonVirtualCellCount + FacePointCount)
        For iCell = 0 To NonVirtualCellCount - 1
            Dim cLoc = Cell(iCell)
            allPts.Add(New PointM(cLoc.Point.X, cLoc.Point.Y, 0))
        Next
        For ifp = 0 To FacePointCount - 1
            Dim fpLoc = FacePoints(ifp)
            allPts.Add(New PointM(fpLoc.Point.X, fpLoc.Point.Y, 0))
        Next

        Dim z = trLayer.ComputePointElevations(allPts)

        For iPt = 0 To allPts.Count - 1
            Dim pt = allPts(iPt)
            pt.Z = z(iPt)
            allPts(iPt) = pt
        Next

        Dim tris As New List(Of TriangleStruct)

        ' Fans each cell into triangles from its centre to each pair of consecutive facepoints,
        ' wrapping the last back to the first. With facepoints [a, b, c, d], the cell yields
        ' triangles (c, a, b), (c, b, c), (c, c, d) and (c, d, a), with the offset added to each
        ' facepoint index.
        Dim tLocOff = NonVirtualCellCount
        For iCell = 0 To NonVirtualCellCount - 1
            Dim cLoc = Cell(iCell)
            Dim f = CellFacePoints(iCell)
            For iPos = 0 To f.Count - 1
                Dim p1 = f(iPos)
                Dim p2 As Integer
                If iPos = f.Count - 1 Then
                    p2 = f(0)
                Else
                    p2 = f(iPos + 1)
                End If
                Dim tri As New TriangleStruct
                tri.AssignPoints(iCell, tLocOff + p1, tLocOff + p2)
                tris.Add(tri)
            Next
        Next

        Dim resultTin As New Tin(allPts, tris.ToArray)
        resultTin.ComputeEdges()
        Return resultTin
    End Function

    ''' <summary>
    ''' True only when the mesh group exists, its version attribute equals VERSION, and its data
    ''' date matches meshDate ignoring case under the current culture. A missing version attribute
    ''' reads as the empty string, and a missing date reads as "No Date".
    ''' </summary>
    Public Shared Function ExistsAndIsCurrent(hr As H5Reader,
                                              meshname As String,
                                              meshDate As String) As Boolean
        Dim gLoc = MakeMeshGroupName(meshname)
        If hr.ExistsAsGroup(gLoc) Then
            If hr.TryReadStringAttributeScalar(gLoc, sVersion, "") <> VERSION Then Return False
            If Not String.Equals(hr.TryReadStringAttributeScalar(gLoc, sDataDate, "No Date"), meshDate, StringComparison.CurrentCultureIgnoreCase) Then Return False
            Return True
        End If

        Return False
    End Function

End Class
