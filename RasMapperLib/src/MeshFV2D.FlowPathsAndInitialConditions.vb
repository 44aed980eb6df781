' Provides a 2D finite-volume mesh's drawing, labels and extent queries, plus two analyses over
' its cells and faces. ComputeFlowPaths points each cell at a lower neighbour, routes flat areas
' to a single outlet, groups cells into sinks, and finds the lowest face between each pair of
' touching sinks, adding debug layers to the map. SolveInitialConditions seeds water surface
' elevations from points and can spread them downhill using a slope held in each point's M value.
' It then smooths the touched cells over several passes. It caches its inputs and result in
' fields, so a repeat call with equal inputs returns at once. ComputeInitialElevations maps points
' straight onto cells without smoothing.
Option Strict On
Imports System.Drawing
Imports RasMapperLib.Utility.SharedFunctions
Imports ParticleTracking

Partial Public Class MeshFV2D
    Inherits Feature

#Region "Rendering (need complete, nad fast)"
    ''' <summary>
    ''' Drawing is delegated to the perimeter; a mesh without one draws nothing and reports False.
    ''' </summary>
    Public Overrides Function PlotGraphic(raster As RasterM, g As System.Drawing.Graphics, symbology As Symbology) As Boolean
        If _perimeter IsNot Nothing Then Return _perimeter.PlotGraphic(raster, g, symbology)
        Return False
    End Function

    ''' <summary>
    ''' The mesh is never selectable, either by extent or by a point.
    ''' </summary>
    Public Overloads Function SpatialSelect(extent As Extent) As Boolean
        Return False
    End Function
    Public Overrides Function SpatialSelect(PointM As PointM, nearDistance As Double) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' A mesh is not edited as a feature; its perimeter and breaklines are.
    ''' </summary>
    Public Overrides Function GetMutableView() As EditLayers.IEditableFeature
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Draws only the part of the base-to-toward segment between fractions t0 and t1; for example,
    ''' t0 = 0.2 and t1 = 0.8 draw the middle 60 percent of the segment.
    ''' </summary>
    Private Sub DrawSegmentTowards(raster As RasterM, g As Graphics,
                                  pen As Pen, brush As Brush,
                                  basePoint As PointM, towardPoint As PointM,
                                  t0 As Double, t1 As Double,
                                  text As String)
        Dim segment = New SegmentM(basePoint, towardPoint)
        Dim p0 = raster.CreatePixelPoint(segment.PointAtFraction(t0))
        Dim p1 = raster.CreatePixelPoint(segment.PointAtFraction(t1))
        g.DrawLine(pen, p0, p1)
    End Sub

#End Region


#Region "<Lable and Legend>"
    Public Overrides Function ToString() As String
        ' An incomplete mesh reports why it is incomplete instead of its type name.
        If IsComplete() = False Then
            Return "Mesh: " & GetMeshErrorMessage()
        End If

        Return "Mesh 2DFV"
    End Function
    Public Overrides ReadOnly Property SummaryText As String
        Get
            Return "Mesh 2DFV"
        End Get
    End Property
    ''' <summary>
    ''' Uses the first perimeter vertex when there is a perimeter, otherwise the first cell's point,
    ''' so a mesh with neither a perimeter nor any cell has no label point.
    ''' </summary>
    Public Overrides Function LabelPoint(layer As FeatureLayer) As PointM
        If _perimeter IsNot Nothing Then
            Return _perimeter.FirstPointM
        End If
        Return New PointM(_cells(0).Point)
    End Function

#End Region 'Labels & Legends 

    Public Overrides ReadOnly Property HasZ As Boolean
        Get
            ' Without an extent the mesh reports no Z; otherwise Z counts as present when the
            ' extent's MinZ is a real number.
            If _extent Is Nothing Then Return False
            Return Not Double.IsNaN(_extent.MinZ)
        End Get
    End Property
    Public Overrides ReadOnly Property HasM As Boolean
        Get
            If _extent Is Nothing Then Return False
            Return Not Double.IsNaN(_extent.MinM)
        End Get
    End Property
    Public Overrides ReadOnly Property MaxX As Double
        Get
            ' The bound properties below all return NaN when no extent has been set, rather than
            ' throwing.
            If _extent Is Nothing Then Return Double.NaN
            Return _extent.MaxX
        End Get
    End Property
    Public Overrides ReadOnly Property MinX As Double
        Get
            If _extent Is Nothing Then Return Double.NaN
            Return _extent.MinX
        End Get
    End Property
    Public Overrides ReadOnly Property MaxY As Double
        Get
            If _extent Is Nothing Then Return Double.NaN
            Return _extent.MaxY
        End Get
    End Property
    Public Overrides ReadOnly Property MinY As Double
        Get
            If _extent Is Nothing Then Return Double.NaN
            Return _extent.MinY
        End Get
    End Property
    Public ReadOnly Property MaxZ As Double
        Get
            If _extent Is Nothing Then Return Double.NaN
            Return _extent.MaxZ
        End Get
    End Property
    Public ReadOnly Property MinZ As Double
        Get
            If _extent Is Nothing Then Return Double.NaN
            Return _extent.MinZ
        End Get
    End Property
    Public ReadOnly Property MaxM As Double
        Get
            If _extent Is Nothing Then Return Double.NaN
            Return _extent.MaxM
        End Get
    End Property
    Public ReadOnly Property MinM As Double
        Get
            If _extent Is Nothing Then Return Double.NaN
            Return _extent.MinM
        End Get
    End Property
    Public Overrides ReadOnly Property MaxMinXYDefined As Boolean
        Get
            If _extent Is Nothing Then Return False
            Return _extent.MaxMinXYDefined
        End Get
    End Property
    Public Overrides Function EqualXY(feature As Feature) As Boolean
        Return False
    End Function
    Public Overrides ReadOnly Property UsesBrush As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property UsesPen As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property UsesPointSymbol As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property UsesSurfaceFill As Boolean
        Get
            Return False
        End Get
    End Property

#Region "Properties"
    Public Overrides ReadOnly Property Count As Integer
        Get
            Return CellCount
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Builds a drainage tree: each cell gets a downstream neighbour or becomes a sink, and each
    ''' cell records the sink it finally drains to. The work runs in this order: steepest lower
    ''' neighbour, flats that touch a draining cell, closed flats, sink grouping, then ridge faces
    ''' between sinks.
    ''' </summary>
    Public Function ComputeFlowPaths() As CellFlowPathStruct()
        Dim flowPaths(CellCount - 1) As CellFlowPathStruct
        Dim cellMinElev(CellCount - 1) As Single
        Dim currentCells As List(Of Integer)
        Dim nextCells As List(Of Integer)
        Dim visited As BitArray
        Dim cellStack As Stack(Of Integer)
        Dim sinks As List(Of SinkStruct)
        Dim sinkIndex As Dictionary(Of Integer, Integer)
        Dim connectivityLayer As PolylineFeatureLayer
        Dim sinkRegionLayer As PolylineFeatureLayer

        ' A cell's level here is its lowest face minimum, not its own minimum elevation.
        For c As Integer = 0 To _cells.Count - 1
            cellMinElev(c) = CellMinimumFaceMinimum(c)
        Next

        For c As Integer = 0 To _cells.Count - 1
            Dim meshCell As Mesh.Cell = _cells(c)
            ' -1 means no downhill neighbour yet; later passes fill in flat cells, and any cell
            ' still at -1 at the end becomes a sink.
            flowPaths(c).DownstreamCell = -1
            For Each faceIdx As Integer In meshCell.Faces
                Dim faceMin As Single = Faces(faceIdx).MinimumElevation
                Dim otherCell As Integer = Faces(faceIdx).OtherCell(c)
                ' Because cellMinElev(c) is the lowest face minimum of c, the first test admits
                ' only faces at that lowest level, and the second needs the neighbour strictly
                ' lower. Among those neighbours the lowest wins; for example, candidates at 3.5
                ' and 4.0 below a cell at 5.0 choose the one at 3.5.
                If Not (faceMin > cellMinElev(c)) AndAlso Not (cellMinElev(otherCell) >= cellMinElev(c)) Then
                    If flowPaths(c).DownstreamCell = -1 OrElse cellMinElev(otherCell) < cellMinElev(flowPaths(c).DownstreamCell) Then
                        flowPaths(c).DownstreamCell = otherCell
                        flowPaths(c).DownstreamFace = faceIdx
                    End If
                End If
            Next
        Next

        currentCells = New List(Of Integer)
        nextCells = New List(Of Integer)
        visited = New BitArray(CellCount)
        ' Seeds the flat pass with cells that have no lower neighbour but touch an equal-level
        ' neighbour that already drains.
        For c As Integer = 0 To CellCount - 1
            If flowPaths(c).DownstreamCell = -1 Then
                For Each faceIdx As Integer In _cells(c).Faces
                    Dim otherCell As Integer = Faces(faceIdx).OtherCell(c)
                    If cellMinElev(otherCell) = cellMinElev(c) AndAlso flowPaths(otherCell).DownstreamCell <> -1 Then
                        currentCells.Add(c)
                    End If
                Next
            End If
        Next

        ' Breadth-first spread across flat areas, so flat cells drain through neighbours at the
        ' same level toward the point where the flat spills.
        While currentCells.Count <> 0
            For Each c As Integer In currentCells
                For Each faceIdx As Integer In _cells(c).Faces
                    Dim otherCell As Integer = Faces(faceIdx).OtherCell(c)
                    If cellMinElev(otherCell) = cellMinElev(c) AndAlso flowPaths(otherCell).DownstreamCell <> -1 Then
                        ' A cell with no choice takes the first candidate. Otherwise it switches
                        ' when the candidate's own downstream face is lower than the face the cell
                        ' currently drains through.
                        If flowPaths(c).DownstreamCell = -1 OrElse Faces(flowPaths(otherCell).DownstreamFace).MinimumElevation < Faces(flowPaths(c).DownstreamFace).MinimumElevation Then
                            flowPaths(c).DownstreamCell = otherCell
                            flowPaths(c).DownstreamFace = faceIdx
                        End If
                    End If
                Next
            Next
            nextCells.Clear()
            For Each c As Integer In currentCells
                For Each faceIdx As Integer In _cells(c).Faces
                    Dim otherCell As Integer = Faces(faceIdx).OtherCell(c)
                    ' The spread continues only into equal-level cells that are still unassigned
                    ' and not yet queued, so each cell joins the queue at most once.
                    If cellMinElev(otherCell) = cellMinElev(c) AndAlso flowPaths(otherCell).DownstreamCell = -1 AndAlso Not visited(otherCell) Then
                        nextCells.Add(otherCell)
                        visited(otherCell) = True
                    End If
                Next
            Next
            ' Swapping the two lists reuses them each round instead of allocating new ones.
            Dim swap As List(Of Integer) = currentCells
            currentCells = nextCells
            nextCells = swap
        End While

        cellStack = New Stack(Of Integer)
        ' Cells still at -1 lie in flats with no lower outlet; each flat is given a single outlet
        ' cell.
        For c As Integer = 0 To CellCount - 1
            If flowPaths(c).DownstreamCell = -1 Then
                ' The visited flags are reset for each flat so the depth-first gather can reach
                ' all of its cells.
                visited.SetAll(False)
                cellStack.Clear()
                cellStack.Push(c)
                Dim lowestCell As Integer = c
                While cellStack.Count <> 0
                    Dim curCell As Integer = cellStack.Pop()
                    For Each faceIdx As Integer In _cells(curCell).Faces
                        Dim otherCell As Integer = Faces(faceIdx).OtherCell(curCell)
                        If Not visited(otherCell) AndAlso cellMinElev(otherCell) = cellMinElev(c) AndAlso flowPaths(otherCell).DownstreamCell = -1 Then
                            visited(otherCell) = True
                            cellStack.Push(otherCell)
                            ' The outlet is the flat cell with the lowest own minimum elevation,
                            ' which can differ from the face-based level used to find the flat.
                            If _cells(otherCell).MinimumElevation < _cells(lowestCell).MinimumElevation Then
                                lowestCell = otherCell
                            End If
                        End If
                    Next
                End While

                ' Breadth-first from the outlet: each flat neighbour points back at the cell it
                ' was reached from, so the whole flat drains to lowestCell, which alone keeps -1.
                currentCells.Clear()
                currentCells.Add(lowestCell)
                While currentCells.Count <> 0
                    nextCells.Clear()
                    For Each curCell As Integer In currentCells
                        For Each faceIdx As Integer In _cells(curCell).Faces
                            Dim otherCell As Integer = Faces(faceIdx).OtherCell(curCell)
                            If cellMinElev(otherCell) = cellMinElev(curCell) AndAlso flowPaths(otherCell).DownstreamCell = -1 AndAlso otherCell <> lowestCell Then
                                nextCells.Add(otherCell)
                                flowPaths(otherCell).DownstreamCell = curCell
                                flowPaths(otherCell).DownstreamFace = faceIdx
                            End If
                        Next
                    Next
                    Dim swap As List(Of Integer) = currentCells
                    currentCells = nextCells
                    nextCells = swap
                End While
            End If
        Next

        sinks = New List(Of SinkStruct)
        For c As Integer = 0 To CellCount - 1
            ' Every cell still without a downstream cell is a sink. Its catchment is gathered by
            ' walking the upstream tree, whose cells point at their parent.
            If flowPaths(c).DownstreamCell = -1 Then
                Dim sink As New SinkStruct(c)
                flowPaths(c).SinkCell = c
                sink.AddCell(CellPolygonArea(c), cellMinElev(c))
                cellStack.Clear()
                cellStack.Push(c)
                While cellStack.Count <> 0
                    Dim curCell As Integer = cellStack.Pop()
                    For Each faceIdx As Integer In _cells(curCell).Faces
                        Dim otherCell As Integer = Faces(faceIdx).OtherCell(curCell)
                        ' A cell has only one downstream pointer, so it is reached from only one
                        ' parent and counted once in one sink.
                        If flowPaths(otherCell).DownstreamCell = curCell Then
                            flowPaths(otherCell).SinkCell = c
                            cellStack.Push(otherCell)
                            sink.AddCell(CellPolygonArea(otherCell), cellMinElev(otherCell))
                        End If
                    Next
                End While
                sinks.Add(sink)
            End If
        Next

        If SharedData.DebugMode Then
            Dim totalCells As Integer = 0
            For Each sink As SinkStruct In sinks
                totalCells += sink.ContributingCellCount
            Next
        End If

        ' Maps a sink's cell index to its position in sinks.
        sinkIndex = New Dictionary(Of Integer, Integer)
        For i As Integer = 0 To sinks.Count - 1
            sinkIndex.Add(sinks(i).Cell, i)
        Next

        For faceIdx As Integer = 0 To FaceCount - 1
            Dim meshFace As Mesh.Face = Faces(faceIdx)
            Dim sinkA As Integer = flowPaths(meshFace.cellA).SinkCell
            Dim sinkB As Integer = flowPaths(meshFace.cellB).SinkCell
            ' A face whose two cells drain to different sinks lies on a ridge. Each of the two
            ' sinks keeps, for every neighbouring sink, only the lowest such face, which is the
            ' spill point between them. For example, sinks sharing faces with minima 10.2 and 9.8
            ' keep the 9.8 face.
            If sinkA <> sinkB Then
                For side As Integer = 1 To 2
                    Dim ridgeFaces As List(Of Integer)
                    If side = 1 Then
                        ' SinkStruct is a value type, but RidgeFaces is a list reference, so
                        ' adding through this copy updates the stored sink.
                        ridgeFaces = sinks(sinkIndex(sinkA)).RidgeFaces
                    Else
                        ridgeFaces = sinks(sinkIndex(sinkB)).RidgeFaces
                    End If
                    If ridgeFaces.Count = 0 Then
                        ridgeFaces.Add(faceIdx)
                    Else
                        Dim found As Boolean = False
                        For r As Integer = 0 To ridgeFaces.Count - 1
                            Dim ridgeFace As Mesh.Face = Faces(ridgeFaces(r))
                            ' An existing ridge face matches when it joins the same two sinks in
                            ' either order.
                            If (flowPaths(ridgeFace.cellA).SinkCell = sinkA AndAlso flowPaths(ridgeFace.cellB).SinkCell = sinkB) OrElse (flowPaths(ridgeFace.cellA).SinkCell = sinkB AndAlso flowPaths(ridgeFace.cellB).SinkCell = sinkA) Then
                                found = True
                                If meshFace.MinimumElevation < ridgeFace.MinimumElevation Then
                                    ridgeFaces(r) = faceIdx
                                End If
                            End If
                        Next
                        If Not found Then
                            ridgeFaces.Add(faceIdx)
                        End If
                    End If
                Next
            End If
        Next

        ' Debug layer: an arrow from each sink's cell centre to the midpoint of each of its ridge
        ' faces.
        connectivityLayer = New PolylineFeatureLayer("Connectivity")
        connectivityLayer.IsDebugLayer = True
        For Each sink As SinkStruct In sinks
            For Each ridgeFaceIdx As Integer In sink.RidgeFaces
                Dim segment As SegmentM
                Dim sinkCell As Mesh.Cell = Cell(sink.Cell)
                segment = New SegmentM(sinkCell.Point.ToPointM(), FaceSegment(ridgeFaceIdx).MidPoint())
                connectivityLayer.AddFeature(New Polyline(segment.CreateArcArrow()))
            Next
        Next
        SharedData.RasMapper.MapLayersGroup.Nodes.Add(connectivityLayer)

        ' Debug layer: every face whose two cells belong to different sinks, outlining the sink
        ' regions.
        sinkRegionLayer = New PolylineFeatureLayer("Sink Regions")
        sinkRegionLayer.IsDebugLayer = True
        For faceIdx As Integer = 0 To FaceCount - 1
            Dim meshFace As Mesh.Face = Faces(faceIdx)
            Dim sinkA As Integer = flowPaths(meshFace.cellA).SinkCell
            Dim sinkB As Integer = flowPaths(meshFace.cellB).SinkCell
            If sinkA <> sinkB Then
                sinkRegionLayer.AddFeature(FacePolyline(faceIdx))
            End If
        Next
        SharedData.RasMapper.MapLayersGroup.Nodes.Add(sinkRegionLayer)
        Return flowPaths
    End Function

    ''' <summary>
    ''' The highest of the cell's face minimum elevations; for face minima of 3.0, 2.5 and 4.1 it
    ''' returns 4.1. A cell with no faces yields Single.MinValue.
    ''' </summary>
    Public Function CellMaximumFaceMinimum(c As Integer) As Single
        Dim result As Single = Single.MinValue
        For Each faceIdx As Integer In _cells(c).Faces
            result = Math.Max(result, Faces(faceIdx).MinimumElevation)
        Next
        Return result
    End Function

    ''' <summary>
    ''' The lowest face minimum; for the same faces it returns 2.5. A cell with no faces yields
    ''' Single.MaxValue.
    ''' </summary>
    Public Function CellMinimumFaceMinimum(c As Integer) As Single
        Dim result As Single = Single.MaxValue
        For Each faceIdx As Integer In _cells(c).Faces
            result = Math.Min(result, Faces(faceIdx).MinimumElevation)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Returns one water surface elevation per cell. Cells start at ground, containing cells are
    ''' set from the points, and the result is smoothed numIterations times.
    ''' </summary>
    Public Function SolveInitialConditions(pts As List(Of PointM), boundingPolys As List(Of Polygon), approachFactor As Single, numIterations As Integer) As Single()
        ' Treating Nothing as an empty list lets the cache comparison below count polygons safely.
        If boundingPolys Is Nothing Then
            boundingPolys = New List(Of Polygon)
        End If

        ' Reuses the last result only when every point, polygon, approach factor and iteration
        ' count matches the previous call.
        If prevPts IsNot Nothing AndAlso prevPts.Count = pts.Count AndAlso prevPolys IsNot Nothing AndAlso prevPolys.Count = boundingPolys.Count Then
            Dim sameInputs As Boolean = True
            For i As Integer = 0 To pts.Count - 1
                If Not prevPts(i).EqualXYZMWithNaN(pts(i)) Then
                    sameInputs = False
                    Exit For
                End If
            Next
            If sameInputs Then
                For i As Integer = 0 To boundingPolys.Count - 1
                    If Not prevPolys(i).EqualXY(boundingPolys(i)) Then
                        sameInputs = False
                        Exit For
                    End If
                Next
            End If
            If prevApprFactor <> approachFactor Then
                sameInputs = False
            End If
            If prevIterCt <> numIterations Then
                sameInputs = False
            End If
            If sameInputs Then
                ' Returns the cached array itself, not a copy.
                Return prevICSln
            End If
        End If

        Dim touchedCells(CellCount - 1) As Boolean
        Dim current(CellCount - 1) As Single
        Dim updated(CellCount - 1) As Single
        Dim knownElevations(CellCount - 1) As Single
        For c As Integer = 0 To CellCount - 1
            ' -9999 marks a cell with no known elevation; the range pass tests for this exact
            ' value.
            knownElevations(c) = -9999.0F
            ' Unknown cells start at their minimum elevation, that is, dry.
            current(c) = CellMinimumElevation(c)
            touchedCells(c) = False
        Next

        Dim index As DistinctSpatialIndex = ComputeCellSpatialIndex(True)
        For q As Integer = 0 To pts.Count - 1
            Dim pt As PointM = pts(q)
            ' A zero-size box at the point returns only cells whose bounds contain it; the polygon
            ' test below then confirms which cell holds it.
            Dim candidates As List(Of Integer) = index.GetDistinctElements(pt.X, pt.X, pt.Y, pt.Y)
            For Each cellIdx As Integer In candidates
                If CellPolygon(cellIdx).Contains(pt) Then
                    knownElevations(cellIdx) = CSng(pt.Z)
                    current(cellIdx) = CSng(pt.Z)
                    touchedCells(cellIdx) = True
                    ' The neighbours of a known cell are marked touched, so the smoothing passes
                    ' will adjust them.
                    For Each faceIdx As Integer In _cells(cellIdx).Faces
                        touchedCells(Faces(faceIdx).OtherCell(cellIdx)) = True
                    Next
                    ' A point without M has no slope, so it sets only its own cell; Exit For
                    ' leaves the candidate loop.
                    If Not pt.HasM() Then
                        Exit For
                    End If
                    Dim slope As Single = CSng(pt.M)
                    ' M is read as a slope and must lie between 0 and 1.
                    If slope > 1.0F OrElse slope < 0.0F Then
                        Throw New ArgumentException()
                    End If
                    Dim pending As New List(Of Integer)
                    pending.Add(cellIdx)
                    ' Depth-first spread from the point's cell, using the list as a stack; a cell
                    ' is queued again whenever its level rises.
                    While pending.Count > 0
                        Dim curIdx As Integer = pending.Last()
                        Dim curCell As Mesh.Cell = _cells(curIdx)
                        Dim curElev As Single = current(curIdx)
                        pending.RemoveAt(pending.Count - 1)
                        For Each faceIdx As Integer In _cells(curIdx).Faces
                            Dim meshFace As Mesh.Face = Faces(faceIdx)
                            Dim otherCell As Integer = meshFace.OtherCell(curIdx)
                            touchedCells(otherCell) = True
                            Dim dist As Double = curCell.Point.DistanceTo(_cells(otherCell).Point)
                            ' Water crosses a face only if the level halfway between the two
                            ' centres is above the face minimum. For example, elevation 100 with
                            ' dist 20 and slope 0.01 gives 99.9 halfway; if the face minimum is
                            ' 99.5, the neighbour rises to 99.8 when that beats its current level.
                            If curElev - 0.5 * dist * slope > meshFace.MinimumElevation Then
                                Dim newElev As Single = CSng(curElev - dist * slope)
                                If newElev > current(otherCell) Then
                                    current(otherCell) = newElev
                                    pending.Add(otherCell)
                                End If
                            End If
                        Next
                    End While
                    ' Only the first containing cell takes the point, so a point on a shared edge
                    ' sets one cell.
                    Exit For
                End If
            Next
        Next

        ' Each pass reads only source and writes only target, then the arrays swap. Every cell
        ' therefore sees the previous pass's neighbour values, whatever the parallel split. With
        ' zero iterations the seeded values are returned.
        For iter As Integer = 0 To numIterations - 1
            Dim target As Single() = updated
            Dim source As Single() = current
            Utility.Parallel.SmartFor(CellCount, Sub(start As Integer, finish As Integer) SolveInitialConditionsRange(start, finish, source, target, touchedCells, knownElevations, approachFactor), 4000)
            Dim swap As Single() = current
            current = updated
            updated = swap
        Next

        ' Keeps a copy of the caller's list, so later edits to that list do not change what the
        ' next call compares against.
        prevPts = New List(Of PointM)(pts)
        ' The stored values become the comparison inputs for the next call's cache check.
        prevPolys = boundingPolys
        prevICSln = current
        prevApprFactor = approachFactor
        prevIterCt = numIterations
        Return current
    End Function

    ''' <summary>
    ''' One pass of SolveInitialConditions over cells start to finish (inclusive). A cell with a
    ''' known elevation, or one no point touched, keeps its value. Any other cell moves by
    ''' approachFactor toward the mean of its neighbours' values, never below its minimum elevation.
    ''' </summary>
    Private Sub SolveInitialConditionsRange(start As Integer, finish As Integer, source As Single(), target As Single(), touchedCells As Boolean(), knownElevations As Single(), approachFactor As Single)
        For c As Integer = start To finish
            ' Fixed cells are copied through unchanged so they keep their values; skipping cells
            ' without faces also avoids dividing by zero below.
            If knownElevations(c) <> -9999.0F OrElse Not touchedCells(c) OrElse _cells(c).Faces.Count = 0 Then
                target(c) = source(c)
                Continue For
            End If
            Dim sum As Single = 0.0F
            For Each faceIdx As Integer In _cells(c).Faces
                sum += source(Faces(faceIdx).OtherCell(c))
            Next
            Dim mean As Single = sum / _cells(c).Faces.Count
            ' The cell moves a fraction of the way to the neighbour mean and is floored at ground.
            ' For example, source 10, mean 12 and factor 0.5 give 11, but a cell minimum of 11.5
            ' gives 11.5.
            target(c) = Math.Max(source(c) + approachFactor * (mean - source(c)), CellMinimumElevation(c))
        Next
    End Sub

    Public Structure TestStruct
        Public Value As Integer
        Public Sub New(v As Integer)
            Value = v
        End Sub
        Public Sub Increment()
            Value += 1
        End Sub
    End Structure

    ''' <summary>
    ''' An initial-condition point: its location, the mesh cell holding it (-1 when not known) and
    ''' its water surface elevation.
    ''' </summary>
    Public Structure PointCellElev
        Public Point As PointM
        Public CellIndex As Integer
        Public Elevation As Single
        Public Sub New(pt As PointM, cellIdx As Integer, elev As Single)
            Point = pt
            CellIndex = cellIdx
            Elevation = elev
        End Sub
    End Structure

    ''' <summary>
    ''' One initial elevation per cell: each point sets the cell that holds it (a later point in the
    ''' same cell wins), and the other cells hold Single.MinValue. Nothing when no point lies in the
    ''' mesh.
    ''' </summary>
    Public Function ComputeInitialElevations(geom As RASGeometry, pts As List(Of PointCellElev)) As Single()
        Dim elevs(CellCount - 1) As Single
        Utility.Math.ArraySetAll(elevs, Single.MinValue)
        Dim anySet As Boolean = False
        For Each p In pts
            ' A stored cell index is used when it is in range; otherwise the cell is looked up
            ' from the point's location.
            Dim c As Integer = If(p.CellIndex >= 0 AndAlso p.CellIndex < CellCount, p.CellIndex, GetCell(p.Point))
            ' A negative index means the point lies in no cell, so it is skipped.
            If c < 0 Then Continue For
            elevs(c) = p.Elevation
            anySet = True
        Next
        Return If(anySet, elevs, Nothing)
    End Function

    ''' <summary>
    ''' Links a face index to a start and end index and a start and end station along a profile.
    ''' </summary>
    Public Structure ProfileFaceRange
        Public Face As Integer
        Public FPStartIdx As Integer
        Public FPEndIdx As Integer
        Public StationStart As Double
        Public StationEnd As Double
        Public Sub New(f As Integer, fpStart As Integer, fpEnd As Integer, sStart As Double, sEnd As Double)
            Face = f
            FPStartIdx = fpStart
            FPEndIdx = fpEnd
            StationStart = sStart
            StationEnd = sEnd
        End Sub
    End Structure

    Public Structure ProfileCellRange
        Public Cell As Integer
        Public StationStart As Double
        Public StationEnd As Double
        Public Sub New(c As Integer, sStart As Double, sEnd As Double)
            Cell = c
            StationStart = sStart
            StationEnd = sEnd
        End Sub
        ''' <summary>
        ''' Orders ranges by ascending StationStart, in the Comparison form List.Sort accepts; equal
        ''' starts return 0.
        ''' </summary>
        Public Shared Function CompareStationStart(a As ProfileCellRange, b As ProfileCellRange) As Integer
            If a.StationStart < b.StationStart Then
                Return -1
            ElseIf a.StationStart = b.StationStart Then
                Return 0
            Else
                Return 1
            End If
        End Function
    End Structure

    ''' <summary>
    ''' One sink cell and its catchment. RidgeFaces holds the lowest face to each neighbouring sink,
    ''' and AddCell accumulates the count, area and area-weighted elevation of each cell that drains
    ''' there.
    ''' </summary>
    Private Structure SinkStruct
        Public Cell As Integer
        Public RidgeFaces As List(Of Integer)
        Public ContributingCellCount As Integer
        Private _ContributingArea As Double
        Private _ContributingAreaElevation As Double
        Public Sub New(c As Integer)
            Cell = c
            RidgeFaces = New List(Of Integer)
        End Sub
        ''' <summary>
        ''' Because this is a structure, AddCell changes only the copy it is called on.
        ''' ComputeFlowPaths therefore fills the local sink before adding it to the list.
        ''' </summary>
        Public Sub AddCell(cellArea As Double, cellElevation As Double)
            ContributingCellCount += 1
            _ContributingArea += cellArea
            ' Sums area times elevation, so dividing this total by _ContributingArea gives the
            ' area-weighted mean elevation of the catchment.
            _ContributingAreaElevation += (cellArea * cellElevation)
        End Sub
    End Structure

End Class
