' Answers geometric and topological queries on a 2D finite-volume mesh held in three linked
' tables: cells list face indices; faces hold two facepoints (fpA, fpB), the cells on either side
' (cellA, cellB) and optional internal points; facepoints hold a location plus the faces meeting
' there. Cell polygons and segments are built by walking a cell's faces and orienting each one by
' whether the cell is that face's cellA. Cells with a single face count as virtual, and several
' counts assume these come after every real cell. Profile routines turn a polyline into ordered
' face ranges with stations, walking either through interior facepoints or around the perimeter.
' EnforceInternalPoints copies polyline vertices onto faces whose two facepoints were placed on
' that polyline.
Imports System.Drawing.Drawing2D
Imports System.ComponentModel
Imports System.Security.Permissions
Imports System.Runtime.InteropServices
Imports clipper_library

Imports HEC.MDF
Imports HEC.GDAL
Imports RASMapperLib.Mapping
Imports RASMapperLib.IO.Assist

Partial Public Class MeshFV2D
    Inherits Feature

#Region "Cell Area Properties"

#End Region

#Region "Properties"

    Public ReadOnly Property Perimeter As Polygon
        Get
            Return _perimeter
        End Get
    End Property
    Public ReadOnly Property CellCount As Integer
        Get
            If _cells IsNot Nothing Then
                Return _cells.Count
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the index of the first virtual (single-face) cell, which equals the number of real
    ''' cells only if all virtual cells come after all real ones. Example: with five cells where
    ''' cell 3 is the first with one face, the result is 3 even if cell 1 also had one face.
    ''' </summary>
    Public ReadOnly Property NonVirtualCellCount As Integer
        Get

            ' A value of -1 means the count has not been computed yet. Once computed, this
            ' property keeps returning the cached value and never rescans.
            If _virtCellCt = -1 Then

                ' An empty or missing cell list returns 0 without filling the cache, so the scan
                ' runs again on the next call.
                If _cells.IsNullOrEmpty() Then
                    Return 0
                End If

                For i = 0 To _cells.Count - 1
                    If CellIsVirtual(i) Then
                        _virtCellCt = i
                        Exit For
                    End If
                Next

                ' No virtual cell was found, so every cell counts as real.
                If _virtCellCt = -1 Then _virtCellCt = _cells.Count

            End If

            Return _virtCellCt

        End Get
    End Property

    Public ReadOnly Property FacePointCount As Integer
        Get
            If FacePoints IsNot Nothing Then
                Return FacePoints.Count
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property FaceCount As Integer
        Get
            If Faces IsNot Nothing Then
                Return Faces.Count
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property StatusMessage As String
        Get
            Return _statusMessage
        End Get
    End Property

    Public ReadOnly Property BadIndexes As List(Of Integer)
        Get
            Return _badIndexes
        End Get
    End Property

    Public ReadOnly Property MeshCompletionState As Mesh.MeshStatus
        Get
            Return _meshCompletionState
        End Get
    End Property

    ''' <summary>
    ''' A mesh is readable when it finished or failed only a quality check (max faces, total cell
    ''' area, disconnected graphs, minimum face length). A face–perimeter connection error is
    ''' readable only while FatalPerimeterError is False. Any status not listed here is treated as
    ''' unreadable.
    ''' </summary>
    Public ReadOnly Property IsReadable As Boolean
        Get
            Select Case MeshCompletionState
                Case Mesh.MeshStatus.Complete
                    Return True
                Case Mesh.MeshStatus.MeshingInProgress
                    Return False
                Case Mesh.MeshStatus.FewerThanMinNumCells
                    Return False
                Case Mesh.MeshStatus.PointsOutsidePerimeter
                    Return False
                Case Mesh.MeshStatus.DuplicatePoints
                    Return False
                Case Mesh.MeshStatus.FacePerimeterConnectionError
                    Return Not FatalPerimeterError
                Case Mesh.MeshStatus.MaxFacesExceeded
                    Return True
                Case Mesh.MeshStatus.CellAreaTotalError
                    Return True
                Case Mesh.MeshStatus.DisconnectedGraphs
                    Return True
                Case Mesh.MeshStatus.MinFaceLenError
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property


#End Region

#Region "Properties for Cell Area Information"

    Public ReadOnly Property CellMaximumIndex As Integer
        Get
            Return _cellMaximumAreaIndex
        End Get
    End Property


    Public ReadOnly Property CellMaximumSize As Double
        Get
            Return _cellMaximumArea
        End Get
    End Property


    Public ReadOnly Property CellMinimumSize As Double
        Get
            Return _cellMinimumArea
        End Get
    End Property


    Public ReadOnly Property CellAverageSize As Double
        Get
            Return _cellAverageArea
        End Get
    End Property

    ''' <summary>
    ''' Scales with the smallest cell. Example: a minimum cell area of 400 gives an area tolerance
    ''' of 0.04.
    ''' </summary>
    Public ReadOnly Property AreaTolerance As Double
        Get
            Return Me.CellMinimumSize / 10000
        End Get
    End Property

    ''' <summary>
    ''' Uses the side of a square with the minimum cell area as the length scale. Example: a minimum
    ''' area of 400 gives 20 multiplied by MinFaceLenUS.
    ''' </summary>
    Public ReadOnly Property LengthTolerance As Double
        Get
            Return Math.Sqrt(Me.CellMinimumSize) * MinFaceLenUS
        End Get
    End Property

#End Region


#Region "Cells"

    Public Function Cell(ByVal index As Integer) As Mesh.Cell
        Return _cells(index)
    End Function

    ''' <summary>
    ''' Only the cell's value is stored. CellMinimumElevation keeps returning NaN until
    ''' CellMinimumElevationSet(True) is called.
    ''' </summary>
    Public Sub SetCellMinElevation(ByVal index As Integer, ByVal minElev As Single)
        With Me._cells(index)
            .MinimumElevation = minElev
        End With
    End Sub


    ''' <summary>
    ''' A negative index returns False, so -1 cell markers taken from faces can be passed straight
    ''' in. A cell is virtual exactly when it has one face.
    ''' </summary>
    Public Function CellIsVirtual(ByVal cIdx As Integer) As Boolean
        If cIdx < 0 Then Return False


        If _cells(cIdx).Faces.Count = 1 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' A virtual cell always counts as a perimeter cell. Otherwise the cell counts when any of its
    ''' faces passes FaceIsPerimeter.
    ''' </summary>
    Public Function CellIsPerimeter(ByVal cIdx As Integer) As Boolean

        With Me._cells(cIdx)
            If .Faces.Count = 1 Then
                Return True
            Else
                For Each fidx In .Faces
                    If FaceIsPerimeter(fidx) Then Return True
                Next
                Return False

            End If
        End With
    End Function

    Public Function CellFacesCount(ByVal c As Integer) As Integer
        With Me._cells(c)
            Return .Faces.Count
        End With
    End Function

    Public Function CellFaces(ByVal c As Integer) As Integer()
        With Me._cells(c)
            Return .Faces.ToArray()
        End With
    End Function

    ''' <summary>
    ''' Returns Nothing when the cell has no faces or the index is at or past the end of the cell
    ''' array.
    ''' </summary>
    Public Function CellExtent(ByVal c As Integer) As Extent

        Dim pts = Me.CellPolygonPoints(c)
        If pts Is Nothing Then Return Nothing

        Return pts.ComputeExtent()

    End Function

    ''' <summary>
    ''' Returns NaN for every cell while the elevation flag is off, even if values were stored with
    ''' SetCellMinimumElevation.
    ''' </summary>
    Public Function CellMinimumElevation(ByVal c As Integer) As Single

        If Me._cellMinimumElevationSet Then
            Return Me._cells(c).MinimumElevation
        Else
            Return Single.NaN
        End If

    End Function
    Public Sub CellMinimumElevationSet(ByVal value As Boolean)
        Me._cellMinimumElevationSet = value
    End Sub
    Public Function IsCellMinimumElevationSet() As Boolean
        Return Me._cellMinimumElevationSet
    End Function
    Public Function CellPolygon(ByVal c As Integer) As Polygon
        Return New Polygon(CellPolygonPoints(c))
    End Function

    Public Function CellPolyline(ByVal c As Integer) As Polyline
        Return New Polyline(CellPolygonPoints(c))
    End Function

    ''' <summary>
    ''' Negates the signed area of the ring from CellPolygonPoints, so the sign follows the
    ''' orientation left by that method's final Reverse. A missing ring returns 0 rather than
    ''' throwing.
    ''' </summary>
    Public Function CellPolygonArea(ByVal c As Integer) As Double

        Dim pts = Me.CellPolygonPoints(c)
        If pts Is Nothing Then Return 0
        Return -pts.ComputeArea()

    End Function

    ''' <summary>
    ''' Builds the closed ring of a cell's outline, including face internal points. Indexes at or
    ''' past the end return Nothing; negative indexes are not guarded.
    ''' </summary>
    Private Function CellPolygonPoints(ByVal c As Integer) As PointMs

        If c >= _cells.Length Then Return Nothing

        Dim cell As Mesh.Cell = _cells(c)
        Dim pts As New PointMs

        ' A cell without faces has no outline.
        If cell.Faces Is Nothing OrElse cell.Faces.Count = 0 Then
            Return Nothing
        ElseIf cell.Faces.Count = 1 Then
            Dim f = Faces(cell.Faces(0))

            pts.Add(New PointM(FacePoints(f.fpA).Point))

            If f.InternalPoints IsNot Nothing Then
                pts.AddRange(f.InternalPoints)
            End If

            pts.Add(New PointM(FacePoints(f.fpB).Point))

            If f.InternalPoints IsNot Nothing Then
                pts.AddRangeReverse(f.InternalPoints)
            End If
        Else


            ' Each face is walked from the end it shares with the previous face. For the first
            ' face both ends are added; for later faces only the far end is added, because the
            ' near end was added as the previous face's far end.
            For fIdx = 0 To cell.Faces.Count - 1
                Dim f As Mesh.Face = Faces(cell.Faces(fIdx))
                ' When the cell is the face's cellA, the face is walked fpA to fpB. Otherwise it
                ' is walked fpB to fpA with its internal points reversed.
                If c = f.cellA Then
                    If fIdx = 0 Then
                        pts.Add(New PointM(FacePoints(f.fpA).Point))
                    End If
                    If f.InternalPoints IsNot Nothing Then
                        pts.AddRange(f.InternalPoints)
                    End If
                    pts.Add(New PointM(FacePoints(f.fpB).Point))
                Else
                    If fIdx = 0 Then
                        ' A first face with no fpB (-1) adds nothing, and the ring starts from the
                        ' next face.
                        If f.fpB = -1 Then Continue For
                        pts.Add(New PointM(FacePoints(f.fpB).Point))
                    End If
                    If f.InternalPoints IsNot Nothing Then
                        pts.AddRangeReverse(f.InternalPoints)
                    End If
                    ' A missing fpA (-1) is skipped, so the ring has no point for that face end.
                    If f.fpA <> -1 Then pts.Add(New PointM(FacePoints(f.fpA).Point))
                End If
            Next
            ' Reversing flips the winding produced by the face order. CellPolygonArea's sign
            ' depends on this step.
            pts.Reverse()
        End If

        Return pts

    End Function

    ''' <summary>
    ''' Returns one segment per face piece, always in the face's own fpA-to-fpB direction whichever
    ''' side the cell is on, so the segments are not chained around the cell. A face with k internal
    ''' points gives k+1 segments; for example, two internal points give A→p0, p0→p1 and p1→B.
    ''' </summary>
    Public Function CellSegmentList(ByVal c As Integer) As List(Of SegmentM)

        Dim out As New List(Of SegmentM)

        Dim cell = _cells(c)

        For i = 0 To cell.Faces.Count - 1
            Dim fIdx = cell.Faces(i)
            Dim f = Faces(fIdx)

            Dim seg As New SegmentM
            seg.A = FacePoints(f.fpA).PointM

            If f.InternalPoints Is Nothing OrElse f.InternalPoints.Count = 0 Then
                seg.B = FacePoints(f.fpB).PointM
                out.Add(seg)
            Else
                seg.B = f.InternalPoints(0)
                out.Add(seg)

                For j = 0 To f.InternalPoints.Count - 2
                    seg.A = f.InternalPoints(j)
                    seg.B = f.InternalPoints(j + 1)
                    out.Add(seg)
                Next

                seg.A = f.InternalPoints.Last
                seg.B = FacePoints(f.fpB).PointM
                out.Add(seg)

            End If

        Next

        Return out

    End Function

    ''' <summary>
    ''' Same piece-by-piece split as CellSegmentList, but with plain double coordinates. Segments
    ''' keep the face direction fpA to fpB.
    ''' </summary>
    Public Function CellSegment2DoubleList(ByVal c As Integer) As List(Of Mesh.Segment2Double)

        Dim out As New List(Of Mesh.Segment2Double)

        Dim cell = _cells(c)

        For i = 0 To cell.Faces.Count - 1
            Dim fIdx = cell.Faces(i)
            Dim f = Faces(fIdx)

            Dim seg As Mesh.Segment2Double
            seg.A = FacePoints(f.fpA).Point

            If f.InternalPoints Is Nothing OrElse f.InternalPoints.Count = 0 Then
                seg.B = FacePoints(f.fpB).Point
                out.Add(seg)
            Else
                seg.B = New Point2Double(f.InternalPoints(0))
                out.Add(seg)

                For j = 0 To f.InternalPoints.Count - 2
                    seg.A = New Point2Double(f.InternalPoints(j))
                    seg.B = New Point2Double(f.InternalPoints(j + 1))
                    out.Add(seg)
                Next

                seg.A = New Point2Double(f.InternalPoints.Last)
                seg.B = FacePoints(f.fpB).Point
                out.Add(seg)

            End If

        Next

        Return out

    End Function

    ''' <summary>
    ''' Like CellPolygonPoints for a virtual cell, but for ordinary cells it uses only facepoints
    ''' and ignores internal points. There is no bounds check, and no handling of -1 facepoints.
    ''' </summary>
    Public Function CellPoints(ByVal c As Integer) As PointMs
        Dim cell = _cells(c)
        Dim pts As New PointMs
        If cell.Faces.Count = 1 Then
            Dim f = Faces(cell.Faces(0))
            pts.Add(New PointM(FacePoints(f.fpA).Point))
            If f.InternalPoints IsNot Nothing Then
                pts.AddRange(f.InternalPoints)
            End If
            pts.Add(New PointM(FacePoints(f.fpB).Point))
            If f.InternalPoints IsNot Nothing Then
                pts.AddRangeReverse(f.InternalPoints)
            End If
            Return pts
        Else

            ' The orientation follows the same cellA test as CellPolygonPoints: only the first
            ' face adds its starting facepoint, and each face adds its far facepoint.
            For fIdx = 0 To cell.Faces.Count - 1
                Dim f As Mesh.Face = Faces(cell.Faces(fIdx))
                If c = f.cellA Then
                    If fIdx = 0 Then
                        pts.Add(New PointM(FacePoints(f.fpA).Point))
                    End If
                    If f.InternalPoints IsNot Nothing Then
                        pts.AddRange(f.InternalPoints)
                    End If
                    pts.Add(New PointM(FacePoints(f.fpB).Point))
                Else
                    If fIdx = 0 Then
                        pts.Add(New PointM(FacePoints(f.fpB).Point))
                    End If
                    pts.Add(New PointM(FacePoints(f.fpA).Point))
                End If
            Next


            pts.Reverse()
            Return pts
        End If

    End Function

    ''' <summary>
    ''' Builds a full polygon per cell just to count its points, so the cost grows with the total
    ''' number of cell vertices.
    ''' </summary>
    Public Function CellPolygonTotalPoints() As Integer
        Dim count As Integer
        For i = 0 To Me._cells.Count - 1
            count = count + Me.CellPolygon(i).Count
        Next
        Return count
    End Function
    ''' <summary>
    ''' Covers cells 0 to NonVirtualCellCount-1, relying on virtual cells being stored last.
    ''' </summary>
    Public Function NonVirtualCellPolygonTotalPoints() As Integer
        Dim count As Integer
        For i = 0 To Me.NonVirtualCellCount - 1
            count = count + Me.CellPolygon(i).Count
        Next
        Return count
    End Function

    ''' <summary>
    ''' Collects the cellA and cellB of every face meeting at any of the cell's facepoints, so
    ''' neighbours that share only a corner are included. The result also contains c itself and any
    ''' side marker a perimeter face holds in cellB, such as -1.
    ''' </summary>
    Public Function ConnectedCells(c As Integer) As List(Of Integer)
        If CellIsVirtual(c) Then
            Throw New NotSupportedException("Cell cannot be virtual")
        End If

        Dim res As New HashSet(Of Integer)

        For Each fpIdx In CellFacePoints(c)
            Dim fp = FacePoints(fpIdx)
            res.UnionWith(fp.Faces.Select(Function(fIdx) Faces(fIdx).cellA))
            res.UnionWith(fp.Faces.Select(Function(fIdx) Faces(fIdx).cellB))
        Next

        Return res.ToList()

    End Function

    ''' <summary>
    ''' Picks the cell on one side of the face according to which end the facepoint is: fpA gives
    ''' cellA, fpB gives cellB. A facepoint that is not on the face raises an exception.
    ''' </summary>
    Public Function CellCCWOfFace(ByVal fpIdx As Integer, ByVal fIdx As Integer) As Integer

        Dim fp = FacePoints(fpIdx)
        Dim f = Faces(fIdx)

        If f.fpA = fpIdx Then
            Return f.cellA
        ElseIf f.fpB = fpIdx Then
            Return f.cellB
        Else
            Throw New Exception("Face/Facepoint disagreement")
        End If

    End Function

    ''' <summary>
    ''' Among the faces meeting at the facepoint, returns the first whose pairing matches the cell:
    ''' fpA with cellB, or fpB with cellA. This is the mirror of the pairing used in CellCCWOfFace.
    ''' Returns -1 when no face matches.
    ''' </summary>
    Public Function FaceCCWOfCell(ByVal fpIdx As Integer, ByVal cIdx As Integer) As Integer

        Dim fp = FacePoints(fpIdx)
        Dim c = _cells(cIdx)

        For Each fIdx In fp.Faces

            Dim f = Faces(fIdx)
            If f.fpA = fpIdx Then
                If f.cellB <> cIdx Then Continue For
                Return fIdx
            ElseIf f.fpB = fpIdx Then
                If f.cellA <> cIdx Then Continue For
                Return fIdx
            End If

        Next

        Return -1

    End Function

#End Region

#Region "FacePoints"

    ''' <summary>
    ''' Adds a perimeter flag to the coordinate overload below.
    ''' </summary>
    Public Sub FacePointXY(fp As Integer, ByRef x As Double, ByRef y As Double, ByRef isPerimeter As Boolean)
        FacePointXY(fp, x, y)
        isPerimeter = FacePointIsPerimeter(fp)
    End Sub
    Public Sub FacePointXY(fp As Integer, ByRef x As Double, ByRef y As Double)
        With FacePoints(fp)
            x = .Point.X : y = .Point.Y
        End With
    End Sub

    Public Function FacePointLocations() As PointMs
        Dim out As New PointMs
        For i = 0 To FacePoints.Count - 1
            out.Add(FacePoints(i).PointM)
        Next
        Return out
    End Function

    ''' <summary>
    ''' Checks both ends of every face in the cell and returns the facepoint closest to the point,
    ''' reporting its distance through fpDistance. The NaN default is always overwritten. Ties keep
    ''' the earlier facepoint because the comparison is strict. A cell with no faces returns -1 with
    ''' distance Double.MaxValue.
    ''' </summary>
    Public Function NearestFacePointInCell(ByVal c As Integer, ByVal point As PointM, Optional ByRef fpDistance As Double = Double.NaN) As Integer

        Dim cell = _cells(c)

        Dim out As Integer = -1
        fpDistance = Double.MaxValue

        Dim dist As Double
        For Each fIdx In cell.Faces
            ' The first face seeds the best candidate with its fpA, so later faces have something
            ' to compare against.
            If out = -1 Then
                out = Faces(fIdx).fpA
                fpDistance = point.DistanceTo(FacePoints(Faces(fIdx).fpA).Point)
            Else
                dist = point.DistanceTo(FacePoints(Faces(fIdx).fpA).Point)
                If fpDistance > dist Then
                    out = Faces(fIdx).fpA
                    fpDistance = dist
                End If
            End If
            dist = point.DistanceTo(FacePoints(Faces(fIdx).fpB).Point)
            If fpDistance > dist Then
                out = Faces(fIdx).fpB
                fpDistance = dist
            End If
        Next

        Return out

    End Function

    ''' <summary>
    ''' Adds one facepoint per face, in the cell's face order, using the face's GetFPPrev for this
    ''' cell. ConnectedCells depends on this list.
    ''' </summary>
    Public Function CellFacePoints(ByVal cIdx As Integer) As List(Of Integer)
        Dim out As New List(Of Integer)
        Dim c = _cells(cIdx)
        For fiIdx = 0 To c.Faces.Count - 1
            Dim f = Faces(c.Faces(fiIdx))
            out.Add(f.GetFPPrev(cIdx))
        Next
        Return out
    End Function

#End Region

#Region "Faces"

    Public Sub SetFaceMinElevation(ByVal f As Integer, ByVal value As Single)
        Faces(f).MinimumElevation = value
    End Sub

    ''' <summary>
    ''' A face is on the perimeter when its cellB is -1 or a virtual cell. Integer.MinValue in cellB
    ''' is treated as not on the perimeter.
    ''' </summary>
    Public Function FaceIsPerimeter(ByVal f As Integer) As Boolean
        Dim cIdx = Faces(f).cellB
        If cIdx = -1 Then
            Return True
        ElseIf cIdx = Integer.MinValue Then
            Return False
        Else
            Return _cells(cIdx).Faces.Count = 1
        End If
    End Function

    ''' <summary>
    ''' Returns the straight chord between the face's facepoints, ignoring internal points. An index
    ''' of -1 returns the default SegmentM instead of throwing.
    ''' </summary>
    Public Function FaceSegment(ByVal f As Integer) As SegmentM
        If f = -1 Then
            Return Nothing
        End If
        Dim out As SegmentM
        out.A = New PointM(FacePoints(Faces(f).fpA).Point)
        out.B = New PointM(FacePoints(Faces(f).fpB).Point)
        Return out
    End Function

    ''' <summary>
    ''' Chord length only. For a bent face this is shorter than FacePolylineLength, which follows
    ''' the internal points.
    ''' </summary>
    Public Function FaceSimpleLength(f As Integer) As Double
        With Faces(f)
            Dim pt As Mesh.FacePoint = FacePoints(.fpA)
            Return pt.Point.DistanceTo(FacePoints(.fpB).Point)
        End With
    End Function

    Public Function FacePolylineLength(f As Integer) As Double
        Return PointsOnFace(f).ComputeLength()
    End Function

    ''' <summary>
    ''' Same chord as FaceSegment, but from fpB to fpA, and without the -1 check.
    ''' </summary>
    Public Function FaceSegmentReversed(ByVal f As Integer) As SegmentM
        Dim out As SegmentM
        out.A = New PointM(FacePoints(Faces(f).fpB).Point)
        out.B = New PointM(FacePoints(Faces(f).fpA).Point)
        Return out
    End Function

    Public Function FacePolyline(ByVal f As Integer) As Polyline
        Return New Polyline(PointsOnFace(f))
    End Function

    ''' <summary>
    ''' Turns a FacesAlongPolyline path into ranges: each face runs from the facepoint it is
    ''' entered at to the one it is left at, and stations add up the face lengths along the path.
    ''' </summary>
    Public Function ConvertFaceTuplesToProfileFaceRange(faceTuples As List(Of Tuple(Of Integer, Boolean))) As List(Of ProfileFaceRange)
        ' A null list returns an empty list. Item2 True means the path entered the face at fpA.
        ' Example: faces of length 5 and then 3 give ranges 0–5 and 5–8.
        Dim ranges As New List(Of ProfileFaceRange)
        If faceTuples Is Nothing Then Return ranges
        Dim station As Double = 0.0
        For Each ft In faceTuples
            Dim f = Faces(ft.Item1)
            Dim len As Double = FacePolylineLength(ft.Item1)
            If ft.Item2 Then
                ranges.Add(New ProfileFaceRange(ft.Item1, f.fpA, f.fpB, station, station + len))
            Else
                ranges.Add(New ProfileFaceRange(ft.Item1, f.fpB, f.fpA, station, station + len))
            End If
            station += len
        Next
        Return ranges
    End Function


    ''' <summary>
    ''' Greedily walks facepoints from the one nearest the polyline start toward the one nearest its
    ''' end. At each step it moves along the face whose far facepoint both projects further along
    ''' the polyline and lies closest to that projection. Each tuple is a face index plus True when
    ''' the face was walked fpA to fpB.
    ''' </summary>
    Public Function FacesAlongPolyline(pline As Polyline) As List(Of Tuple(Of Integer, Boolean))

        Dim path As New List(Of Tuple(Of Integer, Boolean))

        If pline.PointMCount = 0 Then Return path

        Dim plineBegin = pline.FirstPointM()
        Dim plineEnd = pline.LastPointM()

        Dim iFP As Integer
        Dim bestDist As Double = Double.MaxValue
        Dim iFPEnd As Integer
        Dim bestDistEnd As Double = Double.MaxValue

        ' Brute-force search over every facepoint. Ties keep the lower index because the
        ' comparisons are strict.
        For fp = 0 To FacePointCount - 1

            Dim fpPt As Mesh.FacePoint = FacePoints(fp)
            Dim linePt As PointM = fpPt.PointM
            Dim dist = linePt.DistanceTo(plineBegin)

            If dist < bestDist Then
                iFP = fp
                bestDist = dist
            End If

            dist = linePt.DistanceTo(plineEnd)
            If dist < bestDistEnd Then
                iFPEnd = fp
                bestDistEnd = dist
            End If

        Next

        ' Start at node closest to first pt in polyline
        Dim iFPStart As Integer
        Dim lastPolylineSegmentIndex As Integer = 0
        Dim lastSegmentFraction As Double = 0.0#
        Dim nextPolylineSegmentIndex As Integer
        Dim nextSegmentFraction As Double
        Dim ccwFaceIdx As Integer
        ' The body runs before the end test, so at least one step is attempted even when the start
        ' and end snap to the same facepoint.
        Do

            Dim ccwFace As Mesh.Face = Nothing
            Dim ccwFaceDist As Double = Double.MaxValue

            With FacePoints(iFP)

                For ifIdx As Integer = 0 To .Faces.Count - 1

                    Dim fIdx = .Faces(ifIdx)
                    Dim f = Me.Faces(fIdx)

                    ' Determine to point
                    Dim iFPOther = f.OtherFacepoint(iFP)
                    Dim toFp As Mesh.FacePoint = FacePoints(iFPOther)
                    Dim toPt = toFp.PointM

                    Dim closestPtOnPline As PointOnPolyline = pline.NearestPointOnPolyline(toPt)

                    ' Only strictly forward progress along the polyline is accepted, compared
                    ' first by segment index and then by fraction. A facepoint always projects to
                    ' the same place, so it can never be chosen twice, and the loop is certain to
                    ' end.
                    If closestPtOnPline.SegmentIndex > lastPolylineSegmentIndex OrElse (closestPtOnPline.SegmentIndex = lastPolylineSegmentIndex And closestPtOnPline.Fraction > lastSegmentFraction) Then

                        Dim dist = closestPtOnPline.PointM.DistanceTo(toPt)

                        If dist < ccwFaceDist Then

                            ccwFaceDist = dist
                            nextPolylineSegmentIndex = closestPtOnPline.SegmentIndex
                            nextSegmentFraction = closestPtOnPline.Fraction
                            iFPStart = iFPOther
                            ccwFaceIdx = fIdx
                            ccwFace = f

                        End If

                    End If

                Next
            End With


            ' No neighbouring facepoint moves forward, so the partial path found so far is
            ' returned.
            If ccwFaceDist = Double.MaxValue Then
                ' no face along direction of travel
                Return path
            End If

            ' The flag records whether the face was entered at its fpA.
            If ccwFace.fpA = iFP Then
                path.Add(New Tuple(Of Integer, Boolean)(ccwFaceIdx, True))
            Else
                path.Add(New Tuple(Of Integer, Boolean)(ccwFaceIdx, False))
            End If

            iFP = iFPStart
            lastPolylineSegmentIndex = nextPolylineSegmentIndex
            lastSegmentFraction = nextSegmentFraction

        Loop While iFP <> iFPEnd

        Return path

    End Function

    ''' <summary>
    ''' Clips the polyline to the perimeter and concatenates the face paths of each piece, keeping
    ''' only the first occurrence and direction of each face. No perimeter or no contact returns an
    ''' empty list, but an empty clip result returns Nothing, so callers must handle both.
    ''' </summary>
    Public Function FacesAlongPolyline_Clipped(pline As Polyline) As List(Of Tuple(Of Integer, Boolean))

        Dim path As New List(Of Tuple(Of Integer, Boolean))

        If Me.Perimeter Is Nothing OrElse Not Me.Perimeter.ContainsOrIntersects(pline) Then Return path

        Dim clippedParts = Me.Perimeter.ClipPolyline(pline)

        If clippedParts.IsNullOrEmpty Then Return Nothing

        Dim added As New HashSet(Of Integer)

        For Each pline In clippedParts
            Dim seg = FacesAlongPolyline(pline)
            For Each fidx In seg
                If Not added.Contains(fidx.Item1) Then
                    path.Add(fidx)
                    added.Add(fidx.Item1)
                End If
            Next
        Next

        Return path

    End Function

    ''' <summary>
    ''' Snaps the start, midpoint and end of the polyline to their nearest perimeter faces, then
    ''' walks perimeter faces from the start face to the end face. It returns ranges whose stations
    ''' are measured along magnetizedPline, the section of perimeter between the snapped ends. It
    ''' returns Nothing if the walk takes more steps than there are faces.
    ''' </summary>
    Public Function PerimeterFacesAlongPolyline(ByVal pline As Polyline, ByRef magnetizedPline As Polyline) As List(Of ProfileFaceRange)

        Dim plineBegin = pline.FirstPointM()
        Dim plineBeginPfOnPerimeter As PointOnPolyline = Nothing
        Dim fIdxBegin = NearestPerimeterFace(plineBegin, plineBeginPfOnPerimeter)

        Dim plineMidPoint = pline.Midpoint.PointM
        Dim plineMidPointPfOnPerimeter As PointOnPolyline = Nothing
        Dim fIdxMid = NearestPerimeterFace(plineMidPoint, plineMidPointPfOnPerimeter)

        Dim plineEnd = pline.LastPointM
        Dim plineEndPfOnPerimeter As PointOnPolyline = Nothing
        Dim fIdxEnd = NearestPerimeterFace(plineEnd, plineEndPfOnPerimeter)

        ' which direction is the pline going?
        Dim cw = Not Me.Perimeter.IsPointBetweenCCW(plineBeginPfOnPerimeter, plineMidPointPfOnPerimeter, plineEndPfOnPerimeter)

        ' If the midpoint does not lie between start and end going counterclockwise, the line runs
        ' clockwise. The subsection is then taken end-to-start and reversed so it still runs from
        ' the start.
        If cw Then
            ' require pline counterclockwise
            magnetizedPline = Me.Perimeter.PolylineSubsection(plineEndPfOnPerimeter, plineBeginPfOnPerimeter).Reverse()
        Else
            magnetizedPline = Me.Perimeter.PolylineSubsection(plineBeginPfOnPerimeter, plineEndPfOnPerimeter)
        End If

        Dim out As New List(Of ProfileFaceRange)

        Dim f As Mesh.Face = Faces(fIdxBegin)

        Dim fpActive, fpEnd As Integer
        Dim currFaceToCCWIdx As Integer
        ' Going clockwise, each face is entered at fpB, and the next perimeter face is the last
        ' one listed at the exit facepoint. Going counterclockwise, it is entered at fpA and the
        ' next face is the first one listed. This relies on the order of each facepoint's face
        ' list.
        If cw Then
            fpActive = f.fpB
            fpEnd = f.fpA
            currFaceToCCWIdx = Me.FacePoints(fpEnd).Faces.Last
        Else
            fpActive = f.fpA
            fpEnd = f.fpB
            currFaceToCCWIdx = Me.FacePoints(fpEnd).Faces.First
        End If


        ' When start, middle and end all snap to one face, a single range is returned.
        ' Example: the start projects 3 along a face of length 10, giving tBegin -3 and tEnd
        ' 7.
        If fIdxBegin = fIdxEnd AndAlso fIdxBegin = fIdxMid Then

            ' Invert its polyline if heading CW to encode the correct direction
            Dim fPline = Me.FacePolyline(fIdxBegin)
            If cw Then fPline = fPline.Reverse

            ' find pline start point
            Dim pt = magnetizedPline.FirstPointM()
            ' The first face's start station is the negative of the snapped start's distance along
            ' that face.
            Dim startPf = fPline.NearestPointOnPolyline(pt)
            Dim tBegin As Double = -1.0# * fPline.DistanceAlong(startPf)
            Dim tEnd As Double = tBegin + fPline.Length
            out.Add(New ProfileFaceRange(fIdxBegin, fpActive, fpEnd, tBegin, tEnd))

        Else

            ' The first range ends at the station where its exit facepoint projects and starts one
            ' face length earlier, so it can be negative. Example: exit projects at 4, face length
            ' 10, giving -6 to 4. If start and end share a face but the midpoint does not, this
            ' branch walks the rest of the perimeter back to that face.
            Dim fPf As PointOnPolyline = magnetizedPline.NearestPointOnPolyline(Me.FacePoints(fpEnd).PointM)
            Dim fPfT As Double = magnetizedPline.DistanceAlong(fPf)
            Dim fPfT0 = fPfT - Me.FacePolylineLength(fIdxBegin)
            out.Add(New ProfileFaceRange(fIdxBegin, fpActive, fpEnd, fPfT0, fPfT))

            Dim i As Integer = 0

            ' If the face after the start is already the end face, the loop is skipped and only
            ' the end range is added.
            Do While currFaceToCCWIdx <> fIdxEnd

                Dim currFaceTo = Faces(currFaceToCCWIdx)
                Dim currFaceToCCWIdxNext = -1

                If cw Then
                    fpActive = currFaceTo.fpB
                    fpEnd = currFaceTo.fpA
                    currFaceToCCWIdxNext = Me.FacePoints(fpEnd).Faces.Last
                Else
                    fpActive = currFaceTo.fpA
                    fpEnd = currFaceTo.fpB
                    currFaceToCCWIdxNext = Me.FacePoints(fpEnd).Faces.First
                End If

                Dim fpAFrac = magnetizedPline.NearestPointOnPolyline(Me.FacePoints(fpActive).PointM)
                Dim fpBFrac = magnetizedPline.NearestPointOnPolyline(Me.FacePoints(fpEnd).PointM)
                ' Middle faces take both stations from the projections of their two facepoints
                ' onto the magnetized line, not from the face length.
                out.Add(New ProfileFaceRange(currFaceToCCWIdx, fpActive, fpEnd, magnetizedPline.DistanceAlong(fpAFrac), magnetizedPline.DistanceAlong(fpBFrac)))

                currFaceToCCWIdx = currFaceToCCWIdxNext

                ' Leaves the loop as soon as the next face is the end face, which has the same
                ' effect as the loop condition.
                If currFaceToCCWIdx = fIdxEnd Then GoTo AddEndCell
                i += 1

                ' Guard against a face ordering that never reaches the end face.
                If i > Me.FaceCount Then
                    Return Nothing
                End If
            Loop

' The end range starts at the projection of its entry facepoint and extends by the full face
' length, so it can run past the magnetized line. Example: entry at station 42 on a face of length
' 10 gives 42–52.
AddEndCell:

            Dim fEnd = Faces(fIdxEnd)

            If cw Then
                fpActive = fEnd.fpB
                fpEnd = fEnd.fpA
            Else
                fpActive = fEnd.fpA
                fpEnd = fEnd.fpB
            End If

            Dim fPfActive As PointOnPolyline = magnetizedPline.NearestPointOnPolyline(Me.FacePoints(fpActive).PointM)
            Dim fPfActiveDist As Double = magnetizedPline.DistanceAlong(fPfActive)
            Dim fPfEndDist = Me.FacePolylineLength(fIdxEnd) + fPfActiveDist
            out.Add(New ProfileFaceRange(fIdxEnd, fpActive, fpEnd, fPfActiveDist, fPfEndDist))

        End If

        Return out

    End Function

#End Region


#Region "Control"

    ''' <summary>
    ''' For each interior face whose two facepoints both appear in fpsMoved (facepoint → part index
    ''' and vertex index in lines), sets the face's internal points to the polyline vertices between
    ''' them, ordered from fpA to fpB. Null faces, perimeter faces and faces spanning different
    ''' parts with no matching second-pass entry are skipped.
    ''' </summary>
    Private Sub EnforceInternalPoints(ByVal lines As Polyline, ByVal fpsMoved As Dictionary(Of Integer, Tuple(Of Integer, Integer)), Optional fpsMovedSecondPass As Dictionary(Of Integer, Tuple(Of Integer, Integer)) = Nothing)
        For fIdx = 0 To Faces.Count - 1
            Dim f = Faces(fIdx)
            If f.IsNull() Then Continue For
            If FaceIsPerimeter(fIdx) Then Continue For
            If fpsMoved.ContainsKey(f.fpA) AndAlso fpsMoved.ContainsKey(f.fpB) Then
                Dim iPartA As Tuple(Of Integer, Integer) = fpsMoved(f.fpA)
                Dim iPartB As Tuple(Of Integer, Integer) = fpsMoved(f.fpB)
                ' The ends lie on different parts. The second-pass map may supply another position
                ' for one end on the other end's part.
                If iPartA.Item1 <> iPartB.Item1 Then
                    If fpsMovedSecondPass Is Nothing Then
                        Continue For
                    Else

                        ' When fpA has a second-pass entry, fpB's entry is not consulted even if
                        ' only fpB's would match.
                        If fpsMovedSecondPass.ContainsKey(f.fpA) Then

                            Dim second = fpsMovedSecondPass(f.fpA)
                            If second.Item1 = iPartB.Item1 Then
                                iPartA = second
                            Else
                                Continue For
                            End If

                        ElseIf fpsMovedSecondPass.ContainsKey(f.fpB) Then

                            Dim second = fpsMovedSecondPass(f.fpB)
                            If second.Item1 = iPartA.Item1 Then
                                iPartB = second
                            Else
                                Continue For
                            End If

                        Else
                            Continue For
                        End If
                    End If
                End If
                ' Ends on the same vertex leave the face untouched. Example: fpA at vertex 2 and
                ' fpB at vertex 5 take the end points of segments 2 to 4, which are vertices 3, 4
                ' and 5.
                If iPartA.Item2 <> iPartB.Item2 Then
                    If iPartA.Item2 < iPartB.Item2 Then
                        Dim nN As New List(Of PointM)
                        For i = iPartA.Item2 To iPartB.Item2 - 1
                            Dim seg = lines.PartSegment(iPartA.Item1, i)
                            ' Segments shorter than 1e-6 are skipped, so repeated vertices do not
                            ' produce duplicate internal points.
                            If seg.A.DistanceTo(seg.B) < 0.000001 Then Continue For
                            nN.Add(seg.B)
                        Next
                        f.InternalPoints = New PointMs
                        f.InternalPoints.AddRange(nN)
                    Else
                        ' When fpB comes first along the part, vertices B+1 to A are collected and
                        ' then reversed so the list still runs from fpA toward fpB.
                        Dim nN As New List(Of PointM)
                        For i = iPartB.Item2 To iPartA.Item2 - 1
                            Dim seg = lines.PartSegment(iPartA.Item1, i)
                            If seg.A.DistanceTo(seg.B) < 0.000001 Then Continue For
                            nN.Add(seg.B)
                        Next
                        f.InternalPoints = New PointMs
                        f.InternalPoints.AddRangeReverse(nN)
                    End If
                    ' The vertex at either end normally coincides with that end's facepoint. It is
                    ' dropped when it lies within 1e-6, so only true interior bends remain.
                    If f.InternalPoints.Count > 0 Then
                        Dim pt = f.InternalPoints.First
                        Dim fp = FacePoints(f.fpA)
                        If pt.DistanceTo(fp.Point) < 0.000001 Then
                            f.InternalPoints.RemoveAt(0)
                        End If
                    End If
                    If f.InternalPoints.Count > 0 Then
                        Dim pt = f.InternalPoints.Last
                        Dim fp = FacePoints(f.fpB)
                        If pt.DistanceTo(fp.Point) < 0.000001 Then
                            f.InternalPoints.RemoveAt(f.InternalPoints.Count - 1)
                        End If
                    End If
                    ' If either adjacent cell fails ValidateCell, the face's internal points are
                    ' cleared.
                    If Not (ValidateCell(f.cellA) AndAlso ValidateCell(f.cellB)) Then
                        f.InternalPoints = Nothing
                    End If
                End If
            End If
        Next
    End Sub

#End Region

End Class
